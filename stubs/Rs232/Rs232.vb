' Stand-in for the Rs232 serial port class the CM11A plug-in was written against, which no package
' registry serves. Only the members the plug-in calls; the work is handed to the framework's
' SerialPort, or, for a pseudo-terminal that Mono cannot open as a serial port, to file streams.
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

    Private port As SerialPort
    Private reader As Stream
    Private writer As Stream
    Private ReadOnly received As New Queue(Of Byte)

    Public Sub Open(ByVal portNumber As Integer, ByVal baud As Integer, ByVal dataBits As Integer, ByVal parity As DataParity, ByVal stopBit As DataStopBit, ByVal bufferSize As Integer)
        Dim name As String = DeviceName(portNumber)

        Try
            port = New SerialPort(name, baud, CType(parity, Parity), dataBits, If(stopBit = DataStopBit.StopBit_2, StopBits.Two, StopBits.One))
            port.ReadBufferSize = bufferSize
            port.Open()
            reader = port.BaseStream
            writer = port.BaseStream
        Catch ex As Exception
            port = Nothing
            If Not File.Exists(name) Then Throw New IOException("Unable to open port " & name & ": " & ex.Message)
            reader = New FileStream(name, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
            writer = New FileStream(name, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        End Try

        Dim t As New Threading.Thread(AddressOf Receive)
        t.IsBackground = True
        t.Start()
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

    Private Sub Receive()
        Dim buf(255) As Byte
        Dim n As Integer

        Try
            Do
                n = reader.Read(buf, 0, buf.Length)
                If n <= 0 Then Exit Do
                SyncLock received
                    For i As Integer = 0 To n - 1
                        received.Enqueue(buf(i))
                    Next
                    Threading.Monitor.PulseAll(received)
                End SyncLock
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Close()
        If port IsNot Nothing Then
            port.Close()
        Else
            reader.Close()
            writer.Close()
        End If
    End Sub

    Public Sub ClearInputBuffer()
        SyncLock received
            received.Clear()
        End SyncLock
    End Sub

    Public Sub Write(ByVal data() As Byte)
        writer.Write(data, 0, data.Length)
        writer.Flush()
    End Sub

    ''' <summary>
    ''' Reads up to count bytes into InputStream and returns how many came, or -1 when none came
    ''' within Timeout.
    ''' </summary>
    Public Function Read(ByVal count As Integer) As Integer
        Dim limit As Date = Now.AddMilliseconds(Timeout)

        SyncLock received
            Do While received.Count = 0
                Dim left As Integer = CInt((limit - Now).TotalMilliseconds)
                If left <= 0 OrElse Not Threading.Monitor.Wait(received, left) Then Exit Do
            Loop
            If received.Count = 0 Then Return -1
            Dim n As Integer = Math.Min(count, received.Count)
            ReDim InputStream(n - 1)
            For i As Integer = 0 To n - 1
                InputStream(i) = received.Dequeue()
            Next
            Return n
        End SyncLock
    End Function
End Class
