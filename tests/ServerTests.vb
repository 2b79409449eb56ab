Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The server-side jobs of PopCalendar and PopCalendarMessageContainer, through pages that
''' ASP.NET serves from the test site.
''' </summary>
Public Class ServerTests

    ''' <summary>
    ''' One site starts lazily on first use and is shared by every test in this class; tests that
    ''' change application-wide state build a Site of their own.
    ''' </summary>
    Private Shared ReadOnly Pages As New Lazy(Of Site)(Function() New Site())

    ''' <summary>
    ''' Returns the errormessage attribute of the calendar's error span, which must follow the id in
    ''' the same tag; "" means there is no such span or no message.
    ''' </summary>
    Private Shared Function Message(ByVal Html As String, ByVal Calendar As String) As String
        Dim _Match As Match = Regex.Match(Html, "<span id='" & Calendar & "_MessageError'[^>]*?errormessage='([^']*)'")
        Return If(_Match.Success, _Match.Groups(1).Value, "")
    End Function

    ''' <summary>
    ''' Takes the first input tag whose name is exactly Box and returns its value. A missing input
    ''' or a missing value attribute gives "".
    ''' </summary>
    Private Shared Function BoxValue(ByVal Html As String, ByVal Box As String) As String
        Dim _Input As String = Regex.Match(Html, "<input [^>]*name=""" & Box & """[^>]*>").Value
        Return Regex.Match(_Input, "value=""([^""]*)""").Groups(1).Value
    End Function

    ''' <summary>
    ''' Posts the two boxes of Validate.aspx with the submit button and returns the answer.
    ''' </summary>
    Private Shared Function Submit(ByVal Rule As String, ByVal Text1 As String, ByVal Text2 As String) As String
        ' The case goes into the query string of both requests, so ValidatePage applies the same
        ' rule to the first request and to the postback. The GET supplies the page that the
        ' postback is built from.
        Dim _Page As String = "Validate.aspx?case=" & Rule
        ' Arguments after the page are name/value pairs; the Submit pair posts the button.
        Return Pages.Value.PostBack(_Page, Pages.Value.GetPage(_Page), "TextBox1", Text1, "TextBox2", Text2, "Submit", "Submit")
    End Function

    <Fact>
    Public Sub RendersTheBoxTheIconTheCultureNamesAndTheStartupScript()
        Dim _Html As String = Pages.Value.GetPage("Render.aspx")
        Dim _French As New CultureInfo("fr-FR")

        ' These attribute values are not set in RenderPage's code, so they come from the page's
        ' markup.
        Dim _Box As String = Regex.Match(_Html, "<input [^>]*name=""TextBox1""[^>]*>").Value
        For Each _Attribute As String In New String() {"Calendar=""PopCalendar1""", "Format=""dd/mmm/yyyy""", "Required=""true""", _
                "RequiredDateMessage=""Need a date""", "TextMessage=""*""", "InvalidDateMessage=""Bad date""", _
                "HolidayMessage=""A holiday""", "WeekendMessage=""A weekend"""}
            Assert.Contains(_Attribute, _Box)
        Next
        Assert.Contains("<span id='PopCalendar1_Control' title=""Type dd/mmm/yyyy"" onclick='__PopCalShowCalendar(""TextBox1"",this)'", _Html)
        Assert.Contains("<img src='/PopCalendar2008/Calendar.gif'", _Html)

        ' Expected names come from the runtime's own fr-FR culture, so the check follows whatever
        ' the runtime holds.
        Assert.Contains("var PopCal_frFR_DaysFull=['" & String.Join("','", _French.DateTimeFormat.DayNames) & "'];", _Html)
        ' .NET month arrays have 13 entries, the last one empty, so the join ends in "','".
        ' TrimEnd removes those commas and quotes, and "'];" closes the list.
        Assert.Contains("var PopCal_frFR_MonthsShort=['" & String.Join("','", _French.DateTimeFormat.AbbreviatedMonthNames).TrimEnd(","c, "'"c) & "'];", _Html)
        Assert.Contains("var PopCal_frFR_MonthsFull=['" & String.Join("','", _French.DateTimeFormat.MonthNames).TrimEnd(","c, "'"c) & "'];", _Html)

        ' Without Singleline the lazy .*? cannot cross a newline, so the calendar's script is
        ' expected on one line, up to its closing tag.
        Dim _Script As String = Regex.Match(_Html, "var PopCalendar1=PopCalendar.newCalendar\('PopCalendar1'\);.*?</script>").Value
        ' Buttons2 is expected as .buttons=1, and Last, Friday and All as (-1,5,0). The apostrophe
        ' in Valentine's appears escaped for JavaScript, and the range call carries RenderPage's
        ' -2, TextBox2 and "Too late".
        For Each _Part As String In New String() {".startAt=1;", ".weekend='560';", ".buttons=1;", ".showWeekNumber=1;", _
                ".selectWeekend=0;", ".selectHoliday=0;", ".addCarnival=1;", ".CarnivalString='Carnaval';", _
                ".dayName=PopCal_frFR_DaysFull;", ".monthNameShort=PopCal_frFR_MonthsShort;", ".initCalendar();", _
                ".addHoliday(25,12,0,'Christmas');", ".addIrregularHoliday(3,1,1,'MLK Day');", _
                ".addSpecialDay(14,2,2024,'Valentine\'s');", ".addIrregularSpecialDay(-1,5,0,'Payday');", _
                ".addRecurrenceSpecialDay(1,1,2024,2,1,5,'Sprint');", _
                "__PopCalAddCalendarRange('TextBox1','Hoy',-2,'','C:TextBox2',0,'Too late');"}
            Assert.Contains(_Part, _Script)
        Next
    End Sub

    <Fact>
    Public Sub ATildeInTheCustomPathStandsForTheApplicationFolder()
        ' JavaScriptCustomPath is shared by the whole application, so this page gets a site of its own.
        Dim _Html As String = New Site().GetPage("CustomPath.aspx")
        ' "~/Scripts" becomes "/Scripts", which also shows that the test site runs at the root.
        Assert.Contains("<script src=""/Scripts/PopCalendarAjaxNet.js""", _Html)
        Assert.Contains("<img src='/Scripts/Calendar.gif'", _Html)
        Assert.Contains("<link href=""/Scripts/CSS/Classic.css""", _Html)
    End Sub

    ''' <summary>
    ''' Rows give the case, the two box texts and the expected message. For example, 09-03-2024 and
    ''' 13-01-2024 are Saturdays, and 23-12-2024 lies after the 20-12-2024 bound.
    ''' </summary>
    <Theory>
    <InlineData("invalid", "xx", "", "Invalid Date")>
    <InlineData("required", "", "", "Date is Required")>
    <InlineData("holiday", "01-07-2024", "", "Disabled Holidays")>
    <InlineData("holiday", "15-01-2024", "", "Disabled Holidays")>
    <InlineData("holiday", "27-05-2024", "", "Disabled Holidays")>
    <InlineData("easter", "13-02-2024", "", "Disabled Holidays")>
    <InlineData("easter", "29-03-2024", "", "Disabled Holidays")>
    <InlineData("weekend", "09-03-2024", "", "Disabled Weekends")>
    <InlineData("fixed", "09-01-2024", "", "Out of Range")>
    <InlineData("fixed", "21-01-2024", "", "Out of Range")>
    <InlineData("linked", "09-01-2024", "10-01-2024", "Out of Range")>
    <InlineData("chain", "09-01-2024", "", "Out of Range")>
    <InlineData("messages", "xx", "", "Not a date")>
    <InlineData("messages", "", "", "Date needed")>
    <InlineData("messages", "01-02-2024", "", "Closed")>
    <InlineData("messages", "13-01-2024", "", "No weekends")>
    <InlineData("messages", "09-01-2024", "", "Too early")>
    <InlineData("messages", "23-12-2024", "", "Too late")>
    Public Sub EachRuleGivesItsMessageAndEmptiesTheBox(ByVal Rule As String, ByVal Text1 As String, ByVal Text2 As String, ByVal Expected As String)
        Dim _Html As String = Submit(Rule, Text1, Text2)
        Assert.Equal(Expected, Message(_Html, "PopCalendar1"))
        ' A rejected date is removed from the box in the answer.
        Assert.Equal("", BoxValue(_Html, "TextBox1"))
        ' The answer also carries the call that shows the message for TextBox1.
        Assert.Contains("__PopCalShowMessageWaitForControl('TextBox1');", _Html)
    End Sub

    ''' <summary>
    ''' 20-05-2024 is a Monday but not the last one in May, and 08-03-2024 is a Friday. 20-01-2024
    ''' equals the upper bound, so the bounds are inclusive.
    ''' </summary>
    <Theory>
    <InlineData("holiday", "20-05-2024", "")>
    <InlineData("easter", "31-03-2024", "")>
    <InlineData("weekend", "08-03-2024", "")>
    <InlineData("fixed", "20-01-2024", "")>
    <InlineData("linked", "10-01-2024", "10-01-2024")>
    <InlineData("chain", "10-01-2024", "")>
    Public Sub AValidDateStays(ByVal Rule As String, ByVal Text1 As String, ByVal Text2 As String)
        Dim _Html As String = Submit(Rule, Text1, Text2)
        Assert.Equal("", Message(_Html, "PopCalendar1"))
        Assert.Equal(Text1, BoxValue(_Html, "TextBox1"))
    End Sub

    <Fact>
    Public Sub TodayBoundsFollowTheServerDate()
        ' Yesterday and the day after tomorrow are rejected, while tomorrow, the upper bound of
        ' today plus one, passes.
        Assert.Equal("Out of Range", Message(Submit("today", Date.Today.AddDays(-1).ToString("dd-MM-yyyy"), ""), "PopCalendar1"))
        Assert.Equal("Out of Range", Message(Submit("today", Date.Today.AddDays(2).ToString("dd-MM-yyyy"), ""), "PopCalendar1"))
        Assert.Equal("", Message(Submit("today", Date.Today.AddDays(1).ToString("dd-MM-yyyy"), ""), "PopCalendar1"))
    End Sub

    <Fact>
    Public Sub ClearErrorMessageLeavesNoMessageInThatAnswer()
        ' "cleared" sets no rule in OnInit, so "xx" fails only as an invalid date, and
        ' ClearErrorMessage then removes both the text and the show script.
        Dim _Html As String = Submit("cleared", "xx", "")
        Assert.Equal("", Message(_Html, "PopCalendar1"))
        Assert.DoesNotContain("Invalid Date", _Html)
        Assert.DoesNotContain("__PopCalShowMessageWaitForControl('TextBox1')", _Html)
    End Sub

    <Fact>
    Public Sub TheMessageShowsInTheContainerThatNamesTheCalendar()
        ' Both boxes get text that is not a date, so each calendar has an error to place.
        Dim _Html As String = Pages.Value.PostBack("Container.aspx", Pages.Value.GetPage("Container.aspx"), "TextBox1", "xx", "TextBox2", "yy", "Submit", "Submit")
        ' Singleline lets .*? cross newlines inside the div.
        Dim _Named As String = Regex.Match(_Html, "<div id=""Named"">(.*?)</div>", RegexOptions.Singleline).Groups(1).Value
        Assert.Equal("Invalid Date", Message(_Named, "PopCalendar1"))
        Assert.Contains("text-align:center;", _Named)
        Assert.DoesNotContain("PopCalendar2", _Named)
        ' The Unnamed container is expected to render nothing for either calendar.
        Assert.Equal("", Regex.Match(_Html, "<div id=""Unnamed"">(.*?)</div>", RegexOptions.Singleline).Groups(1).Value.Trim)
        ' The calendar that no container names writes its own message.
        Assert.Equal("Invalid Date", Message(_Html, "PopCalendar2"))
    End Sub

    <Fact>
    Public Sub TheBufferCalendarPostsBackItsDateAndKeepsItsState()
        Dim _Html As String = Pages.Value.GetPage("Postback.aspx")
        ' The buffer calendar renders a hidden input of its own, marked Buffer="true".
        Assert.Matches("<input [^>]*name=""PopCalendar3_Buffer""[^>]*Buffer=""true""", _Html)

        ' Posts the way a __doPostBack call would, with PopCalendar3 as the target and the date as
        ' the argument, which raises SelectionChanged.
        _Html = Pages.Value.PostBack("Postback.aspx", _Html, "__EVENTTARGET", "PopCalendar3", "__EVENTARGUMENT", "2024-03-05", "TextBox1", "")
        Assert.Contains("Changed:2024-03-05=2024-03-05", _Html)
        Assert.Equal("2024-03-05", BoxValue(_Html, "PopCalendar3_Buffer"))

        ' This posts the page returned by the second request, so the view state it carries holds
        ' the date. With no event target, Changed does not run and PreRender writes the Kept line.
        _Html = Pages.Value.PostBack("Postback.aspx", _Html, "TextBox1", "", "Submit", "Submit")
        ' RequiredDate and ScriptsValidators were set only on the first request, so these values
        ' come from view state. The empty TextBox1 then fails as required.
        Assert.Contains("Kept:2024-03-05;Required:True;Scripts:Server Only", _Html)
        Assert.Equal("Date is Required", Message(_Html, "PopCalendar1"))
    End Sub

End Class
