' Models one end of a date range for the property grid, set in one of three exclusive ways:
' another control's name, a fixed date, or today, each with an integer offset and an error
' message. The Control, Date and Today setters clear the other two when given a set value, and
' clearing never cascades further, so the calls do not loop. ToString gives the grid's one-line
' summary, and the converters on RangeFrom and RangeTo expand a range into its properties and turn
' blank text into a fresh unset range.
Imports System.ComponentModel

<TypeConverter(GetType(ConvertDate))> _
Public Class Range

    ''' <summary>
    ''' Every mode starts cleared; only InitialValue can make the new range a fixed-date one.
    ''' </summary>
    Public Sub New(ByVal InitialValue As Date)
        _Control = ""
        _Today = False
        _Incr = 0
        _Date = InitialValue
        _Message = ""
    End Sub

    Private _Control As String = ""
    <Editor(GetType(TALDELIX.Web.WebControl.CommonEditor), GetType(System.Drawing.Design.UITypeEditor)) _
    , DefaultValue("") _
    , RefreshProperties(RefreshProperties.Repaint) _
    , Description("Range of selection") _
    , NotifyParentProperty(True)> _
    Public Property Control() As String
        Get
            Return _Control
        End Get
        Set(ByVal Value As String)
            ' A non-empty name switches to control mode, clearing Today and then resetting the
            ' date to the empty value; setting the empty string clears only the name.
            _Control = Value
            If _Control <> "" Then
                Today = False
                [Date] = Nothing
            End If
        End Set
    End Property

    Private _Date As DateTime = Nothing
    <DefaultValue(GetType(DateTime), "") _
    , RefreshProperties(RefreshProperties.Repaint) _
    , Description("Range of selection") _
    , NotifyParentProperty(True)> _
    Public Property [Date]() As DateTime
        Get
            Return _Date
        End Get
        Set(ByVal Value As DateTime)
            _Date = Value
            ' Only a real date clears the other modes; assigning Nothing (DateTime.MinValue) just
            ' blanks the date, which is how the other setters clear it without calling back into
            ' them.
            If Not IsEmptyDate(_Date) Then
                Control = ""
                Today = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Offset shown with the range; no setter resets it, so it survives a change of mode.
    ''' </summary>
    Private _Incr As Integer = 0
    <DefaultValue(0) _
    , RefreshProperties(RefreshProperties.Repaint) _
    , Description("Increment range of selection") _
    , NotifyParentProperty(True)> _
    Public Property Increment() As Integer
        Get
            Return _Incr
        End Get
        Set(ByVal Value As Integer)
            _Incr = Value
        End Set
    End Property

    Private _Today As Boolean = False
    <DefaultValue(False) _
   , RefreshProperties(RefreshProperties.Repaint) _
   , Description("Range of selection") _
   , NotifyParentProperty(True)> _
    Public Property Today() As Boolean
        Get
            Return _Today
        End Get
        Set(ByVal Value As Boolean)
            _Today = Value
            ' Turning Today on blanks the date and control name; turning it off changes nothing
            ' else, so a range in today mode becomes unset.
            If _Today = True Then
                [Date] = Nothing
                Control = ""
            End If
        End Set
    End Property

    Private _Message As String = ""
    <DefaultValue("") _
    , RefreshProperties(RefreshProperties.Repaint) _
    , Description("Error message.") _
    , NotifyParentProperty(True)> _
    Public Property Message() As String
        Get
            Return _Message
        End Get
        Set(ByVal Value As String)
            _Message = Value
        End Set
    End Property

    ''' <summary>
    ''' Mode precedence is Today, then Control, then Date; for example Today with Increment 3 gives
    ''' "Today (+3)", control txtStart with Increment -2 gives "txtStart (-2)" because a negative
    ''' number carries its own sign, and an unset range gives "" whatever its increment.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim vIncr As String = ""
        If _Incr > 0 Then
            vIncr = "+"
        End If
        If _Today Then
            Return "Today (" & vIncr & _Incr.ToString & ")"
        ElseIf _Control <> "" Then
            Return _Control & " (" & vIncr & _Incr.ToString & ")"
        ElseIf Not IsEmptyDate(_Date) Then
            Return _Date.ToString("yyyy-MM-dd") & " (" & vIncr & _Incr.ToString & ")"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Only DateTime.MinValue, the value Nothing converts to, counts as empty; any later instant,
    ''' even one tick past it, is a set date.
    ''' </summary>
    Private Function IsEmptyDate(_Date As DateTime) As Boolean
        If _Date > New Date(1, 1, 1) Then
            Return False
        Else
            Return True
        End If
    End Function

End Class

<TypeConverter(GetType(ConvertDateFrom))> _
Partial Public Class RangeFrom
    Inherits Range

    ''' <summary>
    ''' A new range is unset: it starts with the empty date, so its ToString is "".
    ''' </summary>
    Public Sub New()
        MyBase.New(Nothing)
    End Sub

    ''' <summary>
    ''' Shadows the base Date only to give the grid a different default; reads and writes go through
    ''' the base property, so the mode clearing still applies.
    ''' </summary>
    <DefaultValue(GetType(DateTime), "1900-01-01") _
    , RefreshProperties(RefreshProperties.Repaint) _
    , NotifyParentProperty(True)> _
    Public Shadows Property [Date]() As DateTime
        Get
            Return MyBase.Date
        End Get
        Set(ByVal Value As DateTime)
            MyBase.Date = Value
        End Set
    End Property

End Class

<TypeConverter(GetType(ConvertDateTo))> _
Partial Public Class RangeTo
    Inherits Range

    ''' <summary>
    ''' A new range is unset: it starts with the empty date, so its ToString is "".
    ''' </summary>
    Public Sub New()
        MyBase.New(Nothing)
    End Sub

    ''' <summary>
    ''' Same as RangeFrom.Date, with its own grid default.
    ''' </summary>
    <DefaultValue(GetType(DateTime), "2099-12-31") _
    , RefreshProperties(RefreshProperties.Repaint) _
    , NotifyParentProperty(True)> _
    Public Shadows Property [Date]() As DateTime
        Get
            Return MyBase.Date
        End Get
        Set(ByVal Value As DateTime)
            MyBase.Date = Value
        End Set
    End Property

End Class

''' <summary>
''' Property grid converter of a range: it expands the range into its properties and accepts
''' text, which the subclasses turn into a range.
''' </summary>
Friend Class ConvertDate
    Inherits ExpandableObjectConverter

    Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        ' Accepting text makes the range's summary line editable in the grid, with the typed text
        ' passed to ConvertFrom.
        If sourceType.Equals(GetType(System.String)) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function
End Class

Friend Class ConvertDateFrom
    Inherits ConvertDate

    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal cultureInfo As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        If destinationType.Equals(GetType(System.String)) Then
            ' The grid's collapsed text for the property is the range's ToString summary.
            Return CType(value, RangeFrom).ToString
        Else
            Return MyBase.ConvertTo(context, cultureInfo, value, destinationType)
        End If
    End Function

    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal cultureInfo As System.Globalization.CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is String Then
            ' Blank or whitespace-only text resets the property to a new unset range; other text
            ' goes to the base converter, whose TypeConverter implementation raises
            ' NotSupportedException for strings.
            If CType(value, System.String).ToString.Trim = "" Then
                Return New RangeFrom
            Else
                Return MyBase.ConvertFrom(context, cultureInfo, value)
            End If
        Else
            Return MyBase.ConvertFrom(context, cultureInfo, value)
        End If
    End Function
End Class

Friend Class ConvertDateTo
    Inherits ConvertDate

    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal cultureInfo As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        If destinationType.Equals(GetType(System.String)) Then
            Return CType(value, RangeTo).ToString
        Else
            Return MyBase.ConvertTo(context, cultureInfo, value, destinationType)
        End If
    End Function

    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal cultureInfo As System.Globalization.CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is String Then
            ' Same rule as ConvertDateFrom, yielding a new RangeTo.
            If CType(value, System.String).ToString.Trim = "" Then
                Return New RangeTo
            End If
        End If
        Return MyBase.ConvertFrom(context, cultureInfo, value)
    End Function
End Class
