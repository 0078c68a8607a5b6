Imports System.Web
Imports System.Web.Hosting

''' <summary>
''' Runs in the ASP.NET application domain that the core's web server creates over the program's
''' html folder, and processes the .aspx requests the server hands it.
''' </summary>
Public Class WebHost
    Inherits MarshalByRefObject

    ''' <summary>
    ''' The core's application object, put into Context.Items("Content") of every request.
    ''' </summary>
    Public Shared hs As Object

    Public Sub SetHS(ByVal app As Object)
        hs = app
    End Sub

    Public Function Process(ByVal request As WebRequestData) As WebResponseData
        Dim wr As New AspWorkerRequest(request)
        HttpRuntime.ProcessRequest(wr)
        wr.Done.WaitOne(60000)
        Return wr.Response
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class

''' <summary>
''' Registered by html\web.config: puts the core's application object into each request's Items.
''' </summary>
Public Class WebModule
    Implements IHttpModule

    Public Sub Init(ByVal app As HttpApplication) Implements IHttpModule.Init
        AddHandler app.BeginRequest, Sub() HttpContext.Current.Items("Content") = WebHost.hs
    End Sub

    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub
End Class

<Serializable()> Public Class WebRequestData
    Public Verb As String = "GET"
    Public Page As String = ""
    Public Query As String = ""
    Public Headers As New List(Of KeyValuePair(Of String, String))
    Public Body As Byte() = New Byte() {}
End Class

<Serializable()> Public Class WebResponseData
    Public Status As Integer = 200
    Public Headers As New List(Of KeyValuePair(Of String, String))
    Public Body As New IO.MemoryStream
End Class

''' <summary>
''' Hands ASP.NET the verb, headers (cookies among them) and body of one request, and keeps the
''' status, headers and body of the answer.
''' </summary>
Friend Class AspWorkerRequest
    Inherits SimpleWorkerRequest

    Private req As WebRequestData
    Public Response As New WebResponseData
    Public Done As New Threading.ManualResetEvent(False)

    Public Sub New(ByVal r As WebRequestData)
        MyBase.New(r.Page, r.Query, IO.TextWriter.Null)
        req = r
    End Sub

    ' Mono's SimpleWorkerRequest takes what follows the first "/" of the page as path info; the
    ' page is a path under the application's root.
    Public Overrides Function GetUriPath() As String
        Return "/" & req.Page
    End Function

    Public Overrides Function GetFilePath() As String
        Return "/" & req.Page
    End Function

    Public Overrides Function GetPathInfo() As String
        Return ""
    End Function

    Public Overrides Function GetFilePathTranslated() As String
        Return IO.Path.Combine(HttpRuntime.AppDomainAppPath, req.Page.Replace("/"c, IO.Path.DirectorySeparatorChar))
    End Function

    Public Overrides Function GetHttpVerbName() As String
        Return req.Verb
    End Function

    Private Function Header(ByVal name As String) As String
        For Each h As KeyValuePair(Of String, String) In req.Headers
            If String.Compare(h.Key, name, True) = 0 Then Return h.Value
        Next
        Return Nothing
    End Function

    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        Return Header(GetKnownRequestHeaderName(index))
    End Function

    Public Overrides Function GetUnknownRequestHeader(ByVal name As String) As String
        Return Header(name)
    End Function

    Public Overrides Function GetUnknownRequestHeaders() As String()()
        Return req.Headers.Where(Function(h) GetKnownRequestHeaderIndex(h.Key) < 0).Select(Function(h) New String() {h.Key, h.Value}).ToArray
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return req.Body
    End Function

    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
        Response.Status = statusCode
    End Sub

    Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
        Response.Headers.Add(New KeyValuePair(Of String, String)(GetKnownResponseHeaderName(index), value))
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
        Response.Headers.Add(New KeyValuePair(Of String, String)(name, value))
    End Sub

    Public Overrides Sub SendResponseFromMemory(ByVal data() As Byte, ByVal length As Integer)
        Response.Body.Write(data, 0, length)
    End Sub

    Public Overrides Sub EndOfRequest()
        Done.Set()
    End Sub
End Class
