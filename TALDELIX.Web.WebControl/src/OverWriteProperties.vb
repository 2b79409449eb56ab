' Applies property values from XML files in the web application's root folder to PopCalendar and
' PopCalendarMessageContainer controls. Each public entry point runs two passes. Pass 0 reads the
' default-property file and fills only properties that still equal a fixed starting value. Pass 1
' then reads the overwrite file and sets every property it names. GetIndex maps the pass and the
' control's application root to a slot in three parallel 100-by-2 arrays, ProcessXML loads or
' reuses the parsed XmlDocument for that slot and reloads it when the file's last write time
' changes, and the Str2* helpers convert node text, keeping the current value when the text does
' not convert.
Option Explicit On
Option Strict On

Imports System.Drawing
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml

''' <summary>
''' Keeps a cache per instance: the first array index is a slot chosen by GetIndex, the second is
''' the pass (0 or 1), and the three arrays must always be read and written with the same pair.
''' </summary>
Public Class OverWriteProperties
    ''' <summary>
    ''' An empty string marks a free slot; GetIndex claims the first free one, so slots fill from 0
    ''' upward and nothing here ever frees them again.
    ''' </summary>
    Private _XMLFile(99, 1) As String ' Name of file to load  --> [Control Index][OverWrite]
    ''' <summary>
    ''' Nothing means the file must be parsed on the next ProcessXML call; it is set back to Nothing
    ''' on a changed timestamp, a missing file or a failed parse.
    ''' </summary>
    Private _Document(99, 1) As XmlDocument ' XmlDocument with values loaded --> [Control Index][OverWrite]
    ''' <summary>
    ''' Last write time seen for the slot's file; it starts as DateTime.MinValue, so the first
    ''' timestamp check finds a difference and forces a load.
    ''' </summary>
    Private _FileDateTime(99, 1) As DateTime ' Updated when file is loaded to document --> [Control Index][OverWrite]

    ''' <summary>
    ''' Resets every slot in both pass columns; GetIndex relies on the empty strings to find free
    ''' slots.
    ''' </summary>
    Public Sub New()
        Dim i As Integer
        For idx As Integer = 0 To 1
            For i = 0 To 99
                _XMLFile(i, idx) = ""
                _Document(i, idx) = Nothing
                _FileDateTime(i, idx) = Nothing
            Next i
        Next idx
    End Sub

    ''' <summary>
    ''' Pass 0 must run before pass 1: pass 0 fills only properties still at their starting values,
    ''' and pass 1 then overrides anything named in the overwrite file, so an overwrite-file value
    ''' wins over both earlier settings and the default file.
    ''' </summary>
    Public Sub OverWriteCalendarProperties(ByVal _Calendar As PopCalendar)
        For i As Integer = 0 To 1
            InternalOverWriteCalendarProperties(_Calendar, i)
        Next i
    End Sub

    ''' <summary>
    ''' Applies the first PopCalendar element of the pass's file to one calendar; each recognised
    ''' child element name selects one property, text properties take the trimmed text as is, and
    ''' converted properties keep their value when conversion fails.
    ''' </summary>
    Private Sub InternalOverWriteCalendarProperties(ByVal _Calendar As PopCalendar, ByVal _OverWrite As Integer)
        Dim Index As Integer
        Dim xResult As XmlNode
        Dim ChildNode As XmlNode
        Dim strNodeName As String
        Dim strNodeValue As String

        ' Index -1 means all 100 slots for this pass already hold other file paths, so nothing is
        ' applied.
        Index = GetIndex(_Calendar, _OverWrite)
        If Index = -1 Then Exit Sub

        ' Returns Nothing when the file is missing, cannot be parsed, or has no PopCalendar
        ' element under a TALDELIX root, and the calendar is then left unchanged.
        xResult = ProcessXML(Index, _OverWrite, "/TALDELIX/PopCalendar")
        If xResult Is Nothing Then Exit Sub

        ' Only the first /TALDELIX/PopCalendar element is read. Unknown child names are ignored.
        ' In pass 1 a repeated name means the last one wins. In pass 0 a repeated name is
        ' applied only while the property still holds its built-in value.
        For Each ChildNode In xResult
            ' Names are lowered, so <BackColor> and <backcolor> reach the same branch; comment and
            ' text child nodes have names such as #comment, which match no branch.
            strNodeName = ChildNode.Name.Trim.ToLower
            strNodeValue = ChildNode.InnerText.Trim

            If strNodeName = "backcolor" Then
                ' ColorTranslator.ToHtml returns an empty string for Color.Empty, so in pass 0 the
                ' color is set only when none has been chosen yet.
                If _OverWrite = 1 OrElse ColorTranslator.ToHtml(_Calendar.BackColor) = "" Then
                    _Calendar.BackColor = Str2Color(_Calendar.BackColor, strNodeValue)
                End If
            ElseIf strNodeName = "blankfieldtext" Then
                If _OverWrite = 1 OrElse _Calendar.BlankFieldText.ToLower = "[ blank field ]" Then
                    _Calendar.BlankFieldText = strNodeValue
                End If
            ElseIf strNodeName = "bordercolor" Then
                If _OverWrite = 1 OrElse ColorTranslator.ToHtml(_Calendar.BorderColor) = "" Then
                    _Calendar.BorderColor = Str2Color(_Calendar.BorderColor, strNodeValue)
                End If
            ElseIf strNodeName = "borderstyle" Then
                If _OverWrite = 1 OrElse _Calendar.BorderStyle = BorderStyle.NotSet Then
                    ' Str2Enum returns the word's position in the list, and the cast depends on
                    ' that position equalling the enum value; for example "dashed" gives 3, which
                    ' is BorderStyle.Dashed, while an unlisted word keeps the current style.
                    _Calendar.BorderStyle = CType(Str2Enum(CInt(_Calendar.BorderStyle), strNodeValue, "notset,none,dotted,dashed,solid,double,groove,ridge,inset,outset"), BorderStyle)
                End If
            ElseIf strNodeName = "borderwidth" Then
                If _OverWrite = 1 OrElse _Calendar.BorderWidth.IsEmpty Then
                    _Calendar.BorderWidth = Str2Unit(_Calendar.BorderWidth, strNodeValue)
                End If
            ElseIf strNodeName = "buttons" Then
                If _OverWrite = 1 OrElse _Calendar.Buttons = "[<][>][m][y]  [x]" Then
                    ' Only the words buttons1 to buttons4 are accepted; they pick entries 0 to 3
                    ' of PopCalendar.GetButtons, and any other text keeps the current layout
                    ' string.
                    _Calendar.Buttons = Str2Buttons(_Calendar.Buttons, strNodeValue)
                End If
            ElseIf strNodeName = "carnivaltext" Then
                If _OverWrite = 1 OrElse _Calendar.CarnivalText.Trim = "" Then
                    _Calendar.CarnivalText = strNodeValue
                End If
            ElseIf strNodeName = "centurylimit" Then
                If _OverWrite = 1 OrElse _Calendar.CenturyLimit = 40 Then
                    _Calendar.CenturyLimit = Str2Int(_Calendar.CenturyLimit, strNodeValue)
                End If
            ElseIf strNodeName = "controlfocusonerror" Then
                ' For this and the other flags tested for True (KeepInside, SelectHoliday,
                ' SelectWeekend, ShowErrorMessage, ShowHolidays, ShowSpecialDay, ShowToday), pass
                ' 0 writes only while the flag is True, so the default file can turn them off but
                ' does not override a False set earlier.
                If _OverWrite = 1 OrElse _Calendar.ControlFocusOnError Then
                    _Calendar.ControlFocusOnError = Str2Bool(_Calendar.ControlFocusOnError, strNodeValue)
                End If
            ElseIf strNodeName = "cssclass" Then
                If _OverWrite = 1 OrElse _Calendar.CssClass.Trim = "" Then
                    _Calendar.CssClass = strNodeValue
                End If
            ElseIf strNodeName = "culture" Then
                If _OverWrite = 1 OrElse _Calendar.Culture.Trim = "" Then
                    _Calendar.Culture = strNodeValue
                End If
            ElseIf strNodeName = "daynameformat" Then
                If _OverWrite = 1 OrElse _Calendar.DayNameFormat = PopCalendar.DayNameFormatEnum.Short Then
                    ' The list order full, short, firstletter, firsttwoletters must match the
                    ' DayNameFormatEnum values: "full" becomes 0 and "short" becomes 1.
                    _Calendar.DayNameFormat = CType(Str2Enum(CInt(_Calendar.DayNameFormat), strNodeValue, "full,short,firstletter,firsttwoletters"), PopCalendar.DayNameFormatEnum)
                End If
            ElseIf strNodeName = "fade" Then
                If _OverWrite = 1 OrElse _Calendar.Fade = 0.0 Then
                    ' CDbl inside Str2Double parses with the current culture, so whether the file
                    ' must use a decimal point or a comma depends on the server's culture
                    ' settings.
                    _Calendar.Fade = Str2Double(_Calendar.Fade, strNodeValue)
                End If
            ElseIf strNodeName = "font-bold" OrElse strNodeName = "font.bold" Then
                If _OverWrite = 1 OrElse Not _Calendar.Font.Bold Then
                    _Calendar.Font.Bold = Str2Bool(_Calendar.Font.Bold, strNodeValue)
                End If
            ElseIf strNodeName = "font-italic" OrElse strNodeName = "font.italic" Then
                If _OverWrite = 1 OrElse Not _Calendar.Font.Italic Then
                    _Calendar.Font.Italic = Str2Bool(_Calendar.Font.Italic, strNodeValue)
                End If
            ElseIf strNodeName = "font-name" OrElse strNodeName = "font.name" Then
                If _OverWrite = 1 OrElse _Calendar.Font.Name.Trim = "" Then
                    _Calendar.Font.Name = strNodeValue
                End If
            ElseIf strNodeName = "font-overline" OrElse strNodeName = "font.overline" Then
                If _OverWrite = 1 OrElse Not _Calendar.Font.Overline Then
                    _Calendar.Font.Overline = Str2Bool(_Calendar.Font.Overline, strNodeValue)
                End If
            ElseIf strNodeName = "font-size" OrElse strNodeName = "font.size" Then
                If _OverWrite = 1 OrElse _Calendar.Font.Size.IsEmpty Then
                    ' Str2FontUnit reads a whole number as points: "10" gives 10pt, while "10pt"
                    ' fails CInt and keeps the current size.
                    _Calendar.Font.Size = Str2FontUnit(_Calendar.Font.Size, strNodeValue)
                End If
            ElseIf strNodeName = "font-strikeout" OrElse strNodeName = "font.strikeout" Then
                If _OverWrite = 1 OrElse Not _Calendar.Font.Strikeout Then
                    _Calendar.Font.Strikeout = Str2Bool(_Calendar.Font.Strikeout, strNodeValue)
                End If
            ElseIf strNodeName = "font-underline" OrElse strNodeName = "font.underline" Then
                If _OverWrite = 1 OrElse Not _Calendar.Font.Underline Then
                    _Calendar.Font.Underline = Str2Bool(_Calendar.Font.Underline, strNodeValue)
                End If
            ElseIf strNodeName = "forecolor" Then
                ' Pass 0 compares the ToString text with that of Color.Red, so only the named Red
                ' color matches; an ARGB color with the same components produces different text
                ' and is not replaced.
                If _OverWrite = 1 OrElse _Calendar.ForeColor.ToString = Color.Red.ToString Then
                    _Calendar.ForeColor = Str2Color(_Calendar.ForeColor, strNodeValue)
                End If
            ElseIf strNodeName = "format" Then
                If _OverWrite = 1 OrElse _Calendar.Format.Trim.ToLower = "dd mm yyyy" Then
                    _Calendar.Format = strNodeValue
                End If
            ElseIf strNodeName = "from-message" Or strNodeName = "from.message" Then
                If _OverWrite = 1 OrElse _Calendar.From.Message.Trim = "" Then
                    _Calendar.From.Message = strNodeValue
                End If
            ElseIf strNodeName = "goodfridaytext" Then
                If _OverWrite = 1 OrElse _Calendar.GoodFridayText.Trim = "" Then
                    _Calendar.GoodFridayText = strNodeValue
                End If
            ElseIf strNodeName = "holidaymessage" Then
                If _OverWrite = 1 OrElse _Calendar.HolidayMessage.Trim = "" Then
                    _Calendar.HolidayMessage = strNodeValue
                End If
            ElseIf strNodeName = "incrementx" Then
                If _OverWrite = 1 OrElse _Calendar.IncrementX = 0 Then
                    _Calendar.IncrementX = Str2Int(_Calendar.IncrementX, strNodeValue)
                End If
            ElseIf strNodeName = "incrementy" Then
                If _OverWrite = 1 OrElse _Calendar.IncrementY = 0 Then
                    _Calendar.IncrementY = Str2Int(_Calendar.IncrementY, strNodeValue)
                End If
            ElseIf strNodeName = "invaliddatemessage" Then
                If _OverWrite = 1 OrElse _Calendar.InvalidDateMessage.Trim = "" Then
                    _Calendar.InvalidDateMessage = strNodeValue
                End If
            ElseIf strNodeName = "keepinside" Then
                If _OverWrite = 1 OrElse _Calendar.KeepInside Then
                    _Calendar.KeepInside = Str2Bool(_Calendar.KeepInside, strNodeValue)
                End If
            ElseIf strNodeName = "messagealignment" Then
                If _OverWrite = 1 OrElse _Calendar.MessageAlignment = PopCalendar.MessageAlignmentEnum.UnderTextBoxControl Then
                    _Calendar.MessageAlignment = CType(Str2Enum(CInt(_Calendar.MessageAlignment), strNodeValue, "undertextboxcontrol,rightcalendarcontrol"), PopCalendar.MessageAlignmentEnum)
                End If
            ElseIf strNodeName = "messagecssclass" Then
                If _OverWrite = 1 OrElse _Calendar.MessageCssClass.Trim = "" Then
                    _Calendar.MessageCssClass = strNodeValue
                End If
            ElseIf strNodeName = "move" Then
                If _OverWrite = 1 OrElse Not _Calendar.Move Then
                    _Calendar.Move = Str2Bool(_Calendar.Move, strNodeValue)
                End If
            ElseIf strNodeName = "requireddatemessage" Then
                If _OverWrite = 1 OrElse _Calendar.RequiredDateMessage.Trim = "" Then
                    _Calendar.RequiredDateMessage = strNodeValue
                End If
            ElseIf strNodeName = "selectdatetext" Then
                If _OverWrite = 1 OrElse _Calendar.SelectDateText = "[Date]" Then
                    _Calendar.SelectDateText = strNodeValue
                End If
            ElseIf strNodeName = "selectholiday" Then
                If _OverWrite = 1 OrElse _Calendar.SelectHoliday Then
                    _Calendar.SelectHoliday = Str2Bool(_Calendar.SelectHoliday, strNodeValue)
                End If
            ElseIf strNodeName = "selectweekend" Then
                If _OverWrite = 1 OrElse _Calendar.SelectWeekend Then
                    _Calendar.SelectWeekend = Str2Bool(_Calendar.SelectWeekend, strNodeValue)
                End If
            ElseIf strNodeName = "separator" Then
                If _OverWrite = 1 OrElse _Calendar.Separator = "-" Then
                    _Calendar.Separator = strNodeValue
                End If
            ElseIf strNodeName = "shadow" Then
                If _OverWrite = 1 OrElse Not _Calendar.Shadow Then
                    _Calendar.Shadow = Str2Bool(_Calendar.Shadow, strNodeValue)
                End If
            ElseIf strNodeName = "showblankfieldtext" Then
                If _OverWrite = 1 OrElse Not _Calendar.ShowBlankFieldText Then
                    _Calendar.ShowBlankFieldText = Str2Bool(_Calendar.ShowBlankFieldText, strNodeValue)
                End If
            ElseIf strNodeName = "showcarnival" Then
                If _OverWrite = 1 OrElse _Calendar.ShowCarnival = "False" Then
                    ' ShowCarnival is a string property, so the node text is stored without
                    ' conversion; pass 0 replaces it only while it reads exactly "False".
                    ' ShowGoodFriday below works the same way.
                    _Calendar.ShowCarnival = strNodeValue
                End If
            ElseIf strNodeName = "showdaysoutofmonth" Then
                If _OverWrite = 1 OrElse Not _Calendar.ShowDaysOutOfMonth Then
                    _Calendar.ShowDaysOutOfMonth = Str2Bool(_Calendar.ShowDaysOutOfMonth, strNodeValue)
                End If
            ElseIf strNodeName = "showerrormessage" Then
                If _OverWrite = 1 OrElse _Calendar.ShowErrorMessage Then
                    _Calendar.ShowErrorMessage = Str2Bool(_Calendar.ShowErrorMessage, strNodeValue)
                End If
            ElseIf strNodeName = "showgoodfriday" Then
                If _OverWrite = 1 OrElse _Calendar.ShowGoodFriday = "False" Then
                    _Calendar.ShowGoodFriday = strNodeValue
                End If
            ElseIf strNodeName = "showholidays" Then
                If _OverWrite = 1 OrElse _Calendar.ShowHolidays Then
                    _Calendar.ShowHolidays = Str2Bool(_Calendar.ShowHolidays, strNodeValue)
                End If
            ElseIf strNodeName = "showmessagebox" Then
                If _OverWrite = 1 OrElse Not _Calendar.ShowMessageBox Then
                    _Calendar.ShowMessageBox = Str2Bool(_Calendar.ShowMessageBox, strNodeValue)
                End If
            ElseIf strNodeName = "showspecialday" Then
                If _OverWrite = 1 OrElse _Calendar.ShowSpecialDay Then
                    _Calendar.ShowSpecialDay = Str2Bool(_Calendar.ShowSpecialDay, strNodeValue)
                End If
            ElseIf strNodeName = "showtoday" Then
                If _OverWrite = 1 OrElse _Calendar.ShowToday Then
                    _Calendar.ShowToday = Str2Bool(_Calendar.ShowToday, strNodeValue)
                End If
            ElseIf strNodeName = "showweekend" Then
                If _OverWrite = 1 OrElse Not _Calendar.ShowWeekend Then
                    _Calendar.ShowWeekend = Str2Bool(_Calendar.ShowWeekend, strNodeValue)
                End If
            ElseIf strNodeName = "showweeknumber" Then
                If _OverWrite = 1 OrElse Not _Calendar.ShowWeekNumber Then
                    _Calendar.ShowWeekNumber = Str2Bool(_Calendar.ShowWeekNumber, strNodeValue)
                End If
            ElseIf strNodeName = "startat" Then
                If _OverWrite = 1 OrElse _Calendar.StartAt = PopCalendar.StartAtEnum.Default Then
                    ' The exact lowercase word default is tested before Str2Enum because the
                    ' weekday list has no such entry; another spelling such as Default goes to
                    ' Str2Enum, matches nothing and keeps the current value.
                    If strNodeValue = "default" Then
                        _Calendar.StartAt = PopCalendar.StartAtEnum.Default
                    Else
                        ' sunday maps to 0 through saturday to 6, and the cast assumes StartAtEnum
                        ' uses those same numbers for the days.
                        _Calendar.StartAt = CType(Str2Enum(CInt(_Calendar.StartAt), strNodeValue, "sunday,monday,tuesday,wednesday,thursday,friday,saturday"), PopCalendar.StartAtEnum)
                    End If
                End If
            ElseIf strNodeName = "textmessage" Then
                If _OverWrite = 1 OrElse _Calendar.TextMessage.Trim = "" Then
                    _Calendar.TextMessage = strNodeValue
                End If
            ElseIf strNodeName = "to-message" Or strNodeName = "to.message" Then
                If _OverWrite = 1 OrElse _Calendar.To.Message.Trim = "" Then
                    _Calendar.To.Message = strNodeValue
                End If
            ElseIf strNodeName = "todaytext" Then
                If _OverWrite = 1 OrElse _Calendar.TodayText.Trim = "[Today]" Then
                    _Calendar.TodayText = strNodeValue
                End If
            ElseIf strNodeName = "tooltip" Then
                If _OverWrite = 1 OrElse _Calendar.ToolTip.Trim = "" Then
                    _Calendar.ToolTip = strNodeValue
                End If
            ElseIf strNodeName = "weekend" Then
                If _OverWrite = 1 OrElse _Calendar.Weekend = PopCalendar.WeekendEnum.Saturday Then
                    ' Same weekday list as StartAt, so the cast assumes WeekendEnum numbers Sunday
                    ' as 0 through Saturday as 6.
                    _Calendar.Weekend = CType(Str2Enum(CInt(_Calendar.Weekend), strNodeValue, "sunday,monday,tuesday,wednesday,thursday,friday,saturday"), PopCalendar.WeekendEnum)
                End If
            ElseIf strNodeName = "weekenddays" Then
                If _OverWrite = 1 OrElse _Calendar.WeekendDays = 2 Then
                    _Calendar.WeekendDays = Str2Int(_Calendar.WeekendDays, strNodeValue)
                End If
            ElseIf strNodeName = "weekendmessage" Then
                If _OverWrite = 1 OrElse _Calendar.WeekendMessage.Trim = "" Then
                    _Calendar.WeekendMessage = strNodeValue
                End If
            ElseIf strNodeName = "weeknumberformula" Then
                If _OverWrite = 1 OrElse _Calendar.WeekNumberFormula = PopCalendar.WeekNumberFormulaEnum.Default Then
                    _Calendar.WeekNumberFormula = CType(Str2Enum(CInt(_Calendar.WeekNumberFormula), strNodeValue, "default,alwaysjanuary1isweek1"), PopCalendar.WeekNumberFormulaEnum)
                End If
            ElseIf strNodeName = "yearformat" Then
                If _OverWrite = 1 OrElse _Calendar.YearFormat.Trim.ToLower = "yyyy" Then
                    _Calendar.YearFormat = strNodeValue
                End If
            End If
        Next ChildNode
    End Sub

    ''' <summary>
    ''' Same two-pass order as for calendars: pass 0 fills starting values and pass 1 overrides.
    ''' </summary>
    Public Sub OverWriteMessageContainerProperties(ByVal _Container As PopCalendarMessageContainer)
        For i As Integer = 0 To 1
            InternalOverWriteMessageContainerProperties(_Container, i)
        Next i
    End Sub

    ''' <summary>
    ''' Applies the first PopCalendarMessageContainer element of the pass's file to one container,
    ''' with the same slot lookup and fallback rules as the calendar pass.
    ''' </summary>
    Private Sub InternalOverWriteMessageContainerProperties(ByVal _Container As PopCalendarMessageContainer, ByVal _OverWrite As Integer)
        Dim Index As Integer
        Dim xResult As XmlNode
        Dim ChildNode As XmlNode
        Dim strNodeName As String
        Dim strNodeValue As String

        Index = GetIndex(_Container, _OverWrite)
        If Index = -1 Then Exit Sub

        xResult = ProcessXML(Index, _OverWrite, "/TALDELIX/PopCalendarMessageContainer")
        If xResult Is Nothing Then Exit Sub

        For Each ChildNode In xResult
            ' Unlike the calendar pass, names and text are not trimmed here, so text with
            ' surrounding spaces such as " true " fails Str2Bool and keeps the current value.
            strNodeName = ChildNode.Name.ToLower
            strNodeValue = ChildNode.InnerText

            If strNodeName = "centertext" Then
                If _OverWrite = 1 OrElse Not _Container.CenterText Then
                    _Container.CenterText = Str2Bool(_Container.CenterText, strNodeValue)
                End If
            ElseIf strNodeName = "width" Then
                ' In pass 0 the width is set when it is empty or its value rounds to 125, whatever
                ' the unit type, so both 125px and 125% count as unchanged.
                If _OverWrite = 1 OrElse _Container.Width.IsEmpty OrElse CInt(_Container.Width.Value) = 125 Then
                    _Container.Width = Str2Unit(_Container.Width, strNodeValue)
                End If
            ElseIf strNodeName = "wraptext" Then
                If _OverWrite = 1 OrElse Not _Container.WrapText Then
                    _Container.WrapText = Str2Bool(_Container.WrapText, strNodeValue)
                End If
            End If
        Next ChildNode
    End Sub

#Region "Conversion Routines"

    ''' <summary>
    ''' Accepts only true or false in any letter case; any other text, such as 1 or yes, returns the
    ''' caller's current value.
    ''' </summary>
    Private Function Str2Bool(ByVal _ObjValue As Boolean, ByVal _StrValue As String) As Boolean
        If _StrValue.ToLower = "true" Then Return True
        If _StrValue.ToLower = "false" Then Return False
        Return _ObjValue
    End Function

    ''' <summary>
    ''' The whole text must convert with CInt and is always read as pixels: "120" gives 120px, while
    ''' "120px" or "50%" throws and the current unit is returned.
    ''' </summary>
    Private Function Str2Unit(ByVal _ObjValue As Unit, ByVal _StrValue As String) As Unit
        Try
            Return Unit.Pixel(CInt(_StrValue))
        Catch ex As Exception
        End Try
        Return _ObjValue
    End Function

    ''' <summary>
    ''' Same fallback as Str2Unit, but the number becomes a point size.
    ''' </summary>
    Private Function Str2FontUnit(ByVal _ObjValue As FontUnit, ByVal _StrValue As String) As FontUnit
        Try
            Return FontUnit.Point(CInt(_StrValue))
        Catch ex As Exception
        End Try
        Return _ObjValue
    End Function

    ''' <summary>
    ''' FromHtml accepts forms such as #RRGGBB and named colors like Navy; text it cannot read
    ''' throws and the current color is kept, while empty text yields Color.Empty.
    ''' </summary>
    Private Function Str2Color(ByVal _ObjValue As Color, ByVal _StrValue As String) As Color
        Try
            Return ColorTranslator.FromHtml(_StrValue)
        Catch ex As Exception

        End Try
        Return _ObjValue
    End Function

    ''' <summary>
    ''' GetButtons is read on each call and indexed by the position of the matched word, so it must
    ''' hold at least four entries for buttons4 to work.
    ''' </summary>
    Private Function Str2Buttons(ByVal _ObjValue As String, ByVal _StrValue As String) As String
        Dim ArrayValues() As String
        Dim Buttons As ArrayList

        Buttons = PopCalendar.GetButtons

        ArrayValues = "buttons1,buttons2,buttons3,buttons4".Split(","c)
        For idx As Integer = 0 To ArrayValues.Length - 1
            If _StrValue.ToLower = ArrayValues(idx) Then
                Return CType(Buttons(idx), String)
            End If
        Next idx

        Return _ObjValue
    End Function

    ''' <summary>
    ''' The lowered text is compared, so list entries must be lowercase; the returned index is
    ''' 0-based, for example "monday" in the weekday list gives 1, and no match returns _ObjValue,
    ''' the current enum value as an integer.
    ''' </summary>
    Private Function Str2Enum(ByVal _ObjValue As Integer, ByVal _StrValue As String, ByVal _Enum As String) As Integer
        Dim ArrayValues() As String

        ArrayValues = _Enum.Split(","c)

        Try
            For idx As Integer = 0 To ArrayValues.Length - 1
                If _StrValue.ToLower = ArrayValues(idx) Then
                    Return idx
                End If
            Next idx
        Catch ex As Exception
        End Try

        Return _ObjValue

    End Function

    ''' <summary>
    ''' CInt rounds fractional text to the nearest even integer, so "2.5" gives 2 and "3.5" gives 4;
    ''' text that is not numeric or is out of Integer range throws and the current value is kept.
    ''' </summary>
    Private Function Str2Int(ByVal _ObjValue As Integer, ByVal _StrValue As String) As Integer
        Try
            Return CInt(_StrValue)
        Catch ex As Exception
        End Try
        Return _ObjValue
    End Function

    ''' <summary>
    ''' Text that CDbl cannot parse throws and the current value is returned.
    ''' </summary>
    Private Function Str2Double(ByVal _ObjValue As Double, ByVal _StrValue As String) As Double
        Try
            Return CDbl(_StrValue)
        Catch ex As Exception
        End Try
        Return _ObjValue
    End Function

#End Region

#Region "XML Processing"

    ''' <summary>
    ''' Returns False and clears the cached document when the file's last write time differs from
    ''' the stored one (storing the new time first) or cannot be read; returns True when nothing
    ''' changed or no path is recorded for the slot.
    ''' </summary>
    Private Function VerifyFileDateTime(ByVal _idx As Integer, ByVal _OverWrite As Integer) As Boolean
        Dim FileDateTime As DateTime

        If _XMLFile(_idx, _OverWrite) <> "" Then
            Try
                FileDateTime = File.GetLastWriteTime(_XMLFile(_idx, _OverWrite))
                If FileDateTime <> _FileDateTime(_idx, _OverWrite) Then
                    _FileDateTime(_idx, _OverWrite) = FileDateTime
                    _Document(_idx, _OverWrite) = Nothing
                    Return False
                End If
            Catch ex As Exception
                _Document(_idx, _OverWrite) = Nothing
                Return False
            End Try
        End If
        Return True
    End Function

    Private Function ProcessXML( _
    ByVal _idx As Integer, _
    ByVal _OverWrite As Integer, _
    ByVal xPath As String) As XmlNode
        ' After this step, a Nothing document means the file must be parsed before nodes can be
        ' selected.
        If Not VerifyFileDateTime(_idx, _OverWrite) Then _Document(_idx, _OverWrite) = Nothing

        ' A file removed since the last call drops the cached document, so its values stop being
        ' applied.
        If File.Exists(_XMLFile(_idx, _OverWrite)) Then
            If _Document(_idx, _OverWrite) Is Nothing Then
                _Document(_idx, _OverWrite) = New XmlDocument
                ' With no resolver, Load does not fetch external DTDs or entities that the file
                ' references.
                _Document(_idx, _OverWrite).XmlResolver = Nothing
                Try
                    ' The time is stored before Load, so if parsing fails the next timestamp check
                    ' finds no change, the document stays Nothing, and parsing is tried again on
                    ' each call until the file loads.
                    _FileDateTime(_idx, _OverWrite) = File.GetLastWriteTime(_XMLFile(_idx, _OverWrite))
                    _Document(_idx, _OverWrite).Load(_XMLFile(_idx, _OverWrite))
                Catch ex As Exception
                    _Document(_idx, _OverWrite) = Nothing
                End Try
            End If
        Else
            _Document(_idx, _OverWrite) = Nothing
        End If

        If Not _Document(_idx, _OverWrite) Is Nothing Then
            Try
                Dim oDoc As XmlElement = _Document(_idx, _OverWrite).DocumentElement
                ' The path is absolute, so it is evaluated from the document root. The root
                ' element must be TALDELIX.
                Dim Nodes As XmlNodeList = oDoc.SelectNodes(xPath)
                If Nodes.Count > 0 Then
                    Return Nodes(0)
                End If
            Catch ex As Exception
            End Try
        End If
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Builds the pass's file path from the application root returned by MapPath("~") and finds its
    ''' slot; a case-insensitive match reuses the slot, so every control in one application shares
    ''' one cached document per pass, and a new path takes the first empty slot.
    ''' </summary>
    Private Function GetIndex(ByVal _Control As Control, ByVal _OverWrite As Integer) As Integer
        Dim XMLFile As String

        If _OverWrite = 0 Then
            ' Pass 0 reads the Default.Property file and pass 1 the Properties file, both directly
            ' in the application root folder.
            XMLFile = _Control.Page.MapPath("~") & "/TALDELIX.PopCalendar2008.Overwrite.Default.Property.xml"
        Else
            XMLFile = _Control.Page.MapPath("~") & "/TALDELIX.PopCalendar2008.Overwrite.Properties.xml"
        End If

        For idx As Integer = 0 To 99
            If _XMLFile(idx, _OverWrite) = "" Then
                _XMLFile(idx, _OverWrite) = XMLFile
                Return idx
            ElseIf _XMLFile(idx, _OverWrite).ToLower = XMLFile.ToLower Then
                Return idx
            End If
        Next idx
        ' Reached only when all 100 slots of this pass hold other paths; callers then skip the
        ' control.
        Return -1
    End Function
End Class
