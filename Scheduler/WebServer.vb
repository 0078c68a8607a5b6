Imports System.Net

''' <summary>
''' The core's web server: serves the program's html folder (static files, and .aspx pages through
''' ASP.NET in an application domain of its own) and the links that plug-ins register.
''' </summary>
Friend Class WebServer
    Private core As SC_main
    Private listener As HttpListener
    ''' <summary>
    ''' The ASP.NET domain lives as long as the process (Mono cannot unload it cleanly); a later
    ''' core of the same process takes it over.
    ''' </summary>
    Private Shared aspHost As WebHost
    Private Shared aspDir As String
    Private Shared aspCore As SC_main
    Private Shared aspLock As New Object

    Public Sub New(ByVal sc As SC_main)
        core = sc
    End Sub

    Private ReadOnly Property HtmlDir() As String
        Get
            Return IO.Path.Combine(core.AppPath, "html")
        End Get
    End Property

    ''' <summary>
    ''' Listens on the address and port of the settings; 0.0.0.0 listens on every address.
    ''' </summary>
    Public Sub Start()
        Dim bind As String = core.ServerIPBind

        If bind = "0.0.0.0" Then bind = "+"
        listener = New HttpListener
        listener.Prefixes.Add("http://" & bind & ":" & core.ServerPort & "/")
        listener.Start()
        Dim t As New Threading.Thread(AddressOf Listen)
        t.IsBackground = True
        t.Name = "Web server"
        t.Start()
        core.hs.WriteLog("Web Server", "Listening on " & bind & ":" & core.ServerPort)
    End Sub

    Public Sub [Stop]()
        If listener Is Nothing Then Exit Sub
        listener.Close()
        listener = Nothing
        core.hs.WriteLog("Web Server", "Stopped")
    End Sub

    Private Sub Listen()
        Dim l As HttpListener = listener

        Do
            Try
                Dim ctx As HttpListenerContext = l.GetContext()
                Threading.ThreadPool.QueueUserWorkItem(Sub() Serve(ctx))
            Catch ex As Exception
                ' Mono's HttpListener still says it is listening once closed.
                If Not l.IsListening OrElse TypeOf ex Is ObjectDisposedException Then Exit Do
            End Try
        Loop
    End Sub

    Private Sub Serve(ByVal ctx As HttpListenerContext)
        Dim path As String = Uri.UnescapeDataString(ctx.Request.Url.AbsolutePath).TrimStart("/"c)
        Dim body() As Byte

        Try
            Using m As New IO.MemoryStream
                ctx.Request.InputStream.CopyTo(m)
                body = m.ToArray
            End Using

            Dim plugin As Object = core.hs.LinkObject(path)
            If plugin IsNot Nothing Then
                ServePlugin(ctx, plugin, path, body)
            ElseIf String.Compare(IO.Path.GetFileName(path), "MusicPage.aspx", True) = 0 Then
                ctx.Response.ContentType = "text/html"
                Send(ctx, Text.Encoding.UTF8.GetBytes(MusicPage.Render(core, ctx.Request.Url.Query, Text.Encoding.UTF8.GetString(body))))
            ElseIf path.EndsWith(".aspx", StringComparison.OrdinalIgnoreCase) Then
                ServeAsp(ctx, path, body)
            ElseIf path <> "" AndAlso IO.File.Exists(IO.Path.Combine(HtmlDir, path)) Then
                ctx.Response.ContentType = Web.MimeMapping.GetMimeMapping(path)
                Send(ctx, IO.File.ReadAllBytes(IO.Path.Combine(HtmlDir, path)))
            Else
                ctx.Response.StatusCode = 404
                Send(ctx, Text.Encoding.UTF8.GetBytes("Not found: /" & path))
            End If
        Catch ex As Exception
            core.hs.WriteLog("Error", "Web server, /" & path & ": " & ex.Message)
            Try
                ctx.Response.StatusCode = 500
                Send(ctx, Text.Encoding.UTF8.GetBytes(ex.Message))
            Catch
            End Try
        End Try
    End Sub

    Private Shared Sub Send(ByVal ctx As HttpListenerContext, ByVal data() As Byte)
        ctx.Response.OutputStream.Write(data, 0, data.Length)
        ctx.Response.Close()
    End Sub

    ''' <summary>
    ''' GET answers the plug-in's GenPage(link), POST its PagePut(form body), both on the core's UI
    ''' thread. A page that starts with "HTTP/" is a whole answer; any other is wrapped in the
    ''' program's page header and footer.
    ''' </summary>
    Private Sub ServePlugin(ByVal ctx As HttpListenerContext, ByVal plugin As Object, ByVal link As String, ByVal body() As Byte)
        Dim data As String = Text.Encoding.UTF8.GetString(body)
        Dim page As String

        If ctx.Request.HttpMethod = "POST" Then
            page = core.RunOnUI(Function() plugin.PagePut(data))
        Else
            page = core.RunOnUI(Function() plugin.GenPage(link))
        End If

        If page.StartsWith("HTTP/") Then
            Dim headEnd As Integer = page.IndexOf(vbCrLf & vbCrLf)
            Dim head() As String = Split(page.Substring(0, If(headEnd < 0, page.Length, headEnd)), vbCrLf)
            ctx.Response.StatusCode = CInt(Val(Mid$(head(0), InStr(head(0), " ") + 1)))
            For Each h As String In head.Skip(1)
                If InStr(h, ":") > 0 Then SetHeader(ctx, Left(h, InStr(h, ":") - 1).Trim, Mid$(h, InStr(h, ":") + 1).Trim)
            Next
            page = If(headEnd < 0, "", page.Substring(headEnd + 4))
        Else
            page = core.hs.GetPageHeader(link, "", "", False, False, False, False, False) & page & core.hs.GetPageFooter(False)
            ctx.Response.ContentType = "text/html"
        End If
        Send(ctx, Text.Encoding.UTF8.GetBytes(page))
    End Sub

    Private Shared Sub SetHeader(ByVal ctx As HttpListenerContext, ByVal name As String, ByVal value As String)
        Select Case name.ToLower
            Case "content-length", "transfer-encoding", "connection", "keep-alive", "server", "date"
            Case "content-type"
                ctx.Response.ContentType = value
            Case Else
                ctx.Response.Headers.Add(name, value)
        End Select
    End Sub

    ''' <summary>
    ''' Hands the request to ASP.NET, creating its application domain over html\ on first use.
    ''' </summary>
    Private Sub ServeAsp(ByVal ctx As HttpListenerContext, ByVal path As String, ByVal body() As Byte)
        Dim r As New WebRequestData

        SyncLock aspLock
            If aspHost Is Nothing OrElse aspDir <> HtmlDir Then
                aspHost = CType(Web.Hosting.ApplicationHost.CreateApplicationHost(GetType(WebHost), "/", HtmlDir), WebHost)
                aspDir = HtmlDir
                aspCore = Nothing
            End If
            If aspCore IsNot core Then
                aspHost.SetHS(core.hs)
                aspCore = core
            End If
        End SyncLock

        r.Verb = ctx.Request.HttpMethod
        r.Page = path
        r.Query = ctx.Request.Url.Query.TrimStart("?"c)
        r.Body = body
        For Each name As String In ctx.Request.Headers.AllKeys
            r.Headers.Add(New KeyValuePair(Of String, String)(name, ctx.Request.Headers(name)))
        Next

        Dim answer As WebResponseData = aspHost.Process(r)
        ctx.Response.StatusCode = answer.Status
        For Each h As KeyValuePair(Of String, String) In answer.Headers
            SetHeader(ctx, h.Key, h.Value)
        Next
        Send(ctx, answer.Body.ToArray)
    End Sub
End Class
