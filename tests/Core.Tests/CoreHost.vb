Imports System.Threading
Imports System.Windows.Forms
Imports Scheduler

''' <summary>
''' Starts the core the way the program does, on a UI thread that pumps messages, in this test's
''' folder with a settings.ini and configuration file the test writes. Collects the core's log and
''' what is written to the console (the device stand-ins write there).
''' </summary>
Public Class CoreHost
    Implements IDisposable

    Public Core As New SC_main
    Public ReadOnly Log As New List(Of String)
    Private ReadOnly Out As New IO.StringWriter
    Private ReadOnly OldOut As IO.TextWriter = Console.Out
    Private ui As Thread

    Public Shared ReadOnly Dir As String = IO.Path.GetDirectoryName(GetType(CoreHost).Assembly.Location)
    Public Const Port As Integer = 8790

    ''' <summary>
    ''' plugins are [Plugins] lines such as "HSPI_CM15AUSB.dll=X10,1"; devices are addresses. The
    ''' program's html folder is copied from the build's app\html; the web user has rights.
    ''' </summary>
    Public Sub New(ByVal plugins() As String, ByVal ParamArray devices() As String)
        Me.New(plugins, New String() {"gWebUserRights=2"}, devices)
    End Sub

    Public Sub New(ByVal plugins() As String, ByVal settings() As String, ByVal devices() As String)
        Dim config As New ConfigData
        config.Events.Add(New EventClass With {.evref = 1, .name = "Porch light"})
        config.Events.Add(New EventClass With {.evref = 2, .name = "Sprinklers"})
        For i As Integer = 0 To devices.Length - 1
            config.Devices.Add(New DeviceClass With {.ref = i + 1, .hc = devices(i).Substring(0, 1), .dc = devices(i).Substring(1)})
        Next
        IO.Directory.CreateDirectory(Dir & "/config")
        config.Save(Dir & "/config/Test.xml")
        IO.File.WriteAllLines(Dir & "/config/settings.ini", New String() {"[Settings]", "configfile=Test.xml", "gWebSvrPort=" & Port}.Concat(settings).Concat({"[Plugins]"}).Concat(plugins).ToArray)
        CopyFolder(IO.Path.Combine(Dir, "../../../../app/html"), IO.Path.Combine(Dir, "html"))

        Console.SetOut(Out)
        Dim ready As New ManualResetEvent(False)
        ui = New Thread(Sub()
                            AddHandler Core.LogEntry, Sub(e)
                                                          SyncLock Log
                                                              Log.Add(e)
                                                          End SyncLock
                                                      End Sub
                            Core.SetPath(Dir)
                            Core.Init()
                            ready.Set()
                            Application.Run()
                        End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        ready.WaitOne()
    End Sub

    Private Shared Sub CopyFolder(ByVal source As String, ByVal dest As String)
        IO.Directory.CreateDirectory(dest)
        For Each f As String In IO.Directory.GetFiles(source)
            Dim target As String = IO.Path.Combine(dest, IO.Path.GetFileName(f))
            If IO.File.GetLastWriteTime(f) > IO.File.GetLastWriteTime(target) Then IO.File.Copy(f, target, True)
        Next
        For Each d As String In IO.Directory.GetDirectories(source)
            CopyFolder(d, IO.Path.Combine(dest, IO.Path.GetFileName(d)))
        Next
    End Sub

    ''' <summary>
    ''' Polls until the condition holds; fails after twenty seconds.
    ''' </summary>
    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim limit As Date = Now.AddSeconds(20)
        Do Until condition()
            If Now > limit Then Throw New TimeoutException("condition not met")
            Thread.Sleep(50)
        Loop
    End Sub

    Public ReadOnly Property Written() As String
        Get
            Return Out.ToString
        End Get
    End Property

    Public Function Logged(ByVal text As String) As Boolean
        SyncLock Log
            Return Log.Any(Function(l) l.Contains(text))
        End SyncLock
    End Function

    Public Function [Call](ByVal plugin As String, ByVal member As String, ByVal ParamArray args() As Object) As Object
        Return Core.CallPlugin(plugin, member, args)
    End Function

    ''' <summary>
    ''' The core's devices that the plug-in iface owns.
    ''' </summary>
    Public Function Devices(ByVal iface As String) As List(Of DeviceClass)
        Dim found As New List(Of DeviceClass)
        Dim e As DeviceEnumerator = Core.hs.GetDeviceEnumerator
        Do While Not e.Finished
            Dim dv As DeviceClass = e.GetNext
            If dv.interface = iface Then found.Add(dv)
        Loop
        Return found
    End Function

    ''' <summary>
    ''' A value of the ini file config\file that a plug-in writes (a name in any case, as the core's).
    ''' </summary>
    Public Shared Function Setting(ByVal file As String, ByVal section As String, ByVal key As String) As String
        file = If(IO.Directory.GetFiles(IO.Path.Combine(Dir, "config")).FirstOrDefault(Function(f) String.Compare(IO.Path.GetFileName(f), file, True) = 0), file)
        Return New CiniFile With {.INIFile = IO.Path.Combine(Dir, "config", file)}.GetFile(section, key)
    End Function

    Public Function Device(ByVal address As String) As DeviceClass
        Return Core.hs.GetType.GetMethod("Device", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Core.hs, New Object() {address})
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Core.RunOnUI(Function()
                         Core.ShutDown()
                         Application.ExitThread()
                         Return Nothing
                     End Function)
        ui.Join(500)
        Console.SetOut(OldOut)
    End Sub
End Class
