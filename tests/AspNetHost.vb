Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting

''' <summary>
''' Runs inside the ASP.NET application domain that CreateApplicationHost makes over a site
''' folder, and answers one request at a time.
''' </summary>
Public Class Host
    Inherits MarshalByRefObject

    Public Function Send(ByVal Page As String, ByVal Form As String) As String
        Dim _Output As New StringWriter
        Dim _Request As New FormRequest(Page, Form, _Output)
        HttpRuntime.ProcessRequest(_Request)
        _Request.Done.WaitOne(60000)
        Return _Output.ToString
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class

''' <summary>
''' A GET, or a POST of a url-encoded form when Form is not Nothing, from a browser-like agent.
''' </summary>
Friend Class FormRequest
    Inherits SimpleWorkerRequest

    Public ReadOnly Done As New ManualResetEvent(False)
    Private ReadOnly _Body As Byte()

    Public Sub New(ByVal Page As String, ByVal Form As String, ByVal Output As TextWriter)
        MyBase.New(Page.Split("?"c)(0), If(Page.Contains("?"), Page.Split("?"c)(1), ""), Output)
        If Form IsNot Nothing Then _Body = Encoding.UTF8.GetBytes(Form)
    End Sub

    Public Overrides Function GetHttpVerbName() As String
        Return If(_Body Is Nothing, "GET", "POST")
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return _Body
    End Function

    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return _Body IsNot Nothing
    End Function

    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        If index = HeaderUserAgent Then
            Return "Mozilla/5.0 (X11; Linux x86_64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/120.0 Safari/537.36"
        ElseIf _Body IsNot Nothing AndAlso index = HeaderContentType Then
            Return "application/x-www-form-urlencoded"
        ElseIf _Body IsNot Nothing AndAlso index = HeaderContentLength Then
            Return _Body.Length.ToString
        End If
        Return MyBase.GetKnownRequestHeader(index)
    End Function

    Public Overrides Sub EndOfRequest()
        MyBase.EndOfRequest()
        Done.Set()
    End Sub
End Class

''' <summary>
''' A copy of the test pages (Site folder) in a folder of its own, with the given extra files at
''' its root and the build's assemblies in its bin, served by its own ASP.NET host.
''' </summary>
Public Class Site

    Private ReadOnly _Host As Host

    Public Sub New(ByVal ParamArray NameAndContent() As String)
        Dim _Base As String = AppDomain.CurrentDomain.BaseDirectory
        Dim _Folder As String = Path.Combine(Path.GetTempPath(), "popcal-site-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(_Folder, "bin"))
        For Each _File As String In Directory.GetFiles(Path.Combine(_Base, "Site"))
            File.Copy(_File, Path.Combine(_Folder, Path.GetFileName(_File)))
        Next
        For Each _File As String In Directory.GetFiles(_Base, "*.dll")
            File.Copy(_File, Path.Combine(_Folder, "bin", Path.GetFileName(_File)))
        Next
        For i As Integer = 0 To NameAndContent.Length - 1 Step 2
            File.WriteAllText(Path.Combine(_Folder, NameAndContent(i)), NameAndContent(i + 1))
        Next
        _Host = CType(ApplicationHost.CreateApplicationHost(GetType(Host), "/", _Folder), Host)
    End Sub

    Public Function GetPage(ByVal Page As String) As String
        Return _Host.Send(Page, Nothing)
    End Function

    ''' <summary>
    ''' Posts the page back with the view state and event validation of the previous answer and
    ''' the given fields (name, value, name, value...).
    ''' </summary>
    Public Function PostBack(ByVal Page As String, ByVal Previous As String, ByVal ParamArray Fields() As String) As String
        Dim _Form As New StringBuilder
        For Each _Name As String In New String() {"__VIEWSTATE", "__EVENTVALIDATION"}
            Dim _Match As Match = Regex.Match(Previous, "name=""" & _Name & """[^>]*value=""([^""]*)""")
            If _Match.Success Then _Form.Append(_Name & "=" & HttpUtility.UrlEncode(HttpUtility.HtmlDecode(_Match.Groups(1).Value)) & "&")
        Next
        For i As Integer = 0 To Fields.Length - 1 Step 2
            _Form.Append(HttpUtility.UrlEncode(Fields(i)) & "=" & HttpUtility.UrlEncode(Fields(i + 1)) & "&")
        Next
        Return _Host.Send(Page, _Form.ToString)
    End Function

End Class
