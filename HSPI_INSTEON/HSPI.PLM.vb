' Drives an Insteon PLM over a serial port: opening and configuring it, sending framed hex
' commands with echo and ACK checks, and parsing unsolicited messages that arrive between
' commands. PLM_SendHex is the only code here that writes to the port. It holds PLM_InBuffer as a
' lock for the whole exchange and reads the reply bytes itself. PLM_DataReceived, run from the
' port event or from PLM_SendHex's settle wait, appends incoming bytes to PLM_InBuffer and lets
' PLM_ProcessInBuffer peel complete messages off its front. The flags gSerialDataBlock and
' gPLMInSendCommand keep the receive path out of a send, and bytes a send reads but cannot use are
' pushed back with InsertSerialData for the parser. Link-address slots 1 to 254 are tracked in
' gLinkAddressAllocated, where zero marks a free slot.
Option Strict Off
Option Explicit On

Imports System.IO.Ports
Imports System.Threading

Partial Public Class HSPI


    ''' <summary>
    ''' Returns an empty string on success or a message saying why setup stopped. The firmware,
    ''' contact and configuration failures each close the port before returning. The port is set to
    ''' 19200 baud, 8 data bits, no parity, one stop bit and no handshake before opening.
    ''' </summary>
    Public Function PLM_Interface_Initialize() As String

        Dim ReturnData As String = ""


        Dim Response1 As String
        Dim Response2 As String
        Dim ResponseParts() As String

        Dim FailCode1 As Integer
        Dim FailCode2 As Integer

        Dim temp As Integer


        ' Different sentinel values make the query loop below run at least once; it stops only
        ' when two replies in a row match.
        Response1 = "Addr1"
        Response2 = "Addr2"
        FailCode1 = 0
        FailCode2 = 0


        Try

            Try

                With serialPort
                    .PortName = gHSSetComPort
                    .BaudRate = 19200
                    .Parity = IO.Ports.Parity.None
                    .DataBits = 8
                    .StopBits = IO.Ports.StopBits.One
                    .ReceivedBytesThreshold = 1
                    .Handshake = IO.Ports.Handshake.None
                    .ReadBufferSize = 1024
                    .WriteBufferSize = 1024
                End With

                serialPort.Open()

            Catch ex As Exception

                Return "Could not open " & gHSSetComPort & " - " & ex.ToString

            End Try

            serialPort.DiscardInBuffer()
            ' Allows up to five attempts, each sending the 0x60 query twice with a forced 1000 ms
            ' settle time, and requires two identical replies, so one reply garbled by unsolicited
            ' traffic is not accepted. A failure of the first query ends the loop at once, while a
            ' failed second query just leaves Response2 empty and the loop tries again.
            temp = 0
            While Not (Response1 = Response2) And (FailCode1 = 0) And (temp < 5)
                temp = temp + 1
                Response1 = PLM_SendHex("60", "", 6, FailCode1, , , 1000)
                If FailCode1 = 0 Then
                    Response2 = PLM_SendHex("60", "", 6, FailCode2, , , 1000)
                End If
            End While

            If (FailCode1 = 0) And (Response1 = Response2) Then

                ' The reply is six space-separated hex bytes: the first three form the dotted
                ' address and the sixth is the firmware version. For example, "1A 2B 3C 03 15 9B"
                ' gives address 1A.2B.3C and firmware 0x9B, which is 155 for the minimum check.
                ResponseParts = Split(Response1, " ")

                Me.gInterfaceInsteonID = ResponseParts(0) & "." & ResponseParts(1) & "." & ResponseParts(2)

                gLogManager.OutputHSLog("PLM contacted on " & gHSSetComPort & " with an Insteon address of " & gInterfaceInsteonID & " and firmware version " & ResponseParts(5), 1)

                ' Convert.ToInt32 with base 16 parses the sixth part; a reply with fewer than six
                ' parts throws and ends in the outer Catch.
                If (Convert.ToInt32(ResponseParts(5), 16) < PLM_FIRMWARE_MIN) Then

                    serialPort.Close()
                    Return "The attached PLM (Insteon Interface) contains older firmware and needs to be upgraded for this plug-in to operate properly.  Init failed."

                End If

            Else
                serialPort.Close()
                Return "Could not contact PLM on " & gHSSetComPort
            End If

            Dim intNewFlags As Integer

            ' This is the same configuration value PLM_HardReset writes back after a reset. It is
            ' sent as the single data byte of 0x6B, with no reply bytes expected beyond the ACK.
            intNewFlags = &H48

            Response1 = PLM_SendHex("6B", HexDigits2(intNewFlags), 0, FailCode1)
            If FailCode1 = 0 Then
                ReturnData = ""

            Else
                serialPort.Close()
                Return "Could not set PLM characteristics.  Init failed."
            End If


        Catch ex As Exception

            gLogManager.ReportError("PLM_Interface_Initialize", ex)
            ReturnData = "Exception in PLM_Interface_Initialized"

        End Try

        Return ReturnData

    End Function

    ''' <summary>
    ''' Closes the port and ignores any error, so it returns an empty string even when the port was
    ''' never opened. Later sends then fail with code 5 because PLM_SendHex checks IsOpen.
    ''' </summary>
    Public Function PLM_Interface_Shutdown() As String

        Try

            serialPort.Close()

        Catch ex As Exception

        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Sends one 0x60 query with the configured settle time and reports only whether PLM_SendHex
    ''' returned code 0; the reply text is not examined.
    ''' </summary>
    Public Function PLM_IsResponding() As Boolean

        Dim FailCode As Integer
        Dim Response As String

        Response = ""
        Response = PLM_SendHex("60", "", 6, FailCode)

        If FailCode = 0 Then

            Return True

        Else

            Return False

        End If

    End Function

    ''' <summary>
    ''' Resets the tap-add counters before the first link request; later requests in the same
    ''' session call PLM_ContinueTapAddMode directly, so the counters carry over.
    ''' </summary>
    Public Sub PLM_BeginTapAddMode()

        gTapAddModeDevices = 0
        gTapAddLastDeviceType = ""

        PLM_ContinueTapAddMode()

    End Sub

    Public Sub PLM_ContinueTapAddMode()

        ' entering tap-add mode and triggering a manual-link on a running PLM is functionally identical...
        ' we process device-adds in-event, and for the few insteon devices that require a post-process
        ' initialize (multiswitch into repeater mode) the data delivery will set that off as we see
        ' the multiswitch initial status report.
        Dim FailCode1 As Integer
        Dim sResponse1 As String = ""

        ' The flag is set before the 0x64 command, so any 0x53 link-completed message parsed
        ' afterwards is treated as a tap-add. Only the ACK is expected back for the two data
        ' bytes.
        gGlobalTapAddMode = True
        sResponse1 = PLM_SendHex("64", "01 01", 0, FailCode1)

    End Sub

    Public Sub PLM_EndTapAddMode()

        ' exiting tap-add mode... obviously.
        Dim FailCode1 As Integer
        Dim sResponse1 As String = ""

        ' The flag is cleared first, so a link-completed message parsed during or after the cancel
        ' no longer starts a tap-add job. NAKIsOk makes a NAK end the send at once instead of
        ' retrying.
        gGlobalTapAddMode = False
        sResponse1 = PLM_SendHex("65", "", 0, FailCode1, , True)

    End Sub

    Public Sub PLM_HardReset()
        Dim sResponse1 As String
        Dim FailCode1 As Integer

        ' ACKBeforePayload is passed, but PLM_SendHex returns right after the STX and 0x67 echo
        ' for this command without waiting for an ACK, so code 0 only means both bytes were
        ' echoed. After the 20-second pause the same 0x6B configuration as
        ' PLM_Interface_Initialize is written again.
        sResponse1 = PLM_SendHex("67", "", 0, FailCode1, True)
        ' give it 20 seconds to reset...
        If (FailCode1 = 0) Then
            Thread.Sleep(20 * 1000)
            sResponse1 = PLM_SendHex("6B", HexDigits2(&H48), 0, FailCode1)

        End If

    End Sub

    ''' <summary>
    ''' Sends STX (0x02), the command byte and optional space-separated hex data one byte at a time,
    ''' checking each echo. It then reads ExtraBytesExpectedBack reply bytes and an ACK (0x06) or
    ''' NAK (0x15, 21). It returns the reply bytes as space-separated hex, or an empty string on
    ''' failure or when no reply bytes were asked for; the outcome is in FailCode. A non-negative
    ''' iForcedSettleTime replaces the SettleTime setting.
    ''' </summary>
    Private Function PLM_SendHex(ByVal CmdIn As String, ByVal Data As String, ByVal ExtraBytesExpectedBack As Integer, ByRef FailCode As Integer, Optional ByVal ACKBeforePayload As Boolean = False, Optional ByVal NAKIsOk As Boolean = False, Optional ByVal iForcedSettleTime As Integer = -1) As String

        ' FailCodes
        '   0    Success
        '   1    Nondescript failure
        '   2    Timeout trying to send command
        '   3    Transmit/receive out of sync (data received not matching what we sent out)
        '   5    Port closed
        '   6    PLM NAK'ed our STX
        '   21   PLM NAK'ed our command

        Dim iRxBytes As Integer

        Dim CmdSent As String
        Dim ReturnData As String = ""

        Dim iEchoBytesExpected As Integer

        Dim Buffer() As Byte
        Dim BufferOut() As Byte

        Dim iNumRetries As Integer
        Dim WaitMS As Integer

        Dim currTime As DateTime
        Dim timediff As TimeSpan
        Dim TimeDiffMs As Integer

        Dim MaxRetries As Integer
        Dim InitPLMClearDelay As Integer
        Dim sCmdSent As String
        Dim iByteSettleTime As Integer
        Dim bNAKSTX As Boolean

        Dim timeStart As DateTime
        Dim LenSplit() As String
        Dim LenBytesToGo As Integer

        iEchoBytesExpected = 0
        ReDim Buffer(1)
        ReDim BufferOut(1)
        iNumRetries = 0

        ' The tuning values come from settings, with defaults of 200 ms of line silence before
        ' sending, 250 ms of pause between retries, and 10 retries.
        iByteSettleTime = GetIntSetting("Tuning", "SettleTime", 200)
        InitPLMClearDelay = GetIntSetting("Tuning", "PLMClearDelay", 250)
        ' When HSI is running, a firmware iPLM is being hammered with clean-up data (potentially)...
        ' if we are trying to send a PLM something immediately on plug-in startup, retry a good lot
        MaxRetries = GetIntSetting("Tuning", "TransmitRetries", 10)
        iRxBytes = 0
        sCmdSent = ""
        LenBytesToGo = 0
        CmdSent = ""
        ' A send holds PLM_InBuffer to its end; the DataReceived handler gives way meanwhile, so it
        ' takes no byte of the exchange and does not fill the buffer alongside this thread.
        Monitor.Enter(PLM_InBuffer)
        Try

            ' if iForcedSettleTime is > 0, we want to overload the expected silence time on the wire required
            ' before we try sending a command.
            If iForcedSettleTime > -1 Then
                iByteSettleTime = iForcedSettleTime
            End If
            ' before sending or receiving anything, clear out our tracker
            ' used for debouncing duplicate events.  This is only used for
            ' receive, not SendSTX chatter.
            gstrLastPLMMessage = ""

            ' outer retry loop...
            ' iNumRetries is used for actual retries (when PLM denies us).
            While iNumRetries < MaxRetries

                ' Rebuilt on each attempt because LenSplit is reused for the data bytes later in
                ' the attempt. Element 0 is "02" and element 1 is the command; the echo loop sends
                ' only these two.
                CmdSent = "02 " & CmdIn
                LenSplit = Split(CmdSent, " ")

                ' Both flags are cleared so the PLM_DataReceived calls in the settle loop below
                ' read and parse pending input instead of returning early.
                gPLMInSendCommand = False
                gSerialDataBlock = False

                ' Checked on every attempt, so a port closed, or a shutdown begun, during retries
                ' stops the loop with code 5.
                If ((serialPort.IsOpen = False) Or (gShutdown = True)) Then
                    FailCode = 5
                    Return ""

                End If

                ' wait until it's been at least X microsecs since we either received something
                ' or finished sending something before we initiate a new send.
                Do While (True)

                    ' Drains and parses anything already waiting, which also moves
                    ' gLastDataReceivedTime forward. This thread already holds PLM_InBuffer and
                    ' Monitor locks are reentrant, so the TryEnter inside succeeds here. The loop
                    ' ends only after iByteSettleTime milliseconds pass with no new data, so
                    ' steady traffic keeps postponing the send.
                    PLM_DataReceived(Nothing, Nothing)
                    currTime = Now
                    timediff = currTime.Subtract(gLastDataReceivedTime)
                    TimeDiffMs = timediff.Milliseconds + (timediff.Seconds * 1000)
                    If (TimeDiffMs >= iByteSettleTime) Then
                        Exit Do
                    End If

                Loop

                If iNumRetries = 0 Then
                    gLogManager.OutputHSLog("Sending command " & CmdSent & " " & Data & " to PLM, (Expecting " & ExtraBytesExpectedBack.ToString & " bytes extra back) Pre-Payload ACK:" & ACKBeforePayload.ToString & ", NAK is ok:" & NAKIsOk.ToString, 2)
                Else
                    gLogManager.OutputHSLog(".Full Retry #" & (iNumRetries + 1).ToString, 2)
                End If

                FailCode = 0
                ' From here both flags tell PLM_DataReceived to keep out, so every echoed and
                ' reply byte is read by this method and not by the parser.
                gSerialDataBlock = True

                gPLMInSendCommand = True

                bNAKSTX = False
                iEchoBytesExpected = 0
                ' Echo phase: sends STX and then the command byte, waiting up to 100 ms after each
                ' for a byte back that must equal what was sent.
                While iEchoBytesExpected < 2

                    BufferOut(0) = HexToDec(LenSplit(iEchoBytesExpected))


                    gSerialDataBlock = True
                    serialPort.Write(BufferOut, 0, 1)

                    timeStart = Now
                    WaitMS = 100
                    Do

                        Thread.Sleep(5)
                        currTime = Now
                        timediff = currTime.Subtract(timeStart)
                        TimeDiffMs = timediff.Milliseconds + (timediff.Seconds * 1000)

                    Loop While (serialPort.BytesToRead = 0) And (TimeDiffMs < WaitMS)

                    ' A timeout sets code 2 and leaves this inner loop; bNAKSTX is still False, so
                    ' the attempt counts toward MaxRetries.
                    If TimeDiffMs >= WaitMS Then

                        gLogManager.OutputHSLog("..Transmit fail with no echo/additional data after " & TimeDiffMs.ToString & "ms for byte 0x" & Hex(BufferOut(0)), 2)
                        gPLMInSendCommand = False
                        gSerialDataBlock = False

                        FailCode = 2
                        Exit While

                    End If

                    serialPort.Read(Buffer, 0, 1)
                    gSerialDataBlock = False

                    ' A NAK in place of the STX echo makes the attempt repeat without raising
                    ' iNumRetries.
                    If (Buffer(0) = 21) And (iEchoBytesExpected = 0) Then

                        FailCode = 6
                        gLogManager.OutputHSLog("..PLM NAKed our STX, retrying without penalty...", 2)
                        bNAKSTX = True

                        Exit While

                    ElseIf Not (Buffer(0) = BufferOut(0)) Then

                        FailCode = 3
                        gLogManager.OutputHSLog("..Transmit fail with STX/cmd echo mismatch. Expecting " & Hex(BufferOut(0)) & " got " & Hex(Buffer(0)), 2)

                        ' A mismatched byte is handed to the parse buffer. For 0x50 to 0x54, which
                        ' are message types the parser handles, an STX is inserted ahead of it
                        ' first, so PLM_ProcessInBuffer sees a framed message starting there.
                        Select Case (Buffer(0))
                            Case &H50, &H51, &H52, &H53, &H54
                                InsertSerialData(&H2)
                                Exit Select

                            Case Else

                        End Select

                        InsertSerialData(Buffer(0))
                        bNAKSTX = True

                        Exit While

                    End If

                    iEchoBytesExpected = iEchoBytesExpected + 1
                End While

                If FailCode = 0 Then

                    ' The reset command returns right after its echo, with no ACK wait and no
                    ' reply bytes.
                    If LenSplit(1) = "67" Then

                        gPLMInSendCommand = False
                        gSerialDataBlock = False

                        FailCode = 0

                        ' so we don't sit at 100% cpu waiting for an ack from the PLM
                        Return ""
                    End If

                    ' iRxBytes counts every byte still to read: one echo per data byte, the reply
                    ' bytes, and the ACK/NAK. For 0x6B with data "48" that is 1 + 0 + 1 = 2; for
                    ' 0x60 with no data and 6 reply bytes it is 7.
                    sCmdSent = Data
                    iRxBytes = ExtraBytesExpectedBack + 1

                    If (sCmdSent.Length > 0) Then

                        LenSplit = Split(sCmdSent, " ")

                        iRxBytes = iRxBytes + UBound(LenSplit) + 1

                    End If

                    ' how many bytes do we expect back (excluding the STX)
                    ' (the first ACK/NAK for scenario1, and then the first one with our payload data for scenario 2,
                    ' or just the first ACK/NAK after the payload for scenario 3 [default])
                    If ACKBeforePayload = False Then

                        ' In the default case the ACK/NAK is the last byte, at index iRxBytes - 1:
                        ' 1 for the 0x6B example and 6 for 0x60.
                        LenBytesToGo = iRxBytes - 1

                    Else

                        ' With ACKBeforePayload, the ACK/NAK check happens on the first byte read
                        ' instead.
                        LenBytesToGo = 0

                    End If

                    ' The loop index doubles as the byte position: positions up to
                    ' UBound(LenSplit) write a data byte and expect its echo, and later positions
                    ' only read. sCmdSent.Length tells the no-data case apart, because LenSplit
                    ' then still holds the STX/command split.
                    For iEchoBytesExpected = 0 To iRxBytes - 1

                        gSerialDataBlock = True
                        ' only write if data on input
                        If ((sCmdSent.Length > 0) AndAlso (iEchoBytesExpected <= UBound(LenSplit))) Then
                            BufferOut(0) = HexToDec(LenSplit(iEchoBytesExpected))

                            serialPort.Write(BufferOut, 0, 1)

                        End If

                        ' The wait starts only when nothing is already buffered, so a reply
                        ' arriving in a burst is read without delay.
                        If (serialPort.BytesToRead = 0) Then

                            timeStart = Now

                            ' Data echoes get 500 ms and later reply bytes 1500 ms. With no data,
                            ' LenSplit still has two elements, so the first two reply bytes get
                            ' the 500 ms limit.
                            If iEchoBytesExpected <= UBound(LenSplit) Then
                                WaitMS = 500
                            Else
                                WaitMS = 1500
                            End If


                            Do

                                Thread.Sleep(1)
                                currTime = Now
                                timediff = currTime.Subtract(timeStart)
                                TimeDiffMs = timediff.Milliseconds + (timediff.Seconds * 1000)

                            Loop While (serialPort.BytesToRead = 0) And (TimeDiffMs < WaitMS)

                            If TimeDiffMs >= WaitMS Then

                                gLogManager.OutputHSLog("..Transmit fail with no echo/additional data after " & TimeDiffMs.ToString & "ms waiting for " & (iRxBytes - 1).ToString & " bytes", 2)

                                FailCode = 2
                                gSerialDataBlock = False
                                Exit For

                            End If

                        End If

                        serialPort.Read(Buffer, 0, 1)
                        gSerialDataBlock = False

                        ' Bytes at data positions must echo what was just written; a mismatch
                        ' hands the stray byte to the parse buffer and ends the attempt with code
                        ' 3.
                        If ((sCmdSent.Length > 0) And (iEchoBytesExpected <= UBound(LenSplit))) Then

                            If (Not (Buffer(0) = BufferOut(0))) Then

                                FailCode = 3
                                gLogManager.OutputHSLog("..Transmit fail with echo mismatch. Expecting " & Hex(BufferOut(0)) & " got " & Hex(Buffer(0)), 2)
                                InsertSerialData(Buffer(0))

                                Exit For

                            End If
                        End If

                        ' This is the ACK/NAK position. When LenBytesToGo is positive, an ACK
                        ' returns the collected reply at once, while a NAK (21) or any other byte
                        ' sets a fail code and lets the loop run out. When LenBytesToGo is zero, a
                        ' non-ACK byte is only logged, and a NAK sets code 21.
                        If iEchoBytesExpected = LenBytesToGo Then

                            ' if we expect ACK/NAK after pre-payload or after payload
                            If LenBytesToGo > 0 Then

                                If (Buffer(0) = 6) Then
                                    gPLMInSendCommand = False
                                    gSerialDataBlock = False

                                    FailCode = 0
                                    Return ReturnData

                                ElseIf (Buffer(0) = 21) Then
                                    gLogManager.OutputHSLog("..Got NAK for command", 2)
                                    FailCode = 21

                                Else
                                    gLogManager.OutputHSLog("..Got junk instead of ACK/NAK for command", 2)
                                    FailCode = 1
                                End If
                            Else
                                ' we expected the ACK/NAK but it wasn't there..
                                If (Buffer(0) <> &H6) Then
                                    If (Buffer(0) = &H15) Then
                                        gLogManager.OutputHSLog("..Got NAK for command", 2)
                                        FailCode = &H15

                                    Else
                                        gLogManager.OutputHSLog("..Got junk instead of ACK/NAK for command", 2)

                                    End If
                                End If
                            End If

                        Else

                            ' Other positions collect reply bytes. With data, only positions after
                            ' the last data byte are added; with no data, every byte read is
                            ' added. The return at the final position here is reached only when
                            ' the ACK/NAK was checked at position 0.
                            If sCmdSent.Length > 0 Then

                                If iEchoBytesExpected > UBound(LenSplit) Then

                                    If ReturnData.Length > 0 Then
                                        ReturnData = ReturnData & " "
                                    End If
                                    ReturnData = ReturnData & HexDigits2(Buffer(0))

                                End If

                            Else

                                If ReturnData.Length > 0 Then
                                    ReturnData = ReturnData & " "
                                End If

                                ReturnData = ReturnData & HexDigits2(Buffer(0))

                            End If
                            If iEchoBytesExpected = iRxBytes - 1 Then

                                gPLMInSendCommand = False
                                gSerialDataBlock = False

                                FailCode = 0
                                Return ReturnData

                            End If

                        End If

                    Next

                End If

                ' With NAKIsOk, a NAK ends the call at once with code 1 and an empty string
                ' instead of a retry.
                If (NAKIsOk = True) And (FailCode = &H15) Then

                    FailCode = 1
                    gPLMInSendCommand = False
                    gSerialDataBlock = False

                    Return ""


                End If

                ' STX NAKs and STX/command echo mismatches set bNAKSTX, so they repeat without
                ' using up a retry. Timeouts, data echo mismatches, command NAKs and junk bytes
                ' each use one.
                If bNAKSTX = False Then iNumRetries = iNumRetries + 1

                If iNumRetries < MaxRetries Then

                    gLogManager.OutputHSLog("..Retry required.  Pausing " & InitPLMClearDelay.ToString & "ms for PLM to clear...", 2)

                    timeStart = Now()
                    Do
                        Thread.Sleep(10)
                        currTime = Now
                        timediff = currTime.Subtract(timeStart)
                        TimeDiffMs = timediff.Milliseconds + (timediff.Seconds * 1000)
                    Loop While (TimeDiffMs < InitPLMClearDelay)

                End If

            End While
        Catch ex As Exception

            ' An exception ends all retries; the lock is released in Finally, and the flags are
            ' cleared below before the empty string is returned.
            FailCode = 1
            gLogManager.ReportError("PLM_SendHex", ex)

        Finally
            Monitor.Exit(PLM_InBuffer)
        End Try


        ' Reached when the retries run out or after an exception; FailCode keeps the last
        ' attempt's code.
        gPLMInSendCommand = False
        gSerialDataBlock = False

        Return ""

    End Function

    ''' <summary>
    ''' Writes a link record with the 0x6F command. The data is a control byte (0x41 on the slave-of
    ''' branch, 0x40 on the master-of branch), a link byte, the group, three address bytes taken
    ''' from InsteonID at offsets 0, 3 and 6, and three zero bytes. InsteonID must therefore be in
    ''' the dotted form XX.XX.XX, or Substring throws. A NAK is accepted without retry, and FailCode
    ''' is not examined.
    ''' </summary>
    Private Sub PLM_AddID(ByVal InsteonID As String, ByVal iGrpNum As Integer, ByVal AddSlaveLink As Boolean)

        Dim FailCode As Integer
        Dim Response As String
        Dim tmpLinkByte As String

        Response = ""

        gLogManager.OutputHSLog("Calling PLM_AddID for " & InsteonID & " " & iGrpNum.ToString & " " & AddSlaveLink.ToString, 2)

        If AddSlaveLink Then

            ' adding slaveof link
            tmpLinkByte = HexDigits2(&HA2)
            Response = PLM_SendHex("6F", "41 " & tmpLinkByte & " " & HexDigits2(iGrpNum) & " " & InsteonID.Substring(0, 2) & " " & InsteonID.Substring(3, 2) & " " & InsteonID.Substring(6, 2) & " 00 00 00", 0, FailCode, , True)

        Else

            ' adding masterof link
            tmpLinkByte = HexDigits2(&HF2)
            Response = PLM_SendHex("6F", "40 " & tmpLinkByte & " " & HexDigits2(iGrpNum) & " " & InsteonID.Substring(0, 2) & " " & InsteonID.Substring(3, 2) & " " & InsteonID.Substring(6, 2) & " 00 00 00", 0, FailCode, , True)

        End If

    End Sub

    ''' <summary>
    ''' Sends the same 0x6F layout as PLM_AddID but with control byte 0x80 on both branches;
    ''' DelSlaveLink only chooses whether link byte 0xA2 or 0xF2 is sent.
    ''' </summary>
    Private Sub PLM_RemoveID(ByVal InsteonID As String, ByVal iGrpNum As Integer, ByVal DelSlaveLink As Boolean)

        Dim FailCode As Integer
        Dim Response As String
        Dim tmpLinkByte As String

        Response = ""
        tmpLinkByte = ""

        gLogManager.OutputHSLog("Calling PLM_RemoveID for " & InsteonID & " " & iGrpNum.ToString & " " & DelSlaveLink.ToString, 2)

        If DelSlaveLink Then

            tmpLinkByte = HexDigits2(&HA2)
            Response = PLM_SendHex("6F", "80 " & tmpLinkByte & " " & HexDigits2(iGrpNum) & " " & InsteonID.Substring(0, 2) & " " & InsteonID.Substring(3, 2) & " " & InsteonID.Substring(6, 2) & " 00 00 00", 0, FailCode, , True)

        Else

            tmpLinkByte = HexDigits2(&HF2)
            Response = PLM_SendHex("6F", "80 " & tmpLinkByte & " " & HexDigits2(iGrpNum) & " " & InsteonID.Substring(0, 2) & " " & InsteonID.Substring(3, 2) & " " & InsteonID.Substring(6, 2) & " 00 00 00", 0, FailCode, , True)

        End If

    End Sub


    ''' <summary>
    ''' Runs both on the port's DataReceived event and directly from PLM_SendHex with Nothing
    ''' arguments; exceptions are swallowed. While a send on another thread holds PLM_InBuffer it
    ''' returns at once, as the sender reads what arrives.
    ''' </summary>
    Private Sub PLM_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles serialPort.DataReceived

        Dim iRxBytes As Integer
        iRxBytes = 0

        ' don't run during command responses
        If gSerialDataBlock = True Then

            Exit Sub

        End If

        ' TryEnter fails while PLM_SendHex on another thread holds the lock. The same thread
        ' re-enters because Monitor locks are reentrant, which is how the settle loop in
        ' PLM_SendHex gets through.
        If Not Monitor.TryEnter(PLM_InBuffer) Then Exit Sub
        Try

            Do While (True)

                If (serialPort.BytesToRead > 0) Then

                    ' Treats PLM_InBuffer as 1024 bytes and asks for no more than the space left
                    ' past PLM_InBufferLen.
                    iRxBytes = serialPort.Read(PLM_InBuffer, PLM_InBufferLen, 1024 - PLM_InBufferLen)

                    PLM_InBufferLen = PLM_InBufferLen + iRxBytes
                    ' Every read moves this timestamp; the settle wait in PLM_SendHex measures
                    ' silence against it.
                    gLastDataReceivedTime = Now

                End If

                ' Parsing is skipped while a send is in progress. Otherwise, messages are removed
                ' until PLM_ProcessInBuffer reports it needs more data or at most one byte is
                ' left.
                If (((PLM_InBufferLen > 1)) And (gPLMInSendCommand = False)) Then
                    'process data
                    Do
                    Loop While PLM_ProcessInBuffer() And (PLM_InBufferLen > 1)

                End If
                ' Loops again when more bytes arrived during parsing, so one event can drain a
                ' burst.
                If Not (serialPort.BytesToRead > 0) Then Exit Do
            Loop
        Catch ex As Exception
        Finally
            Monitor.Exit(PLM_InBuffer)
        End Try

    End Sub

    ''' <summary>
    ''' Appends one byte at PLM_InBufferLen. PLM_SendHex calls it while holding PLM_InBuffer to pass
    ''' on bytes that were not the expected echo.
    ''' </summary>
    Public Sub InsertSerialData(ByVal Data As Byte)

        PLM_InBuffer(PLM_InBufferLen) = Data
        PLM_InBufferLen = PLM_InBufferLen + 1


    End Sub


    ''' <summary>
    ''' Parses at most one message from the front of PLM_InBuffer, where byte 0 is the STX and byte
    ''' 1 the message type. Returns True when it consumed something, so callers loop. Returns False
    ''' when the buffer holds too little for the message type at its front, or after an exception.
    ''' </summary>
    Public Function PLM_ProcessInBuffer() As Boolean

        ' PLM Response Cases
        ' i.   6                           - simple ack
        ' ii.  21                          - simple nak
        ' iii  2 (50 | 51) XX XX XX FF XX  - 50 insteon standard receive, 51 insteon extended reveive
        ' iv.  2 (52)  XX XX               - 52 x10
        '      2 (53)  XX XX XX XX XX XX   - 53 all link completed
        ' v.   2 (54)  XX                  - 54 button press (user initiated)

        Dim Response As String
        Dim ExtraData As Integer
        Dim InBufPtr As Integer
        Dim iOutIndex As Integer
        Dim strCleared As String

        Dim strEventCode As String
        Dim bIsDup As Boolean

        Response = ""
        strEventCode = ""

        bIsDup = False

        ExtraData = 0
        InBufPtr = 0
        strCleared = ""

        Try

            ' Drops leading bytes one at a time until an STX is at the front, logging what was
            ' thrown away; a single leftover byte is kept even when it is not an STX.
            While ((PLM_InBufferLen > 1) And (Not (PLM_InBuffer(0) = &H2)))

                strCleared = strCleared & " " & HexDigits2(PLM_InBuffer(0))

                For iOutIndex = 0 To PLM_InBufferLen

                    PLM_InBuffer(iOutIndex) = PLM_InBuffer(iOutIndex + 1)

                Next

                PLM_InBufferLen = PLM_InBufferLen - 1
                InBufPtr = InBufPtr + 1

            End While

            If InBufPtr > 0 Then gLogManager.OutputHSLog("PLM_ProcessInBuffer - Cleared: " & strCleared & " to locate next possible STX", 3)

            ' Fewer than two bytes cannot show the message type, so the caller waits for more
            ' data.
            If PLM_InBufferLen < 2 Then

                ' We have nothing worth being in the buffer.  Settle.
                Return False

            End If

            Select Case PLM_InBuffer(1)

                ' Eleven bytes are needed before anything is parsed. Then 0x50 carries 9 bytes
                ' after STX and type (11 in all) and 0x51 carries 23 (25 in all), so an incomplete
                ' 0x51 keeps waiting at the second check.
                Case &H50, &H51

                    ' we don't have the full command payload yet.  Bail out
                    ' and try again when there's more data in the buffer.
                    If (PLM_InBufferLen < 11) Then

                        Return False

                    End If

                    If PLM_InBuffer(1) = &H50 Then

                        ExtraData = 9

                    Else

                        ExtraData = 23

                    End If

                    If (PLM_InBufferLen < ExtraData + 2) Then

                        Return False

                    End If

                    ' Response holds only the bytes after STX and type, as space-separated hex.
                    Response = AssembleHexString(PLM_InBuffer, 2, ExtraData)

                    bIsDup = False

                    ' debounce repeat insteon events (PLM F/W 1.39 occasionally triggers repeat events)
                    ' the min: the device state change events can produce the same command packet
                    ' multiple times in a row when actions on close buttons are pressed in rapid succession.
                    ' (i.e. triple tap... 3 double presses or whatever).  If we get a repeat of the exact
                    ' same command we just processed within the last second, whack it for being
                    ' probable trash...
                    ' I think 1 sec should be low enough to catch false burst repeats from the PLM
                    ' while being high enough to be unlikely to catch a false repeat event.  We'll tune
                    ' it later I guess...
                    If ((gstrLastPLMMessage.Length > 2) AndAlso (Response.Substring(0, Response.Length - 2) = gstrLastPLMMessage.Substring(0, gstrLastPLMMessage.Length - 2)) AndAlso (DateDiff(DateInterval.Second, gLastPLMMessageTime, Now()) < 1)) Then bIsDup = True

                    ' bIsDup is set above when this message matches the previous one in all but
                    ' its final two hex characters and less than one second, by DateDiff, has
                    ' passed. A suppressed repeat still refreshes the time, so a run of closely
                    ' spaced repeats stays suppressed. The saved text changes only when a message
                    ' is processed, and PLM_SendHex clears it at the start of every send.
                    If Not bIsDup Then

                        ' Byte 8 of the buffer, the seventh byte of Response, chooses the event
                        ' code prefix through MakePLMEventCode.
                        strEventCode = MakePLMEventCode(PLM_InBuffer(8))

                        gLogManager.OutputHSLog("PLM_ProcessInBuffer received STX 0x50 (Raw Insteon Rec):" & DecodeRawReceive(strEventCode & " " & Response), 2)
                        ProcessRawReceive(strEventCode & " " & Response)

                        ' push it over to the debouncer system
                        gstrLastPLMMessage = Response
                        gLastPLMMessageTime = Now

                    Else

                        gLogManager.OutputHSLog("PLM_ProcessInBuffer received STX 0x50 (Raw Insteon Rec): Debouncing repeat.", 3)
                        gLastPLMMessageTime = Now

                    End If

                    ' Removes STX, type and the 9 or 23 bytes, for a suppressed repeat as well.
                    ConsumePLMBuffer(ExtraData)

                    Return True

                Case &H52

                    ' Needs STX, type and two bytes; both bytes are passed on as Byte values after
                    ' the hex round trip.
                    If (PLM_InBufferLen < 4) Then

                        gLogManager.OutputHSLog("PLM_ProcessInBuffer received STX 0x52, but the command payload is incomplete, waiting.." & Response, 3)

                        Return False


                    End If

                    Response = AssembleHexString(PLM_InBuffer, 2, 2)

                    gLogManager.OutputHSLog("PLM_ProcessInBuffer received STX 0x52 (Raw X10 Rec):" & Response, 2)
                    Me.ProcessPLMX10(CType(HexToDec(Response.Substring(0, 2)), Byte), CType(HexToDec(Response.Substring(3, 2)), Byte))

                    ConsumePLMBuffer(2)

                    Return True

                Case &H53

                    If (PLM_InBufferLen < 10) Then

                        gLogManager.OutputHSLog("PLM_ProcessInBuffer received STX 0x53, but the command payload is incomplete, waiting.." & Response, 3)

                        Return False


                    End If

                    Response = AssembleHexString(PLM_InBuffer, 2, 10)
                    gLogManager.OutputHSLog("PLM_ProcessInBuffer received STX 0x53 (Link Completed):" & Response, 2)
                    ' Removes ten bytes in all, because ConsumePLMBuffer adds STX and type to the
                    ' 8.
                    ConsumePLMBuffer(8)

                    If gGlobalTapAddMode Then

                        ' Considering every STX 0x53 Link Completed event while tap-add
                        ' mode is active as a new device requesting addition
                        Dim tapaddID As String = ""
                        Dim tapaddGrp As String = ""
                        Dim tapaddDevType As String = ""
                        Dim tapaddDevName As String = ""


                        ' Response bytes 2 to 4 give the dotted device address, bytes 5 and 6 the
                        ' device type key for GetInsteonDeviceName, and byte 7 the group. They are
                        ' read by character offset, three characters per byte.
                        tapaddID = Response.Substring(6, 2) & "." & Response.Substring(9, 2) & "." & Response.Substring(12, 2)
                        tapaddDevType = Response.Substring(15, 2) & Response.Substring(18, 2)
                        tapaddGrp = Response.Substring(21, 2)

                        tapaddDevName = Me.GetInsteonDeviceName(tapaddDevType)

                        gLogManager.OutputHSLog("Considering link complete as a tap-add request from device " & tapaddID & " (" & tapaddDevName & ")", 1)

                        gTapAddLastDeviceType = tapaddDevName

                        ' Each link-completed message in tap-add mode replaces gBkUpdate with a
                        ' new BackgroundUpdate and starts job 8 on it; the device name includes
                        ' the current gTapAddModeDevices count.
                        gBkUpdate = New BackgroundUpdate(Me)

                        gBkUpdate.SetTapAddJobData(tapaddID, "Tap-Added " & tapaddDevName & Str(gTapAddModeDevices), tapaddDevType, tapaddGrp)
                        gBkUpdate.StartJob(8)

                    End If


                    Return True

                Case &H54

                    ' Consumes STX, type and one byte, three in all.
                    Response = AssembleHexString(PLM_InBuffer, 2, 1)
                    gLogManager.OutputHSLog("PLM_ProcessInBuffer received STX 0x54 (Button Event Report):" & Response, 2)

                    ConsumePLMBuffer(1)

                    Return True

                Case &H55

                    gLogManager.OutputHSLog("PLM_ProcessInBuffer received STX 0x55 (Hard PLM Reset)" & Response, 2)
                    ' Removes only STX and type.
                    ConsumePLMBuffer(0)

                    Return True

                Case &H56

                    ' Needs seven bytes in all: STX, type and five more.
                    If (PLM_InBufferLen < 7) Then

                        gLogManager.OutputHSLog("PLM_ProcessInBuffer received STX 0x56, but the command payload is incomplete, waiting." & Response, 3)

                        Return False

                    End If
                    Response = AssembleHexString(PLM_InBuffer, 2, 5)
                    gLogManager.OutputHSLog("PLM_ProcessInBuffer received STX 0x56 (Clean up failure):" & Response, 2)
                    ConsumePLMBuffer(5)

                    Return True

                Case &H57

                    ' Needs twelve bytes in all: STX, type and ten more.
                    If (PLM_InBufferLen < 12) Then

                        gLogManager.OutputHSLog("PLM_ProcessInBuffer received STX 0x57, but the command payload is incomplete, waiting." & Response, 3)

                        Return False


                    End If
                    Response = AssembleHexString(PLM_InBuffer, 2, 10)
                    gLogManager.OutputHSLog("PLM_ProcessInBuffer received STX 0x57 (Link Record Report):" & Response, 2)
                    ConsumePLMBuffer(10)
                    Return True

                ' For an unknown type after an STX, the whole buffer is logged and all of it is
                ' discarded, since ConsumePLMBuffer adds two to the count.
                Case Else
                    Response = AssembleHexString(PLM_InBuffer, 0, PLM_InBufferLen)
                    gLogManager.OutputHSLog("PLM_ProcessInBuffer - Unknown command followed STX, Discarding " & Response, 2)

                    ConsumePLMBuffer(PLM_InBufferLen - 2)

                    Return True

            End Select

        Catch ex As Exception

            gLogManager.ReportError("PLM_ProcessInBuffer", ex)

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Removes one message from the front. iExtraDataSize counts the bytes after STX and type, so
    ''' two are added. For example, with 15 bytes buffered, ConsumePLMBuffer(9) removes 11 and moves
    ''' the remaining 4 to positions 0 to 3. Asking for more than is buffered empties the buffer
    ''' with a warning.
    ''' </summary>
    Public Sub ConsumePLMBuffer(ByVal iExtraDataSize As Integer)

        Dim lpnt2 As Integer

        iExtraDataSize = iExtraDataSize + 2


        ' if we're clearing older than the beginning of the buffer, buffer cleared or invalid param.  Bail
        If (iExtraDataSize > PLM_InBufferLen) Then
            gLogManager.OutputHSLog("WARNING: Attempt to unbuffer more data than available in [ConsumePLMBuffer].  We had " & CType(PLM_InBufferLen, String) & " and tried to consume " & CType(iExtraDataSize, String) & ".", 2)
            PLM_InBufferLen = 0
            Exit Sub

            ' if we just want to clear the buffer completely, skip the move and bail
        ElseIf iExtraDataSize = PLM_InBufferLen Then

            PLM_InBufferLen = 0
            Exit Sub

        End If

        For lpnt2 = 0 To PLM_InBufferLen - iExtraDataSize - 1

            PLM_InBuffer(lpnt2) = PLM_InBuffer(lpnt2 + iExtraDataSize)

        Next
        PLM_InBufferLen = PLM_InBufferLen - iExtraDataSize

    End Sub

    ''' <summary>
    ''' Maps flag byte 0x20 to "04" and every other value to "01"; the result is prefixed to the raw
    ''' receive text.
    ''' </summary>
    Function MakePLMEventCode(ByVal Flags As Byte) As String

        Select Case Flags

            Case &H20

                MakePLMEventCode = "04"

            Case Else

                MakePLMEventCode = "01"

        End Select

    End Function

    ''' <summary>
    ''' Joins the HexDigits2 text of Len bytes starting at StartOffset with single spaces, with no
    ''' leading or trailing space; a Len of zero gives an empty string. PLM_ProcessInBuffer relies
    ''' on each byte taking three characters with its separator when it slices Response.
    ''' </summary>
    Function AssembleHexString(ByVal Values() As Byte, ByVal StartOffset As Integer, ByVal Len As Integer) As String
        Dim lpnt As Integer
        Dim OutString As String

        OutString = ""
        lpnt = 0

        For lpnt = StartOffset To StartOffset + Len - 1

            If (Not OutString.Length = 0) Then OutString = OutString & " "

            OutString = OutString & HexDigits2(Values(lpnt))

        Next

        AssembleHexString = OutString

    End Function

    ''' <summary>
    ''' Counts entries 1 to 254 of gLinkAddressAllocated that are zero; entry 0 is never counted,
    ''' matching the range GetUnusedLinkAddress hands out.
    ''' </summary>
    Public Function CountUnusedLinkAddresses() As Integer

        Dim lpnt As Integer
        Dim iOpenLinks As Integer

        iOpenLinks = 0

        For lpnt = 1 To 254

            If gLinkAddressAllocated(lpnt) = 0 Then

                iOpenLinks = iOpenLinks + 1

            End If

        Next

        Return iOpenLinks

    End Function

    ''' <summary>
    ''' First fit: returns the lowest free slot from 1 to 254 and marks it with AllocationType, or
    ''' returns -1 when all are taken. A zero AllocationType leaves the slot looking free, so the
    ''' same number would be handed out again.
    ''' </summary>
    Public Function GetUnusedLinkAddress(ByVal AllocationType As Integer) As Integer

        Dim lpnt As Integer

        For lpnt = 1 To 254

            If gLinkAddressAllocated(lpnt) = 0 Then

                gLogManager.OutputHSLog("Found unused link #" & Str(lpnt) & " in our address space, assigning for use.", 1)
                gLinkAddressAllocated(lpnt) = AllocationType
                Return lpnt

            End If

        Next

        gLogManager.OutputHSLog("Warning: No free Insteon group IDs are available for programming new devices/groups!", 1)

        Return -1

    End Function

End Class
