' Attaches a pop-up date picker to a TextBox, or to a hidden buffer box it creates, writes the
' client script that configures the picker, and validates the typed date on the server. Settings
' from markup or code are read by PreRender, which wires the text box, a child validator and the
' script includes. Render then writes the icon and a startup script carrying culture names,
' ranges, holidays and special days. Dates move between text and DateTime through SelectedDate,
' GetDateValue and SetDateValue under Format, Separator and YearFormat. Many values are mirrored
' into short ViewState keys that LoadViewState, Load, PreRender and Render read and write in
' page-lifecycle order.
#Region " Namespaces "
Imports System
Imports System.IO
Imports System.Xml
Imports System.Drawing
Imports System.Text
Imports System.Drawing.Design
Imports System.Web
Imports System.Web.UI
Imports System.Reflection
Imports System.Web.UI.Design
Imports System.Web.UI.WebControls
Imports System.Globalization
Imports System.Web.UI.HtmlControls
Imports System.Drawing.Imaging
Imports System.ComponentModel

Imports System.Globalization.CultureInfo
Imports System.Threading.Thread
Imports System.Web.UI.ScriptManager
#End Region


#Region " Web Control "

''' <summary>
''' Implements IPostBackEventHandler so the event reference placed in the text box's PostBack
''' attribute during PreRender arrives in RaisePostBackEvent. Several base WebControl members are
''' shadowed by members with separate fields, so the base values stay untouched.
''' </summary>
<DefaultProperty("SelectedDate"), _
ToolboxData("<{0}:PopCalendar runat=server></{0}:PopCalendar>"), _
ToolboxBitmap(GetType(PopCalendar), "TALDELIX.Web.WebControl.PopCalendar.bmp"), _
Designer(GetType(PopCalendarDesigner)), _
DefaultEvent("SelectionChanged")> _
Public Class PopCalendar : Inherits System.Web.UI.WebControls.WebControl : Implements IPostBackEventHandler

#Region " Control Variable Definition "
#Region " Object Variable Definition "

    ''' <summary>
    ''' Raised only from RaisePostBackEvent, after SelectedDate has already been set to the posted
    ''' argument, so handlers can read SelectedDate or DateValue directly.
    ''' </summary>
    Public Event SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    ''' <summary>
    ''' Shared, so one value applies to every instance in the application domain and to every
    ''' request. When non-blank it replaces the folder search done by GetVirtualPath;
    ''' SetPathVariables resolves a leading "~" in it.
    ''' </summary>
    Public Shared JavaScriptCustomPath As String = ""

    ''' <summary>
    ''' Both shared objects serve every calendar in the application domain. OnInit hands each one
    ''' this calendar outside design mode, and Load hands this calendar to OverWriteProperties a
    ''' second time.
    ''' </summary>
    Public Shared OverWriteProperties As New OverWriteProperties
    Public Shared SpecialDates As New SpecialDates

    ''' <summary>
    ''' ID of the PopCalendarMessageContainer linked to this calendar by SetAllMessageContainer.
    ''' When it is blank, GetMessageErrorControl places the message under the text box or where
    ''' MessageAlignment says.
    ''' </summary>
    Private _MessageContainer As String = ""
    ''' <summary>
    ''' Becomes True once any SetAllMessageContainer walk reaches this calendar, whether or not a
    ''' container names it, so PreRender scans the naming container at most once per calendar.
    ''' </summary>
    Private _SetContainer As Boolean = False

    ''' <summary>
    ''' Date text exactly as typed or assigned, in the display format, not a parsed date. It is
    ''' mirrored into ViewState "TT".
    ''' </summary>
    Private _SelectedDate As String = ""
    ''' <summary>
    ''' Gate for the SelectedDate setter: while it is False, a blank assignment is ignored.
    ''' LoadViewState, RaisePostBackEvent and SetDateValue open it, and so does any non-blank value
    ''' passing through SelectedDate.
    ''' </summary>
    Private _LoadViewState As Boolean = False
    ''' <summary>
    ''' Lower and upper range bounds. Each can be today, a fixed date or another text box, plus an
    ''' Increment and a Message. The From, To and Control getters can overwrite their Date.
    ''' </summary>
    Private _From As New RangeFrom
    Private _To As New RangeTo
    ''' <summary>
    ''' Default, True and False are stored in ViewState "A" as "*", "T" and "F". In PreRender,
    ''' Default posts back only when the buffer box is in use.
    ''' </summary>
    Private _AutoPostBack As AutoPostBackEnum = AutoPostBackEnum.Default
    ''' <summary>
    ''' Starts as the first layout in GetButtons, list index 0. Render sends the index to the client
    ''' only when it is not 0.
    ''' </summary>
    Private _Buttons As String = CType(GetButtons()(0), String)

    ''' <summary>
    ''' Holds SpecialDaysObject1 and SpecialDaysObject2 items. They are written to the client in
    ''' Render and also checked on the server in ValidateCalendar when holidays are shown but not
    ''' selectable.
    ''' </summary>
    Private _Holidays As New ArrayList
    ''' <summary>
    ''' Holds SpecialDaysObject1, 2 and 3 items. In this class they are only written to the client
    ''' script; ValidateCalendar never reads them.
    ''' </summary>
    Private _SpecialDays As New ArrayList
    Private _StartAt As StartAtEnum = StartAtEnum.Default

    ''' <summary>
    ''' Starts as "-", the first entry of GetSeparator. GetDateValue splits the text on it and
    ''' GetCorrectFormat puts it between format tokens.
    ''' </summary>
    Private _Separator As String = CType(GetSeparator()(0), String)
    ''' <summary>
    ''' Starts as "dd mm yyyy", entry 1 of GetFormat. Tokens are separated by spaces so that
    ''' GetDateValue can split the format, and GetCorrectFormat swaps the spaces for Separator.
    ''' </summary>
    Private _Format As String = CType(GetFormat()(1), String)
    ''' <summary>
    ''' ID of the target TextBox. When it is blank, PreRender sets it to ID &amp; "_Buffer" and
    ''' keeps that value, so SelectedDate and LoadViewState recognise buffer mode by the "_Buffer"
    ''' substring.
    ''' </summary>
    Private _Control As String = ""
    Private _RequiredDate As Boolean = False
    Private _ToolTip As String = ""
    ''' <summary>
    ''' The From and To range fields are reset at the start of each PreRender, refilled there and
    ''' used only by the __PopCalAddCalendarRange call that Render writes.
    ''' </summary>
    Private _FromRange As String = ""
    Private _FromIncrement As Integer = 0
    Private _FromMessage As String = ""
    Private _ToRange As String = ""
    Private _ToIncrement As Integer = 0
    Private _ToMessage As String = ""

    ''' <summary>
    ''' Week-number display and its formula reach the client only as flags. The server uses neither.
    ''' </summary>
    Private _showWeekNumber As Boolean = False
    Private _WeekNumberFormula As WeekNumberFormulaEnum = WeekNumberFormulaEnum.Default

    Private _showToday As Boolean = True
    Private _showWeekend As Boolean = False
    Private _showHolidays As Boolean = True
    Private _showSpecialDay As Boolean = True

    ''' <summary>
    ''' With these two False, weekends and (if shown) holidays are disabled on the client and also
    ''' rejected by ValidateCalendar on the server.
    ''' </summary>
    Private _selectWeekend As Boolean = True
    Private _selectHoliday As Boolean = True
    Private _showDaysOutMonth As Boolean = False

    ''' <summary>
    ''' Both start as "False", entry 0 of GetCarnival. Only the value "Holiday" makes
    ''' ValidateCalendar reject the Easter-derived date.
    ''' </summary>
    Private _addCarnival As String = CType(GetCarnival()(0), String)
    Private _addGoodFriday As String = CType(GetCarnival()(0), String)

    ''' <summary>
    ''' Kept within 0 to 1 by the Fade setter; written to script only when not 0.
    ''' </summary>
    Private _fade As Double = 0
    Private _shadow As Boolean = False
    Private _move As Boolean = False
    Private _keepInside As Boolean = True

    Private _invalidDateMessage As String = ""
    Private _weekendMessage As String = ""
    Private _holidayMessage As String = ""

    Private _textMessage As String = ""
    Private _requiredDateMessage As String = ""
    ''' <summary>
    ''' When ShowBlankFieldText is True, Render sends this text, falling back to the literal default
    ''' if it is blank.
    ''' </summary>
    Private _ShowBlankFieldText As Boolean = False
    Private _BlankFieldText As String = "[ Blank Field ]"
    ''' <summary>
    ''' Result of the last validation. ValidateCalendar returns False at once if it is already
    ''' False. IsValid() resets it from the child validator.
    ''' </summary>
    Private _IsValid As Boolean = True
    ''' <summary>
    ''' Only when True is a ShowMessageBox attribute written on the error span.
    ''' </summary>
    Private _ShowMessageBox As Boolean = False
    ''' <summary>
    ''' Set by ValidateCalendar, copied to the validator's ErrorMessage in PreRender, and cleared in
    ''' Render once the show-message call has been written, so a message is announced on one render
    ''' only.
    ''' </summary>
    Private _ErrorMessage As String = ""

    ''' <summary>
    ''' True when the hidden buffer box is used in place of a page text box. Validator, message
    ''' markup and text-box attributes are skipped in that mode.
    ''' </summary>
    Private _BufferControl As Boolean = False
    ''' <summary>
    ''' Child validator created by AddValidatorControls. Every time Controls is cleared, its
    ''' ServerValidate handler is removed first and the field is set to Nothing, so all uses check
    ''' for Nothing.
    ''' </summary>
    Private _ValidateControl As PopCalCustomValidator = Nothing
    ''' <summary>
    ''' Client ID of the text box. It names the startup script key ("SS" &amp; value) and is the
    ''' argument of the client calls in Render.
    ''' </summary>
    Private _ClientControl As String = ""
    ''' <summary>
    ''' Set when GetDateValueFromControlRecursive finds a calendar bound to the requested box, so
    ''' the search stops even when that calendar's date is empty.
    ''' </summary>
    Private _FindControlRecursive As Boolean = False

    ' Compatibility DotNet Version 1.1
    Private _MessageAlignment As MessageAlignmentEnum = MessageAlignmentEnum.UnderTextBoxControl
    Private _VisitedControls As StringBuilder
    ''' <summary>
    ''' True once a date has been assigned through the SelectedDate setter, or cleared by
    ''' ValidateCalendar. LoadViewState then neither reads the posted value nor the "TT" entry, so
    ''' the assigned value is kept.
    ''' </summary>
    Private _SetSelectedDate As Boolean = False
    '----------------------------------------------

    Private _CssFile As String = ""
    ''' <summary>
    ''' Folder of the theme images, ending in "/", sent to the client as imgDir. SetPathVariables
    ''' fills it from CssClass.
    ''' </summary>
    Private _ImgDir As String = ""
    ''' <summary>
    ''' _Visible and _Enabled shadow the base properties. They hide or disable only the icon and the
    ''' buffer box, and are stored in ViewState "V" and "E".
    ''' </summary>
    Private _Visible As Boolean = True
    Private _Enabled As Boolean = True
    Private _CssClass As String = ""
    ''' <summary>
    ''' "Classic" when CssClass is blank. Render appends "Style" to it for the client class name,
    ''' e.g. "ClassicStyle".
    ''' </summary>
    Private _EffectiveCssClass As String = ""
    Private _MsgCssClass As String = ""
    ''' <summary>
    ''' Virtual folder holding the script files, CSS and icon images, computed by SetPathVariables
    ''' with no trailing "/".
    ''' </summary>
    Private _RutaJavaScripts As String = ""
    ''' <summary>
    ''' Minimum client library versions. PreRender's startup script compares them with the versions
    ''' the loaded scripts report, and GetAssemblyVersion lists them on the hidden span.
    ''' </summary>
    Private _JSMajorVersion As Integer = 1
    Private _JSMinorVersion As Double = 0.1
    Private _JSFMajorVersion As Integer = 1
    Private _JSFMinorVersion As Double = 0
    ''' <summary>
    ''' Fixed culture used whenever a Double is written into script, so numbers such as fade and the
    ''' version parts do not follow the request's culture.
    ''' </summary>
    Private _JSCulture As New CultureInfo("es-PA", False)
    ''' <summary>
    ''' These four style strings and the date-changed handler are written trimmed inside single
    ''' quotes in the startup script, and only when non-blank.
    ''' </summary>
    Private _ClientScriptDisabledDateStyle As String = ""
    Private _ClientScriptHolidayDateStyle As String = ""
    Private _ClientScriptSpecialDateStyle As String = ""
    Private _ClientScriptWeekendDateStyle As String = ""
    Private _ClientScriptOnDateChanged As String = ""
    ''' <summary>
    ''' The border, back and fore colour fields style the error-message span built by
    ''' GetMessageErrorControl, not the calendar icon. Empty colours and a zero border width leave
    ''' the matching CSS out.
    ''' </summary>
    Private _BorderWidth As Unit = Nothing
    Private _BorderStyle As BorderStyle = BorderStyle.NotSet
    Private _BorderColor As Color = Nothing
    Private _BackColor As Color = Nothing
    Private _ForeColor As Color = Color.Red
    ''' <summary>
    ''' Set by ClearErrorMessage. PreRender then blanks _ErrorMessage before handing it to the
    ''' validator.
    ''' </summary>
    Private _ClearErrorMessage As Boolean = False
    ''' <summary>
    ''' Culture name, optionally followed by a space and more text; OnInit stores "name
    ''' displayname". The Culture setter parses only the part before the first space.
    ''' </summary>
    Private _Culture As String = ""
    Private _DayNameFormat As DayNameFormatEnum = DayNameFormatEnum.Short
    ''' <summary>
    ''' Invariant culture until the Culture setter or OnInit replaces it. The four name arrays and
    ''' _FirstDayOfWeek below are copied from it and must be refreshed together whenever it changes.
    ''' </summary>
    Private _CalendarCulture As New CultureInfo("", False)
    Private _DayNames As String() = _CalendarCulture.DateTimeFormat.DayNames
    Private _AbbDayNames As String() = _CalendarCulture.DateTimeFormat.AbbreviatedDayNames
    Private _MonthNames As String() = _CalendarCulture.DateTimeFormat.MonthNames
    Private _AbbMonthNames As String() = _CalendarCulture.DateTimeFormat.AbbreviatedMonthNames
    ''' <summary>
    ''' The culture's first weekday as a number, 0 for Sunday. Render uses it when StartAt is
    ''' Default.
    ''' </summary>
    Private _FirstDayOfWeek As Integer = CType(_CalendarCulture.DateTimeFormat.FirstDayOfWeek, Integer)
    Private _TodayText As String = "[Today]"
    Private _GoodFridayText As String = ""
    Private _CarnivalText As String = ""
    Private _SelectDateText As String = "[Date]"
    ''' <summary>
    ''' Starts as "Server &amp; Client", entry 2 of GetScriptsValidators. The list index, not the
    ''' text, drives the behaviour: 0 no validator, 1 server only, 2 server and client.
    ''' </summary>
    Private _ScriptsValidators As String = CType(GetScriptsValidators()(2), String)
    Private _SetFocusOnError As Boolean = False
    Private _ValidationGroup As String = ""
    ''' <summary>
    ''' Two-digit years below this limit are read as 20xx, the others as 19xx. With 40, "24" becomes
    ''' 2024 and "75" becomes 1975.
    ''' </summary>
    Private _CenturyLimit As Integer = 40
    Private _YearFormat As String = "yyyy"
    ''' <summary>
    ''' First weekend day and how many days follow it. GetWeekend turns them into a digit string:
    ''' Saturday with 2 days gives "60".
    ''' </summary>
    Private _Weekend As WeekendEnum = WeekendEnum.Saturday
    Private _WeekendDays As Integer = 2
    Private _ShowErrorMessage As Boolean = True
    Private _IncrementX As Integer = 0
    Private _IncrementY As Integer = 0
    ''' <summary>
    ''' Cached at the start of PreRender's text-box work and read again in Render, so both phases
    ''' agree on whether an UpdatePanel is involved.
    ''' </summary>
    Private _ContentInUpdatePanel As Boolean = False
#End Region

#Region " Public Property "

    ''' <summary>
    ''' The value's enum name becomes part of the client array name (e.g. "DaysShort"), so each
    ''' format gets its own registered array per culture.
    ''' </summary>
    <Description("Format for day header text."), _
    Bindable(False), _
    DefaultValue(GetType(DayNameFormatEnum), "1"), _
    Category("Misc"), _
    Browsable(True)> _
    Public Property DayNameFormat() As DayNameFormatEnum
        Get
            Return _DayNameFormat
        End Get
        Set(ByVal value As DayNameFormatEnum)
            _DayNameFormat = value
        End Set
    End Property

    <Category("Calendar"), _
    Bindable(False), _
    DefaultValue(False), _
    Browsable(True)> _
    Public Property ShowDaysOutOfMonth() As Boolean
        Get
            Return _showDaysOutMonth
        End Get
        Set(ByVal value As Boolean)
            _showDaysOutMonth = value
        End Set
    End Property

    ''' <summary>
    ''' Only used when ShowBlankFieldText is True.
    ''' </summary>
    <Category("Calendar"), _
    Browsable(True), _
    DefaultValue("[ Blank Field ]"), _
    Bindable(False)> _
    Public Property BlankFieldText() As String
        Get
            Return _BlankFieldText
        End Get
        Set(ByVal value As String)
            _BlankFieldText = value
        End Set
    End Property

    <DefaultValue(False), _
    Bindable(False), _
    Category("Calendar"), _
    Browsable(True)> _
    Public Property ShowBlankFieldText() As Boolean
        Get
            Return _ShowBlankFieldText
        End Get
        Set(ByVal value As Boolean)
            _ShowBlankFieldText = value
        End Set
    End Property

    ''' <summary>
    ''' Client-side offset sent as incX, only when not 0. For right-to-left cultures Render reverses
    ''' its sign before sending it.
    ''' </summary>
    <Category("Position"), _
    DefaultValue(0), _
    Bindable(False), _
    Browsable(True)> _
    Public Property IncrementX() As Integer
        Get
            Return _IncrementX
        End Get
        Set(ByVal value As Integer)
            _IncrementX = value
        End Set
    End Property

    ''' <summary>
    ''' Client-side offset sent as incY, only when not 0.
    ''' </summary>
    <DefaultValue(0), _
    Bindable(False), _
    Category("Position"), _
    Browsable(True)> _
    Public Property IncrementY() As Integer
        Get
            Return _IncrementY
        End Get
        Set(ByVal value As Integer)
            _IncrementY = value
        End Set
    End Property

    ''' <summary>
    ''' Written unescaped inside single quotes in the startup script, so the text must not contain a
    ''' single quote.
    ''' </summary>
    <DefaultValue(""), _
    Category("Misc"), _
    Bindable(False), _
    Browsable(True)> _
    Public Property ClientScriptOnDateChanged() As String
        Get
            Return _ClientScriptOnDateChanged
        End Get
        Set(ByVal value As String)
            _ClientScriptOnDateChanged = value
        End Set
    End Property

    <Bindable(False), _
    Category("Misc"), _
    DefaultValue(""), _
    Browsable(True)> _
    Public Property ClientScriptDisabledDateStyle() As String
        Get
            Return _ClientScriptDisabledDateStyle
        End Get
        Set(ByVal value As String)
            _ClientScriptDisabledDateStyle = value
        End Set
    End Property

    <Category("Misc"), _
    Browsable(True), _
    Bindable(False), _
    DefaultValue("")> _
    Public Property ClientScriptHolidayDateStyle() As String
        Get
            Return _ClientScriptHolidayDateStyle
        End Get
        Set(ByVal value As String)
            _ClientScriptHolidayDateStyle = value
        End Set
    End Property

    <Browsable(True), _
    Category("Misc"), _
    DefaultValue(""), _
    Bindable(False)> _
    Public Property ClientScriptSpecialDateStyle() As String
        Get
            Return _ClientScriptSpecialDateStyle
        End Get
        Set(ByVal value As String)
            _ClientScriptSpecialDateStyle = value
        End Set
    End Property

    <Browsable(True), _
    Bindable(False), _
    DefaultValue(""), _
    Category("Misc")> _
    Public Property ClientScriptWeekendDateStyle() As String
        Get
            Return _ClientScriptWeekendDateStyle
        End Get
        Set(ByVal value As String)
            _ClientScriptWeekendDateStyle = value
        End Set
    End Property

    ''' <summary>
    ''' VerifyValueList keeps only listed layouts, matching without regard to case and storing the
    ''' list's own spelling. "[M][Y]  [X]" becomes "[m][y]  [x]", and anything unlisted becomes the
    ''' first layout.
    ''' </summary>
    <Bindable(False), _
    Description("Buttons Definition."), _
    Editor(GetType(CommonEditor), GetType(UITypeEditor)), _
    DefaultValue("[<][>][m][y]  [x]"), _
    Category("Misc"), _
    Browsable(True)> _
    Public Property Buttons() As String
        Get
            Return _Buttons
        End Get
        Set(ByVal value As String)
            _Buttons = VerifyValueList(value, GetButtons(), 0)
        End Set
    End Property

    ''' <summary>
    ''' Render replaces "[Today]" in this text with today's long date in the calendar culture. A
    ''' blank value falls back to the bare token.
    ''' </summary>
    <Bindable(False), _
    Description("Today information to display in the calendar."), _
    DefaultValue("[Today]"), _
    Category("Misc"), _
    Browsable(True)> _
    Public Property TodayText() As String
        Get
            Return _TodayText
        End Get
        Set(ByVal value As String)
            ' Stored first and then replaced when blank or whitespace, so the getter never returns
            ' an empty string.
            _TodayText = value
            If _TodayText.Trim = "" Then
                _TodayText = "[Today]"
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sent as selectDateMessage, with single quotes escaped, only when non-blank.
    ''' </summary>
    <Bindable(False), _
    Description("Show date to select in the status bar."), _
    DefaultValue("[Date]"), _
    Category("Misc"), _
    Browsable(True)> _
    Public Property SelectDateText() As String
        Get
            Return _SelectDateText
        End Get
        Set(ByVal value As String)
            _SelectDateText = value
        End Set
    End Property

    ''' <summary>
    ''' Sent as CarnivalString only when ShowCarnival is not "False".
    ''' </summary>
    <Category("Misc"), _
    Bindable(False), _
    Browsable(True), _
    Description("Carnival Tooltip Text."), _
    DefaultValue("")> _
    Public Property CarnivalText() As String
        Get
            Return _CarnivalText
        End Get
        Set(ByVal value As String)
            _CarnivalText = value
        End Set
    End Property

    ''' <summary>
    ''' Sent as GoodFridayString only when ShowGoodFriday is not "False".
    ''' </summary>
    <Description("Good Friday Tooltip Text."), _
    Bindable(False), _
    DefaultValue(""), _
    Category("Misc"), _
    Browsable(True)> _
    Public Property GoodFridayText() As String
        Get
            Return _GoodFridayText
        End Get
        Set(ByVal value As String)
            _GoodFridayText = value
        End Set
    End Property

    ''' <summary>
    ''' Getting parses SelectedDate through GetDateValue and yields DateTime.MinValue when the text
    ''' is empty or unreadable. Setting formats the date through SetDateValue, and MinValue clears
    ''' the text.
    ''' </summary>
    <Bindable(False), _
    Browsable(False), _
    Category("Behavior"), _
    DefaultValue(GetType(DateTime), "")> _
    Public Property DateValue() As DateTime
        Get
            Return GetDateValue()
        End Get
        Set(ByVal value As DateTime)
            SetDateValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Besides returning the ID, the getter overwrites a range bound's Date when that bound points
    ''' at this calendar's own text box.
    ''' </summary>
    <Browsable(True), _
    Bindable(False), _
    Category("Behavior"), _
    DefaultValue(""), _
    Description("Control to assign value."), _
    Editor(GetType(CommonEditor), GetType(UITypeEditor))> _
    Public Property Control() As String
        Get
            If _Control.Trim <> "" Then
                ' The comparison ignores case and surrounding spaces. A match pins From to
                ' 1900-01-01 or To to 2099-12-31.
                If _Control.Trim.ToLower = _From.Control.Trim.ToLower Then
                    _From.Date = New DateTime(1900, 1, 1)
                ElseIf _Control.Trim.ToLower = _To.Control.Trim.ToLower Then
                    _To.Date = New DateTime(2099, 12, 31)
                End If
            End If
            Return _Control
        End Get
        Set(ByVal value As String)
            _Control = value
        End Set
    End Property

    ''' <summary>
    ''' Both the getter and the setter push the value onto the validator, so a validator created
    ''' before or after the assignment ends up with the current value.
    ''' </summary>
    <Description("Whether the validator sets focus on the control when invalid."), _
    Bindable(False), _
    DefaultValue(False), _
    Category("Behavior"), _
    Browsable(True)> _
    Public Property ControlFocusOnError() As Boolean
        Get
            If _ValidateControl IsNot Nothing Then
                _ValidateControl.SetFocusOnError = _SetFocusOnError
            End If
            Return _SetFocusOnError
        End Get
        Set(ByVal value As Boolean)
            _SetFocusOnError = value
            If _ValidateControl IsNot Nothing Then
                _ValidateControl.SetFocusOnError = _SetFocusOnError
            End If
        End Set
    End Property

    ''' <summary>
    ''' Like ControlFocusOnError, the value is copied onto the validator on every get and set, so
    ''' the validator always carries the calendar's group.
    ''' </summary>
    <Browsable(True), _
    Category("Behavior"), _
    Description("The group to which the validator belongs."), _
    DefaultValue(""), _
    Bindable(False)> _
    Public Property ValidationGroup() As String
        Get
            If _ValidateControl IsNot Nothing Then
                _ValidateControl.ValidationGroup = _ValidationGroup
            End If
            Return _ValidationGroup
        End Get
        Set(ByVal value As String)
            _ValidationGroup = value
            If _ValidateControl IsNot Nothing Then
                _ValidateControl.ValidationGroup = _ValidationGroup
            End If
            ' A blank group is stored as "*" because LoadViewState treats "*" as "no group" and
            ' skips restoring it.
            If _ValidationGroup.Trim = "" Then
                Me.ViewState("G") = "*"
            Else
                Me.ViewState("G") = _ValidationGroup
            End If
        End Set
    End Property

    ''' <summary>
    ''' The mode is mirrored into ViewState "A" so LoadViewState can restore it across postbacks.
    ''' </summary>
    <Category("Behavior"), _
    Bindable(False), _
    DefaultValue(GetType(AutoPostBackEnum), "0"), _
    Description("Automatically postback to the server after the date is changed."), _
    Browsable(True)> _
    Public Property AutoPostBack() As AutoPostBackEnum
        Get
            Return _AutoPostBack
        End Get
        Set(ByVal value As AutoPostBackEnum)
            _AutoPostBack = value
            If _AutoPostBack = AutoPostBackEnum.True Then
                Me.ViewState("A") = "T"
            ElseIf _AutoPostBack = AutoPostBackEnum.False Then
                Me.ViewState("A") = "F"
            Else
                Me.ViewState("A") = "*"
            End If
        End Set
    End Property

    ''' <summary>
    ''' AccessKey, SkinID, EnableTheming, EnableViewState, TabIndex, Width and Height are shadowed
    ''' with setters that discard the value. Reads return the base value, and the designer hides
    ''' them.
    ''' </summary>
    <Bindable(False), _
    Browsable(False), _
    EditorBrowsable(EditorBrowsableState.Advanced), _
    DefaultValue("")> _
    Public Shadows Property AccessKey() As String
        Get
            Return MyBase.AccessKey
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Advanced), _
    DefaultValue(""), _
    Bindable(False), _
    Browsable(False)> _
    Public Shadows Property SkinID() As String
        Get
            Return MyBase.SkinID
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    <Bindable(False), _
    Browsable(False), _
    DefaultValue(True), _
    EditorBrowsable(EditorBrowsableState.Advanced)> _
    Public Shadows Property EnableTheming() As Boolean
        Get
            Return MyBase.EnableTheming
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    <Browsable(False), _
    DefaultValue(True), _
    Bindable(False), _
    EditorBrowsable(EditorBrowsableState.Advanced)> _
    Public Shadows Property EnableViewState() As Boolean
        Get
            Return MyBase.EnableViewState
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' When True, PreRender gives the text box a Required attribute and ValidateCalendar rejects a
    ''' blank box. The flag is mirrored into ViewState "R".
    ''' </summary>
    <Category("Behavior"), _
    Browsable(True), _
    DefaultValue(False), _
    Bindable(False), _
    Description("Required Date")> _
    Public Property RequiredDate() As Boolean
        Get
            Return _RequiredDate
        End Get
        Set(ByVal value As Boolean)
            _RequiredDate = value
            If _RequiredDate Then
                Me.ViewState("R") = "R"
            Else
                Me.ViewState("R") = "*"
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter normalises the text with VerifyValueList, so an unknown value becomes "Server
    ''' &amp; Client". It stores the list index ("0", "1" or "2") in ViewState "S", where
    ''' LoadViewState turns it back into text.
    ''' </summary>
    <Browsable(True), _
    Bindable(False), _
    Editor(GetType(CommonEditor), GetType(UITypeEditor)), _
    DefaultValue("Server & Client"), _
    Category("Behavior"), _
    Description("Enable Script Validators")> _
    Public Property ScriptsValidators() As String
        Get
            Return _ScriptsValidators
        End Get
        Set(ByVal value As String)
            _ScriptsValidators = VerifyValueList(value, GetScriptsValidators(), 2)
            Me.ViewState("S") = GetValueFromList(_ScriptsValidators, GetScriptsValidators(), 2).ToString
        End Set
    End Property

    ''' <summary>
    ''' False maps to "Server Only", not "No Validate", so server validation stays on.
    ''' </summary>
    <Description("Indicates whether to perform validation on the client in up-level browsers."), _
    Bindable(False), _
    EditorBrowsable(EditorBrowsableState.Advanced), _
    DefaultValue(True), _
    Category("Behavior"), _
    Browsable(False)> _
    Public Property EnableClientScriptValidators() As Boolean
        Get
            Return ScriptsValidators = "Server & Client"
        End Get
        Set(ByVal value As Boolean)
            If value Then
                ScriptsValidators = "Server & Client"
            Else
                ScriptsValidators = "Server Only"
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shadows the base property, so the base Enabled is never changed. False makes Render draw the
    ''' disabled icon without a click handler.
    ''' </summary>
    <DefaultValue(True), _
    Bindable(False), _
    Browsable(True), _
    Category("Behavior")> _
    Public Shadows Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            _Enabled = value
            If _Enabled Then
                Me.ViewState("E") = "E"
            Else
                Me.ViewState("E") = "*"
            End If
        End Set
    End Property

    <Bindable(False), _
    Browsable(False), _
    EditorBrowsable(EditorBrowsableState.Advanced), _
    DefaultValue(CShort(0))> _
    Public Shadows Property TabIndex() As Short
        Get
            Return MyBase.TabIndex
        End Get
        Set(ByVal value As Short)
        End Set
    End Property

    ''' <summary>
    ''' Kept apart from the base ToolTip. Render uses it as the icon's title and alt text after
    ''' replacing "[Format]" and "@@@" with the display format.
    ''' </summary>
    <Browsable(True), _
    Bindable(False), _
    DefaultValue(""), _
    Category("Behavior")> _
    Public Shadows Property ToolTip() As String
        Get
            Return _ToolTip
        End Get
        Set(ByVal value As String)
            _ToolTip = value
        End Set
    End Property

    ''' <summary>
    ''' Shadows the base property, so the control still reaches Render. False only drops the icon
    ''' span and is copied onto the buffer box.
    ''' </summary>
    <Category("Behavior"), _
    DefaultValue(True), _
    Browsable(True), _
    Bindable(False)> _
    Public Shadows Property Visible() As Boolean
        Get
            Return _Visible
        End Get
        Set(ByVal value As Boolean)
            _Visible = value
            If _Visible Then
                Me.ViewState("V") = "V"
            Else
                Me.ViewState("V") = "*"
            End If
        End Set
    End Property

    <DefaultValue(GetType(Unit), ""), _
    EditorBrowsable(EditorBrowsableState.Advanced), _
    Bindable(False), _
    Browsable(False)> _
    Public Shadows Property Width() As Unit
        Get
            Return MyBase.Width
        End Get
        Set(ByVal value As Unit)
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Advanced), _
    Browsable(False), _
    DefaultValue(GetType(Unit), ""), _
    Bindable(False)> _
    Public Shadows Property Height() As Unit
        Get
            Return MyBase.Height
        End Get
        Set(ByVal value As Unit)
        End Set
    End Property

    ''' <summary>
    ''' The getter can rewrite Date, as the Control getter does, and replaces the object with a
    ''' fresh RangeFrom when its ToString is empty. Range editing happens through the returned
    ''' object.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content), _
    Bindable(False), _
    DefaultValue(GetType(RangeFrom), ""), _
    Category("Range"), _
    Browsable(True)> _
    Public ReadOnly Property From() As RangeFrom
        Get
            If _From.Control.Trim <> "" AndAlso _Control.Trim.ToLower = _From.Control.Trim.ToLower Then
                _From.Date = New DateTime(1900, 1, 1)
            End If
            If _From.ToString = "" Then
                _From = New RangeFrom
            End If
            Return _From
        End Get
    End Property

    ''' <summary>
    ''' Mirror of From for the upper bound, pinning Date to 2099-12-31 when To.Control is this
    ''' calendar's own box.
    ''' </summary>
    <Category("Range"), _
    Browsable(True), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Content), _
    DefaultValue(GetType(RangeTo), ""), _
    Bindable(False)> _
    Public ReadOnly Property [To]() As RangeTo
        Get
            If _To.Control.Trim <> "" AndAlso _Control.Trim.ToLower = _To.Control.Trim.ToLower Then
                _To.Date = New DateTime(2099, 12, 31)
            End If
            If _To.ToString = "" Then
                _To = New RangeTo
            End If
            Return _To
        End Get
    End Property

    ''' <summary>
    ''' Font of the error span, read by GetMessageErrorControl. LoadViewState saves and reapplies it
    ''' around the base view-state load, so view state cannot replace it.
    ''' </summary>
    <Browsable(True), _
    Bindable(False), _
    Category("Message"), _
    Description("The font used for the text withing the error message.")> _
    Public Shadows ReadOnly Property Font() As FontInfo
        Get
            Return MyBase.Font
        End Get
    End Property

    ''' <summary>
    ''' Written as the error span's class attribute, trimmed, only when non-blank.
    ''' </summary>
    <Description("CSS Class name applied to the error message."), _
    Bindable(False), _
    DefaultValue(""), _
    Category("Message"), _
    Browsable(True)> _
    Public Property MessageCssClass() As String
        Get
            Return _MsgCssClass
        End Get
        Set(ByVal value As String)
            _MsgCssClass = value
        End Set
    End Property

    <Bindable(False), _
    Category("Message"), _
    Browsable(True), _
    Description("Border width of the error message."), _
    DefaultValue(GetType(Unit), "")> _
    Public Shadows Property BorderWidth() As Unit
        Get
            Return _BorderWidth
        End Get
        Set(ByVal value As Unit)
            _BorderWidth = value
        End Set
    End Property

    <Browsable(True), _
    Category("Message"), _
    Description("Border color of the error message."), _
    DefaultValue(GetType(Color), ""), _
    Bindable(False)> _
    Public Shadows Property BorderColor() As Color
        Get
            Return _BorderColor
        End Get
        Set(ByVal value As Color)
            _BorderColor = value
        End Set
    End Property

    <Category("Message"), _
    Browsable(True), _
    DefaultValue(GetType(BorderStyle), "0"), _
    Bindable(False), _
    Description("Border style of the error message.")> _
    Public Shadows Property BorderStyle() As BorderStyle
        Get
            Return _BorderStyle
        End Get
        Set(ByVal value As BorderStyle)
            _BorderStyle = value
        End Set
    End Property

    <Bindable(False), _
    Category("Message"), _
    Browsable(True), _
    Description("Foreground color of the error message."), _
    DefaultValue(GetType(Color), "Red")> _
    Public Shadows Property ForeColor() As Color
        Get
            Return _ForeColor
        End Get
        Set(ByVal value As Color)
            _ForeColor = value
        End Set
    End Property

    <Browsable(True), _
    Bindable(False), _
    DefaultValue(GetType(Color), ""), _
    Category("Message"), _
    Description("Background color of the error message.")> _
    Public Shadows Property BackColor() As Color
        Get
            Return _BackColor
        End Get
        Set(ByVal value As Color)
            _BackColor = value
        End Set
    End Property

    <Browsable(True), _
    Bindable(False), _
    Description("Show message box."), _
    DefaultValue(False), _
    Category("Message")> _
    Public Property ShowMessageBox() As Boolean
        Get
            Return _ShowMessageBox
        End Get
        Set(ByVal value As Boolean)
            _ShowMessageBox = value
        End Set
    End Property

    ''' <summary>
    ''' False sets the validator's Display to None and adds a ShowErrorMessage attribute on the
    ''' span.
    ''' </summary>
    <Browsable(True), _
    DefaultValue(True), _
    Category("Message"), _
    Description("Show error message."), _
    Bindable(False)> _
    Public Property ShowErrorMessage() As Boolean
        Get
            Return _ShowErrorMessage
        End Get
        Set(ByVal value As Boolean)
            _ShowErrorMessage = value
        End Set
    End Property

    ''' <summary>
    ''' When blank, ValidateCalendar uses "Date is Required" and PreRender adds no attribute.
    ''' Otherwise the text goes to the text box with double quotes turned into &amp;quot;.
    ''' </summary>
    <DefaultValue(""), _
    Category("Message"), _
    Browsable(True), _
    Bindable(False), _
    Description("Required date error message.")> _
    Public Property RequiredDateMessage() As String
        Get
            Return _requiredDateMessage
        End Get
        Set(ByVal value As String)
            _requiredDateMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Becomes the validator's Text in PreRender, so it is the span's inner content; a TextMessage
    ''' attribute is added when non-blank.
    ''' </summary>
    <Category("Message"), _
    Bindable(False), _
    Description("The text to be shown for the error message."), _
    DefaultValue(""), _
    Browsable(True)> _
    Public Property TextMessage() As String
        Get
            Return _textMessage
        End Get
        Set(ByVal value As String)
            _textMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Used when the box has text that GetDateValue cannot parse. When blank, "Invalid Date" is
    ''' used.
    ''' </summary>
    <Description("Invalid date error message."), _
    Bindable(False), _
    DefaultValue(""), _
    Category("Message"), _
    Browsable(True)> _
    Public Property InvalidDateMessage() As String
        Get
            Return _invalidDateMessage
        End Get
        Set(ByVal value As String)
            _invalidDateMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Used when the date hits a holiday, Carnival or Good Friday while those are not selectable.
    ''' When blank, "Disabled Holidays" is used.
    ''' </summary>
    <Bindable(False), _
    Description("Holiday error message."), _
    DefaultValue(""), _
    Category("Message"), _
    Browsable(True)> _
    Public Property HolidayMessage() As String
        Get
            Return _holidayMessage
        End Get
        Set(ByVal value As String)
            _holidayMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Used when a weekend date is picked while SelectWeekend is False. When blank, "Disabled
    ''' Weekends" is used.
    ''' </summary>
    <Browsable(True), _
    DefaultValue(""), _
    Category("Message"), _
    Description("Weekend error message."), _
    Bindable(False)> _
    Public Property WeekendMessage() As String
        Get
            Return _weekendMessage
        End Get
        Set(ByVal value As String)
            _weekendMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Written on the span only when it differs from UnderTextBoxControl, and ignored when a
    ''' message container is linked.
    ''' </summary>
    <Description("Error message alignment."), _
    Bindable(False), _
    DefaultValue(GetType(MessageAlignmentEnum), "0"), _
    Category("Message"), _
    Browsable(True)> _
    Public Property MessageAlignment() As MessageAlignmentEnum
        Get
            Return _MessageAlignment
        End Get
        Set(ByVal value As MessageAlignmentEnum)
            _MessageAlignment = value
        End Set
    End Property

    ''' <summary>
    ''' Only AlwaysJanuary1IsWeek1 is sent, as weekNumberFormula=1. Default sends nothing.
    ''' </summary>
    <Bindable(False), _
    Description("Week Number Calculation."), _
    DefaultValue(GetType(WeekNumberFormulaEnum), "0"), _
    Category("Calendar"), _
    Browsable(True)> _
    Public Property WeekNumberFormula() As WeekNumberFormulaEnum
        Get
            Return _WeekNumberFormula
        End Get
        Set(ByVal value As WeekNumberFormulaEnum)
            _WeekNumberFormula = value
        End Set
    End Property

    ''' <summary>
    ''' Text of the date in the display format. Reads prefer the live text box, and writes copy into
    ''' it; both sides keep ViewState "TT" in step.
    ''' </summary>
    <Category("Calendar"), _
    Bindable(False), _
    DefaultValue(""), _
    Browsable(False)> _
    Public Property SelectedDate() As String
        Get
            ' The buffer box is skipped because its text is itself filled from SelectedDate in
            ' PreRender.
            If _Control.Trim <> "" AndAlso _Control.IndexOf("_Buffer") = -1 Then
                Dim _TextBox As TextBox = CType(Me.FindControl(_Control), TextBox)
                If _TextBox IsNot Nothing Then
                    _SelectedDate = _TextBox.Text
                End If
            End If
            ' A non-blank value opens the setter gate, and from then on the value is mirrored into
            ' "TT".
            If _SelectedDate.Trim <> "" Then
                _LoadViewState = True
            End If
            If _LoadViewState Then
                Me.ViewState("TT") = _SelectedDate
            End If
            Return _SelectedDate
        End Get
        Set(ByVal value As String)
            ' A blank value is accepted only after the gate has opened, so an early blank
            ' assignment cannot wipe a date.
            If value.Trim <> "" Then
                _LoadViewState = True
            End If
            If _LoadViewState Then
                _SelectedDate = value
                If _Control.Trim <> "" Then
                    Dim _TextBox As TextBox = CType(Me.FindControl(_Control), TextBox)
                    If _TextBox IsNot Nothing Then
                        _TextBox.Text = _SelectedDate
                    End If
                End If
                ' Marks the date as explicitly set so that LoadViewState will not overwrite it
                ' from the request or from "TT".
                _SetSelectedDate = True
                Me.ViewState("TT") = _SelectedDate
            End If
        End Set
    End Property

    <Bindable(False), _
    DefaultValue(""), _
    Category("Calendar"), _
    Browsable(True)> _
    Public Shadows Property CssClass() As String
        Get
            Return _CssClass
        End Get
        Set(ByVal value As String)
            _CssClass = value
        End Set
    End Property

    ''' <summary>
    ''' Normalised with VerifyValueList. Anything not in GetSeparator becomes "-".
    ''' </summary>
    <Category("Calendar"), _
    Bindable(False), _
    Browsable(True), _
    DefaultValue("-"), _
    Description("Separator."), _
    Editor(GetType(CommonEditor), GetType(UITypeEditor))> _
    Public Property Separator() As String
        Get
            Return _Separator
        End Get
        Set(ByVal value As String)
            _Separator = VerifyValueList(value, GetSeparator(), 0)
        End Set
    End Property

    ''' <summary>
    ''' The setter parses only the text before the first space. An unknown culture falls back to the
    ''' invariant culture and clears the property, and the name arrays are refreshed in both cases.
    ''' </summary>
    <Browsable(True), _
    Category("Calendar"), _
    Description("Culture applied to the control."), _
    Bindable(False), _
    Editor(GetType(CommonEditor), GetType(UITypeEditor)), _
    DefaultValue("")> _
    Public Property Culture() As String
        Get
            Return _Culture
        End Get
        Set(ByVal value As String)
            Dim _Parts() As String
            ' "en-US English (United States)" splits into parts whose first, "en-US", is the
            ' culture name.
            _Parts = value.Split(" "c)
            Try
                _CalendarCulture = New CultureInfo(_Parts(0).ToString, False)
                _Culture = value
            Catch ex As Exception
                _CalendarCulture = New CultureInfo("", False)
                _Culture = ""
            End Try
            _DayNames = _CalendarCulture.DateTimeFormat.DayNames
            _AbbDayNames = _CalendarCulture.DateTimeFormat.AbbreviatedDayNames
            _MonthNames = _CalendarCulture.DateTimeFormat.MonthNames
            _AbbMonthNames = _CalendarCulture.DateTimeFormat.AbbreviatedMonthNames
            _FirstDayOfWeek = CType(_CalendarCulture.DateTimeFormat.FirstDayOfWeek, Integer)
        End Set
    End Property

    ''' <summary>
    ''' Normalised with VerifyValueList. Anything not in GetFormat becomes "dd mm yyyy", entry 1.
    ''' </summary>
    <Browsable(True), _
    Bindable(False), _
    DefaultValue("dd mm yyyy"), _
    Category("Calendar"), _
    Editor(GetType(CommonEditor), GetType(UITypeEditor)), _
    Description("Format.")> _
    Public Property Format() As String
        Get
            Return _Format
        End Get
        Set(ByVal value As String)
            _Format = VerifyValueList(value, GetFormat(), 1)
        End Set
    End Property

    ''' <summary>
    ''' Normalised against GetYearFormat. Anything unknown becomes "yyyy", entry 1.
    ''' </summary>
    <Description("Year Format."), _
    Category("Calendar"), _
    Bindable(False), _
    Browsable(True), _
    Editor(GetType(CommonEditor), GetType(UITypeEditor)), _
    DefaultValue("yyyy")> _
    Public Property YearFormat() As String
        Get
            Return _YearFormat
        End Get
        Set(ByVal value As String)
            _YearFormat = VerifyValueList(value, GetYearFormat(), 1)
        End Set
    End Property

    ''' <summary>
    ''' Values outside 0 to 99 are ignored and the previous limit is kept.
    ''' </summary>
    <Category("Calendar"), _
    Bindable(False), _
    DefaultValue(40), _
    Description("Century Limit."), _
    Browsable(True)> _
    Public Property CenturyLimit() As Integer
        Get
            Return _CenturyLimit
        End Get
        Set(ByVal value As Integer)
            If value >= 0 And value <= 99 Then
                _CenturyLimit = value
            End If
        End Set
    End Property

    <Bindable(False), _
    Category("Calendar"), _
    Browsable(True), _
    Description("Enable to display the week number."), _
    DefaultValue(False)> _
    Public Property ShowWeekNumber() As Boolean
        Get
            Return _showWeekNumber
        End Get
        Set(ByVal value As Boolean)
            _showWeekNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Default (-1) makes Render send the culture's first day of week. Any other value is sent as
    ''' its number.
    ''' </summary>
    <Bindable(False), _
    Description("Set the first day of the week."), _
    DefaultValue(GetType(StartAtEnum), "-1"), _
    Category("Calendar"), _
    Browsable(True)> _
    Public Property StartAt() As StartAtEnum
        Get
            Return _StartAt
        End Get
        Set(ByVal value As StartAtEnum)
            _StartAt = value
        End Set
    End Property

    ''' <summary>
    ''' First day of the weekend. It combines with WeekendDays in GetWeekend.
    ''' </summary>
    <Description("Weekend Definition."), _
    DefaultValue(GetType(WeekendEnum), "6"), _
    Category("Calendar"), _
    Browsable(True), _
    Bindable(False)> _
    Public Property Weekend() As WeekendEnum
        Get
            Return _Weekend
        End Get
        Set(ByVal value As WeekendEnum)
            _Weekend = value
        End Set
    End Property

    <Category("Calendar"), _
    Description("Weekend Days."), _
    DefaultValue(GetType(Integer), "2"), _
    Browsable(True), _
    Bindable(False)> _
    Public Property WeekendDays() As Integer
        Get
            Return _WeekendDays
        End Get
        Set(ByVal value As Integer)
            ' Kept within 1 to 6 so that GetWeekend's Substring, starting at most at 6, stays
            ' inside its 14-character string.
            _WeekendDays = value
            If _WeekendDays < 1 Then
                _WeekendDays = 1
            ElseIf _WeekendDays > 6 Then
                _WeekendDays = 6
            End If
        End Set
    End Property

    <Browsable(True), _
    Bindable(False), _
    DefaultValue(True), _
    Category("Calendar"), _
    Description("Enable to display the today message.")> _
    Public Property ShowToday() As Boolean
        Get
            Return _showToday
        End Get
        Set(ByVal value As Boolean)
            _showToday = value
        End Set
    End Property

    <Browsable(True), _
    Description("Enable to show the weekends."), _
    Bindable(False), _
    DefaultValue(False), _
    Category("Calendar")> _
    Public Property ShowWeekend() As Boolean
        Get
            Return _showWeekend
        End Get
        Set(ByVal value As Boolean)
            _showWeekend = value
        End Set
    End Property

    <Browsable(True), _
    Bindable(False), _
    DefaultValue(True), _
    Category("Calendar"), _
    Description("Enable to display the holidays.")> _
    Public Property ShowHolidays() As Boolean
        Get
            Return _showHolidays
        End Get
        Set(ByVal value As Boolean)
            _showHolidays = value
        End Set
    End Property

    <Browsable(True), _
    DefaultValue(True), _
    Category("Calendar"), _
    Bindable(False), _
    Description("Enable to display the special days.")> _
    Public Property ShowSpecialDay() As Boolean
        Get
            Return _showSpecialDay
        End Get
        Set(ByVal value As Boolean)
            _showSpecialDay = value
        End Set
    End Property

    <DefaultValue(True), _
    Category("Calendar"), _
    Browsable(True), _
    Bindable(False), _
    Description("Enable to select the weekends.")> _
    Public Property SelectWeekend() As Boolean
        Get
            Return _selectWeekend
        End Get
        Set(ByVal value As Boolean)
            _selectWeekend = value
        End Set
    End Property

    <Browsable(True), _
    Description("Enable to select the holidays."), _
    Category("Calendar"), _
    Bindable(False), _
    DefaultValue(True)> _
    Public Property SelectHoliday() As Boolean
        Get
            Return _selectHoliday
        End Get
        Set(ByVal value As Boolean)
            _selectHoliday = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts any text: "true" in any case means "Holiday", and other text is normalised against
    ''' GetCarnival, defaulting to "False".
    ''' </summary>
    <DefaultValue("False"), _
    Bindable(False), _
    Editor(GetType(CommonEditor), GetType(UITypeEditor)), _
    Description("Enable to display the Carnival."), _
    Browsable(True), _
    Category("Calendar")> _
    Public Property ShowCarnival() As String
        Get
            Return _addCarnival
        End Get
        Set(ByVal value As String)
            If value.ToLower = "true" Then
                _addCarnival = CType(GetCarnival()(1), String)
            Else
                _addCarnival = VerifyValueList(value, GetCarnival(), 0)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same rules as ShowCarnival, with the same "False", "Holiday" and "Special Day" list.
    ''' </summary>
    <Editor(GetType(CommonEditor), GetType(UITypeEditor)), _
    Description("Enable to display the Good Friday."), _
    Category("Calendar"), _
    DefaultValue("False"), _
    Browsable(True), _
    Bindable(False)> _
    Public Property ShowGoodFriday() As String
        Get
            Return _addGoodFriday
        End Get
        Set(ByVal value As String)
            If value.ToLower = "true" Then
                _addGoodFriday = CType(GetCarnival()(1), String)
            Else
                _addGoodFriday = VerifyValueList(value, GetCarnival(), 0)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Always reads as an empty string, and assignments are discarded.
    ''' </summary>
    <Bindable(False), _
    EditorBrowsable(EditorBrowsableState.Advanced), _
    Category("Calendar"), _
    DefaultValue(""), _
    Browsable(False)> _
    Public Property Language() As String
        Get
            Return ""
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    ''' <summary>
    ''' Values below 0 become 0 and values above 1 become 1.
    ''' </summary>
    <Description("Show the calendar using a display effects."), _
    Bindable(False), _
    DefaultValue(GetType(Double), "0"), _
    Category("Calendar"), _
    Browsable(True)> _
    Public Property Fade() As Double
        Get
            Return _fade
        End Get
        Set(ByVal value As Double)
            _fade = value
            If _fade < 0 Then
                _fade = 0
            ElseIf _fade > 1 Then
                _fade = 1
            End If
        End Set
    End Property

    <Bindable(False), _
    Description("Show a Shadow"), _
    Category("Calendar"), _
    Browsable(True), _
    DefaultValue(False)> _
    Public Property Shadow() As Boolean
        Get
            Return _shadow
        End Get
        Set(ByVal value As Boolean)
            _shadow = value
        End Set
    End Property

    <Description("Enable to move the calendar."), _
    DefaultValue(False), _
    Category("Calendar"), _
    Browsable(True), _
    Bindable(False)> _
    Public Property Move() As Boolean
        Get
            Return _move
        End Get
        Set(ByVal value As Boolean)
            _move = value
        End Set
    End Property

    <Bindable(False), _
    DefaultValue(True), _
    Category("Calendar"), _
    Browsable(True), _
    Description("Keep the calendar inside the window.")> _
    Public Property KeepInside() As Boolean
        Get
            Return _keepInside
        End Get
        Set(ByVal value As Boolean)
            _keepInside = value
        End Set
    End Property

#Region " Compatibility DotNet Version 1.1 "

    ''' <summary>
    ''' CustomValidator whose Render writes no markup of its own: it only registers expando
    ''' attributes and the validator declaration. Its visible span comes from Content, called
    ''' through GetMessageErrorControl.
    ''' </summary>
    Private Class PopCalCustomValidator : Inherits CustomValidator

#Region " Private Text "

        Friend PopCalID As String = ""

#End Region

        ''' <summary>
        ''' Registers the same expandos a base validator would, but with the calendar's group and
        ''' focus setting and a fixed client evaluation function.
        ''' </summary>
        Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)

            If Me.DesignMode Then
                Return
            End If

            Dim _Calendar As PopCalendar
            Dim _Enabled As Boolean

            ' PopCalID is the calendar's ID, resolved from the validator's position in the tree.
            ' When it is not found, the focus and group expandos are skipped.
            _Calendar = CType(Me.FindControl(PopCalID), PopCalendar)
            _Enabled = Me.Enabled()

            ' The validator is briefly enabled so its expandos and declaration are registered even
            ' while disabled. Its original state is restored at the end.
            If Not _Enabled Then
                Me.Enabled = True
            End If

            If (Me.PropertiesValid AndAlso Me.RenderUplevel) Then
                If (Me.ControlToValidate.Length > 0) Then
                    Me.Page.ClientScript.RegisterExpandoAttribute(Me.ClientID, "controltovalidate", MyBase.GetControlRenderID(Me.ControlToValidate), True)
                End If
                If _Calendar IsNot Nothing AndAlso _Calendar.ControlFocusOnError Then
                    Me.Page.ClientScript.RegisterExpandoAttribute(Me.ClientID, "focusOnError", "t", False)
                End If

                Me.Page.ClientScript.RegisterExpandoAttribute(Me.ClientID, "errormessage", Me.ErrorMessage, True)

                Dim _Display As ValidatorDisplay = Me.Display
                ' Static display is left unset, so only other modes get a display expando.
                If _Display <> ValidatorDisplay.Static Then
                    Me.Page.ClientScript.RegisterExpandoAttribute(Me.ClientID, "display", PropertyConverter.EnumToString(GetType(ValidatorDisplay), _Display), False)
                End If

                If (Not Me.IsValid) Then
                    Me.Page.ClientScript.RegisterExpandoAttribute(Me.ClientID, "isvalid", "False", False)
                End If

                If _Calendar IsNot Nothing AndAlso (_Calendar.ValidationGroup.Length > 0) Then
                    Me.Page.ClientScript.RegisterExpandoAttribute(Me.ClientID, "validationGroup", _Calendar.ValidationGroup, True)
                End If

                ' The client evaluation function is always this fixed name. Any
                ' ClientValidationFunction set by AddValidatorControls is passed separately.
                Me.Page.ClientScript.RegisterExpandoAttribute(Me.ClientID, "evaluationfunction", "__PopCalCustomValidatorEvaluateIsValid", False)

                If (Me.ClientValidationFunction.Length > 0) Then
                    Me.Page.ClientScript.RegisterExpandoAttribute(Me.ClientID, "clientvalidationfunction", Me.ClientValidationFunction, True)
                End If

                ' Registers the validator with the page's client validator list so that
                ' client-side submit validation includes it.
                Me.RegisterValidatorDeclaration()
            End If

            Me.Enabled = _Enabled

        End Sub

        ''' <summary>
        ''' Builds the error span by hand, carrying the same values as attributes that Render
        ''' registers as expandos. _Styles holds the attribute text from GetMessageErrorControl,
        ''' starting with a space.
        ''' </summary>
        Public Function Content(ByVal _MsgCssClass As String, ByVal _Styles As String) As String

            Dim _Calendar As PopCalendar

            _Calendar = CType(Me.FindControl(PopCalID), PopCalendar)
            Dim _sbMessage As New StringBuilder

            _sbMessage.Append("<span id='" & Me.ClientID & "'")

            If _MsgCssClass.Trim <> "" Then
                _sbMessage.Append(" class='" & _MsgCssClass.Trim & "'")
            End If

            _sbMessage.Append(_Styles)

            If (Me.ControlToValidate.Length > 0) Then
                _sbMessage.Append(" controltovalidate='" & MyBase.GetControlRenderID(Me.ControlToValidate) & "'")
            End If
            If _Calendar IsNot Nothing AndAlso _Calendar.ControlFocusOnError Then
                _sbMessage.Append(" focusOnError='t'")
            End If

            ' Only the error message is attribute-encoded. The other attribute values are written
            ' as given.
            If (Me.ErrorMessage.Length > 0) Then
                _sbMessage.Append(" errormessage='" & HttpUtility.HtmlAttributeEncode(Me.ErrorMessage) & "'")
            End If

            If Me.Display <> ValidatorDisplay.Static Then
                _sbMessage.Append(" display='" & Me.Display.ToString & "'")
            End If

            If (Not Me.IsValid) Then
                _sbMessage.Append(" isvalid='False'")
            End If

            If _Calendar IsNot Nothing AndAlso (_Calendar.ValidationGroup.Length > 0) Then
                _sbMessage.Append(" validationGroup='" & _Calendar.ValidationGroup & "'")
            End If

            _sbMessage.Append(" evaluationfunction='__PopCalCustomValidatorEvaluateIsValid'")

            If (Me.ClientValidationFunction.Length > 0) Then
                _sbMessage.Append(" clientvalidationfunction='" & Me.ClientValidationFunction & "'")
            End If

            _sbMessage.Append(">")
            ' The inner content is Text when set (TextMessage), otherwise the error message
            ' itself.
            If (Me.Text.Length > 0) Then
                _sbMessage.Append(Me.Text)
            Else
                _sbMessage.Append(Me.ErrorMessage)
            End If
            _sbMessage.Append("</span>")

            Return _sbMessage.ToString

        End Function

        ''' <summary>
        ''' An empty ControlToValidate validates an empty string rather than reading a control.
        ''' OnServerValidate raises ServerValidate, which the calendar's ServerValidation handles.
        ''' </summary>
        Protected Overrides Function EvaluateIsValid() As Boolean

            Dim _ControlID As String
            Dim _ValidationValue As String = ""

            _ControlID = Me.ControlToValidate
            If (_ControlID.Length > 0) Then
                _ValidationValue = Me.GetControlValidationValue(_ControlID)
            End If

            Return Me.OnServerValidate(_ValidationValue)

        End Function

    End Class

#End Region
#End Region
#End Region

#Region " Public Definitions "
#Region " Script Validators Definition "

    ''' <summary>
    ''' Names for the three ScriptsValidators values, spelled exactly like GetScriptsValidators so
    ''' VerifyValueList accepts them unchanged.
    ''' </summary>
    Public Class ScriptsValidatorsDefinition

        Public Const No_Validate As String = "No Validate"
        Public Const Server_Only As String = "Server Only"
        Public Const Server_And_Client As String = "Server & Client"

    End Class

#End Region
#Region " Year Format Definition "

    ''' <summary>
    ''' Names for the YearFormat values, matching GetYearFormat.
    ''' </summary>
    Public Class YearFormatDefinition

        Public Const yy As String = "yy"
        Public Const yyyy As String = "yyyy"

    End Class

#End Region
#Region " Buttons Definition "

    ''' <summary>
    ''' Names for the four Buttons layouts in GetButtons' order; the list index is what Render
    ''' sends.
    ''' </summary>
    Public Class ButtonsDefinition

        Public Const Buttons1 As String = "[<][>][m][y]  [x]"
        Public Const Buttons2 As String = "[<][m][y]  [>]"
        Public Const Buttons3 As String = "[m][y]  [x]"
        Public Const Buttons4 As String = "[<]  m y  [>]"

    End Class

#End Region
#Region " Carnival Definition "

    ''' <summary>
    ''' Names for ShowCarnival values, matching GetCarnival. ValidateCalendar checks only "Holiday".
    ''' </summary>
    Public Class ShowCarnivalDefinition

        Public Const [False] As String = "False"
        Public Const Holiday As String = "Holiday"
        Public Const Special_Day As String = "Special Day"

    End Class

#End Region
#Region " Good Friday Definition "

    ''' <summary>
    ''' Names for ShowGoodFriday values. The property itself is checked against GetCarnival, whose
    ''' entries are identical.
    ''' </summary>
    Public Class ShowGoodFridayDefinition

        Public Const [False] As String = "False"
        Public Const Holiday As String = "Holiday"
        Public Const Special_Day As String = "Special Day"

    End Class

#End Region
#Region " Separator Definition "

    ''' <summary>
    ''' Names for the separators in GetSeparator.
    ''' </summary>
    Public Class SeparatorDefinition

        Public Const Hyphen As String = "-"
        Public Const Dot As String = "."
        Public Const Slash As String = "/"

    End Class

#End Region
#Region " Format Definition "

    ''' <summary>
    ''' Names for the formats in GetFormat, with tokens separated by spaces as GetDateValue
    ''' requires.
    ''' </summary>
    Public Class FormatDefinition

        Public Const d_m_yyyy As String = "d m yyyy"
        Public Const dd_mm_yyyy As String = "dd mm yyyy"
        Public Const d_mmm_yyyy As String = "d mmm yyyy"
        Public Const dd_mmm_yyyy As String = "dd mmm yyyy"
        Public Const d_mmmm_yyyy As String = "d mmmm yyyy"
        Public Const dd_mmmm_yyyy As String = "dd mmmm yyyy"
        Public Const m_d_yyyy As String = "m d yyyy"
        Public Const mm_dd_yyyy As String = "mm dd yyyy"
        Public Const mmm_d_yyyy As String = "mmm d yyyy"
        Public Const mmm_dd_yyyy As String = "mmm dd yyyy"
        Public Const mmmm_d_yyyy As String = "mmmm d yyyy"
        Public Const mmmm_dd_yyyy As String = "mmmm dd yyyy"
        Public Const yyyy_m_d As String = "yyyy m d"
        Public Const yyyy_mm_dd As String = "yyyy mm dd"
        Public Const yyyy_mmm_d As String = "yyyy mmm d"
        Public Const yyyy_mmm_dd As String = "yyyy mmm dd"
        Public Const yyyy_mmmm_d As String = "yyyy mmmm d"
        Public Const yyyy_mmmm_dd As String = "yyyy mmmm dd"

    End Class

#End Region
#Region " Special Days Objects "

    ''' <summary>
    ''' A fixed date. In ValidateType1, Month 0 or Year 0 matches any month or year, so (25, 12, 0)
    ''' matches every 25 December.
    ''' </summary>
    Protected Friend Class SpecialDaysObject1

        Private _day As Integer = 0
        Private _month As Integer = 0
        Private _year As Integer = 0
        Private _description As String = ""

        Public Sub New(ByVal Day As Integer, ByVal Month As Integer, ByVal Year As Integer, ByVal Description As String)
            _day = Day
            _month = Month
            _year = Year
            _description = Description
        End Sub

        Public Property Day() As Integer
            Get
                Return _day
            End Get
            Set(ByVal value As Integer)
                _day = value
            End Set
        End Property

        Public Property Month() As Integer
            Get
                Return _month
            End Get
            Set(ByVal value As Integer)
                _month = value
            End Set
        End Property

        Public Property Year() As Integer
            Get
                Return _year
            End Get
            Set(ByVal value As Integer)
                _year = value
            End Set
        End Property

        Public Property Description() As String
            Get
                Return _description
            End Get
            Set(ByVal value As String)
                _description = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' A weekday rule such as "fourth Thursday of November"; ValidateType2 applies it on the
    ''' server, and Render sends the numeric enum values.
    ''' </summary>
    Protected Friend Class SpecialDaysObject2

        Private _Sequence As SequenceEnum
        Private _DayWeek As DayWeekEnum
        Private _Month As MonthEnum
        Private _description As String = ""

        Public Sub New(ByVal Sequence As SequenceEnum, ByVal DayWeek As DayWeekEnum, ByVal Month As MonthEnum, ByVal Description As String)
            _Sequence = Sequence
            _DayWeek = DayWeek
            _Month = Month
            _description = Description
        End Sub

        Public Property Sequence() As SequenceEnum
            Get
                Return _Sequence
            End Get
            Set(ByVal value As SequenceEnum)
                _Sequence = value
            End Set
        End Property

        Public Property DayWeek() As DayWeekEnum
            Get
                Return _DayWeek
            End Get
            Set(ByVal value As DayWeekEnum)
                _DayWeek = value
            End Set
        End Property

        Public Property Month() As MonthEnum
            Get
                Return _Month
            End Get
            Set(ByVal value As MonthEnum)
                _Month = value
            End Set
        End Property

        Public Property Description() As String
            Get
                Return _description
            End Get
            Set(ByVal value As String)
                _description = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' A recurring date: start, interval, frequency and count. It is only sent to the client as
    ''' addRecurrenceSpecialDay and is not checked by the server.
    ''' </summary>
    Protected Friend Class SpecialDaysObject3

        Private _BeginDate As DateTime
        Private _Interval As Integer
        Private _Frequency As FrequencyEnum
        Private _description As String = ""
        Private _Times As Integer

        Public Sub New(ByVal BeginDate As DateTime, ByVal Interval As Integer, ByVal Frequency As FrequencyEnum, ByVal Times As Integer, ByVal Description As String)
            _BeginDate = BeginDate
            _Interval = Interval
            _Frequency = Frequency
            _Times = Times
            _description = Description
        End Sub

        Public Property BeginDate() As DateTime
            Get
                Return _BeginDate
            End Get
            Set(ByVal value As DateTime)
                _BeginDate = value
            End Set
        End Property

        Public Property Interval() As Integer
            Get
                Return _Interval
            End Get
            Set(ByVal value As Integer)
                _Interval = value
            End Set
        End Property

        Public Property Times() As Integer
            Get
                Return _Times
            End Get
            Set(ByVal value As Integer)
                _Times = value
            End Set
        End Property

        Public Property Frequency() As FrequencyEnum
            Get
                Return _Frequency
            End Get
            Set(ByVal value As FrequencyEnum)
                _Frequency = value
            End Set
        End Property

        Public Property Description() As String
            Get
                Return _description
            End Get
            Set(ByVal value As String)
                _description = value
            End Set
        End Property

    End Class

#End Region
#End Region

#Region " Constructor Procedure "
#End Region


#Region " Event Function Definition "

    ''' <summary>
    ''' Outside design mode, hands the calendar to the shared SpecialDates and OverWriteProperties
    ''' objects first, then applies the thread culture if no Culture was set.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As System.EventArgs)

        If Not Me.DesignMode Then

            SpecialDates.AddSpecialDates(Me)
            OverWriteProperties.OverWriteCalendarProperties(Me)

            ' Only an unset Culture takes the request thread's culture, so a value from markup is
            ' kept.
            If _Culture = "" Then
                Try
                    _CalendarCulture = New CultureInfo(CurrentThread.CurrentCulture.Name, False)
                    ' Stored as "name displayname". The Culture setter later reads back only the
                    ' name before the space.
                    _Culture = _CalendarCulture.Name & " " & _CalendarCulture.DisplayName
                Catch ex As Exception
                    _CalendarCulture = New CultureInfo("", False)
                    _Culture = ""
                End Try

                _DayNames = _CalendarCulture.DateTimeFormat.DayNames
                _AbbDayNames = _CalendarCulture.DateTimeFormat.AbbreviatedDayNames
                _MonthNames = _CalendarCulture.DateTimeFormat.MonthNames
                _AbbMonthNames = _CalendarCulture.DateTimeFormat.AbbreviatedMonthNames

                _FirstDayOfWeek = CType(_CalendarCulture.DateTimeFormat.FirstDayOfWeek, Integer)

            End If

        End If
        MyBase.OnInit(e)

    End Sub

    ''' <summary>
    ''' Restores the text box state saved in the previous PreRender, then rebuilds the child
    ''' validator from scratch. PreRender turns off the box's own view state, so this is where its
    ''' Visible, Enabled and ReadOnly survive a postback.
    ''' </summary>
    Private Sub PopCalendar_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If _Control.Trim <> "" Then
            Dim _Value As String
            Dim _TextBox As TextBox
            Dim _TextEnabled As Boolean
            Dim _TextVisible As Boolean = False
            _TextEnabled = False

            _TextBox = CType(Me.FindControl(_Control), TextBox)
            If _TextBox IsNot Nothing Then
                ' "V", "E" and "R" mean true and "*" false. A missing key means no earlier
                ' PreRender wrote it, and the box keeps its markup value.
                _Value = CStr(Me.ViewState("TV"))
                If _Value IsNot Nothing Then
                    _TextBox.Visible = (_Value = "V")
                End If
                _TextVisible = _TextBox.Visible
                _Value = CStr(Me.ViewState("TE"))
                If _Value IsNot Nothing Then
                    _TextBox.Enabled = (_Value = "E")
                End If
                _TextEnabled = _TextBox.Enabled
                _Value = CStr(Me.ViewState("TR"))
                If _Value IsNot Nothing Then
                    _TextBox.ReadOnly = (_Value = "R")
                End If
            End If

            ' The handler is detached before Controls is cleared so the discarded validator no
            ' longer calls ServerValidation.
            If _ValidateControl IsNot Nothing Then
                RemoveHandler _ValidateControl.ServerValidate, AddressOf ServerValidation
            End If
            Me.Controls.Clear()
            _ValidateControl = Nothing

            ' A validator is created only for a visible, enabled box, matching PreRender's rule.
            If _TextVisible Then
                If _TextEnabled Then
                    AddValidatorControls()
                End If
            End If
        End If

        ' Run again after the view state has loaded, so the shared object's settings apply over
        ' restored values as well as markup.
        If Not Me.DesignMode Then
            OverWriteProperties.OverWriteCalendarProperties(Me)
        End If

    End Sub

    ''' <summary>
    ''' Chooses the target box, creating the hidden buffer box when none is configured, and adds or
    ''' removes the validator. It then writes the box's attributes and state, registers the script
    ''' files and culture arrays, and computes the range strings that Render writes.
    ''' </summary>
    Private Sub PopCalendar_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

        If Me.DesignMode Then
            Return
        End If

        Dim _ClientID As String
        Dim _sbScript As New StringBuilder
        _ClientID = Me.ClientID

        ' Must run before any path is used: it fixes the script folder, the CSS file and the image
        ' folder from JavaScriptCustomPath or the folder search.
        SetPathVariables()

        ' The range fields are reset so a bound dropped since the last render leaves no stale
        ' value behind.
        _FromRange = ""
        _FromIncrement = 0
        _FromMessage = ""
        _ToRange = ""
        _ToIncrement = 0
        _ToMessage = ""

        Dim _TextBox As TextBox
        Dim i As Integer

        ' With no target box, a hidden buffer box named ID & "_Buffer" holds the date. _Control
        ' keeps that name afterwards, so this branch runs only in the first PreRender of the
        ' request.
        If _Control = "" Then
            _BufferControl = True
            _Control = Me.ID & "_Buffer"
            _TextBox = CType(Me.FindControl(_Control), TextBox)
            ' The buffer is created only if no child with its name exists, and Controls is cleared
            ' first, dropping any validator.
            If _TextBox Is Nothing Then
                If _ValidateControl IsNot Nothing Then
                    RemoveHandler _ValidateControl.ServerValidate, AddressOf ServerValidation
                End If
                Me.Controls.Clear()
                _ValidateControl = Nothing

                Dim _Buffer As New TextBox
                ' The buffer keeps no view state. Its text is refilled from SelectedDate on each
                ' render, and LoadViewState reads the posted buffer value.
                _Buffer.EnableViewState = False
                _Buffer.AutoPostBack = False
                _Buffer.ID = _Control
                _Buffer.Text = SelectedDate
                _Buffer.Style.Add("position", "absolute")
                _Buffer.Style.Add("top", "0px")
                _Buffer.Style.Add("left", "0px")
                _Buffer.Style.Add("display", "none")
                ' The "Buffer" attribute marks the box for the client scripts; the server never
                ' reads it back.
                _Buffer.Attributes.Add("Buffer", "true")
                _Buffer.Visible = _Visible
                _Buffer.Enabled = _Enabled
                Me.Controls.Add(_Buffer)
                _TextBox = _Buffer
            End If
        Else
            _TextBox = CType(Me.FindControl(_Control), TextBox)
        End If

        ' With a named box that cannot be found, nothing below runs and Render writes nothing
        ' either.
        If _TextBox IsNot Nothing Then

            _ContentInUpdatePanel = ContentInUpdatePanel()

            ' The validator is kept only for a visible, enabled page box. Otherwise it is removed
            ' with its handler.
            If Not _BufferControl Then
                If _TextBox.Visible AndAlso _TextBox.Enabled Then
                    ' An empty child list means Load did not already add a validator in this
                    ' request.
                    If Me.Controls.Count = 0 Then
                        AddValidatorControls()
                    End If
                    If _ValidateControl IsNot Nothing Then
                        ' Client-side validation is enabled only when ScriptsValidators is at
                        ' index 2, "Server & Client".
                        _ValidateControl.EnableClientScript = (GetValueFromList(ScriptsValidators, GetScriptsValidators(), 2) = 2)
                    End If
                    ' Inside an UpdatePanel, a valid result drops the validator for this render,
                    ' while an invalid one keeps it with client script disabled.
                    If _ContentInUpdatePanel Then
                        If IsValid() Then
                            If _ValidateControl IsNot Nothing Then
                                RemoveHandler _ValidateControl.ServerValidate, AddressOf ServerValidation
                            End If
                            Me.Controls.Clear()
                            _ValidateControl = Nothing
                        Else
                            _ValidateControl.EnableClientScript = False
                        End If
                    End If
                Else
                    If _ValidateControl IsNot Nothing Then
                        RemoveHandler _ValidateControl.ServerValidate, AddressOf ServerValidation
                    End If
                    Me.Controls.Clear()
                    _ValidateControl = Nothing
                End If
            End If

            ' The box's client ID is captured here for Render's onclick call and startup script
            ' key.
            _ClientControl = _TextBox.ClientID
            ' The box's own view state is turned off; its text, visibility, enablement and
            ' read-only state travel in this calendar's ViewState keys instead.
            _TextBox.EnableViewState = False
            _TextBox.AutoPostBack = False
            _TextBox.Attributes.Add("Calendar", Me.ClientID)
            ' The Format attribute is the display format with the separator and year length
            ' applied, e.g. "dd-mm-yyyy".
            _TextBox.Attributes.Add("Format", GetCorrectFormat())

            ' In VB "And" binds tighter than "Or", so this reads as True, or (buffer mode and
            ' Default); Default posts back only in buffer mode.
            If _AutoPostBack = AutoPostBackEnum.True Or _BufferControl And _AutoPostBack = AutoPostBackEnum.Default Then
                ' The generated reference posts back to this control, and RaisePostBackEvent
                ' receives the argument as the new date.
                _TextBox.Attributes.Add("PostBack", Me.Page.ClientScript.GetPostBackEventReference(Me, "9999x99x99"))
                If _ContentInUpdatePanel Then
                    ' Inside an UpdatePanel the change handler formats the value, restores the old
                    ' text when formatting fails, and then selects the date.
                    _TextBox.Attributes.Add("onchange", "this.onchange=null;this.OldValue=this.value;if(!__PopCalFormatControl(this)){this.value=this.OldValue};__PopCalSelectDate(this.id);")
                End If
            ElseIf _ContentInUpdatePanel Then
                _TextBox.Attributes.Add("onchange", "__PopCalFormatControl(this)")
            End If

            If Not _BufferControl Then
                ' ClearErrorMessage only raises a flag; the message is actually emptied here,
                ' before it reaches the validator.
                If _ClearErrorMessage Then _ErrorMessage = ""
                If _ValidateControl IsNot Nothing Then
                    _ValidateControl.ErrorMessage = _ErrorMessage
                    _ValidateControl.Text = _textMessage
                End If
                ' These keys are written every render and read back in Load and LoadViewState,
                ' e.g. "TV" = "V" for a visible box, "*" otherwise.
                Me.ViewState("TT") = _TextBox.Text
                If _TextBox.Visible Then
                    Me.ViewState("TV") = "V"
                Else
                    Me.ViewState("TV") = "*"
                End If
                If _TextBox.Enabled Then
                    Me.ViewState("TE") = "E"
                Else
                    Me.ViewState("TE") = "*"
                End If
                If _TextBox.ReadOnly Then
                    Me.ViewState("TR") = "R"
                Else
                    Me.ViewState("TR") = "*"
                End If
                ' The box's direction follows isCultureBidi, so right-to-left cultures get
                ' dir="rtl".
                If isCultureBidi() Then
                    _TextBox.Attributes.Add("dir", "rtl")
                Else
                    _TextBox.Attributes.Add("dir", "ltr")
                End If
                If _TextBox.Visible AndAlso _TextBox.Enabled Then
                    _TextBox.Attributes.Add("autocomplete", "off")
                    _TextBox.Attributes.Add("onfocus", "__PopCalSetFocus(this, event);")
                    ' When client validation is off (index 0 or 1), the box gets an onblur
                    ' handler.
                    If GetValueFromList(ScriptsValidators, GetScriptsValidators(), 2) <> 2 Then
                        _TextBox.Attributes.Add("onblur", "__PopCalSetBlur(this, event);")
                    End If
                    If _RequiredDate Then
                        _TextBox.Attributes.Add("Required", "true")
                    End If
                    If _requiredDateMessage.Trim <> "" Then
                        ' Double quotes become &quot; in each message attribute. Blank messages
                        ' add no attribute.
                        _TextBox.Attributes.Add("RequiredDateMessage", _requiredDateMessage.Replace("""", "&quot;"))
                    End If
                    If _textMessage.Trim <> "" Then
                        _TextBox.Attributes.Add("TextMessage", _textMessage.Replace("""", "&quot;"))
                    End If
                    If _invalidDateMessage.Trim <> "" Then
                        _TextBox.Attributes.Add("InvalidDateMessage", _invalidDateMessage.Replace("""", "&quot;"))
                    End If
                    If _holidayMessage.Trim <> "" Then
                        _TextBox.Attributes.Add("HolidayMessage", _holidayMessage.Replace("""", "&quot;"))
                    End If
                    If _weekendMessage.Trim <> "" Then
                        _TextBox.Attributes.Add("WeekendMessage", _weekendMessage.Replace("""", "&quot;"))
                    End If
                Else
                    ' A hidden or disabled box loses the Calendar and Format attributes added
                    ' above, so the client scripts do not treat it as a picker box.
                    _TextBox.Attributes.Remove("Calendar")
                    _TextBox.Attributes.Remove("Format")
                End If
            End If

            Dim _Message As String

            If _TextBox.Visible AndAlso _TextBox.Enabled Then

                ' Each include is registered once per page under a fixed key, however many
                ' calendars share the page.
                If Not Me.Page.ClientScript.IsClientScriptIncludeRegistered("PopCalCS1") Then
                    ScriptManager.RegisterClientScriptInclude(Me, GetType(PopCalendar), "PopCalCS1", Me.ResolveClientUrl(_RutaJavaScripts & "/PopCalendarAjaxNet.js"))
                End If
                If Not Me.Page.ClientScript.IsClientScriptIncludeRegistered("PopCalCS2") Then
                    ScriptManager.RegisterClientScriptInclude(Me, GetType(PopCalendar), "PopCalCS2", Me.ResolveClientUrl(_RutaJavaScripts & "/PopCalendarFunctionsAjaxNet.js"))
                End If

                ' Startup check, added once per page, that alerts when either script library is
                ' missing or older than the required version.
                If Not Me.Page.ClientScript.IsStartupScriptRegistered("PopCalVV") Then
                    _sbScript = New StringBuilder
                    _sbScript.Append(Convert.ToChar(13))
                    _sbScript.Append("<script type='text/javascript'><!--")
                    _sbScript.Append(Convert.ToChar(13))
                    _sbScript.Append("if((typeof(PopCalendar)=='undefined')||(PopCalendar.majorVersion==null)||(PopCalendar.minorVersion==null))")
                    _sbScript.Append(Convert.ToChar(13))
                    _sbScript.Append("    alert('Unable to find script library """ & _RutaJavaScripts & "/PopCalendarAjaxNet.js"".\n\nTry placing this file manually');")
                    _sbScript.Append(Convert.ToChar(13))
                    _sbScript.Append("else if((PopCalendar.majorVersion<" & _JSMajorVersion.ToString & ")||((PopCalendar.majorVersion==" & _JSMajorVersion.ToString & ")&&(PopCalendar.minorVersion<" & _JSMinorVersion.ToString(_JSCulture) & ")))")
                    _sbScript.Append(Convert.ToChar(13))
                    _sbScript.Append("    alert('This page uses an incorrect version of PopCalendarAjaxNet.js.\n\nThe page expects version " & _JSMajorVersion.ToString & "." & _JSMinorVersion.ToString("0.0", _JSCulture) & " or greater. The script library is ' + PopCalendar.majorVersion + '.' + PopCalendar.minorVersion + '.');")
                    _sbScript.Append(Convert.ToChar(13))
                    _sbScript.Append("else if((typeof(PopCalendarFunctions)=='undefined')||(PopCalendarFunctions.majorVersion==null)||(PopCalendarFunctions.minorVersion==null))")
                    _sbScript.Append(Convert.ToChar(13))
                    _sbScript.Append("    alert('Unable to find script library """ & _RutaJavaScripts & "/PopCalendarFunctionsAjaxNet.js"".\n\nTry placing this file manually');")
                    _sbScript.Append(Convert.ToChar(13))
                    _sbScript.Append("else if((PopCalendarFunctions.majorVersion<" & _JSFMajorVersion.ToString & ")||((PopCalendarFunctions.majorVersion==" & _JSFMajorVersion.ToString & ")&&(PopCalendarFunctions.minorVersion<" & _JSFMinorVersion.ToString(_JSCulture) & ")))")
                    _sbScript.Append(Convert.ToChar(13))
                    _sbScript.Append("    alert('This page uses an incorrect version of PopCalendarFunctionsjaxNet.js.\n\nThe page expects version " & _JSFMajorVersion.ToString & "." & _JSFMinorVersion.ToString("0.0", _JSCulture) & " or greater. The script library is ' + PopCalendarFunctions.majorVersion + '.' + PopCalendarFunctions.minorVersion + '.');")
                    _sbScript.Append(Convert.ToChar(13))
                    _sbScript.Append("// --></script>")
                    ScriptManager.RegisterStartupScript(Me, GetType(PopCalendar), "PopCalVV", _sbScript.ToString, False)
                End If

                ' Day-name array, registered once per culture and day format; the script variable
                ' name joins the culture name without hyphens, e.g. "PopCal_enUS_DaysShort" for
                ' "en-US" with Short.
                If Not Me.Page.ClientScript.IsClientScriptBlockRegistered("PopCal_" & _CalendarCulture.Name.Replace("-", "") & "_Language_" & _DayNameFormat.ToString) Then
                    _sbScript = New StringBuilder
                    _sbScript.Append(Convert.ToChar(13))
                    _sbScript.Append("<script type='text/javascript'>")
                    _sbScript.Append("var PopCal_" & _CalendarCulture.Name.Replace("-", "") & "_Days" & _DayNameFormat.ToString & "=[")
                    ' Only non-blank names are written. Commas follow index 0, so the list stays
                    ' well-formed while the first entry is non-blank.
                    For i = 0 To _AbbDayNames.Length - 1
                        If _AbbDayNames(i).Trim <> "" Then
                            If i <> 0 Then
                                _sbScript.Append(",")
                            End If
                            If _DayNameFormat = DayNameFormatEnum.Full Then
                                _sbScript.Append("'" & _DayNames(i) & "'")
                            ElseIf _DayNameFormat = DayNameFormatEnum.FirstTwoLetters Then
                                ' FirstTwoLetters and FirstLetter cut the full day name, not the
                                ' abbreviation.
                                _sbScript.Append("'" & _DayNames(i).Substring(0, 2) & "'")
                            ElseIf _DayNameFormat = DayNameFormatEnum.FirstLetter Then
                                _sbScript.Append("'" & _DayNames(i).Substring(0, 1) & "'")
                            Else
                                _sbScript.Append("'" & _AbbDayNames(i) & "'")
                            End If
                        End If
                    Next
                    _sbScript.Append("];")
                    _sbScript.Append("</script>")
                    ScriptManager.RegisterClientScriptBlock(Me, GetType(PopCalendar), "PopCal_" & _CalendarCulture.Name.Replace("-", "") & "_Language_" & _DayNameFormat.ToString, _sbScript.ToString, False)
                End If

                ' Short and full month arrays, registered once per culture in one block.
                If Not Me.Page.ClientScript.IsClientScriptBlockRegistered("PopCal_" & _CalendarCulture.Name.Replace("-", "") & "_Language_Month") Then
                    _sbScript = New StringBuilder
                    _sbScript.Append(Convert.ToChar(13))
                    _sbScript.Append("<script type='text/javascript'>")
                    _sbScript.Append("var PopCal_" & _CalendarCulture.Name.Replace("-", "") & "_MonthsShort=[")
                    For i = 0 To _AbbMonthNames.Length - 1
                        ' The culture's thirteenth month name is blank in twelve-month calendars,
                        ' and the blank check leaves it out of the array.
                        If _AbbMonthNames(i).Trim <> "" Then
                            If i <> 0 Then
                                _sbScript.Append(",")
                            End If
                            _sbScript.Append("'" & _AbbMonthNames(i) & "'")
                        End If
                    Next
                    _sbScript.Append("];")
                    _sbScript.Append("var PopCal_" & _CalendarCulture.Name.Replace("-", "") & "_MonthsFull=[")
                    For i = 0 To _MonthNames.Length - 1
                        If _MonthNames(i).Trim <> "" Then
                            If i <> 0 Then
                                _sbScript.Append(",")
                            End If
                            _sbScript.Append("'" & _MonthNames(i) & "'")
                        End If
                    Next
                    _sbScript.Append("];")
                    _sbScript.Append("</script>")
                    ScriptManager.RegisterClientScriptBlock(Me, GetType(PopCalendar), "PopCal_" & _CalendarCulture.Name.Replace("-", "") & "_Language_Month", _sbScript.ToString, False)
                End If

            End If

            If Not _BufferControl Then
                ' The message-container scan runs once across calendars: the walk marks every
                ' calendar it meets.
                If _MessageContainer.Trim = "" AndAlso Not _SetContainer Then
                    SetAllMessageContainer(Me.NamingContainer)
                End If
                ' Passing True returns the span only when it is absolutely positioned. A
                ' non-absolute span yields an empty string here.
                _Message = GetMessageErrorControl(True)
                ' Outside an UpdatePanel the span is registered once per calendar as a client
                ' script block. Inside a panel it is not registered here.
                If Not _ContentInUpdatePanel And Not (_Message = "") AndAlso Not Me.Page.ClientScript.IsClientScriptBlockRegistered("PopCal" & _ClientID & "MessageContainer") Then
                    Me.Page.ClientScript.RegisterClientScriptBlock(GetType(String), "PopCal" & _ClientID & "MessageContainer", Convert.ToChar(13) & _Message, False)
                End If
            End If

            ' The From bound becomes the literal "Hoy" for today, a fixed "yyyy-MM-dd" date, or
            ' "C:" plus a box's client ID. With none of these it falls back to "1900-01-01".
            If _From.Today Then
                _FromRange = "Hoy"
            ElseIf Not IsEmptyDate(_From.Date) Then
                _FromRange = _From.Date.ToString("yyyy-MM-dd")
            ElseIf _From.Control <> "" Then
                _TextBox = CType(Me.FindControl(_From.Control), TextBox)
                If _TextBox IsNot Nothing Then
                    _FromRange = "C:" & _TextBox.ClientID
                End If
            End If
            If _FromRange = "" Then
                _FromRange = "1900-01-01"
            End If
            _FromIncrement = _From.Increment
            _FromMessage = _From.Message

            ' The To bound follows the same rules as From, falling back to "2099-12-31".
            If _To.Today Then
                _ToRange = "Hoy"
            ElseIf Not IsEmptyDate(_To.Date) Then
                _ToRange = _To.Date.ToString("yyyy-MM-dd")
            ElseIf _To.Control <> "" Then
                _TextBox = CType(Me.FindControl(_To.Control), TextBox)
                If _TextBox IsNot Nothing Then
                    _ToRange = "C:" & _TextBox.ClientID
                End If
            End If
            If _ToRange = "" Then
                _ToRange = "2099-12-31"
            End If
            _ToIncrement = _To.Increment
            _ToMessage = _To.Message

        End If

    End Sub

    ''' <summary>
    ''' Writes the icon span and, for a visible enabled box, the children and the one-time startup
    ''' script that builds the client calendar object. All of this depends on fields that PreRender
    ''' has just filled.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)

        ' The designer shows only the icon image, positioned like the control.
        If Me.DesignMode Then
            writer.Write(GetPositionStyle())
            Return
        End If

        ' Without the target box nothing is written; this matches PreRender's early exit.
        Dim _TextBox As TextBox = CType(Me.FindControl(_Control), TextBox)

        If _TextBox IsNot Nothing Then

            Dim _ClientID As String
            Dim _sbScript As New StringBuilder
            _ClientID = Me.ClientID
            Dim _TextEnabled As Boolean
            Dim _TextVisible As Boolean = _TextBox.Visible
            _TextEnabled = _TextBox.Enabled
            Dim i As Integer = 0
            Dim _Link As HtmlLink
            Dim _Holiday1 As SpecialDaysObject1
            Dim _Holiday2 As SpecialDaysObject2
            Dim _Special1 As SpecialDaysObject1
            Dim _Special2 As SpecialDaysObject2
            Dim _Special3 As SpecialDaysObject3

            If _Visible Then
                If _TextVisible Then
                    _sbScript = New StringBuilder
                    ' The hidden span carries the client ID and the assembly and script versions.
                    _sbScript.Append("<span id='" & _ClientID & "' style='display:none' " & GetAssemblyVersion() & "></span>")
                    _sbScript.Append("<span id='" & _ClientID & "_Control' ")
                    If _Enabled AndAlso _TextEnabled Then
                        If _ToolTip.Trim <> "" Then
                            ' Tooltip text has "[Format]" and "@@@" replaced by the display format
                            ' and double quotes escaped, since it sits inside a double-quoted
                            ' attribute.
                            _sbScript.Append("title=""" & _ToolTip.Trim.Replace("[Format]", GetCorrectFormat()).Replace("@@@", GetCorrectFormat()).Replace("""", "&quot;") & """ ")
                        End If
                        _sbScript.Append("onclick='__PopCalShowCalendar(""" & _ClientControl & """,this)' ")
                        _sbScript.Append("style='cursor:pointer;")
                    Else
                        _sbScript.Append("style='cursor:default;")
                    End If
                    ' Inside this branch both flags are already True, so this test never adds the
                    ' hidden style here.
                    If Not _Visible OrElse Not _TextVisible Then
                        _sbScript.Append("visibility:hidden;")
                    End If
                    ' Absolute positioning is copied from the control's own style, with missing
                    ' top or left becoming 0px.
                    If Style("POSITION") IsNot Nothing AndAlso Style("POSITION").ToLower = "absolute" Then
                        _sbScript.Append("position:absolute;")
                        If Style("TOP") IsNot Nothing Then
                            _sbScript.Append("top:" & Style("TOP").ToString & ";")
                        Else
                            _sbScript.Append("top:0px;")
                        End If
                        If Style("LEFT") IsNot Nothing Then
                            _sbScript.Append("left:" & Style("LEFT").ToString & ";")
                        Else
                            _sbScript.Append("left:0px;")
                        End If
                        _sbScript.Append("z-index:+1000;")
                    End If
                    _sbScript.Append("'><img src='" & _RutaJavaScripts & "/")
                    ' A disabled control or box shows "DisableCalendar.gif" in place of
                    ' "Calendar.gif".
                    If Not _Enabled OrElse Not _TextEnabled Then
                        _sbScript.Append("Disable")
                    End If
                    _sbScript.Append("Calendar.gif' border='0' align='absmiddle' ")
                    If _ToolTip.Trim <> "" Then
                        _sbScript.Append("alt=""" & _ToolTip.Trim.Replace("[Format]", GetCorrectFormat()).Replace("@@@", GetCorrectFormat()).Replace("""", "&quot;") & """ ")
                    End If
                    _sbScript.Append("/></span>")
                    writer.Write(_sbScript.ToString)
                End If
            End If

            If _TextVisible Then
                If _TextEnabled Then

                    ' A stylesheet link for the theme is inserted as the first child on every
                    ' render.
                    _Link = New HtmlLink
                    _Link.Attributes.Add("href", _CssFile)
                    _Link.Attributes.Add("type", "text/css")
                    _Link.Attributes.Add("rel", "stylesheet")
                    Me.Controls.AddAt(0, _Link)

                    ' Children are written from last to first, so the stylesheet link at index 0
                    ' comes out after the validator and buffer box.
                    If Me.HasControls Then
                        For i = Me.Controls.Count - 1 To 0 Step -1
                            Me.Controls(i).RenderControl(writer)
                        Next
                    End If

                    ' The script is keyed by the box's client ID, so it is added once per box per
                    ' page.
                    If Not Me.Page.ClientScript.IsStartupScriptRegistered("SS" & _ClientControl) Then

                        _sbScript = New StringBuilder
                        _sbScript.Append("<script type='text/javascript'>")
                        ' Declares a global client variable named after this control's client ID,
                        ' holding the new client calendar object.
                        _sbScript.Append("var " & _ClientID & "=PopCalendar.newCalendar('" & _ClientID & "');")
                        _sbScript.Append(_ClientID & ".imgDir='" & _ImgDir & "';")
                        _sbScript.Append(_ClientID & ".CssClass='" & _EffectiveCssClass & "Style';")

                        If _ClientScriptOnDateChanged.Trim <> "" Then
                            _sbScript.Append(_ClientID & ".ClientScriptOnDateChanged='" & _ClientScriptOnDateChanged.Trim & "';")
                        End If

                        ' Default sends the culture's first day of week, e.g. 1 for a Monday-first
                        ' culture; otherwise the chosen weekday number is sent.
                        If StartAt = StartAtEnum.Default Then
                            _sbScript.Append(_ClientID & ".startAt=" & _FirstDayOfWeek.ToString & ";")
                        Else
                            _sbScript.Append(_ClientID & ".startAt=" & CInt(StartAt).ToString & ";")
                        End If

                        ' "60" is what the default Saturday with 2 days produces, and only other
                        ' values are written.
                        If GetWeekend() <> "60" Then
                            _sbScript.Append(_ClientID & ".weekend='" & GetWeekend() & "';")
                        End If

                        ' The layout index is sent only for layouts other than the first.
                        If GetValueFromList(_Buttons, GetButtons(), 0) <> 0 Then
                            _sbScript.Append(_ClientID & ".buttons=" & GetValueFromList(_Buttons, GetButtons(), 0).ToString & ";")
                        End If

                        ' Index 0 or 1 of ScriptsValidators turns client validation off in the
                        ' script.
                        If GetValueFromList(ScriptsValidators, GetScriptsValidators(), 2) <> 2 Then
                            _sbScript.Append(_ClientID & ".clientValidator=0;")
                        End If

                        If ShowWeekNumber Then
                            _sbScript.Append(_ClientID & ".showWeekNumber=1;")
                        End If

                        If Not ShowToday Then
                            _sbScript.Append(_ClientID & ".showToday=0;")
                        Else
                            ' The "[Today]" token becomes today's long date in the calendar
                            ' culture, with single quotes escaped for the script string.
                            _sbScript.Append(_ClientID & ".todayString='" & _TodayText.Replace("[Today]", DateTime.Today.ToString("D", _CalendarCulture)).Replace("'", "\'") & "';")
                        End If

                        If _SelectDateText.Trim <> "" Then
                            _sbScript.Append(_ClientID & ".selectDateMessage='" & _SelectDateText.Replace("'", "\'") & "';")
                        End If

                        If ShowWeekend Then
                            _sbScript.Append(_ClientID & ".showWeekend=1;")
                        End If
                        If Not ShowHolidays Then
                            _sbScript.Append(_ClientID & ".showHolidays=0;")
                        End If
                        If Not ShowSpecialDay Then
                            _sbScript.Append(_ClientID & ".showSpecialDay=0;")
                        End If
                        If Not SelectWeekend Then
                            _sbScript.Append(_ClientID & ".selectWeekend=0;")
                        End If
                        If Not SelectHoliday Then
                            _sbScript.Append(_ClientID & ".selectHoliday=0;")
                        End If

                        If _ClientScriptDisabledDateStyle.Trim <> "" Then
                            _sbScript.Append(_ClientID & ".ClientScriptDisabledDateStyle='" & _ClientScriptDisabledDateStyle.Trim & "';")
                        End If
                        If _ClientScriptHolidayDateStyle.Trim <> "" Then
                            _sbScript.Append(_ClientID & ".ClientScriptHolidayDateStyle='" & _ClientScriptHolidayDateStyle.Trim & "';")
                        End If
                        If _ClientScriptSpecialDateStyle.Trim <> "" Then
                            _sbScript.Append(_ClientID & ".ClientScriptSpecialDateStyle='" & _ClientScriptSpecialDateStyle.Trim & "';")
                        End If
                        If _ClientScriptWeekendDateStyle.Trim <> "" Then
                            _sbScript.Append(_ClientID & ".ClientScriptWeekendDateStyle='" & _ClientScriptWeekendDateStyle.Trim & "';")
                        End If

                        ' The index in GetCarnival (1 Holiday, 2 Special Day) is sent for Carnival
                        ' and Good Friday.
                        If ShowCarnival.Trim <> "False" Then
                            _sbScript.Append(_ClientID & ".addCarnival=" & GetValueFromList(ShowCarnival.Trim, GetCarnival(), 0).ToString & ";")
                            If _CarnivalText.Trim <> "" Then
                                _sbScript.Append(_ClientID & ".CarnivalString='" & _CarnivalText.Replace("'", "\'") & "';")
                            End If
                        End If

                        If ShowGoodFriday.Trim <> "False" Then
                            _sbScript.Append(_ClientID & ".addGoodFriday=" & GetValueFromList(ShowGoodFriday.Trim, GetCarnival(), 0).ToString & ";")
                            If _GoodFridayText.Trim <> "" Then
                                _sbScript.Append(_ClientID & ".GoodFridayString='" & _GoodFridayText.Replace("'", "\'") & "';")
                            End If
                        End If

                        If Fade <> 0 Then
                            ' Formatted with the fixed script culture so the decimal part is
                            ' written the same way for every request culture.
                            _sbScript.Append(_ClientID & ".fade=" & Fade.ToString(_JSCulture) & ";")
                        End If
                        If Shadow Then
                            _sbScript.Append(_ClientID & ".shadow=1;")
                        End If
                        If Move Then
                            _sbScript.Append(_ClientID & ".move=1;")
                        End If
                        If Not KeepInside Then
                            _sbScript.Append(_ClientID & ".keepInside=0;")
                        End If
                        If _showDaysOutMonth Then
                            _sbScript.Append(_ClientID & ".showDaysOutMonth=1;")
                        End If

                        ' Always sent, so the client reads two-digit years like GetDateValue, e.g.
                        ' "24" as 2024 with a limit of 40.
                        _sbScript.Append(_ClientID & ".centuryLimit=" & _CenturyLimit.ToString & ";")

                        If WeekNumberFormula = WeekNumberFormulaEnum.AlwaysJanuary1IsWeek1 Then
                            _sbScript.Append(_ClientID & ".weekNumberFormula=1;")
                        End If

                        If _ShowBlankFieldText Then
                            If _BlankFieldText.Trim = "" Then
                                _sbScript.Append(_ClientID & ".BlankFieldText='[ Blank Field ]';")
                            Else
                                _sbScript.Append(_ClientID & ".BlankFieldText='" & _BlankFieldText.Trim & "';")
                            End If
                        End If

                        ' Right-to-left cultures send lr=0, and the horizontal offset changes
                        ' sign.
                        If isCultureBidi() Then
                            _IncrementX = -1 * _IncrementX
                            _sbScript.Append(_ClientID & ".lr=0;")
                        End If
                        If _IncrementX <> 0 Then
                            _sbScript.Append(_ClientID & ".incX=" & _IncrementX.ToString & ";")
                        End If
                        If _IncrementY <> 0 Then
                            _sbScript.Append(_ClientID & ".incY=" & _IncrementY.ToString & ";")
                        End If

                        ' Today is sent from the server's clock in a fixed format, so the client
                        ' uses the server date.
                        _sbScript.Append(_ClientID & ".forcedToday('" & DateTime.Today.ToString("yyyy-MM-dd") & "','yyyy-mm-dd');")
                        ' These names must match the arrays registered in PreRender: same culture
                        ' name without hyphens and same day-format name.
                        _sbScript.Append(_ClientID & ".dayName=PopCal_" & _CalendarCulture.Name.Replace("-", "") & "_Days" & _DayNameFormat.ToString & ";")
                        _sbScript.Append(_ClientID & ".monthName=PopCal_" & _CalendarCulture.Name.Replace("-", "") & "_MonthsFull;")
                        _sbScript.Append(_ClientID & ".monthNameShort=PopCal_" & _CalendarCulture.Name.Replace("-", "") & "_MonthsShort;")
                        ' initCalendar is written before the holiday and special-day calls that
                        ' follow.
                        _sbScript.Append(_ClientID & ".initCalendar();")

                        ' Fixed-date holidays become addHoliday and weekday rules become
                        ' addIrregularHoliday, with single quotes in descriptions escaped.
                        For i = 0 To _Holidays.Count - 1
                            If TypeOf _Holidays(i) Is SpecialDaysObject1 Then
                                _Holiday1 = CType(_Holidays(i), SpecialDaysObject1)
                                _sbScript.Append(_ClientID & ".addHoliday(" & _Holiday1.Day.ToString & "," & _Holiday1.Month.ToString & "," & _Holiday1.Year.ToString & ",'" & _Holiday1.Description.ToString.Replace("'", "\'") & "');")
                            ElseIf TypeOf _Holidays(i) Is SpecialDaysObject2 Then
                                _Holiday2 = CType(_Holidays(i), SpecialDaysObject2)
                                _sbScript.Append(_ClientID & ".addIrregularHoliday(" & CInt(_Holiday2.Sequence).ToString & "," & CInt(_Holiday2.DayWeek).ToString & "," & CInt(_Holiday2.Month).ToString & ",'" & _Holiday2.Description.ToString.Replace("'", "\'") & "');")
                            End If
                        Next

                        ' Special days map to three client calls by object type. Recurring ones
                        ' send the begin date parts, interval, frequency number and count.
                        For i = 0 To _SpecialDays.Count - 1
                            If TypeOf _SpecialDays(i) Is SpecialDaysObject1 Then
                                _Special1 = CType(_SpecialDays(i), SpecialDaysObject1)
                                _sbScript.Append(_ClientID & ".addSpecialDay(" & _Special1.Day.ToString & "," & _Special1.Month.ToString & "," & _Special1.Year.ToString & ",'" & _Special1.Description.ToString.Replace("'", "\'") & "');")
                            ElseIf TypeOf _SpecialDays(i) Is SpecialDaysObject2 Then
                                _Special2 = CType(_SpecialDays(i), SpecialDaysObject2)
                                _sbScript.Append(_ClientID & ".addIrregularSpecialDay(" & CInt(_Special2.Sequence).ToString & "," & CInt(_Special2.DayWeek).ToString & "," & CInt(_Special2.Month).ToString & ",'" & _Special2.Description.ToString.Replace("'", "\'") & "');")
                            ElseIf TypeOf _SpecialDays(i) Is SpecialDaysObject3 Then
                                _Special3 = CType(_SpecialDays(i), SpecialDaysObject3)
                                _sbScript.Append(_ClientID & ".addRecurrenceSpecialDay(" & _Special3.BeginDate.Day.ToString & "," & _Special3.BeginDate.Month.ToString & "," & _Special3.BeginDate.Year.ToString & "," & _Special3.Interval.ToString & "," & CInt(_Special3.Frequency).ToString & "," & _Special3.Times.ToString & ",'" & _Special3.Description.ToString.Replace("'", "\'") & "');")
                            End If
                        Next

                        ' A pending server error is announced only outside an UpdatePanel. The
                        ' message is then cleared so it appears on this render only.
                        If Not _ContentInUpdatePanel And Not (_ErrorMessage = "") Then
                            _sbScript.Append("__PopCalShowMessageWaitForControl('" & _ClientControl & "');")
                        End If
                        _ErrorMessage = ""

                        ' Sends both bounds as built in PreRender, e.g.
                        ' ('txt1','Hoy',1,'','2099-12-31',0,'') for "from tomorrow on".
                        _sbScript.Append("__PopCalAddCalendarRange('" & _ClientControl & "','" & _FromRange & "'," & _FromIncrement.ToString & ",'" & _FromMessage.Replace("'", "\'") & "','" & _ToRange & "'," & _ToIncrement.ToString & ",'" & _ToMessage.Replace("'", "\'") & "');")
                        _sbScript.Append("</script>")
                        ScriptManager.RegisterStartupScript(Me, GetType(PopCalendar), "SS" & _ClientControl, _sbScript.ToString, False)

                    End If

                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Restores the selected date and the flag-style properties from the compact ViewState keys.
    ''' The date comes from the posted form when possible, otherwise from "TT", and never when code
    ''' already set it.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)

        ' Opens the SelectedDate gate first, so a blank posted value can clear the date.
        _LoadViewState = True

        If savedState IsNot Nothing Then

            ' The font set before this point is saved and reapplied after the base load, so view
            ' state cannot replace it.
            Dim _FontInfo As ArrayList = GetFontInfo()
            MyBase.LoadViewState(savedState)
            SetFontInfo(_FontInfo)

            Dim _Value As String

            ' Only when code has not already assigned a date is the posted value read.
            If Not _SetSelectedDate Then
                If _Control.Trim = "" OrElse _Control.IndexOf("_Buffer") <> -1 Then
                    If Me.Page.IsPostBack Then
                        ' In buffer mode the posted field is read by the control's UniqueID plus
                        ' "_Buffer". Otherwise the box's own UniqueID is used.
                        _Value = Me.Context.Request(Me.UniqueID & "_Buffer")
                        If _Value IsNot Nothing Then
                            SelectedDate = _Value
                        End If
                    End If
                Else
                    Dim _TextControl As System.Web.UI.Control = Me.FindControl(_Control)
                    If TypeOf _TextControl Is TextBox AndAlso Me.Page.IsPostBack Then
                        _Value = Me.Context.Request(_TextControl.UniqueID)
                        If _Value IsNot Nothing Then
                            SelectedDate = _Value
                        End If
                    End If
                End If
            End If

            ' The "TT" fallback runs only when the request value was not applied, since assigning
            ' SelectedDate above sets _SetSelectedDate.
            If Not _SetSelectedDate Then
                _Value = CStr(Me.ViewState("TT"))
                If _Value IsNot Nothing Then
                    SelectedDate = _Value
                End If
            End If

            ' Each flag is restored through its property setter, which writes the same key back
            ' into ViewState.
            _Value = CStr(Me.ViewState("A"))
            If _Value IsNot Nothing Then
                If _Value = "T" Then
                    AutoPostBack = AutoPostBackEnum.True
                ElseIf _Value = "F" Then
                    AutoPostBack = AutoPostBackEnum.False
                Else
                    AutoPostBack = AutoPostBackEnum.Default
                End If
            End If

            ' "*" stands for a blank group and is skipped, leaving ValidationGroup unchanged.
            _Value = CStr(Me.ViewState("G"))
            If _Value IsNot Nothing AndAlso _Value <> "*" Then
                ValidationGroup = _Value
            End If

            _Value = CStr(Me.ViewState("V"))
            If _Value IsNot Nothing Then
                Visible = (_Value = "V")
            End If

            _Value = CStr(Me.ViewState("E"))
            If _Value IsNot Nothing Then
                Enabled = (_Value = "E")
            End If

            _Value = CStr(Me.ViewState("R"))
            If _Value IsNot Nothing Then
                RequiredDate = (_Value = "R")
            End If

            _Value = CStr(Me.ViewState("S"))
            If _Value IsNot Nothing Then
                ' "S" holds the list index as text; e.g. "1" restores "Server Only".
                ScriptsValidators = CStr(GetScriptsValidators()(CInt(_Value)))
            End If

        End If

    End Sub

    ''' <summary>
    ''' The event argument is taken as the new date text. The gate is opened so even a blank
    ''' argument clears the date, and then SelectionChanged is raised.
    ''' </summary>
    Protected Overridable Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        _LoadViewState = True
        SelectedDate = eventArgument
        RaiseEvent SelectionChanged(Me, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' Any exception thrown during ValidateCalendar is reported as an invalid date.
    ''' </summary>
    Private Sub ServerValidation(ByVal source As Object, ByVal args As ServerValidateEventArgs)
        Try
            args.IsValid = ValidateCalendar()
        Catch ex As Exception
            args.IsValid = False
        End Try
    End Sub

#End Region

#Region " Public Functions "

    ''' <summary>
    ''' Resets the cached result to True and reads the child validator's result when one exists.
    ''' Without a validator, or if reading throws, the result is True.
    ''' </summary>
    Public Function IsValid() As Boolean
        _IsValid = True
        Try
            If _ValidateControl IsNot Nothing Then
                _IsValid = _ValidateControl.IsValid
            End If
        Catch ex As Exception
        End Try
        Return _IsValid
    End Function

    ''' <summary>
    ''' Only sets a flag, so the message is cleared in the next PreRender, not immediately.
    ''' </summary>
    Public Sub ClearErrorMessage()
        _ClearErrorMessage = True
    End Sub

    ''' <summary>
    ''' Renders the date in the display format and assigns it to SelectedDate; DateTime.MinValue
    ''' assigns an empty string. Each token is swapped for a placeholder first, so that text already
    ''' put in, such as a month name containing "m" or "d", is not matched again.
    ''' </summary>
    Public Sub SetDateValue(ByVal _Date As DateTime)

        Dim _LongMonth() As String
        Dim _ShortMonth() As String = GetShortMonth()
        _LongMonth = GetLongMonth()
        Dim _Value As String = ""

        If Not IsEmptyDate(_Date) Then
            _Value = GetCorrectFormat()
            ' Longer tokens are replaced before shorter ones: "yyyy" before "yy", "mmmm" before
            ' "mmm" before "mm" before "m", "dd" before "d".
            _Value = _Value.Replace("yyyy", "<x>")
            _Value = _Value.Replace("yy", "<y>")
            _Value = _Value.Replace("mmmm", "<j>")
            _Value = _Value.Replace("mmm", "<k>")
            _Value = _Value.Replace("mm", "<l>")
            _Value = _Value.Replace("m", "<m>")
            _Value = _Value.Replace("dd", "<c>")
            _Value = _Value.Replace("d", "<d>")
            ' With "d-mmm-yyyy" and 5 March 2024 under the invariant culture, "<d>-<k>-<x>"
            ' becomes "5-Mar-2024". A "yy" format gives "24".
            _Value = _Value.Replace("<x>", _Date.Year.ToString.PadLeft(4, "0"c))
            _Value = _Value.Replace("<y>", _Date.Year.ToString.PadLeft(4, "0"c).Substring(2))
            ' The month arrays come from GetShortMonth and GetLongMonth, where index 1 is January,
            ' so the month number indexes them directly.
            _Value = _Value.Replace("<j>", _LongMonth(_Date.Month))
            _Value = _Value.Replace("<k>", _ShortMonth(_Date.Month))
            _Value = _Value.Replace("<l>", _Date.Month.ToString.PadLeft(2, "0"c))
            _Value = _Value.Replace("<m>", _Date.Month.ToString)
            _Value = _Value.Replace("<c>", _Date.Day.ToString.PadLeft(2, "0"c))
            _Value = _Value.Replace("<d>", _Date.Day.ToString)
        End If

        ' The gate is opened before assignment so an empty date clears a previously set value.
        _LoadViewState = True
        SelectedDate = _Value

    End Sub

    ''' <summary>
    ''' Parses SelectedDate using the format token order and Separator. Any failure, such as a part
    ''' count other than three, a non-number or an impossible day, returns Nothing, which is
    ''' DateTime.MinValue.
    ''' </summary>
    Public Function GetDateValue() As DateTime

        Dim _Day As Integer
        Dim _FormatParts() As String, _LongMonth() As String
        Dim _Month As Integer
        Dim _ShortMonth() As String = GetShortMonth()
        _LongMonth = GetLongMonth()
        _Day = 0
        _Month = 0
        Dim _Dot As String
        Dim _DateParts() As String
        Dim _Text As String
        Dim _Year As Integer = 0
        _Dot = ""
        Dim i, j As Integer

        Try
            _Text = SelectedDate
            If _Text.Trim <> "" Then
                ' With "." as separator, an abbreviation ending in "." produces "..". That pair is
                ' collapsed to one dot, and the dot is appended to the typed month before
                ' comparing with the culture's abbreviations.
                If _Separator = "." AndAlso _Text.IndexOf("..") <> -1 Then
                    _Dot = "."
                    _Text = _Text.Replace("..", ".")
                End If
                _DateParts = _Text.Split(CChar(_Separator))
                _FormatParts = _Format.Split(" "c)
                ' The format always has three tokens; a text with fewer parts throws on indexing
                ' and is caught below.
                If _FormatParts.Length = 3 Then
                    For i = 0 To _FormatParts.Length - 1
                        If _FormatParts(i) = "yyyy" Then
                            _Year = CInt(_DateParts(i))
                            ' Two-digit years: with CenturyLimit 40, 24 becomes 124 + 1900 = 2024
                            ' and 75 becomes 1975. Years above 99 are kept as typed.
                            If _YearFormat = "yy" Then
                                If _Year <= 99 Then
                                    If _Year < _CenturyLimit Then
                                        _Year += 100
                                    End If
                                    _Year += 1900
                                End If
                            End If
                        ElseIf _FormatParts(i) = "d" OrElse _FormatParts(i) = "dd" Then
                            _Day = CInt(_DateParts(i))
                        ElseIf _FormatParts(i) = "m" OrElse _FormatParts(i) = "mm" Then
                            _Month = CInt(_DateParts(i))
                        ElseIf _FormatParts(i) = "mmm" Then
                            ' Month names are matched without regard to case, starting at index 1.
                            ' No match leaves the month at 0, so no date is returned.
                            For j = 1 To _ShortMonth.Length - 1
                                If _ShortMonth(j).ToLower = _DateParts(i).ToLower & _Dot Then
                                    _Month = j
                                    Exit For
                                End If
                            Next
                        Else
                            For j = 1 To _LongMonth.Length - 1
                                If _LongMonth(j).ToLower = _DateParts(i).ToLower Then
                                    _Month = j
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                    ' All three parts must be non-zero. The constructor still throws for, e.g., 31
                    ' February, and the Catch turns that into the empty result.
                    If _Day <> 0 AndAlso _Month <> 0 AndAlso _Year <> 0 Then
                        Return New DateTime(_Year, _Month, _Day)
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Adds a fixed-date holiday; 0 for Month or Year matches any month or year in ValidateType1.
    ''' The list is recreated if it was set to Nothing.
    ''' </summary>
    Public Sub AddHoliday(ByVal Day As Integer, ByVal Month As Integer, ByVal Year As Integer, ByVal Description As String)
        If _Holidays Is Nothing Then
            _Holidays = New ArrayList
        End If
        _Holidays.Add(New SpecialDaysObject1(Day, Month, Year, Description))
    End Sub

    ''' <summary>
    ''' Adds a weekday-rule holiday, checked on the server by ValidateType2.
    ''' </summary>
    Public Sub AddHoliday(ByVal Sequence As SequenceEnum, ByVal DayWeek As DayWeekEnum, ByVal Month As MonthEnum, ByVal Description As String)
        If _Holidays Is Nothing Then
            _Holidays = New ArrayList
        End If
        _Holidays.Add(New SpecialDaysObject2(Sequence, DayWeek, Month, Description))
    End Sub

    ''' <summary>
    ''' Special days of all three kinds are only sent to the client; ValidateCalendar does not read
    ''' them.
    ''' </summary>
    Public Sub AddSpecialDay(ByVal Day As Integer, ByVal Month As Integer, ByVal Year As Integer, ByVal Description As String)
        If _SpecialDays Is Nothing Then
            _SpecialDays = New ArrayList
        End If
        _SpecialDays.Add(New SpecialDaysObject1(Day, Month, Year, Description))
    End Sub

    Public Sub AddSpecialDay(ByVal Sequence As SequenceEnum, ByVal DayWeek As DayWeekEnum, ByVal Month As MonthEnum, ByVal Description As String)
        If _SpecialDays Is Nothing Then
            _SpecialDays = New ArrayList
        End If
        _SpecialDays.Add(New SpecialDaysObject2(Sequence, DayWeek, Month, Description))
    End Sub

    ''' <summary>
    ''' Adds a recurring special day, sent to the client as its begin date parts, interval,
    ''' frequency and count.
    ''' </summary>
    Public Sub AddSpecialDay(ByVal BeginDate As DateTime, ByVal Interval As Integer, ByVal Frequency As FrequencyEnum, ByVal Times As Integer, ByVal Description As String)
        If _SpecialDays Is Nothing Then
            _SpecialDays = New ArrayList
        End If
        _SpecialDays.Add(New SpecialDaysObject3(BeginDate, Interval, Frequency, Times, Description))
    End Sub

#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Weekend days as DayOfWeek digits, taken from a doubled week so the run can wrap: Saturday
    ''' (6) with 2 days gives "60", Friday (5) with 3 gives "560".
    ''' </summary>
    Private Function GetWeekend() As String
        Return "01234560123456".Substring(CInt(_Weekend), _WeekendDays)
    End Function

    ''' <summary>
    ''' Each Get list function builds a new ArrayList on every call. Positions matter, because
    ''' lookups return list indices.
    ''' </summary>
    Friend Shared Function GetScriptsValidators() As ArrayList
        Dim _List As New ArrayList
        _List.Add("No Validate")
        _List.Add("Server Only")
        _List.Add("Server & Client")
        Return _List
    End Function

    Friend Shared Function GetYearFormat() As ArrayList
        Dim _List As New ArrayList
        _List.Add("yy")
        _List.Add("yyyy")
        Return _List
    End Function

    ''' <summary>
    ''' Index 0 is the default layout and is not sent to the client.
    ''' </summary>
    Friend Shared Function GetButtons() As ArrayList
        Dim _List As New ArrayList
        _List.Add("[<][>][m][y]  [x]")
        _List.Add("[<][m][y]  [>]")
        _List.Add("[m][y]  [x]")
        _List.Add("[<]  m y  [>]")
        Return _List
    End Function

    ''' <summary>
    ''' Shared by ShowCarnival and ShowGoodFriday. Index 1 "Holiday" is the value checked on the
    ''' server.
    ''' </summary>
    Friend Shared Function GetCarnival() As ArrayList
        Dim _List As New ArrayList
        _List.Add("False")
        _List.Add("Holiday")
        _List.Add("Special Day")
        Return _List
    End Function

    Friend Shared Function GetSeparator() As ArrayList
        Dim _List As New ArrayList
        _List.Add("-")
        _List.Add(".")
        _List.Add("/")
        Return _List
    End Function

    ''' <summary>
    ''' Entry 1, "dd mm yyyy", is the default and the fallback for unknown formats.
    ''' </summary>
    Friend Shared Function GetFormat() As ArrayList
        Dim _List As New ArrayList
        _List.Add("d m yyyy")
        _List.Add("dd mm yyyy")
        _List.Add("d mmm yyyy")
        _List.Add("dd mmm yyyy")
        _List.Add("d mmmm yyyy")
        _List.Add("dd mmmm yyyy")
        _List.Add("m d yyyy")
        _List.Add("mm dd yyyy")
        _List.Add("mmm d yyyy")
        _List.Add("mmm dd yyyy")
        _List.Add("mmmm d yyyy")
        _List.Add("mmmm dd yyyy")
        _List.Add("yyyy m d")
        _List.Add("yyyy mm dd")
        _List.Add("yyyy mmm d")
        _List.Add("yyyy mmm dd")
        _List.Add("yyyy mmmm d")
        _List.Add("yyyy mmmm dd")
        Return _List
    End Function

    ''' <summary>
    ''' Returns the list's own spelling of a value matched without regard to case, or the entry at
    ''' _Default when nothing matches, e.g. "server only" gives "Server Only".
    ''' </summary>
    Private Function VerifyValueList(ByVal _Value As String, ByVal _List As ArrayList, ByVal _Default As Integer) As String
        Return CStr(_List(GetValueFromList(_Value, _List, _Default)))
    End Function

    ''' <summary>
    ''' Case-insensitive position lookup. When nothing matches, the For loop ends with i equal
    ''' to Count, and that is replaced by the default index _Default. Example: "server &amp; client"
    ''' against GetScriptsValidators gives 2, and an unknown "none" with default 2 also gives 2.
    ''' </summary>
    Private Function GetValueFromList(ByVal _Value As String, ByVal _List As ArrayList, ByVal _Default As Integer) As Integer
        Dim i As Integer
        For i = 0 To _List.Count - 1
            If CStr(_List(i)).ToLower = _Value.ToLower Then
                Exit For
            End If
        Next
        If i > _List.Count - 1 Then
            i = _Default
        End If
        Return i
    End Function

    ''' <summary>
    ''' Design-time markup: the designer image, wrapped in an absolutely positioned span when the
    ''' control's style asks for absolute positioning.
    ''' </summary>
    Friend Function GetPositionStyle() As String
        Dim _Image As String = GetImage()
        If Style("POSITION") IsNot Nothing AndAlso Style("POSITION").ToLower = "absolute" Then
            Dim _sbStyle As New StringBuilder
            _sbStyle.Append("<span style='")
            _sbStyle.Append("position:absolute;")
            If Style("TOP") IsNot Nothing Then
                _sbStyle.Append("top:" & Style("TOP").ToString & ";")
            Else
                _sbStyle.Append("top:0px;")
            End If
            If Style("LEFT") IsNot Nothing Then
                _sbStyle.Append("left:" & Style("LEFT").ToString & ";")
            Else
                _sbStyle.Append("left:0px;")
            End If
            _sbStyle.Append("'>")
            _sbStyle.Append(_Image)
            _sbStyle.Append("</Span>")
            Return _sbStyle.ToString
        End If
        Return _Image
    End Function

    ''' <summary>
    ''' Design-time image for the visible, disabled or hidden state. It is written once from an
    ''' embedded resource into the temp folder and then reused by file path.
    ''' </summary>
    Friend Function GetImage() As String
        Dim _File As String
        If Not Visible Then
            _File = Path.GetTempPath() & "PopCalendarDesignerInvisible.gif"
        ElseIf Not Enabled Then
            _File = Path.GetTempPath() & "PopCalendarDesignerDisabled.gif"
        Else
            _File = Path.GetTempPath() & "PopCalendarDesigner.gif"
        End If
        ' The temp file is created only when missing, so later designer refreshes read the
        ' existing file.
        If Not File.Exists(_File) Then
            Dim _Assembly As [Assembly] = [Assembly].Load("TALDELIX.Web.WebControl.PopCalendar.Net.2008")
            Dim _Image As System.Drawing.Image
            Dim _Stream As Stream
            If Not Visible Then
                _Stream = _Assembly.GetManifestResourceStream("TALDELIX.Web.WebControl.PopCalendar.Invisible.gif")
            ElseIf Not Enabled Then
                _Stream = _Assembly.GetManifestResourceStream("TALDELIX.Web.WebControl.PopCalendar.Disabled.gif")
            Else
                _Stream = _Assembly.GetManifestResourceStream("TALDELIX.Web.WebControl.PopCalendar.gif")
            End If
            _Image = System.Drawing.Image.FromStream(_Stream)
            _Image.Save(_File, ImageFormat.Gif)
            _Image.Dispose()
            _Stream.Close()
        End If
        Return "<img src='" & _File & "' border='0' />"
    End Function

    ''' <summary>
    ''' Attribute text naming the assembly file, its version and the required script versions,
    ''' placed on the hidden span in Render.
    ''' </summary>
    Private Function GetAssemblyVersion() As String
        Dim _Version As String = ""
        _Version = _Version & "Assembly=""" & [Assembly].GetExecutingAssembly().GetName().Name & ".dll"" "
        _Version = _Version & "AssemblyVersion=""" & [Assembly].GetExecutingAssembly().GetName().Version.ToString & """ "
        _Version = _Version & "PopCalendarJSVersion=""" & _JSMajorVersion.ToString & "." & _JSMinorVersion.ToString("0.0", _JSCulture) & """ "
        _Version = _Version & "PopCalendarFunctionsJSVersion=""" & _JSFMajorVersion.ToString & "." & _JSFMinorVersion.ToString("0.0", _JSCulture) & """"
        Return _Version
    End Function

    ''' <summary>
    ''' With _Root it returns the first path segment, e.g. "/App" for "/App/Pages/Form.aspx".
    ''' Otherwise it tries "/App", then "/App/Pages", and so on. It
    ''' returns the first one under which PopCalendar2008\PopCalendarAjaxNet.js exists on disk,
    ''' with "/PopCalendar2008" appended. Errors from MapPath are ignored, and with no match the
    ''' result is "/PopCalendar2008".
    ''' </summary>
    Private Function GetVirtualPath(ByVal _Root As Boolean) As String

        Dim _File, _Path As String
        Dim _Parts() As String
        Dim _RequestPath As String = Me.Page.Request.Path
        _Path = ""
        Dim i As Integer

        If _RequestPath.LastIndexOf("/") <> -1 Then
            _Parts = _RequestPath.Split("/"c)
        Else
            _Parts = Me.Page.Request.ApplicationPath.Split("/"c)
        End If

        If _Root AndAlso _Parts.Length >= 1 Then
            If _Parts(0).Trim <> "" Then
                Return "/" & _Parts(0)
            End If
            If _Parts.Length >= 2 Then
                If _Parts(1).Trim <> "" Then
                    Return "/" & _Parts(1)
                End If
            End If
        Else
            For i = 0 To _Parts.Length - 1
                If _Parts(i).Trim <> "" Then
                    If i <> 0 Then
                        _Path &= "/"
                    End If
                    _Path &= _Parts(i).Trim
                    _File = Me.Page.Server.MapPath(_Path) & "\PopCalendar2008\PopCalendarAjaxNet.js"
                    Try
                        If File.Exists(_File) Then
                            Return _Path & "/PopCalendar2008"
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Next
        End If

        Return "/PopCalendar2008"

    End Function

    ''' <summary>
    ''' Fills the script folder, CSS file and image folder for this request. It must run before
    ''' PreRender registers includes and before Render writes paths.
    ''' </summary>
    Private Sub SetPathVariables()

        If JavaScriptCustomPath.Trim <> "" Then
            _RutaJavaScripts = JavaScriptCustomPath.Trim
            ' A leading "~" is replaced by the application's path: "~/Scripts" becomes
            ' "/App/Scripts", or "/Scripts" for an application at the site root.
            If _RutaJavaScripts.Chars(0) = "~"c Then
                _RutaJavaScripts = Me.Page.Request.ApplicationPath.TrimEnd("/"c) & _RutaJavaScripts.Substring(1)
            End If
        Else
            _RutaJavaScripts = GetVirtualPath(False)
        End If

        ' Appending a marker and removing "/" plus the marker strips exactly one trailing slash,
        ' e.g. "/App/Scripts/" becomes "/App/Scripts".
        If (_RutaJavaScripts.Trim & "*#$@").IndexOf("/*#$@") <> -1 Then
            _RutaJavaScripts = (_RutaJavaScripts.Trim & "*#$@").Replace("/*#$@", "")
        End If

        ' A blank CssClass uses the "Classic" theme, i.e. "<folder>/CSS/Classic.css" and
        ' "<folder>/CSS/Classic_Images/".
        If _CssClass.Trim = "" Then
            _EffectiveCssClass = "Classic"
            _CssFile = _RutaJavaScripts & "/CSS/Classic.css"
            _ImgDir = _RutaJavaScripts & "/CSS/Classic_Images/"
        Else
            _EffectiveCssClass = _CssClass
            _CssFile = _RutaJavaScripts & "/CSS/" & _CssClass & ".css"
            _ImgDir = _RutaJavaScripts & "/CSS/" & _CssClass & "_Images/"
        End If

    End Sub

    ''' <summary>
    ''' Creates the hidden validator for the target box unless ScriptsValidators is "No Validate",
    ''' wires its ServerValidate to ServerValidation, and adds it as a child control.
    ''' </summary>
    Private Sub AddValidatorControls()
        If GetValueFromList(ScriptsValidators, GetScriptsValidators(), 2) <> 0 Then
            _ValidateControl = New PopCalCustomValidator
            _ValidateControl.ID = Me.ID & "_MessageError"
            _ValidateControl.PopCalID = Me.ID
            _ValidateControl.ValidationGroup = ValidationGroup
            _ValidateControl.SetFocusOnError = ControlFocusOnError
            ' The validator checks the calendar's own text box; its ID is _Control.
            _ValidateControl.ControlToValidate = _Control
            _ValidateControl.ClientValidationFunction = "__PopCalValidateOnSubmit"
            _ValidateControl.Display = ValidatorDisplay.Dynamic
            _ValidateControl.EnableViewState = False
            ' The validator is hidden and positioned off the flow; the visible message comes from
            ' the span built by GetMessageErrorControl.
            _ValidateControl.Style.Add("Position", "Absolute")
            _ValidateControl.Style.Add("Top", "0")
            _ValidateControl.Style.Add("Left", "0")
            _ValidateControl.Style.Add("Z-Index", "0")
            _ValidateControl.Style.Add("Visibility", "hidden")
            ' Every path that clears Controls removes this handler first, so each validator
            ' instance has at most one attached.
            AddHandler _ValidateControl.ServerValidate, AddressOf ServerValidation
            Me.Controls.Add(_ValidateControl)
        End If
    End Sub

    ''' <summary>
    ''' Walks the parent chain to the top, returning True at the first UpdatePanel found.
    ''' </summary>
    Private Function ContentInUpdatePanel() As Boolean
        Dim _Parent As System.Web.UI.Control = Me.Parent
        Do While _Parent IsNot Nothing
            If TypeOf _Parent Is UpdatePanel Then
                Return True
            End If
            _Parent = _Parent.Parent
        Loop
        Return False
    End Function

    ''' <summary>
    ''' Recursively scans a container for message containers and links each one to the calendar it
    ''' names through that calendar's fields. Every calendar met along the way is marked as scanned,
    ''' so their PreRender skips the walk.
    ''' </summary>
    Private Sub SetAllMessageContainer(ByVal _Container As System.Web.UI.Control)
        Dim i As Integer
        Dim _MsgContainer As PopCalendarMessageContainer
        Dim _Calendar As PopCalendar
        For i = 0 To _Container.Controls.Count - 1
            If TypeOf _Container.Controls(i) Is PopCalendarMessageContainer Then
                _MsgContainer = CType(_Container.Controls(i), PopCalendarMessageContainer)
                If _MsgContainer.Calendar.Trim <> "" Then
                    _Calendar = TryCast(Me.FindControl(_MsgContainer.Calendar.Trim), PopCalendar)
                    If _Calendar IsNot Nothing Then
                        _Calendar._MessageContainer = _MsgContainer.ID
                        _Calendar._SetContainer = True
                    End If
                End If
            ElseIf TypeOf _Container.Controls(i) Is PopCalendar Then
                ' The walk does not descend into calendars, so controls nested inside a calendar
                ' are not scanned.
                CType(_Container.Controls(i), PopCalendar)._SetContainer = True
            ElseIf _Container.Controls(i).HasControls Then
                SetAllMessageContainer(_Container.Controls(i))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the error span's attributes and style, then returns Content's markup only when its
    ''' absolute-ness matches bAbsolute. Without a validator the result is empty.
    ''' </summary>
    Friend Function GetMessageErrorControl(ByVal bAbsolute As Boolean) As String

        Dim _Absolute As Boolean
        Dim _ClientID, _Space As String
        Dim _sbStyle As New StringBuilder
        _ClientID = Me.ClientID
        Dim i As Integer
        Dim _Container As PopCalendarMessageContainer = Nothing
        _Absolute = False
        _Space = ""

        If _ValidateControl IsNot Nothing Then

            If _MessageContainer.Trim <> "" Then
                _Container = CType(Me.FindControl(_MessageContainer), PopCalendarMessageContainer)
            End If

            If isCultureBidi() Then
                _sbStyle.Append(" dir='rtl'")
            Else
                _sbStyle.Append(" dir='ltr'")
            End If

            If Not _ShowErrorMessage Then
                _sbStyle.Append(" ShowErrorMessage='" & _ShowErrorMessage.ToString.ToLower & "'")
            End If
            If _ShowMessageBox Then
                _sbStyle.Append(" ShowMessageBox='" & _ShowMessageBox.ToString.ToLower & "'")
            End If

            ' A linked container switches the validator to Static display and copies the
            ' container's position, centring and wrapping. Without one the span is absolute,
            ' hidden by display:none, at 0,0.
            If _Container IsNot Nothing Then
                _ValidateControl.Display = ValidatorDisplay.Static
                _sbStyle.Append(" MessageAlignment='MessageContainer'")
                ' For right-to-left cultures, a fixed-width absolutely positioned container passes
                ' its left and width as attributes for the client.
                If isCultureBidi() AndAlso Not _Container.WrapText AndAlso _Container.Style("POSITION") IsNot Nothing AndAlso _Container.Style("POSITION").ToLower = "absolute" Then
                    If _Container.Style("LEFT") IsNot Nothing Then
                        _sbStyle.Append(" rtlLeft='" & _Container.Style("LEFT") & "'")
                    Else
                        _sbStyle.Append(" rtlLeft='0px'")
                    End If
                    _sbStyle.Append(" rtlWidth='" & _Container.Width.ToString & "'")
                End If
                _sbStyle.Append(" style='")
                ' Outside an UpdatePanel the span starts hidden.
                If Not ContentInUpdatePanel() Then
                    _sbStyle.Append("visibility:hidden;")
                End If
                If _Container.CenterText Then
                    _sbStyle.Append("text-align:center;")
                End If
                If _Container.Style("POSITION") IsNot Nothing AndAlso _Container.Style("POSITION").ToLower = "absolute" Then
                    _Absolute = True
                    _sbStyle.Append("position:absolute;")
                    If _Container.Style("TOP") IsNot Nothing Then
                        _sbStyle.Append("top:" & _Container.Style("TOP").ToString & ";")
                    Else
                        _sbStyle.Append("top:0px;")
                    End If
                    If _Container.Style("LEFT") IsNot Nothing Then
                        _sbStyle.Append("left:" & _Container.Style("LEFT").ToString & ";")
                    Else
                        _sbStyle.Append("left:0px;")
                    End If
                End If
                ' Text wraps only in an absolute container, which gets its width. All other cases
                ' use nowrap.
                If _Container.WrapText And _Absolute Then
                    _sbStyle.Append("width:" & _Container.Width.ToString & ";")
                Else
                    _sbStyle.Append("white-space:nowrap;")
                End If
            Else
                If _MessageAlignment <> MessageAlignmentEnum.UnderTextBoxControl Then
                    _sbStyle.Append(" MessageAlignment='" & _MessageAlignment.ToString & "'")
                End If
                _ValidateControl.Display = ValidatorDisplay.Dynamic
                _sbStyle.Append(" style='display:none;")
                _sbStyle.Append("position:absolute;top:0px;left:0px;white-space:nowrap;")
                _Absolute = True
            End If

            ' Turning off ShowErrorMessage overrides the Display chosen above.
            If Not _ShowErrorMessage Then
                _ValidateControl.Display = ValidatorDisplay.None
            End If

            _sbStyle.Append("z-index:+1000;")
            ' Colours are written as lower-case HTML colours. An empty colour gives "", so no
            ' background is written.
            _sbStyle.Append("color:" & ColorTranslator.ToHtml(_ForeColor).ToLower & ";")

            If ColorTranslator.ToHtml(_BackColor) <> "" Then
                _sbStyle.Append("background-color:" & ColorTranslator.ToHtml(_BackColor).ToLower & ";")
            End If

            ' A border is written only when width, colour and a real style (not NotSet or None)
            ' are all present, and then with 2px padding.
            If CInt(_BorderWidth.Value) <> 0 AndAlso ColorTranslator.ToHtml(_BorderColor) <> "" AndAlso _BorderStyle <> BorderStyle.NotSet AndAlso _BorderStyle <> BorderStyle.None Then
                _sbStyle.Append("border-width:" & _BorderWidth.Value.ToString & "px;")
                _sbStyle.Append("border-color:" & ColorTranslator.ToHtml(_BorderColor).ToLower & ";")
                _sbStyle.Append("border-style:" & _BorderStyle.ToString.ToLower & ";")
                _sbStyle.Append("padding:2px;")
            End If

            ' Font settings come from the base Font, preserved across view state by LoadViewState.
            If MyBase.Font.Name <> "" Then
                _sbStyle.Append("font-family:")
                For i = 0 To MyBase.Font.Names.Length - 1
                    If i <> 0 Then
                        _sbStyle.Append(",")
                    End If
                    _sbStyle.Append(MyBase.Font.Names(i))
                Next
                _sbStyle.Append(";")
            End If

            If MyBase.Font.Italic Then
                _sbStyle.Append("font-style:italic;")
            End If
            If MyBase.Font.Bold Then
                _sbStyle.Append("font-weight:bold;")
            End If
            If Not MyBase.Font.Size.IsEmpty Then
                _sbStyle.Append("font-size:" & MyBase.Font.Size.ToString & ";")
            End If

            ' All set decorations go into one text-decoration value, e.g. "underline
            ' line-through".
            If MyBase.Font.Underline Or MyBase.Font.Overline Or MyBase.Font.Strikeout Then
                _sbStyle.Append("text-decoration:")
                If MyBase.Font.Underline Then
                    _sbStyle.Append("underline")
                    _Space = " "
                End If
                If MyBase.Font.Overline Then
                    _sbStyle.Append(_Space & "overline")
                    _Space = " "
                End If
                If MyBase.Font.Strikeout Then
                    _sbStyle.Append(_Space & "line-through")
                End If
                _sbStyle.Append(";")
            End If

            _sbStyle.Append("'")

            ' Returns the span only when the requested kind and the actual positioning agree;
            ' otherwise the empty string below is returned.
            If bAbsolute And _Absolute Then
                Return _ValidateControl.Content(_MsgCssClass.ToString, _sbStyle.ToString)
            End If
            If Not bAbsolute And Not _Absolute Then
                Return _ValidateControl.Content(_MsgCssClass.ToString, _sbStyle.ToString)
            End If

        End If

        Return ""

    End Function

    ''' <summary>
    ''' Display format: spaces become Separator and, for two-digit years, "yyyy" becomes "yy", e.g.
    ''' "dd mm yyyy" with "/" and "yy" gives "dd/mm/yy".
    ''' </summary>
    Private Function GetCorrectFormat() As String
        Dim _Value As String = _Format.Replace(" ", _Separator)
        If _YearFormat = "yy" Then
            _Value = _Value.Replace("yyyy", "yy")
        End If
        Return _Value
    End Function

    ''' <summary>
    ''' True for the five languages listed by two-letter code. It flips text direction and the
    ''' horizontal offset.
    ''' </summary>
    Private Function isCultureBidi() As Boolean
        Return "syr" = _CalendarCulture.TwoLetterISOLanguageName Or _
            "ar" = _CalendarCulture.TwoLetterISOLanguageName Or _
            "fa" = _CalendarCulture.TwoLetterISOLanguageName Or _
            "ur" = _CalendarCulture.TwoLetterISOLanguageName Or _
            "he" = _CalendarCulture.TwoLetterISOLanguageName
    End Function

    ''' <summary>
    ''' Snapshot of the base font in a fixed order; SetFontInfo reads the values back by the same
    ''' positions.
    ''' </summary>
    Private Function GetFontInfo() As ArrayList
        Dim _FontInfo As New ArrayList
        _FontInfo.Add(MyBase.Font.Names)
        _FontInfo.Add(MyBase.Font.Name)
        _FontInfo.Add(MyBase.Font.Bold)
        _FontInfo.Add(MyBase.Font.Italic)
        _FontInfo.Add(MyBase.Font.Overline)
        _FontInfo.Add(MyBase.Font.Size)
        _FontInfo.Add(MyBase.Font.Strikeout)
        _FontInfo.Add(MyBase.Font.Underline)
        Return _FontInfo
    End Function

    ''' <summary>
    ''' Reapplies the snapshot. An exception leaves the remaining values unapplied.
    ''' </summary>
    Private Sub SetFontInfo(ByVal _Font As ArrayList)
        Try
            MyBase.Font.Names = CType(_Font(0), String())
            MyBase.Font.Name = CStr(_Font(1))
            MyBase.Font.Bold = CBool(_Font(2))
            MyBase.Font.Italic = CBool(_Font(3))
            MyBase.Font.Overline = CBool(_Font(4))
            MyBase.Font.Size = CType(_Font(5), FontUnit)
            MyBase.Font.Strikeout = CBool(_Font(6))
            MyBase.Font.Underline = CBool(_Font(7))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Server validation. The first failing check sets _ErrorMessage and _IsValid and blocks the
    ''' later ones. The order is: unreadable text, required, holidays, Carnival and Good Friday,
    ''' weekend, lower range, upper range. A failure also clears the box.
    ''' </summary>
    Private Function ValidateCalendar() As Boolean

        Dim _Date, _FromDate As DateTime
        _FromDate = Nothing
        Dim _ToDate As DateTime
        _ToDate = Nothing

        ' An earlier failure in the same cycle is returned without rechecking.
        If Not _IsValid Then
            Return False
        End If

        _Date = GetDateValue()

        Dim _Easter As DateTime
        Dim _TextBox As TextBox = CType(Me.FindControl(_Control), TextBox)
        Dim i As Integer
        Dim _Found As Boolean

        If _TextBox IsNot Nothing Then

            ' Text that GetDateValue cannot parse is invalid, while an empty box fails only when
            ' RequiredDate is set.
            If IsEmptyDate(_Date) AndAlso _TextBox.Text.Trim <> "" Then
                If _invalidDateMessage.Trim = "" Then
                    _ErrorMessage = "Invalid Date"
                Else
                    _ErrorMessage = _invalidDateMessage
                End If
                _IsValid = False
            ElseIf IsEmptyDate(_Date) AndAlso _TextBox.Text.Trim = "" AndAlso _RequiredDate Then
                If _requiredDateMessage.Trim = "" Then
                    _ErrorMessage = "Date is Required"
                Else
                    _ErrorMessage = _requiredDateMessage
                End If
                _IsValid = False
            ElseIf Not IsEmptyDate(_Date) Then

                ' Holidays are checked only when they are shown and not selectable. The loop stops
                ' at the first matching entry.
                If _showHolidays AndAlso Not _selectHoliday Then
                    For i = 0 To _Holidays.Count - 1
                        If TypeOf _Holidays(i) Is SpecialDaysObject1 Then
                            _Found = ValidateType1(_Date, CType(_Holidays(i), SpecialDaysObject1))
                        ElseIf TypeOf _Holidays(i) Is SpecialDaysObject2 Then
                            _Found = ValidateType2(_Date, CType(_Holidays(i), SpecialDaysObject2))
                        End If
                        If _Found Then
                            If _holidayMessage.Trim = "" Then
                                _ErrorMessage = "Disabled Holidays"
                            Else
                                _ErrorMessage = _holidayMessage
                            End If
                            _IsValid = False
                            Exit For
                        End If
                    Next

                    ' Carnival and Good Friday count only when set to "Holiday". For 2000, Easter
                    ' is 23 April, so Carnival is 7 March (47 days earlier) and Good Friday is 21
                    ' April.
                    If _addCarnival = "Holiday" OrElse _addGoodFriday = "Holiday" Then
                        If _IsValid Then
                            _Easter = GetDomingoPascuas(_Date.Year)
                            If _addCarnival = "Holiday" Then
                                If _Date.ToString = _Easter.AddDays(-47).ToString Then
                                    If _holidayMessage.Trim = "" Then
                                        _ErrorMessage = "Disabled Holidays"
                                    Else
                                        _ErrorMessage = _holidayMessage
                                    End If
                                    _IsValid = False
                                End If
                            End If
                            If _addGoodFriday = "Holiday" AndAlso _IsValid Then
                                If _Date.ToString = _Easter.AddDays(-2).ToString Then
                                    If _holidayMessage.Trim = "" Then
                                        _ErrorMessage = "Disabled Holidays"
                                    Else
                                        _ErrorMessage = _holidayMessage
                                    End If
                                    _IsValid = False
                                End If
                            End If
                        End If
                    End If
                End If

                ' The weekday digit is looked up in GetWeekend, e.g. Sunday "0" in "60" fails when
                ' weekends are not selectable.
                If Not _selectWeekend AndAlso _IsValid Then
                    If GetWeekend().IndexOf(CInt(_Date.DayOfWeek).ToString) <> -1 Then
                        If _weekendMessage.Trim = "" Then
                            _ErrorMessage = "Disabled Weekends"
                        Else
                            _ErrorMessage = _weekendMessage
                        End If
                        _IsValid = False
                    End If
                End If

                If _From.ToString <> "" AndAlso _IsValid Then
                    ' _VisitedControls lists the text boxes already visited, comma-delimited and
                    ' starting with a comma, e.g. ",txtstart,txtend,". Ranges can chain
                    ' through other calendars, for example A's lower bound is B's box and B's
                    ' is A's. In that case the lookup stops at a box it has already seen
                    ' instead of recursing forever. It is rebuilt before each bound.
                    _VisitedControls = New StringBuilder
                    _VisitedControls.Append(",")
                    _FromDate = GetFromRangeFromCalendar(Me)
                    ' A bound that resolves to empty (no date, or a cycle) means no range check.
                    ' Dates equal to the bound pass.
                    If Not IsEmptyDate(_FromDate) AndAlso DateTime.Compare(_Date, _FromDate) < 0 Then
                        If _From.Message.Trim = "" Then
                            _ErrorMessage = "Out of Range"
                        Else
                            _ErrorMessage = _From.Message
                        End If
                        _IsValid = False
                    End If
                End If

                ' The upper bound is resolved the same way as the lower one, with a fresh visited
                ' list.
                If _To.ToString <> "" AndAlso _IsValid Then
                    _VisitedControls = New StringBuilder
                    _VisitedControls.Append(",")
                    _ToDate = GetToRangeFromCalendar(Me)
                    If Not IsEmptyDate(_ToDate) AndAlso DateTime.Compare(_Date, _ToDate) > 0 Then
                        If _To.Message.Trim = "" Then
                            _ErrorMessage = "Out of Range"
                        Else
                            _ErrorMessage = _To.Message
                        End If
                        _IsValid = False
                    End If
                End If

            End If

            ' On any error the box and the saved date are cleared, and the value is marked as set
            ' so LoadViewState does not restore it.
            If _ErrorMessage <> "" Then
                _SetSelectedDate = True
                _SelectedDate = ""
                _TextBox.Text = ""
                Me.ViewState("TT") = _SelectedDate
            End If

        ElseIf IsEmptyDate(_Date) Then
            ' Without the box, an unparseable or empty date is still cleared from the saved state.
            _SetSelectedDate = True
            _SelectedDate = ""
            Me.ViewState("TT") = _SelectedDate
        End If

        Return _IsValid

    End Function

    ''' <summary>
    ''' Resolves a calendar's lower bound as today plus Increment, a fixed date plus Increment, or
    ''' the date in another calendar's box plus Increment. An empty box falls through to that
    ''' calendar's own lower bound, without adding Increment.
    ''' </summary>
    Private Function GetFromRangeFromCalendar(ByVal _Calendar As PopCalendar) As DateTime
        Dim _Date As DateTime
        _Date = Nothing
        ' A box already in the visited list returns Nothing, ending chains that loop back, e.g. A
        ' to B to A.
        If _Calendar IsNot Nothing AndAlso _VisitedControls.ToString.IndexOf("," & _Calendar.Control.ToLower & ",") = -1 Then
            _VisitedControls.Append(_Calendar.Control.ToLower & ",")
            If _Calendar.From.Today Then
                _Date = DateTime.Today.AddDays(_Calendar.From.Increment)
            ElseIf Not IsEmptyDate(_Calendar.From.Date) Then
                _Date = _Calendar.From.Date.AddDays(_Calendar.From.Increment)
            ElseIf _Calendar.From.Control <> "" Then
                _Date = GetDateValueFromControl(_Calendar.From.Control)
                If IsEmptyDate(_Date) Then
                    _Date = GetFromRangeFromCalendar(GetCalendarFromControl(Me.NamingContainer, _Calendar.From.Control))
                Else
                    _Date = _Date.AddDays(_Calendar.From.Increment)
                End If
            End If
        End If
        Return _Date
    End Function

    ''' <summary>
    ''' Mirror of GetFromRangeFromCalendar for upper bounds, sharing the same visited list.
    ''' </summary>
    Private Function GetToRangeFromCalendar(ByVal _Calendar As PopCalendar) As DateTime
        Dim _Date As DateTime
        _Date = Nothing
        If _Calendar IsNot Nothing AndAlso _VisitedControls.ToString.IndexOf("," & _Calendar.Control.ToLower & ",") = -1 Then
            _VisitedControls.Append(_Calendar.Control.ToLower & ",")
            If _Calendar.To.Today Then
                _Date = DateTime.Today.AddDays(_Calendar.To.Increment)
            ElseIf Not IsEmptyDate(_Calendar.To.Date) Then
                _Date = _Calendar.To.Date.AddDays(_Calendar.To.Increment)
            ElseIf _Calendar.To.Control <> "" Then
                _Date = GetDateValueFromControl(_Calendar.To.Control)
                If IsEmptyDate(_Date) Then
                    _Date = GetToRangeFromCalendar(GetCalendarFromControl(Me.NamingContainer, _Calendar.To.Control))
                Else
                    _Date = _Date.AddDays(_Calendar.To.Increment)
                End If
            End If
        End If
        Return _Date
    End Function

    ''' <summary>
    ''' Depth-first search from the given container for the first calendar whose Control matches
    ''' without regard to case. It does not descend into calendars, and returns Nothing when no
    ''' calendar matches.
    ''' </summary>
    Private Function GetCalendarFromControl(ByVal _Container As System.Web.UI.Control, ByVal _Control As String) As PopCalendar
        Dim i As Integer
        Dim _Calendar As PopCalendar
        For i = 0 To _Container.Controls.Count - 1
            If TypeOf _Container.Controls(i) Is PopCalendar Then
                If _Control.ToLower = CType(_Container.Controls(i), PopCalendar).Control.ToLower Then
                    Return CType(_Container.Controls(i), PopCalendar)
                End If
            ElseIf _Container.Controls(i).HasControls Then
                _Calendar = GetCalendarFromControl(_Container.Controls(i), _Control)
                If _Calendar IsNot Nothing Then
                    Return _Calendar
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Day must match exactly; Month or Year 0 acts as a wildcard. (1, 1, 0) matches every 1
    ''' January.
    ''' </summary>
    Private Function ValidateType1(ByVal _Date As DateTime, ByVal _Type1 As SpecialDaysObject1) As Boolean
        If _Type1.Day = _Date.Day Then
            If _Type1.Month = 0 OrElse (_Type1.Month = _Date.Month AndAlso _Type1.Month <> 0) Then
                If _Type1.Year = 0 OrElse (_Type1.Year = _Date.Year AndAlso _Type1.Year <> 0) Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Weekday and month (or All) must match. Then All matches any occurrence, Last matches when a
    ''' week later falls in another month, and otherwise the weeks stepped back until the month
    ''' changes give the occurrence number.
    ''' </summary>
    Private Function ValidateType2(ByVal _Date As DateTime, ByVal _Type2 As SpecialDaysObject2) As Boolean
        If CInt(_Date.DayOfWeek) = CInt(_Type2.DayWeek) Then
            If _Date.Month = CInt(_Type2.Month) OrElse _Type2.Month = MonthEnum.All Then
                If _Type2.Sequence = SequenceEnum.All Then
                    Return True
                End If
                Dim _OtherDate As DateTime
                If _Type2.Sequence = SequenceEnum.Last Then
                    _OtherDate = _Date.AddDays(7)
                    If _Date.Month <> _OtherDate.Month Then
                        Return True
                    End If
                Else
                    Dim _Week As Integer
                    ' For Thursday 28 Nov 2024, stepping back reaches 31 October at the fourth
                    ' week, so it matches Fourth. Five steps always leave the month, so the loop
                    ' always exits early.
                    For _Week = 1 To 5
                        _OtherDate = _Date.AddDays(-7 * _Week)
                        If _Date.Month <> _OtherDate.Month Then
                            Exit For
                        End If
                    Next
                    If _Week = CInt(_Type2.Sequence) Then
                        Return True
                    End If
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Leading comma before each name, then split, so index 0 is "" and index 1 is January,
    ''' matching month numbers.
    ''' </summary>
    Private Function GetShortMonth() As String()
        Dim _sbMonths As New StringBuilder
        Dim i As Integer
        For i = 0 To _AbbMonthNames.Length - 1
            _sbMonths.Append("," & _AbbMonthNames(i))
        Next
        Return _sbMonths.ToString.Split(","c)
    End Function

    Private Function GetLongMonth() As String()
        Dim _sbMonths As New StringBuilder
        Dim i As Integer
        For i = 0 To _MonthNames.Length - 1
            _sbMonths.Append("," & _MonthNames(i))
        Next
        Return _sbMonths.ToString.Split(","c)
    End Function

    ''' <summary>
    ''' Resets the match flag before searching from this calendar's naming container.
    ''' </summary>
    Private Function GetDateValueFromControl(ByVal _Control As String) As DateTime
        _FindControlRecursive = False
        Return GetDateValueFromControlRecursive(Me.NamingContainer, _Control)
    End Function

    ''' <summary>
    ''' Returns the parsed date of the first calendar, depth-first, whose Control matches without
    ''' regard to case. Once a match is found the search stops even if its date is empty.
    ''' </summary>
    Private Function GetDateValueFromControlRecursive(ByVal _Container As System.Web.UI.Control, ByVal _Control As String) As DateTime
        Dim i As Integer
        Dim _Date As DateTime = Nothing
        For i = 0 To _Container.Controls.Count - 1
            If TypeOf _Container.Controls(i) Is PopCalendar Then
                If _Control.ToLower = CType(_Container.Controls(i), PopCalendar).Control.ToLower Then
                    _FindControlRecursive = True
                    Return CType(_Container.Controls(i), PopCalendar).GetDateValue()
                End If
            ElseIf _Container.Controls(i).HasControls Then
                _Date = GetDateValueFromControlRecursive(_Container.Controls(i), _Control)
                If Not IsEmptyDate(_Date) OrElse _FindControlRecursive Then
                    Return _Date
                End If
            End If
        Next
        Return _Date
    End Function

    ''' <summary>
    ''' Only DateTime.MinValue, the value of Nothing for DateTime, counts as empty.
    ''' </summary>
    Private Function IsEmptyDate(ByVal _Date As DateTime) As Boolean
        Return DateTime.Compare(_Date, New DateTime(1, 1, 1)) <= 0
    End Function

    ''' <summary>
    ''' Truncates toward zero: 3.7 gives 3 and -3.7 gives -3.
    ''' </summary>
    Private Function FixDouble(ByVal _Number As Double) As Double
        If _Number >= 0 Then
            Return Math.Floor(_Number)
        End If
        Return -Math.Floor(-_Number)
    End Function

    ''' <summary>
    ''' Gregorian Easter Sunday counted from 21 March using golden number, epact and century
    ''' corrections. For 2000: golden 6, epact 26, adjusted 24, so the full-moon offset is 30 and 3
    ''' weekday days follow, giving 21 March + 33 = 23 April.
    ''' </summary>
    Private Function GetDomingoPascuas(ByVal y As Integer) As DateTime
        Dim _Century As Double = FixDouble(y / 100)
        Dim _Golden As Double = (y + 1) Mod 19
        Dim _GoldenAdj As Double = _Golden + 19 * FixDouble((19 - _Golden) / 19)
        ' VB's Mod keeps the dividend's sign, so the remainder lies in -6 to 6 and adding 7 keeps
        ' it positive; for 2000 this gives 7 + (-6) = 1.
        Dim _DomLetter As Double = 7 + (1 - y - FixDouble(y / 4) + _Century - FixDouble(_Century / 4)) Mod 7
        Dim _Epact As Double = (11 * _GoldenAdj - 10) Mod 30
        Dim _Solar As Double = -(_Century - 16) + FixDouble((_Century - 16) / 4)
        Dim _Lunar As Double = FixDouble((_Century - 15 - FixDouble((_Century - 17) / 25)) / 3)
        Dim _EpactAdj As Double = (30 + _Epact + _Solar + _Lunar) Mod 30
        ' Adds 30 when the adjusted epact is 24 or more. For 2000, 24 - 24 + 30 = 30.
        Dim _FullMoon As Double = 24 - _EpactAdj + 30 * FixDouble(_EpactAdj / 24)
        Dim _FullMoonDay As Double = (27 - _EpactAdj + 30 * FixDouble(_EpactAdj / 24)) Mod 7
        Dim _Days As Double = _FullMoon + (7 + _DomLetter - _FullMoonDay) Mod 7
        Dim _Date As New DateTime(y, 3, 21)
        Return _Date.AddDays(_Days)
    End Function

#End Region

#Region " Web Control Custom Enumerator -- Don't Add To Comment Code "

    ''' <summary>
    ''' StartAt's Default (-1) defers to the culture's first weekday. The other values are DayOfWeek
    ''' numbers sent as they are.
    ''' </summary>
    Public Enum StartAtEnum As Integer

        [Default] = -1
        Sunday = 0
        Monday = 1
        Tuesday = 2
        Wednesday = 3
        Thursday = 4
        Friday = 5
        Saturday = 6

    End Enum

    Public Enum MonthEnum As Integer

        All = 0
        January = 1
        February = 2
        March = 3
        April = 4
        May = 5
        June = 6
        July = 7
        August = 8
        September = 9
        October = 10
        November = 11
        December = 12

    End Enum

    ''' <summary>
    ''' Last is -1 and All is 0. ValidateType2 compares the counted week with the other values,
    ''' First (1) through Fourth (4).
    ''' </summary>
    Public Enum SequenceEnum As Integer

        All = 0
        First = 1
        Second = 2
        Third = 3
        Fourth = 4
        Last = -1

    End Enum

    Public Enum DayWeekEnum As Integer

        Sunday = 0
        Monday = 1
        Tuesday = 2
        Wednesday = 3
        Thursday = 4
        Friday = 5
        Saturday = 6

    End Enum

    ''' <summary>
    ''' Sent to the client as a number for recurring special days; the server does not use it.
    ''' </summary>
    Public Enum FrequencyEnum As Integer

        Day = 0
        Week = 1

    End Enum

    Public Enum AutoPostBackEnum As Integer

        [Default] = 0
        [True] = 1
        [False] = 2

    End Enum

    Public Enum DayNameFormatEnum As Integer

        Full = 0
        [Short] = 1
        FirstLetter = 2
        FirstTwoLetters = 3

    End Enum

    Public Enum MessageAlignmentEnum As Integer

        UnderTextBoxControl = 0
        RightCalendarControl = 1

    End Enum

    Public Enum WeekNumberFormulaEnum As Integer

        [Default] = 0
        AlwaysJanuary1IsWeek1 = 1

    End Enum

    ''' <summary>
    ''' Numbers equal DayOfWeek values, used as the start position in GetWeekend's digit string.
    ''' </summary>
    Public Enum WeekendEnum As Integer

        Sunday = 0
        Monday = 1
        Tuesday = 2
        Wednesday = 3
        Thursday = 4
        Friday = 5
        Saturday = 6

    End Enum

#End Region

End Class

#End Region
