' Holds the plug-in's shared state and the entry points the host calls. RegisterCallback must run
' first: it stores hs and creates gLogManager, and almost every other method here logs through
' gLogManager without a null check. InitX10 and InitIO record a COM port name and pass 1 or 2 to
' InitPlugin; ShutDownX10 and ShutdownIO pass the same numbers to ShutdownPlugin. Host commands
' (SendX10, Exec, ExecWait) and script commands (ExtDev_TransmitToExternalDevice) become
' TransmitMsgType records that go onto gTransmitMsgQueue or straight to TransmitMessage.
' Script-backed devices are registered into the 1-based gExtDevice table, and
' ProcessRawReceiveForExternalDevices routes received raw text back to each matching script
' callback.
Imports System.IO.File
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.IO
Imports util

<Serializable()> Partial Public Class HSPI
    Private PLM_FIRMWARE_MIN As Integer = 63

    Const gPLMEnabled As Boolean = True

    Dim DM As Object = Nothing

    'PLM Interface Variables
    ' A SerialPort that also opens a pseudo-terminal and raises DataReceived under Mono.
    Private WithEvents serialPort As New PtySerialPort
    ''' <summary>
    ''' A bound of 2048 gives 2049 bytes, indexes 0 to 2048.
    ''' </summary>
    Private PLM_InBuffer(2048) As Byte
    Private PLM_InBufferLen As Integer = 0
    Private gPLMInSendCommand As Boolean = False   'Set to one when sending PLM command
    Private gSerialDataBlock As Boolean = False
    Private gLastDataReceivedTime As DateTime
    Private gHSSetComPort As String = ""
    ''' <summary>
    ''' These are the ASCII ACK, NAK and STX control codes.
    ''' </summary>
    Const PLM_ACK As Byte = &H6  'ACK
    Const PLM_NAK As Byte = &H15  'NAK
    Const PLM_STX As Byte = &H2
    ''' <summary>
    ''' Result codes for a command send: 0 is success and each other value names one failure reason.
    ''' </summary>
    Const PLM_NOFAILURE As Integer = 0
    Const PLM_GOTNAK As Integer = 1
    Const PLM_NORESPONSE As Integer = 2
    Const PLM_ECHOMISMATCH As Integer = 3
    Const PLM_TOOMANYRETRY As Integer = 4
    Const PLM_PORTNOTOPEN As Integer = 5
    Const PLM_REFUSEDCOMMANDSTART As Integer = 6
    Const PLM_MODE_BITS As Byte = &H48
    Private gstrLastPLMMessage As String = ""  'Add this to prevent duplicate messages.  This is a common error encountered by third party developers
    Private gLastPLMMessageTime As DateTime = Now()
    Private gGlobalBlockCount As Integer = 0

    'Configuration page identifiers
    Public Const PAGE_MAIN_CONFIG As Integer = 0
    Public Const PAGE_DEVICE_LIST As Integer = 1
    Public Const PAGE_GROUP_LIST As Integer = 2
    Public Const PAGE_EDIT_GROUP As Integer = 3
    Public Const PAGE_ADD_GROUP As Integer = 4
    Public Const PAGE_EDIT_DEVICE As Integer = 20
    Public Const PAGE_ADD_DEVICE As Integer = 21
    Public Const PAGE_DETECT_NWAY As Integer = 22
    Public Const PAGE_REMOVE_LINK As Integer = 23
    Public Const PAGE_REPLACE_DEVICE As Integer = 24
    Public Const PAGE_REPLACE_PLC As Integer = 25
    Public Const PAGE_CONFIRM_DEVICE_DELETE As Integer = 26
    Public Const PAGE_CONFIRM_GROUP_DELETE As Integer = 27
    Public Const PAGE_PROGRESS As Integer = 250
    Public Const PAGE_TAPADD_PROGRESS As Integer = 251
    Public Const PAGE_REPORT_INFO As Integer = 255

    'Global setup values
    Public gPluginInitialized As Boolean = False
    Public gX10Initialized As Boolean = False
    Public gIOInitialized As Boolean = False
    Public gInCreateDevices As Boolean = False
    Private gShutdown As Boolean  'Server is shutting down.
    Private gX10AddrStack As String
    Private gInterfaceIsGood As Boolean


    'Common persistent XML flag values for house and device codes, and also common, non-configurable flag values
    Const X10_FUNCTION As Integer = 1
    ''' <summary>
    ''' The values 1 and 2 equal the literals that InitX10/ShutDownX10 and InitIO/ShutdownIO pass to
    ''' InitPlugin and ShutdownPlugin.
    ''' </summary>
    Const IO_FUNCTION As Integer = 2

    ''' <summary>
    ''' TransmitMsgType.MsgType is set from these values, and the value selects which sub-record
    ''' (X10Msg or InstMsg) the sender filled.
    ''' </summary>
    Const X10_MESSAGE As Integer = 1
    Const INSTEON_MESSAGE As Integer = 2
    Const GROUP_MESSAGE As Integer = 3
    Const EXT_INSTEON_MESSAGE As Integer = 4

    ''' <summary>
    ''' The message kinds of the transmit queue, by the values above.
    ''' </summary>
    Enum MessageType
        X10Msg = X10_MESSAGE
        InsteonMsg = INSTEON_MESSAGE
        InsteonGroupMsg = GROUP_MESSAGE
        ExtDeviceMessage = EXT_INSTEON_MESSAGE
    End Enum

    Const NOT_ALLOCATED As Integer = 0
    Const DEVICE_ALLOCATION As Integer = 1
    Const GROUP_ALLOCATION As Integer = 2

    'Global status values
    Dim gGlobalInitFailed As Boolean = False

    'Global config page values
    Dim gHTMLSetupPage As Integer
    Dim gHTMLInfoMessage As String
    Dim gHTMLInfoContinue As Integer
    Dim gHTMLProgressDone As Boolean
    Dim gHTMLUserConfirmedAction As Boolean
    Dim gHTMLDevice As Integer
    ''' <summary>
    ''' A bound of 512 gives 513 flags, indexes 0 to 512.
    ''' </summary>
    Dim gHTMLSelectedArray(512) As Boolean

    'Global housecode and group lists
    Dim gDeviceHouseCode As HouseCodeManager     'Manages array of all devices in the system
    Dim gGroupHouseCode As HouseCodeManager     'Manages array of all groups in the system
    Dim gDeviceUpdateManager As DeviceUpdateManager

    'Device management variables
    Private gTransmitMsgQueue As New Queue
    ''' <summary>
    ''' In this file, code only adds to gTransmitMsgQueue, as TransmitMsgType records. SendX10 with
    ''' waitflag True bypasses the queue.
    ''' </summary>
    Private gTransmitMsgThread As Thread
    Private gConfigMgmntThread As Thread
    Private gIgnoreSetIO As Boolean  'Set this to indicate we should not processSetIO due to something else blocking it (like a set SB ctrl when the device is transitioning)
    Private gIsPLCLocked As Boolean
    Private gInterfaceInsteonID As String  'PLC ID
    Private gReceivedInsteonText As New Queue
    Private gWaitingForInsteonText As Boolean
    Private gReceivedInsteonRaw As New Queue
    Private gWaitingForInsteonRaw As Boolean
    Private gGlobalTapAddMode As Boolean = False
    Private gTapAddModeDevices As Integer
    Private gTapAddLastDeviceType As String
    Public ScheduledPollTimer As New System.Windows.Forms.Timer
    Private gPollingEnabled As Boolean

    'Begin import port of device details
    Private gDevice(256) As DeviceRecordType   'device Housecode range
    ''' <summary>
    ''' Devices are read from index 1 to gNumDevices, as the internal-device check in
    ''' ExtDev_RegisterExternalDeviceSupport shows, so slot 0 of the 257-slot gDevice array is never
    ''' read there.
    ''' </summary>
    Private gGroup(256) As GroupRecordType     'Groups
    Private gLinkAddressAllocated(256) As Integer  'This is a bit map referring to the device address space for the PLC
    Private gNumDevices As Integer
    Private gNumGroups As Integer
    Private gLastOnLevel(256) As Integer      'Saves last on level for each X10 device
    Private gBkUpdate As BackgroundUpdate

    'Variables used for generating a hopflag byte
    Private HOPSNIBBLE() As String = {"0", "5", "A", "F"}
    Private gHops As Integer = 0
    Private gLLRetries As Integer = 5  'link layer number of retries
    Private gWaitTimeout As Integer = 3  'Attempt to ensure a command completes reliably

    Private gDoCleanups As Boolean = True
    Private gLastDMReport() As String
    ''' <summary>
    ''' Bound 99 gives slots 0 to 99. Registration fills 1 to gNumExtDevices and refuses more than
    ''' 99, so the last entry lands exactly in slot 99.
    ''' </summary>
    Private gExtDevice(99) As ExternalDeviceSupport
    Private gNumExtDevices As Integer = 0
    Private gExtDevicesNeedLoading As Boolean = False

    Private gResourceMgr As Util.ResourceManager = New Util.ResourceManager

    Const RESOURCE_INTERFACE As Integer = 1

    ''' <summary>
    ''' Resources of gResourceMgr: editing link records takes the interface's lock, as every other
    ''' user of the PLM does.
    ''' </summary>
    Enum ResourceNumbers
        RESOURCE_RECORD_MANAGEMENT = RESOURCE_INTERFACE
    End Enum

    Private lPairs As Long
    Private tPair() As Pair

    ''' <summary>
    ''' RegisterCallback fills link, linktext and page_title before it hands this object to
    ''' hs.RegisterConfigLink.
    ''' </summary>
    Public link As String
    Public linktext As String
    Public page_title As String
    Public Const RAW_HTML As Integer = 0


    ''' <summary>
    ''' Checks run in a fixed order, and the first failure logs and returns False: plug-in fully
    ''' initialized, non-empty name/script/method, valid address, free slot, no duplicate name or
    ''' address, and address not already an internal device. On success it appends the entry and
    ''' passes the address to Interface_AddRecord. A Nothing name or script compares equal to "" in
    ''' VB, so it is refused. A Nothing address throws at ToUpper, and the Catch turns that into
    ''' False.
    ''' </summary>
    Public Function ExtDev_RegisterExternalDeviceSupport(ByVal UniqueName As String, ByVal InsteonID As String, ByVal ScriptName As String, ByVal ScriptMethod As String) As Boolean
        Dim i As Integer
        gLogManager.OutputHSLog("Enter ExtDev_RegisterExternalDeviceSupport with name " & UniqueName & ", Address " & InsteonID & ", Script " & ScriptName & ", Method " & ScriptMethod, 3)
        Try
            ' All three flags must be set, so a call before InitIO/InitX10 has finished and the
            ' interface is reported good is refused.
            If Not (gPluginInitialized And gIOInitialized And gInterfaceIsGood) Then
                gLogManager.OutputHSLog("Error: An attempt was made to initialize external Insteon device support but the plug-in has not completed initializing.  The request was denied.", LogErrorType.Fatal)
                Return False
            ElseIf UniqueName = "" Then
                gLogManager.OutputHSLog("Error: An attempt was made to initialize an external Insteon device with a bad unique device name.  The request was denied.", LogErrorType.Fatal)
                Return False
            ElseIf ScriptName = "" Then
                gLogManager.OutputHSLog("Error: An attempt was made to initialize an external Insteon device with a bad script name.  The request was denied.", LogErrorType.Fatal)
                Return False
            ElseIf ScriptMethod = "" Then
                gLogManager.OutputHSLog("Error: An attempt was made to initialize an external Insteon device with a bad script method callback name.  The request was denied.", LogErrorType.Fatal)
                Return False
            End If

            'format address
            InsteonID = InsteonID.ToUpper
            If Not ValidateInsteonAddress(InsteonID) Then
                gLogManager.OutputHSLog("Error: An attempt was made to initialize an external Insteon device with a bad Insteon address of '" & InsteonID & "'.  The request was denied.", LogErrorType.Fatal)
                Return False
            End If

            ' With 99 devices already stored, the 100th request stops here before gNumExtDevices
            ' could index past gExtDevice(99).
            If (gNumExtDevices = 99) Then
                gLogManager.OutputHSLog("Error: An attempt was made to initialize more than 99 external Insteon devices.  The request was denied.", LogErrorType.Fatal)
                Return False
            End If

            'Make sure this external device name and/or Insteon address is not registered twice
            For i = 1 To gNumExtDevices
                If gExtDevice(i).UniqueName.ToUpper = UniqueName.ToUpper Then
                    gLogManager.OutputHSLog("Error: An attempt was made to initialize an external Insteon device named " & UniqueName & ". This device name was already registered.  All names must be unique.  The request was denied.", LogErrorType.Fatal)
                    Return False
                ElseIf gExtDevice(i).InsteonAddress = InsteonID Then
                    gLogManager.OutputHSLog("Error: An attempt was made to initialize an external Insteon device ID# " & InsteonID & ". A device with this Insteon address was already registered.  The request was denied.", LogErrorType.Fatal)
                    Return False
                End If
            Next
            'Make sure we aren't registering an internally supported device here
            For i = 1 To gNumDevices
                If InsteonID = gDevice(i).InsteonAddress Then
                    gLogManager.OutputHSLog("Error: An attempt was made to initialize an external Insteon device ID# " & InsteonID & ". This device is already supported within the plug-in itself.  The request was denied.", LogErrorType.Fatal)
                    Return False
                End If
            Next

            ' The count is incremented before the slot is filled, so the first registration goes
            ' into slot 1.
            gNumExtDevices = gNumExtDevices + 1
            With gExtDevice(gNumExtDevices)
                .UniqueName = UniqueName
                .InsteonAddress = InsteonID
                .CallbackScript = ScriptName
                .CallbackMethod = ScriptMethod
            End With

            gLogManager.OutputHSLog("External device name " & UniqueName & " (Address:" & InsteonID & ") has registered with callback to " & ScriptName & " using method " & ScriptMethod & " as external device #" & gNumExtDevices.ToString, LogErrorType.Error)
            ' If this call throws, the entry is already stored and counted while the method still
            ' returns False. A retry with the same name is then refused as a duplicate.
            Interface_AddRecord(InsteonID, 1, True)

        Catch ex As Exception
            gLogManager.OutputHSLog("Error in ExtDev_RegisterExternalDeviceSupport: " & ex.ToString, LogErrorType.Error)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' The argument is ignored; the result is whatever gInterfaceInsteonID holds at call time.
    ''' </summary>
    Public Function ExtDev_GetPLCAddress(ByVal Nada As String) As String
        Return gInterfaceInsteonID
    End Function

    'Request Transmission of an Insteon command
    Public Function ExtDev_TransmitToExternalDevice(ByVal UniqueName As String, ByVal FlagByte As Byte, ByVal Cmd1 As Byte, ByVal Cmd2 As Byte) As Integer
        Dim i As Integer
        Dim TransmitMsg As TransmitMsgType = New TransmitMsgType
        gLogManager.OutputHSLog("ExtDev_TransmitToExternalDevice received transmit request: " & UniqueName, LogErrorType.Verbose)
        Try
            For i = 1 To gNumExtDevices
                If gExtDevice(i).UniqueName = UniqueName Then
                    TransmitMsg.InstMsg.Address = gExtDevice(i).InsteonAddress
                    TransmitMsg.MsgType = EXT_INSTEON_MESSAGE
                    TransmitMsg.InstMsg.FlagByte = FlagByte
                    TransmitMsg.InstMsg.Cmd = Cmd1
                    TransmitMsg.InstMsg.Command2 = Cmd2
                    ' The same TransmitMsg object would be queued again for a second match.
                    ' Registration keeps names unique, so at most one match is expected.
                    gTransmitMsgQueue.Enqueue(TransmitMsg)
                End If
            Next
        Catch ex As Exception
            gLogManager.OutputHSLog("Error in ExtDev_TransmitToExternalDevice: " & ex.ToString, LogErrorType.Error)
        End Try
    End Function

    ''' <summary>
    ''' Splits CmdStr on single spaces and needs at least seven tokens. Tokens 1 to 3 form a dotted
    ''' address; for example, "00 1A 2B 3C 44 55 66" gives "1A.2B.3C". Every registered entry with
    ''' that exact address gets the text, prefixed with "ACK &lt;AckStr&gt; " when AckStr is given.
    ''' Token case must match the uppercase stored addresses for "=" to find them.
    ''' </summary>
    Public Sub ProcessRawReceiveForExternalDevices(ByVal CmdStr As String, Optional ByVal AckStr As String = "")
        Dim i As Integer
        Dim parts() As String
        Dim InsteonID As String
        Dim SendMsg As String = ""
        Try
            parts = Split(CmdStr, " ")
            'Validate Address
            If UBound(parts) < 6 Then Exit Sub

            InsteonID = parts(1) & "." & parts(2) & "." & parts(3)

            For i = 1 To gNumExtDevices
                If gExtDevice(i).InsteonAddress = InsteonID Then
                    ' The inner Try keeps one failing script callback from stopping delivery to
                    ' later matching entries.
                    Try
                        If AckStr.Length = 0 Then
                            SendMsg = CmdStr
                        Else
                            SendMsg = "ACK " & AckStr & " " & CmdStr
                        End If
                        gLogManager.OutputHSLog("ProcessRawReceiveForExternalDevices sending " & SendMsg & " to " & gExtDevice(i).CallbackScript & ":" & gExtDevice(i).CallbackMethod & "...", 3)
                        hs.RunEx(gExtDevice(i).CallbackScript, gExtDevice(i).CallbackMethod, SendMsg)
                    Catch ex As Exception
                        gLogManager.OutputHSLog("External device support (" & gExtDevice(i).UniqueName & ") attempt to call script " & gExtDevice(i).CallbackScript & ":" & gExtDevice(i).CallbackMethod & " With " & SendMsg & " failed (" & ex.ToString & ")", LogErrorType.Error)
                    End Try
                End If
            Next
        Catch ex As Exception
            gLogManager.ReportError("ProcessRawReceiveForExternalDevices", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only checks that the script file exists under the host's Scripts folder, then runs its
    ''' RegisterDevices method by bare file name. A missing file is logged as information, and a
    ''' failed run is reported without rethrowing, so plug-in startup continues either way.
    ''' </summary>
    Public Sub RequestExtDeviceRegistrations()
        Dim scriptFile As String
        Try
            scriptFile = hs.GetAppPath & "\Scripts\Insteon_ExtDevSupport.vb"
            If File.Exists(scriptFile) Then
                gLogManager.OutputHSLog("Requesting external device support registration...", LogErrorType.Info)
                hs.RunEx("Insteon_ExtDevSupport.vb", "RegisterDevices", "")
                gLogManager.OutputHSLog("Registration complete.", LogErrorType.Info)
            Else
                gLogManager.OutputHSLog("Note: External device support script does not exist in the HomeSeer scripts directory.", LogErrorType.Info)
            End If
        Catch ex As Exception
            gLogManager.ReportError("External device support registration request failed.  Can't call 'Insteon_ExtDevSupport.vb' method 'RegisterDevices' (" & ex.Message & ")")
        End Try
    End Sub

    Public Function SupportsHS2() As Boolean
        Return True
    End Function

    Public Function name() As String
        Dim val As String

        val = "Insteon"
        Return val
    End Function


    Public Function Capabilities() As Integer
        ' The capability values add up: 1 for X10 plus 4 for IO gives 5.
        Dim retval As Integer = 5     '1 = X10, 4 = IO, 
        Return retval
    End Function

    Public Function HSCOMPort() As Boolean
        Return True
    End Function

    Public Sub RegisterCallback(ByVal frm As Object)
        Try
            callback = frm
            hs = frm.GetHSIface
            gLogManager = New Util.LogManager("Config", "DetailedLog", hs.GetAppPath & "\config\" & "Insteon.ini")
            gDeviceUpdateManager = New DeviceUpdateManager
            Defines.VERSIONTEXT = Defines.VERSIONTEXT & Util.GetPluginVersionInfo(Defines.PLUGINFILENAME) & " In PLM Mode"
            ' Setting the culture from the host's LCID affects only the thread that runs
            ' RegisterCallback.
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(CInt(hs.LCID))
            System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(CInt(hs.LCID))
            link = "insteon_config"
            linktext = "Insteon Configuration"
            page_title = "Insteon Plugin Configuration"
            hs.RegisterConfigLink(Me, "Insteon")
            ' The help-link registration has its own empty Catch, so a failure there does not skip
            ' the log lines that follow.
            Try
                hs.RegisterHelpLink("/Insteon/Insteon PLC Plug-in Documentation.pdf", "Insteon (PLC) Plug-In Documentation", "Insteon")
            Catch ex As Exception
            End Try
            gLogManager.OutputHSLog("Host System: " & hs.ApplicationName & " " & hs.version, LogErrorType.Verbose)
            gLogManager.OutputHSLog("Plugin: " & Defines.PLUGINFILENAME & " - " & Defines.VERSIONTEXT, LogErrorType.Info)
            gLogManager.OutputHSLog("RegisterCallback Completed", LogErrorType.Info)
        Catch ex As Exception
        End Try
    End Sub


    Public Function AccessLevel() As Integer
        Return 1
    End Function


    ''' <summary>
    ''' Returns 0 while gInterfaceIsGood is set and 2 otherwise.
    ''' </summary>
    Public Function InterfaceStatus() As Integer
        If gInterfaceIsGood Then
            Return 0
        End If
        Return 2
    End Function

    Public Sub ConfigX10()
    End Sub

    Public Sub ShutDownX10()
        gLogManager.OutputHSLog("Enter ShutdownX10", LogErrorType.Verbose)
        ShutdownPlugin(1)
        gLogManager.OutputHSLog("Exit ShutdownX10", LogErrorType.Verbose)
    End Sub

    ''' <summary>
    ''' The port is recorded only when IO is not yet initialized, so a port already set by InitIO is
    ''' kept. Returns "" on success, otherwise InitPlugin's message or the exception text.
    ''' </summary>
    Public Function InitX10(ByRef port As Integer) As String  'Return blank String is success, otherwise return an error message
        Dim retval As String = ""
        Try
            If Not gIOInitialized Then
                gHSSetComPort = "COM" & port.ToString
            End If
            gLogManager.OutputHSLog("Enter InitX10", LogErrorType.Verbose)
            retval = InitPlugin(1)
        Catch ex As Exception
            gLogManager.ReportError("InitX10", ex)
            retval = ex.ToString
        Finally
            gLogManager.OutputHSLog("Exit InitX10", LogErrorType.Verbose)
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' When X10 is not initialized or the interface is not good, the command is dropped without any
    ''' log entry. waitflag False queues the record for the transmit thread; waitflag True calls
    ''' TransmitMessage on the caller's thread.
    ''' </summary>
    Public Sub SendX10(ByVal housecode As String, ByVal devicecode As String, ByVal cmd As Short, ByVal dimpercent As Short, ByVal Data1 As Short, ByVal Data2 As Short, ByVal waitflag As Boolean)
        Dim TransmitMsg As New TransmitMsgType
        Try
            If gX10Initialized And gInterfaceIsGood Then
                TransmitMsg.MsgType = X10_MESSAGE
                TransmitMsg.X10Msg.cmd = cmd
                TransmitMsg.X10Msg.hc = housecode
                TransmitMsg.X10Msg.dc = devicecode
                TransmitMsg.X10Msg.pcnt = dimpercent
                TransmitMsg.X10Msg.data1 = Data1
                TransmitMsg.X10Msg.data2 = Data2
                If Not waitflag Then
                    gLogManager.OutputHSLog("Queueing X10 Command: " & Trim(housecode) & Trim(devicecode) & " Cmd:" & Str(cmd) & " Pcnt:" & Str(dimpercent) & " Data1: " & Str(Data1) & " Data2:" & Str(Data2), LogErrorType.Verbose)
                    gTransmitMsgQueue.Enqueue(TransmitMsg)
                Else
                    gLogManager.OutputHSLog("Immediate Send X10 Command: " & Trim(housecode) & Trim(devicecode) & " Cmd:" & Str(cmd) & " Pcnt:" & Str(dimpercent) & " Data1: " & Str(Data1) & " Data2:" & Str(Data2), LogErrorType.Verbose)
                    TransmitMessage(TransmitMsg)
                End If
            End If
        Catch ex As Exception
            gLogManager.ReportError("SendX10", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queued path: forwards with waitflag False and ignores dvclass.
    ''' </summary>
    Public Sub Exec(ByRef dvclass As Object, ByRef housecode As String, ByRef devicecode As String, ByRef command_Renamed As Short, ByRef dimpercent As Short, ByRef Data1 As Short, ByRef Data2 As Short)
        SendX10(housecode, devicecode, command_Renamed, dimpercent, Data1, Data2, False)
    End Sub

    ''' <summary>
    ''' Immediate path: forwards with waitflag True, so the send runs on the caller's thread before
    ''' this returns.
    ''' </summary>
    Public Sub ExecWait(ByRef dv As Object, ByRef housecode As String, ByRef devicecode As String, ByRef cmd As Short, ByRef brightness As Short, ByRef Data1 As Short, ByRef Data2 As Short)
        SendX10(housecode, devicecode, cmd, brightness, Data1, Data2, True)
    End Sub

    Public Function GetDeviceStatus(ByRef housecode As String, ByRef devicecode As String) As Short
    End Function

    ''' <summary>
    ''' Always overwrites the port name; for example, Port 3 gives "COM3". The function's value is
    ''' assigned by name in both branches. InitializationComplete sits after the Try block, so it
    ''' runs even when InitPlugin throws.
    ''' </summary>
    Public Function InitIO(ByVal Port As Long) As String
        Try
            gHSSetComPort = "COM" & Port.ToString
            gLogManager.InitializationRestarted()
            gLogManager.OutputHSLog("Enter InitIO", LogErrorType.Verbose)
            InitIO = InitPlugin(2)
        Catch ex As Exception
            gLogManager.ReportError("InitIO", ex)
            InitIO = ex.ToString
        Finally
            gLogManager.OutputHSLog("Exit InitIO", LogErrorType.Verbose)
        End Try
        gLogManager.InitializationComplete()
        Return InitIO
    End Function

    Public Sub ShutdownIO()
        gLogManager.OutputHSLog("Enter ShutdownIO", LogErrorType.Verbose)
        ShutdownPlugin(2)
        gLogManager.OutputHSLog("Exit ShutdownIO", LogErrorType.Verbose)
    End Sub

    ''' <summary>
    ''' Only logs. Configuration goes through the HTML page registered in RegisterCallback.
    ''' </summary>
    Public Sub ConfigIO()
        gLogManager.OutputHSLog("Enter ConfigIO", LogErrorType.Verbose)
        gLogManager.OutputHSLog("Error: This plug-in uses an HTML configuration page and has registered a link with HomeSeer.  HomeSeer should not be calling this function.", LogErrorType.Verbose)
        gLogManager.OutputHSLog("Exit ConfigIO", LogErrorType.Verbose)
    End Sub

    ''' <summary>
    ''' Forwards every argument to SetIOEx and adds two empty strings for its extra parameters.
    ''' </summary>
    Public Sub SetIO(ByVal dv As Object, ByVal HouseCode As String, ByVal devicecode As String, ByVal Command As Integer, ByVal brightness As Integer, ByVal data1 As Integer, ByVal data2 As Integer)
        SetIOEx(dv, HouseCode, devicecode, Command, brightness, data1, data2, "", "")
    End Sub

End Class
