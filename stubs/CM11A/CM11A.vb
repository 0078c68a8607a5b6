' Stand-in for the X10 CM11A power-line interface, a device these machines lack. It sits on the
' other end of a pseudo-terminal pair (socat) and answers the PC as the interface does:
'   mono CM11A.exe DEVICE
' It prints each X10 command it is sent ("ADDRESS A1", "A1+A3 ON") and each page of macro memory
' ("EEPROM 010" and its 16 bytes in hex), and a typed line makes the power line report
' one ("A1 ON", "A1+A3 DIM 40", "A ALL UNITS OFF"); "clock" asks the PC for the time.
Imports System.IO
Imports System.Threading

Module CM11A
    ''' <summary>
    ''' X10 codes of houses A-P and units 1-16.
    ''' </summary>
    ReadOnly Codes() As Byte = {6, 14, 2, 10, 1, 9, 5, 13, 7, 15, 3, 11, 0, 8, 4, 12}
    ReadOnly Functions() As String = {"ALL UNITS OFF", "ALL LIGHTS ON", "ON", "OFF", "DIM", "BRIGHT", "ALL LIGHTS OFF", "EXTENDED CODE", "HAIL REQUEST", "HAIL ACK", "PRESET DIM 1", "PRESET DIM 2", "X DATA XFER", "STATUS ON", "STATUS OFF", "STATUS REQUEST"}
    ReadOnly Reverse() As Integer = {0, 8, 4, 12, 2, 10, 6, 14, 1, 9, 5, 13, 3, 11, 7, 15}

    Dim reader As Stream
    Dim writer As Stream
    ''' <summary>
    ''' The event waiting for the PC's 0xC3, or Nothing.
    ''' </summary>
    Dim pending As Byte()
    ''' <summary>
    ''' Addresses sent since the last function, and what the last frame asks once the PC acks.
    ''' </summary>
    Dim addresses As New List(Of String)
    Dim frameText As String

    Sub Main(ByVal args() As String)
        reader = New FileStream(args(0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        writer = New FileStream(args(0), FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        Dim t As New Thread(AddressOf Serve)
        t.IsBackground = True
        t.Start()
        Console.WriteLine("CM11A ready on " & args(0))

        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing
            Try
                If line.Trim.ToLower = "clock" Then
                    Send(&HA5)
                ElseIf line.Trim <> "" Then
                    pending = PowerLine(line.Trim.ToUpper)
                    ' The interface polls with 0x5A until the PC asks for the event.
                    Do While pending IsNot Nothing
                        Send(&H5A)
                        Thread.Sleep(300)
                    Loop
                End If
            Catch ex As Exception
                Console.WriteLine("! " & ex.Message)
            End Try
            line = Console.ReadLine()
        Loop
    End Sub

    Sub Send(ByVal ParamArray data() As Byte)
        SyncLock writer
            writer.Write(data, 0, data.Length)
            writer.Flush()
        End SyncLock
    End Sub

    Function ReadByte() As Byte
        Dim b As Integer = reader.ReadByte()
        If b < 0 Then Throw New EndOfStreamException
        Return CByte(b)
    End Function

    Function Address(ByVal code As Byte) As String
        Return Chr(65 + Array.IndexOf(Codes, CByte(code \ 16))) & (Array.IndexOf(Codes, CByte(code And 15)) + 1)
    End Function

    Function Checksum(ByVal frame As List(Of Byte), ByVal first As Integer) As Byte
        Return CByte(frame.Skip(first).Sum(Function(b) CInt(b)) And 255)
    End Function

    ''' <summary>
    ''' Answers what the PC sends: status request, standard, extended, clock and memory frames
    ''' (each checked by returning its checksum, then 0x55 after the PC's 0x00), and 0xC3.
    ''' </summary>
    Sub Serve()
        Try
            Do
                Dim b As Byte = ReadByte()
                Dim frame As New List(Of Byte) From {b}
                Select Case True
                    Case b = &H8B
                        Send(New Byte(13) {})
                    Case b = &HC3
                        If pending IsNot Nothing Then
                            Send(pending)
                            pending = Nothing
                        End If
                    Case b = 0
                        ' Only the 0x00 that acknowledges a checksum is answered; the PC pads
                        ' some writes with 0x00.
                        If frameText <> "" Then
                            Send(&H55)
                            Console.WriteLine(frameText)
                        End If
                        frameText = ""
                    Case b = &H9B
                        For i As Integer = 1 To 6 : frame.Add(ReadByte()) : Next
                        Send(Checksum(frame, 1))
                        Console.WriteLine("CLOCK " & frame(3) * 2 + frame(2) \ 60 & ":" & (frame(2) Mod 60).ToString("00") & ":" & frame(1).ToString("00"))
                    Case b = &HFB
                        For i As Integer = 1 To 18 : frame.Add(ReadByte()) : Next
                        Send(Checksum(frame, 1))
                        frameText = "EEPROM " & (frame(1) * 256 + frame(2)).ToString("X3") & " " & String.Join(" ", frame.Skip(3).Select(Function(x) x.ToString("X2")))
                    Case b = 7
                        For i As Integer = 1 To 4 : frame.Add(ReadByte()) : Next
                        Send(Checksum(frame, 0))
                        frameText = Chr(65 + Array.IndexOf(Codes, CByte(frame(1) \ 16))) & (Array.IndexOf(Codes, frame(2)) + 1) & " EXTENDED CODE " & frame(3) & " " & frame(4)
                    Case b = 4
                        frame.Add(ReadByte())
                        Send(Checksum(frame, 0))
                        addresses.Add(Address(frame(1)))
                        frameText = "ADDRESS " & Address(frame(1))
                    Case (b And 7) = 6
                        frame.Add(ReadByte())
                        Send(Checksum(frame, 0))
                        Dim f As Integer = frame(1) And 15
                        Dim house As String = Chr(65 + Array.IndexOf(Codes, CByte(frame(1) \ 16)))
                        ' A preset dim carries its level where other functions carry the house.
                        If f = 10 OrElse f = 11 Then house = If(addresses.Count > 0, addresses(0).Substring(0, 1), "?")
                        addresses.RemoveAll(Function(a) Not a.StartsWith(house))
                        frameText = If(addresses.Count > 0, String.Join("+", addresses), house) & " " & Functions(f)
                        If f = 4 OrElse f = 5 Then frameText &= " " & (b \ 8) * 100 \ 22
                        If f = 10 OrElse f = 11 Then frameText &= " " & (Reverse(frame(1) \ 16) + If(f = 11, 16, 0))
                        addresses.Clear()
                End Select
            Loop
        Catch ex As EndOfStreamException
        End Try
    End Sub

    ''' <summary>
    ''' The upload of a power-line event: byte count, mask of function bytes, then the address
    ''' bytes and the function byte (and the level, 0-210, after DIM or BRIGHT).
    ''' </summary>
    Function PowerLine(ByVal line As String) As Byte()
        Dim words() As String = line.Split(" "c)
        Dim data As New List(Of Byte)
        Dim house As Byte = Codes(Asc(words(0)(0)) - 65)
        Dim name As String = String.Join(" ", words.Skip(1).Where(Function(w) Not IsNumeric(w)))
        Dim f As Integer = Array.IndexOf(Functions, name)

        If f < 0 Then Throw New ArgumentException("unknown function " & name)
        For Each a As String In words(0).Split("+"c)
            If a.Length > 1 Then data.Add(CByte(Codes(Asc(a(0)) - 65) * 16 Or Codes(CInt(a.Substring(1)) - 1)))
        Next
        Dim mask As Integer = 1 << data.Count
        data.Add(CByte(house * 16 Or f))
        If f = 4 OrElse f = 5 Then data.Add(CByte(CInt(words.Last) * 210 \ 100))
        data.Insert(0, CByte(mask))
        data.Insert(0, CByte(data.Count))
        Return data.ToArray
    End Function
End Module
