Imports System.ComponentModel
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.ServiceProcess
Imports System.Threading
Imports System.Windows.Forms
Imports Belikov.GenuineChannels.GenuineTcp
Imports Scheduler

''' <summary>
''' The program as the Windows service BravoBexService: on start it runs the core in the program's
''' folder, on a thread with a message loop as the console does, and publishes it on port 8739 as
''' admin_server.rem, where the console's service mode reaches it; on stop it shuts the core down.
''' The core runs in an application domain of its own, unloaded at stop: that ends the threads
''' plug-ins leave running (the iTunes plug-in's worker never ends), so the process ends.
''' </summary>
Public Class BravoBexService
    Inherits ServiceBase

    Private Shared core As SC_main
    Private Shared channel As GenuineTcpChannel
    Private domain As AppDomain

    Public Sub New()
        ServiceName = "BravoBexService"
    End Sub

    Shared Sub Main()
        ServiceBase.Run(New BravoBexService)
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        domain = AppDomain.CreateDomain("BravoBex", Nothing, AppDomain.CurrentDomain.SetupInformation)
        domain.DoCallBack(AddressOf StartCore)
    End Sub

    Protected Overrides Sub OnStop()
        domain.DoCallBack(AddressOf StopCore)
        AppDomain.Unload(domain)
    End Sub

    Private Shared Sub StartCore()
        Dim ready As New ManualResetEvent(False)
        Dim ui As New Thread(Sub()
                                 core = New SC_main
                                 core.SetPath(IO.Path.GetDirectoryName(GetType(BravoBexService).Assembly.Location))
                                 core.SetEXEVersion(GetType(BravoBexService).Assembly.GetName.Version.ToString)
                                 core.Init()
                                 ready.Set()
                                 Application.Run()
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        ready.WaitOne()

        ' A console hands the core its event handlers, which needs the full type filter level.
        channel = New GenuineTcpChannel(New Hashtable From {{"port", 8739}}, Nothing, New BinaryServerFormatterSinkProvider With {.TypeFilterLevel = Runtime.Serialization.Formatters.TypeFilterLevel.Full})
        ChannelServices.RegisterChannel(channel, False)
        RemotingServices.Marshal(core, "admin_server.rem")
    End Sub

    Private Shared Sub StopCore()
        RemotingServices.Disconnect(core)
        ChannelServices.UnregisterChannel(channel)
        core.RunOnUI(Function()
                         core.ShutDown()
                         Application.ExitThread()
                         Return Nothing
                     End Function)
    End Sub
End Class

''' <summary>
''' What installutil runs to install (or, with /u, remove) the service.
''' </summary>
<RunInstaller(True)> Public Class BravoBexServiceInstaller
    Inherits Configuration.Install.Installer

    Public Sub New()
        Installers.Add(New ServiceProcessInstaller With {.Account = ServiceAccount.LocalSystem})
        Installers.Add(New ServiceInstaller With {.ServiceName = "BravoBexService", .StartType = ServiceStartMode.Automatic})
    End Sub
End Class
