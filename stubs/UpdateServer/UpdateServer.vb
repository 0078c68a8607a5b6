' Stand-in for the internet update server that the updater page and the core download from,
' which these machines cannot reach:
'   mono UpdateServer.exe PORT FOLDER
' serves FOLDER on http://127.0.0.1:PORT/: each file as it is, and NAME.zip, when FOLDER\NAME is a
' folder, as a zip made on request that holds that folder (NAME/...).
Imports System.IO
Imports System.Net

Module UpdateServer
    Sub Main(ByVal args() As String)
        Dim folder As String = Path.GetFullPath(args(1))
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Update server on http://127.0.0.1:" & args(0) & "/ serving " & folder)

        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim name As String = Uri.UnescapeDataString(ctx.Request.Url.AbsolutePath).TrimStart("/"c)
            Dim file As String = Path.Combine(folder, name)
            Dim data() As Byte = Nothing

            If name.Contains("..") Then
            ElseIf IO.File.Exists(file) Then
                data = IO.File.ReadAllBytes(file)
            ElseIf name.EndsWith(".zip") AndAlso Directory.Exists(file.Substring(0, file.Length - 4)) Then
                Using m As New MemoryStream
                    Using zip As New Compression.ZipArchive(m, Compression.ZipArchiveMode.Create, True)
                        Dim root As String = file.Substring(0, file.Length - 4)
                        For Each f As String In Directory.GetFiles(root, "*", SearchOption.AllDirectories)
                            Compression.ZipFileExtensions.CreateEntryFromFile(zip, f, f.Substring(Path.GetDirectoryName(root).Length + 1).Replace("\", "/"))
                        Next
                    End Using
                    data = m.ToArray
                End Using
            End If

            Console.WriteLine(If(data Is Nothing, "404 ", "200 ") & name)
            If data Is Nothing Then
                ctx.Response.StatusCode = 404
                data = Text.Encoding.UTF8.GetBytes("Not found: " & name)
            End If
            ctx.Response.OutputStream.Write(data, 0, data.Length)
            ctx.Response.Close()
        Loop
    End Sub
End Module
