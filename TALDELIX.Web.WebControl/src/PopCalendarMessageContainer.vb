' Shows a linked PopCalendar's error message at run time and a red placeholder box in the
' designer. At run time OnInit and OnLoad both hand the control to the shared OverWriteProperties
' instance. Render then resolves the Calendar ID to a PopCalendar and that calendar's Control to a
' TextBox. It writes the calendar's GetMessageErrorControl(False) output only when that text box
' is visible, enabled and not a "_Buffer" box. In design mode Render writes the markup built by
' GetPositionStyle, which reads Direction, WrapText, CenterText, Width and the POSITION, TOP and
' LEFT style entries.
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Drawing
Imports System.Drawing.Design
Imports System.ComponentModel.Design

<ToolboxBitmap(GetType(PopCalendar), "TALDELIX.Web.WebControl.PopCalendarMessageContainer.bmp")> _
   <Designer(GetType(PopCalendarDesignerMessageContainer))> _
<ToolboxData("<{0}:PopCalendarMessageContainer runat=server></{0}:PopCalendarMessageContainer>")> _
Public Class PopCalendarMessageContainer
	Inherits System.Web.UI.WebControls.WebControl

       ''' <summary>
       ''' GetPositionStyle writes ltr or rtl verbatim as the value of the placeholder's dir
       ''' attribute.
       ''' </summary>
       Public Enum DirEnum
           ltr
           rtl
       End Enum

       ''' <summary>
       ''' Being Shared, one OverWriteProperties instance serves every message container in the
       ''' application domain; it is called from OnInit and OnLoad, but never in design mode.
       ''' </summary>
       Public Shared OverWriteProperties As New OverWriteProperties

	''' <summary>
	''' ID of the PopCalendar that Render looks up; with the empty default, Render writes nothing at
	''' run time.
	''' </summary>
	Private _Calendar As String = ""		
	''' <summary>
	''' WrapText and CenterText affect only the design-time placeholder, and only when POSITION is
	''' absolute; CenterText has no effect unless WrapText is also set.
	''' </summary>
	Private _WrapText As Boolean = False
	Private _CenterText As Boolean = False

#Region "		Init"

       Private _dir As DirEnum = DirEnum.ltr

	''' <summary>
	''' Width defaults to 125 pixels only if the style already holds POSITION absolute. View state
	''' is turned off through the base property because the EnableViewState overload below drops
	''' assignments.
	''' </summary>
	Public Sub New()
		MyBase.New()
		If Style("POSITION") IsNot Nothing AndAlso Style("POSITION").ToLower = "absolute" Then
			MyBase.Width = Unit.Pixel(125)
		End If
		MyBase.EnableViewState = False
	End Sub

	''' <summary>
	''' Outside the designer the overwrite runs before the base handler, here and again in OnLoad,
	''' so it is applied once more after anything set on the control between the two phases.
	''' </summary>
	Protected Overrides Sub OnInit(ByVal e As EventArgs)
           If Not Me.DesignMode Then
               OverWriteProperties.OverWriteMessageContainerProperties(Me)
           End If
           MyBase.OnInit(e)
       End Sub


	Protected Overrides Sub OnLoad(ByVal e As EventArgs)
           If Not Me.DesignMode Then
               OverWriteProperties.OverWriteMessageContainerProperties(Me)
           End If
           MyBase.OnLoad(e)
       End Sub

#End Region

#Region "		Render"

	''' <summary>
	''' Builds the design-time placeholder HTML: an outer span carrying dir and a nowrap red style,
	''' holding the text P.C.M.C. For a relative ltr control the result is a single span whose text
	''' is P.C.M.C. padded with one non-breaking space on each side.
	''' </summary>
	Friend Function GetPositionStyle() As String
		Dim IsAbsolute As Boolean = False
           Dim space As String = "&nbsp;"
           Dim sb As New System.Text.StringBuilder

           'dir
           sb.Append("<span")
           If Direction = DirEnum.ltr Then
               sb.Append(" dir='ltr'")
           Else
               sb.Append(" dir='rtl'")
           End If
           sb.Append(" style='white-space:nowrap;")
           'position:absolute
           If Style("POSITION") IsNot Nothing AndAlso Style("POSITION").ToLower = "absolute" Then
               IsAbsolute = True
               sb.Append("position:absolute;")
               If Style("TOP") IsNot Nothing Then
                   sb.Append("top:" & Style("TOP").ToString & ";")
               Else
                   sb.Append("top:0px;")
               End If
               If Style("LEFT") IsNot Nothing Then
                   sb.Append("left:" & Style("LEFT").ToString & ";")
               Else
                   sb.Append("left:0px;")
               End If
           End If
           'wrap
           If WrapText And IsAbsolute Then
               sb.Append("color:red;border:1px solid black;")
               sb.Append("Width:" & Width.ToString & ";")
               If CenterText Then
                   sb.Append("text-align:center;")
                   ' Centering drops the &nbsp; padding, and only in the wrapped absolute layout.
                   space = ""
               End If
               'dot
           ElseIf IsAbsolute Then
               ' Unwrapped absolute layout nests two spans: the outer span's style is closed right
               ' here, and an inner one-pixel solid-bordered span is opened whose style is closed
               ' by the shared closing below.
               sb.Append("color:red;border:1px dotted black;padding-top:1px;padding-bottom:1px;")
               sb.Append("Width:" & Width.ToString & ";'>")
               sb.Append("<span style='color:red;border:1px solid black;width:1px;white-space:nowrap;")
               'relative
           Else
               sb.Append("color:red;")
           End If

           'output
           sb.Append("'>")
           If WrapText And IsAbsolute Then
               sb.Append(space & "P.C.<br>" & space & "M.C." & space)
           Else
               sb.Append(space & "P.C.M.C." & space)
               ' Only the dotted layout opened an inner span, so only it needs this extra closing
               ' tag before the outer span is closed.
               If IsAbsolute Then
                   sb.Append("</span>")
               End If
           End If


           sb.Append("</span>")

           Return sb.ToString

	End Function

#End Region

#Region "		properties"

	''' <summary>
	''' Resolved with FindControl in Render; an ID that finds nothing, or finds a control that is
	''' not a PopCalendar, makes Render write nothing.
	''' </summary>
	<Category("Behavior")> _
	<DefaultValue("")> _
	<Description("TALDELIX.PopCalendar")> _
    <Browsable(True)> _
	<Editor(GetType(CommonEditor), GetType(UITypeEditor))> _
	<Bindable(False)> _
	Public Property Calendar() As String
		Get
			Return _Calendar
		End Get
		Set(ByVal Value As String)
			_Calendar = Value
		End Set
	End Property

	<Category("Behavior")> _
	<DefaultValue(False)> _
	<Description("Wrap the message eror.")> _
	<Browsable(True)> _
	<Bindable(False)> _
	Public Property WrapText() As Boolean
		Get
			Return _WrapText
		End Get
		Set(ByVal Value As Boolean)
			_WrapText = Value
		End Set
	End Property

	<Category("Behavior")> _
	<DefaultValue(False)> _
	<Description("Center text in message container.")> _
    <Browsable(True)> _
	<Bindable(False)> _
	Public Property CenterText() As Boolean
		Get
			Return _CenterText
		End Get
		Set(ByVal Value As Boolean)
			_CenterText = Value
		End Set
	End Property

       ''' <summary>
       ''' Within this class only GetPositionStyle reads it, and Render calls that only in design
       ''' mode.
       ''' </summary>
       <Category("Design Only")> _
       <DefaultValue(GetType(DirEnum), "0")> _
       <Description("This property is used only in design time. In runtime the message container use the calendar direction.")> _
       <Browsable(True)> _
       <Bindable(False)> _
       Public Property Direction() As DirEnum
           Get
               Return _dir
           End Get
           Set(ByVal Value As DirEnum)
               _dir = Value
           End Set
       End Property


#Region "            hide properties"


       ''' <summary>
       ''' This and the following overloads hide the inherited member from the property grid and
       ''' IntelliSense. Apart from Width and the read-only Font, their setters are empty, so
       ''' assignments are dropped and the getters keep returning the base value.
       ''' </summary>
       <Bindable(False), _
           Browsable(False), _
           EditorBrowsable(EditorBrowsableState.Advanced), _
           DefaultValue("")> _
       Public Overloads Property SkinID() As String
           Get
               Return MyBase.SkinID
           End Get
           Set(ByVal value As String)

           End Set
       End Property

       <Bindable(False), _
           Browsable(False), _
           EditorBrowsable(EditorBrowsableState.Advanced), _
           DefaultValue(True)> _
       Public Overloads Property EnableTheming() As Boolean
           Get
               Return MyBase.EnableTheming
           End Get
           Set(ByVal value As Boolean)

           End Set
       End Property

       ''' <summary>
       ''' An assignment is kept only while POSITION is absolute; otherwise it is dropped and the
       ''' base width stays as it was.
       ''' </summary>
       <Bindable(False), _
           Browsable(False), _
           EditorBrowsable(EditorBrowsableState.Advanced), _
           DefaultValue(GetType(Unit), "")> _
          Public Overloads Property Width() As Unit
           Get
               Return MyBase.Width
           End Get
           Set(ByVal Value As Unit)
               If Style("POSITION") IsNot Nothing AndAlso Style("POSITION").ToLower = "absolute" Then
                   MyBase.Width = Value
               End If
           End Set
       End Property

       <Bindable(False), _
         Browsable(False), _
         EditorBrowsable(EditorBrowsableState.Advanced), _
         DefaultValue(GetType(Unit), "")> _
         Public Overloads Property Height() As Unit
           Get
               Return MyBase.Height
           End Get
           Set(ByVal value As Unit)

           End Set
       End Property

       <Bindable(False), _
           Browsable(False), _
           EditorBrowsable(EditorBrowsableState.Advanced), _
           DefaultValue(GetType(Unit), "")> _
           Public Overloads Property BorderWidth() As Unit
           Get
               Return MyBase.BorderWidth
           End Get
           Set(ByVal value As Unit)

           End Set
       End Property

       <Bindable(False), _
           Browsable(False), _
           EditorBrowsable(EditorBrowsableState.Advanced), _
           DefaultValue(GetType(Color), "")> _
           Public Overloads Property BorderColor() As Color
           Get
               Return MyBase.BorderColor
           End Get
           Set(ByVal value As Color)

           End Set
       End Property

       <Bindable(False), _
           Browsable(False), _
           EditorBrowsable(EditorBrowsableState.Advanced), _
           DefaultValue(BorderStyle.NotSet)> _
           Public Overloads Property BorderStyle() As BorderStyle
           Get
               Return MyBase.BorderStyle
           End Get
           Set(ByVal value As BorderStyle)

           End Set
       End Property

       <Bindable(False), _
            Browsable(False), _
            EditorBrowsable(EditorBrowsableState.Advanced), _
            DefaultValue(GetType(Color), "")> _
            Public Overloads Property ForeColor() As Color
           Get
               Return MyBase.ForeColor
           End Get
           Set(ByVal value As Color)

           End Set
       End Property

       <Browsable(False), _
            Bindable(False), _
            EditorBrowsable(EditorBrowsableState.Advanced), _
            DefaultValue(GetType(Color), "")> _
           Public Overloads Property BackColor() As Color
           Get
               Return MyBase.BackColor
           End Get
           Set(ByVal value As Color)

           End Set
       End Property

       ''' <summary>
       ''' Read-only, yet the returned FontInfo still exposes its own settable subproperties, so
       ''' font settings remain reachable through it.
       ''' </summary>
       <Browsable(False), _
            Bindable(False), _
            EditorBrowsable(EditorBrowsableState.Advanced)> _
           Public Overloads ReadOnly Property Font() As System.Web.UI.WebControls.FontInfo
           Get
               Return MyBase.Font
           End Get
       End Property

       <Bindable(False), _
            Browsable(False), _
            EditorBrowsable(EditorBrowsableState.Advanced), _
            DefaultValue("")> _
               Public Overloads Property CssClass() As String
           Get
               Return MyBase.CssClass
           End Get
           Set(ByVal Value As String)

           End Set
       End Property

       <Bindable(False), _
           Browsable(False), _
           EditorBrowsable(EditorBrowsableState.Advanced), _
           DefaultValue("")> _
           Public Overloads Property AccessKey() As String
           Get
               Return MyBase.AccessKey
           End Get
           Set(ByVal Value As String)

           End Set
       End Property

       ''' <summary>
       ''' Reports the base value, which the constructor sets to False; assignments through this
       ''' property are dropped.
       ''' </summary>
       <Bindable(False), _
           Browsable(False), _
           EditorBrowsable(EditorBrowsableState.Advanced), _
           DefaultValue(True)> _
           Public Overloads Property EnableViewState() As Boolean
           Get
               Return MyBase.EnableViewState
           End Get
           Set(ByVal value As Boolean)

           End Set
       End Property


       <Bindable(False), _
           Browsable(False), _
           EditorBrowsable(EditorBrowsableState.Advanced), _
           DefaultValue(True)> _
           Public Overloads Property Enabled() As Boolean
           Get
               Return MyBase.Enabled
           End Get
           Set(ByVal value As Boolean)

           End Set
       End Property

       <Browsable(False), _
           EditorBrowsable(EditorBrowsableState.Advanced), _
          Bindable(False), _
          DefaultValue(0S)> _
          Public Overloads Property TabIndex() As Short
           Get
               Return MyBase.TabIndex
           End Get
           Set(ByVal value As Short)

           End Set
       End Property

       <Bindable(False), _
              Browsable(False), _
              EditorBrowsable(EditorBrowsableState.Advanced), _
              DefaultValue("")> _
              Public Overloads Property ToolTip() As String
           Get
               Return MyBase.ToolTip
           End Get
           Set(ByVal Value As String)

           End Set
       End Property

       ''' <summary>
       ''' Assignments are dropped, so the container cannot be hidden through this property.
       ''' </summary>
       <Bindable(False), _
         Browsable(False), _
         EditorBrowsable(EditorBrowsableState.Advanced), _
         DefaultValue(True)> _
         Public Overloads Property Visible() As Boolean
           Get
               Return MyBase.Visible
           End Get
           Set(ByVal value As Boolean)

           End Set
       End Property
#End Region

#Region "            Render"

       ''' <summary>
       ''' The base Render is never called, so the container emits no tag of its own. In design mode
       ''' the output is the placeholder; at run time it is only the calendar's message markup.
       ''' </summary>
       Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
           'DO NOT OPTIMIZE THIS CODE!

           If Me.DesignMode Then
               writer.Write(GetPositionStyle())
               Exit Sub
           End If

           If _Calendar <> "" Then
               Dim c As PopCalendar = TryCast(Me.FindControl(_Calendar), PopCalendar)

               If c IsNot Nothing Then
                   ' The calendar's Control value is used as the ID of its text box; a missing
                   ' control or one that is not a TextBox ends rendering with no output.
                   Dim t As TextBox = TryCast(Me.FindControl(c.Control), TextBox)
                   If t IsNot Nothing Then
                       ' A text box whose ID contains _Buffer anywhere ends rendering with no
                       ' output.
                       If t.ID.IndexOf("_Buffer") > -1 Then Exit Sub
                       If t.Visible AndAlso t.Enabled Then
                           ' The False argument is passed as given; if the returned message is
                           ' empty, nothing is written.
                           Dim m As String = c.GetMessageErrorControl(False)
                           If m <> "" Then
                               writer.Write(m)
                           End If
                       End If
                   End If
               End If

           End If
       End Sub

#End Region

#End Region

End Class
