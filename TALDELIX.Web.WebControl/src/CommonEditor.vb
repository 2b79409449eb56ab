' Supplies a drop-down list editor for string properties in the Windows Forms design-time property
' grid. EditValue picks the list's entries by the edited property's display name, fills one reused
' ListBox, preselects the current value and hands the box to the editor service, which blocks
' until the drop-down closes. The Click handler closes it, so one click both picks and commits.
' The service is kept in a field because the Click handler needs it while EditValue is still
' waiting. GetEditStyle is what makes the grid offer the arrow that leads to EditValue.
Imports System.Globalization
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Imports System.Windows.Forms

#Region "Common Editor"
Friend Class CommonEditor
    Inherits UITypeEditor

    ''' <summary>
    ''' Held between EditValue and the Click handler, which uses it to close the drop-down that
    ''' EditValue opened.
    ''' </summary>
    Dim edSvc As IWindowsFormsEditorService
    Private WithEvents _ListBox As ListBox
    Private _ListBoxSize As System.Drawing.Size

    ''' <summary>
    ''' One borderless list box is built per editor instance and refilled on every edit rather than
    ''' recreated.
    ''' </summary>
    Public Sub New()
        _ListBox = New ListBox
        _ListBox.BorderStyle = BorderStyle.None
        _ListBoxSize = _ListBox.Size
    End Sub

    Public Overrides Function EditValue( _
        ByVal context As ITypeDescriptorContext, _
        ByVal provider As System.IServiceProvider, _
        ByVal value As Object) As Object

        ' If the context, its instance, the provider or the editor service is missing, no list is
        ' shown and the incoming value is returned unchanged.
        If Not context Is Nothing Then
            If Not context.Instance Is Nothing Then

                If Not provider Is Nothing Then
                    ' get editor service
                    edSvc = CType( _
                    provider.GetService( _
                    GetType(IWindowsFormsEditorService)), _
                    IWindowsFormsEditorService)
                    If Not edSvc Is Nothing Then
                        Dim Items As ArrayList = New ArrayList
                        Dim i As Integer

                        _ListBox.Items.Clear()
                        ' Only the Culture list widens the box; the others open at its first size.
                        _ListBox.Size = _ListBoxSize

                        ' Entries are chosen by the property's display name; a property whose name
                        ' matches none of these branches opens an empty list.
                        If context.PropertyDescriptor.DisplayName = "Separator" Then
                            Items = PopCalendar.GetSeparator()
                        ElseIf context.PropertyDescriptor.DisplayName = "Format" Then
                            Items = PopCalendar.GetFormat()
                        ElseIf context.PropertyDescriptor.DisplayName = "YearFormat" Then
                            Items = PopCalendar.GetYearFormat()
                        ElseIf context.PropertyDescriptor.DisplayName = "ShowCarnival" Then
                            Items = PopCalendar.GetCarnival()
                        ElseIf context.PropertyDescriptor.DisplayName = "ShowGoodFriday" Then
                            Items = PopCalendar.GetCarnival()
                        ElseIf context.PropertyDescriptor.DisplayName = "Buttons" Then
                            Items = PopCalendar.GetButtons()
                        ElseIf context.PropertyDescriptor.DisplayName = "ScriptsValidators" Then
                            Items = PopCalendar.GetScriptsValidators()
                        ElseIf context.PropertyDescriptor.DisplayName = "Control" Then
                            ' A leading blank entry lets the user clear the property; Sort keeps
                            ' it first because an empty string orders before any other text.
                            Items.Add("")
                            For i = 0 To context.Container.Components.Count - 1
                                Dim vTextBox As Object = context.Container.Components(i).Site.Component
                                ' Matches on the short type name only, so a component whose class
                                ' is named TextBox qualifies whatever its namespace.
                                If vTextBox.GetType.Name = "TextBox" Then
                                    Items.Add(context.Container.Components(i).Site.Name.Trim)
                                End If
                            Next
                            Items.Sort()
                        ElseIf context.PropertyDescriptor.DisplayName = "Calendar" Then
                            Items.Add("")
                            For i = 0 To context.Container.Components.Count - 1
                                Dim vControl As Object = context.Container.Components(i).Site.Component
                                ' Matches the exact full type name, so classes derived from
                                ' PopCalendar are not offered.
                                If vControl.GetType.FullName = "TALDELIX.Web.WebControl.PopCalendar" Then
                                    Items.Add(context.Container.Components(i).Site.Name.Trim)
                                End If
                            Next
                            Items.Sort()
                        ElseIf context.PropertyDescriptor.DisplayName = "Culture" Then
                            Items.Add("")
                            Dim format_provider As System.Globalization.CultureInfo = New CultureInfo("es-PA", False)
                            For Each specific_ci As CultureInfo In CultureInfo.GetCultures(CultureTypes.SpecificCultures)
                                ' Custom format strings use each culture's own calendar, so this
                                ' keeps only cultures whose default calendar gives the same year,
                                ' month and day for today as es-PA does; cultures on other
                                ' calendars are left out.
                                If Date.Today.ToString("yyyy-MM-dd", format_provider) = Date.Today.ToString("yyyy-MM-dd", specific_ci) Then
                                    ' Each entry is the culture name, a space and its display
                                    ' name, so the picked value is this whole text, not the bare
                                    ' culture name.
                                    Items.Add(specific_ci.Name & " " & specific_ci.DisplayName)
                                End If
                            Next
                            Items.Sort()
                            _ListBox.Width = 350
                            _ListBox.Height = 200
                        End If

                        For i = 0 To Items.Count - 1
                            _ListBox.Items.Add(Items(i))
                        Next
                        ' If the current text matches no entry, the list opens with nothing
                        ' selected.
                        _ListBox.SelectedItem = CType(value, String).Trim
                        ' DropDownControl returns only once the drop-down closes, either by the
                        ' Click handler or by the grid dismissing it.
                        edSvc.DropDownControl(_ListBox)

                        ' The value changes only when an entry is picked and its text differs
                        ' from the current trimmed value. Re-picking the same entry, or
                        ' closing the list with no pick, returns the original object.
                        If _ListBox.SelectedItem IsNot Nothing AndAlso Not CType(value, String).Trim = _ListBox.Text.Trim Then
                            value = _ListBox.SelectedItem
                        End If

                    End If
                End If
            End If
        End If

        Return (value)
    End Function

    Public Overrides Function GetEditStyle( _
        ByVal context As ITypeDescriptorContext) _
        As UITypeEditorEditStyle
        ' DropDown makes the grid show an arrow button that calls EditValue.
        Return UITypeEditorEditStyle.DropDown
    End Function

    Private Sub _ListBox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _ListBox.Click
        ' Closing here ends the wait in DropDownControl, so EditValue goes on to read the
        ' selection.
        edSvc.CloseDropDown() ' close drop down
    End Sub
End Class
#End Region
