Imports System.Threading
Imports LannoNor
Imports Scheduler

''' <summary>
''' Runs the console window on a UI thread of its own, the way the program's Main does, in a folder
''' whose config\settings.ini the test writes first.
''' </summary>
Public Class ConsoleHost
    Implements IDisposable

    Public Form As HS_main1
    Private ui As Thread

    ''' <summary>
    ''' The program's folder as the console works it out from this AppDomain's base folder.
    ''' </summary>
    Public Shared ReadOnly AppDir As String = IO.Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory)

    Public Shared Sub WriteSettings(ByVal dir As String, ByVal ParamArray lines() As String)
        IO.Directory.CreateDirectory(dir & "/config")
        IO.File.WriteAllLines(dir & "/config/settings.ini", New String() {"[Settings]"}.Concat(lines).ToArray)
    End Sub

    Public Shared Function Setting(ByVal dir As String, ByVal key As String) As String
        Dim ini As New CiniFile
        ini.INIFile = dir & "/config/settings.ini"
        Return ini.GetFile("Settings", key)
    End Function

    Public Sub New()
        ui = New Thread(Sub()
                            Form = New HS_main1
                            Application.Run(Form)
                        End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        WaitFor(Function() Form IsNot Nothing AndAlso Form.IsHandleCreated AndAlso Run(Function() Core IsNot Nothing AndAlso Not Core.IsLoading AndAlso Form.MenuFile.Enabled))
    End Sub

    ''' <summary>
    ''' The core the window started.
    ''' </summary>
    Public ReadOnly Property Core() As SC_main
        Get
            Return CType(GetType(HS_main1).GetField("_gSC_main", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Form), SC_main)
        End Get
    End Property

    Public Function Run(Of T)(ByVal f As Func(Of T)) As T
        Return CType(Form.Invoke(f), T)
    End Function

    Public Sub Run(ByVal a As Action)
        Form.Invoke(a)
    End Sub

    ''' <summary>
    ''' Polls until the condition holds; fails after ten seconds.
    ''' </summary>
    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim limit As Date = Now.AddSeconds(10)
        Do
            Try
                If condition() Then Return
            Catch ex As Exception
            End Try
            If Now > limit Then Throw New TimeoutException("condition not met")
            Thread.Sleep(50)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Run(Sub()
                    Core.ShutDown()
                    Form.NotifyIcon1.Visible = False
                    Form.Dispose()
                    Application.ExitThread()
                End Sub)
        Catch ex As Exception
        End Try
        ui.Join(5000)
    End Sub
End Class
