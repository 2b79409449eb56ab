Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Web.UI
Imports System.Web.UI.Design

''' <summary>
''' Designer for PopCalendarMessageContainer. It keeps the Calendar property naming a
''' PopCalendar control on the page.
''' </summary>
Friend Class PopCalendarDesignerMessageContainer
    Inherits ControlDesigner

    Private _PopCalMsgContainer As PopCalendarMessageContainer

    Public Overrides Sub Initialize(ByVal component As IComponent)
        _PopCalMsgContainer = CType(component, PopCalendarMessageContainer)

        MyBase.Initialize(component)
    End Sub

    '——————————————————————-
    'All the following properties are not needed at Design time.
    'Since they are not needed, just overwrite them and return an
    'empty object.
    '------------------------------------------------------------
    <Bindable(False)> _
     <EditorBrowsable(EditorBrowsableState.Advanced)> _
     <Browsable(False)> _
     Public ReadOnly Property DataBindings() As DataBindingCollection
        Get
            ' A new empty collection is returned on every get, so bindings added through it
            ' are never kept.
            Return New DataBindingCollection
        End Get
    End Property

    '——————————————
    'Return an Html string to Visual Studio.
    '——————————————
    Public Overrides Function GetDesignTimeHtml() As String
        ' The design surface shows the string from GetPositionStyle rather than the rendered
        ' control.
        Return _PopCalMsgContainer.GetPositionStyle
    End Function

    '——————————————————————————
    'Used to modify the "Calendar" property. The only supported value would
    'be the name of a PopCalendar control on the page.
    '--------------------------------------------------------------------------
    Public Overrides Sub OnComponentChanged(ByVal sender As Object, ByVal ce As ComponentChangedEventArgs)
        Dim Ctrl As Control

        If Not ce.Member Is Nothing Then
            If ce.Member.Name = "Calendar" Then
                _PopCalMsgContainer.Calendar = _PopCalMsgContainer.Calendar.Trim()
                If _PopCalMsgContainer.Calendar <> "" Then
                    Try
                        Ctrl = _PopCalMsgContainer.FindControl(_PopCalMsgContainer.Calendar)
                    Catch ex As Exception
                        Ctrl = _PopCalMsgContainer.FindControl(_PopCalMsgContainer.Calendar)
                    End Try
                    ' An unknown name leaves Ctrl as Nothing, which also fails this test. So
                    ' an unknown name or a control that is not a PopCalendar clears the
                    ' property.
                    If Not TypeOf Ctrl Is PopCalendar Then
                        _PopCalMsgContainer.Calendar = ""
                    Else
                        ' The found control's own ID is stored, so the property matches it
                        ' exactly after trimming.
                        If _PopCalMsgContainer.Calendar <> Ctrl.ID Then
                            _PopCalMsgContainer.Calendar = Ctrl.ID
                        End If
                    End If
                End If
            End If
        End If

        ' This runs after the correction, so the base designer sees the cleaned value.
        MyBase.OnComponentChanged(sender, ce)
    End Sub
End Class
