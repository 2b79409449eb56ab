' Loads holiday and special-day definitions from an XML file in the web application's root and
' registers them on a PopCalendar. AddSpecialDates maps the file to one of 100 cache slots through
' GetIndex, reads the Holidays and SpecialDays sections through ProcessXML, and passes each child
' element to a Process routine chosen by the element's name. Those routines convert child values
' through the Str2 helpers, which return a caller-supplied fallback on failure, and drop any entry
' whose required value is missing or out of range. Each parsed document stays cached in its slot
' until the file's last write time changes.
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Xml

Public Class SpecialDates
    ''' <summary>
    ''' Parallel arrays indexed by slot hold the file path, the parsed document and the write time
    ''' recorded at load. A slot with an empty path is free.
    ''' </summary>
    Private _XMLFile(99) As String '100 Calendars
    Private _Document(99) As XmlDocument
    Private _FileDateTime(99) As DateTime

    Public Sub New()
        Dim Idx As Integer

        For Idx = 0 To 99
            _XMLFile(Idx) = ""
            _Document(Idx) = Nothing
            _FileDateTime(Idx) = Nothing
        Next
    End Sub

    Public Sub AddSpecialDates(ByVal _Calendar As [PopCalendar])
        Dim SpecialDayNodes As XmlNode
        Dim Element As XmlNode
        Dim Idx As Integer
        Dim ElementName As String
        Dim CalIndex As Integer

        CalIndex = GetIndex(_Calendar)
        ' GetIndex returns -1 once all 100 slots hold other paths, and in that case nothing is
        ' added.
        If CalIndex = -1 Then Exit Sub

        ' Pass 0 reads the Holidays section and pass 1 reads SpecialDays. The pass number goes to
        ' the Process routines, where 0 selects AddHoliday or the Holiday text and 1 selects
        ' AddSpecialDay or Special Day.
        For Idx = 0 To 1
            If Idx = 0 Then
                SpecialDayNodes = ProcessXML(CalIndex, "/TALDELIX/PopCalendar/Holidays")
            Else
                SpecialDayNodes = ProcessXML(CalIndex, "/TALDELIX/PopCalendar/SpecialDays")
            End If
            If Not SpecialDayNodes Is Nothing Then
                ' Loops over the section's child nodes. Names are trimmed and lower-cased, so
                ' matching ignores case, and unknown names, comments included, are skipped.
                For Each Element In SpecialDayNodes
                    ElementName = Element.Name.Trim.ToLower
                    If ElementName = "type1" Then
                        ProcessType1(_Calendar, Element, Idx)
                    ElseIf ElementName = "type2" Then
                        ProcessType2(_Calendar, Element, Idx)
                    ElseIf ElementName = "type3" And Idx = 1 Then
                        ProcessType3(_Calendar, Element)
                    ElseIf ElementName = "goodfriday" Then
                        ProcessSpecial(_Calendar, Element, Idx, True)
                    ElseIf ElementName = "carnival" Then
                        ProcessSpecial(_Calendar, Element, Idx, False)
                    End If
                Next
            End If
        Next
    End Sub

    Private Sub ProcessSpecial(ByVal _Calendar As [PopCalendar], _
                               ByVal _nodes As XmlNode, _
                               ByVal _idx As Integer, _
                               ByVal _GoodFriday As Boolean)

        Dim key As XmlNode
        Dim keyName As String
        Dim keyText As String

        If _GoodFriday = True Then
            If _idx = 0 Then
                _Calendar.ShowGoodFriday = "Holiday"
            Else
                _Calendar.ShowGoodFriday = "Special Day"
            End If
        Else
            If _idx = 0 Then
                _Calendar.ShowCarnival = "Holiday"
            Else
                _Calendar.ShowCarnival = "Special Day"
            End If
        End If

        ' Only a description child is read; without one, the calendar's existing text stays
        ' unchanged.
        For Each key In _nodes
            keyName = key.Name.Trim.ToLower
            keyText = key.InnerText.Trim
            If keyName = "description" Then
                If _GoodFriday Then
                    _Calendar.GoodFridayText = keyText
                Else
                    _Calendar.CarnivalText = keyText
                End If
            End If
        Next

    End Sub


    Private Sub ProcessType1(ByVal _Calendar As [PopCalendar], _
                             ByVal _nodes As XmlNode, _
                             ByVal _idx As Integer)
        ' Day starts at -100, so a missing or unparsable day fails the check below. Month and Year
        ' start at 0, so either may be left out.
        Dim Day As Integer = -100
        Dim Month As Integer = 0
        Dim Year As Integer = 0
        Dim key As XmlNode
        Dim keyName As String
        Dim keyText As String
        Dim Description As String = ""

        For Each key In _nodes
            keyName = key.Name.Trim.ToLower
            keyText = key.InnerText.Trim
            If keyName = "day" Then
                Day = Str2Int(-100, keyText)
            ElseIf keyName = "month" Then
                Month = Str2Int(-100, keyText)
            ElseIf keyName = "monthname" Then
                Month = Str2Month(-100, keyText)
            ElseIf keyName = "year" Then
                Year = Str2Int(-100, keyText)
            ElseIf keyName = "description" Then
                Description = keyText
            End If
        Next

        ' Worked case: day 31 with month 13 stops at the month check, and day "x" converts to -100
        ' and stops here. A month of 0 and a year of 0 both pass.
        If Day <= 0 Then Exit Sub
        If Month < 0 Or Month > 12 Then Exit Sub
        If Year < 0 Then Exit Sub
        If _idx = 0 Then
            _Calendar.AddHoliday(Day, Month, Year, Description)
        Else
            _Calendar.AddSpecialDay(Day, Month, Year, Description)
        End If

    End Sub

    Private Sub ProcessType2(ByVal _Calendar As [PopCalendar], _
                             ByVal _nodes As XmlNode, _
                             ByVal _idx As Integer)
        ' All three values start at the -100 sentinel, and each must be present and convert, or
        ' the entry is dropped.
        Dim Sequence As Integer = -100
        Dim DayWeek As Integer = -100
        Dim Month As Integer = -100
        Dim Description As String = ""
        Dim key As XmlNode
        Dim keyName As String
        Dim keyText As String
        Dim SequenceEnum As [PopCalendar].SequenceEnum
        Dim DayWeekEnum As [PopCalendar].DayWeekEnum
        Dim MonthEnum As [PopCalendar].MonthEnum

        For Each key In _nodes
            keyName = key.Name.Trim.ToLower
            keyText = key.InnerText.Trim

            If keyName = "sequence" Then
                Sequence = Str2Sequence(-100, keyText)
            ElseIf keyName = "dayweek" Then
                DayWeek = Str2DayWeek(-100, keyText)
            ElseIf keyName = "month" Then
                Month = Str2Int(-100, keyText)
            ElseIf keyName = "monthname" Then
                Month = Str2Month(-100, keyText)
            ElseIf keyName = "description" Then
                Description = keyText
            End If
        Next

        If Sequence = -100 Then Exit Sub
        If DayWeek = -100 Then Exit Sub
        ' A numeric month is cast with no range check here, so any integer that parses reaches the
        ' enum. A month name is limited to 0 to 12 by Str2Month.
        If Month = -100 Then Exit Sub

        SequenceEnum = CType(Sequence, [PopCalendar].SequenceEnum)
        DayWeekEnum = CType(DayWeek, [PopCalendar].DayWeekEnum)
        MonthEnum = CType(Month, [PopCalendar].MonthEnum)

        If _idx = 0 Then
            _Calendar.AddHoliday(SequenceEnum, DayWeekEnum, MonthEnum, Description)
        Else
            _Calendar.AddSpecialDay(SequenceEnum, DayWeekEnum, MonthEnum, Description)
        End If

    End Sub

    Private Sub ProcessType3(ByVal _Calendar As [PopCalendar], _
                             ByVal _nodes As XmlNode)
        ' The start date begins at the DateTime minimum, which the check below rejects. An
        ' unparsable date falls back to Nothing, which is the same minimum value, so a valid date
        ' is required.
        Dim StartDate As DateTime = New DateTime(1, 1, 1)
        Dim Interval As Integer = -100
        Dim Frequency As Integer = -100
        Dim Times As Integer = 0
        Dim Description As String = ""
        Dim key As XmlNode
        Dim keyName As String
        Dim keyText As String
        Dim FrequencyEnum As [PopCalendar].FrequencyEnum

        For Each key In _nodes
            keyName = key.Name.Trim.ToLower
            keyText = key.InnerText.Trim
            If keyName = "date" Then
                StartDate = Str2Date(Nothing, keyText)
            ElseIf keyName = "interval" Then
                Interval = Str2Int(-100, keyText)
            ElseIf keyName = "frequency" Then
                Frequency = Str2Frequency(-100, keyText)
            ElseIf keyName = "times" Then
                Times = Str2Int(-100, keyText)
            ElseIf keyName = "description" Then
                Description = keyText
            End If
        Next

        If StartDate <= New DateTime(1, 1, 1) Then Exit Sub
        If Interval <= 0 Then Exit Sub
        If Frequency = -100 Then Exit Sub
        ' Times defaults to 0, which passes, but an unparsable count becomes -100 and drops the
        ' entry. Interval must be above zero.
        If Times < 0 Then Exit Sub

        FrequencyEnum = CType(Frequency, [PopCalendar].FrequencyEnum)
        _Calendar.AddSpecialDay(StartDate, Interval, FrequencyEnum, Times, Description)
    End Sub

    Private Function Str2Int(ByVal _ObjValue As Integer, _
                              ByVal _StrValue As String) As Integer
        Try
            ' Uses Visual Basic string conversion. "12" gives 12, while "abc" throws and returns
            ' the fallback, which is -100 from every caller.
            Return CType(_StrValue, Integer)
        Catch ex As Exception
        End Try
        Return _ObjValue
    End Function

    Private Function Str2Month(ByVal _ObjValue As Integer, _
                               ByVal _StrValue As String) As Integer
        Dim Idx As Integer

        Try
            ' Returns the first index from 0 to 12 whose MonthEnum name matches the text, ignoring
            ' case.
            For Idx = 0 To 12
                If CType(Idx, [PopCalendar].MonthEnum).ToString.ToLower = _StrValue.ToLower Then
                    Return Idx
                End If
            Next
        Catch ex As Exception
        End Try
        Return _ObjValue
    End Function

    Private Function Str2Sequence(ByVal _ObjValue As Integer, _
                                  ByVal _StrValue As String) As Integer
        Dim Idx As Integer

        Try
            ' Handles ordinal shorthand: "2nd" is found in the list, and its first character "2"
            ' becomes 2. Any other text is compared with the SequenceEnum names for -1 to 4.
            If "1st,2nd,3rd,4th".IndexOf(_StrValue.ToLower) <> -1 Then
                Return CType(_StrValue.Substring(0, 1), Integer)
            End If

            For Idx = -1 To 4
                If CType(Idx, [PopCalendar].SequenceEnum).ToString.ToLower = _StrValue.ToLower Then
                    Return Idx
                End If
            Next
        Catch ex As Exception
        End Try
        Return _ObjValue
    End Function

    Private Function Str2DayWeek(ByVal _ObjValue As Integer, _
                                 ByVal _StrValue As String) As Integer
        Dim Idx As Integer

        Try
            For Idx = 0 To 6
                If CType(Idx, [PopCalendar].DayWeekEnum).ToString.ToLower = _StrValue.ToLower Then
                    Return Idx
                End If
            Next
        Catch ex As Exception
        End Try
        Return _ObjValue
    End Function

    Private Function Str2Date(ByVal _ObjValue As DateTime, _
                              ByVal _StrValue As String) As DateTime
        Dim Items() As String

        Try
            ' Expects three dash-separated integers in year, month, day order. Too few parts or an
            ' impossible date throws and returns the fallback.
            Items = _StrValue.Split(New [Char]() {"-"c})
            Return New DateTime(CType(Items(0), Integer), _
               CType(Items(1), Integer), _
               CType(Items(2), Integer))
        Catch ex As Exception
        End Try
        Return _ObjValue
    End Function

    Private Function Str2Frequency(ByVal _ObjValue As Integer, _
                                   ByVal _StrValue As String) As Integer
        Dim Idx As Integer

        Try
            For Idx = 0 To 1
                If CType(Idx, [PopCalendar].FrequencyEnum).ToString.ToLower = _StrValue.ToLower Then
                    Return Idx
                End If
            Next
        Catch ex As Exception
        End Try
        Return _ObjValue
    End Function

    ''' <summary>
    ''' Returns False and drops the cached document when the file's write time differs from the
    ''' stored one or cannot be read. On the first call the stored value is still the DateTime
    ''' minimum, so an existing file reports a change and its time is recorded. A slot with no path
    ''' returns True.
    ''' </summary>
    Private Function VerifyFileDateTime(ByVal _idx As Integer) As Boolean
        Dim WriteTime As DateTime
        If _XMLFile(_idx) <> "" Then
            Try
                WriteTime = File.GetLastWriteTime(_XMLFile(_idx))
                If WriteTime <> _FileDateTime(_idx) Then
                    _FileDateTime(_idx) = WriteTime
                    _Document(_idx) = Nothing
                    Return False
                End If
            Catch e As Exception
                _Document(_idx) = Nothing
                Return False
            End Try
        End If
        Return True
    End Function

    Private Function ProcessXML(ByVal _idx As Integer, _
                                ByVal xPath As String) As XmlNode
        Dim root As XmlElement
        Dim matchnodes As XmlNodeList
        Dim ex As Exception

        If Not VerifyFileDateTime(_idx) Then
            _Document(_idx) = Nothing
        End If
        If File.Exists(_XMLFile(_idx)) Then
            If _Document(_idx) Is Nothing Then
                _Document(_idx) = New XmlDocument
                ' With no resolver, loading fetches no external DTDs or entities.
                _Document(_idx).XmlResolver = Nothing
                Try
                    ' The write time is taken before loading, so the next VerifyFileDateTime call
                    ' compares against the version read here. If the load fails, the slot is left
                    ' empty and the next call tries again.
                    _FileDateTime(_idx) = File.GetLastWriteTime(_XMLFile(_idx))
                    _Document(_idx).Load(_XMLFile(_idx))
                Catch ex
                    _Document(_idx) = Nothing
                End Try
            End If
        Else
            ' A missing file clears the cached document, so no entries come from that file until
            ' it reappears.
            _Document(_idx) = Nothing
        End If
        If Not _Document(_idx) Is Nothing Then
            Try
                root = _Document(_idx).DocumentElement
                ' Only the first match of the absolute path is returned, and the caller loops over
                ' its children. Any selection error returns Nothing.
                matchnodes = root.SelectNodes(xPath)
                If (matchnodes.Count > 0) Then
                    Return matchnodes(0)
                End If
            Catch ex
            End Try
        End If
        Return Nothing
    End Function

    Private Function GetIndex(ByVal _Control As Control) As Integer
        Dim Page As Page = _Control.Page
        ' MapPath("~") gives the application's physical root, so every page of one application
        ' resolves to the same file and slot.
        Dim XMLFile As String = Page.MapPath("~") & "/TALDELIX.PopCalendar2008.Special.Days.xml"
        Dim Idx As Integer

        ' Slots fill in order and are never emptied here, so an empty slot means no later slot is
        ' in use. A new path claims the first empty slot, and existing paths are compared ignoring
        ' case.
        For Idx = 0 To 99
            If _XMLFile(Idx) = "" Then
                _XMLFile(Idx) = XMLFile
                Return Idx
            End If
            If _XMLFile(Idx).ToLower = XMLFile.ToLower Then
                Return Idx
            End If
        Next
        Return -1
    End Function
End Class
