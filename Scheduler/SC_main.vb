''' <summary>
''' The program's core. The console creates it in its own process (or reaches the service's copy
''' through remoting), sets its path and version, and calls Init. What the core has to tell the
''' console arrives through the events below.
''' </summary>
Public Class SC_main
    Inherits MarshalByRefObject

    ''' <summary>
    ''' One log line, "date~!~type~!~message".
    ''' </summary>
    Public Event LogEntry(ByVal entry As String)
    Public Event HSAddMenu(ByVal pi_name As String, ByVal mName As String)
    Public Event HSAddMenuEx(ByVal pi_name As String, ByVal mName As String, ByVal disp_string As String)
    Public Event HSRemoveMenu(ByVal pi_name As String)
    Public Event ForceFront(ByVal hwnd As Integer)
    Public Event HSClearLog()
    Public Event HSConfigChanged()
    Public Event ConfigFileChanged()
    Public Event TestConnection()
    Public Event HSMsgBox(ByVal mess As String)
    Public Event StartShutdown()
    Public Event StartUpComplete()

    Public gHSHandle As IntPtr
    Public gLicenseID As String = ""
    Public gPassword As String = ""
    ''' <summary>
    ''' The edition the licence gives; this program holds no licence, so it stays Standard.
    ''' </summary>
    Public gEdition As String = "Standard"
    Public gPRO100 As Boolean
    Public gShutDownComplete As Boolean
    Public IsShutdown As Boolean
    ''' <summary>
    ''' True from Init until the start is complete.
    ''' </summary>
    Public IsLoading As Boolean = True
    Public TestConnectionResponse As String = ""
    Public HSMsgBoxResult As MsgBoxResult

    ''' <summary>
    ''' The application object that plug-ins and pages call; Init creates it.
    ''' </summary>
    Public hs As hsapplication
    Friend AppPath As String = ""
    Friend EXEVersion As String = ""
    Friend Config As New ConfigData

    ''' <summary>
    ''' The loaded plug-ins by the name of their DLL without ".dll".
    ''' </summary>
    Public ReadOnly Plugins As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private callback As PluginCallback
    Private web As WebServer
    ''' <summary>
    ''' The thread Init ran on: plug-ins are called there, where their WinForms timers tick.
    ''' </summary>
    Private UI As Windows.Forms.Control

    Public Sub SetPath(ByVal path As String)
        AppPath = path
    End Sub

    Public Sub SetEXEVersion(ByVal version As String)
        EXEVersion = version
    End Sub

    ''' <summary>
    ''' Starts the core, then raises StartUpComplete.
    ''' </summary>
    Public Sub Init()
        IsLoading = True
        UI = New Windows.Forms.Control
        UI.CreateControl()
        hs = New hsapplication(Me)
        callback = New PluginCallback(Me)
        hs.WriteLog("Startup", "BravoBex version " & EXEVersion & " starting in " & AppPath)
        LoadConfig()
        web = New WebServer(Me)
        Try
            web.Start()
        Catch ex As Exception
            hs.WriteLog("Error", "The web server could not start: " & ex.Message)
        End Try
        For Each p As KeyValuePair(Of String, String) In hs.IniFile("").GetSection("Plugins")
            StartPlugin(p.Key, p.Value)
        Next

        IsLoading = False
        hs.WriteLog("Startup", "Start up complete.")
        RaiseEvent StartUpComplete()
    End Sub

    ''' <summary>
    ''' Reads the devices from config\ and the file the "configfile" setting names; a missing file
    ''' leaves the store empty.
    ''' </summary>
    Private Sub LoadConfig()
        Dim file As String = hs.GetINISetting("Settings", "configfile", "")

        Try
            If file <> "" AndAlso IO.File.Exists(IO.Path.Combine(AppPath & "\config", file)) Then Config = ConfigData.Load(IO.Path.Combine(AppPath & "\config", file))
            hs.WriteLog("Startup", "Configuration file: " & file & ", " & Config.Devices.Count & " devices")
        Catch ex As Exception
            hs.WriteLog("Error", "Loading the configuration " & file & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the plug-in in dll and starts it. how is "X10,port", "IO,port" or "X10+IO,port": it
    ''' is started as an X10 interface, an I/O plug-in or both, where its Capabilities offer that
    ''' (1 X10, 4 I/O).
    ''' </summary>
    Private Sub StartPlugin(ByVal dll As String, ByVal how As String)
        Dim pi As Object
        Dim pname As String = dll
        Dim caps As Integer
        Dim port As Integer = CInt(Val(Mid$(how, InStr(how, ",") + 1)))
        Dim r As String = ""

        Try
            Dim asm As Reflection.Assembly = Reflection.Assembly.LoadFrom(IO.Path.Combine(AppPath, dll))
            pi = Activator.CreateInstance(asm.GetTypes.First(Function(t) t.Name = "HSPI"))
            pname = pi.name
            caps = pi.Capabilities
            pi.RegisterCallback(callback)
            If InStr(how.ToUpper, "X10") > 0 AndAlso (caps And 1) <> 0 Then r = pi.InitX10(port)
            If r = "" AndAlso InStr(how.ToUpper, "IO") > 0 AndAlso (caps And 4) <> 0 Then r = pi.InitIO(port)
        Catch ex As Exception
            hs.WriteLog("Error", "Plug-in " & pname & " failed to start: " & ex.Message)
            Exit Sub
        End Try

        Plugins(IO.Path.GetFileNameWithoutExtension(dll)) = pi
        If r <> "" Then
            hs.WriteLog("Error", "Plug-in " & pname & " failed to start: " & r)
        Else
            hs.WriteLog("Startup", "Plug-in " & pname & " started")
        End If
    End Sub

    ''' <summary>
    ''' Runs f on the core's UI thread and returns its answer.
    ''' </summary>
    Public Function RunOnUI(ByVal f As Func(Of Object)) As Object
        If UI Is Nothing OrElse Not UI.InvokeRequired Then Return f()
        Return UI.Invoke(f)
    End Function

    ''' <summary>
    ''' Calls member of the loaded plug-in on the core's UI thread, with the arguments given.
    ''' </summary>
    Public Function CallPlugin(ByVal plugin As String, ByVal member As String, ByVal ParamArray args() As Object) As Object
        Dim pi As Object = Plugins(plugin)
        Return RunOnUI(Function() CallByName(pi, member, CallType.Method, args))
    End Function

    ''' <summary>
    ''' Hands an event of the core to the HSEvent of each plug-in registered for its type parms(0)
    ''' (hs.RegisterEventCB), on the core's UI thread: {8, True} and {8, False} when an announcement
    ''' starts and ends, {32, 0, 0, ref} when a device's configuration changed.
    ''' </summary>
    Public Sub RaiseHSEvent(ByVal ParamArray parms() As Object)
        Dim targets As List(Of Object)

        SyncLock hs.EventCallbacks
            targets = hs.EventCallbacks.Where(Function(c) c.Key = CInt(parms(0))).Select(Function(c) c.Value).ToList
        End SyncLock
        For Each pi As Object In targets
            Try
                RunOnUI(Function() CallByName(pi, "HSEvent", CallType.Method, New Object() {parms}))
            Catch ex As Exception
                hs.WriteLog("Error", "Event " & CStr(parms(0)) & " of plug-in " & pi.name & ": " & ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Upper-case DNS name of this machine's "localhost", the same name the console resolves, so a
    ''' console on this host sees itself as local.
    ''' </summary>
    Public Function GetServerHost() As String
        Try
            Return Net.Dns.GetHostEntry("localhost").HostName.ToUpper()
        Catch ex As Exception
            Return "Unknown"
        End Try
    End Function

    ''' <summary>
    ''' Characters the console keeps in its log view.
    ''' </summary>
    Public ReadOnly Property MemLogSize() As Integer
        Get
            Return CInt(Val(hs.GetINISetting("Settings", "logsize", "30000")))
        End Get
    End Property

    Public ReadOnly Property HSLaunchWebStartup() As Boolean
        Get
            Return CBool(hs.GetINISetting("Settings", "gLaunchWebStartup", "False"))
        End Get
    End Property

    Public ReadOnly Property HSUseIEBrowser() As Boolean
        Get
            Return CBool(hs.GetINISetting("Settings", "gUseIEBrowser", "False"))
        End Get
    End Property

    Public Function IPHost() As String
        Return hs.GetINISetting("Settings", "gIPHost", "")
    End Function

    Public Function ServerIPBind() As String
        Return hs.GetINISetting("Settings", "gServerAddressBind", "127.0.0.1")
    End Function

    Public ReadOnly Property ServerPort() As Integer
        Get
            Return CInt(Val(hs.GetINISetting("Settings", "gWebSvrPort", "8746")))
        End Get
    End Property

    Public Sub StopWebServer()
        If web IsNot Nothing Then web.Stop()
    End Sub

    Public Sub ShutDown()
        hs.WriteLog("Shutdown", "BravoBex is shutting down")
        StopWebServer()
        For Each pi As Object In Plugins.Values
            For Each member As String In New String() {"ShutdownIO", "ShutdownX10"}
                Try
                    If pi.GetType.GetMethod(member, Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance) IsNot Nothing Then
                        RunOnUI(Function() CallByName(pi, member, CallType.Method))
                    End If
                Catch ex As Exception
                    hs.WriteLog("Error", "Shutting down plug-in " & pi.name & ": " & ex.Message)
                End Try
            Next
        Next
        IsShutdown = True
        gShutDownComplete = True
    End Sub

    ''' <summary>
    ''' Raises HSAddMenuEx again for each plug-in menu; no plug-in of this program adds one.
    ''' </summary>
    Public Sub GetMenus()
    End Sub

    ''' <summary>
    ''' A click on a plug-in's menu item in the console.
    ''' </summary>
    Public Sub SC_SelectMenu(ByVal pi_name As String, ByVal mName As String)
        hs.WriteLog("Plug-in Menu", pi_name & ": " & mName)
    End Sub

    ''' <summary>
    ''' Writes the configuration (devices and events) to FileName as XML, and makes it the
    ''' configuration file. A .mdb name is saved as .xml beside it.
    ''' </summary>
    Public Function SaveAsConfigDB(ByVal FileName As String) As String
        If IO.Path.GetExtension(FileName).ToLower = ".mdb" Then FileName = IO.Path.ChangeExtension(FileName, ".xml")
        Try
            Config.Save(FileName)
        Catch ex As Exception
            Return "Error saving the configuration to " & FileName & ": " & ex.Message
        End Try
        SetConfigFile(FileName)
        Return "Configuration saved to " & FileName
    End Function

    ''' <summary>
    ''' Loads an XML configuration file and makes it the configuration file.
    ''' </summary>
    Public Function OpenConfig(ByVal FileName As String) As String
        Try
            Config = ConfigData.Load(FileName)
        Catch ex As Exception
            Return FileName & " is not a BravoBex XML configuration: " & ex.Message
        End Try
        SetConfigFile(FileName)
        hs.WriteLog("Startup", "Configuration file: " & FileName & ", " & Config.Devices.Count & " devices")
        Return "Configuration Loaded Successfully."
    End Function

    ''' <summary>
    ''' Writes the devices and events to the configuration file.
    ''' </summary>
    Friend Sub SaveConfig()
        Dim file As String = hs.GetINISetting("Settings", "configfile", "")

        If file = "" Then Exit Sub
        Try
            SyncLock Config
                Config.Save(IO.Path.Combine(AppPath & "\config", file))
            End SyncLock
        Catch ex As Exception
            hs.WriteLog("Error", "Saving the configuration " & file & ": " & ex.Message)
        End Try
    End Sub

    Private Sub SetConfigFile(ByVal FileName As String)
        If String.Compare(IO.Path.GetDirectoryName(FileName), IO.Path.Combine(AppPath, "config"), True) = 0 Then FileName = IO.Path.GetFileName(FileName)
        hs.SaveINISetting("Settings", "configfile", FileName)
        RaiseLocal(ConfigFileChangedEvent)
        TellConsoles(Sub(c) c.ConfigFileChanged())
    End Sub

    ''' <summary>
    ''' Adds the devices and events of an XML configuration file to the current configuration, with
    ''' new references.
    ''' </summary>
    Public Function ImportDB(ByVal FileName As String) As Boolean
        Dim other As ConfigData

        Try
            other = ConfigData.Load(FileName)
        Catch ex As Exception
            hs.WriteLog("Error", "Import of " & FileName & " failed: " & ex.Message)
            Return False
        End Try
        For Each dv As DeviceClass In other.Devices
            dv.ref = Config.Devices.Select(Function(d) d.ref).DefaultIfEmpty(0).Max + 1
            Config.Devices.Add(dv)
        Next
        For Each ev As EventClass In other.Events
            ev.evref = Config.Events.Select(Function(e) e.evref).DefaultIfEmpty(0).Max + 1
            Config.Events.Add(ev)
        Next
        hs.WriteLog("Startup", "Imported " & other.Devices.Count & " devices and " & other.Events.Count & " events from " & FileName)
        Return True
    End Function

    ''' <summary>
    ''' A console reached this core through remoting (service mode): from now on it is handed each
    ''' log line and each change of the configuration file, at its RemoteReceiver.rem.
    ''' </summary>
    Public Sub Connect()
        Dim receiver As IAdminMessageReceiver = CType(Activator.GetObject(GetType(IAdminMessageReceiver), Belikov.GenuineChannels.GenuineUtility.CurrentRemoteUri & "/RemoteReceiver.rem"), IAdminMessageReceiver)

        SyncLock Consoles
            Consoles.Add(receiver)
        End SyncLock
        hs.WriteLog("Startup", "A console connected")
    End Sub

    Private ReadOnly Consoles As New List(Of IAdminMessageReceiver)

    ''' <summary>
    ''' Hands tell to each connected console; a console that is gone is dropped.
    ''' </summary>
    Private Sub TellConsoles(ByVal tell As Action(Of IAdminMessageReceiver))
        Dim list() As IAdminMessageReceiver

        SyncLock Consoles
            list = Consoles.ToArray
        End SyncLock
        For Each c As IAdminMessageReceiver In list
            Try
                tell(c)
            Catch ex As Exception
                SyncLock Consoles
                    Consoles.RemoveAll(Function(x) x Is c)
                End SyncLock
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Calls the handlers of one of the core's events that live in this process; a console in
    ''' service mode, whose handlers the events would reach as well, hears of it from TellConsoles.
    ''' </summary>
    Private Shared Sub RaiseLocal(ByVal handlers As [Delegate], ByVal ParamArray args() As Object)
        If handlers Is Nothing Then Exit Sub
        For Each d As [Delegate] In handlers.GetInvocationList
            If Not Runtime.Remoting.RemotingServices.IsTransparentProxy(d.Target) Then d.DynamicInvoke(args)
        Next
    End Sub

    Friend Sub Log(ByVal entry As String)
        RaiseLocal(LogEntryEvent, entry)
        TellConsoles(Sub(c) c.LogMessage(entry))
    End Sub

    ''' <summary>
    ''' The core lives as long as the program: a remote console's reference never expires.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class
