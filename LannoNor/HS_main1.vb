' Runs the main desktop window, which shows a scrolling log and up to eleven plug-in menus. It
' works against an SC_main that is either created in this process or, when the Windows service is
' installed, reached over a GenuineTcpChannel; in that case the form registers itself as the
' IAdminMessageReceiver for callbacks. Load reads window and tray settings from
' config\settings.ini and calls StartUp, which picks the local or service path; StartupCompleted
' then enables the menus. Log text can arrive on any thread: gSC_main_LogEntry queues it in a
' synchronized queue, and logtimer empties that queue on the UI thread every 200 ms. SC_main
' events that touch controls go through Invoke with a matching delegate before the corresponding
' ...Local method runs.
Option Strict Off
Imports Scheduler, System.ServiceProcess
Imports Belikov.GenuineChannels
Imports Belikov.GenuineChannels.DotNetRemotingLayer
Imports Belikov.GenuineChannels.GenuineTcp

''' <summary>
''' Implements IAdminMessageReceiver so that, once ConnectToService publishes the form through
''' RemotingServices.Marshal, the service can call LogMessage, AddPluginMenu, ClearLog and the other
''' receiver members. Those members forward to the same handlers used for events raised by a local
''' SC_main.
''' </summary>
<System.Serializable()> Public Class HS_main1
    Implements IAdminMessageReceiver

    ''' <summary>
    ''' Used by ForceFormFrontLocal to bring the window whose handle SC_main passes in the
    ''' ForceFront event to the foreground. The native return value is ignored there.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32", setlasterror:=True)> _
    Public Shared Function SetForegroundWindow(ByVal hwnd As Integer) As Integer
    End Function

    ''' <summary>
    ''' Follows the Win32 OSVERSIONINFOEX layout. szCSDVersion is marshalled inline as a fixed
    ''' 128-character string so that the fields after it keep their native offsets.
    ''' </summary>
    Private Structure OSVERSIONINFOEX
        Dim dwOSVersionInfoSize As Integer
        Dim dwMajorVersion As Integer
        Dim dwMinorVersion As Integer
        Dim dwBuildNumber As Integer
        Dim dwPlatformId As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128), VBFixedString(128)> _
           Public szCSDVersion As String
        Dim wServicePackMajor As Short
        Dim wServicePackMinor As Short
        Dim wSuiteMask As Short
        Dim wProductType As Byte
        Dim wReserved As Byte
    End Structure

    ''' <summary>
    ''' Bound to the ANSI entry point, which matches the single-byte marshalling of szCSDVersion.
    ''' The Win32 call expects dwOSVersionInfoSize to hold the structure size before it is made.
    ''' </summary>
    Private Declare Function GetVersionEx Lib "kernel32" Alias "GetVersionExA" (ByRef lpVersionInformation As OSVERSIONINFOEX) As Integer

    ''' <summary>
    ''' Read from settings in Load and toggled by the Edit menu items. gXcloses decides in
    ''' HS_main_Closing whether the close box exits or only minimizes. gMinimizeToSystemTray makes
    ''' the Resize handler hide a minimized window. gStartMinimized keeps Load from showing the form
    ''' and makes StartupCompleted minimize it.
    ''' </summary>
    Private gMinimizeToSystemTray As Boolean, gXcloses As Boolean, gStartMinimized As Boolean
    Private EXEVersion As String = ""
    Private gShutdownComplete As Boolean
    ''' <summary>
    ''' Set by SubMenuStartService_Click after Start succeeds, and consumed once by
    ''' ServiceTimer_Elapsed when the service reports running, which triggers the reconnect.
    ''' </summary>
    Private ConnectWhenRunning As Boolean
    ''' <summary>
    ''' Set by SubMenuStopService_Click after Stop is issued, and consumed once by
    ''' ServiceTimer_Elapsed when the service reports stopped.
    ''' </summary>
    Private DisconnectWhenStopped As Boolean
    ''' <summary>
    ''' Filled by GetServiceRef, which rescans the installed services each time. It is Nothing when
    ''' the service is not installed, so callers that use it directly rely on the service existing.
    ''' </summary>
    Private myService As ServiceController
    Private WithEvents ServiceTimer As New System.Timers.Timer
    ''' <summary>
    ''' Chooses the mode. When True, gSC_main is a remoting proxy obtained in ConnectToService; when
    ''' False, StartUp creates a local SC_main and calls its Init.
    ''' </summary>
    Private gServiceInstalled As Boolean


    ''' <summary>
    ''' Can hold either a local instance or a remoting proxy. Because it is declared WithEvents,
    ''' every Handles gSC_main.* clause follows whichever object was assigned last.
    ''' </summary>
    Private WithEvents gSC_main As SC_main

    ''' <summary>
    ''' Cached by WriteLogLocal on first use; it stays empty until the first write to the log file.
    ''' </summary>
    Private gLogName As String = ""
    ''' <summary>
    ''' True while StartUp runs. It suppresses balloon tips in LocalLogEntry and stops the Resize
    ''' handler from hiding the window.
    ''' </summary>
    Private gLoading As Boolean
    Private gLogToBalloon As Boolean
    ''' <summary>
    ''' Mirrors the log_mem setting. When False, LocalLogEntry adds rows to the list only during
    ''' startup or shutdown.
    ''' </summary>
    Private gLogMemEnabled As Boolean = True

    Private IEAppPath As String = ""
    Private gEXEPath As String = ""

    ''' <summary>
    ''' Log order. True appends new rows at the bottom and trims from the top. False inserts at the
    ''' top and trims from the bottom. Changing it through ConfigChanged clears the list.
    ''' </summary>
    Public bTopDown As Boolean = True
    ''' <summary>
    ''' Becomes True once SC_main reports it is no longer loading. It never goes back to False.
    ''' </summary>
    Public bStartupDone As Boolean = False
    Public bShuttingDown As Boolean = False
    Public bTimerStarted As Boolean = False

    Public sLogSelectedText As String

    ''' <summary>
    ''' Running total of characters in the three visible columns of all rows in the list.
    ''' CheckLogViewSize compares it with HSMaxLog, and ClearLog_Click resets it.
    ''' </summary>
    Public lCharCount As Long

    Public giniFile As CiniFile
    ''' <summary>
    ''' Saved window bounds. They are loaded in Load, written back in CloseAll only while the window
    ''' is in Normal state, and reapplied when the log is reopened from the tray.
    ''' </summary>
    Public lMainLeft, lMainTop, lMainWidth, lMainHeight As Integer
    Public row As Short

    ''' <summary>
    ''' Upper-cased local host name, or "Unknown". It is compared with SC_main.GetServerHost to set
    ''' bNotLocal; when bNotLocal is True, plug-in menu requests and menu selections are ignored.
    ''' </summary>
    Public gThisHost As String
    Public bNotLocal As Boolean

    ''' <summary>
    ''' Holds twelve elements (0 to 11), but only 0 to 10 are used, one per MnuPlug01..MnuPlug11
    ''' slot. Each stores the plug-in name reported back when an item in that slot is chosen. An
    ''' empty string marks a free slot.
    ''' </summary>
    Public mnuItemTags(11) As String
    ''' <summary>
    ''' Set by the mnuPlugNN handlers whenever a top plug-in menu is clicked or opens its drop-down.
    ''' MenuSelect reads it, so it always names the slot whose drop-down was opened last.
    ''' </summary>
    Public mnuClickName As String
    Public mnuClickIndex As Integer

    Public ctxMenu As ContextMenu

    Public gJustLoaded As Boolean

    ''' <summary>
    ''' Character limit for the log list, read from logsize. A value of 0 or less turns trimming off
    ''' in CheckLogViewSize.
    ''' </summary>
    Public HSMaxLog As Integer
    Public gLaunchWebStartup As Boolean
    Public gUseIEBrowser As Boolean

    ''' <summary>
    ''' Notification timing and font settings. StartUp reloads them from settings, and its defaults
    ''' (6000 and 1000) differ from these initial values.
    ''' </summary>
    Private NTimeToShow As Integer = 300
    Private NTimeToStay As Integer = 5000
    Private NTimeToHide As Integer = 500
    Private NTitleFontName As String = "Tahoma"
    Private NTitleFontSize As String = 12
    Private NContentFontName As String = "Tahoma"
    Private NContentFontSize As String = 12
    Private ControlPageDisplayed As Boolean

    Private contextMenu1 As ContextMenu
    Friend WithEvents NotifyMenuExit As System.Windows.Forms.MenuItem
    Friend WithEvents NotifyMenuLog As System.Windows.Forms.MenuItem
    Friend WithEvents NotifyMenuViewStatus As System.Windows.Forms.MenuItem
    Friend WithEvents NotifyMenuService As System.Windows.Forms.MenuItem
    Private WithEvents logtimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' LogQ is a synchronized wrapper around LogQ_Real. Enqueue calls from remoting or other
    ''' threads and Dequeue calls in logtimer_Tick can therefore overlap. All access should go
    ''' through LogQ.
    ''' </summary>
    Private LogQ As Collections.Queue
    Private LogQ_Real As Collections.Queue

    ''' <summary>
    ''' Handler for unhandled exceptions anywhere in the AppDomain. It tries to stop SC_main's web
    ''' server first and ignores any error there, because gSC_main may be Nothing or an unreachable
    ''' proxy. It then shows the details in FrmError.
    ''' </summary>
    Private Sub MYExceptionHandler(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Dim emsg As Exception = CType(e.ExceptionObject, Exception)
        Dim f As New FrmError()

        Try
            gSC_main.StopWebServer()
        Catch ex As Exception
        End Try

        ' The report includes the time, the message, the executable version read in Load (empty if
        ' the failure came earlier), the source, the failing method and the stack trace, and ends
        ' with a prompt for the user's own description.
        f.TxtMessage.Text = Now.ToString & vbCrLf & emsg.Message & vbCrLf & "BravoBex version: " & EXEVersion & vbCrLf & "Source: " & emsg.Source & vbCrLf & _
            "Target: " & emsg.TargetSite.ToString & vbCrLf & "Stack trace: " & vbCrLf & _
           emsg.StackTrace & vbCrLf & vbCrLf & "Please specify what you were doing at the time of this error:" & vbCrLf
        f.ShowDialog()
    End Sub

    ''' <summary>
    ''' Handles exceptions raised on the Windows Forms UI thread through
    ''' Application.ThreadException. Unlike MYExceptionHandler, it does not try to stop the web
    ''' server first.
    ''' </summary>
    Private Sub MYThreadHandler(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)

        Dim emsg As Exception = e.Exception
        Dim f As New FrmError()
        f.TxtMessage.Text = Now.ToString & vbCrLf & emsg.Message & vbCrLf & "BravoBex version: " & EXEVersion & vbCrLf & "Source: " & emsg.Source & vbCrLf & _
            "Target: " & emsg.TargetSite.ToString & vbCrLf & "Stack trace: " & vbCrLf & _
           emsg.StackTrace & vbCrLf & vbCrLf & "Please specify what you were doing at the time of this error:" & vbCrLf
        f.ShowDialog()

    End Sub

    ''' <summary>
    ''' Load runs in a fixed order: the exception hooks, the log queue, the single-instance check,
    ''' window and tray settings, splash screen, version, host name, then menus disabled until
    ''' StartupCompleted, service detection, plug-in menu reset, and finally StartUp. Any exception
    ''' after the hooks goes to the outer Catch and skips the remaining steps.
    ''' </summary>
    Private Sub HS_main1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        Try
            Dim myCurrentDomain As AppDomain
            myCurrentDomain = AppDomain.CurrentDomain
            AddHandler myCurrentDomain.UnhandledException, AddressOf MYExceptionHandler
            AddHandler Application.ThreadException, AddressOf MYThreadHandler
        Catch ex As Exception
        End Try

        Try
            ' The queue is created before anything else so that log entries raised during the rest
            ' of startup have somewhere to go; logtimer only starts draining it in StartUp.
            LogQ_Real = New Collections.Queue()
            LogQ = Collections.Queue.Synchronized(LogQ_Real)

            'initialize global variables
            gEXEPath = System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory)

            ' IsBravoBexRunning counts processes that share this executable's process name and
            ' this instance is one of them, so only a second match means another copy is running.
            ' End then terminates the process immediately.
            If IsBravoBexRunning() Then
                MsgBox("BravoBex is already running", MsgBoxStyle.Exclamation, "BravoBex")
                End
            End If

            ' CBool accepts "True" or "False" in any case, and also numeric text. Other text
            ' throws, which jumps to the outer Catch and skips the rest of Load.
            gMinimizeToSystemTray = CBool(GetINISetting("Settings", "gMinimizeToSystemTray", "False"))
            gStartMinimized = CBool(GetINISetting("Settings", "gStartMinimized", "False"))
            gXcloses = CBool(GetINISetting("Settings", "gXcloses", "False"))

            ' gServiceInstalled is still False at this point because it is assigned later in this
            ' method, so the tray menu is built without its service item.
            InitSystemTrayIcon()

            ' Val reads the leading number, so text like "120px" gives 120 and non-numeric text
            ' gives 0. The window is then placed at that position.
            lMainLeft = CInt(Val(Trim$(GetINISetting("Settings", "MainLeft", "0"))))
            lMainTop = CInt(Val(Trim$(GetINISetting("Settings", "MainTop", "0"))))
            lMainWidth = CInt(Val(Trim$(GetINISetting("Settings", "MainWidth", "640"))))
            lMainHeight = CInt(Val(Trim$(GetINISetting("Settings", "MainHeight", "480"))))
            ' These values override the 292 x 266 client size set in InitSystemTrayIcon, which
            ' runs just before, and the designer's CenterScreen.
            Me.StartPosition = FormStartPosition.Manual
            Me.Left = lMainLeft
            Me.Top = lMainTop
            Me.Width = lMainWidth
            Me.Height = lMainHeight

            ' When starting minimized the form is not shown here. StartupCompleted minimizes it
            ' later, and with tray minimizing on the Resize handler then hides it.
            If gStartMinimized Then
            Else
                Me.WindowState = FormWindowState.Normal
                Refresh()
                Me.Show()
            End If
            If CBool(GetINISetting("Settings", "DisableSplash", "False")) Then
                SubMenuDisableSplashScreen.Checked = True
            Else
                SubMenuDisableSplashScreen.Checked = False
                Dim dSplash As FrmSplash
                dSplash = New FrmSplash()
                dSplash.Show()
            End If

            ' Joins the four FileVersionInfo parts of the running assembly's file version with
            ' dots. MYExceptionHandler and SC_main.SetEXEVersion use the result.
            EXEVersion = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart & "." & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart & "." & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileBuildPart & "." & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FilePrivatePart

            Try
                ' Resolves "localhost" to get this machine's host name. Any DNS failure falls back
                ' to "Unknown", which then never equals the server host, so bNotLocal becomes
                ' True.
                Dim localEntry As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry("localhost")
                gThisHost = localEntry.HostName.ToUpper()
            Catch ex As Exception
                gThisHost = "Unknown"
            End Try

            gLoading = True

            UpdateStatusBar("BravoBex is starting up...")

            'turn everything off for now until the service is connected
            MenuFile.Enabled = False
            MenuView.Enabled = False
            MenuEdit.Enabled = False
            MenuTools.Enabled = False
            MenuService.Enabled = False
            MenuHelp.Enabled = False
            UpgradeToolStripMenuItem.Visible = False
            SubMenuEnableFlash.Visible = False
            SubMenuDisableFlash.Visible = False
            SubMenuMinimizeToSystemTray.Visible = True
            SubMenuStartMinimized.Visible = True
            MenuTools.Visible = False
            ' Looked up once at load. LaunchBrowser uses it only when gUseIEBrowser is set.
            IEAppPath = IEPath()

            InitStatusBar()

            ' Installed services are only checked on Win32NT platforms; on any other platform the
            ' application runs in local mode.
            If IsNT() Then
                gServiceInstalled = ServiceInstalled()
            Else
                gServiceInstalled = False
            End If

            SubMenuImport.Visible = False
            SubMenuImport.Enabled = False

            ' Clears all eleven plug-in slots so that AddPluginMenuLocal finds them empty when
            ' plug-ins start registering menus.
            InitPlugMenus()

            StartUp()
        Catch ex As Exception
            MsgBox("Error loading (Load): " & ex.Message & " Line: " & Err.Erl.ToString())
        End Try


    End Sub


    ''' <summary>
    ''' Runs an external command chosen by the clicked item's caption. Each line of commands.txt,
    ''' read from the current directory, is "caption,command,mode". Lines starting with an
    ''' apostrophe are skipped, and the first line whose caption matches is run.
    ''' </summary>
    Private Sub MenuToolsSelect(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim i As Integer
        Dim mnu As ToolStripMenuItem
        Dim buf As String
        Dim strings() As String
        Dim thiscmd() As String
        Dim ex As Exception

        mnu = CType(sender, ToolStripMenuItem)
        Try
            buf = GetFile("commands.txt")
            If buf <> "" Then
                ' Empty lines are skipped. A line with fewer than three comma-separated fields
                ' throws on thiscmd(2); the inner Catch absorbs that and the loop moves to the
                ' next line.
                strings = Split(buf, vbCrLf)
                For i = 0 To UBound(strings)
                    Try
                        If strings(i) <> "" Then
                            If Mid$(strings(i), 1, 1) <> "'" Then
                                thiscmd = Split(strings(i), ",")
                                If thiscmd(0) = mnu.Text Then
                                    ' Mode "1" opens a Control Panel applet. For example
                                    ' "Network,ncpa.cpl,1" runs "rundll32.exe
                                    ' shell32.dll,Control_RunDLL ncpa.cpl,,0". Mode "2" runs the
                                    ' command in a cmd window that stays open (/K). Any other mode
                                    ' runs the command directly.
                                    If thiscmd(2) = "1" Then
                                        Shell("rundll32.exe shell32.dll,Control_RunDLL " & thiscmd(1) & ",,0", vbNormalFocus)
                                        Exit For
                                    ElseIf thiscmd(2) = "2" Then
                                        Shell("cmd /K " & thiscmd(1), vbNormalFocus)
                                        Exit For
                                    Else
                                        Shell(thiscmd(1), vbNormalFocus)
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    Catch ex
                    End Try
                Next
            End If
        Catch ex
        End Try

    End Sub

    ''' <summary>
    ''' SC_main can raise ForceFront on a thread other than the UI thread, so the call is marshalled
    ''' with a synchronous Invoke. The raising thread waits until SetForegroundWindow has run.
    ''' </summary>
    Public Sub ForceFormFront(ByVal hwnd As Integer) Handles gSC_main.ForceFront
        If Me.InvokeRequired = True Then
            Dim d As New ForceFormFrontDelegate(AddressOf ForceFormFrontLocal)
            Me.Invoke(d, New Object() {hwnd})
        Else

            ForceFormFrontLocal(hwnd)

        End If
    End Sub
    Public Delegate Sub ForceFormFrontDelegate(ByVal hwnd As Integer)
    Public Sub ForceFormFrontLocal(ByVal hwnd As Integer)
        Try
            SetForegroundWindow(hwnd)
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Chooses between service mode and local mode. Because of On Error Resume Next, any failing
    ''' statement is skipped and the next one runs. For example, when gSC_main is still Nothing
    ''' because the service is installed but stopped, the GetServerHost comparison and the gHSHandle
    ''' assignment are skipped.
    ''' </summary>
    Private Sub StartUp()
        Dim s As String = ""

        gLoading = True

        On Error Resume Next

        If gServiceInstalled Then
            ' A running service that cannot be reached ends the process. A stopped service leaves
            ' gSC_main unset until a Start Service command and the timer reconnect.
            If ServiceStatus.ToLower = "running" Then
                If Not ConnectToService() Then
                    MsgBox("The BravoBex Service is running, but a connection to it could not be made", MsgBoxStyle.Exclamation, "BravoBex")
                    End
                End If

            End If

            ' Polls the service status every second, with Elapsed raised on the UI thread. This
            ' drives the connect and disconnect steps in ServiceTimer_Elapsed.
            ServiceTimer.SynchronizingObject = Me
            ServiceTimer.Interval = 1000
            ServiceTimer.AutoReset = True
            ServiceTimer.Start()
        Else
            gServiceInstalled = False
        End If

        gJustLoaded = True

        ' In local mode the path and the version are passed to SC_main before Init runs, so Init
        ' already has both.
        If Not gServiceInstalled Then
            gSC_main = Nothing
            gSC_main = New SC_main
            gSC_main.SetPath(gEXEPath)
            gSC_main.SetEXEVersion(EXEVersion)
        End If

        'check logging options
        bTopDown = CBool(GetINISetting("Settings", "LogOrder", "True"))
        NTimeToShow = CInt(Val(Trim$(GetINISetting("Settings", "NTimeToShow", "300"))))
        NTimeToStay = CInt(Val(Trim$(GetINISetting("Settings", "NTimeToStay", "6000"))))
        NTimeToHide = CInt(Val(Trim$(GetINISetting("Settings", "NTimeToHide", "1000"))))
        NTitleFontName = Trim$(GetINISetting("Settings", "NTitleFontName", "Tahoma"))
        NTitleFontSize = Val(Trim$(GetINISetting("Settings", "NTitleFontSize", "12")))
        NContentFontName = Trim$(GetINISetting("Settings", "NContentFontName", "Tahoma"))
        NContentFontSize = Val(Trim$(GetINISetting("Settings", "NContentFontSize", "12")))

        'init the config
        If Not gServiceInstalled Then
            gSC_main.Init()
        End If

        If Trim$(gThisHost) <> Trim$(gSC_main.GetServerHost()) Then
            bNotLocal = True
        Else
            bNotLocal = False
        End If

        gSC_main.gHSHandle = Me.Handle

        'check infrared config
        s = GetINISetting("Settings", "gSelectedIRInterface", "")
        If s = "" Then
            SubMenuInfraredSignals.Visible = False
            SubMenuInfraredSignals.Enabled = False
        End If

        ctxMenu = New ContextMenu
        ctxMenu.MenuItems.Add("Clear Log", AddressOf ctxMenuClearLog)
        ctxMenu.MenuItems.Add("Copy", AddressOf ctxMenuCopy)
        ListView.ContextMenu = ctxMenu
        ' From here on, log entries may show balloon tips and minimizing may hide the window.
        gLoading = False

        ' Applies the balloon, memory-log and logsize settings on the UI thread before any queued
        ' log lines are displayed.
        gsc_main_ConfigChanged()

        ' Starts draining LogQ every 200 ms. Lines queued earlier, for example during
        ' ConnectToService, appear on the first tick.
        logtimer.Interval = 200
        logtimer.Enabled = True

        Me.Text = "BravoBex - " & GetINISetting("Settings", "configfile", "")
        ' In service mode the menus are enabled right away. In local mode, StartupCompleted runs
        ' only when SC_main raises StartUpComplete.
        If gServiceInstalled Then
            StartupCompleted()
        End If

    End Sub

    ''' <summary>
    ''' Sets up the Service menu for the installed or not-installed case and enables the top menus.
    ''' It also copies log size and browser options from SC_main in local mode, then may open the
    ''' start page and minimize the window.
    ''' </summary>
    Private Sub StartupCompleted()

        If gServiceInstalled Then
            gServiceInstalled = True
            ' Refreshes myService so that the status checks below use the current service entry.
            GetServiceRef()

            MenuService.Visible = True
            SubMenuInstallService.Text = "Remove Service..."
        Else
            If IsNT Then
                MenuService.Visible = True
                SubMenuStartService.Enabled = False
                SubMenuStopService.Enabled = False
                SubMenuRestartService.Enabled = False
                SubMenuInstallService.Enabled = True
                SubMenuInstallService.Text = "Install Service..."
            Else
                MenuService.Visible = False
            End If

        End If

        If Not gServiceInstalled Then
            HSMaxLog = gSC_main.MemLogSize
            gLaunchWebStartup = gSC_main.HSLaunchWebStartup
            gUseIEBrowser = gSC_main.HSUseIEBrowser

        End If


        If gServiceInstalled Then
            MenuService.Enabled = True
            ' When the service is installed but stopped, only File (with Exit) and Service stay
            ' usable, and the log explains the situation. The other menus stay disabled until
            ' ServiceTimer_Elapsed sees the service running after a start command.
            If ServiceStatus.ToLower = "running" Then
                MenuFile.Enabled = True
                MenuEdit.Enabled = True
                MenuView.Enabled = True
                MenuHelp.Enabled = True
            Else
                'allow user to remove the service if he wants
                MenuFile.Enabled = True
                MenuService.Enabled = True
                SubMenuOpen.Enabled = False
                SubMenuSaveAs.Enabled = False
                SubMenuImport.Enabled = False
                SubMenuExit.Enabled = True
                ClearLog_Click()
                ' The "-~!~-~!~" prefix gives LocalLogEntry three fields when it splits on "~!~":
                ' "-", "-" and the text. The date and info columns therefore show a dash.
                gSC_main_LogEntry("-~!~-~!~BravoBex is installed as a service, but is not running.")
                gSC_main_LogEntry("-~!~-~!~Select the Service menu to start the service, or remove it.")
            End If
        End If

        If Not gServiceInstalled Then
            MenuFile.Enabled = True
            MenuEdit.Enabled = True
            MenuView.Enabled = True
            MenuHelp.Enabled = True
            MenuService.Enabled = True
            HSMaxLog = gSC_main.MemLogSize
            gLaunchWebStartup = gSC_main.HSLaunchWebStartup
            gUseIEBrowser = gSC_main.HSUseIEBrowser
        End If

        ' Plug-in menus are requested only when connected to a running service; in local mode they
        ' arrive through the HSAddMenu events.
        If gServiceInstalled AndAlso ServiceStatus.ToLower = "running" Then
            gSC_main.GetMenus()
        End If

        UpdateStatusBar("Idle")

        If gLaunchWebStartup Then
            LaunchBrowser("/")
        End If

        ' Minimizing here, after gLoading has been cleared, lets the Resize handler hide the form
        ' when tray minimizing is on.
        If gStartMinimized Then
            Me.WindowState = FormWindowState.Minimized
        End If

        SubMenuStartMinimized.Checked = gStartMinimized
        SubMenuMinimizeToSystemTray.Checked = gMinimizeToSystemTray
        SubMenuXCloses.Checked = gXcloses
        SubMenuDisableSplashScreen.Checked = CBool(GetINISetting("Settings", "DisableSplash", "False"))


    End Sub


    ''' <summary>
    ''' SC_main may raise HSClearLog from any thread. Invoke runs the clear on the UI thread and
    ''' blocks the raising thread until it finishes.
    ''' </summary>
    Public Sub gsc_main_ClearLog() Handles gSC_main.HSClearLog
        If Me.InvokeRequired = True Then
            Me.Invoke(New gsc_main_ClearLogDelegate(AddressOf gsc_main_ClearLogLocal), New Object() {})
        Else

            gsc_main_ClearLogLocal()

        End If
    End Sub
    Public Delegate Sub gsc_main_ClearLogDelegate()
    Public Sub gsc_main_ClearLogLocal()
        Try
            ClearLog_Click()
        Catch ex As Exception
            WriteMonLocal("Error", "gsc_main_ClearLog error " & Err.Number.ToString & ", " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Raised by SC_main when settings change, and called once directly at the end of StartUp.
    ''' Invoke keeps all control access on the UI thread.
    ''' </summary>
    Public Sub gsc_main_ConfigChanged() Handles gSC_main.HSConfigChanged
        If Me.InvokeRequired = True Then
            Me.Invoke(New gsc_main_ConfigChangedDelegate(AddressOf gsc_main_ConfigChangedLocal), New Object() {})
        Else

            gsc_main_ConfigChangedLocal()

        End If
    End Sub
    Public Delegate Sub gsc_main_ConfigChangedDelegate()
    ''' <summary>
    ''' Reloads the balloon flag, the memory-log flag, the log order and the log size from
    ''' settings.ini. CBool turns "1" into True. A CInt failure on logsize is logged, and the log
    ''' order check after it is skipped for that pass.
    ''' </summary>
    Public Sub gsc_main_ConfigChangedLocal()
        Dim s As String
        Dim bTemp As Boolean
        Dim iTemp As Integer

        'turn logging to balloon on/off
        Try
            gLogToBalloon = CBool(GetINISetting("Settings", "gLogShowBalloon", "1"))
            gLogMemEnabled = CBool(GetINISetting("Settings", "log_mem", "1"))

            bTemp = CBool(GetINISetting("Settings", "LogOrder", "True"))
            iTemp = CInt(GetINISetting("Settings", "logsize", "30000"))

            HSMaxLog = iTemp


            ' Existing rows are in the old order and trimming works from the opposite end, so the
            ' list is cleared before bTopDown flips. This method already runs on the UI thread, so
            ' the clear runs directly.
            If bTemp <> bTopDown Then
                gsc_main_ClearLog()
                bTopDown = bTemp
            End If

        Catch ex As Exception
            WriteMonLocal("Error", "gsc_main_ConfigChanged error " & Err.Number.ToString & ", " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' SC_main checks TestConnectionResponse after raising this event. Setting any text is enough
    ''' to show the client is still connected.
    ''' </summary>
    Public Sub gSC_Main_TestConnection() Handles gSC_main.TestConnection
        'This function is used by the service to ensure we are still hooked up

        Try
            'Just some response so the server knows we are here
            gSC_main.TestConnectionResponse = "Yes, I am here."
        Catch ex As Exception
        End Try

    End Sub

    Public Sub gSC_Main_HSMsgBox(ByVal mess As String) Handles gSC_main.HSMsgBox
        'Some plugin wants to call MsgBox(), put up a Msgbox here instead of in the server
        'We do it here instead of the DLL so we can ensure it is modal

        Try
            ' The YesNo result is stored as a MsgBoxResult value, Yes (6) or No (7), for SC_main
            ' to read after the event returns.
            gSC_main.HSMsgBoxResult = MsgBox(mess, MsgBoxStyle.YesNo + MsgBoxStyle.Question, "BravoBex Updater Package Question")
        Catch ex As Exception
        End Try

    End Sub

    Private Sub InitStatusBar()


        Try
            UpdateStatusBar("Idle")

        Catch ex As Exception
            MsgBox("InitStatusBar error " & Err.Number.ToString & ", " & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Invoke is synchronous, so a caller on a worker thread waits until the status bar has been
    ''' updated.
    ''' </summary>
    Private Sub UpdateStatusBar(ByVal txt As String)

        If Me.InvokeRequired = True Then
            Dim d As New UpdateStatusBarDelegate(AddressOf LocalUpdateStatusBar)
            Me.Invoke(d, New Object() {txt})
        Else

            LocalUpdateStatusBar(txt)

        End If


    End Sub
    Public Delegate Sub UpdateStatusBarDelegate(ByVal msg As String)
    Private Sub LocalUpdateStatusBar(ByVal txt As String)
        'This function updates the indicator on the status bar

        Try
            StatusBarPanel1.Text = txt

        Catch ex As Exception
            MsgBox("UpdateStatusBar error " & Err.Number.ToString & ", " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Clears the text and hides each of the eleven slots. An empty Text is what AddPluginMenuLocal
    ''' and AddPluginMenuExLocal look for when choosing a free slot. On Error Resume Next lets the
    ''' routine continue past any failure.
    ''' </summary>
    Private Sub InitPlugMenus()
        On Error Resume Next
        Dim total As Integer, count As Integer
        Dim mnu As ToolStripItem

        MnuPlug01.Text = ""
        MnuPlug02.Text = ""
        MnuPlug03.Text = ""
        MnuPlug04.Text = ""
        MnuPlug05.Text = ""
        MnuPlug06.Text = ""
        MnuPlug07.Text = ""
        MnuPlug08.Text = ""
        MnuPlug09.Text = ""
        MnuPlug10.Text = ""
        MnuPlug11.Text = ""

        MnuPlug01.Visible = False
        MnuPlug02.Visible = False
        MnuPlug03.Visible = False
        MnuPlug04.Visible = False
        MnuPlug05.Visible = False
        MnuPlug06.Visible = False
        MnuPlug07.Visible = False
        MnuPlug08.Visible = False
        MnuPlug09.Visible = False
        MnuPlug10.Visible = False
        MnuPlug11.Visible = False

        For Each mnu In MnuPlug01.DropDownItems
            MnuPlug01.DropDownItems.Remove(mnu)
        Next

        For Each mnu In MnuPlug02.DropDownItems
            MnuPlug02.DropDownItems.Remove(mnu)
        Next

        For Each mnu In MnuPlug03.DropDownItems
            MnuPlug03.DropDownItems.Remove(mnu)
        Next

        For Each mnu In MnuPlug04.DropDownItems
            MnuPlug04.DropDownItems.Remove(mnu)
        Next

        For Each mnu In MnuPlug05.DropDownItems
            MnuPlug05.DropDownItems.Remove(mnu)
        Next

        For Each mnu In MnuPlug06.DropDownItems
            MnuPlug06.DropDownItems.Remove(mnu)
        Next

        For Each mnu In MnuPlug07.DropDownItems
            MnuPlug07.DropDownItems.Remove(mnu)
        Next

        For Each mnu In MnuPlug08.DropDownItems
            MnuPlug08.DropDownItems.Remove(mnu)
        Next

        For Each mnu In MnuPlug09.DropDownItems
            MnuPlug09.DropDownItems.Remove(mnu)
        Next

        For Each mnu In MnuPlug10.DropDownItems
            MnuPlug10.DropDownItems.Remove(mnu)
        Next

        For Each mnu In MnuPlug11.DropDownItems
            MnuPlug11.DropDownItems.Remove(mnu)
        Next

    End Sub

    ''' <summary>
    ''' Builds the tray icon's context menu in code. The service item is added only when
    ''' gServiceInstalled is already True, and its caption depends on whether the service is running
    ''' at this moment.
    ''' </summary>
    Private Sub InitSystemTrayIcon()

        Try
            components = New System.ComponentModel.Container()
            contextMenu1 = New System.Windows.Forms.ContextMenu()
            Me.NotifyMenuExit = New System.Windows.Forms.MenuItem()
            Me.NotifyMenuLog = New System.Windows.Forms.MenuItem()
            Me.NotifyMenuViewStatus = New System.Windows.Forms.MenuItem
            Me.NotifyMenuService = New System.Windows.Forms.MenuItem

            If gServiceInstalled Then
                Me.contextMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.NotifyMenuExit, Me.NotifyMenuLog, Me.NotifyMenuViewStatus, Me.NotifyMenuService})
            Else
                Me.contextMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.NotifyMenuExit, Me.NotifyMenuLog, Me.NotifyMenuViewStatus})
            End If

            ' 
            ' NotifyMenuExit
            ' 
            Me.NotifyMenuExit.Index = 0
            Me.NotifyMenuExit.Text = "E&xit"

            ' 
            ' NotifyMenuLog
            ' 
            Me.NotifyMenuLog.Index = 0
            Me.NotifyMenuLog.Text = "&View Event Log"

            Me.NotifyMenuViewStatus.Index = 0
            Me.NotifyMenuViewStatus.Text = "&View Devices"

            Me.NotifyMenuService.Index = 0
            If gServiceInstalled Then
                If ServiceStatus.ToLower = "running" Then
                    Me.NotifyMenuService.Text = "&Stop Service"
                Else
                    Me.NotifyMenuService.Text = "&Start Service"
                End If

            End If


            Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
            Me.ClientSize = New System.Drawing.Size(292, 266)
            Me.Text = "BravoBex"

            ' 
            ' notifyIcon1
            '
            NotifyIcon1.Icon = GetEmbeddedIcon("LannoNor.hs2.ico")
            NotifyIcon1.ContextMenu = Me.contextMenu1
            NotifyIcon1.Text = "BravoBex"
            NotifyIcon1.Visible = True

        Catch ex As Exception
            MsgBox("InitSystemTrayIcon error " & Err.Number.ToString & ", " & ex.Message)
        End Try


    End Sub

    Private Sub notifyIcon1_DoubleClick(ByVal Sender As Object, ByVal e As EventArgs) Handles NotifyIcon1.DoubleClick
        ' Show the log
        NotifyMenuLog_Click(Sender, e)
    End Sub
    Private Sub NotifyMenuExit_Click(ByVal Sender As Object, ByVal e As EventArgs) Handles NotifyMenuExit.Click
        ' Close the program
        CloseAll()

    End Sub
    ''' <summary>
    ''' Reapplies the bounds loaded at startup or saved by the last CloseAll. Moves made since then
    ''' are not kept, because these fields only change in CloseAll.
    ''' </summary>
    Private Sub NotifyMenuLog_Click(ByVal Sender As Object, ByVal e As EventArgs) Handles NotifyMenuLog.Click
        ' Show the form
        Me.Show()
        Me.Left = lMainLeft
        Me.Top = lMainTop
        Me.Width = lMainWidth
        Me.Height = lMainHeight
        Me.WindowState = FormWindowState.Normal
        Refresh()
    End Sub
    Private Sub NotifyMenuViewStatus_Click(ByVal Sender As Object, ByVal e As EventArgs) Handles NotifyMenuViewStatus.Click
        LaunchBrowser("/stat")
    End Sub
    Public Function GetEmbeddedIcon(ByVal strName As String) As System.Drawing.Icon

        ' This function will return an embedded icon
        Try
            Dim cStream As System.IO.Stream
            ' The resource name must be namespace-qualified, as in "LannoNor.hs2.ico". Nothing is
            ' returned when the resource is missing.
            cStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(strName)
            Return New System.Drawing.Icon(cStream)
        Catch ex As Exception
        End Try

        Return Nothing

    End Function

    ' Gets a list of all the embedded resources.
    Public Function GetListOfEmbeddedResources() As System.Array
        Return System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceNames
    End Function

    ''' <summary>
    ''' Updates the window title when the active configuration file changes. The title is set on the
    ''' UI thread through Invoke.
    ''' </summary>
    Public Sub gsc_main_ConfigFileChanged() Handles gSC_main.ConfigFileChanged
        If Me.InvokeRequired = True Then
            Me.Invoke(New gsc_main_ConfigFileChangedDelegate(AddressOf gsc_main_ConfigFileChangedLocal), New Object() {})
        Else

            gsc_main_ConfigFileChangedLocal()

        End If

    End Sub
    Public Delegate Sub gsc_main_ConfigFileChangedDelegate()
    Public Sub gsc_main_ConfigFileChangedLocal()
        Dim buf As String = ""

        Try
            ' GetINISetting returns the default "" for a missing key, so the title then ends with
            ' a dash and nothing after it.
            buf = GetINISetting("Settings", "configfile", "")
            If buf Is Nothing Then
                Me.Text = "BravoBex"
            Else
                Me.Text = "BravoBex - " & buf
            End If
        Catch ex As Exception
            MsgBox("gsc_main_ConfigFileChanged error " & Err.Number.ToString & ", " & ex.Message)
        End Try

    End Sub

    Public Delegate Sub LocalLogEntryDelegate(ByVal entry As String)
    ''' <summary>
    ''' Only queues the text, so SC_main, remoting threads and this form can all call it safely.
    ''' LocalLogEntry later parses and displays it from logtimer_Tick.
    ''' </summary>
    Public Sub gSC_main_LogEntry(ByVal entry As String) Handles gSC_main.LogEntry
        LogQ.Enqueue(entry)
    End Sub

    ''' <summary>
    ''' Each entry can hold several lines, separated by newlines, in the form
    ''' "date~!~info~!~message". For example "12:00~!~Plugin Error~!~Disk full" gives a red row with
    ''' info "Plugin Error". A line with fewer than two separators throws on strings(2), which ends
    ''' processing of that entry through the enclosing Catch.
    ''' </summary>
    Public Sub LocalLogEntry(ByVal entry As String)
        Dim i As Integer
        Dim error_string As Boolean, warning_string As Boolean
        Dim updater_string As Boolean

        Try
            ' SC_main reporting that it is no longer loading ends the startup phase. Before that,
            ' lines are shown even when the memory log is turned off.
            If Not bStartupDone Then
                If gSC_main IsNot Nothing Then
                    If Not gSC_main.IsLoading Then
                        bStartupDone = True
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            If entry = "" Then

            Else

                If gLogMemEnabled Or (bStartupDone = False) Or bShuttingDown Then

                    Try
                        Dim str As String() = Split(entry, vbNewLine)
                        For i = 0 To UBound(str)

                            If Not (str(i) = "") Then
                                row = row Xor 1
                                warning_string = False
                                error_string = False
                                updater_string = False
                                str(i) = Replace(str(i), vbCr, "")
                                str(i) = Replace(str(i), vbLf, "")

                                Dim strings() As String = Split(str(i), "~!~")
                                ' check for error or warning strings
                                If CheckLogError(strings(1)) Or CheckLogError(strings(2)) Then
                                    error_string = True
                                End If
                                If CheckLogWarning(strings(1)) Or CheckLogWarning(strings(2)) Then
                                    warning_string = True
                                End If

                                If CheckLogUpdater(strings(1)) Then
                                    updater_string = True
                                End If
                                ' The info column is cut to 18 characters for display after
                                ' classification, so classification still uses the full text.
                                ' lCharCount counts the shortened text, which is the same length
                                ' CheckLogViewSize subtracts later.
                                If strings(1).Length > 18 Then
                                    strings(1) = Microsoft.VisualBasic.Left(strings(1), 18)
                                End If

                                lCharCount += strings(0).Length + strings(1).Length + strings(2).Length

                                ' lCharCount already includes the new row, so the older rows
                                ' trimmed here make room for it before it is added. An empty list
                                ' is never trimmed, so one oversized first entry stays.
                                CheckLogViewSize()

                                Try
                                    AddLogEntry(error_string, warning_string, updater_string, CStr(strings(0)), CStr(strings(1)), CStr(strings(2)))
                                Catch ex As Exception
                                    WriteMonLocal("Error", "LogEntry Add/Insert: " & ex.Message)
                                End Try
                            End If
                        Next i

                        ' Top-down mode adds rows at the bottom, so the list scrolls there after
                        ' each batch of lines.
                        If bTopDown Then
                            BottomOut()
                        End If

                    Catch ex As Exception
                        WriteMonLocal("Error", "LogEntry Append error " & Err.Number.ToString & ", " & ex.Message & " at source " & ex.Source)
                    End Try

                End If

                ' Balloons are shown only after startup, when enabled, and while the tray icon is
                ' visible. One tip is shown per non-empty line; the icon is chosen from the info
                ' field only, with error first, then warning, otherwise information.
                If (Not gLoading) And (gLogToBalloon) And (NotifyIcon1.Visible) Then
                    ' show balloon tip
                    Dim str As String() = Split(entry, vbNewLine)
                    For i = 0 To UBound(str)
                        If Not (str(i) = "") Then
                            Dim strings() As String = Split(str(i), "~!~")
                            If CheckLogError(strings(1)) Then
                                NotifyIcon1.ShowBalloonTip(4000, "BravoBex Log Entry", strings(2) & vbCrLf, ToolTipIcon.Error)

                            Else

                                If CheckLogWarning(strings(1)) Then
                                    NotifyIcon1.ShowBalloonTip(4000, "BravoBex Log Entry", strings(2) & vbCrLf, ToolTipIcon.Warning)
                                Else
                                    NotifyIcon1.ShowBalloonTip(4000, "BravoBex Log Entry", strings(2) & vbCrLf, ToolTipIcon.Info)
                                End If

                            End If
                        End If
                    Next i

                End If
            End If


        Catch ex As Exception
            WriteMonLocal("Error", "LogEntry error " & Err.Number.ToString & ", " & ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' After trimming and lowercasing, it matches "error" as a whole word at the start, in the
    ''' middle, at the end, or followed by a period at the end. For example "Plugin Error" matches
    ''' and "Errors found" does not. A Nothing argument makes Trim fail; On Error Resume Next skips
    ''' ahead and False is returned.
    ''' </summary>
    Private Function CheckLogError(ByVal sLog As String) As Boolean
        ' Checks if the incoming log string is an error
        On Error Resume Next
        Dim sTmp As String = ""

        sTmp = sLog.Trim.ToLower
        If sTmp = "error" Then Return True
        If InStr(sTmp, " error ") > 0 Then Return True
        If sTmp.StartsWith("error ") Then Return True
        If sTmp.EndsWith(" error") Then Return True
        If sTmp.EndsWith(" error.") Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Same word test as CheckLogError, for "warning". For example "Warning: low" does not match,
    ''' because the word must be followed by a space, not a colon.
    ''' </summary>
    Private Function CheckLogWarning(ByVal sLog As String) As Boolean
        On Error Resume Next
        Dim sTmp As String = ""

        sTmp = sLog.Trim.ToLower
        If sTmp = "warning" Then Return True
        If InStr(sTmp, " warning ") > 0 Then Return True
        If sTmp.StartsWith("warning ") Then Return True
        If sTmp.EndsWith(" warning") Then Return True
        If sTmp.EndsWith(" warning.") Then Return True

        Return False

    End Function
    ''' <summary>
    ''' Same word test, for "updater". AddLogEntry uses the result only when the line is neither an
    ''' error nor a warning.
    ''' </summary>
    Private Function CheckLogUpdater(ByVal sLog As String) As Boolean
        On Error Resume Next
        Dim sTmp As String = ""

        sTmp = sLog.Trim.ToLower
        If sTmp = "updater" Then Return True
        If InStr(sTmp, " updater ") > 0 Then Return True
        If sTmp.StartsWith("updater ") Then Return True
        If sTmp.EndsWith(" updater") Then Return True
        If sTmp.EndsWith(" updater.") Then Return True

        Return False

    End Function
    ''' <summary>
    ''' Saves the window bounds, then shuts down according to the mode and ends the process with
    ''' End. In local mode it waits for SC_main to report shutdown. In service mode it leaves the
    ''' service running and only detaches. Any exception also leads to End.
    ''' </summary>
    Private Sub CloseAll()
        Dim completed As Boolean
        Dim ws As Long
        Dim ex As Exception
        Dim i As Integer

        Try
            MenuFile.Enabled = False

            If Me.WindowState = FormWindowState.Normal Then 'otherwise we get garbage
                lMainTop = Me.Top
                lMainLeft = Me.Left
                lMainWidth = Me.Width
                lMainHeight = Me.Height
                SaveINISetting("Settings", "MainLeft", lMainLeft.ToString)
                SaveINISetting("Settings", "MainTop", lMainTop.ToString)
                SaveINISetting("Settings", "MainWidth", lMainWidth.ToString)
                SaveINISetting("Settings", "MainHeight", lMainHeight.ToString)
            End If


            If Not gServiceInstalled Then
                UpdateStatusBar("Shut down in progress...please wait....")
                bShuttingDown = True
                ' Polls gShutDownComplete every 50 ms and pumps messages so that SC_main events
                ' and log entries keep being handled. There is no time limit: the loop ends when
                ' the flag is True or when reading it throws.
                gSC_main.ShutDown()

                ws = 0
                Do
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(50)
                    Application.DoEvents()
                    Try
                        completed = gSC_main.gShutDownComplete
                    Catch
                        completed = True
                    End Try
                    If completed = True Then
                        Exit Do
                    End If
                Loop
            Else
                If ServiceStatus.ToLower = "running" Then
                    ClearLog_Click()
                    gSC_main_LogEntry("-~!~-~!~BravoBex will continue to run as a service after you exit this application")

                    ' The loop makes 400 passes of 10 ms, about four seconds, pumping messages so
                    ' that logtimer can display the note before the process ends.
                    For i = 0 To 3999 Step 10
                        Application.DoEvents()
                        System.Threading.Thread.Sleep(10)
                    Next

                    DisconnectNow()

                End If
            End If

            ' Disposing the icon removes it from the notification area before End stops the
            ' process.
            NotifyIcon1.Dispose()

            End
        Catch ex
            End

        End Try


    End Sub
    ''' <summary>
    ''' Hiding is skipped while gLoading is True. The window then stays minimized on the taskbar
    ''' instead of disappearing during startup.
    ''' </summary>
    Private Sub HS_main_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize


        If Me.WindowState = FormWindowState.Minimized And gMinimizeToSystemTray = True Then
            'hide the app
            If Not gLoading Then
                Me.Hide()
            End If

        End If

    End Sub

    ' This Sub is called by the core when a plug-in wants to add a menu
    ' when the IAdminMessageReceiver interface is implemented on the main form (this form)

    Public Sub AddPluginMenu(ByVal pi_name As String, ByVal mName As String) Handles gSC_main.HSAddMenu

        ' SC_main raises HSAddMenu from other threads. Invoke places the slot lookup and the menu
        ' change on the UI thread.
        If Me.InvokeRequired = True Then
            Dim d As New AddPluginMenuDelegate(AddressOf AddPluginMenuLocal)
            Me.Invoke(d, New Object() {pi_name, mName})
        Else

            AddPluginMenuLocal(pi_name, mName)

        End If

    End Sub
    Public Delegate Sub AddPluginMenuDelegate(ByVal pi_name As String, ByVal mName As String)
    ''' <summary>
    ''' Uses the slot whose caption equals pi_name if there is one; otherwise it takes the first
    ''' empty slot, and if all eleven are taken by other plug-ins the request is dropped. For
    ''' example, with slot 1 "A" and slot 2 empty, plug-in "B" gets empty_index 2 and
    ''' InsertMenuItem(1, ...). Calling again for "B" adds another item to the same drop-down.
    ''' </summary>
    Public Sub AddPluginMenuLocal(ByVal pi_name As String, ByVal mName As String)
        On Error Resume Next
        Dim found As Boolean
        Dim menu_index, empty_index As Short
        menu_index = -1
        empty_index = -1

        ' Menus from a server on another host are ignored, so the menu bar only reflects plug-ins
        ' of the local server.
        If bNotLocal Then
            Exit Sub
        End If

        ' First try to find the same one
        If MnuPlug01.Text = pi_name Then
            menu_index = 1
        ElseIf MnuPlug02.Text = pi_name Then
            menu_index = 2
        ElseIf MnuPlug03.Text = pi_name Then
            menu_index = 3
        ElseIf MnuPlug04.Text = pi_name Then
            menu_index = 4
        ElseIf MnuPlug05.Text = pi_name Then
            menu_index = 5
        ElseIf MnuPlug06.Text = pi_name Then
            menu_index = 6
        ElseIf MnuPlug07.Text = pi_name Then
            menu_index = 7
        ElseIf MnuPlug08.Text = pi_name Then
            menu_index = 8
        ElseIf MnuPlug09.Text = pi_name Then
            menu_index = 9
        ElseIf MnuPlug10.Text = pi_name Then
            menu_index = 10
        ElseIf MnuPlug11.Text = pi_name Then
            menu_index = 11
        End If

        ' check to see if the plug was found
        If menu_index > 0 And menu_index < 12 Then
            found = True
        End If


        ' If not found, look for an empty spot
        If Not found Then

            If MnuPlug01.Text = "" Then
                empty_index = 1
            ElseIf MnuPlug02.Text = "" Then
                empty_index = 2
            ElseIf MnuPlug03.Text = "" Then
                empty_index = 3
            ElseIf MnuPlug04.Text = "" Then
                empty_index = 4
            ElseIf MnuPlug05.Text = "" Then
                empty_index = 5
            ElseIf MnuPlug06.Text = "" Then
                empty_index = 6
            ElseIf MnuPlug07.Text = "" Then
                empty_index = 7
            ElseIf MnuPlug08.Text = "" Then
                empty_index = 8
            ElseIf MnuPlug09.Text = "" Then
                empty_index = 9
            ElseIf MnuPlug10.Text = "" Then
                empty_index = 10
            ElseIf MnuPlug11.Text = "" Then
                empty_index = 11
            End If

            ' use the first blank one
            If empty_index = -1 Then
                Exit Sub

            End If


            ' now insert the new menu
            InsertMenuItem(empty_index - 1, pi_name, mName, pi_name)
            Exit Sub
        End If

        InsertMenuItem(menu_index - 1, pi_name, mName, pi_name)
    End Sub

    ' This Sub is called by the core when a plug-in wants to add a menu
    ' when the IAdminMessageReceiver interface is implemented on the main form (this form)
    ' Unlike the AddPluginmenu, when AddPluginmenuEx is used, the menu text is decoupled from
    ' the function of the menu; i.e. AddPluginmenu assumes menu caption = what you want to display
    ' as well as what gets returned when menu item clicked and AddPluginMenuEx let's you specify 
    ' what gets displayed as well as what gets send back when the menu is clicked

    Public Sub AddPluginMenuEx(ByVal pi_name As String, ByVal mName As String, ByVal disp_string As String) Handles gSC_main.HSAddMenuEx
        If Me.InvokeRequired = True Then
            Dim d As New AddPluginMenuExDelegate(AddressOf AddPluginMenuExLocal)
            Me.Invoke(d, New Object() {pi_name, mName, disp_string})
        Else

            AddPluginMenuExLocal(pi_name, mName, disp_string)

        End If
    End Sub
    Public Delegate Sub AddPluginMenuExDelegate(ByVal pi_name As String, ByVal mName As String, ByVal disp_string As String)
    ''' <summary>
    ''' Same slot logic as AddPluginMenuLocal, but the caption is disp_string and the tag is
    ''' pi_name. Two plug-ins using the same display string share one slot, and the tag keeps
    ''' whichever plug-in name was written last.
    ''' </summary>
    Public Sub AddPluginMenuExLocal(ByVal pi_name As String, ByVal mName As String, ByVal disp_string As String)
        On Error Resume Next
        Dim found As Boolean
        Dim menu_index, empty_index As Short
        menu_index = -1
        empty_index = -1


        If bNotLocal Then
            Exit Sub
        End If

        ' First try to find the same one
        If MnuPlug01.Text = disp_string Then
            menu_index = 1
        ElseIf MnuPlug02.Text = disp_string Then
            menu_index = 2
        ElseIf MnuPlug03.Text = disp_string Then
            menu_index = 3
        ElseIf MnuPlug04.Text = disp_string Then
            menu_index = 4
        ElseIf MnuPlug05.Text = disp_string Then
            menu_index = 5
        ElseIf MnuPlug06.Text = disp_string Then
            menu_index = 6
        ElseIf MnuPlug07.Text = disp_string Then
            menu_index = 7
        ElseIf MnuPlug08.Text = disp_string Then
            menu_index = 8
        ElseIf MnuPlug09.Text = disp_string Then
            menu_index = 9
        ElseIf MnuPlug10.Text = disp_string Then
            menu_index = 10
        ElseIf MnuPlug11.Text = disp_string Then
            menu_index = 11
        End If

        ' check to see if the plug was found
        If menu_index > 0 And menu_index < 12 Then
            found = True
        End If
        ' If not found, look for an empty spot
        If Not found Then


            If MnuPlug01.Text = "" Then
                empty_index = 1
            ElseIf MnuPlug02.Text = "" Then
                empty_index = 2
            ElseIf MnuPlug03.Text = "" Then
                empty_index = 3
            ElseIf MnuPlug04.Text = "" Then
                empty_index = 4
            ElseIf MnuPlug05.Text = "" Then
                empty_index = 5
            ElseIf MnuPlug06.Text = "" Then
                empty_index = 6
            ElseIf MnuPlug07.Text = "" Then
                empty_index = 7
            ElseIf MnuPlug08.Text = "" Then
                empty_index = 8
            ElseIf MnuPlug09.Text = "" Then
                empty_index = 9
            ElseIf MnuPlug10.Text = "" Then
                empty_index = 10
            ElseIf MnuPlug11.Text = "" Then
                empty_index = 11
            End If

            ' use the first blank one
            If empty_index = -1 Then
                Exit Sub

            End If


            ' now insert the new menu
            InsertMenuItem(empty_index - 1, disp_string, mName, pi_name)
            Exit Sub
        End If

        InsertMenuItem(menu_index - 1, disp_string, mName, pi_name)
    End Sub

    ' This Sub is called by the core when a plug-in wants to remove a menu
    Public Sub RemoveAllPluginMenus(ByVal pi_name As String) Handles gSC_main.HSRemoveMenu

        If Me.InvokeRequired = True Then
            Dim d As New RemoveAllPluginMenusDelegate(AddressOf RemoveAllPluginMenusLocal)
            Me.Invoke(d, New Object() {pi_name})
        Else

            RemoveAllPluginMenusLocal(pi_name)

        End If

    End Sub
    Public Delegate Sub RemoveAllPluginMenusDelegate(ByVal pi_name As String)
    ''' <summary>
    ''' Finds the slot whose tag equals pi_name among the eleven in use. It clears the slot's items,
    ''' caption and tag and hides it, so the slot counts as empty again. If no tag matches, nothing
    ''' changes.
    ''' </summary>
    Public Sub RemoveAllPluginMenusLocal(ByVal pi_name As String)
        On Error Resume Next
        Dim menu_index As Integer
        Dim found As Boolean
        found = False

        If bNotLocal Then
            Exit Sub
        End If

        For menu_index = 0 To 10
            If mnuItemTags(menu_index) = pi_name Then
                found = True
                Exit For
            End If
        Next
        ' Remove this menu item, taking off all the sub menu items
        If Not found Then Exit Sub

        Select Case menu_index
            Case 0
                MnuPlug01.DropDownItems.Clear()
                MnuPlug01.Text = ""
                mnuItemTags(menu_index) = ""
                MnuPlug01.Visible = False
            Case 1
                MnuPlug02.DropDownItems.Clear()
                MnuPlug02.Text = ""
                mnuItemTags(menu_index) = ""
                MnuPlug02.Visible = False
            Case 2
                MnuPlug03.DropDownItems.Clear()
                MnuPlug03.Text = ""
                mnuItemTags(menu_index) = ""
                MnuPlug03.Visible = False
            Case 3
                MnuPlug04.DropDownItems.Clear()
                MnuPlug04.Text = ""
                mnuItemTags(menu_index) = ""
                MnuPlug04.Visible = False
            Case 4
                MnuPlug05.DropDownItems.Clear()
                MnuPlug05.Text = ""
                mnuItemTags(menu_index) = ""
                MnuPlug05.Visible = False
            Case 5
                MnuPlug06.DropDownItems.Clear()
                MnuPlug06.Text = ""
                mnuItemTags(menu_index) = ""
                MnuPlug06.Visible = False
            Case 6
                MnuPlug07.DropDownItems.Clear()
                MnuPlug07.Text = ""
                mnuItemTags(menu_index) = ""
                MnuPlug07.Visible = False
            Case 7
                MnuPlug08.DropDownItems.Clear()
                MnuPlug08.Text = ""
                mnuItemTags(menu_index) = ""
                MnuPlug08.Visible = False
            Case 8
                MnuPlug09.DropDownItems.Clear()
                MnuPlug09.Text = ""
                mnuItemTags(menu_index) = ""
                MnuPlug09.Visible = False
            Case 9
                MnuPlug10.DropDownItems.Clear()
                MnuPlug10.Text = ""
                mnuItemTags(menu_index) = ""
                MnuPlug10.Visible = False
            Case 10
                MnuPlug11.DropDownItems.Clear()
                MnuPlug11.Text = ""
                mnuItemTags(menu_index) = ""
                MnuPlug11.Visible = False

        End Select

    End Sub

    ''' <summary>
    ''' Handling DropDownOpened as well as Click means mnuClickName already names this slot's
    ''' plug-in before any of its items can be chosen.
    ''' </summary>
    Private Sub mnuPlug01_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MnuPlug01.Click, MnuPlug01.DropDownOpened
        On Error Resume Next
        mnuClickIndex = 0
        mnuClickName = mnuItemTags(mnuClickIndex)
    End Sub
    Private Sub mnuPlug02_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MnuPlug02.Click, MnuPlug02.DropDownOpened
        On Error Resume Next
        mnuClickIndex = 1
        mnuClickName = mnuItemTags(mnuClickIndex)
    End Sub
    Private Sub mnuPlug03_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MnuPlug03.Click, MnuPlug03.DropDownOpened
        On Error Resume Next
        mnuClickIndex = 2
        mnuClickName = mnuItemTags(mnuClickIndex)
    End Sub
    Private Sub mnuPlug04_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MnuPlug04.Click, MnuPlug04.DropDownOpened
        On Error Resume Next
        mnuClickIndex = 3
        mnuClickName = mnuItemTags(mnuClickIndex)
    End Sub
    Private Sub mnuPlug05_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MnuPlug05.Click, MnuPlug05.DropDownOpened
        On Error Resume Next
        mnuClickIndex = 4
        mnuClickName = mnuItemTags(mnuClickIndex)
    End Sub
    Private Sub mnuPlug06_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MnuPlug06.Click, MnuPlug06.DropDownOpened
        On Error Resume Next
        mnuClickIndex = 5
        mnuClickName = mnuItemTags(mnuClickIndex)
    End Sub
    Private Sub mnuPlug07_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MnuPlug07.Click, MnuPlug07.DropDownOpened
        On Error Resume Next
        mnuClickIndex = 6
        mnuClickName = mnuItemTags(mnuClickIndex)
    End Sub
    Private Sub mnuPlug08_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MnuPlug08.Click, MnuPlug08.DropDownOpened
        On Error Resume Next
        mnuClickIndex = 7
        mnuClickName = mnuItemTags(mnuClickIndex)
    End Sub
    Private Sub mnuPlug09_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MnuPlug09.Click, MnuPlug09.DropDownOpened
        On Error Resume Next
        mnuClickIndex = 8
        mnuClickName = mnuItemTags(mnuClickIndex)
    End Sub
    Private Sub mnuPlug10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MnuPlug10.Click, MnuPlug10.DropDownOpened
        On Error Resume Next
        mnuClickIndex = 9
        mnuClickName = mnuItemTags(mnuClickIndex)
    End Sub
    Private Sub mnuPlug11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MnuPlug11.Click, MnuPlug11.DropDownOpened
        On Error Resume Next
        mnuClickIndex = 10
        mnuClickName = mnuItemTags(mnuClickIndex)
    End Sub
    ''' <summary>
    ''' index is the zero-based slot (0 to 10). Values outside that range do nothing. Each call sets
    ''' the caption and tag and appends one drop-down item wired to MenuSelect, so repeated calls
    ''' for the same slot add items rather than replacing them.
    ''' </summary>
    Public Sub InsertMenuItem(ByVal index As Integer, ByVal pi_name As String, ByVal mName As String, ByVal TagName As String)
        Try


            Select Case index
                Case 0
                    MnuPlug01.Visible = True
                    MnuPlug01.Text = pi_name
                    MnuPlug01.DropDownItems.Add(mName, Nothing, New System.EventHandler(AddressOf MenuSelect))
                    mnuItemTags(index) = TagName
                Case 1
                    MnuPlug02.Visible = True
                    MnuPlug02.Text = pi_name
                    MnuPlug02.DropDownItems.Add(mName, Nothing, New System.EventHandler(AddressOf MenuSelect))
                    mnuItemTags(index) = TagName

                Case 2
                    MnuPlug03.Visible = True
                    MnuPlug03.Text = pi_name
                    MnuPlug03.DropDownItems.Add(mName, Nothing, New System.EventHandler(AddressOf MenuSelect))
                    mnuItemTags(index) = TagName

                Case 3
                    MnuPlug04.Visible = True
                    MnuPlug04.Text = pi_name
                    MnuPlug04.DropDownItems.Add(mName, Nothing, New System.EventHandler(AddressOf MenuSelect))
                    mnuItemTags(index) = TagName
                Case 4
                    MnuPlug05.Visible = True
                    MnuPlug05.Text = pi_name
                    MnuPlug05.DropDownItems.Add(mName, Nothing, New System.EventHandler(AddressOf MenuSelect))
                    mnuItemTags(index) = TagName
                Case 5
                    MnuPlug06.Visible = True
                    MnuPlug06.Text = pi_name
                    MnuPlug06.DropDownItems.Add(mName, Nothing, New System.EventHandler(AddressOf MenuSelect))
                    mnuItemTags(index) = TagName
                Case 6
                    MnuPlug07.Visible = True
                    MnuPlug07.Text = pi_name
                    MnuPlug07.DropDownItems.Add(mName, Nothing, New System.EventHandler(AddressOf MenuSelect))
                    mnuItemTags(index) = TagName
                Case 7
                    MnuPlug08.Visible = True
                    MnuPlug08.Text = pi_name
                    MnuPlug08.DropDownItems.Add(mName, Nothing, New System.EventHandler(AddressOf MenuSelect))
                    mnuItemTags(index) = TagName
                Case 8
                    MnuPlug09.Visible = True
                    MnuPlug09.Text = pi_name
                    MnuPlug09.DropDownItems.Add(mName, Nothing, New System.EventHandler(AddressOf MenuSelect))
                    mnuItemTags(index) = TagName
                Case 9
                    MnuPlug10.Visible = True
                    MnuPlug10.Text = pi_name
                    MnuPlug10.DropDownItems.Add(mName, Nothing, New System.EventHandler(AddressOf MenuSelect))
                    mnuItemTags(index) = TagName

                Case 10
                    MnuPlug11.Visible = True
                    MnuPlug11.Text = pi_name
                    MnuPlug11.DropDownItems.Add(mName, Nothing, New System.EventHandler(AddressOf MenuSelect))
                    mnuItemTags(index) = TagName

            End Select
        Catch ex As Exception
            MsgBox("InsertMenuItem error " & Err.Number.ToString & ", " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Reports the plug-in name recorded when the drop-down opened, together with the chosen item's
    ''' caption, to SC_main. Selections are ignored when the server is on another host.
    ''' </summary>
    Private Sub MenuSelect(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim mnu As ToolStripMenuItem
            mnu = CType(sender, ToolStripMenuItem)
            If bNotLocal Then
                Exit Sub
            End If
            gSC_main.SC_SelectMenu(mnuClickName, mnu.Text)
        Catch ex As Exception
            WriteMonLocal("Error", "Selecting plug-in menu: " & ex.Message)

        End Try

    End Sub

    Private Sub ctxMenuClearLog(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ClearLog_Click()
    End Sub
    ''' <summary>
    ''' Copies the selected rows as "date - info - message" lines ending with CRLF. A message box
    ''' appears if nothing is selected.
    ''' </summary>
    Private Sub ctxMenuCopy(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim sel As ListView.SelectedListViewItemCollection
        Dim i As Integer

        sLogSelectedText = ""
        Try
            sel = ListView.SelectedItems
            If sel.Count > 0 Then
                For i = 0 To sel.Count - 1
                    sLogSelectedText &= sel(i).SubItems(0).Text & " - " & sel(i).SubItems(1).Text & " - " & sel(i).SubItems(2).Text & vbCrLf
                Next
            End If

            If sLogSelectedText = "" Then
                MsgBox("Select something first.")
            Else
                Clipboard.SetDataObject(sLogSelectedText)
                sLogSelectedText = ""
            End If
        Catch ex As Exception
            MsgBox("ctxMenuCopy error " & Err.Number.ToString & ", " & ex.Message)
        End Try


    End Sub
    Private Sub SubMenuSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuSaveAs.Click
        Dim buf As String = ""
        'Exports the bravobex.mdb file to a location/filename specified by the user
        Try

            With SaveFileDialog1
                .AddExtension = True
                .CheckPathExists = True
                .DefaultExt = "mdb"
                .FileName = "BravoBex"
                .Filter = "BravoBex 2.x Database (MDB)|*.mdb"
                .FilterIndex = 0
                .InitialDirectory = gEXEPath & "\config"
                .OverwritePrompt = True
                .Title = "BravoBex Configuration - Save to File..."
                .ValidateNames = True
            End With

            If SaveFileDialog1.ShowDialog() = DialogResult.OK Then
                ' now overwrite the dbfile
                If IO.File.Exists(SaveFileDialog1.FileName) And Mid$(SaveFileDialog1.FileName, Len(SaveFileDialog1.FileName) - 3).ToLower = ".mdb" Then

                    IO.File.Delete(SaveFileDialog1.FileName)
                End If

                buf = gSC_main.SaveAsConfigDB(SaveFileDialog1.FileName)
                MsgBox(buf, MsgBoxStyle.Information, "Save Configuration")
            End If
            ' The status text returned by SaveAsConfigDB is shown as-is. The title refresh sits
            ' inside the Try, so a failure here is swallowed silently.
            Form.ActiveForm.Text = "BravoBex - " & GetINISetting("Settings", "configfile", "")

        Catch ex As Exception

        End Try


    End Sub

    Private Sub SubMenuOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuOpen.Click
        Dim buf As String = ""
        Dim ret As String = ""

        Try
            With OpenFileDialog1
                .AddExtension = True
                .CheckPathExists = True
                .DefaultExt = ".mdb"
                .FileName = "BravoBex"
                .Filter = "BravoBex 2.x Database (MDB)|*.mdb|BravoBex 1.6 Configuration (XML)|*.xml"
                .FilterIndex = 0
                .InitialDirectory = gEXEPath & "\config"
                .Title = "BravoBex Configuration - Database to open..."
                .ValidateNames = True
            End With

            If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
                buf = gSC_main.OpenConfig(OpenFileDialog1.FileName)

                ' OpenConfig signals success only by returning exactly this text. Any other text
                ' is treated as an error message. On success the device page opens in the browser.
                If buf <> "Configuration Loaded Successfully." Then
                    MsgBox("Error loading configuration: " & buf, MsgBoxStyle.Exclamation, "Load Configuration Failed.")
                Else
                    LaunchBrowser("/stat")
                End If

            End If

            ret = GetINISetting("Settings", "configfile", "")
            If ret Is Nothing Then
                Me.Text = "BravoBex"
            Else
                Me.Text = "BravoBex - " & ret
            End If


        Catch ex As Exception

        End Try


    End Sub
    Private Sub SubMenuImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuImport.Click
        Dim ok As DialogResult
        Dim bOK As Boolean
        Dim i As Integer

        ' Import from a database
        With OpenFileDialog1
            .AddExtension = True
            .CheckPathExists = True
            .DefaultExt = ".mdb"
            .FileName = "BravoBex"
            .Filter = "BravoBex 2.x Database (MDB)|*.mdb"
            .FilterIndex = 0
            .InitialDirectory = gEXEPath & "\config"
            .Title = "BravoBex Configuration - Database to Import..."
            .ValidateNames = True
        End With

        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            i = MsgBox("Are you sure?  All devices and events in the file " & vbCrLf & OpenFileDialog1.FileName & vbCrLf & " will be imported into the current system configuration.", MsgBoxStyle.YesNoCancel, "Confirm Database Import")
            ' MsgBox returns a MsgBoxResult; Yes has the same numeric value (6) as
            ' DialogResult.Yes, so this comparison detects the Yes button. No and Cancel leave the
            ' configuration unchanged.
            If i = DialogResult.Yes Then
                bOK = gSC_main.ImportDB(OpenFileDialog1.FileName)
                If bOK = False Then
                    MsgBox("Import failed.  See the BravoBex log for more information.", MsgBoxStyle.Critical, "Database Import")
                End If

            End If

        End If

    End Sub
    Private Sub SubMenuInfraredSignals_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuInfraredSignals.Click
        ' Launch the IR script page
        LaunchBrowser("/irsg")
    End Sub
    ''' <summary>
    ''' In browser-path mode the registered browser is started with "-new" and the full URL.
    ''' Otherwise the URL itself is passed to LaunchApp, so the shell opens it with the default
    ''' handler.
    ''' </summary>
    Private Sub LaunchBrowser(ByVal url As String)
        If gUseIEBrowser Then
            LaunchApp(IEAppPath, "-new " & BuildBaseURL() & url)
        Else
            LaunchApp(BuildBaseURL() & url)
        End If
    End Sub
    Private Function BuildBaseURL() As String
        Dim sHost As String = ""
        Dim sIP As String = ""
        Dim sPort As String = ""

        Try
            sHost = gSC_main.IPHost()
        Catch ex As Exception
            sHost = ""
        End Try

        Try
            sIP = gSC_main.ServerIPBind()
            sPort = ""
            If gSC_main.ServerPort <> 80 Then sPort = ":" & gSC_main.ServerPort
            If sIP = "0.0.0.0" Then
                If String.IsNullOrEmpty(sHost) Or (Not sHost.Contains(".")) Then
                    Return "http://localhost" & sPort
                Else
                    Return "http://" & sHost.Trim & sPort
                End If
            End If

            Return "http://" & sIP & sPort
        Catch ex As Exception
            MsgBox("BuildBaseURL error " & Err.Number.ToString & ", " & ex.Message)
        End Try

        Return "Error"
    End Function
    Private Sub SubMenuDevices_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuDevices.Click
        LaunchBrowser("/stat")

    End Sub
    Private Sub SubMenuEvents_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuEvents.Click
        LaunchBrowser("/tope")
    End Sub
    Private Sub LicensesToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LicensesToolStripMenuItem1.Click
        LaunchBrowser("/hslf")
    End Sub

    Private Sub SubMenuContents_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuContents.Click
        LaunchBrowser("/help")
    End Sub
    Private Sub SubMenuUpdates_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuUpdates.Click
        LaunchBrowser("/updater/updater.aspx")
    End Sub
    Private Sub SubMenuSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuSetup.Click
        LaunchBrowser("/conf")
    End Sub
    Private Sub SubMenuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuExit.Click
        CloseAll()
    End Sub
    ''' <summary>
    ''' Reads the default value of the App Paths registry entry for the browser executable. A
    ''' missing key leaves ieKey as Nothing, the following call throws, and the result is "".
    ''' </summary>
    Public Function IEPath() As String

        Dim ieKey As Microsoft.Win32.RegistryKey
        Dim IEPath1 As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\IEXPLORE.EXE"
        Try
            ieKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(IEPath1, False)
            IEPath = ieKey.GetValue("")

        Catch ex As Exception
            IEPath = ""
        End Try

    End Function


    ''' <summary>
    ''' The pattern gives day, abbreviated month name (from the current culture), four-digit year,
    ''' then 24-hour time with four fractional-second digits. LaunchApp uses it to make thread names
    ''' unique.
    ''' </summary>
    Public Function GTS() As String
        ' Returns the current date/time in a consistent format.  This just makes them easier to write into routines
        Dim ret As String

        ret = Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff")
        GTS = ret

    End Function

    ''' <summary>
    ''' Carries launch arguments to a worker thread. LaunchApp fills the fields before starting the
    ''' thread, so LaunchAppThread sees them complete.
    ''' </summary>
    Public Class clsLaunchApp
        Public file As String
        Public params As String
        Public directory As String

        <MTAThread()> _
            Sub LaunchAppThread()
            Dim p As System.Diagnostics.ProcessStartInfo
            Dim fl As String

            p = New System.Diagnostics.ProcessStartInfo()
            fl = ""

            On Error Resume Next
            fl = file
            ' directory is prefixed only when file contains no "\", "/" or ":". For example,
            ' directory "C:\Tools" and file "x.exe" give "C:\Tools\x.exe", while a full path or a
            ' URL in file is used unchanged.
            If Not String.IsNullOrEmpty(directory) Then
                If InStr(fl, "\") > 0 Or InStr(fl, "/") > 0 Or InStr(fl, ":") > 0 Then
                ElseIf Microsoft.VisualBasic.Right(Trim(directory), 1) = "\" Then
                    fl = directory & file
                Else
                    fl = directory & "\" & file
                End If
            End If
            p.FileName = fl
            If Not String.IsNullOrEmpty(params) Then
                p.Arguments = Me.params
            End If

            ' Errors from Process.Start are absorbed by On Error Resume Next, so a failed launch
            ' is not reported to the caller.
            System.Diagnostics.Process.Start(p)

        End Sub
    End Class
    ''' <summary>
    ''' Starts the program on a separate below-normal-priority thread so the UI never waits on
    ''' Process.Start. The result is always 0 whether or not the launch works.
    ''' </summary>
    Public Function LaunchApp(ByVal file As String, Optional ByVal params As String = "", Optional ByVal directory As String = "") As Integer

        Dim LaunchAppCls As clsLaunchApp

        Try
            LaunchAppCls = New clsLaunchApp()

            Dim t As New System.Threading.Thread(AddressOf LaunchAppCls.LaunchAppThread)

            LaunchAppCls.file = file
            LaunchAppCls.params = params
            LaunchAppCls.directory = directory

            t.Name = "(System)_" & GTS() & "_HS LaunchApp"

            t.Priority = System.Threading.ThreadPriority.BelowNormal
            t.CurrentCulture = System.Threading.Thread.CurrentThread.CurrentCulture
            t.Start()

            ' Do not do a t.Join here, as we do not want to wait for the app to quit.  If we do that, then we must
            ' create and do all functions like this in a separate thread

        Catch ex As Exception
        End Try

        Return 0

    End Function
    ''' <summary>
    ''' Resetting lCharCount together with the rows keeps the size accounting in CheckLogViewSize
    ''' consistent with the now-empty list.
    ''' </summary>
    Private Sub ClearLog_Click()
        ListView.Items.Clear()
        lCharCount = 0
    End Sub

    ''' <summary>
    ''' Only "ah.log" and "bravobex.log" (any case) are accepted as log names, and anything else
    ''' becomes "BravoBex.LOG". The name is cached after the first call, while gLogDir is re-read on
    ''' every call.
    ''' </summary>
    Private Sub WriteLogLocal(ByVal txt As String)
        Dim file_name As String = ""
        Dim f1 As Integer
        Dim fname As String
        Dim bLogDir As Boolean = False

        Dim sAppPath As String

        If Len(gLogName) = 0 Then
            gLogName = Trim(GetINISetting("Settings", "gLogName", "BRAVOBEX.LOG"))
            If (LCase(gLogName) <> "ah.log") And (LCase(gLogName) <> "bravobex.log") Then
                gLogName = "BravoBex.LOG"
            End If
        End If
        ' The setting text is converted implicitly under Option Strict Off, so "True" or "False"
        ' in any case works, while other text throws out of this method. BaseDirectory already
        ' ends with a separator, so "Logs" is appended directly.
        bLogDir = Trim$(GetINISetting("Settings", "gLogDir", "False"))

        If (bLogDir) And (Not IO.Directory.Exists(AppDomain.CurrentDomain.BaseDirectory & "Logs")) Then
            IO.Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "Logs")
        End If

        If bLogDir Then
            file_name = AppDomain.CurrentDomain.BaseDirectory & "Logs\" & gLogName
        Else
            file_name = AppDomain.CurrentDomain.BaseDirectory & gLogName
        End If

        ' FreeFile gives the next unused Visual Basic file number. Print appends the text as
        ' given, so the line ending comes from the caller.
        f1 = FreeFile()

        Try
            FileOpen(f1, file_name, OpenMode.Append, , OpenShare.Shared)

            Print(f1, txt)
            FileClose(f1)

        Catch ex As Exception

            FileClose(f1)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one line to the log file only, not to the list, in the same "~!~" field format the
    ''' list uses. For example "&lt;now&gt; ~!~Error~!~LogEntry error 5, ...". Newlines in msg are
    ''' removed so each message stays on one line.
    ''' </summary>
    Public Sub WriteMonLocal(ByRef mtype As String, ByRef msg As String)
        Dim s As String

        Dim tstr As String = ""
        Dim dontlog As String = ""
        Dim ct As Integer


        s = ""


        On Error Resume Next
        s = msg

        s = Replace(s, vbNewLine, "")

        tstr = Now & " ~!~" & mtype & "~!~" & s & vbCrLf
        WriteLogLocal(tstr)

    End Sub

    ''' <summary>
    ''' Removes whole rows until lCharCount is at or below HSMaxLog. The oldest row is removed from
    ''' the top in top-down order and from the bottom otherwise. For example, with a limit of 30000,
    ''' a total of 30050 and a 120-character oldest row, one removal leaves 29930. If the list
    ''' empties while the total is still too high, indexing throws and the error is logged.
    ''' </summary>
    Public Sub CheckLogViewSize()
        Dim litem As ListViewItem
        Dim ex As Exception

        Try
            If ((ListView.Items.Count > 0) And (HSMaxLog > 0)) Then
                ' check for max size of log window
                Do
                    If lCharCount > HSMaxLog Then
                        litem = New ListViewItem
                        If bTopDown Then
                            litem = ListView.Items(0)
                            lCharCount -= litem.SubItems(0).Text.Length + litem.SubItems(1).Text.Length + litem.SubItems(2).Text.Length
                            ListView.Items.RemoveAt(0)

                        Else
                            litem = ListView.Items(ListView.Items.Count - 1)
                            lCharCount -= litem.SubItems(0).Text.Length + litem.SubItems(1).Text.Length + litem.SubItems(2).Text.Length

                            ListView.Items.RemoveAt(ListView.Items.Count - 1)
                        End If
                    End If

                Loop While lCharCount > HSMaxLog
            End If
        Catch ex
            WriteMonLocal("Error", "LogEntry/Remove: " & ex.Message & " at " & ex.Source)

        End Try

    End Sub


    Public Sub SetHorizontalScroll(ByVal Amt As Integer)
    End Sub
    ''' <summary>
    ''' Colour rules in order of precedence: error makes the whole row red, warning makes it orange,
    ''' updater makes the date green and the other columns orange, otherwise black. The row goes at
    ''' the bottom in top-down mode and at the top otherwise.
    ''' </summary>
    Public Sub AddLogEntry(ByVal bError As Boolean, ByVal bWarn As Boolean, ByVal bUpdater As Boolean, ByVal date_time As String, ByVal info As String, ByVal msg As String)
        Dim litem As ListViewItem

        Try
            litem = New ListViewItem(date_time)
            litem.SubItems.Add(info)
            litem.SubItems.Add(msg)

            If bError Then
                litem.SubItems.Item(0).ForeColor = Color.Red
                litem.SubItems.Item(1).ForeColor = Color.Red
                litem.SubItems.Item(2).ForeColor = Color.Red
            ElseIf bWarn Then
                litem.SubItems.Item(0).ForeColor = Color.Orange
                litem.SubItems.Item(1).ForeColor = Color.Orange
                litem.SubItems.Item(2).ForeColor = Color.Orange
            ElseIf bUpdater Then
                litem.SubItems.Item(0).ForeColor = Color.Green
                litem.SubItems.Item(1).ForeColor = Color.Orange
                litem.SubItems.Item(2).ForeColor = Color.Orange
            Else
                litem.SubItems.Item(0).ForeColor = Color.Black
                litem.SubItems.Item(1).ForeColor = Color.Black
                litem.SubItems.Item(2).ForeColor = Color.Black
            End If

            If bTopDown Then
                ListView.Items.Add(litem)
            Else
                ListView.Items.Insert(0, litem)
            End If
        Catch ex As Exception
            WriteMonLocal("Error", "LogEntry Add/Insert: " & ex.Message)

        End Try

    End Sub

    Public Sub BottomOut()
        ListView.EnsureVisible(ListView.Items.Count - 1)
    End Sub


    Private channel As GenuineTcpChannel


    ''' <summary>
    ''' Creates and registers the TCP channel, publishes this form as "RemoteReceiver.rem" so the
    ''' service can call it back, then gets a proxy to the service's admin object on port 8739 and
    ''' calls Connect. Log size and browser options are copied only after Connect succeeds. Any
    ''' failure in that sequence shows a message and returns False.
    ''' </summary>
    Public Function ConnectToService() As Boolean

        'Setting the needed MaxContentSize parameter
        Dim channelProperties As IDictionary = New Hashtable()
        ' Channel options passed to GenuineTcpChannel. The library reads MaxContentSize and
        ' MaxTimeSpanToReconnect under these exact key names.
        channelProperties("MaxContentSize") = 500000
        channelProperties("MaxTimeSpanToReconnect") = 5000

        Try
            'Handling channel's global events
            AddHandler GenuineGlobalEventProvider.GenuineChannelsGlobalEvent, AddressOf GenuineChannelsEventHandler

            'Creating the GenuineTcpChannel instance.
            channel = New GenuineTcpChannel(channelProperties, Nothing, Nothing)

        Catch ex As Exception
            MsgBox("Error initializing remoting: " & ex.Message)
        End Try

        Try
            ' Registering the channel
            Runtime.Remoting.Channels.ChannelServices.RegisterChannel(channel, False)

            ' Registering myself
            Runtime.Remoting.RemotingServices.Marshal(Me, "RemoteReceiver.rem")

            ' Obtaining SC_main
            gSC_main = CType(Activator.GetObject(GetType(SC_main), "gtcp://127.0.0.1:8739/admin_server.rem"), SC_main)

            ' Connecting to SC_main
            gSC_main.Connect()

            HSMaxLog = gSC_main.MemLogSize
            gLaunchWebStartup = gSC_main.HSLaunchWebStartup
            gUseIEBrowser = gSC_main.HSUseIEBrowser

        Catch ex As Exception
            UpdateStatusBar("Service not available: " & ex.Message)
            MsgBox("Unable to connect to server: " & ex.Message)
            Return False
        End Try

        UpdateStatusBar("Connected to the BravoBex service")
        Return True


    End Function

    Private Sub DisconnectNow()

    End Sub

    ''' <summary>
    ''' Registered as the global GenuineChannels event handler in ConnectToService. It only turns
    ''' HostInformation into text, using "&lt;unknown&gt;" when none is present.
    ''' </summary>
    Public Shared Sub GenuineChannelsEventHandler(ByVal sender As Object, ByVal e As GenuineEventArgs)

        ' Converts HostInformation to string value
        Dim hi As String = ""
        If e.HostInformation Is Nothing Then
            hi = "<unknown>"
        Else
            hi = e.HostInformation.ToString
        End If

        If e.EventType = GenuineEventType.GeneralConnectionReestablishing Then

        End If
    End Sub


    ''' <summary>
    ''' Returns the ServiceControllerStatus name, such as "Running", "Stopped" or "StartPending", or
    ''' "" when the service is not installed. Callers lowercase it before comparing. Each call
    ''' rescans all services through GetServiceRef.
    ''' </summary>
    Private Function ServiceStatus() As String
        Dim ss As ServiceController
        Dim ret As String

        GetServiceRef()
        ss = myService

        If ss Is Nothing Then
            ret = ""
        Else
            ret = ss.Status.ToString
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Installation is detected only by finding the service name among the installed services.
    ''' </summary>
    Private Function ServiceInstalled() As Boolean
        GetServiceRef()
        If myService Is Nothing Then
            Return False
        End If
        Return True

    End Function


    ''' <summary>
    ''' Runs every second on the UI thread. Each flag is cleared before its steps run, so
    ''' they happen once per menu command.
    ''' </summary>
    Private Sub ServiceTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles ServiceTimer.Elapsed
        Dim ss As String
        Dim ct As Integer

        ' ServiceStatus is called again on the next line, so the service list is scanned twice per
        ' tick.
        StatusBarPanel1.Text = "Service: " & ServiceStatus()

        ss = ServiceStatus.ToLower
        If DisconnectWhenStopped = True And ss = "stopped" Then
            DisconnectWhenStopped = False
            UpdateStatusBar("Stopping the service...")

            MenuFile.Enabled = True
            MenuView.Enabled = False
            MenuEdit.Enabled = False
            MenuTools.Enabled = False
            SubMenuExit.Enabled = True
            MenuService.Enabled = False
            MenuHelp.Enabled = False
            SubMenuOpen.Enabled = False
            SubMenuImport.Enabled = False
            SubMenuSaveAs.Enabled = False

            ' Waits up to 60 seconds (ct grows by 100 per 100 ms pass) for the proxy to report
            ' IsShutdown, pumping messages so the UI stays responsive. ct starts at 0 on each
            ' tick.
            Do
                Application.DoEvents()
                System.Threading.Thread.Sleep(100)
                ct += 100
            Loop Until (gSC_main.IsShutdown OrElse ct > 60000)

            DisconnectNow()
            UpdateStatusBar("Task completed")
        End If

        If ConnectWhenRunning = True And ss = "running" Then
            ConnectWhenRunning = False
            UpdateStatusBar("Starting the service...")
            ConnectToService()
            ' A reconnect may reach a server reporting a different host name, so bNotLocal is
            ' worked out again before the menus are re-enabled.
            If Trim$(gThisHost) <> Trim$(gSC_main.GetServerHost()) Then
                bNotLocal = True
            Else
                bNotLocal = False
            End If

            MenuFile.Enabled = True
            MenuView.Enabled = True
            MenuEdit.Enabled = True
            MenuTools.Enabled = True
            SubMenuExit.Enabled = True
            MenuService.Enabled = True
            MenuHelp.Enabled = True
            SubMenuOpen.Enabled = True
            SubMenuImport.Enabled = True
            SubMenuSaveAs.Enabled = True
            UpdateStatusBar("Task completed")
        End If

    End Sub
    ''' <summary>
    ''' Matches the service name "bravobexservice" in any case. myService is Nothing when no such
    ''' service exists.
    ''' </summary>
    Private Sub GetServiceRef()
        ' The lookup runs on every call, so services installed or removed since the last check are
        ' picked up.
        Dim sc As ServiceController
        Dim myServices() As ServiceController
        Dim i As Integer

        myServices = ServiceController.GetServices()
        For Each sc In myServices
            myService = sc
            If myService.ServiceName.ToLower = "bravobexservice" Then
                Exit Sub
            End If
        Next
        myService = Nothing
    End Sub

    Private Sub SubMenuStartService_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuStartService.Click

        GetServiceRef()
        ' Only a stopped service is started. ConnectWhenRunning is set only after Start succeeds,
        ' and the timer then reconnects once the status reaches Running.
        If myService.Status = ServiceControllerStatus.Stopped Then
            Try
                myService.Start()
                ConnectWhenRunning = True
            Catch ex As Exception
                MsgBox("Error stopping service, is it installed? " & ex.Message)
            End Try
        End If
    End Sub

    Private Sub SubMenuStopService_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuStopService.Click
        GetServiceRef()

        ' Only a running service is stopped. DisconnectWhenStopped lets the timer react once the
        ' status reaches Stopped.
        If myService.Status = ServiceControllerStatus.Running Then
            Try
                myService.Stop()
                DisconnectWhenStopped = True
            Catch ex As Exception
                MsgBox("Error stopping the service: " & ex.Message)
            End Try
        End If
    End Sub

    Private Sub SubMenuRestartService_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuRestartService.Click
        Dim dt As Date = Now

        GetServiceRef()
        If myService.Status = ServiceControllerStatus.Running Then
            Try
                SubMenuStopService_Click(sender, e)
                ' Pumps messages for up to 60 seconds while waiting for Stopped, then calls the
                ' start handler. Otherwise a timeout message is shown and the service is left
                ' stopped.
                While myService.Status <> ServiceControllerStatus.Stopped And Now < dt.AddSeconds(60)
                    Application.DoEvents()
                End While

                If myService.Status = ServiceControllerStatus.Stopped Then
                    SubMenuStartService_Click(sender, e)
                Else
                    MsgBox("Error restarting the service: Timeout")
                End If

            Catch ex As Exception
                MsgBox("Error restarting the service: " & ex.Message)
            End Try
        End If
    End Sub

    Private Sub SubMenuInstallService_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuInstallService.Click
        Dim a As MsgBoxResult
        Dim p As String
        Dim i As Integer

        a = MsgBox("Running as a service is for advanced users. Voice recognition and many plug-ins will not work properly when running as a service. It is recommended that you run BravoBex as an application. Press Cancel to exit and not install the service, press OK to install the service.", MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical Or MsgBoxStyle.Question)
        If a = MsgBoxResult.Cancel Then Exit Sub

        p = ""
        p = AppDomain.CurrentDomain.BaseDirectory
        ' Removes the trailing separator from BaseDirectory. For example "C:\App\" has its last
        ' "\" at position 7, so Mid(p, 1, 6) gives "C:\App".
        i = InStrRev(p, "\")
        p = Mid(p, 1, i - 1)

        If ServiceInstalled() Then
            a = MsgBox("This command will remove BravoBex as a service and BravoBex will run as a standard application", MsgBoxStyle.OkCancel Or MsgBoxStyle.Information, "Install/Remove BravoBex Service")
            If a = MsgBoxResult.Ok Then

                If IO.File.Exists(p & "\installutil.exe") And IO.File.Exists(p & "\BravoBexService.exe") Then
                    If ServiceStatus.ToLower = "running" Then
                        MsgBox("You must stop the service before it can be removed", MsgBoxStyle.Exclamation, "BravoBex")
                        Exit Sub
                    End If
                    ' installutil runs with /u to uninstall each service executable. Both launches
                    ' are asynchronous through LaunchApp, so the message below appears without
                    ' waiting for them to finish.
                    LaunchApp(p & "\installutil.exe", "/u """ & p & "\BravoBexService.exe""")
                    LaunchApp(p & "\installutil.exe", "/u """ & p & "\HS2SentryService.exe""")
                    MsgBox("The service has been uninstalled. You need to exit and restart BravoBex before running as an application.", MsgBoxStyle.OkOnly, "BravoBex")
                    ' The Service menu is disabled because the new service state only takes effect
                    ' after the application restarts.
                    MenuService.Enabled = False
                Else
                    MsgBox("The service was unable to be uninstalled.  A required file is missing or inaccessible.", MsgBoxStyle.OkOnly, "BravoBex")
                End If
            End If
        Else
            a = MsgBox("This command will install BravoBex as a service and BravoBex will run whenever the computer starts", MsgBoxStyle.OkCancel Or MsgBoxStyle.Information, "Install/Remove BravoBex Service")
            If a = MsgBoxResult.Ok Then
                If IO.File.Exists(p & "\installutil.exe") And IO.File.Exists(p & "\BravoBexService.exe") Then
                    LaunchApp(p & "\installutil.exe", """" & p & "\BravoBexService.exe""")
                    LaunchApp(p & "\installutil.exe", """" & p & "\HS2SentryService.exe""")
                    MsgBox("The service has been installed. You need to exit and restart BravoBex before you can start the service.", MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "BravoBex")
                    MenuService.Enabled = False
                Else
                    MsgBox("The service was unable to be installed.  A required file is missing or inaccessible.", MsgBoxStyle.OkOnly, "BravoBex")
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Only PlatformID.Win32NT gives True. Platform values not listed here fall through and return
    ''' the default False.
    ''' </summary>
    Public Function IsNT() As Boolean
        Dim osinfo As System.OperatingSystem = _
            System.Environment.OSVersion
        Select Case osinfo.Platform
            Case System.PlatformID.Win32NT
                Return True
            Case System.PlatformID.Win32S
                Return False
            Case System.PlatformID.Win32Windows
                Return False
            Case System.PlatformID.WinCE
                Return False
        End Select
    End Function

    'Server methods that are called by the bravobex service are coded here, so that
    'the bravobex service can still call all the functions used by IAdminMessageReceiver
    'for other UI


    Public Sub LogMessage(ByVal msg As String) Implements IAdminMessageReceiver.LogMessage
        ' Remote log calls join the same queue as local SC_main events, so both appear in arrival
        ' order when logtimer drains it.
        gSC_main_LogEntry(msg)
    End Sub

    Public Sub AddPluginMenu1(ByVal pi_name As String, ByVal mName As String) Implements IAdminMessageReceiver.AddPluginMenu

        If Me.InvokeRequired = True Then
            ' The delegate points to AddPluginMenu, which checks InvokeRequired again. On the UI
            ' thread that check is False, so AddPluginMenuLocal runs directly.
            Dim d As New AddPluginMenuDelegate(AddressOf AddPluginMenu)
            Me.Invoke(d, New Object() {pi_name, mName})
        Else

            AddPluginMenu(pi_name, mName)

        End If

    End Sub

    Public Sub AddPluginMenuEx1(ByVal pi_name As String, ByVal mName As String, ByVal disp_string As String) Implements IAdminMessageReceiver.AddPluginMenuEx

        If Me.InvokeRequired = True Then
            Dim d As New AddPluginMenuExDelegate(AddressOf AddPluginMenuEx)
            Me.Invoke(d, New Object() {pi_name, mName, disp_string})
        Else

            AddPluginMenuEx(pi_name, mName, disp_string)

        End If
    End Sub

    ''' <summary>
    ''' The receiver members below forward to the same handlers that local SC_main events use, so
    ''' both modes share the same marshalling and behaviour.
    ''' </summary>
    Sub ClearLog() Implements IAdminMessageReceiver.ClearLog
        gsc_main_ClearLog()

    End Sub
    Sub ConfigChanged() Implements IAdminMessageReceiver.ConfigChanged
        gsc_main_ConfigChanged()

    End Sub
    Sub ConfigFileChanged() Implements IAdminMessageReceiver.ConfigFileChanged
        gsc_main_ConfigFileChanged()

    End Sub


    Public Sub RemoveAllPluginMenus1(ByVal pi_name As String) Implements IAdminMessageReceiver.RemoveAllPluginMenus
        RemoveAllPluginMenus(pi_name)
    End Sub


    Public Function GetINISetting(ByVal section As String, ByVal key As String, ByVal default_val As String, Optional ByVal FileName As String = "") As String
        Dim Value As String
        Value = GetSettingWithFile("", section, key, default_val, FileName)
        Return Value
    End Function
    ''' <summary>
    ''' loc_Renamed is not used. The file is settings.ini, or FileName, under gEXEPath\config. An
    ''' empty stored value reads as the default, so a key saved as "" cannot be told apart from a
    ''' missing key.
    ''' </summary>
    Public Function GetSettingWithFile(ByVal loc_Renamed As String, ByVal section As String, ByVal key As String, ByVal default_Renamed As String, ByVal FileName As String) As String
        Dim Value As String
        Dim SettingLine As String = ""
        Dim ini As CiniFile

        'This function returns a string read from a specific ini file if found,
        'or a user specified default value if not found.

        ini = New CiniFile
        If FileName <> "" Then
            ini.INIFile = gEXEPath & "\config\" & FileName
        Else
            ini.INIFile = gEXEPath & "\config\settings.ini"
        End If

        SettingLine = ini.GetFile(section, key)
        If SettingLine = "" Then
            SettingLine = default_Renamed
        End If

        GetSettingWithFile = SettingLine
    End Function

    Public Sub SaveINISetting(ByVal section As String, ByVal key As String, ByRef Value As Object, Optional ByVal FileName As String = "")

        SaveSettingWithFile("", section, key, Value, FileName)

    End Sub
    ''' <summary>
    ''' Value is converted to text implicitly under Option Strict Off. Any failure, including a
    ''' failed write, is swallowed by On Error Resume Next.
    ''' </summary>
    Public Sub SaveSettingWithFile(ByVal loc_Renamed As String, ByVal section As String, ByVal key As String, ByVal Value As Object, ByVal FileName As String)
        Dim SettingLine As String = ""
        Dim ini As CiniFile
        Dim sval As String = ""

        ini = New CiniFile
        On Error Resume Next

        sval = Value

        If FileName <> "" Then
            ini.INIFile = gEXEPath & "\config\" & FileName
        Else
            ini.INIFile = gEXEPath & "\config\settings.ini"
        End If
        ini.WriteFile(section, key, sval)


    End Sub


    Private Sub SubMenuAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuAbout.Click
        Dim dAbout As New About

        Try
            ' The license ID and password are read from SC_main and passed to the About dialog.
            ' Errors, such as gSC_main being Nothing, are ignored and no dialog appears.
            dAbout.ShowAbout(gSC_main.gLicenseID, gSC_main.gPassword)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub KillSentry()
        Dim i As Integer, n As Long
        Dim thistime As System.TimeSpan
        Dim sc As ServiceController
        Dim myServices() As ServiceController
        Dim ss As String
        Dim ex As Exception

        thistime = New TimeSpan()

        Dim s() As Process
        s = Process.GetProcesses()

        ' Kills the first HS2SENTRY process found and stops there. Only when none is found does it
        ' look for the "bravobex 2 sentry" service to stop.
        If UBound(s) > 0 Then
            For i = 0 To UBound(s)
                Try
                    If s(i).ProcessName.Trim.ToUpper = "HS2SENTRY" Then
                        s(i).Kill()
                        Exit Sub
                    End If
                Catch ex
                End Try
            Next
        End If

        'if additional code is ever needed to check for the sentry running as a service, it would go here

        'This will stop the BravoBex 2 Sentry service
        Try
            myServices = ServiceController.GetServices
            For Each sc In myServices
                ss = sc.ServiceName.ToLower
                If sc.ServiceName.ToLower = "bravobex 2 sentry" Then

                    sc.Stop()
                    Exit Sub
                End If
            Next

        Catch ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns True at the second process with this name, since the calling instance always
    ''' accounts for one. ProcessName excludes the ".exe" extension, and the comparison ignores case
    ''' and surrounding spaces.
    ''' </summary>
    Public Function IsBravoBexRunning() As Boolean
        Dim i As Integer, n As Long, hs As Integer
        Dim thistime As System.TimeSpan
        Dim s() As Process
        thistime = New TimeSpan()

        s = Process.GetProcesses()

        If UBound(s) > 0 Then

            For i = 0 To UBound(s)
                Try
                    If s(i).ProcessName.Trim.ToUpper = "BRAVOBEX" Then
                        hs = hs + 1
                        If hs = 2 Then
                            Return True
                        End If

                    End If
                Catch ex As Exception
                End Try
            Next
        End If

        Return False

    End Function

    ''' <summary>
    ''' Unlike IsBravoBexRunning, the first match is enough, since the console itself never has the
    ''' service's process name.
    ''' </summary>
    Public Function IsBravoBexRunningAsAService() As Boolean
        'returns true if bravobex is running as a service
        'For compatibility with vista
        Dim i As Integer, n As Long, hs As Integer
        Dim thistime As System.TimeSpan
        Dim s() As Process
        thistime = New TimeSpan()

        s = Process.GetProcesses()

        If UBound(s) > 0 Then

            For i = 0 To UBound(s)
                Try
                    ' The console is not the service process, so a single match of the service
                    ' executable's process name means the service is running.
                    If s(i).ProcessName.Trim.ToUpper = "BRAVOBEXSERVICE" Then
                        hs = hs + 1
                        If hs = 1 Then
                            Return True
                        End If

                    End If
                Catch ex As Exception
                End Try
            Next
        End If

        Return False

    End Function

    ''' <summary>
    ''' WM_QUERYENDSESSION is the Windows message sent when the session is ending. The shared flag
    ''' tells HS_main_Closing that this close comes from the system.
    ''' </summary>
    Private Shared WM_QUERYENDSESSION As Integer = &H11
    Private Shared systemShutdown As Boolean = False

    ''' <summary>
    ''' Records the end-session query, then passes every message on so that default handling,
    ''' including the reply to the query, still happens.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        If m.Msg = WM_QUERYENDSESSION Then 'The system is trying to shutdown
            systemShutdown = True
        End If
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' A close caused by session end is allowed without CloseAll. Otherwise gXcloses decides
    ''' between a full shutdown and cancelling the close and minimizing. The shutdown flag is
    ''' cleared so a later close is judged normally.
    ''' </summary>
    Private Sub HS_main_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        If systemShutdown Then

            systemShutdown = False
            e.Cancel = False
        Else

            'FIGURE OUT IF WE NEED TO *REALLY* CLOSE
            If gXcloses Then
                CloseAll()
            Else
                e.Cancel = True
                Me.WindowState = FormWindowState.Minimized

            End If
        End If

    End Sub

    Public Sub gSC_main_StartShutdown() Handles gSC_main.StartShutdown
        If Me.InvokeRequired = True Then
            Me.Invoke(New gSC_main_StartShutdownDelegate(AddressOf gSC_main_StartShutdownLocal), New Object() {})
        Else

            gSC_main_StartShutdownLocal()

        End If

    End Sub
    Public Delegate Sub gSC_main_StartShutdownDelegate()
    ''' <summary>
    ''' Invoke waits for this method to return, so CloseAll runs on its own thread. The
    ''' StartShutdown event can then return before CloseAll begins waiting for the shutdown flag.
    ''' </summary>
    Public Sub gSC_main_StartShutdownLocal()
        bShuttingDown = True
        Dim bmT As New Threading.Thread(AddressOf CloseAllThreadProc)
        bmT.Name = "CloseAll"
        bmT.Start()
    End Sub
    Private Sub CloseAllThreadProc()
        CloseAll()
    End Sub

    Private Sub SubMenuMinimizeToSystemTray_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuMinimizeToSystemTray.Click

        ' Each toggle is saved immediately. ShowDropDown reopens the Edit menu after the click
        ' closed it, so several options can be changed in one go.
        gMinimizeToSystemTray = Not (gMinimizeToSystemTray)
        SubMenuMinimizeToSystemTray.Checked = gMinimizeToSystemTray

        SaveINISetting("Settings", "gMinimizeToSystemTray", gMinimizeToSystemTray.ToString)

        MenuEdit.ShowDropDown()

    End Sub

    Private Sub SubMenuStartMinimized_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuStartMinimized.Click
        gStartMinimized = Not (gStartMinimized)
        SubMenuStartMinimized.Checked = gStartMinimized
        SaveINISetting("Settings", "gStartMinimized", gStartMinimized.ToString)

        MenuEdit.ShowDropDown()

    End Sub
    Private Sub SubMenuSystemInformation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuSystemInformation.Click
        LaunchBrowser("/abhs")
    End Sub
    Private Sub SubMenuScripts_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuScripts.Click
        ' The scripts folder is passed as Explorer's argument with no directory, so LaunchApp uses
        ' "Explorer.exe" unchanged.
        LaunchApp("Explorer.exe", gEXEPath & "\scripts")
    End Sub

    Private Sub SubMenuRestart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuRestart.Click
        ' The relaunch helper starts asynchronously through LaunchApp, and then this instance
        ' shuts down through CloseAll.
        LaunchApp(gEXEPath & "\LaunchHS.exe")
        CloseAll()
    End Sub

    ''' <summary>
    ''' Drains every queued entry on each tick, in order, and refreshes the list once if anything
    ''' was added. Dequeue returns Object, which is converted to String implicitly under Option
    ''' Strict Off.
    ''' </summary>
    Private Sub logtimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles logtimer.Tick
        Dim s As String = ""
        Dim bDataLogged As Boolean = False

        Try

            Do While LogQ.Count > 0
                s = LogQ.Dequeue()
                LocalLogEntry(s)
                bDataLogged = True
            Loop

            If bDataLogged Then
                Try
                    ListView.Refresh()
                Catch ex As Exception

                End Try

            End If

        Catch ex As Exception


        End Try

    End Sub


    Public Delegate Sub StartUpCompletedDelegate()
    Public Sub gSC_main_StartUpComplete() Handles gSC_main.StartUpComplete
        ' Invoke is used without an InvokeRequired check. From the UI thread Control.Invoke runs
        ' the delegate directly; from another thread it waits until StartupCompleted finishes on
        ' the UI thread.
        Me.Invoke(New StartUpCompletedDelegate(AddressOf StartupCompleted))
    End Sub


    ''' <summary>
    ''' Reads the whole file as binary into a string of the same length. For example a 10-byte file
    ''' fills Space(10). It returns "" when the file is missing or unreadable (FileLen sets Err) or
    ''' empty. A relative name is resolved against the current directory.
    ''' </summary>
    Public Function GetFile(ByVal fname As String) As String
        Dim f1 As Integer, temp_setting As String, max As Integer
        Dim ln As Long

        temp_setting = ""

        On Error Resume Next

        max = FileLen(fname)

        If Err.Number Then
            Return ""
        End If

        If max = 0 Then
            Return ""
        End If

        f1 = FreeFile()
        FileOpen(f1, fname, OpenMode.Binary, OpenAccess.Read, )

        max = LOF(f1)

        temp_setting = Space(max)

        FileGet(f1, temp_setting, , False) 'False = no padding

        FileClose(f1)

        Return temp_setting

    End Function

    Private Sub XClosesBravoBexToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuXCloses.Click
        gXcloses = Not (gXcloses)
        SubMenuXCloses.Checked = gXcloses
        SaveINISetting("Settings", "gXcloses", gXcloses.ToString)

        MenuEdit.ShowDropDown()

    End Sub
    Private Sub SubMenuStartPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuStartPage.Click
        LaunchBrowser("/start/start.aspx")
    End Sub


    Private Sub MenuView_DropDownOpening(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuView.DropDownOpening
        ' Checked each time the View menu opens, so the item follows the start page file appearing
        ' or being removed.
        If IO.File.Exists(gEXEPath & "\html\start\start.aspx") Then
            SubMenuStartPage.Enabled = True
        Else
            SubMenuStartPage.Enabled = False
        End If

    End Sub

    Private Sub SubMenuDisableSplashScreen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuDisableSplashScreen.Click
        SubMenuDisableSplashScreen.Checked = Not SubMenuDisableSplashScreen.Checked
        ' The saved value only matters at the next Load, which decides whether to show the splash
        ' screen.
        SaveINISetting("Settings", "DisableSplash", SubMenuDisableSplashScreen.Checked.ToString)
    End Sub

    Private Sub UpgradeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UpgradeToolStripMenuItem.Click
        LaunchApp("http://www.bravobex.example/upgradebasic.htm")
    End Sub

    Private Sub ContentsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContentsToolStripMenuItem.Click
        ' Opens the compiled help file at the given topic path. The file name is relative, so it
        ' resolves against the current directory.
        Help.ShowHelp(Me, "BravoBex.chm", HelpNavigator.Topic, "AboutBravoBex/Welcome.htm")
    End Sub

    Public Delegate Sub LogMessageDelegate(ByVal msg As String)
    Public Delegate Sub ShowNotificationDelegate(ByVal sTitle As String, ByVal sMsg As String)

End Class
