''' <summary>
''' The application object ("hs") that plug-ins and web pages call. The core creates one in Init.
''' </summary>
Public Class hsapplication
    Inherits MarshalByRefObject

    Private core As SC_main
    ''' <summary>
    ''' The pages plug-ins registered, by their link (the URL path without "/").
    ''' </summary>
    Private Links As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(ByVal sc As SC_main)
        core = sc
    End Sub

    ''' <summary>
    ''' Adds a line to the program's log, shown by the console as date, type and message.
    ''' </summary>
    Public Sub WriteLog(ByVal mtype As String, ByVal message As String)
        core.Log(Now.ToString & "~!~" & mtype & "~!~" & message)
    End Sub

    ''' <summary>
    ''' The program's folder, the one that holds config\ and html\.
    ''' </summary>
    Public Function GetAppPath() As String
        Return core.AppPath
    End Function

    ''' <summary>
    ''' Reads config\settings.ini, or config\FileName; "" counts as missing and gives default_val.
    ''' </summary>
    Public Function GetINISetting(ByVal section As String, ByVal key As String, ByVal default_val As String, Optional ByVal FileName As String = "") As String
        Dim value As String = IniFile(FileName).GetFile(section, key)

        If value = "" Then Return default_val
        Return value
    End Function

    Public Sub SaveINISetting(ByVal section As String, ByVal key As String, ByVal value As String, Optional ByVal FileName As String = "")
        IniFile(FileName).WriteFile(section, key, value)
    End Sub

    ''' <summary>
    ''' The device at address ("A1"), or Nothing.
    ''' </summary>
    Private Function Device(ByVal address As String) As DeviceClass
        Return core.Config.Devices.FirstOrDefault(Function(d) String.Compare(d.hc & d.dc, address.Trim, True) = 0)
    End Function

    Public Sub SetDeviceStatus(ByVal address As String, ByVal status As Integer)
        Dim dv As DeviceClass = Device(address)

        If dv Is Nothing Then Exit Sub
        dv.status = status
        dv.last_change = Now
    End Sub

    Public Function DeviceValue(ByVal address As String) As Integer
        Dim dv As DeviceClass = Device(address)

        If dv Is Nothing Then Return 0
        Return dv.value
    End Function

    Public Sub SetDeviceValue(ByVal address As String, ByVal value As Integer)
        Dim dv As DeviceClass = Device(address)

        If dv Is Nothing Then Exit Sub
        dv.value = value
        dv.last_change = Now
    End Sub

    ''' <summary>
    ''' The event with this reference, or Nothing.
    ''' </summary>
    Public Function GetEventByRef(ByVal ref As Integer) As EventClass
        Return core.Config.Events.FirstOrDefault(Function(e) e.ref = ref)
    End Function

    ''' <summary>
    ''' True when the web user has the rights in level; the setting gWebUserRights holds them as a
    ''' sum of rights (2 is the administrator).
    ''' </summary>
    Public Function WEBCheckUserRights(ByVal level As Integer) As Boolean
        Return (CInt(Val(GetINISetting("Settings", "gWebUserRights", "0"))) And level) <> 0
    End Function

    ''' <summary>
    ''' Serves obj's pages at obj.link: GET answers obj.GenPage(link), POST obj.PagePut(data).
    ''' </summary>
    Public Sub RegisterLinkEx(ByVal obj As Object, ByVal name As String)
        SyncLock Links
            Links(CStr(obj.link)) = obj
        End SyncLock
        WriteLog("Web Server", "Registered the page /" & obj.link & " of " & name)
    End Sub

    ''' <summary>
    ''' A plug-in's configuration page, served like the pages of RegisterLinkEx.
    ''' </summary>
    Public Sub RegisterConfigLink(ByVal obj As Object, ByVal name As String)
        RegisterLinkEx(obj, name)
    End Sub

    Friend Function LinkObject(ByVal link As String) As Object
        SyncLock Links
            If Links.ContainsKey(link) Then Return Links(link)
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' The program's page header. With head_only the head's content (title and extra_head), with
    ''' onload_only the body's onload script, with body_only the top of the body; otherwise the page
    ''' from its start to the top of the body.
    ''' </summary>
    Public Function GetPageHeader(ByVal title As String, ByVal extra_head As String, ByVal body_onload As String, ByVal no_cache As Boolean, ByVal no_links As Boolean, ByVal head_only As Boolean, ByVal body_only As Boolean, ByVal onload_only As Boolean) As String
        Dim head As String = "<title>BravoBex - " & Web.HttpUtility.HtmlEncode(title) & "</title>" & vbCrLf & extra_head
        Dim top As String = "<div class=""hsheader""><a href=""/"">BravoBex</a> &gt; " & Web.HttpUtility.HtmlEncode(title) & "</div>" & vbCrLf

        If head_only Then Return head
        If onload_only Then Return body_onload
        If body_only Then Return top
        Return "<html><head>" & head & "</head>" & vbCrLf & "<body onload=""" & body_onload & """>" & vbCrLf & top
    End Function

    Public Function GetPageFooter(ByVal no_links As Boolean) As String
        Return vbCrLf & "</body></html>"
    End Function

    Friend Function IniFile(ByVal FileName As String) As CiniFile
        Dim ini As New CiniFile

        If FileName = "" Then FileName = "settings.ini"
        ini.INIFile = core.AppPath & "\config\" & FileName
        Return ini
    End Function
End Class
