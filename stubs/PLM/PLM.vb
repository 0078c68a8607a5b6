' Stand-in for the INSTEON PowerLinc Modem (PLM), a device these machines lack. It sits on one end
' of a pseudo-terminal pair and answers the plug-in as the modem does, echoing each byte it is sent:
'
'     mono PLM.exe DEVICE MODEMID[/FIRMWARE] [ID[/CAT.SUB][=LEVEL] ...]
'
' e.g. "mono PLM.exe /tmp/insteon/EMU5 AA.BB.CC 11.22.33 44.55.66/01.20=255". 0x60 answers the
' modem's ID, category 03.15 and firmware (default 9B); 0x6B, 0x64, 0x65, 0x67, 0x6F and 0x63 are
' acknowledged; 0x62 is acknowledged and the addressed device answers with a 0x50 frame (on, off,
' dim and bright set its level, 0x19 returns it, 0x10 is followed by its ID broadcast, 0x28, 0x2B
' and 0x29 read and write its link database). An ID that ends in "!" never answers. It prints what
' it is sent ("SEND 11.22.33 11 FF", "X10 66 00", "LINK 40 11.22.33 1", "LINKING ON", "RESET") and sends what a
' device or the power line does unasked when a line is typed:
'     press 11.22.33 on|off [GROUP]    a button press: 0x50 group broadcast, then cleanup
'     x10 A1 on|off                    X10 address and command frames (0x52)
'     linked 11.22.33 GROUP CAT.SUB    linking complete (0x53)
Imports System.IO

Module PLM
    Private Class Device
        Public ID() As Byte
        Public Category() As Byte = {1, &H20}
        Public Level As Byte
        Public Silent As Boolean
        Public Address As Integer = &HFFF
        Public Links(&HFFF) As Byte
    End Class

    Private Modem() As Byte
    Private Firmware As Byte = &H9B
    Private ReadOnly Devices As New List(Of Device)
    Private Port As FileStream
    Private Writer As FileStream

    Private Function Bytes(ByVal id As String) As Byte()
        Return id.Split("."c).Select(Function(b) Convert.ToByte(b, 16)).ToArray
    End Function

    Private Function Hex2(ByVal data As IEnumerable(Of Byte)) As String
        Return String.Join(" ", data.Select(Function(b) b.ToString("X2")))
    End Function

    Private Function Dotted(ByVal id() As Byte) As String
        Return String.Join(".", id.Select(Function(b) b.ToString("X2")))
    End Function

    Sub Main(ByVal args() As String)
        Modem = Bytes(args(1).Split("/"c)(0))
        If args(1).Contains("/") Then Firmware = Convert.ToByte(args(1).Split("/"c)(1), 16)
        For Each a As String In args.Skip(2)
            Dim d As New Device With {.Silent = a.EndsWith("!")}
            Dim parts() As String = a.TrimEnd("!"c).Split("="c)
            If parts.Length > 1 Then d.Level = CByte(parts(1))
            d.ID = Bytes(parts(0).Split("/"c)(0))
            ' One link record, at the top of its database: a responder of the modem's group 1.
            Array.Copy(New Byte() {&HA2, 1}.Concat(Modem).Concat({&HFE, &H1F, 1}).ToArray, 0, d.Links, &HFF8, 8)
            ' Its local on level (memory 0x32) is that of a new device: full on.
            d.Links(&H32) = &HFE
            If parts(0).Contains("/") Then d.Category = Bytes(parts(0).Split("/"c)(1))
            Devices.Add(d)
        Next
        Port = New FileStream(args(0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        Writer = New FileStream(args(0), FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        Dim t As New Threading.Thread(AddressOf Serve)
        t.IsBackground = True
        t.Start()
        Console.WriteLine("PLM ready")
        Do
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then Exit Do
            Typed(line.Split(" "c))
        Loop
        t.Join()
    End Sub

    Private Sub Send(ByVal ParamArray data() As Byte)
        SyncLock Writer
            Writer.Write(data, 0, data.Length)
            Writer.Flush()
        End SyncLock
    End Sub

    Private Function ReadByte() As Byte
        Dim b As Integer = Port.ReadByte()
        If b < 0 Then End
        Return CByte(b)
    End Function

    ''' <summary>
    ''' Reads commands: each byte is echoed as it comes, then the answer and ACK follow.
    ''' </summary>
    Private Sub Serve()
        Do
            Dim b As Byte = ReadByte()
            If b <> 2 Then Continue Do
            Send(2)
            Dim cmd As Byte = ReadByte()
            Send(cmd)
            Dim length As Integer = 0
            Select Case cmd
                Case &H6B : length = 1
                Case &H64, &H63 : length = 2
                Case &H62 : length = 6
                Case &H6F : length = 9
            End Select
            Dim data As New List(Of Byte)
            Do While data.Count < length
                data.Add(ReadByte())
                Send(data.Last)
                If cmd = &H62 AndAlso data.Count = 4 AndAlso (data(3) And &H10) <> 0 Then length = 20
            Loop
            Select Case cmd
                Case &H60
                    Send(Modem.Concat({&H3, &H15, Firmware, &H6}).ToArray)
                Case &H67
                    Console.WriteLine("RESET")
                Case &H62
                    Send(6)
                    Console.WriteLine("SEND " & Dotted(data.Take(3).ToArray) & " " & Hex2(data.Skip(4)))
                    Answer(data.ToArray)
                Case &H63
                    Send(6)
                    Console.WriteLine("X10 " & Hex2(data))
                Case &H64, &H65
                    Send(6)
                    Console.WriteLine(If(cmd = &H64, "LINKING ON", "LINKING OFF"))
                Case &H6F
                    Send(6)
                    Console.WriteLine("LINK " & data(0).ToString("X2") & " " & Dotted(data.Skip(3).Take(3).ToArray) & " " & data(2))
                Case Else
                    Send(6)
            End Select
        Loop
    End Sub

    ''' <summary>
    ''' The addressed device's 0x50 answer to a direct message (to, flags, cmd1, cmd2). A group
    ''' clean-up (flags 0x4F, cmd2 the group) is acted on as the group's on or off and acknowledged
    ''' with the clean-up ACK's flags (0x6B), echoing its command and group.
    ''' </summary>
    Private Sub Answer(ByVal data() As Byte)
        Dim d As Device = Devices.FirstOrDefault(Function(x) x.ID.SequenceEqual(data.Take(3)))
        If d Is Nothing OrElse d.Silent Then Exit Sub
        Dim cmd1 As Byte = data(4), cmd2 As Byte = data(5)
        Dim cleanup As Boolean = data(3) = &H4F
        Threading.Thread.Sleep(50)
        Select Case cmd1
            Case &H11 : d.Level = If(cleanup, CByte(255), cmd2)
            Case &H12 : d.Level = 255 : cmd2 = 255
            Case &H13, &H14 : d.Level = 0 : cmd2 = 0
            Case &H15 : d.Level = CByte(Math.Min(255, d.Level + 8)) : cmd2 = d.Level
            Case &H16 : d.Level = CByte(Math.Max(0, d.Level - 8)) : cmd2 = d.Level
            Case &H19 : cmd1 = 1 : cmd2 = d.Level
            Case &H28 : d.Address = (d.Address And &HFF) Or (CInt(cmd2) << 8)
            Case &H2B
                d.Address = (d.Address And &HFF00) Or cmd2
                cmd2 = d.Links(d.Address And &HFFF)
            Case &H29 : d.Links(d.Address And &HFFF) = cmd2
        End Select
        Send(New Byte() {2, &H50}.Concat(d.ID).Concat(Modem).Concat(If(cleanup, New Byte() {&H6B, data(4), data(5)}, New Byte() {&H2B, cmd1, cmd2})).ToArray)
        If data(4) = &H10 Then
            Threading.Thread.Sleep(50)
            Send(New Byte() {2, &H50}.Concat(d.ID).Concat(d.Category).Concat({&H9B, &H8B, &H1, &H0}).ToArray)
        End If
    End Sub

    Private Sub Typed(ByVal words() As String)
        Select Case words(0).ToLower
            Case "press"
                Dim id() As Byte = Bytes(words(1))
                Dim cmd As Byte = If(words(2).ToLower = "on", &H11, &H13)
                Dim group As Byte = If(words.Length > 3, CByte(words(3)), 1)
                Send(New Byte() {2, &H50}.Concat(id).Concat({0, 0, group, &HCB, cmd, 0}).ToArray)
                Threading.Thread.Sleep(100)
                Send(New Byte() {2, &H50}.Concat(id).Concat(Modem).Concat({&H41, cmd, group}).ToArray)
            Case "x10"
                Dim codes() As Byte = {6, 14, 2, 10, 1, 9, 5, 13, 7, 15, 3, 11, 0, 8, 4, 12}
                Dim house As Byte = codes(Asc(words(1).ToUpper()(0)) - Asc("A"))
                Send(2, &H52, CByte((house << 4) Or codes(CInt(words(1).Substring(1)) - 1)), 0)
                Threading.Thread.Sleep(100)
                Send(2, &H52, CByte((house << 4) Or If(words(2).ToLower = "on", 2, 3)), &H80)
            Case "linked"
                Send(New Byte() {2, &H53, 1, CByte(words(2))}.Concat(Bytes(words(1))).Concat(Bytes(words(3))).Concat({&H9B}).ToArray)
        End Select
    End Sub
End Module
