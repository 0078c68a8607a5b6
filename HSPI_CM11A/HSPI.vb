' Drives an X10 power-line interface over a serial port. Callers either queue commands with Exec
' or send one at once with ExecWait, and a background loop started by InitModule drains the queue
' and polls for bytes the interface sends on its own. SendCommand turns a house letter, a
' "+"-joined device list and a function into address and function packets, and SendIt carries each
' packet through the checksum and acknowledge handshake. A polled or unexpected request byte of
' 90, 91 or 165 goes through uploadcheck to GetUpload, getmacro or SendDate, and GetUpload decodes
' received buffers into callback.X10Event calls. InitModule must run before anything else, because
' it builds the code tables and opens the port every other routine uses.
Imports Thread = System.Threading.Thread


Public Class HSPI

    ''' <summary>
    ''' Opened by InitModule and shared by the polling thread and ExecWait callers, which coordinate
    ''' their use of it through gCommLock and the monitor on Me.
    ''' </summary>
    Private WithEvents rscomm As Rs232
    ''' <summary>
    ''' Object given to RegisterCallback; GetUpload calls its X10Event method late-bound, so any
    ''' object with a matching method works.
    ''' </summary>
    Private callback As Object
    Private gCheckThread As Thread
    ''' <summary>
    ''' Serializes whole commands. The queue thread holds it across SendCommand or ClearMem and
    ''' across each poll, and ExecWait holds it across its SendCommand, so the packets of one
    ''' command are never interleaved with those of another.
    ''' </summary>
    Private ReadOnly gCommLock As New Object
    Public gCommDebug As Short
    ''' <summary>
    ''' Set by ShutdownX10; CheckThread tests it at the top of each pass and leaves its loop.
    ''' </summary>
    Public gShutDown As Boolean
    Public gNoSend As Boolean
    Public gDownloadSize As Short
    Public gAutoDownload As Short
    ''' <summary>
    ''' Last result code: ERR_NONE or ERR_SEND after SendCommand, and ERR_INIT when InitModule gets
    ''' no status reply.
    ''' </summary>
    Private status_Renamed As Short
    ''' <summary>
    ''' Read as a string from the settings in InitModule; SendIt compares it with "0" to decide
    ''' whether to pump window messages while waiting for an ack.
    ''' </summary>
    Public Mode486 As String
    Public IfaceType As Short
    ''' <summary>
    ''' Last request byte (90, 91 or 165) that CheckThread saw while polling.
    ''' </summary>
    Private gDoUpload As Byte

    Private Fired As Boolean

    ''' <summary>
    ''' One queued Exec call, replayed field by field into SendCommand by CheckThread.
    ''' </summary>
    Private Structure q_entry
        Dim hcc As String
        Dim dv As String
        Dim cm As Short
        Dim br As Short
        Dim d1 As Short
        Dim d2 As Short
    End Structure

    Private Structure POINTAPI
        Dim x As Integer
        Dim y As Integer
    End Structure

    Private Structure msg
        Dim hwnd As Integer
        Dim message As Integer
        Dim wParam As Integer
        Dim lParam As Integer
        Dim time As Integer
        Dim pt As POINTAPI
    End Structure

    Private Structure sec_attr
        Dim size_Renamed As Integer
        Dim attr As Integer
        Dim inherit As Integer
    End Structure

    Private Structure LARGE_INTEGER
        Dim LowPart As Integer
        Dim HighPart As Integer
    End Structure

    ''' <summary>
    ''' House nibble that SetInterface places in the high bits of the last clock byte; InitModule
    ''' sets it to HA.
    ''' </summary>
    Private ghousecode As Short
    Private gBlinkLight As Short
    Private gNext As Short
    ''' <summary>
    ''' Set to 1 while SendIt owns the port and reset to 0 on both its success and failure exits.
    ''' </summary>
    Public gbusy As Short
    ''' <summary>
    ''' Set to 1 while GetUpload or getmacro reads an upload, and reset at their GetDone labels,
    ''' timeouts included.
    ''' </summary>
    Private gUpLoad As Short
    ''' <summary>
    ''' Addresses collected from the current upload, joined with "+", for example "A1+A3"; GetUpload
    ''' clears it after each function it reports.
    ''' </summary>
    Private gUpLoadHouseDevice As String
    Private gUpLoadFunction As Short
    Private gUpLoadExtra As Short
    Private gUpLoadData2 As String
    Private gUpLoadHouseCode As String
    ''' <summary>
    ''' Set to 1 during InitModule so uploads seen then are decoded but not reported through
    ''' callback.
    ''' </summary>
    Private gInitializing As Short
    Public gmoduleOK As Boolean
    Private msloops As Integer
    Private gLastHC As String
    Private gLastDC As String

    ''' <summary>
    ''' Capacity of the command ring: indices wrap at QMAX, so at most 50 entries are held at once.
    ''' </summary>
    Private Const QMAX As Short = 50
    Private gCmdQueue(QMAX) As q_entry
    ''' <summary>
    ''' gQtail is the next entry to send, gQhead the next free slot and gQsize the count; the three
    ''' change only under SyncLock gCmdQueue.
    ''' </summary>
    Private gQtail As Short
    Private gQhead As Short
    Private gQsize As Short

    ''' <summary>
    ''' Lookup for a 4-bit preset level, used in both directions. SendCommand maps the level through
    ''' it before shifting it into the high nibble, and GetUpload maps the received nibble back. For
    ''' example, 4 becomes 2 and 2 becomes 4.
    ''' </summary>
    Private gReverse As Object

    Private Const HOUSE_CODE_A As Short = 6
    Private gHouseCodes As Object

    ''' <summary>
    ''' Four-bit code for each house letter, placed in the high nibble of address and function
    ''' bytes. gHouseCodes indexes these by letter position (A=1), and the same values serve device
    ''' numbers 1 to 16 in the low nibble.
    ''' </summary>
    Private Const HA As Short = 6
    Private Const HB As Short = 14
    Private Const hc As Short = 2
    Private Const HD As Short = 10
    Private Const HE As Short = 1
    Private Const HF As Short = 9
    Private Const HG As Short = 5
    Private Const HH As Short = 13
    Private Const hi As Short = 7
    Private Const HJ As Short = 15
    Private Const HK As Short = 3
    Private Const HL As Short = 11
    Private Const HM As Short = 0
    Private Const HN As Short = 8
    Private Const HO As Short = 4
    Private Const HP As Short = 12

    ''' <summary>
    ''' Inverse of HA to HP: indexed by a received nibble it gives the house letter, so nibble 6
    ''' yields "A" because HA is 6; gDeviceStrings does the same for device numbers.
    ''' </summary>
    Private gHouseStrings As Object
    Private Const HAST As String = "A"
    Private Const HBST As String = "B"
    Private Const HCST As String = "C"
    Private Const HDST As String = "D"
    Private Const HEST As String = "E"
    Private Const HFST As String = "F"
    Private Const HGST As String = "G"
    Private Const HHST As String = "H"
    Private Const HIST As String = "I"
    Private Const HJST As String = "J"
    Private Const HKST As String = "K"
    Private Const HLST As String = "L"
    Private Const HMST As String = "M"
    Private Const HNST As String = "N"
    Private Const host As String = "O"
    Private Const HPST As String = "P"

    Private gDeviceStrings As Object
    Private Const DAST As String = "1"
    Private Const DBST As String = "2"
    Private Const DCST As String = "3"
    Private Const DDST As String = "4"
    Private Const DEST As String = "5"
    Private Const DFST As String = "6"
    Private Const DGST As String = "7"
    Private Const DHST As String = "8"
    Private Const DIST As String = "9"
    Private Const DJST As String = "10"
    Private Const DKST As String = "11"
    Private Const DLST As String = "12"
    Private Const DMST As String = "13"
    Private Const DNST As String = "14"
    Private Const DOST As String = "15"
    Private Const DPST As String = "16"

    Private gHouseFunctions As Object
    Private Const HF0 As String = "ALL UNITS OFF"
    Private Const HF1 As String = "ALL LIGHTS ON"
    Private Const HF2 As String = "ON"
    Private Const HF3 As String = "OFF"
    Private Const HF4 As String = "DIM"
    Private Const HF5 As String = "BRIGHT"
    Private Const HF6 As String = "ALL LIGHTS OFF"
    Private Const HF7 As String = "EXTENDED CODE"
    Private Const HF8 As String = "HAIL REQUEST"
    Private Const HF9 As String = "HAIL ACK"
    Private Const HF10 As String = "PRESET DIM 1"
    Private Const HF11 As String = "PRESET DIM 2"
    Private Const HF12 As String = "X DATA XFER"
    Private Const HF13 As String = "STATUS ON"
    Private Const HF14 As String = "STATUS OFF"
    Private Const HF15 As String = "STATUS REQUEST"

    ''' <summary>
    ''' Function numbers carried in the low nibble of a function byte. C_CLEAR_MEM (16) is never
    ''' sent as a function; it only tells CheckThread to run ClearMem.
    ''' </summary>
    Private Const C_ALL_UNITS_OFF As Short = 0
    Private Const C_ALL_LIGHTS_ON As Short = 1
    Private Const C_ON As Short = 2
    Private Const C_OFF As Short = 3
    Private Const C_DIM As Short = 4
    Private Const C_BRIGHT As Short = 5
    Private Const C_ALL_LIGHTS_OFF As Short = 6
    Private Const C_EXTENDED As Short = 7
    Private Const C_HAIL_REQ As Short = 8
    Private Const C_HAIL_ACK As Short = 9
    Private Const C_PRE_SET_DIM1 As Short = 10
    Private Const C_PRE_SET_DIM2 As Short = 11
    Private Const C_EXTENDED_DATA_TRANSFER As Short = 12
    Private Const C_STATAUS_ON As Short = 13
    Private Const C_STATUS_OFF As Short = 14
    Private Const C_STATUS_REQUEST As Short = 15
    Private Const C_CLEAR_MEM As Short = 16

    Private sec As sec_attr
    ''' <summary>
    ''' Extra passes SendCommand makes after a failed send; with 3, a command is tried at most four
    ''' times.
    ''' </summary>
    Public SendRetryCountVal As Short = 3

    Private Const ERR_NONE As Integer = 0
    Private Const ERR_SEND As Integer = 1
    Private Const ERR_INIT As Integer = 2


    ''' <summary>
    ''' Closes the port first and ignores any exception from that, for example when InitModule never
    ''' opened it. It then sets gShutDown so CheckThread ends its loop on its next pass.
    ''' </summary>
    Public Sub ShutdownX10()
        Try
            rscomm.Close()
        Catch ex As Exception

        End Try
        gShutDown = True

    End Sub

    Public Function name() As String
        name = "X10 CM11A/CM12U"
    End Function

    Public Function Capabilities() As Integer
        Capabilities = 1
    End Function


    ''' <summary>
    ''' Keeps frm for X10Event reports and sets hs from frm.GetHSIface(). InitModule reads its
    ''' settings through hs, so this call has to come before InitX10.
    ''' </summary>
    Public Function RegisterCallback(ByVal frm As Object) As Object
        callback = frm
        hs = frm.GetHSIface()
    End Function


    Public Function AccessLevel() As Integer
        AccessLevel = 1
    End Function


    ''' <summary>
    ''' Returns the value InitX10 stored: 0 after a successful start and 2 after a failed one.
    ''' </summary>
    Public Function InterfaceStatus() As Integer
        InterfaceStatus = gInterfaceStatus
    End Function

    Public Sub ConfigX10()
        MsgBox("There is no configuration for this plug-in.", MsgBoxStyle.OKOnly + MsgBoxStyle.Information, "CM11A Plugin")
    End Sub

    ''' <summary>
    ''' InitModule signals success with an empty string, so any text counts as a failure message and
    ''' is returned to the caller unchanged.
    ''' </summary>
    Public Function InitX10(ByVal port As Long) As String
        Dim s As String
        s = InitModule(port)
        If s <> "" Then
            gInterfaceStatus = 2
        Else
            gInterfaceStatus = 0
        End If
        InitX10 = s
    End Function

    ''' <summary>
    ''' Adds a command to the ring without touching the port, so the caller never waits; CheckThread
    ''' sends it later in arrival order. When gQsize already equals QMAX the call is dropped without
    ''' any report. Example: with gQhead at 49, the entry goes into slot 49 and gQhead wraps to 0.
    ''' </summary>
    Public Sub Exec(ByVal dvclass As Object, ByVal housecode As String, ByVal devicecode As String, ByVal command As Integer, ByVal dimpercent As Integer, ByVal data1 As Integer, ByVal data2 As Integer)
        SyncLock gCmdQueue
        If gQsize < QMAX Then
            gCmdQueue(gQhead).hcc = housecode
            gCmdQueue(gQhead).dv = devicecode
            gCmdQueue(gQhead).cm = command
            gCmdQueue(gQhead).br = dimpercent
            gCmdQueue(gQhead).d1 = data1
            gCmdQueue(gQhead).d2 = data2
            gQhead = gQhead + 1
            If gQhead >= QMAX Then gQhead = 0
            gQsize = gQsize + 1
        End If
        End SyncLock
    End Sub

    Public Function ExecWait(ByVal dv As Object, ByVal housecode As String, ByVal devicecode As String, ByVal command As Integer, ByVal brightness As Integer, ByVal data1 As Integer, ByVal data2 As Integer) As Object

        ' CType to Byte throws OverflowException for data values outside 0 to 255, so such a call
        ' fails before anything is sent.
        Dim c As Short = CType(command, Short)
        Dim b As Short = CType(brightness, Short)
        Dim d1 As Byte = CType(data1, Byte)
        Dim d2 As Byte = CType(data2, Byte)

        ' Sends on the caller's thread, first waiting out any queued command the background loop
        ' is sending; the result is SendCommand's code.
        SyncLock gCommLock
            ExecWait = SendCommand(housecode, devicecode, c, b, d1, d2)
        End SyncLock

        data2 = d2
        data1 = d1
        brightness = b
        command = c

    End Function

    ''' <summary>
    ''' Body of the background thread started by InitModule. It runs until gShutDown is set and
    ''' sends at most one queued entry per pass.
    ''' </summary>
    Private Sub CheckThread()

        Dim i As Integer
        Dim l As Integer
        Dim count As Integer
        Dim buf(1) As Byte
        Dim dum(20) As Byte
        Dim si As Byte
        Dim x As Byte
        Dim d1 As Byte
        Dim d2 As Byte

        Do
            If (gShutDown = True) Then
                Exit Do
            End If

            'check to see if commmand from queue to send
            If gQsize > 0 Then

                SyncLock gCommLock
                    ' An entry queued with command C_CLEAR_MEM wipes the interface memory instead
                    ' of sending an X10 command.
                    If gCmdQueue(gQtail).cm = C_CLEAR_MEM Then
                        ClearMem(True)
                    Else
                        SendCommand(gCmdQueue(gQtail).hcc, gCmdQueue(gQtail).dv, gCmdQueue(gQtail).cm, gCmdQueue(gQtail).br, gCmdQueue(gQtail).d1, gCmdQueue(gQtail).d2)
                    End If
                End SyncLock

                ' The tail advances only after the send returns, so Exec cannot reuse the slot
                ' while it is still being read. A failed send is dropped, not requeued.
                SyncLock gCmdQueue
                    gQtail = gQtail + 1
                    If gQtail >= QMAX Then gQtail = 0
                    gQsize = gQsize - 1
                End SyncLock

            Else

                ' Idle wait between polls when nothing is queued.
                Thread.Sleep(100)

            End If

            ' One byte is polled on every pass, after a queued command or a 100 ms sleep. This
            ' lets interface requests be seen while commands are waiting. The lock keeps the poll
            ' from taking the reply to a send that SendIt makes on another thread. gCommLock comes
            ' first, in the order that ExecWait and the queue take it before SendIt locks Me.
            SyncLock gCommLock
            SyncLock Me
            count = ReadOne(buf)

            If count > 0 Then
                si = buf(0)
                ' Only the three request bytes lead anywhere; any other polled byte is discarded.
                If si = 90 Or buf(0) = 91 Or si = 165 Then
                    gDoUpload = si
                    uploadcheck(si)
                End If
            End If
            End SyncLock
            End SyncLock


        Loop

    End Sub

    ''' <summary>
    ''' Routes a request byte to its handler: 90 to GetUpload, 91 to getmacro and 165 to SendDate;
    ''' other values do nothing. SendIt also calls it with whatever byte arrived in place of a
    ''' checksum.
    ''' </summary>
    Private Sub uploadcheck(ByVal C As Byte)

        If C = 90 Then
            GetUpload()
        ElseIf C = 91 Then
            getmacro()
        ElseIf C = 165 Then
            SendDate()
        End If

    End Sub

    ''' <summary>
    ''' Clears pending input, writes the single byte 139 and treats any byte received within 4
    ''' seconds as proof the interface answers; the reply's content is not checked.
    ''' </summary>
    Private Function CheckStatus() As Boolean
        On Error Resume Next

        Dim s As Short
        Dim dum(20) As Byte
        Dim buf(1) As Byte
        Dim t As Integer

        rscomm.ClearInputBuffer()

        buf(0) = 139
        rscomm.Write(buf)

        ' Timer counts seconds since midnight; storing it in an Integer drops the fraction, and
        ' SecondsSince handles the wrap at midnight.
        t = Timer

        CheckStatus = False
        Do
            s = ReadOne(dum)
            If s > 0 Then
                CheckStatus = True
                Exit Function
            End If
            System.Windows.Forms.Application.DoEvents()
        Loop While (SecondsSince(t) < 4)

    End Function

    ''' <summary>
    ''' Single-byte read used by every wait loop. A -1 from Read means no byte, and any exception
    ''' also counts as none, so callers keep looping until their own timeout. Arrays are references,
    ''' so the byte stored in buf(0) reaches the caller even though buf is passed ByVal.
    ''' </summary>
    Private Function ReadOne(ByVal buf() As Byte) As Integer


        Try
            Dim s As Integer

            s = rscomm.Read(1)

            If Not s = -1 Then
                buf(0) = rscomm.InputStream(0)
                ReadOne = 1
            Else
                ReadOne = 0
            End If

        Catch exc As Exception
            ReadOne = 0
            Return ReadOne

        End Try
    End Function

    Public Function InitModule(ByVal port As Integer) As String

        Dim err As String
        Dim tries As Short
        Dim status As Boolean

        Mode486 = hs.GetINISetting("Settings", "mode486", 0)
        gCommDebug = Val(hs.GetINISetting("Settings", "gCommDebug", 0))
        status_Renamed = 0
        gInitializing = 1

        ' Resets the ring, so entries left from an earlier run are discarded.
        gQhead = 0
        gQtail = 0
        gQsize = 0

        ' Index 0 is a placeholder, so letter position (A=1) and device number (1 to 16) index the
        ' table directly.
        gHouseCodes = New Object() {0, HA, HB, hc, HD, HE, HF, HG, HH, hi, HJ, HK, HL, HM, HN, HO, HP}

        ' HOST names the constant host, since Visual Basic names are case-insensitive.
        gHouseStrings = New Object() {HMST, HEST, HCST, HKST, HOST, HGST, HAST, HIST, HNST, HFST, HDST, HLST, HPST, HHST, HBST, HJST}

        gDeviceStrings = New Object() {DMST, DEST, DCST, DKST, DOST, DGST, DAST, DIST, DNST, DFST, DDST, DLST, DPST, DHST, DBST, DJST}

        gHouseFunctions = New Object() {HF0, HF1, HF2, HF3, HF4, HF5, HF6, HF7, HF8, HF9, HF10, HF11, HF12, HF13, HF14, HF15}

        gReverse = New Object() {0, 8, 4, 12, 2, 10, 6, 14, 1, 9, 5, 13, 3, 11, 7, 15}

        hs.Writelog("Info", "Initializing CM11A/12U on COM port " & port)

        rscomm = New Rs232

        Try
            ' If the port fails to open, the exception message is returned at once and no thread
            ' is started.
            rscomm.Open(port, 4800, 8, Rs232.DataParity.Parity_None, Rs232.DataStopBit.StopBit_1, 4096)
        Catch ex As Exception
            InitModule = ex.Message
            Exit Function
        End Try

        ghousecode = HA

        gbusy = 0

        gUpLoad = 0

        ' Three CheckStatus attempts of up to 4 seconds each, so a silent interface costs about 12
        ' seconds before failing.
        tries = 3

        Do
            status = CheckStatus()
            If status = True Then Exit Do
            tries = tries - 1
        Loop While tries > 0

        If tries = 0 Then
            InitModule = "Unable to communicate with CM11A, no response to status request"
            status_Renamed = ERR_INIT
            gmoduleOK = False
        Else

            ' The clock is set before the thread starts, so the thread's polling cannot take the
            ' reply to the clock packet.
            SendDate()

            ' From here on the port is shared with CheckThread.
            gCheckThread = New Thread(AddressOf CheckThread)
            gCheckThread.Start()

            gUpLoadHouseDevice = ""
            gUpLoadHouseCode = ""
            gInitializing = 0
            gmoduleOK = True

            err = ""
            InitModule = err
        End If

    End Function

    ''' <summary>
    ''' Handles request byte 91 by reading two more bytes, waiting at most about one second, and
    ''' combining the low 7 bits of buf(0) with buf(1) into p. On timeout it jumps to GetDone, where
    ''' only gUpLoad is reset.
    ''' </summary>
    Private Sub getmacro()

        Dim p As Short  'pointer to location in the data buffer
        Dim buf(2) As Byte
        Dim cc As Short
        Dim t As Integer
        Dim temp As Short
        Dim result As Integer
        Dim tempstring As String
        Dim success As Boolean
        Dim x As Short
        Dim dum(1) As Byte

        On Error Resume Next
        gUpLoad = 1


        t = Timer
        cc = 0

        Do
            result = ReadOne(dum)
            If result > 0 Then
                cc = cc + 1
                buf(cc) = dum(0)
            End If
            If cc >= 2 Then Exit Do
            If SecondsSince(t) > 1 Then GoTo GetDone
            System.Windows.Forms.Application.DoEvents()
        Loop

        temp = buf(0)
        x = buf(1)

        temp = temp And 127
        p = temp * 256
        p = p + x

        gUpLoadExtra = 0
        gUpLoadHouseDevice = ""
        gUpLoadHouseCode = ""

GetDone:

        gUpLoad = 0

    End Sub

    Private Sub ClearInput()
        rscomm.ClearInputBuffer()

    End Sub

    Private Sub GetUpload()
        Dim i As Short
        Dim l As Short
        Dim pp As Short
        Dim p As Short
        Dim count As Short
        Dim buf(20) As Byte
        Dim dum(1) As Byte
        Dim si As Short
        Dim temp As Short
        Dim x As Short
        Dim result As Integer
        Dim t As Integer
        Dim tempstring As String
        Dim success As Boolean

        On Error Resume Next

        gUpLoad = 1

        ' Writes 195 and waits up to one second for one byte. If that byte is 90 again, the
        ' interface is still requesting and the exchange repeats; otherwise the byte is the count
        ' of bytes that follow. One second of silence abandons the upload.
        Do
            ClearInput()
            dum(0) = 195
            rscomm.Write(dum)
            t = Timer
            Do
                count = ReadOne(dum)

                If count > 0 Then Exit Do

                If SecondsSince(t) > 1 Then GoTo GetDone
                System.Windows.Forms.Application.DoEvents()
            Loop

            si = dum(0)

            If si <> 90 Then
                Exit Do

            Else

                If gCommDebug = 1 Then
                    WriteMon("DEBUG", "CM11A Got 5A, expected buffer count, retrying...")
                End If

            End If

        Loop

        If gCommDebug = 1 Then
            WriteMon("DEBUG", "CM11A Upload byte count: " & Str(si))
        End If

        ' Collects si bytes into buf, giving up after 5 seconds.
        t = Timer
        count = 0
        Do
            result = ReadOne(dum)

            If result > 0 Then
                buf(count) = dum(0)
                count = count + 1
            End If
            If SecondsSince(t) > 5 Then
                GoTo GetDone
            End If

            System.Windows.Forms.Application.DoEvents()
        Loop Until count = si

        If gCommDebug = 1 Then
            WriteMon("DEBUG", "CM11A Upload Data: " & Hex(buf(p)) & " Time: " & Str(Timer))
        End If

        l = count
        success = False

        ' buf(0) is a bit mask over the bytes after it: the bit tested through x is set for a
        ' function byte and clear for an address byte. Example: count 3, buf = {2, &H66, &H62}.
        ' buf(1) has bit 0 clear, so it is address "A1"; buf(2) has bit 1 set, so it is function 2
        ' (C_ON) on house A, reported as X10Event("A1", "A", 2, ...).
        i = 1
        temp = buf(0)
        x = 1

        Do
            If temp And x Then
                success = True
                gUpLoadFunction = buf(i) And 15
                If gUpLoadFunction = C_PRE_SET_DIM1 Or gUpLoadFunction = C_PRE_SET_DIM2 Then
                    'gUploadHousecode alreadys set from previous loop
                Else
                    gUpLoadHouseCode = gHouseStrings((buf(i) \ 16))
                    gLastHC = gUpLoadHouseCode
                End If

                ' Dim and bright take the following byte as the amount, scaled so 210 maps to 100
                ' and 105 to 50; both i and the mask bit step past that byte.
                If gUpLoadFunction = C_DIM Or gUpLoadFunction = C_BRIGHT Then
                    gUpLoadExtra = buf(i + 1) / 210 * 100
                    x = x * 2
                    i = i + 1
                ElseIf gUpLoadFunction = C_PRE_SET_DIM1 Then

                    ' Presets carry the level in the high nibble instead of a house code. The
                    ' house therefore comes from the first letter of the pending address when
                    ' there is one, and otherwise from the previous function.
                    If Mid(gUpLoadHouseDevice, 1, 1) <> "" Then
                        gUpLoadHouseCode = Mid(gUpLoadHouseDevice, 1, 1)
                    End If

                    pp = buf(i) \ 16
                    pp = gReverse(pp)
                    gUpLoadExtra = pp

                ElseIf gUpLoadFunction = C_PRE_SET_DIM2 Then

                    If Mid(gUpLoadHouseDevice, 1, 1) <> "" Then
                        gUpLoadHouseCode = Mid(gUpLoadHouseDevice, 1, 1)
                    End If

                    ' Example: byte &H2B (43) is C_PRE_SET_DIM2 with nibble 2; gReverse(2) is 4,
                    ' and adding 16 gives level 20, the same value SendCommand encodes as 43.
                    pp = buf(i) \ 16
                    pp = gReverse(pp)
                    pp = pp + 16
                    gUpLoadExtra = pp

                ElseIf gUpLoadFunction = C_EXTENDED Then
                    ' These fields mirror the packet SendCommand builds for C_EXTENDED: the next
                    ' byte is the unit code, then the two data bytes reported as the extra value
                    ' and data2, and i skips all three.
                    gUpLoadHouseCode = gHouseStrings((buf(i) / 16) And 15)
                    gUpLoadHouseDevice = gUpLoadHouseCode + gDeviceStrings(buf(i + 1))
                    gUpLoadExtra = buf(i + 2)
                    gUpLoadData2 = Str(buf(i + 3))
                    i = i + 3
                    x = x * 4
                End If

                ' Nothing is reported while InitModule is still running.
                If gInitializing <> 1 Then
                    callback.X10Event(gUpLoadHouseDevice, gUpLoadHouseCode, gUpLoadFunction, Str(gUpLoadExtra), gUpLoadData2)
                End If

                ' The address list is cleared after each function, so a later function in the same
                ' upload needs its own addresses.
                gUpLoadHouseDevice = ""

                If i + 1 < l Then success = False

            Else
                ' Address bytes accumulate, joined by "+", until a function byte reports them;
                ' gLastHC and gLastDC keep the last house and address seen.
                If gUpLoadHouseDevice <> "" Then gUpLoadHouseDevice = gUpLoadHouseDevice & "+"
                gUpLoadHouseDevice = gUpLoadHouseDevice + gHouseStrings((buf(i) \ 16))
                gUpLoadHouseDevice = gUpLoadHouseDevice + gDeviceStrings(buf(i) And 15)
                gLastDC = gUpLoadHouseDevice

                gUpLoadHouseCode = gHouseStrings((buf(i) \ 16))
            End If
            i = i + 1
            x = x * 2

        Loop While i < l

        If success = False Then
        End If

        gUpLoadExtra = 0

GetDone:

        gUpLoad = 0

    End Sub

    ''' <summary>
    ''' New DateTime(0) equals an unset Date, which SetInterface replaces with Now, so this sends
    ''' the current clock with no flags set.
    ''' </summary>
    Private Sub SendDate()
        SetInterface(New System.DateTime(0), False, False, False)
    End Sub

    ''' <summary>
    ''' Builds and writes a 7-byte clock packet, then waits up to 5 seconds for any reply byte and
    ''' discards the rest of the input; the reply is not checked. Example for 13:45:30 on a Friday
    ''' that is day 300 of the year: d(1)=30, d(2)=60+45=105, d(3)=6, d(4)=299 Mod 256=43, and
    ''' d(5)=128 Or 32=160.
    ''' </summary>
    Public Sub SetInterface(Optional ByRef dtmDate As Date = #12:00:00 AM#, Optional ByRef bClearBatteryTimer As Boolean = False, Optional ByRef bClearMonitorStatus As Boolean = False, Optional ByRef bPurgeTimer As Boolean = False)
        Dim d(6) As Byte
        Dim x As Byte
        Dim t As Integer
        Dim temp As Short
        Dim result As Integer
        Dim result1 As Integer
        Dim buf(1) As Byte
        Dim EmptyDate As Date
        Dim LocDate As Date

        LocDate = IIf(dtmDate = EmptyDate, Now, dtmDate) ' use "No date sent" = empty as flag for "use current date"

        d(0) = &H9B

        ' set d(1) = seconds
        d(1) = DatePart(DateInterval.Second, LocDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)

        ' set d(2) = minutes (0-119), an odd hour adds 60
        d(2) = ((DatePart(DateInterval.Hour, LocDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) Mod 2) * 60) + DatePart(DateInterval.Minute, LocDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)


        ' set d(3) = hours / 2
        d(3) = DatePart(DateInterval.Hour, LocDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) \ 2

        ' set d(4) = low 8 bits of day of year
        d(4) = ((DatePart(DateInterval.DayOfYear, LocDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) - 1) Mod 256)

        ' set d(5) bit 7 = high bit of day of year

        d(5) = ((DatePart(DateInterval.DayOfYear, LocDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) - 1) \ 256) * 128


        ' day of week mask, bit 0 = Sunday
        temp = CType(DatePart(DateInterval.Weekday, LocDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), Short)
        ' Converts weekday 1 to 7 (Sunday=1) to a single bit that doubles per day, so Saturday is
        ' 64.
        Select Case temp
            Case 7
                temp = 64
            Case 6
                temp = 32
            Case 5
                temp = 16
            Case 4
                temp = 8
            Case 3
                temp = 4
            Case 2
                temp = 2
            Case 1
                temp = 1
        End Select


        d(5) = d(5) Or temp

        ' set d(6) bit 0 = OR 1   to purge timers
        ' set d(6) bit 1 = OR 2   to clear monitor status
        ' set d(6) bit 2 = OR 4   to clear battery timer
        ' set d(6) bit 4-7 is house code

        x = IIf(bClearBatteryTimer = True, &H4, 0)
        x = IIf(bClearMonitorStatus = True, x Or &H2, x)
        x = IIf(bPurgeTimer = True, x Or &H1, x)

        ' Example: with ghousecode HA (6) and only bPurgeTimer set, d(6) = 96 Or 1 = 97.
        d(6) = ghousecode * 16 Or x

        rscomm.ClearInputBuffer()
        rscomm.Write(d)

        t = Timer
        Do

            temp = ReadOne(buf)

            If temp > 0 Then Exit Do
            System.Windows.Forms.Application.DoEvents()
        Loop While (SecondsSince(t) < 5)

        ClearInput()
    End Sub

    ''' <summary>
    ''' Sends one X10 command. For each device in dv it writes an address packet (header 4, house
    ''' nibble high, device nibble low), then a function packet (header 6, house nibble high,
    ''' command low), all through SendIt. On failure the whole sequence repeats, up to
    ''' SendRetryCountVal more times. An empty housecode or a letter past P exits with the default
    ''' result 0 and nothing sent. Parameters are ByRef, so clamping dimpercent or switching a
    ''' preset command changes the caller's variables.
    ''' </summary>
    Private Function SendCommand(ByRef hcc As String, ByRef dv As String, ByRef command_Renamed As Short, ByRef dimpercent As Short, ByRef data1 As Byte, ByRef data2 As Byte) As Short

        On Error Resume Next

        Dim count As Short
        Dim temp As Short
        Dim i As Short
        Dim buf1(1) As Byte
        Dim mask As Short
        Dim t1 As String
        Dim newhouse As Short
        Dim st As Short
        Dim buf(4) As Byte
        Dim success As Boolean
        Dim retries As Short
        Dim brightness As Short


        If dimpercent > 100 Then dimpercent = 100
        If dimpercent < 0 Then dimpercent = 0


        ' This should not happen... obviously
        If Len(hcc) = 0 Then
            Exit Function
        End If


        ' Length of the device list; when it is zero, most cases skip the address packets and send
        ' only the function.
        count = Len(dv)

        retries = 0

        ' Only the first character counts: "a" and "A" both give 1, and "P" gives 16.
        newhouse = Asc(UCase(hcc)) - 64

        If newhouse > 16 Then
            Exit Function
        End If

        ' Keep looping until send actually makes it
        Do
            ' 1-based position of the current device number in dv; each retry pass restarts the
            ' walk from the beginning.
            st = 1

            Select Case command_Renamed
                Case -1, 17
                    '1st, send housecode
                    buf1(0) = 4
                    If count = 0 Then GoTo stuff

                    ' Device walk shared by every case. Val reads the leading number at st and
                    ' stops at "+", then InStr moves st past the next "+", and the walk ends when
                    ' none is left. Example: "3+10" yields 3, then 10. Numbers outside 1 to 16 are
                    ' skipped without error.
                    Do
                        t1 = Mid(dv, st)  ' fixes bug in VB6 of bringing back "1" when "10" requested
                        mask = CType(Val(t1), Short)
                        If (mask >= 1 And mask <= 16) Then
                            ' 2nd, send all the devices in housecode as desired
                            buf1(1) = CType(gHouseCodes(newhouse) * 16 Or gHouseCodes(mask), Byte)
                            success = SendIt(buf1, 2)
                            If success = False Then Exit Do

                        End If

                        st = InStr(st, dv, "+")

                        If st Then
                            st = st + 1
                        End If

                    Loop While st
stuff:
                Case C_EXTENDED

                    'send extended format

                    buf(0) = 7

                    If count = 0 Then GoTo DoExtended

                    Do
                        t1 = Mid(dv, st)
                        mask = CType(Val(t1), Short)
                        If (mask >= 1 And mask <= 16) Then
                            buf(1) = CType(gHouseCodes(newhouse) * 16 Or C_EXTENDED, Byte)

                            buf(2) = gHouseCodes(mask)

                            ' send data to CM11A corresponding to specified via for the extended command
                            buf(3) = data1
                            buf(4) = data2

                            ' Write it
                            success = SendIt(buf, 5)
                            If success = False Then Exit Do
                        End If

                        st = InStr(st, dv, "+")

                        If st Then
                            st = st + 1
                        End If

                    Loop While st
DoExtended:
                Case C_PRE_SET_DIM1, C_PRE_SET_DIM2
                    ' x1 is brightness
                    ' x2 is pre-set dim vlaue 1 or 2

                    If dimpercent > 31 Then dimpercent = 31
                    ' The level is clamped to 0 to 31. Levels 0 to 15 go out as C_PRE_SET_DIM1,
                    ' and 16 to 31 as DIM2 with 16 removed. Example: 20 becomes 4, gReverse(4)=2,
                    ' shifted to 32, and the function byte is 32 Or 11 = 43, with no house code in
                    ' it.
                    temp = dimpercent

                    If temp > 15 Then
                        temp = temp - 16
                        command_Renamed = C_PRE_SET_DIM2   ' to make sure 
                    Else
                        command_Renamed = C_PRE_SET_DIM1
                    End If

                    temp = gReverse(temp)
                    temp = temp * 16

                    ' 1st, send housecode
                    buf1(0) = 4
                    If count = 0 Then GoTo dopre1

                    Do
                        t1 = Mid(dv, st)
                        mask = CType(Val(t1), Short)
                        If (mask >= 1 And mask <= 16) Then

                            ' 2nd, send all the devices in housecode as desired
                            buf1(1) = CType(gHouseCodes(newhouse) * 16 Or gHouseCodes(mask), Byte)

                            success = SendIt(buf1, 2)

                            If success = False Then GoTo SendDone
                        End If

                        st = InStr(st, dv, "+")

                        If st Then
                            st = st + 1
                        End If

                    Loop While st

dopre1:
                    ' send the Dimmer inof
                    buf1(0) = 6

                    buf1(1) = CType(temp Or command_Renamed, Byte)
                    success = SendIt(buf1, 2)

                Case C_ON, C_OFF, C_DIM, C_BRIGHT
                    If command_Renamed = C_DIM Or command_Renamed = C_BRIGHT Then

                        ' The percent is scaled to 0 to 22 steps and shifted left three bits into
                        ' the header. Example: 50 percent gives 11, times 8 is 88, so the header
                        ' is 6 Or 88 = 94.
                        i = CType(22 * (dimpercent / 100), Short)
                        'Encode the dim or bright amount
                        i = i * 8

                    Else
                        i = 0
                    End If

                    '1st, send housecode
                    buf1(0) = 4

                    If count = 0 Then GoTo dobright
                    Do
                        t1 = Mid(dv, st)
                        mask = CType(Val(t1), Short)
                        If (mask >= 1 And mask <= 16) Then

                            '2nd, send all the devices in housecode as desired
                            buf1(1) = CType(gHouseCodes(newhouse) * 16 Or gHouseCodes(mask), Byte)

                            success = SendIt(buf1, 2)
                            If success = False Then GoTo SendDone
                        End If

                        st = InStr(st, dv, "+")

                        If st Then
                            st = st + 1
                        End If

                    Loop While st

dobright:
                    '3rd send the command. Note the amount is encoded into here
                    '	too!
                    buf1(0) = CType(6 Or i, Byte)

                    ' Example: house A with C_ON gives 6*16 Or 2 = 98.
                    buf1(1) = CType(gHouseCodes(newhouse) * 16 Or command_Renamed, Byte)
                    success = SendIt(buf1, 2)

                Case C_ALL_UNITS_OFF, C_ALL_LIGHTS_ON, C_ALL_LIGHTS_OFF, C_STATAUS_ON, C_STATUS_OFF
                    ' Send the housecode

                    buf1(0) = 4

                    If count = 0 Then GoTo dommand
                    Do
                        t1 = Mid(dv, st)
                        mask = CType(Val(t1), Short)
                        If (mask >= 1 And mask <= 16) Then

                            buf1(1) = CType(gHouseCodes(newhouse) * 16 Or gHouseCodes(mask), Byte)
                            success = SendIt(buf1, 2)
                            If success = False Then GoTo SendDone
                        End If

                        st = InStr(st, dv, "+")

                        If st Then
                            st = st + 1
                        End If

                    Loop While st

dommand:
                    'always send this
                    buf1(0) = 6
                    buf1(1) = CType(gHouseCodes(newhouse) * 16 Or command_Renamed, Byte)
                    success = SendIt(buf1, 2)

                ' Hail commands send only the function packet, and dv is not read.
                Case C_HAIL_REQ, C_HAIL_ACK

                    buf1(0) = 6

                    buf1(1) = CType(gHouseCodes(newhouse) * 16 Or command_Renamed, Byte)
                    success = SendIt(buf1, 2)

                Case C_STATUS_REQUEST

                    buf1(0) = 4
                    ' Val(dv) reads only the leading number, so a status request addresses a
                    ' single device.
                    buf1(1) = CType(gHouseCodes(newhouse) * 16 Or gHouseCodes(Val(dv)), Byte)
                    success = SendIt(buf1, 2)

                    buf1(0) = 6

                    buf1(1) = CType(gHouseCodes(newhouse) * 16 Or command_Renamed, Byte)
                    success = SendIt(buf1, 2)

            End Select

SendDone:
            ' success also stays False when the command matches no Case, so an unknown command is
            ' retried and then reported as ERR_SEND.
            If success = False And retries < SendRetryCountVal Then
                retries = retries + 1
            Else
                Exit Do
            End If

        Loop

        'transmit was a success?
        If success = False Then
            ' data was not sent...
            SendCommand = ERR_SEND
            WriteMon("Error", "Unable to send to CM11A/CM12U")
            status_Renamed = ERR_SEND
        Else
            status_Renamed = ERR_NONE
            SendCommand = ERR_NONE
        End If
    End Function


    ''' <summary>
    ''' Overwrites interface memory with 19-byte blocks (header &amp;HFB, two address bytes, 16 data
    ''' bytes) through SendIt. Each block is tried up to 6 times, and the function returns False at
    ''' the first block that still fails. After the first block, the nested loops send 64 blocks of
    ''' &amp;HFF: buf(1) takes 3, 2, 1, 0, and within each, buf(2) counts from &amp;HF0 down to 0 in
    ''' steps of 16.
    ''' </summary>
    Public Function ClearMem(ByRef show_progress As Boolean) As Boolean
        Dim buf(18) As Byte
        Dim temp As Short
        Dim t As Short
        Dim tries As Short
        Dim success As Boolean

        On Error Resume Next

        buf(0) = &HFB  'header for sending entire page
        buf(1) = 0
        buf(2) = 0
        buf(3) = 0
        buf(4) = 2  'for CM11A

        For temp = 5 To 18
            buf(temp) = &HFF
        Next

        tries = 6
        Do
            success = SendIt(buf, 19)
            tries = tries - 1
        Loop While tries > 0 And success = False

        If success = False Then
            ' failure to send

            ClearMem = False
            Exit Function
        End If

        buf(1) = &H3   'page 3&4
        buf(2) = &HF0 'buf 2&3 for house A
        buf(3) = &HFF
        buf(4) = &HFF

        For t = 1 To 4
            ' page 3 represents the gHouseCodes for house A
            ' Page 4 reperes house codes for house B


            For temp = 1 To 16
                tries = 6

                Do
                    success = SendIt(buf, 19)
                    tries = tries - 1
                Loop While tries > 0 And success = False

                If success = False Then
                    ' failure to send
                    ClearMem = False
                    Exit Function
                End If

                ' so as to not change house stats
                If buf(2) <> 0 Then buf(2) = buf(2) - 16

            Next temp

            buf(2) = &HF0
            buf(1) = buf(1) - 1
        Next t

        ClearMem = True

    End Function

    ''' <summary>
    ''' Sends data as 64 blocks of 16 bytes, 1024 in all, so data must index at least 0 to 1023;
    ''' buf(1) holds the high address bits and buf(2) the low 8. Example: block 20 starts at 320,
    ''' giving buf(1)=1 and buf(2)=64. It returns False at the first block SendIt rejects and True
    ''' only when all blocks are accepted.
    ''' </summary>
    Public Function DownloadMacroData(ByRef data As Object, ByRef display_progress As Boolean) As Object

        Dim temp As Short
        Dim buf(18) As Byte
        Dim k As Short
        Dim j As Short
        Dim pos As Short

        On Error Resume Next

        pos = 0
        temp = 0

        For j = 0 To 63
            buf(0) = &HFBS

            buf(2) = CType(temp And 255, Byte)

            'address bytes are versted
            'only 11 bits
            buf(1) = 0
            If temp > 255 Then buf(1) = 1
            If temp > 511 Then buf(1) = 2
            If temp > 767 Then buf(1) = 3

            ' pack 16 bytes
            For k = 0 To 15
                buf(3 + k) = CType(data(pos + k), Byte)
            Next k

            If SendIt(buf, 19) = False Then
                DownloadMacroData = False
                Exit Function
            End If

            pos = pos + 16
            temp = temp + 16
        Next j

        DownloadMacroData = True

    End Function

    ''' <summary>
    ''' Handshake for one packet. It writes buf, waits up to 10 seconds for a checksum byte and
    ''' compares it with ComputeCheckSum. On a match it writes 0 and waits up to 15 seconds for the
    ''' ready byte 85. The monitor on Me is held throughout, and On Error Resume Next makes errors
    ''' continue at the next statement, so execution reaches TransmitFail, which releases the
    ''' monitor.
    ''' </summary>
    Private Function SendIt(ByRef buf() As Byte, ByRef sz As Short) As Boolean

        On Error Resume Next

        Dim cksum As Byte
        Dim s As Short
        Dim ack As Short
        Dim result As Integer
        Dim buffer(1) As Byte
        Dim t As Integer
        Dim dum(20) As Byte
        Dim dum1(1) As Byte
        Dim foundit As Boolean
        Dim retries As Short
        ' This local hides the class constant of the same name; it only records whether the
        ' still-waiting message was logged.
        Dim hi As Boolean

        'clear incomming buffer, so as to not poll to busy
        Threading.Monitor.Enter(Me)
        ' Discards stale input so the first byte read after the write is the reply to it.
        ClearInput()
        gbusy = 1

        ' Example: buf {4, 98} gives 102, the byte expected back.
        ack = ComputeCheckSum(buf, sz)

        If gCommDebug = 1 Then
            WriteMon("DEBUG", "CM11A Sending: " & Hex(buf(0)) & " " & Hex(buf(1)) & " Size: " & Str(sz))
        End If

        retries = 0
previousex:

        hi = False
        rscomm.Write(buf)

        'wait for the checksum, timeout after 10 seconds
        t = Timer
        Do
            s = ReadOne(dum1)

            If s > 0 Then Exit Do
            If SecondsSince(t) > 10 Then

                ' After the first timeout the packet is written once more; a second timeout fails
                ' the send.
                If retries = 0 Then
                    retries = retries + 1
                    GoTo previousex
                End If

                If gCommDebug = 1 Then
                    WriteMon("Warning", "No checksum received, will retry send")
                End If
                SendIt = False
                GoTo TransmitFail

            End If
            If Mode486 = "0" Then
            End If
        Loop

        cksum = dum1(0)
        If gCommDebug = 1 Then
            WriteMon("DEBUG", "CM11A Got checksum: " & Hex(cksum))
        End If


        ' Reset here so the ack stage below gets its own two resends.
        retries = 0
        ClearInput()

        If cksum = ack Then

            If gCommDebug = 1 Then
                WriteMon("DEBUG", "CM11A Checksum OK, sending 0")
            End If

            'Send ack, then check for 0x55 for ready
            buffer(0) = 0
            rscomm.Write(buffer)

            t = Timer
            Do
                System.Windows.Forms.Application.DoEvents()

                s = ReadOne(dum)

                If s > 0 Then
                    If gCommDebug = 1 Then
                        WriteMon("DEBUG", "CM11A Got ack of: " & Hex(dum(0)))
                    End If

                    'are we there yet?
                    If dum(0) = 85 Then
                        GoTo PreviousBig
                    End If

                    ' A 90 after the ack means the interface wants to upload first. The upload is
                    ' read, 0 is written, and the same packet is sent again, at most twice.
                    If dum(0) = 90 Then
                        uploadcheck(90S)

                        buffer(0) = 0
                        rscomm.Write(buffer)

                        If retries < 2 Then
                            retries = retries + 1
                            If gCommDebug = 1 Then
                                WriteMon("DEBUG", "CM11A Retrying send of data")
                            End If
                            GoTo previousex
                        End If
                    End If
                    ' Any other byte ends the wait as a success.
                    GoTo PreviousBig

                End If

                If Timer - t >= 2 Then
                    If gCommDebug = 1 And hi = False Then
                        WriteMon("DEBUG", "CM11A Possible no response to send data, still waiting")
                        hi = True
                    End If
                End If

                If SecondsSince(t) > 15 Then

                    If retries < 2 Then
                        retries = retries + 1
                        If gCommDebug = 1 Then
                            WriteMon("DEBUG", "CM11A Timeout waiting for ack, retrying")
                        End If
                        GoTo previousex
                    End If

                    If gCommDebug = 1 Then
                        WriteMon("Warning", "CM11A Exhausted retry count waiting for ack, aborting send")
                    End If
                    SendIt = False
                    GoTo TransmitFail 'error
                End If
                If Mode486 = "0" Then System.Windows.Forms.Application.DoEvents()

            Loop

        Else
            If gCommDebug = 1 Then
                WriteMon("DEBUG", "CM11A Checksum wrong")
            End If

            ' A mismatched byte may be a request byte, so it is handled as one before the send is
            ' reported as failed.
            uploadcheck(cksum)
            SendIt = False
            GoTo TransmitFail

        End If

PreviousBig:
        SendIt = True

TransmitFail:
        gbusy = 0
        Threading.Monitor.Exit(Me)

    End Function


    ''' <summary>
    ''' Sums sz bytes and keeps the low 8 bits. Packets longer than 6 bytes skip buf(0), so the
    ''' &amp;HFB header of 19-byte memory blocks is left out, while 2-byte and 5-byte packets
    ''' include their header. Example: {6, 98} sums to 104.
    ''' </summary>
    Private Function ComputeCheckSum(ByRef buf() As Byte, ByRef sz As Short) As Short

        Dim x As Short
        Dim l As Short
        Dim i As Short

        l = 0
        i = 0
        If sz > 6 Then i = 1

        For x = (0 + i) To (sz - 1)
            l = l + buf(x)
        Next x

        ComputeCheckSum = l And 255

    End Function

    ''' <summary>
    ''' Elapsed seconds since a value taken from Timer, which restarts at midnight, so a difference
    ''' below -1 gets a day added. Example: t = 86399 and Timer = 2.5 give -86396.5, corrected to
    ''' 3.5.
    ''' </summary>
    Private Function SecondsSince(ByVal t As Integer) As Double
        Dim e As Double = Timer - t
        If e < -1 Then e = e + 86400
        Return e
    End Function

    ''' <summary>
    ''' Forwards info to hs.writelog under a fixed source name.
    ''' </summary>
    Private Sub WriteMon(ByVal tp As String, ByVal info As String)
        hs.writelog("CM11A", info)
    End Sub



End Class
