Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' The page class of Default.aspx (Mono compiles .aspx pages in C# only, so the page is
''' markup and this class is built into bin).
''' </summary>
Public Class DefaultPage
    Inherits Page

    ''' <summary>
    ''' Looks up a calendar by ID among the page's controls; a control of another type makes CType
    ''' throw, and an ID that matches nothing gives Nothing.
    ''' </summary>
    Private Function Calendar(ByVal ID As String) As PopCalendar
        Return CType(FindControl(ID), PopCalendar)
    End Function

    Private Shared Function Text(ByVal _Date As Date) As String
        ' The default Date stands for no date and prints as (none); any other date prints as
        ' yyyy-MM-dd.
        Return If(_Date = Nothing, "(none)", _Date.ToString("yyyy-MM-dd"))
    End Function

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        ' Attached at Init, so the handler is in place before postback change events are raised.
        AddHandler Calendar("BufferCalendar").SelectionChanged, AddressOf BufferChanged
    End Sub

    Private Sub BufferChanged(ByVal sender As Object, ByVal e As EventArgs)
        CType(FindControl("BufferResult"), Label).Text = "SelectedDate: " & Calendar("BufferCalendar").SelectedDate & _
            ", DateValue: " & Text(Calendar("BufferCalendar").DateValue)
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)
        If IsPostBack Then
            Dim _Valid As String
            ' Reading IsValid before validation has run throws HttpException, so that case reads
            ' as (not validated).
            Try
                _Valid = IsValid.ToString
            Catch ex As HttpException
                _Valid = "(not validated)"
            End Try
            Dim _Result As String = "Page.IsValid: " & _Valid
            ' Read in PreRender, after postback events, so each DateValue reflects any change made
            ' during the request.
            For Each _ID As String In New String() {"StartCalendar", "EndCalendar", "BufferCalendar", "PanelCalendar"}
                _Result &= ", " & _ID & ".DateValue: " & Text(Calendar(_ID).DateValue)
            Next
            CType(FindControl("Result"), Label).Text = _Result
        End If
    End Sub

End Class
