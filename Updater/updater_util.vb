Imports System.IO
Imports System.Net

''' <summary>
''' What the updater page keeps between requests, and its download, unzip and version helpers. The
''' update server's address is the program's setting gUpdaterURL.
''' </summary>
Public Module updater_util
    Public hs As Scheduler.hsapplication
    ''' <summary>
    ''' The catalogue of this check, and the one of the check before (updates2\last_update.txt).
    ''' </summary>
    Public UpdatesFileLines() As String = New String(0) {}
    Public LastUpdatesFileLines() As String = New String(0) {}
    ''' <summary>
    ''' What the chosen packages are: scripts or "other" packages, and anything else.
    ''' </summary>
    Public ScriptOther As Boolean
    Public SomethingElse As Boolean
    ''' <summary>
    ''' Set while packages wait for download; DownLoadingNext gives the status page one more
    ''' refresh after they stop.
    ''' </summary>
    Public DownLoading As Boolean
    Public DownLoadingNext As Boolean

    Private Function ServerURL() As String
        Dim url As String = hs.GetINISetting("Settings", "gUpdaterURL", "http://127.0.0.1:8750/")

        If Not url.EndsWith("/") Then url &= "/"
        Return url
    End Function

    ''' <summary>
    ''' An error text on one line, without markup; applying it again changes nothing.
    ''' </summary>
    Public Function FixMessage(ByVal s As String) As String
        s = Replace(Replace(Replace(s, vbCr, " "), vbLf, " "), "<", "")
        Do While InStr(s, "  ") > 0
            s = Replace(s, "  ", " ")
        Loop
        Return Replace(s, ">", "").Trim
    End Function

    ''' <summary>
    ''' Downloads name from the update server to file; "" or the error. A failed download leaves no
    ''' file behind.
    ''' </summary>
    Private Function Download(ByVal name As String, ByVal file As String) As String
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            Using w As New WebClient
                w.DownloadFile(ServerURL() & name, file & ".part")
            End Using
            If New FileInfo(file & ".part").Length = 0 Then Throw New IOException("the server sent an empty " & name)
            If IO.File.Exists(file) Then IO.File.Delete(file)
            IO.File.Move(file & ".part", file)
            Return ""
        Catch ex As Exception
            If IO.File.Exists(file & ".part") Then IO.File.Delete(file & ".part")
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The catalogue, to appPath\updater.txt.
    ''' </summary>
    Public Function GetUpdatesFile(ByVal appPath As String) As String
        Return Download("updater.txt", appPath & "\updater.txt")
    End Function

    ''' <summary>
    ''' A file of the update server, to appPath\updates2\zips.
    ''' </summary>
    Public Function GetFile(ByVal appPath As String, ByVal name As String) As String
        Return Download(name, appPath & "\updates2\zips\" & name)
    End Function

    ''' <summary>
    ''' Unpacks zip into dest, keeping its folders and replacing files; "" or the error. The
    ''' archives here carry no password.
    ''' </summary>
    Public Function UnZipFile(ByVal zip As String, ByVal dest As String, ByVal flatten As Boolean, ByVal overwrite As Boolean, ByVal password As String) As String
        Try
            Using archive As Compression.ZipArchive = Compression.ZipFile.OpenRead(zip)
                For Each entry As Compression.ZipArchiveEntry In archive.Entries
                    Dim target As String = Path.Combine(dest, If(flatten, entry.Name, entry.FullName))
                    If entry.Name = "" Then
                        Directory.CreateDirectory(target)
                    Else
                        Directory.CreateDirectory(Path.GetDirectoryName(target))
                        Compression.ZipFileExtensions.ExtractToFile(entry, target, overwrite)
                    End If
                Next
            End Using
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Public Function AppendToFile(ByVal fname As String, ByVal text As String) As String
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(fname))
            IO.File.AppendAllText(fname, text)
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The file version of an installed file, or "" when it is not there.
    ''' </summary>
    Public Function GetFileVersion(ByVal fname As String) As String
        If Not IO.File.Exists(fname) Then Return ""
        Dim v As String = FileVersionInfo.GetVersionInfo(fname).FileVersion
        Return If(v, "")
    End Function

    ''' <summary>
    ''' The installed version of a script or "other" package, which config\updater.ini records under
    ''' [Installed]; "" when it is not installed.
    ''' </summary>
    Public Function GetScriptsVersion(ByVal appPath As String, ByVal name As String) As String
        Return hs.GetINISetting("Installed", name, "", "updater.ini")
    End Function

    ''' <summary>
    ''' True when version a is older than version b, comparing the dotted parts as numbers.
    ''' </summary>
    Public Function OlderVersion(ByVal a As String, ByVal b As String) As Boolean
        Dim pa() As String = a.Trim.Split("."c), pb() As String = b.Trim.Split("."c)

        For i As Integer = 0 To Math.Max(pa.Length, pb.Length) - 1
            Dim x As Double = If(i < pa.Length, Val(pa(i)), 0), y As Double = If(i < pb.Length, Val(pb(i)), 0)
            If x <> y Then Return x < y
        Next
        Return False
    End Function

    ''' <summary>
    ''' The catalogue's first line dates its descriptions and icons, the second its notices: new
    ''' ones are fetched when the line differs from the last check's.
    ''' </summary>
    Public Function NeedNewDescriptions() As Boolean
        Return HeaderChanged(0)
    End Function

    Public Function NeedNewNotices() As Boolean
        Return HeaderChanged(1)
    End Function

    Private Function HeaderChanged(ByVal line As Integer) As Boolean
        If UpdatesFileLines.Length <= line OrElse LastUpdatesFileLines.Length <= line Then Return True
        Return UpdatesFileLines(line) <> LastUpdatesFileLines(line)
    End Function
End Module

Namespace ASP
    ''' <summary>
    ''' The application's global object: the updater page falls back to its hs, the core's
    ''' application object that the web host was given.
    ''' </summary>
    Public Class global_asax
        Inherits System.Web.HttpApplication

        Public Shared ReadOnly Property hs() As Object
            Get
                Return Scheduler.WebHost.hs
            End Get
        End Property
    End Class
End Namespace
