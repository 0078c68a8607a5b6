' Converts X10 house letters and unit numbers to and from the hex digits the PLM uses, and
' forwards the plug-in's generic Interface_* calls to the PLM_* driver.
' Interface_AddIdsToInterface reads device, group and extra-device settings from the config and
' programs link records through Interface_AddRecord, which holds the RESOURCE_RECORD_MANAGEMENT
' lock around each PLM_AddID call. The SDM_* routines drive the SDM COM object held in DM, mostly
' by sending it text commands. SDM_Interface_Initialize must run first: it creates DM, enables
' blocking mode and stores the interface ID. SDM_SendText only talks to DM while gInterfaceIsGood
' is set; tap-add mode and hard reset switch the shared gPollingEnabled and gGlobalTapAddMode
' flags.
Imports System
Imports System.Collections.Generic
Imports System.Web
Imports System.IO.Ports
Imports System.Text.RegularExpressions
Imports System.Reflection
Imports Scheduler
Imports HomeSeerAPI
Imports spiMDL
Imports IOPort
Imports System.IO.Stream
Imports System.Net.Sockets
Imports IP

Partial Public Class HSPI

    ''' <summary>
    ''' Sent to the SDM by SDM_HardReset, after the factory reset command and a wait.
    ''' </summary>
    Private Const DLTIMERCOREAPP As String = "DL=INSTEON.net:timercoreapp12"


#Region "PLM Driver functions"
    ''' <summary>
    ''' Matches the string exactly, so "01", " 1", "0" or "17" all give "". Each of the 16 results
    ''' is a different hex digit, and DecodePLMX10DeviceCode maps each digit back. For example "7"
    ''' gives "5", and the nibble 5 decodes back to "7".
    ''' </summary>
    Function MakePLMX10UnitCode(ByVal DC As String) As String
        MakePLMX10UnitCode = ""
        Select Case DC
            Case "1"
                MakePLMX10UnitCode = "6"
            Case "2"
                MakePLMX10UnitCode = "E"
            Case "3"
                MakePLMX10UnitCode = "2"
            Case "4"
                MakePLMX10UnitCode = "A"
            Case "5"
                MakePLMX10UnitCode = "1"
            Case "6"
                MakePLMX10UnitCode = "9"
            Case "7"
                MakePLMX10UnitCode = "5"
            Case "8"
                MakePLMX10UnitCode = "D"
            Case "9"
                MakePLMX10UnitCode = "7"
            Case "10"
                MakePLMX10UnitCode = "F"
            Case "11"
                MakePLMX10UnitCode = "3"
            Case "12"
                MakePLMX10UnitCode = "B"
            Case "13"
                MakePLMX10UnitCode = "0"
            Case "14"
                MakePLMX10UnitCode = "8"
            Case "15"
                MakePLMX10UnitCode = "4"
            Case "16"
                MakePLMX10UnitCode = "C"
        End Select

    End Function

    ''' <summary>
    ''' Reads only the low nibble of the byte, the half where MakePLMX10UnitCode's digit belongs.
    ''' All 16 nibble values have a case, so the result is never empty; for example &amp;H65 masks
    ''' to 5 and returns "7".
    ''' </summary>
    Function DecodePLMX10DeviceCode(ByVal InByte As Byte) As String
        Dim bCode As Integer
        DecodePLMX10DeviceCode = ""
        bCode = InByte And &HF
        Select Case bCode
            Case &H6
                DecodePLMX10DeviceCode = "1"
            Case &HE
                DecodePLMX10DeviceCode = "2"
            Case &H2
                DecodePLMX10DeviceCode = "3"
            Case &HA
                DecodePLMX10DeviceCode = "4"
            Case &H1
                DecodePLMX10DeviceCode = "5"
            Case &H9
                DecodePLMX10DeviceCode = "6"
            Case &H5
                DecodePLMX10DeviceCode = "7"
            Case &HD
                DecodePLMX10DeviceCode = "8"
            Case &H7
                DecodePLMX10DeviceCode = "9"
            Case &HF
                DecodePLMX10DeviceCode = "10"
            Case &H3
                DecodePLMX10DeviceCode = "11"
            Case &HB
                DecodePLMX10DeviceCode = "12"
            Case &H0
                DecodePLMX10DeviceCode = "13"
            Case &H8
                DecodePLMX10DeviceCode = "14"
            Case &H4
                DecodePLMX10DeviceCode = "15"
            Case &HC
                DecodePLMX10DeviceCode = "16"
        End Select
    End Function
    ''' <summary>
    ''' Reads only the high nibble, so one address byte carries both halves. For example &amp;H65
    ''' masks to &amp;H60 and gives "A", which with the low nibble makes the address A7. All 16
    ''' high-nibble values are covered, so the result is never empty.
    ''' </summary>
    Function DecodePLMX10HouseCode(ByVal InByte As Byte) As String
        Dim bCode As Integer

        DecodePLMX10HouseCode = ""
        bCode = InByte And &HF0
        Select Case bCode
            Case &H60
                DecodePLMX10HouseCode = "A"
            Case &HE0
                DecodePLMX10HouseCode = "B"
            Case &H20
                DecodePLMX10HouseCode = "C"
            Case &HA0
                DecodePLMX10HouseCode = "D"
            Case &H10
                DecodePLMX10HouseCode = "E"
            Case &H90
                DecodePLMX10HouseCode = "F"
            Case &H50
                DecodePLMX10HouseCode = "G"
            Case &HD0
                DecodePLMX10HouseCode = "H"
            Case &H70
                DecodePLMX10HouseCode = "I"
            Case &HF0
                DecodePLMX10HouseCode = "J"
            Case &H30
                DecodePLMX10HouseCode = "K"
            Case &HB0
                DecodePLMX10HouseCode = "L"
            Case &H0
                DecodePLMX10HouseCode = "M"
            Case &H80
                DecodePLMX10HouseCode = "N"
            Case &H40
                DecodePLMX10HouseCode = "O"
            Case &HC0
                DecodePLMX10HouseCode = "P"
        End Select
    End Function

    ''' <summary>
    ''' Asc reads only the first character, so "AB" passes as "A". An empty string makes Asc throw,
    ''' the Catch swallows it, and the result is False; ToUpper makes lowercase "a" through "p"
    ''' valid.
    ''' </summary>
    Function ValidateX10HouseCode(ByVal HC As String) As Boolean
        Try
            If Asc(HC.ToUpper) >= 65 And Asc(HC.ToUpper) <= 80 Then
                Return True
            End If
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Val parses a leading number and ignores trailing text, so "16x" is accepted. An empty or
    ''' non-numeric string gives 0 and is rejected.
    ''' </summary>
    Function ValidateX10UnitCode(ByVal DC As String) As Boolean
        Try
            Dim DV As Integer
            DV = Val(DC)
            If DV >= 1 And DV <= 16 Then
                Return True
            End If
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' AndAlso skips the unit check when the house code is already invalid.
    ''' </summary>
    Function ValidateX10Address(ByVal HC As String, ByVal DC As String) As Boolean
        Return ValidateX10HouseCode(HC) AndAlso ValidateX10UnitCode(DC)
    End Function

    ''' <summary>
    ''' ToUpper makes the match case-insensitive. Anything outside A through P returns "", and each
    ''' result decodes back through DecodePLMX10HouseCode.
    ''' </summary>
    Function MakePLMX10HouseCode(ByVal HC As String) As String
        MakePLMX10HouseCode = ""
        Select Case HC.ToUpper
            Case "A"
                MakePLMX10HouseCode = "6"
            Case "B"
                MakePLMX10HouseCode = "E"
            Case "C"
                MakePLMX10HouseCode = "2"
            Case "D"
                MakePLMX10HouseCode = "A"
            Case "E"
                MakePLMX10HouseCode = "1"
            Case "F"
                MakePLMX10HouseCode = "9"
            Case "G"
                MakePLMX10HouseCode = "5"
            Case "H"
                MakePLMX10HouseCode = "D"
            Case "I"
                MakePLMX10HouseCode = "7"
            Case "J"
                MakePLMX10HouseCode = "F"
            Case "K"
                MakePLMX10HouseCode = "3"
            Case "L"
                MakePLMX10HouseCode = "B"
            Case "M"
                MakePLMX10HouseCode = "0"
            Case "N"
                MakePLMX10HouseCode = "8"
            Case "O"
                MakePLMX10HouseCode = "4"
            Case "P"
                MakePLMX10HouseCode = "C"
        End Select
    End Function
#End Region

#Region "Interface Module functions"
    Public Function Interface_Initialize() As String
        Return PLM_Interface_Initialize()
    End Function
    Public Function Interface_Shutdown() As String
        Return PLM_Interface_Shutdown()
    End Function
#End Region

#Region "Interface IDriver.cs function proxies"
    Public Function Interface_IsResponding() As Boolean
        Return PLM_IsResponding()
    End Function
    ''' <summary>
    ''' Polling is switched off for the whole tap-add session and only switched back on by
    ''' EndTapAddMode, so the two must be called as a pair.
    ''' </summary>
    Public Sub BeginTapAddMode()
        gPollingEnabled = False
        PLM_BeginTapAddMode()
    End Sub
    Public Sub ContinueTapAddMode()
        PLM_ContinueTapAddMode()
    End Sub
    Public Sub EndTapAddMode()
        gPollingEnabled = True
        PLM_EndTapAddMode()
    End Sub
    Public Sub Interface_HardReset()
        PLM_HardReset()
    End Sub
    Public Sub Interface_DumpLinkTable()
    End Sub

#End Region

#Region "PLM Buffer management Functions"
    ''' <summary>
    ''' Records are counted even in SimulateMode, where nothing is sent to the interface. This lets
    ''' a caller learn how many records a refresh would write. The result is 0 whenever
    ''' gInterfaceIsGood is False.
    ''' </summary>
    Public Function Interface_AddIdsToInterface(Optional ByVal SpecificDeviceAddress As String = "", Optional ByVal SimulateMode As Boolean = False) As Integer
        ' This function will cause the low level driver to add IDs to inside the interface from the current configuration file
        ' This comes directly from the Config File to prevent extra tables in the plugin for maintenance
        '
        ' returns: Number of records added
        Dim DevAddr As String
        Dim DevLoc As String
        Dim DevName As String
        Dim DevType As String
        Dim DevCode As String
        Dim NumDevices As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim GrpNum As Integer
        Dim NumGroups As Integer
        Dim GroupDevices As String
        Dim GrpMember() As String
        Dim GrpMemberCount As Integer
        Dim NumMembers As Integer

        Dim DevFound As Boolean
        Dim DevList(255) As String
        Dim DevCount As Integer
        Dim ExtraInsteonDevs As String
        Dim ExtraInsteonDevList() As String

        Interface_AddIdsToInterface = 0
        If gInterfaceIsGood Then
            NumDevices = CInt(GetStringSetting("Config", "NumDevices", "0"))
            If Not SimulateMode Then
                gLogManager.OutputHSLog("Refreshing PLC database with records for " & NumDevices.ToString & " Insteon devices", enumLogLvls.Log_Lvl_Debug)
            End If

            For j = 1 To NumDevices
                DevCode = "Device " & Trim(Str(j))
                DevAddr = GetStringSetting(DevCode, "DeviceID", "")
                ' An empty SpecificDeviceAddress selects every configured device; otherwise only
                ' the device whose DeviceID matches exactly.
                If SpecificDeviceAddress.Length = 0 Or SpecificDeviceAddress = DevAddr Then
                    DevName = GetStringSetting(DevCode, "DeviceName", "")
                    DevLoc = GetStringSetting(DevCode, "DeviceLocation", "")
                    DevType = GetStringSetting(DevCode, "DeviceType", "")
                    ' Add One ID for each group on the device.  This routine assumes all 
                    ' groups will have the same Link as the main group.
                    ' Only two parameters are important here, 
                    ' the Insteon Address of the Base Device(Insteon ID)
                    ' and the Group Number.
                    NumGroups = GetInsteonDeviceNumGroups(DevType, QueryDeviceSpecialValue(j, "FPType", "0"))

                    ' Each group writes one record for its own number. Every group above 1 also
                    ' writes a second record for its configured link group. For example, a device
                    ' with 3 groups writes 1 + 2 + 2 = 5 records.
                    For i = 1 To NumGroups
                        If Not SimulateMode Then
                            Interface_AddRecord(DevAddr, i, True)
                        End If
                        Interface_AddIdsToInterface += 1
                        If i > 1 Then
                            ' Get Link ID for groups which aren't the main group
                            GrpNum = GetStringSetting(DevCode, "GroupLinkAddress" & Str(i), i.ToString)
                            If Not SimulateMode Then
                                Interface_AddRecord(DevAddr, GrpNum, False)
                            End If
                            Interface_AddIdsToInterface += 1
                        End If
                    Next i
                End If ' Specific Device Address Match
            Next j
            ' add groups
            NumGroups = GetIntSetting("Config", "NumGroups", 0)
            For i = 1 To NumGroups
                DevCode = "Group " & Trim(Str(i))
                GrpNum = GetIntSetting(DevCode, "GroupNum", -1)
                NumMembers = GetIntSetting(DevCode, "NumParticipants", -1)
                GroupDevices = GetStringSetting(DevCode, "Participants", "")
                ' Participants is a flat comma list taken in triples, and the device address is
                ' the part of each triple's first field before its colon. For example, six fields
                ' make two members; each first field must contain a colon or Substring fails.
                GrpMember = Split(GroupDevices, ",")
                ' The division is floating point, and the result is converted to Integer on
                ' assignment.
                GrpMemberCount = (UBound(GrpMember) + 1) / 3
                ' DevList is cleared for each group, so an address is deduplicated only within one
                ' group. DevList holds at most 255 distinct addresses per group.
                DevCount = 0
                For j = 1 To GrpMemberCount
                    DevAddr = GrpMember((j - 1) * 3)
                    DevAddr = DevAddr.Substring(0, DevAddr.IndexOf(":"))
                    DevFound = False
                    For k = 1 To DevCount
                        If DevList(k) = DevAddr Then DevFound = True
                    Next k
                    ' Only the first time an address appears in this group's list is it recorded.
                    ' Every member is linked under GrpNum as a record without the slave flag.
                    If DevFound = False AndAlso (SpecificDeviceAddress.Length = 0 Or SpecificDeviceAddress = DevAddr) Then
                        DevCount = DevCount + 1
                        DevList(DevCount) = DevAddr
                        If Not SimulateMode Then
                            Interface_AddRecord(DevAddr, GrpNum, False)
                        End If
                        Interface_AddIdsToInterface += 1
                    End If
                Next j
            Next i
            ' Extra devices are added only during a full refresh, never when a single address was
            ' requested. Entries that fail ValidateInsteonAddress are skipped and not counted.
            If SpecificDeviceAddress.Length = 0 Then
                ' Get the Extra Insteon Devices List
                ExtraInsteonDevs = GetStringSetting("Config", "ExtraInsteonDevices", "")
                If ExtraInsteonDevs.Length > 0 Then
                    ExtraInsteonDevList = Split(ExtraInsteonDevs, ",")
                    For j = 0 To UBound(ExtraInsteonDevList)
                        ' we have to have a local variable here or the original variable gets mangled
                        DevAddr = Trim(ExtraInsteonDevList(j))
                        If ValidateInsteonAddress(DevAddr) = True Then
                            If Not SimulateMode Then
                                Interface_AddRecord(DevAddr, 1, True)
                            End If
                            Interface_AddIdsToInterface += 1
                        End If
                    Next
                End If
            End If
        End If
        If Not SimulateMode Then
            gLogManager.OutputHSLog("A total of " & Interface_AddIdsToInterface.ToString & " records were programmed into the local interface.", enumLogLvls.Log_Lvl_Debug)
        End If
    End Function
    ''' <summary>
    ''' Out-of-range group numbers are logged and dropped before the lock is taken. If the lock is
    ''' not granted within the 30.0 timeout, the record is silently skipped, so the caller's count
    ''' can exceed what was written.
    ''' </summary>
    Private Sub Interface_AddRecord(ByVal InsteonID As String, ByVal iNumGrp As Integer, ByVal AddSlaveRecord As Boolean)
        ' This function will cause the low level driver to add the ID to the
        '  loaded ID list.
        ' Inputs: InsteonID = address of the device to add
        ' AddSlaveRecord = This is a create record with the device with the
        '  interface as controller
        '                   -- Responder entries can not have a false Slave record
        '   true = Add Slave record, Master record
        ' false = Add Master record, no slave record.
        ' Outputs: none
        If iNumGrp < 0 Or iNumGrp > PAGE_REPORT_INFO Then
            gLogManager.OutputHSLog("Bad group number passed to Interface_AddRecord", enumLogLvls.Log_Lvl_Debug)
            Exit Sub
        End If
        If gResourceMgr.RequestExclusive(ResourceNumbers.RESOURCE_RECORD_MANAGEMENT, 30.0) = False Then
            Exit Sub
        End If
        PLM_AddID(InsteonID, iNumGrp, AddSlaveRecord)
        gResourceMgr.ReleaseExclusive(ResourceNumbers.RESOURCE_RECORD_MANAGEMENT)
    End Sub
    ''' <summary>
    ''' Same locking pattern as Interface_AddRecord, but without the group range check.
    ''' </summary>
    Private Sub Interface_RemoveRecord(ByVal InsteonID As String, ByVal iNumGrp As Integer, ByVal RemSlaveRecord As Boolean)
        If gResourceMgr.RequestExclusive(ResourceNumbers.RESOURCE_RECORD_MANAGEMENT, 30.0) = False Then
            Exit Sub
        End If
        PLM_RemoveID(InsteonID, iNumGrp, RemSlaveRecord)
        gResourceMgr.ReleaseExclusive(ResourceNumbers.RESOURCE_RECORD_MANAGEMENT)
    End Sub
#End Region

#Region "Low level X10/Insteon Transmission functions"
    ''' <summary>
    ''' The first nine characters of Cmd are dropped before sending under the "62" prefix, so Cmd
    ''' must be longer than nine characters. A ReplyCode of zero is the only success. Unlike the X10
    ''' senders, this one takes no resource lock.
    ''' </summary>
    Private Function Transmit_Insteon_RAW(ByVal Cmd As String) As Boolean
        ' Cmd is in the Insteon Standard format, let's make it in PLM format
        ' Cmd is =0x62
        Dim ReplyCode As Integer
        Dim R As String = ""

        R = PLM_SendHex("62", Cmd.Substring(9), 0, ReplyCode, False, False, -1)
        If ReplyCode = 0 Then
            Return True
        End If
        Return False
    End Function
    Private Function Transmit_Insteon_X10(ByVal Cmd As String) As Boolean
        ' Cmd is in the Insteon X10 Standard format, let's make it a PLM X10 string
        Dim ReplyCode As Integer
        Dim R As String = ""
        ' The send holds the record-management lock, so it cannot interleave with link record
        ' writes. If the lock is not granted, False is returned and nothing is sent.
        If gResourceMgr.RequestExclusive(ResourceNumbers.RESOURCE_RECORD_MANAGEMENT, 30.0) = False Then
            Return False
        End If
        R = PLM_SendHex("63", Cmd, 0, ReplyCode, False, False, -1)
        gResourceMgr.ReleaseExclusive(ResourceNumbers.RESOURCE_RECORD_MANAGEMENT)
        If ReplyCode = 0 Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Takes and releases the lock but sends nothing; it always returns the fixed message, or ""
    ''' when the lock is refused.
    ''' </summary>
    Private Function Transmit_Insteon_X10Raw(ByVal Cmd As String) As String
        ' Cmd is in the Insteon X10 Standard format, let's make it a PLM X10 string
        If gResourceMgr.RequestExclusive(ResourceNumbers.RESOURCE_RECORD_MANAGEMENT, 30.0) = False Then
            Return ""
        End If
        Transmit_Insteon_X10Raw = "PLM Does not support RAW X10 transmission"
        gResourceMgr.ReleaseExclusive(ResourceNumbers.RESOURCE_RECORD_MANAGEMENT)
    End Function
#End Region

#Region "SDM Driver functions"

#Region "SDM Interface Module functions"
    ''' <summary>
    ''' Returns "" on success or an error message when the firmware is too old. Any failure to
    ''' connect, scan or set blocking mode is thrown as an exception instead.
    ''' </summary>
    Public Function SDM_Interface_Initialize() As String
        ' this starts the SDM, checks for an interface and then polls the SDM for information
        ' about the interface.
        Dim FirmVer As String
        Dim FirmVerMainPos As Integer
        Dim FirmVerMain As Integer
        Dim FirmVerSubMain As Integer

        SDM_Interface_Initialize = ""
        FirmVer = ""


        gLogManager.OutputHSLog("Connecting to SmartHome Device Manager (SDM) component...", enumLogLvls.Log_Lvl_Warn)
        Try
            ' need to take into acount the chance another instance of the SDM is already running and we just need to connect to it
            If DM Is Nothing Then
                DM = CreateObject("SDM3Server.SDM3")
            End If
        Catch ex As Exception
            gLogManager.OutputHSLog("Could not connect to the SDM service, please check that the SmartHome Device Manager is properly installed.", enumLogLvls.Log_Lvl_Warn)
            Throw New Exception("Could not connect to the SDM service, please check that the SmartHome Device Manager properly installed.")
        End Try
        If DM Is Nothing Then
            gLogManager.OutputHSLog("Could not connect to the SDM service, please check that the SmartHome Device Manager is properly installed.", enumLogLvls.Log_Lvl_Warn)
            Throw New Exception("Can't connect to SDM, please check that the SmartHome Device Manager is properly installed.")
        End If
        gLogManager.OutputHSLog("Connected to SDM component, Checking Insteon interface connection...", enumLogLvls.Log_Lvl_Info)
        ' The wait gives the newly connected SDM time before the first responsiveness check. A
        ' second check follows the port scan, and only that second failure is fatal.
        wait(2)
        If Interface_IsResponding() = False Then
            gLogManager.OutputHSLog("The SDM did not find your Insteon interface, now scanning COM and USB ports for the interface...", enumLogLvls.Log_Lvl_Warn)
            Try
                ' Setting the port to "?" asks the SDM to scan the COM and USB ports.
                DM.port = "?"
            Catch ex As Exception
                Throw New Exception("The SDM threw a fatal exception when scanning for the PLC, can NOT continue.")
            End Try
            wait(3)
            If Interface_IsResponding() = False Then
                Throw New Exception("The SDM can not find or connect to your Insteon interface, check the connections to the PLC and try again.")
            End If
        End If
        ' set blocking mode
        Try
            ' Blocking mode is retried once after a wait. SDM_SendText relies on blocking being
            ' the normal state.
            DM.blocking = True
        Catch ex As Exception
            gLogManager.OutputHSLog("Initial SetBlocking attempt on SDM failed, trying again...", enumLogLvls.Log_Lvl_Warn)
            wait(2)
            Try
                DM.blocking = True
            Catch exc As Exception
                gLogManager.OutputHSLog("Second SetBlocking attempt on SDM failed. Fatal SDM error, can not continue...", enumLogLvls.Log_Lvl_Warn)
                Throw New Exception("The plug-in can not communicate with the SDM service.  Blocking mode can not be set.")
            End Try
        End Try
        FirmVer = DM.GetFirmwareVersion
        ' Splits the version at the first dot. For example "2.12" gives main 2 and sub 12 and is
        ' accepted, while "2.5" gives sub 5 and is rejected. A version with no dot leaves both at
        ' 0 and is also rejected.
        FirmVerMainPos = FirmVer.IndexOf(".")
        If FirmVerMainPos > -1 Then
            FirmVerMain = Val(FirmVer.Substring(0, FirmVerMainPos))
            FirmVerSubMain = Val(FirmVer.Substring(FirmVerMainPos + 1))
        End If
        gLogManager.OutputHSLog("Insteon interface found containing firmware version " & FirmVer & " (Version" & Str(FirmVerMain) & " Revision" & Str(FirmVerSubMain) & ")", enumLogLvls.Log_Lvl_Warn)
        If FirmVerMain < 2 Or (FirmVerMain = 2 And FirmVerSubMain < 12) Then
            SDM_Interface_Initialize = "Error: You are running an Insteon interface with old firmware that is not compatible with this plug-in.  Please contact SmartHome support for an updated unit with at least firmware version 2 revision 12."
            gLogManager.OutputHSLog(SDM_Interface_Initialize, enumLogLvls.Log_Lvl_Debug)
            ' On the version error, gInterfaceInsteonID is left unchanged and the message is
            ' returned instead of being thrown.
            Exit Function
        End If
        ' Get the Insteon ID for the interface
        gInterfaceInsteonID = DM.GetMyID
        gLogManager.OutputHSLog("Insteon interface Address: " & gInterfaceInsteonID, enumLogLvls.Log_Lvl_Info)
        Return SDM_Interface_Initialize
    End Function
    Public Function SDM_Interface_Shutdown() As String
        Try
            DM = Nothing
        Catch
        End Try
        Return ""
    End Function

#End Region

#Region "SDM Interface functions"
    ''' <summary>
    ''' Two reply forms count as success: any text containing "responded", or exactly
    ''' "isresponding=true" ignoring case. The wait looks for text containing "respond". Any
    ''' exception is reported and treated as not responding.
    ''' </summary>
    Public Function SDM_IsResponding() As Boolean
        ' Test that the driver is responding with ACKs for all commands
        ' Returns: True if responding correctly, Else False.
        Dim retval As String
        Try
            retval = DM.SendText("IsResponding=")
            retval = WaitForInsteonText("respond", PAGE_EDIT_DEVICE)
            gLogManager.OutputHSLog("IsResponding returned: '" & retval & "'", enumLogLvls.Log_Lvl_Debug)
            If retval.Contains("responded") Then
                Return True
            ElseIf LCase(retval) = "isresponding=true" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            gLogManager.ReportError("IsDMResponding", ex)
            Return False
        End Try
    End Function


#End Region

#Region "Tap Mode Insteon Device Add/Remove functions"

    Public Sub SDM_BeginTapAddMode()
        ' This procedure will tell the SDM to enter Tap Add Mode and scan for ANY compatible Insteon device
        ' A torrent of incoming records will be received after entering this mode.
        ' The tap mode is disabled temporarily until windows are opened to handle the device info.
        ContinueTapAddMode()
        ' The device counter and last device type are reset each time a tap-add session begins.
        gTapAddModeDevices = 0
        gTapAddLastDeviceType = ""
    End Sub
    ''' <summary>
    ''' Both commands have to be resent after every add event to keep the interface in tap-add mode.
    ''' The global flag is set after they are sent.
    ''' </summary>
    Public Sub SDM_ContinueTapAddMode()
        ' Send the command to remain in tap add mode, this needs repeated for every add event we have...
        SDM_SendText("SetImage=0xFB25,0xFE")
        SDM_SendText("sendeventraw=0x41")
        gGlobalTapAddMode = True
    End Sub
    ''' <summary>
    ''' The flag is cleared before the exit command is sent, so incoming handlers stop treating
    ''' events as tap-add events first. Polling is not restored here; EndTapAddMode does that.
    ''' </summary>
    Public Sub SDM_EndTapAddMode()
        ' This procedure will Take the SDM out of TapaddMode
        gGlobalTapAddMode = False
        ' disable tap add mode..
        SDM_SendText("sendeventraw=0x45")
    End Sub
    ''' <summary>
    ''' Polling is switched off and not switched back on here. Each command is followed by a wait so
    ''' the SDM can finish before the next step.
    ''' </summary>
    Public Sub SDM_HardReset()
        ' Destroy Links in the databases, and enter HomeSeer Link mode.
        ' Will erase BOTH the SDM and the Interface Databases of ALL Link Data
        '
        gPollingEnabled = False
        SDM_SendText("SendHardReset=Factory")
        wait(5)
        SDM_SendText(DLTIMERCOREAPP)
        wait(5)
    End Sub
#End Region

#Region "Low level SDM functions"
    ''' <summary>
    ''' Non-blocking sends switch DM out of blocking mode for this one call and back afterwards.
    ''' When gInterfaceIsGood is False, nothing is sent and "" is returned after logging. Exceptions
    ''' are reported and also give "".
    ''' </summary>
    Private Function SDM_SendText(ByVal Cmd As String, Optional ByVal Blocking As Boolean = True) As String
        ' By default ALL DM_SendText commands are performed in Blocking mode
        Dim myResult As String = ""
        Try
            If gInterfaceIsGood Then
                If Blocking = False Then
                    ' Enter non-blocking mode
                    DM.blocking = False
                End If
                gLogManager.OutputHSLog("Calling DM: '" & Cmd & "'...", enumLogLvls.Log_Lvl_Debug)
                myResult = DM.SendText(Cmd)
                If Blocking = False Then
                    ' enter Blocking mode
                    DM.blocking = True
                End If
                Return myResult
            Else
                gLogManager.OutputHSLog("No SDM/PLC connection when asked to send : " & Cmd, enumLogLvls.Log_Lvl_Info)
            End If
        Catch ex As Exception
            gLogManager.ReportError("Error In SDM when attempting to call DM.SendText('" & Cmd & "') " & ex.ToString)
            Return ""
        End Try
        Return myResult
    End Function
    ''' <summary>
    ''' The reply is not used. The two log markers bracket whatever the link dump writes to the log
    ''' during the wait.
    ''' </summary>
    Private Sub SDM_DumpLinkTable()
        ' Request the Link Table from the SDM and give it time to be dumped
        Dim SS As String

        SS = SDM_SendText("getLinks")
        gLogManager.OutputHSLog("*** START Dumped PLC Link Table ***", enumLogLvls.Log_Lvl_AllData)
        wait(5)
        gLogManager.OutputHSLog("*** END Dumped PLC Link Table ***", enumLogLvls.Log_Lvl_AllData)
    End Sub

    ''' <summary>
    ''' The command has the form "addid=&lt;id&gt;,&lt;group&gt;,S" when a slave record is wanted,
    ''' or M otherwise. Invalid addresses are ignored without logging.
    ''' </summary>
    Private Sub SDM_AddID(ByVal InsteonID As String, iGrpNum As Integer, ByVal AddSlaveRecord As Boolean)
        ' This will add a Device to the records list inside the interface.  
        ' Add the device for the specified group number.  (is this a responder record too?)
        ' These will be added to the SDM device database
        Dim RecType As String   ' Routine Passed Record Type
        If ValidateInsteonAddress(InsteonID) = True Then
            Try
                gLogManager.OutputHSLog("Calling DM.AddRecord for " & InsteonID & " " & iGrpNum.ToString & " " & AddSlaveRecord.ToString, enumLogLvls.Log_Lvl_Info)
                If AddSlaveRecord = True Then
                    RecType = "S"
                Else
                    RecType = "M"
                End If
                SDM_SendText("addid=" & InsteonID & "," & iGrpNum.ToString & "," & RecType)
            Catch ex As Exception
                gLogManager.ReportError("Error In SDM when attempting to call AddRecord(" & InsteonID & ", " & AddSlaveRecord.ToString & ", " & iGrpNum.ToString & ", 0, 0, 0): " & ex.ToString)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' This calls DM.RemoveRecord directly rather than going through SDM_SendText, so it does not
    ''' check gInterfaceIsGood. Its arguments are ordered address, slave flag, group, unlike the
    ''' addid text command.
    ''' </summary>
    Private Sub SDM_RemoveID(ByVal InsteonID As String, iGrpNum As Integer, ByVal DelSlaveRecord As Boolean)
        If ValidateInsteonAddress(InsteonID) = True Then
            Try
                gLogManager.OutputHSLog("Calling DM.RemoveRecord for " & InsteonID & " " & iGrpNum.ToString & " " & DelSlaveRecord.ToString, enumLogLvls.Log_Lvl_Info)
                DM.RemoveRecord(InsteonID, DelSlaveRecord, iGrpNum)
            Catch ex As Exception
                gLogManager.ReportError("Error In SDM when attempting to call RemoveRecord(" & InsteonID & ", " & DelSlaveRecord.ToString & ", " & iGrpNum.ToString & "): " & ex.ToString)
            End Try
        End If
    End Sub
#End Region
#End Region

End Class
