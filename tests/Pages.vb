Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TALDELIX.Web.WebControl

' The page classes of the test site's markup-only pages (Mono has no VB page compiler).

Public Class RenderPage
    Inherits Page

    ''' <summary>
    ''' FindControl can find PopCalendar1 here because the markup's controls already exist at Load.
    ''' ServerTests looks for every value set below in the rendered startup script.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        Dim _Calendar As PopCalendar = CType(FindControl("PopCalendar1"), PopCalendar)
        _Calendar.Buttons = PopCalendar.ButtonsDefinition.Buttons2
        _Calendar.From.Today = True
        _Calendar.From.Increment = -2
        _Calendar.To.Control = "TextBox2"
        _Calendar.To.Message = "Too late"
        ' The fixed form takes day, month and year, with 0 for the year here. The next line picks
        ' a weekday by its sequence within a month.
        _Calendar.AddHoliday(25, 12, 0, "Christmas")
        _Calendar.AddHoliday(PopCalendar.SequenceEnum.Third, PopCalendar.DayWeekEnum.Monday, PopCalendar.MonthEnum.January, "MLK Day")
        _Calendar.AddSpecialDay(14, 2, 2024, "Valentine's")
        _Calendar.AddSpecialDay(PopCalendar.SequenceEnum.Last, PopCalendar.DayWeekEnum.Friday, PopCalendar.MonthEnum.All, "Payday")
        ' Starts on 1 January 2024, repeats every 2 weeks and runs 5 times; ServerTests expects it
        ' rendered as addRecurrenceSpecialDay(1,1,2024,2,1,5,'Sprint').
        _Calendar.AddSpecialDay(New Date(2024, 1, 1), 2, PopCalendar.FrequencyEnum.Week, 5, "Sprint")
    End Sub
End Class

''' <summary>
''' Sets PopCalendar1 up for the rule that the query's "case" names.
''' </summary>
Public Class ValidatePage
    Inherits Page

    ''' <summary>
    ''' The rule is set in OnInit, so the first request and its postback build the calendar the same
    ''' way before the posted values are loaded.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        Dim _Calendar As PopCalendar = CType(FindControl("PopCalendar1"), PopCalendar)
        ' An unknown or missing case, such as "invalid" or "cleared", leaves the calendar with its
        ' defaults.
        Select Case Request.QueryString("case")
            Case "required"
                _Calendar.RequiredDate = True
            Case "holiday"
                _Calendar.SelectHoliday = False
                ' Month 0 matches any month: ServerTests rejects both 01-07-2024 and 01-02-2024 as
                ' holidays.
                _Calendar.AddHoliday(1, 0, 0, "First of the month")
                ' In 2024 the third Monday of January is 15-01 and the last Monday of May is
                ' 27-05; both are rejected, while 20-05-2024 passes.
                _Calendar.AddHoliday(PopCalendar.SequenceEnum.Third, PopCalendar.DayWeekEnum.Monday, PopCalendar.MonthEnum.January, "")
                _Calendar.AddHoliday(PopCalendar.SequenceEnum.Last, PopCalendar.DayWeekEnum.Monday, PopCalendar.MonthEnum.May, "")
            Case "easter"
                ' ServerTests rejects 13-02-2024 and 29-03-2024 under this rule but accepts
                ' 31-03-2024.
                _Calendar.ShowCarnival = "Holiday"
                _Calendar.ShowGoodFriday = "Holiday"
                _Calendar.SelectHoliday = False
            Case "weekend"
                _Calendar.SelectWeekend = False
            ' Bounds run from today to today plus one day, taken from the server's date.
            Case "today"
                _Calendar.From.Today = True
                _Calendar.To.Today = True
                _Calendar.To.Increment = 1
            Case "fixed"
                _Calendar.From.Date = New Date(2024, 1, 10)
                _Calendar.To.Date = New Date(2024, 1, 20)
            Case "linked"
                ' The lower bound is whatever date TextBox2 holds in the same post.
                _Calendar.From.Control = "TextBox2"
            Case "chain"
                ' ServerTests leaves TextBox2 empty and still rejects 09-01-2024 while accepting
                ' 10-01-2024, matching PopCalendar2's own lower bound.
                _Calendar.From.Control = "TextBox2"
                CType(FindControl("PopCalendar2"), PopCalendar).From.Date = New Date(2024, 1, 10)
            ' Each check gets its own message text, so a test can tell which rule rejected the
            ' date.
            Case "messages"
                _Calendar.InvalidDateMessage = "Not a date"
                _Calendar.RequiredDate = True
                _Calendar.RequiredDateMessage = "Date needed"
                _Calendar.SelectHoliday = False
                _Calendar.AddHoliday(1, 0, 0, "")
                _Calendar.HolidayMessage = "Closed"
                _Calendar.SelectWeekend = False
                _Calendar.WeekendMessage = "No weekends"
                _Calendar.From.Date = New Date(2024, 1, 10)
                _Calendar.From.Message = "Too early"
                _Calendar.To.Date = New Date(2024, 12, 20)
                _Calendar.To.Message = "Too late"
        End Select
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' Only the postback of the "cleared" case clears the message; ServerTests expects neither
        ' the message nor its show script in that answer.
        If IsPostBack AndAlso Request.QueryString("case") = "cleared" Then
            CType(FindControl("PopCalendar1"), PopCalendar).ClearErrorMessage()
        End If
    End Sub
End Class

''' <summary>
''' Reports SelectionChanged of the buffer calendar, and on a later postback what the calendars
''' kept in their view state.
''' </summary>
Public Class PostbackPage
    Inherits Page

    ''' <summary>
    ''' Gives Nothing when the page has no control with that ID.
    ''' </summary>
    Private Function Calendar(ByVal ID As String) As PopCalendar
        Return CType(FindControl(ID), PopCalendar)
    End Function

    ''' <summary>
    ''' The handler is attached on every request, postbacks included; it is the only way Changed
    ''' gets called.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        AddHandler Calendar("PopCalendar3").SelectionChanged, AddressOf Changed
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' These are set only on the first request, so a later postback reports them only if the
        ' calendar kept them in its view state.
        If Not IsPostBack Then
            Calendar("PopCalendar1").RequiredDate = True
            Calendar("PopCalendar1").ScriptsValidators = PopCalendar.ScriptsValidatorsDefinition.Server_Only
        End If
    End Sub

    ''' <summary>
    ''' Writes both SelectedDate and DateValue, so a test can compare the raw value with the parsed
    ''' date.
    ''' </summary>
    Private Sub Changed(ByVal sender As Object, ByVal e As EventArgs)
        CType(FindControl("Result"), Label).Text = "Changed:" & Calendar("PopCalendar3").SelectedDate & "=" & Calendar("PopCalendar3").DateValue.ToString("yyyy-MM-dd")
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)
        Dim _Result As Label = CType(FindControl("Result"), Label)
        ' Result is still empty only when Changed did not run in this request, so each postback
        ' reports either the event or the kept state.
        If IsPostBack AndAlso _Result.Text = "" Then
            _Result.Text = "Kept:" & Calendar("PopCalendar3").SelectedDate & ";Required:" & Calendar("PopCalendar1").RequiredDate & ";Scripts:" & Calendar("PopCalendar1").ScriptsValidators
        End If
    End Sub
End Class

''' <summary>
''' Shows the properties that the overwrite files may have changed.
''' </summary>
Public Class OverWritePage
    Inherits Page

    ''' <summary>
    ''' Reads the values at PreRender, just before rendering, and writes them into the Result label
    ''' in a fixed order that XmlFileTests compares as one string.
    ''' </summary>
    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)
        Dim _Calendar As PopCalendar = CType(FindControl("PopCalendar1"), PopCalendar)
        Dim _Container As PopCalendarMessageContainer = CType(FindControl("Container1"), PopCalendarMessageContainer)
        CType(FindControl("Result"), Label).Text = "Format=" & _Calendar.Format & ";Separator=" & _Calendar.Separator & _
            ";TodayText=" & _Calendar.TodayText & ";ShowWeekNumber=" & _Calendar.ShowWeekNumber & ";Buttons=" & _Calendar.Buttons & _
            ";WrapText=" & _Container.WrapText & ";CenterText=" & _Container.CenterText & ";"
    End Sub
End Class

''' <summary>
''' Points every calendar of the application at its own Scripts folder, as a site does in code.
''' </summary>
Public Class CustomPathPage
    Inherits Page

    ''' <summary>
    ''' JavaScriptCustomPath is shared, so after this line runs it applies to every calendar in the
    ''' application, not just this page's.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        PopCalendar.JavaScriptCustomPath = "~/Scripts"
    End Sub
End Class
