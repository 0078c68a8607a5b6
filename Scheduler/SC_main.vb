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
        hs = New hsapplication(Me)
        hs.WriteLog("Startup", "BravoBex version " & EXEVersion & " starting in " & AppPath)
        hs.WriteLog("Startup", "Configuration file: " & hs.GetINISetting("Settings", "configfile", ""))

        IsLoading = False
        hs.WriteLog("Startup", "Start up complete.")
        RaiseEvent StartUpComplete()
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
    End Sub

    Public Sub ShutDown()
        hs.WriteLog("Shutdown", "BravoBex is shutting down")
        StopWebServer()
        IsShutdown = True
        gShutDownComplete = True
    End Sub

    Public Sub GetMenus()
    End Sub

    Public Sub SC_SelectMenu(ByVal pi_name As String, ByVal mName As String)
    End Sub

    Public Function SaveAsConfigDB(ByVal FileName As String) As String
        Return ""
    End Function

    Public Function OpenConfig(ByVal FileName As String) As String
        Return ""
    End Function

    Public Function ImportDB(ByVal FileName As String) As Boolean
        Return False
    End Function

    Public Sub Connect()
    End Sub

    Friend Sub Log(ByVal entry As String)
        RaiseEvent LogEntry(entry)
    End Sub

    ''' <summary>
    ''' The core lives as long as the program: a remote console's reference never expires.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class
