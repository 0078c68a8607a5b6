' Stand-in for the Rs232 serial port class the CM11A plug-in was written against, which no package
' registry serves. Only the members the plug-in calls; the work is handed to PtySerialPort (the
' framework's SerialPort, or file streams for a pseudo-terminal that Mono cannot open as one).
' Port N is the device that the [Ports] section of config\settings.ini names as COMN, or "COMN".
Imports System.IO
Imports System.IO.Ports

Public Class Rs232
    Public Enum DataParity
        Parity_None
        Parity_Odd
        Parity_Even
        Parity_Mark
        Parity_Space
    End Enum

    Public Enum DataStopBit
        StopBit_1 = 1
        StopBit_2 = 2
    End Enum

    ''' <summary>
    ''' The bytes of the last Read.
    ''' </summary>
    Public InputStream As Byte() = New Byte() {}

    ''' <summary>
    ''' How long Read waits for bytes, in milliseconds.
    ''' </summary>
    Public Timeout As Integer = 100

    Private port As PtySerialPort
    ''' <summary>
    ''' Pulsed when bytes arrive, for a Read that waits.
    ''' </summary>
    Private ReadOnly arrived As New Object

    Public Sub Open(ByVal portNumber As Integer, ByVal baud As Integer, ByVal dataBits As Integer, ByVal parity As DataParity, ByVal stopBit As DataStopBit, ByVal bufferSize As Integer)
        port = New PtySerialPort With {.PortName = "COM" & portNumber, .BaudRate = baud, .Parity = CType(parity, Parity), .DataBits = dataBits, .StopBits = If(stopBit = DataStopBit.StopBit_2, StopBits.Two, StopBits.One), .ReadBufferSize = bufferSize}
        AddHandler port.DataReceived, Sub(sender, e)
                                          SyncLock arrived
                                              Threading.Monitor.PulseAll(arrived)
                                          End SyncLock
                                      End Sub
        port.Open()
    End Sub

    Friend Shared Function DeviceName(ByVal portNumber As Integer) As String
        Dim ini As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config", "settings.ini")
        Dim inPorts As Boolean

        If File.Exists(ini) Then
            For Each line As String In File.ReadAllLines(ini)
                If line.Trim.StartsWith("[") Then inPorts = String.Compare(line.Trim, "[Ports]", True) = 0
                If inPorts AndAlso line.Trim.ToUpper.StartsWith("COM" & portNumber & "=") Then Return line.Substring(line.IndexOf("=") + 1).Trim
            Next
        End If
        Return "COM" & portNumber
    End Function

    Public Sub Close()
        port.Close()
    End Sub

    Public Sub ClearInputBuffer()
        port.DiscardInBuffer()
    End Sub

    Public Sub Write(ByVal data() As Byte)
        port.Write(data, 0, data.Length)
    End Sub

    ''' <summary>
    ''' Reads up to count bytes into InputStream and returns how many came, or -1 when none came
    ''' within Timeout.
    ''' </summary>
    Public Function Read(ByVal count As Integer) As Integer
        Dim limit As Date = Now.AddMilliseconds(Timeout)

        SyncLock arrived
            Do While port.BytesToRead = 0
                Dim left As Integer = CInt((limit - Now).TotalMilliseconds)
                If left <= 0 OrElse Not Threading.Monitor.Wait(arrived, left) Then Exit Do
            Loop
        End SyncLock
        If port.BytesToRead = 0 Then Return -1
        ReDim InputStream(count - 1)
        Dim n As Integer = port.Read(InputStream, 0, count)
        ReDim Preserve InputStream(n - 1)
        Return n
    End Function
End Class
