Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The XML files at a site's root: special days, default properties and forced properties.
''' Each case has a site folder of its own.
''' </summary>
Public Class XmlFileTests

    ''' <summary>
    ''' Each section mixes complete entries with one that lacks a needed element: Day, Sequence or
    ''' Interval. In the script, 3rd becomes 3, Last -1, Monday 1, Friday 5 and Week 1.
    ''' </summary>
    Private Const SpecialDays As String = _
        "<TALDELIX><PopCalendar><Holidays>" & _
        "<Type1><Day>25</Day><Month>12</Month><Description>Christmas</Description></Type1>" & _
        "<Type1><MonthName>July</MonthName><Description>No day</Description></Type1>" & _
        "<Type2><Sequence>3rd</Sequence><DayWeek>Monday</DayWeek><MonthName>January</MonthName><Description>MLK Day</Description></Type2>" & _
        "<Type2><DayWeek>Monday</DayWeek><Month>5</Month><Description>No sequence</Description></Type2>" & _
        "<GoodFriday><Description>Viernes Santo</Description></GoodFriday>" & _
        "</Holidays><SpecialDays>" & _
        "<Type1><Day>14</Day><Month>2</Month><Year>2024</Year><Description>Valentine</Description></Type1>" & _
        "<Type2><Sequence>Last</Sequence><DayWeek>Friday</DayWeek><Month>0</Month><Description>Payday</Description></Type2>" & _
        "<Type3><Date>2024-01-01</Date><Interval>2</Interval><Frequency>Week</Frequency><Times>5</Times><Description>Sprint</Description></Type3>" & _
        "<Type3><Date>2024-01-01</Date><Frequency>Day</Frequency><Description>No interval</Description></Type3>" & _
        "<Carnival><Description>Carnaval</Description></Carnival>" & _
        "</SpecialDays></PopCalendar></TALDELIX>"

    <Fact>
    Public Sub TheSpecialDaysFileAddsItsEntriesAndSkipsIncompleteOnes()
        ' Carnival read from the SpecialDays section is expected as addCarnival=2, and Good Friday
        ' as addGoodFriday=1.
        Dim _Html As String = New Site("TALDELIX.PopCalendar2008.Special.Days.xml", SpecialDays).GetPage("Plain.aspx")
        For Each _Part As String In New String() {".addHoliday(25,12,0,'Christmas');", ".addIrregularHoliday(3,1,1,'MLK Day');", _
                ".addGoodFriday=1;", ".GoodFridayString='Viernes Santo';", ".addSpecialDay(14,2,2024,'Valentine');", _
                ".addIrregularSpecialDay(-1,5,0,'Payday');", ".addRecurrenceSpecialDay(1,1,2024,2,1,5,'Sprint');", _
                ".addCarnival=2;", ".CarnivalString='Carnaval';"}
            Assert.Contains(_Part, _Html)
        Next
        For Each _Skipped As String In New String() {"No day", "No sequence", "No interval"}
            Assert.DoesNotContain(_Skipped, _Html)
        Next
    End Sub

    ''' <summary>
    ''' The file gives five calendar values and two container values; the page's own settings decide
    ''' which of them take effect.
    ''' </summary>
    Private Const Defaults As String = _
        "<TALDELIX><PopCalendar><Format>yyyy mm dd</Format><Separator>/</Separator><TodayText>Hoy</TodayText>" & _
        "<ShowWeekNumber>true</ShowWeekNumber><Buttons>buttons3</Buttons></PopCalendar>" & _
        "<PopCalendarMessageContainer><WrapText>true</WrapText><CenterText>false</CenterText></PopCalendarMessageContainer></TALDELIX>"

    ''' <summary>
    ''' Takes the text of the Result label written by OverWritePage.
    ''' </summary>
    Private Shared Function Properties(ByVal Html As String) As String
        Return Regex.Match(Html, "<span id=""Result"">(.*?)</span>").Groups(1).Value
    End Function

    <Fact>
    Public Sub DefaultsApplyOnlyWhereThePageLeftTheBuiltInValue()
        ' The page sets Separator, TodayText and the container's CenterText itself.
        Dim _Html As String = New Site("TALDELIX.PopCalendar2008.Overwrite.Default.Property.xml", Defaults).GetPage("OverWrite.aspx")
        ' Separator, TodayText and CenterText keep the page's values, while Format,
        ' ShowWeekNumber, Buttons and WrapText take the file's. buttons3 reads back as "[m][y]
        ' [x]" and renders as buttons=2.
        Assert.Equal("Format=yyyy mm dd;Separator=.;TodayText=Now;ShowWeekNumber=True;Buttons=[m][y]  [x];WrapText=True;CenterText=True;", Properties(_Html))
        Assert.Contains("PopCalendar1.buttons=2;", _Html)
        Assert.Contains("PopCalendar1.showWeekNumber=1;", _Html)
    End Sub

    <Fact>
    Public Sub ForcedPropertiesAlwaysWin()
        Dim _Forced As String = _
            "<TALDELIX><PopCalendar><Format>mm dd yyyy</Format><Separator>/</Separator><TodayText>Hoy</TodayText></PopCalendar>" & _
            "<PopCalendarMessageContainer><CenterText>false</CenterText></PopCalendarMessageContainer></TALDELIX>"
        ' Values in the forced file beat both the page and the defaults file: Format mm dd yyyy
        ' replaces yyyy mm dd. Properties that only the defaults file names, such as
        ' ShowWeekNumber, Buttons and WrapText, still apply.
        Dim _Html As String = New Site("TALDELIX.PopCalendar2008.Overwrite.Default.Property.xml", Defaults, _
                                       "TALDELIX.PopCalendar2008.Overwrite.Properties.xml", _Forced).GetPage("OverWrite.aspx")
        Assert.Equal("Format=mm dd yyyy;Separator=/;TodayText=Hoy;ShowWeekNumber=True;Buttons=[m][y]  [x];WrapText=True;CenterText=False;", Properties(_Html))
    End Sub

End Class
