Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.IO
Imports System.Web.UI.WebControls
Imports ListBox = System.Windows.Forms.ListBox
Imports DialogResult = System.Windows.Forms.DialogResult
Imports Form = System.Windows.Forms.Form
Imports System.Windows.Forms.Design
Imports TALDELIX.Web.WebControl
Imports Xunit

''' <summary>
''' The jobs that Visual Studio's designer and property grid call; the test plays the host.
''' </summary>
Public Class DesignTimeTests

    ''' <summary>
    ''' The three designer images are deleted from the temp folder first, so GetPositionStyle has to
    ''' write them again. The width check at the end then proves that each file was recreated as a
    ''' real 16-pixel-wide image.
    ''' </summary>
    <Fact>
    Public Sub PreviewsShowTheDesignerImageAndPlaceholder()
        ' GetPositionStyle is what the designers' GetDesignTimeHtml and Render in design mode write.
        Dim _Temp As String = Path.GetTempPath()
        ' File.Delete does not throw for a file that is absent, so this loop also works on a clean
        ' temp folder.
        For Each _Name As String In New String() {"PopCalendarDesigner.gif", "PopCalendarDesignerDisabled.gif", "PopCalendarDesignerInvisible.gif"}
            File.Delete(_Temp & _Name)
        Next

        Dim _Calendar As New PopCalendar
        ' An enabled, visible calendar with no position style gets a bare image tag pointing at
        ' the plain designer image in the temp folder.
        Assert.Equal("<img src='" & _Temp & "PopCalendarDesigner.gif' border='0' />", _Calendar.GetPositionStyle())
        ' Disabling the calendar switches the expected tag to the Disabled image; nothing else in
        ' the output changes.
        _Calendar.Enabled = False
        Assert.Equal("<img src='" & _Temp & "PopCalendarDesignerDisabled.gif' border='0' />", _Calendar.GetPositionStyle())
        ' Hiding the calendar switches to the Invisible image. Once a position is set, the tag is
        ' expected inside a positioned span: top is taken from the style as 10px, and left, which
        ' was never set, is written as 0px.
        _Calendar.Visible = False
        _Calendar.Style("position") = "absolute"
        _Calendar.Style("top") = "10px"
        Assert.Equal("<span style='position:absolute;top:10px;left:0px;'><img src='" & _Temp & "PopCalendarDesignerInvisible.gif' border='0' /></Span>", _Calendar.GetPositionStyle())
        For Each _Name As String In New String() {"PopCalendarDesigner.gif", "PopCalendarDesignerDisabled.gif", "PopCalendarDesignerInvisible.gif"}
            ' Reading each image back and checking its width shows that every one of the three
            ' files exists and can be loaded as an image.
            Assert.Equal(16, System.Drawing.Image.FromFile(_Temp & _Name).Width)
        Next

        ' The container previews as red placeholder text. Without a position style it is a single
        ' nowrap span with direction ltr.
        Dim _Container As New PopCalendarMessageContainer
        Assert.Equal("<span dir='ltr' style='white-space:nowrap;color:red;'>&nbsp;P.C.M.C.&nbsp;</span>", _Container.GetPositionStyle())
        _Container.Style("position") = "absolute"
        _Container.Style("left") = "20px"
        ' With an absolute position and a width, the outer span gains a dotted border, padding and
        ' Width:125px. The text moves into an inner span with a solid border, and top, which was
        ' not set, is again written as 0px.
        _Container.Width = Unit.Pixel(125)
        Assert.Equal("<span dir='ltr' style='white-space:nowrap;position:absolute;top:0px;left:20px;color:red;border:1px dotted black;padding-top:1px;padding-bottom:1px;Width:125px;'>" & _
                     "<span style='color:red;border:1px solid black;width:1px;white-space:nowrap;'>&nbsp;P.C.M.C.&nbsp;</span></span>", _Container.GetPositionStyle())
        ' WrapText removes the inner span, splits the placeholder over two lines with a br, and
        ' turns the outer border solid.
        _Container.WrapText = True
        Assert.Equal("<span dir='ltr' style='white-space:nowrap;position:absolute;top:0px;left:20px;color:red;border:1px solid black;Width:125px;'>&nbsp;P.C.<br>&nbsp;M.C.&nbsp;</span>", _Container.GetPositionStyle())
        ' CenterText adds text-align:center and drops the &nbsp; padding around the text, while
        ' rtl changes only the dir attribute.
        _Container.CenterText = True
        _Container.Direction = PopCalendarMessageContainer.DirEnum.rtl
        Assert.Equal("<span dir='rtl' style='white-space:nowrap;position:absolute;top:0px;left:20px;color:red;border:1px solid black;Width:125px;text-align:center;'>P.C.<br>M.C.</span>", _Container.GetPositionStyle())
    End Sub

    ''' <summary>
    ''' The property grid's side of a drop-down edit: the page's components, the property, and
    ''' the editor service whose user picks an entry.
    ''' </summary>
    Private Class Grid
        Implements ITypeDescriptorContext, IWindowsFormsEditorService

        ''' <summary>
        ''' Holds the components that an editor may list; tests add controls to it under the names
        ''' the lists are expected to show.
        ''' </summary>
        Public ReadOnly Page As New Container
        ''' <summary>
        ''' Set by Edit before each drop-down and handed to the editor as the context's instance.
        ''' </summary>
        Public Instance As Object
        Public [Property] As PropertyDescriptor
        ''' <summary>
        ''' The entry the simulated user selects. Nothing leaves the list with no selection.
        ''' </summary>
        Public Pick As String
        ''' <summary>
        ''' The entries of the most recent drop-down, in the order the editor put them into the
        ''' list.
        ''' </summary>
        Public Shown As New List(Of String)

        Public ReadOnly Property Container As IContainer Implements ITypeDescriptorContext.Container
            Get
                Return Page
            End Get
        End Property
        Public ReadOnly Property ContextInstance As Object Implements ITypeDescriptorContext.Instance
            Get
                Return Instance
            End Get
        End Property
        Public ReadOnly Property PropertyDescriptor As PropertyDescriptor Implements ITypeDescriptorContext.PropertyDescriptor
            Get
                Return [Property]
            End Get
        End Property
        ''' <summary>
        ''' Every change is allowed, and OnComponentChanged does nothing, so edits are not tracked
        ''' here.
        ''' </summary>
        Public Function OnComponentChanging() As Boolean Implements ITypeDescriptorContext.OnComponentChanging
            Return True
        End Function
        Public Sub OnComponentChanged() Implements ITypeDescriptorContext.OnComponentChanged
        End Sub
        Public Function GetService(ByVal serviceType As Type) As Object Implements IServiceProvider.GetService
            ' Only the editor service is offered; a request for any other service gets Nothing.
            Return If(serviceType Is GetType(IWindowsFormsEditorService), Me, Nothing)
        End Function

        ''' <summary>
        ''' Stands in for the grid's drop-down: instead of showing the control, it copies the list's
        ''' items into Shown, selects Pick and returns at once, as if the user had closed the list.
        ''' The cast assumes the editor passes a ListBox of strings.
        ''' </summary>
        Public Sub DropDownControl(ByVal control As Windows.Forms.Control) Implements IWindowsFormsEditorService.DropDownControl
            Dim _List As ListBox = CType(control, ListBox)
            Shown.Clear()
            For Each _Item As Object In _List.Items
                Shown.Add(CStr(_Item))
            Next
            ' When Pick is Nothing or not among the items, the list ends up with no selection.
            _List.SelectedItem = Pick
        End Sub
        ''' <summary>
        ''' There is nothing to close, because DropDownControl has already returned.
        ''' </summary>
        Public Sub CloseDropDown() Implements IWindowsFormsEditorService.CloseDropDown
        End Sub
        Public Function ShowDialog(ByVal dialog As Form) As DialogResult Implements IWindowsFormsEditorService.ShowDialog
            ' Dialog edits are not exercised here; this answers None.
            Return DialogResult.None
        End Function

        ''' <summary>
        ''' Opens the drop-down of the instance's property, as the grid does, and returns the value.
        ''' </summary>
        Public Function Edit(ByVal Instance As Object, ByVal Name As String, ByVal Value As String, ByVal Pick As String) As Object
            ' Instance and Property must be set before GetEditStyle and EditValue are called,
            ' because both calls read them through this object as their context.
            Me.Instance = Instance
            ' If Name is not a property of Instance, the indexer gives Nothing and the next line
            ' throws.
            Me.Property = TypeDescriptor.GetProperties(Instance)(Name)
            Me.Pick = Pick
            Dim _Editor As UITypeEditor = CType(Me.Property.GetEditor(GetType(UITypeEditor)), UITypeEditor)
            ' Fails the test unless the editor asks for a drop-down, the only edit style that this
            ' service serves.
            Assert.Equal(UITypeEditorEditStyle.DropDown, _Editor.GetEditStyle(Me))
            ' This object is passed both as the context and as the service provider, so EditValue
            ' finds the service through GetService and calls back into DropDownControl.
            Return _Editor.EditValue(Me, Me, Value)
        End Function
    End Class

    ''' <summary>
    ''' Each row gives a property, the entries its list must show joined by |, and the entry to
    ''' pick. The Buttons entries contain doubled spaces that must match exactly.
    ''' </summary>
    <Theory>
    <InlineData("Separator", "-|.|/", "/")>
    <InlineData("YearFormat", "yy|yyyy", "yy")>
    <InlineData("ShowCarnival", "False|Holiday|Special Day", "Holiday")>
    <InlineData("ShowGoodFriday", "False|Holiday|Special Day", "Special Day")>
    <InlineData("Buttons", "[<][>][m][y]  [x]|[<][m][y]  [>]|[m][y]  [x]|[<]  m y  [>]", "[m][y]  [x]")>
    <InlineData("ScriptsValidators", "No Validate|Server Only|Server & Client", "Server Only")>
    Public Sub TheEditorListsTheValuesOfThePropertyAndReturnsThePick(ByVal Name As String, ByVal Items As String, ByVal Pick As String)
        Dim _Grid As New Grid
        Dim _Calendar As New PopCalendar
        ' The starting value is the property's current value as text, read through the same
        ' descriptor that the grid uses.
        Assert.Equal(Pick, _Grid.Edit(_Calendar, Name, CStr(TypeDescriptor.GetProperties(_Calendar)(Name).GetValue(_Calendar)), Pick))
        ' Shown is read after EditValue returns, so it holds the items of this edit only.
        Assert.Equal(Items, String.Join("|", _Grid.Shown))
    End Sub

    <Fact>
    Public Sub TheEditorListsFormatsTheControlsOfThePageAndCultures()
        Dim _Grid As New Grid
        Dim _Calendar As New PopCalendar
        ' Controls are added out of name order, with a Label and the calendar itself among them.
        ' The Control list below is expected to hold only the two text boxes, sorted, after an
        ' empty first entry.
        _Grid.Page.Add(New TextBox, "TextBox2")
        _Grid.Page.Add(New Label, "Label1")
        _Grid.Page.Add(_Calendar, "PopCalendar1")
        _Grid.Page.Add(New TextBox, "TextBox1")

        Assert.Equal("yyyy mmm dd", _Grid.Edit(_Calendar, "Format", "dd mm yyyy", "yyyy mmm dd"))
        ' Only the number of Format entries is checked, not their texts.
        Assert.Equal(18, _Grid.Shown.Count)

        Assert.Equal("TextBox1", _Grid.Edit(_Calendar, "Control", "", "TextBox1"))
        Assert.Equal("|TextBox1|TextBox2", String.Join("|", _Grid.Shown))
        ' The same editor works on the calendar's From range, which is not itself a component of
        ' Page, and still lists the page's text boxes.
        Assert.Equal("TextBox2", _Grid.Edit(_Calendar.From, "Control", "", "TextBox2"))
        ' Closing the list with no pick keeps a value that the list does not hold.
        Assert.Equal("TextBox9", _Grid.Edit(_Calendar, "Control", "TextBox9", Nothing))

        ' A container's Calendar list holds only the page's calendar, after an empty entry; the
        ' text boxes and the label are left out.
        Assert.Equal("PopCalendar1", _Grid.Edit(New PopCalendarMessageContainer, "Calendar", "", "PopCalendar1"))
        Assert.Equal("|PopCalendar1", String.Join("|", _Grid.Shown))

        ' Culture entries are expected as a culture name, a space and its display name, so the
        ' pick is built the same way from fr-FR to match an entry. Only the returned text's prefix
        ' is checked.
        Dim _French As String = _Grid.Edit(_Calendar, "Culture", "", "fr-FR " & New Globalization.CultureInfo("fr-FR").DisplayName).ToString
        Assert.StartsWith("fr-FR ", _French)
        ' The culture list also holds an empty entry.
        Assert.Contains("", _Grid.Shown)

        ' Picking the value that the property already holds returns it unchanged.
        Dim _Same As String = "/"
        ' Assert.Same checks reference identity: when the pick equals the current value, the
        ' editor must return the very string it was given, not an equal copy.
        Assert.Same(_Same, _Grid.Edit(_Calendar, "Separator", _Same, "/"))
    End Sub

    <Fact>
    Public Sub RangeConvertersWriteTheRangeAndTurnBlankTextIntoAnEmptyRange()
        Dim _Calendar As New PopCalendar
        ' The converters are taken from the property descriptors, as the grid gets them.
        Dim _From As TypeConverter = TypeDescriptor.GetProperties(_Calendar)("From").Converter
        Dim _To As TypeConverter = TypeDescriptor.GetProperties(_Calendar)("To").Converter

        ' A new range with nothing set writes as an empty string.
        Assert.Equal("", _From.ConvertToString(_Calendar.From))
        _Calendar.From.Today = True
        _Calendar.From.Increment = 3
        ' Today with an increment of 3 writes "Today (+3)"; a positive increment gets a plus sign.
        Assert.Equal("Today (+3)", _From.ConvertToString(_Calendar.From))
        _Calendar.From.Date = New Date(2024, 1, 5)
        _Calendar.From.Increment = -2
        ' Once a Date is set, the expected text shows the date in yyyy-MM-dd form instead of
        ' Today, and a negative increment writes as (-2).
        Assert.Equal("2024-01-05 (-2)", _From.ConvertToString(_Calendar.From))
        _Calendar.To.Control = "TextBox1"
        ' A linked control writes as its ID, and an increment of 0 still appears as (0).
        Assert.Equal("TextBox1 (0)", _To.ConvertToString(_Calendar.To))

        Assert.True(_From.CanConvertFrom(GetType(String)))
        ' Text made only of spaces gives a new, empty RangeTo rather than Nothing or an error, and
        ' that range writes back as "".
        Dim _Blank As Object = _To.ConvertFromString("  ")
        Assert.IsType(Of RangeTo)(_Blank)
        Assert.Equal("", _Blank.ToString)
        ' Each converter makes its own range type; the From converter turns "" into a RangeFrom.
        Assert.IsType(Of RangeFrom)(_From.ConvertFromString(""))

        ' Range sub-properties are exposed so the grid can expand the range. The names are sorted
        ' so the check does not depend on the order in which they are returned.
        Assert.True(_From.GetPropertiesSupported())
        Dim _Names As New List(Of String)
        For Each _Property As PropertyDescriptor In _From.GetProperties(_Calendar.From)
            _Names.Add(_Property.Name)
        Next
        _Names.Sort()
        Assert.Equal("Control|Date|Increment|Message|Today", String.Join("|", _Names))
    End Sub

End Class
