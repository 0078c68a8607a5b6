''' <summary>
''' socat's pseudo-terminal pair in a folder of its own: COMn for the plug-in (named by Ports) and
''' EMUn for the device stand-in that Start runs; Lines collects what the stand-in prints.
''' </summary>
Public Class PtyDevice
    Implements IDisposable

    Public ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath, "pty-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Lines As New List(Of String)
    Private ReadOnly Number As Integer
    Private socat, standIn As Process

    Public Sub New(ByVal number As Integer)
        Me.Number = number
        IO.Directory.CreateDirectory(Dir)
        socat = Process.Start("socat", "pty,raw,echo=0,link=" & Dir & "/COM" & number & " pty,raw,echo=0,link=" & Dir & "/EMU" & number)
        CoreHost.WaitFor(Function() IO.File.Exists(Dir & "/EMU" & number) AndAlso IO.File.Exists(Dir & "/COM" & number))
    End Sub

    ''' <summary>
    ''' The settings.ini lines that give the plug-in's port COMn.
    ''' </summary>
    Public ReadOnly Property Ports() As String()
        Get
            Return New String() {"[Ports]", "COM" & Number & "=" & Dir & "/COM" & Number}
        End Get
    End Property

    ''' <summary>
    ''' Runs the stand-in program of the program folder on EMUn, with args after the device, and
    ''' waits until it prints ready.
    ''' </summary>
    Public Sub Start(ByVal program As String, ByVal args As String, ByVal ready As String)
        standIn = New Process
        standIn.StartInfo = New ProcessStartInfo("mono", """" & IO.Path.Combine(CoreHost.Dir, "../../../../app/" & program) & """ " & Dir & "/EMU" & Number & " " & args) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        AddHandler standIn.OutputDataReceived, Sub(s, e)
                                                   SyncLock Lines
                                                       If e.Data IsNot Nothing Then Lines.Add(e.Data)
                                                   End SyncLock
                                               End Sub
        standIn.Start()
        standIn.BeginOutputReadLine()
        CoreHost.WaitFor(Function() Printed(ready))
    End Sub

    Public Function Printed(ByVal text As String) As Boolean
        SyncLock Lines
            Return Lines.Any(Function(l) l.StartsWith(text))
        End SyncLock
    End Function

    Public Function Count(ByVal start As String) As Integer
        SyncLock Lines
            Return Lines.Where(Function(l) l.StartsWith(start)).Count
        End SyncLock
    End Function

    Public Sub Type(ByVal line As String)
        standIn.StandardInput.WriteLine(line)
        standIn.StandardInput.Flush()
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        If standIn IsNot Nothing Then standIn.Kill()
        socat.Kill()
    End Sub
End Class
