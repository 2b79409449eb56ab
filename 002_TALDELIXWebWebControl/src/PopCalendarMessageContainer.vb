Imports System.ComponentModel
Imports System.Drawing
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TALDELIX.Web.WebControl.PopCalendar

<ToolboxData("<{0}:PopCalendarMessageContainer runat=server></{0}:PopCalendarMessageContainer>"), _
Designer(GetType(PopCalendarDesignerMessageContainer)), _
ToolboxBitmap(GetType(PopCalendar), "TALDELIX.Web.WebControl.PopCalendarMessageContainer.bmp")> _
Public Class PopCalendarMessageContainer
    Inherits System.Web.UI.WebControls.WebControl

#Region "Enumaration"
    ''' <summary>
    ''' The member names are written as the HTML dir attribute value.
    ''' </summary>
    Public Enum DirEnum
        ltr
        rtl
    End Enum
#End Region

    ''' <summary>
    ''' Shared, so one instance serves every container on every page.
    ''' </summary>
    Public Shared OverWriteProperties As New OverWriteProperties
    Dim _Calendar As String = ""
    Dim _WrapText As Boolean = False
    Dim _CenterText As Boolean = False
    Dim _dir As DirEnum = DirEnum.ltr

    Public Sub New()
        MyBase.New()

        'get the position style if exist
        If Not Style("POSITION") Is Nothing AndAlso Style("POSITION").ToLower = "absolute" Then
            ' MyBase is used to skip the position test in the overriding Width setter.
            MyBase.Width = Unit.Pixel(125)
        End If

        'viewstate is not used
        MyBase.EnableViewState = False
    End Sub

    ''' <summary>
    ''' Properties are overwritten at both Init and Load, never at design time, so the designer
    ''' preview shows what was set in the property grid.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        If Not Me.DesignMode Then
            OverWriteProperties.OverWriteMessageContainerProperties(Me)
        End If
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        If Not Me.DesignMode Then
            OverWriteProperties.OverWriteMessageContainerProperties(Me)
        End If
    End Sub

    'this method is also use in designer to the container
    Friend Function GetPositionStyle() As String
        ' Builds the red placeholder markup for the designer. For absolute position, top 10px,
        ' left 20px, width 125px, no wrap, it yields an outer dotted span at
        ' top:10px;left:20px;Width:125px; wrapping a solid-framed span with
        ' "&nbsp;P.C.M.C.&nbsp;".
        Dim blnAbsolute As Boolean = False
        Dim strRtn As StringBuilder
        Dim strSpace As String = "&nbsp;"
        Dim strTop As String
        Dim strLeft As String
        Dim strPosition As String

        strRtn = New StringBuilder
        strRtn.Append("<span")

        ' Direction only drives this preview. At run time the message comes from the calendar
        ' itself.
        If Direction = DirEnum.ltr Then
            strRtn.Append(" dir='ltr'")
        Else
            strRtn.Append(" dir='rtl'")
        End If

        strRtn.Append(" style='white-space:nowrap;")

        'get the position style if exist
        strPosition = Style("POSITION")

        ' The Nothing test comes first so ToLower is never called on a missing POSITION style.
        ' Without absolute position, only the red color is emitted.
        If Not Style("POSITION") Is Nothing AndAlso strPosition.ToLower = "absolute" Then
            blnAbsolute = True

            strRtn.Append("position:absolute;")

            strTop = Style("TOP")
            If Not strTop Is Nothing Then
                strRtn.Append("top:" + strTop + ";")
            Else
                ' A missing TOP or LEFT falls back to 0px so the absolute span still has a
                ' full position.
                strRtn.Append("top:0px;")
            End If

            strLeft = Style("LEFT")
            If Not strLeft Is Nothing Then
                strRtn.Append("left:" + strLeft + ";")
            Else
                strRtn.Append("left:0px;")
            End If
        End If

        'get the styling
        If WrapText And blnAbsolute Then
            strRtn.Append("color:red;border:1px solid black;")
            ' Unit.ToString gives the CSS form, so Unit.Pixel(125) becomes "Width:125px;".
            strRtn.Append("Width:" + Width.ToString + ";")
            If CenterText Then
                strRtn.Append("text-align:center;")
                ' Centering only applies when wrapping in absolute mode; it also drops the
                ' &nbsp; padding so the centered text is not pushed off center.
                strSpace = ""
            End If
        ElseIf blnAbsolute Then
            strRtn.Append("color:red;border:1px dotted black;padding-top:1px;padding-bottom:1px;")
            ' Closes the outer span's style attribute early so the framed inner span can open.
            ' Its own style attribute is closed by the shared "'>" below, and it is closed
            ' before the outer span at the end.
            strRtn.Append("Width:" + Width.ToString + ";'>")
            strRtn.Append("<span style='color:red;border:1px solid black;width:1px;white-space:nowrap;")
        Else
            strRtn.Append("color:red;")
        End If

        strRtn.Append("'>")

        If WrapText And blnAbsolute Then
            ' Wrapping is done with an explicit <br> because the outer style always carries
            ' white-space:nowrap.
            strRtn.Append(strSpace + "P.C.<br>" + strSpace + "M.C." + strSpace)
        Else
            strRtn.Append(strSpace + "P.C.M.C." + strSpace)
            If blnAbsolute Then
                strRtn.Append("</span>")
            End If
        End If

        strRtn.Append("</span>")
        Return strRtn.ToString
    End Function

#Region "public Properties visible only in tool area"
    <Description("TALDELIX.PopCalendar"), _
    Bindable(False), _
    Browsable(True), _
    Editor(GetType(CommonEditor), GetType(System.Drawing.Design.UITypeEditor)), _
    Category("Behavior"), _
    DefaultValue("")> _
    Public Property Calendar() As String
        Get
            Return _Calendar
        End Get
        Set(ByVal value As String)
            _Calendar = value
        End Set
    End Property

    <Description("Wrap the message eror."), _
    Bindable(False), _
    Browsable(True), _
    Category("Behavior"), _
    DefaultValue(False)> _
    Public Property WrapText() As Boolean
        Get
            Return _WrapText
        End Get
        Set(ByVal value As Boolean)
            _WrapText = value
        End Set
    End Property

    <Description("Center text in message container."), _
    Bindable(False), _
    Browsable(True), _
    Category("Behavior"), _
    DefaultValue(False)> _
    Public Property CenterText() As Boolean
        Get
            Return _CenterText
        End Get
        Set(ByVal value As Boolean)
            _CenterText = value
        End Set
    End Property

    <Description("This property is used only in design time. In runtime the message container use the calendar direction."), _
    Bindable(False), _
    Browsable(True), _
    Category("Design Only"), _
    DefaultValue(GetType(DirEnum), "0")> _
    Public Property Direction() As DirEnum
        Get
            Return _dir
        End Get
        Set(ByVal value As DirEnum)
            _dir = value
        End Set
    End Property
#End Region

#Region "Dummy properties window Sytle: overload virtual added browsable false"
    ''' <summary>
    ''' The overrides in these regions hide base properties from the property grid. Their
    ''' setters discard the value, so markup or code that sets them has no effect.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced), _
    Bindable(False), _
    Browsable(False), _
    DefaultValue("")> _
    Public Overloads Property SkinID() As String
        Get
            Return MyBase.SkinID
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Advanced), _
    Bindable(False), _
    Browsable(False), _
    DefaultValue(True)> _
    Public Overrides Property EnableTheming() As Boolean
        Get
            Return MyBase.EnableTheming
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Advanced), _
    Bindable(False), _
    Browsable(False), _
    DefaultValue(GetType(Unit), "")> _
    Public Overloads Overrides Property Width() As Unit
        Get
            Return MyBase.Width
        End Get
        Set(ByVal Value As Unit)
            'the width will accept only in absolute mode
            If Not Style("POSITION") Is Nothing AndAlso Style("POSITION").ToLower = "absolute" Then
                MyBase.Width = Value
            End If
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Advanced), _
    Bindable(False), _
    Browsable(False), _
    DefaultValue(GetType(Unit), "")> _
    Public Overloads Overrides Property Height() As Unit
        Get
            Return MyBase.Height
        End Get
        Set(ByVal Value As Unit)
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Advanced), _
    Bindable(False), _
    Browsable(False), _
    DefaultValue(GetType(Unit), "")> _
    Public Overloads Overrides Property BorderWidth() As Unit
        Get
            Return MyBase.BorderWidth
        End Get
        Set(ByVal Value As Unit)
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Advanced), _
    Bindable(False), _
    Browsable(False), _
    DefaultValue(GetType(Drawing.Color), "")> _
    Public Overloads Overrides Property BorderColor() As Drawing.Color
        Get
            Return MyBase.BorderColor
        End Get
        Set(ByVal Value As Drawing.Color)
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Advanced), _
    Bindable(False), _
    Browsable(False), _
    DefaultValue(BorderStyle.NotSet)> _
    Public Overloads Overrides Property BorderStyle() As BorderStyle
        Get
            Return MyBase.BorderStyle
        End Get
        Set(ByVal Value As BorderStyle)
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Advanced), _
    Bindable(False), _
    Browsable(False), _
    DefaultValue(GetType(Drawing.Color), "")> _
    Public Overloads Overrides Property ForeColor() As Drawing.Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal Value As Drawing.Color)
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Advanced), _
    Bindable(False), _
    Browsable(False), _
    DefaultValue(GetType(Drawing.Color), "")> _
    Public Overloads Overrides Property BackColor() As Drawing.Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal Value As Drawing.Color)
        End Set
    End Property

    ''' <summary>
    ''' Font is only hidden. The base FontInfo is returned, so its members can still be changed.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced), _
    Bindable(False), _
    Browsable(False)> _
    Public Overloads Overrides ReadOnly Property Font() As FontInfo
        Get
            Return MyBase.Font
        End Get
    End Property

    <EditorBrowsable(EditorBrowsableState.Advanced), _
    Bindable(False), _
    Browsable(False), _
    DefaultValue("")> _
    Public Overloads Overrides Property CssClass() As String
        Get
            Return MyBase.CssClass
        End Get
        Set(ByVal Value As String)
        End Set
    End Property
#End Region

#Region "Dummy properties window Behavior: overload virtual added browsable false"
    <EditorBrowsable(EditorBrowsableState.Advanced), _
    Bindable(False), _
    Browsable(False), _
    DefaultValue("")> _
    Public Overloads Overrides Property AccessKey() As String
        Get
            Return MyBase.AccessKey
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Advanced), _
    Bindable(False), _
    Browsable(False), _
    DefaultValue(True)> _
    Public Overrides Property EnableViewState() As Boolean
        Get
            Return MyBase.EnableViewState
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Advanced), _
    Bindable(False), _
    Browsable(False), _
    DefaultValue(True)> _
    Public Overloads Overrides Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Advanced), _
    Bindable(False), _
    Browsable(False), _
    DefaultValue(CShort(0))> _
    Public Overloads Overrides Property TabIndex() As Short
        Get
            Return MyBase.TabIndex
        End Get
        Set(ByVal Value As Short)
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Advanced), _
    Bindable(False), _
    Browsable(False), _
    DefaultValue("")> _
    Public Overloads Overrides Property ToolTip() As String
        Get
            Return MyBase.ToolTip
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Advanced), _
    Bindable(False), _
    Browsable(False), _
    DefaultValue(True)> _
    Public Overloads Overrides Property Visible() As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property
#End Region

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        Dim Calendar As PopCalendar
        Dim txtbox1 As System.Web.UI.WebControls.TextBox
        Dim strMessage As String

        ' At design time only the preview is written; no calendar lookup is done.
        If Me.DesignMode Then
            'write the position string
            writer.Write(GetPositionStyle())
        ElseIf _Calendar <> "" Then

            ' FindControl searches this control's naming container, so the calendar must share
            ' it.
            Calendar = CType(Me.FindControl(_Calendar), PopCalendar)

            If Not Calendar Is Nothing Then
                ' The calendar's Control value is looked up from this container too, so the
                ' text box must also share the naming container.
                txtbox1 = CType(Me.FindControl(Calendar.Control), System.Web.UI.WebControls.TextBox)

                'check is not understand
                If Not txtbox1 Is Nothing AndAlso txtbox1.ID.IndexOf("_Buffer") = -1 _
                AndAlso txtbox1.Visible AndAlso txtbox1.Enabled Then
                    'get the message to interpreter
                    strMessage = Calendar.GetMessageErrorControl(False)
                    ' An empty message writes nothing, so the spot stays blank when there is
                    ' no error.
                    If strMessage <> "" Then writer.Write(strMessage)
                End If 'has control
            End If 'has calendar
        End If
    End Sub

End Class
