Imports TALDELIX.Web.WebControl
Imports Xunit

Public Class DateTextTests

    ''' <summary>
    ''' Builds a calendar with only Format and Separator set; every other property keeps its
    ''' default.
    ''' </summary>
    Private Shared Function Calendar(ByVal Format As String, ByVal Separator As String) As PopCalendar
        Dim _Calendar As New PopCalendar
        _Calendar.Format = Format
        _Calendar.Separator = Separator
        Return _Calendar
    End Function

    <Theory>
    <InlineData("dd mm yyyy", "/", "05/03/2024")>
    <InlineData("d mmm yyyy", "-", "5-Mar-2024")>
    <InlineData("mmmm dd yyyy", "/", "March/05/2024")>
    Public Sub WritesTheDateInItsFormatAndReadsItBack(ByVal Format As String, ByVal Separator As String, ByVal Text As String)
        Dim _Calendar As PopCalendar = Calendar(Format, Separator)
        ' SetDateValue writes the date as SelectedDate text in the calendar's format, and
        ' GetDateValue parses that text back, so both directions are checked.
        _Calendar.SetDateValue(New Date(2024, 3, 5))
        Assert.Equal(Text, _Calendar.SelectedDate)
        Assert.Equal(New Date(2024, 3, 5), _Calendar.GetDateValue())

        ' The DateValue property is checked on its own with a year-end date.
        _Calendar.DateValue = New Date(2023, 12, 31)
        Assert.Equal(New Date(2023, 12, 31), _Calendar.DateValue)
    End Sub

    <Fact>
    Public Sub TwoDigitYearsFollowTheCenturyLimit()
        Dim _Calendar As PopCalendar = Calendar("dd mm yyyy", "-")
        _Calendar.YearFormat = "yy"
        ' With a limit of 40, two-digit years below 40 read as 20xx and 40 or above as 19xx: 39
        ' gives 2039, 40 gives 1940.
        _Calendar.CenturyLimit = 40

        _Calendar.SetDateValue(New Date(2039, 1, 2))
        Assert.Equal("02-01-39", _Calendar.SelectedDate)
        Assert.Equal(New Date(2039, 1, 2), _Calendar.GetDateValue())

        _Calendar.SetDateValue(New Date(1940, 1, 2))
        Assert.Equal("02-01-40", _Calendar.SelectedDate)
        Assert.Equal(New Date(1940, 1, 2), _Calendar.GetDateValue())

        ' A typed four-digit year is kept as it is.
        _Calendar.SelectedDate = "02-01-1939"
        Assert.Equal(New Date(1939, 1, 2), _Calendar.GetDateValue())
    End Sub

    <Fact>
    Public Sub ShortMonthNamesEndingInADotReadBackWithTheDotSeparator()
        Dim _Calendar As PopCalendar = Calendar("dd mmm yyyy", ".")
        _Calendar.Culture = "fr-FR"
        _Calendar.SetDateValue(New Date(2024, 1, 5))
        ' The fr-FR short month janv. ends in a dot, so with the dot separator two dots appear in
        ' a row, and parsing must still find the month.
        Assert.Equal("05.janv..2024", _Calendar.SelectedDate)
        Assert.Equal(New Date(2024, 1, 5), _Calendar.GetDateValue())
    End Sub

    <Theory>
    <InlineData("31-02-2024")>
    <InlineData("5 3 2024")>
    <InlineData("05-Mar-2024")>
    Public Sub TextThatIsNoDateGivesTheEmptyDate(ByVal Text As String)
        ' None of these inputs gives a date: 31 February does not exist, 5 3 2024 uses spaces
        ' instead of the dash, and Mar is a month name where digits are expected.
        Dim _Calendar As PopCalendar = Calendar("dd mm yyyy", "-")
        _Calendar.SelectedDate = Text
        Assert.Equal(Nothing, _Calendar.GetDateValue())
    End Sub

    <Fact>
    Public Sub TheEmptyDateWritesAnEmptyText()
        Dim _Calendar As PopCalendar = Calendar("dd mm yyyy", "-")
        _Calendar.SetDateValue(New Date(2024, 3, 5))
        ' Nothing as a Date is the default date, which SetDateValue writes as empty text.
        _Calendar.SetDateValue(Nothing)
        Assert.Equal("", _Calendar.SelectedDate)
    End Sub

End Class
