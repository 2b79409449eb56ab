' Supplies Visual Studio design-time behaviour for PopCalendar. Initialize stores the component as
' a typed calendar, and both GetDesignTimeHtml and OnComponentChanged read that stored reference,
' so Initialize must run first. After each property-grid edit of Control, From or To, the entered
' name is trimmed and kept only if FindControl resolves it to a TextBox.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Web.UI
Imports System.Web.UI.Design
Imports System.Web.UI.WebControls

Friend Class PopCalendarDesigner
    Inherits ControlDesigner

    ''' <summary>
    ''' Typed view of the designed component, set once in Initialize and read by every other member.
    ''' </summary>
    Private _PopCal As PopCalendar

    Public Overrides Sub Initialize(ByVal component As IComponent)
        _PopCal = CType(component, PopCalendar)

        MyBase.Initialize(component)
    End Sub

    '——————————————————————-
    'All the following properties are not needed at Design time.
    'Since they are not needed, just overwrite them and return an
    'empty object.
    '------------------------------------------------------------
    <EditorBrowsable(EditorBrowsableState.Advanced)> _
    <Browsable(False)> _
    <Bindable(False)> _
    Public ReadOnly Property DataBindings() As DataBindingCollection
        Get
            ' A new empty collection is built on each read, so nothing added to it survives to the
            ' next read.
            Return New DataBindingCollection
        End Get
    End Property

    '——————————————
    'Return an Html string to Visual Studio.
    '——————————————
    Public Overrides Function GetDesignTimeHtml() As String
        ' The designer surface shows the markup produced by the calendar's GetPositionStyle
        ' instead of the base control rendering.
        Return _PopCal.GetPositionStyle
    End Function

    '——————————————————————————
    'Used to modify the "Control", "From" and "To" properties.
    'The only supported value would be the name of a TextBox control on the page.
    '--------------------------------------------------------------------------
    Public Overrides Sub OnComponentChanged(ByVal sender As Object, ByVal ce As ComponentChangedEventArgs)
        Dim Ctrl As Control

        ' Member is Nothing for changes not tied to a single property; those go straight to the
        ' base handler.
        If Not ce.Member Is Nothing Then
            If ce.Member.Name = "Control" Then  'Target Control
                _PopCal.Control = _PopCal.Control.Trim()
                If _PopCal.Control <> "" Then
                    Try
                        ' If this lookup throws, the catch block makes the same call once more,
                        ' and an exception there leaves the method.
                        Ctrl = _PopCal.FindControl(_PopCal.Control)
                    Catch ex As Exception
                        Ctrl = _PopCal.FindControl(_PopCal.Control)
                    End Try
                    ' A name that matches nothing leaves Ctrl as Nothing, which fails this TypeOf
                    ' test, so an unknown name is cleared just like a non-TextBox control.
                    If Not TypeOf Ctrl Is TextBox Then
                        _PopCal.Control = ""
                    Else
                        ' When the stored text differs from the found control's ID, it is replaced
                        ' by that ID.
                        If _PopCal.Control <> Ctrl.ID Then
                            _PopCal.Control = Ctrl.ID
                        End If
                    End If
                End If

            ElseIf ce.Member.Name = "From" Then  'From Control
                ' The From and To branches apply the same rules to their own Control subproperty.
                _PopCal.From.Control = _PopCal.From.Control.Trim()
                If _PopCal.From.Control <> "" Then
                    Try
                        Ctrl = _PopCal.FindControl(_PopCal.From.Control)
                    Catch ex As Exception
                        Ctrl = _PopCal.FindControl(_PopCal.From.Control)
                    End Try
                    If Not TypeOf Ctrl Is TextBox Then
                        _PopCal.From.Control = ""
                    Else
                        If _PopCal.From.Control <> Ctrl.ID Then
                            _PopCal.From.Control = Ctrl.ID
                        End If
                    End If
                End If

            ElseIf ce.Member.Name = "To" Then 'To Control
                _PopCal.To.Control = _PopCal.To.Control.Trim()
                If _PopCal.To.Control <> "" Then
                    Try
                        Ctrl = _PopCal.FindControl(_PopCal.To.Control)
                    Catch ex As Exception
                        Ctrl = _PopCal.FindControl(_PopCal.To.Control)
                    End Try
                    If Not TypeOf Ctrl Is TextBox Then
                        _PopCal.To.Control = ""
                    Else
                        If _PopCal.To.Control <> Ctrl.ID Then
                            _PopCal.To.Control = Ctrl.ID
                        End If
                    End If
                End If
            End If
        End If

        ' Runs after any correction above, so the base designer sees the final value.
        MyBase.OnComponentChanged(sender, ce)
    End Sub
End Class
