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
    ''' A new device of the store, named name; the caller fills in its address and the rest.
    ''' </summary>
    Public Function NewDeviceEx(ByVal name As String) As DeviceClass
        Dim dv As New DeviceClass With {.name = name}

        SyncLock core.Config
            dv.ref = core.Config.Devices.Select(Function(d) d.ref).DefaultIfEmpty(0).Max + 1
            core.Config.Devices.Add(dv)
        End SyncLock
        Return dv
    End Function

    ''' <summary>
    ''' A new device named name, as NewDeviceEx; its reference.
    ''' </summary>
    Public Function NewDeviceRef(ByVal name As String) As Integer
        Return NewDeviceEx(name).ref
    End Function

    Public Sub DeleteDevice(ByVal ref As Integer)
        SyncLock core.Config
            core.Config.Devices.RemoveAll(Function(d) d.ref = ref)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The reference of the device at address, or -1 when there is none.
    ''' </summary>
    Public Function DeviceExistsRef(ByVal address As String) As Integer
        Return GetDeviceRef(address)
    End Function

    Public Function DeviceStatus(ByVal address As String) As Integer
        Dim dv As DeviceClass = Device(address)

        If dv Is Nothing Then Return 17
        Return dv.status
    End Function

    ''' <summary>
    ''' Sets the device's value; with trigger, the change is logged as a device value change.
    ''' </summary>
    Public Sub SetDeviceValueEX(ByVal address As String, ByVal value As Integer, ByVal trigger As Boolean)
        SetDeviceValue(address, value)
        If trigger Then WriteLog("Device", "Value of " & address & " set to " & value)
    End Sub

    Public Function DeviceCount() As Integer
        Return core.Config.Devices.Count
    End Function

    Public Function GetDeviceEnumerator() As DeviceEnumerator
        Return New DeviceEnumerator(core.Config.Devices)
    End Function

    ''' <summary>
    ''' The reference of the device at address, or -1.
    ''' </summary>
    Public Function GetDeviceRef(ByVal address As String) As Integer
        Dim dv As DeviceClass = Device(address)

        If dv Is Nothing Then Return -1
        Return dv.ref
    End Function

    Public Function GetDeviceByRef(ByVal ref As Integer) As DeviceClass
        Return core.Config.Devices.FirstOrDefault(Function(d) d.ref = ref)
    End Function

    ''' <summary>
    ''' The device named "location name" (or just name), or Nothing.
    ''' </summary>
    Public Function GetDeviceEx(ByVal name As String) As DeviceClass
        Return core.Config.Devices.FirstOrDefault(Function(d) String.Compare(d.location & " " & d.name, name, True) = 0 OrElse String.Compare(d.name, name, True) = 0)
    End Function

    ''' <summary>
    ''' Removes every device that the plug-in iface owns.
    ''' </summary>
    Public Sub DeleteIODevices(ByVal iface As String)
        SyncLock core.Config
            core.Config.Devices.RemoveAll(Function(d) d.[interface] = iface)
        End SyncLock
    End Sub

    Public Sub SetDeviceString(ByVal address As String, ByVal text As String, Optional ByVal update_last_change As Boolean = False)
        Dim dv As DeviceClass = Device(address)

        If dv Is Nothing Then Exit Sub
        dv.dev_string = text
        If update_last_change Then dv.last_change = Now
    End Sub

    Public Sub SetDeviceLastChange(ByVal address As String, ByVal changed As Date)
        Dim dv As DeviceClass = Device(address)

        If dv IsNot Nothing Then dv.last_change = changed
    End Sub

    ''' <summary>
    ''' Adds a control button labelled label to the device; pressing it calls the owning plug-in's
    ''' ButtonPress.
    ''' </summary>
    Public Sub DeviceButtonAdd(ByVal address As String, ByVal iface As String, ByVal label As String)
        Dim dv As DeviceClass = Device(address)

        If dv IsNot Nothing AndAlso Not dv.buttons.Contains(label) Then dv.buttons.Add(label)
    End Sub

    Public Sub DeviceValuesAdd(ByVal address As String, ByVal list As String, ByVal replace As Boolean)
        Dim dv As DeviceClass = Device(address)

        If dv Is Nothing Then Exit Sub
        dv.values = If(replace OrElse dv.values = "", list, dv.values & Chr(1) & list)
    End Sub

    ''' <summary>
    ''' The event named name, or Nothing.
    ''' </summary>
    Public Function GetEventEx(ByVal name As String) As EventClass
        Return core.Config.Events.FirstOrDefault(Function(e) String.Compare(e.name, name, True) = 0)
    End Function

    Public Function NewEventEx(ByVal name As String) As EventClass
        Dim ev As New EventClass With {.name = name}

        SyncLock core.Config
            ev.evref = core.Config.Events.Select(Function(e) e.evref).DefaultIfEmpty(0).Max + 1
            core.Config.Events.Add(ev)
        End SyncLock
        Return ev
    End Function

    Public Sub DeleteEvent(ByVal name As String)
        SyncLock core.Config
            core.Config.Events.RemoveAll(Function(e) String.Compare(e.name, name, True) = 0)
        End SyncLock
    End Sub

    Public Sub ClearActions(ByVal evref As Integer)
        Dim ev As EventClass = GetEventByRef(evref)

        If ev IsNot Nothing Then ev.actions.Clear()
    End Sub

    ''' <summary>
    ''' Adds an action to the event: type 1 sets device dev with command cmd. "" or the error.
    ''' </summary>
    Public Function AddAction(ByVal evref As Integer, ByVal type As Integer, ByVal dev As String, ByVal cmd As Integer) As String
        Dim ev As EventClass = GetEventByRef(evref)

        If ev Is Nothing Then Return "No event with reference " & evref
        ev.actions.Add(type & "," & dev & "," & cmd)
        Return ""
    End Function

    ''' <summary>
    ''' Writes the devices and events to the configuration file.
    ''' </summary>
    Public Sub SaveEventsDevices()
        core.SaveConfig()
    End Sub

    ''' <summary>
    ''' obj.HSEvent is called for the core's events of type evtype (8: the core speaks or listens).
    ''' </summary>
    Public Sub RegisterEventCB(ByVal evtype As Integer, ByVal obj As Object)
        SyncLock EventCallbacks
            EventCallbacks.Add(New KeyValuePair(Of Integer, Object)(evtype, obj))
        End SyncLock
    End Sub

    Friend EventCallbacks As New List(Of KeyValuePair(Of Integer, Object))

    ''' <summary>
    ''' A help page of a plug-in, listed with the program's help.
    ''' </summary>
    Public Sub RegisterHelpLink(ByVal url As String, ByVal text As String, ByVal plugin As String, Optional ByVal kind As Integer = 0)
        SyncLock HelpLinks
            HelpLinks.Add(plugin & "|" & text & "|" & url)
        End SyncLock
    End Sub

    Friend HelpLinks As New List(Of String)

    ''' <summary>
    ''' The event with this reference, or Nothing.
    ''' </summary>
    Public Function GetEventByRef(ByVal ref As Integer) As EventClass
        Return core.Config.Events.FirstOrDefault(Function(e) e.evref = ref)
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

    Public ReadOnly Property ApplicationName() As String
        Get
            Return "BravoBex"
        End Get
    End Property

    ''' <summary>
    ''' The program's version, major.minor.build.revision.
    ''' </summary>
    Public ReadOnly Property Version() As String
        Get
            Return GetType(hsapplication).Assembly.GetName.Version.ToString
        End Get
    End Property

    ''' <summary>
    ''' The version of the plug-in interface the core offers.
    ''' </summary>
    Public Function InterfaceVersion() As Integer
        Return 2
    End Function

    ''' <summary>
    ''' The culture the program runs in.
    ''' </summary>
    Public ReadOnly Property LCID() As Integer
        Get
            Return Globalization.CultureInfo.CurrentCulture.LCID
        End Get
    End Property

    ''' <summary>
    ''' True until the core has started its plug-ins.
    ''' </summary>
    Public ReadOnly Property AppStarting() As Boolean
        Get
            Return core.IsLoading
        End Get
    End Property

    ''' <summary>
    ''' Runs method of a script with argument. The program holds no script engine: the call is
    ''' written to the log.
    ''' </summary>
    Public Function RunEx(ByVal script As String, ByVal method As String, ByVal argument As Object) As Object
        WriteLog("Script", "Run " & script & " " & method & " (" & CStr(argument) & ")")
        Return Nothing
    End Function

    Public Sub UnRegisterHelpLinks(ByVal plugin As String)
        SyncLock HelpLinks
            HelpLinks.RemoveAll(Function(l) l.StartsWith(plugin & "|"))
        End SyncLock
    End Sub

    ''' <summary>
    ''' The edition of the licence the core holds ("Standard" without one).
    ''' </summary>
    Public Function Edition() As String
        Return core.gEdition
    End Function

    Public Function PRO100() As Boolean
        Return core.gPRO100
    End Function

    ''' <summary>
    ''' Seconds GetURL waits for an answer.
    ''' </summary>
    Public Function GetRemoteTimeout() As Short
        Return RemoteTimeout
    End Function

    Public Sub SetRemoteTimeout(ByVal seconds As Short)
        RemoteTimeout = seconds
    End Sub

    Private RemoteTimeout As Short = 10

    ''' <summary>
    ''' The body of url &amp; page, fetched from the URL's own host and port; "error: ..." when
    ''' it cannot be had.
    ''' </summary>
    Public Function GetURL(ByVal url As String, ByVal page As String, ByVal strip_headers As Boolean, ByVal port As Integer, ByVal binary As Boolean) As String
        Try
            Dim r As Net.HttpWebRequest = CType(Net.WebRequest.Create(url & page), Net.HttpWebRequest)
            r.Timeout = RemoteTimeout * 1000
            Using answer As Net.WebResponse = r.GetResponse, reader As New IO.StreamReader(answer.GetResponseStream)
                Return reader.ReadToEnd
            End Using
        Catch ex As Exception
            Return "error: " & ex.Message
        End Try
    End Function

    Private ReadOnly Property Updates2() As String
        Get
            Return IO.Path.Combine(core.AppPath, "updates2")
        End Get
    End Property

    Public Sub UpdaterPrepForUpdates()
        IO.Directory.CreateDirectory(IO.Path.Combine(Updates2, "zips"))
    End Sub

    Private Downloader As Threading.Thread
    Private StopDownloads As Boolean

    ''' <summary>
    ''' Downloads, on a thread of its own, the package of each line of updates2\DownloadPending.txt
    ''' into updates2\zips, and moves the line to updates2\pending.txt.
    ''' </summary>
    Public Sub UpdaterStartDownloads()
        SyncLock Me
            StopDownloads = False
            If Downloader IsNot Nothing AndAlso Downloader.IsAlive Then Exit Sub
            Downloader = New Threading.Thread(AddressOf DownloadPending)
            Downloader.IsBackground = True
            Downloader.Start()
        End SyncLock
    End Sub

    Public Sub UpdaterStopDownloading()
        StopDownloads = True
    End Sub

    Private Sub DownloadPending()
        Dim queue As String = IO.Path.Combine(Updates2, "DownloadPending.txt")
        Dim server As String = GetINISetting("Settings", "gUpdaterURL", "http://127.0.0.1:8750/")

        If Not server.EndsWith("/") Then server &= "/"
        UpdaterPrepForUpdates()
        Do While Not StopDownloads AndAlso IO.File.Exists(queue)
            Dim line As String = IO.File.ReadAllLines(queue).FirstOrDefault(Function(l) l.Trim <> "")
            If line Is Nothing Then Exit Do
            Dim parts() As String = Split(line, ",")
            Dim file As String = IO.Path.GetFileName(parts(1).Trim)
            Try
                Using w As New Net.WebClient
                    w.DownloadFile(If(parts(2).Trim.StartsWith("http"), parts(2).Trim, server & file), IO.Path.Combine(Updates2, "zips", file))
                End Using
                If Not IO.File.Exists(queue) OrElse Not IO.File.ReadAllLines(queue).Contains(line) Then Continue Do
                IO.File.AppendAllText(IO.Path.Combine(Updates2, "pending.txt"), line & vbCrLf)
                WriteLog("Updater", "Downloaded " & parts(0))
            Catch ex As Exception
                WriteLog("Updater", "Error downloading " & parts(0) & ": " & ex.Message)
                Exit Do
            End Try
            Dim rest As List(Of String) = IO.File.ReadAllLines(queue).ToList
            rest.Remove(line)
            IO.File.WriteAllLines(queue, rest.ToArray)
        Loop
    End Sub

    ''' <summary>
    ''' config\FileName; as on Windows, an existing file there whose name differs only in case is
    ''' the same file.
    ''' </summary>
    Friend Function IniFile(ByVal FileName As String) As CiniFile
        Dim ini As New CiniFile
        Dim folder As String = IO.Path.Combine(core.AppPath, "config")

        If FileName = "" Then FileName = "settings.ini"
        If Not IO.File.Exists(IO.Path.Combine(folder, FileName)) AndAlso IO.Directory.Exists(folder) Then FileName = If(IO.Path.GetFileName(IO.Directory.GetFiles(folder).FirstOrDefault(Function(f) String.Compare(IO.Path.GetFileName(f), FileName, True) = 0)), FileName)
        ini.INIFile = IO.Path.Combine(folder, FileName)
        Return ini
    End Function

    ''' <summary>
    ''' Lives as long as the core: the ASP.NET domain's reference, handed over once, never expires.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class
