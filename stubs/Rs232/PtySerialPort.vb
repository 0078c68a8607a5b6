' Helper for the INSTEON plug-in's serial port under Mono, part of the PLM stand-in: Mono cannot
' open a pseudo-terminal as a SerialPort, throws on setting ReceivedBytesThreshold and never raises
' DataReceived. This SerialPort opens port COMN as the device that the [Ports] section of
' config\settings.ini names (see Rs232), as a plain stream when that is a pseudo-terminal, and a
' reader thread keeps what arrives, answers BytesToRead and Read from it and raises DataReceived.
Imports System.IO
Imports System.IO.Ports

Public Class PtySerialPort
    Inherits SerialPort

    Public Shadows Event DataReceived As SerialDataReceivedEventHandler

    ''' <summary>
    ''' Kept, not handed to Mono's port: DataReceived is raised for every chunk that arrives.
    ''' </summary>
    Public Shadows Property ReceivedBytesThreshold As Integer = 1

    Private reader, writer As Stream
    Private ReadOnly received As New Queue(Of Byte)

    Public Shadows Sub Open()
        Dim name As String = PortName
        If name.StartsWith("COM", StringComparison.OrdinalIgnoreCase) AndAlso IsNumeric(name.Substring(3)) Then name = Rs232.DeviceName(CInt(name.Substring(3)))
        Try
            PortName = name
            MyBase.Open()
            reader = BaseStream
            writer = BaseStream
        Catch ex As Exception
            If Not File.Exists(name) Then Throw New IOException("Unable to open port " & name & ": " & ex.Message)
            reader = New FileStream(name, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
            writer = New FileStream(name, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        End Try
        Dim t As New Threading.Thread(AddressOf Receive)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub Receive()
        Dim buf(255) As Byte
        Dim n As Integer
        Dim stream As Stream = reader

        Try
            Do
                n = stream.Read(buf, 0, buf.Length)
                If n <= 0 Then Exit Do
                SyncLock received
                    For i As Integer = 0 To n - 1
                        received.Enqueue(buf(i))
                    Next
                End SyncLock
                RaiseEvent DataReceived(Me, Nothing)
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Public Shadows ReadOnly Property IsOpen As Boolean
        Get
            Return reader IsNot Nothing
        End Get
    End Property

    Public Shadows Sub Close()
        If reader Is Nothing Then Exit Sub
        If MyBase.IsOpen Then MyBase.Close() Else reader.Close() : writer.Close()
        reader = Nothing
    End Sub

    Public Shadows Sub DiscardInBuffer()
        SyncLock received
            received.Clear()
        End SyncLock
    End Sub

    Public Shadows ReadOnly Property BytesToRead As Integer
        Get
            SyncLock received
                Return received.Count
            End SyncLock
        End Get
    End Property

    Public Shadows Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        SyncLock received
            Dim n As Integer = Math.Min(count, received.Count)
            For i As Integer = 0 To n - 1
                buffer(offset + i) = received.Dequeue()
            Next
            Return n
        End SyncLock
    End Function

    Public Shadows Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
        writer.Write(buffer, offset, count)
        writer.Flush()
    End Sub
End Class
