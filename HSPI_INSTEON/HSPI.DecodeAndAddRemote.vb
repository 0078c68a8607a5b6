Imports System.Text
Imports System.IO.Ports
Imports System.Text.RegularExpressions

Partial Public Class HSPI


#Region "Support Functions and general constants"

    ''' <summary>
    ''' This function converts a command string to a readable string
    ''' </summary>
    ''' <param name="Cmd">The command byte string</param>
    ''' <param name="Adr1">Optional - part of the address</param>
    ''' <param name="Adr2">Optional - part of the address</param>
    ''' <param name="Adr3">Optional - part of the address</param>
    ''' <param name="FlagsHNibble">The high nibble only should be passed here used to determine broadcast events</param>
    ''' <returns>A human readable string of the command</returns>
    ''' <remarks></remarks>
    Private Function CommandToString(ByVal Cmd As String, ByVal Adr1 As String, ByVal Adr2 As String, ByVal Adr3 As String, ByVal FlagsHNibble As Byte) As String

        'FlagsHNibble contains the masked high nibble of the incomming Flags byte.  Only the high nibble should be used
        'to discriminate between broadcast and non-broadcast messages where validation is required

        If Cmd.Length = 1 Then Cmd = "0" & Cmd

        ' Only exactly 128 selects the broadcast table; every other value, including 0 from
        ' DecodeRawTransmit, uses the direct command table. Callers must pass the flags masked to
        ' the high nibble.
        Select Case FlagsHNibble
            Case 128 'Broadcast message
                Select Case Cmd
                    Case "00"
                        Return "Announce"
                    Case "01" 'This message is sent when an Insteon set button is pressed on a device (the button-set mode toggles)
                        ' Adr1 and Adr2 together form the device type and Adr3 is the firmware
                        ' version, taken from the destination field of the broadcast.
                        Return "Device ID Broadcast/Set button slave, Type:" & Adr1 & Adr2 & " Firmware Ver:" & Adr3
                    Case "02" 'This message is sent when an Insteon set button is pressed on the PLM
                        Return "Set button master, Type:" & Adr1 & Adr2 & " Firmware Ver:" & Adr3
                    Case "03"
                        Return "Status Changed"
                    Case Else
                        Return "Unknown Broadcast Msg " & Cmd
                End Select
            Case Else
                Select Case Cmd
                    Case "01"
                        Return "Assign to Group"
                    Case "02"
                        Return "Delete From Group"
                    Case "03"
                        Return "Read Connections"
                    Case "04"
                        Return "Read Dev. Data"
                    Case "05"
                        Return "Factory Reset"
                    Case "06"
                        Return "Device Reset"
                    Case "07"
                        Return "Terminate Download"
                    Case "02"
                        Return "Delete From Group"
                    Case "09"
                        Return "Enter Mstr Prg Mode"
                    Case "0A"
                        Return "Enter Slv Prg Mode"
                    Case "10"
                        Return "Ping"
                    Case "11"
                        Return "Go ON"
                    Case "12"
                        Return "Go ON fast"
                    Case "13"
                        Return "Go OFF"
                    Case "14"
                        Return "Go OFF Fast"
                    Case "15"
                        Return "Brighten"
                    Case "16"
                        Return "Dim"
                    Case "17"
                        Return "Start Ramp"
                    Case "18"
                        Return "Stop Ramp"
                    Case "19"
                        Return "Status Request"
                    Case "1A"
                        Return "Status Report"
                    Case "1B"
                        Return "Read Last Lvl"
                    Case "1C"
                        Return "Set Last Lvl"
                    Case "1D"
                        Return "Read Preset Lvl"
                    Case "1E"
                        Return "Set Preset Lvl"
                    Case "1F"
                        Return "Read Op Flags"
                    Case "20"
                        Return "Set Op Flags"
                    Case "21"
                        Return "Del Grp X10"
                    Case "22"
                        Return "Local Load Off"
                    Case "23"
                        Return "Local Load On"
                    Case "24"
                        Return "Do Read EE"
                    Case "25"
                        Return "Level Poke"
                    Case "26"
                        Return "Rate Poke"
                    Case "27"
                        Return "Current Status"
                    Case "28"
                        Return "Set MSB Loc."
                    Case "29"
                        Return "Poke"
                    Case "2A"
                        Return "Poke Ext."
                    Case "2B"
                        Return "Peek"
                    Case Else
                        Return "Unknown " & Cmd
                End Select
        End Select
    End Function

    ''' <summary>
    ''' This function converts the Insteon flags byte to a string
    ''' </summary>
    ''' <param name="Flags">The flags byte as a string</param>
    ''' <returns>The human-readable message type</returns>
    ''' <remarks></remarks>
    Public Function FlagsToString(ByVal Flags As String) As String

        'Format of flags = bit7-5: message flags (abc)
        '                  bit4-0: Reserved for future expansion
        '             a=0: Broadcast message (when 1, a normal message)
        '             b=1: Acknowlegement (or a=1 when a=0 is Group message nack)
        '             c=1: Group message  (or b=1 when a=0 is a Group message ack)

        '111 = NAK group broadcast
        '110 = ACK group broadcast
        '101 = NAK unicast message
        '100 = ACK unicast message
        '011 = Reserved
        '010 = Reserved
        '001 = Group broadcast
        '000 = Standard broadcast message

        Dim Tmp As Integer
        Dim S As String = ""

        ' A string that is not hex throws here. There is no handler in this function, so the
        ' exception goes to the caller.
        Tmp = Convert.ToInt32(Flags, 16)
        ' 224 keeps bits 7-5, so only eight results are possible. For example "CF" = 207 And 224 =
        ' 192.
        Tmp = Tmp And 224 'bits 4-0 are filtered with a mask of 224
        Select Case Tmp
            Case 128 '100 = ACK unicast message
                Return "Brdcst"
            Case 0 '000 = Standard broadcast message
                Return "Direct"
            Case 32 '001 = Group broadcast
                Return "Ack/Dir"
            Case 160 '101 = NAK unicast message
                Return "Nak/Dir"
            Case 192 '110 = ACK group broadcast
                Return "Grp Brdcst"
            Case 64
                Return "Grp Cln"
            Case 96
                Return "Ack/Grp Cln"
            Case 224 '111 = NAK group broadcast
                Return "Nak/Grp Cln"
            Case Else
                Return S
        End Select

    End Function

    ''' <summary>
    ''' This function takes a string of the Insteon command and converts its to a human-readable message
    ''' </summary>
    ''' <param name="Raw">The raw incomming response with spaces separating the bytes</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DecodeRawReceive(ByVal Raw As String) As String

        'Raws have the following base structure:
        'Event {StdMsgRcd, ExtMsgRcd, Link record, ALlLink cleanup failure msg., All Link Recd., Button} Event completion,         
        'SrcID.SrcDev, DstID.DstDev, Flags,

        'Standard message:
        'Command
        'Data value(s) (only in StdMsgRcd and ExtMsgRcd events, represents direct command data)
        'Ex: 02 4E 29.0B.17 01 06.01.A9 CF 13 00 {Brdcst} 02 13

        'All-Link message
        'All-Link command, 0x00 which is master or 0x01 which is slave.
        'Group
        'device type 2-bytes
        'Firmware version
        'Ex: 02 53 25 0B CE B1 01 87 0B A0 {Brdcst} 00 |  01 | 04 87 02

        'Extended message:
        'Command
        'Data value(s) (only in ExtMsgRcd events, represents direct command data)
        'ExData[14], bytes.
        'ExData[14] contains the checksum of the command1, command2 and all userdata (D1 - D14) bytes.
        'The checksum is calculated by taking a "Sum of the Bytes of the extended data array" (not 2's complement), stuffing it into the ExData[14] byte. 
        'Ex: 02 51 29 0B 17 06 01 A9 56 0E 03 08 FF F1 00 00 00 00 00 00 00 04 01 00 00 00 02 04 FE 01 29 10 00 00 0A 00 00 00 00 FF 09 00 00 00 00 FF 0A 00 00 00 00 FF 0B 00 00 00 00 FF 0C 00 00 00 00 FF FF 0D 00 00 00 00 FF 0E 00 00 00 00 FF 0F 18 {Bart {Dir} 08 2E 00

        Dim a() As String = {""}
        Dim i As Integer
        Dim Result As String = ""
        Try
            ' Fields are split on single spaces and must be laid out as: event, source (1-3),
            ' destination (4-6), flags (7), command (8), data (9 on). With fewer than 8 fields an
            ' exception is logged and the partly built Result is returned.
            a = Split(Raw, " ")
            Result = Raw & " - Event: " & EventToString(a(0))
            Result &= ", Src[" & a(1) & "." & a(2) & "." & a(3)
            Dim Flags As Byte
            ' And 240 keeps only the high nibble of the flags. For example "CF" = 207 becomes 192,
            ' which is shown as broadcast with no destination.
            Flags = CByte(Convert.ToInt32(a(7), 16) And 240)
            ' For these two values the destination bytes are not an address. They are passed on to
            ' CommandToString as type and firmware instead.
            If Flags = 128 Or Flags = 192 Then 'Broadcast, no dest ID
                Result &= "] Dst[--.--.--"
            Else
                Result &= "] Dst[" & a(4) & "." & a(5) & "." & a(6)
            End If
            Result &= "] {" & FlagsToString(a(7)) & "}"
            If UBound(a) > 7 Then
                ' The destination bytes go in as Adr1..Adr3 because in a broadcast they carry the
                ' device type and firmware version.
                Result &= " Cmd:" & CommandToString(a(8), a(4), a(5), a(6), Flags)
            End If

            ' " Ex:" is appended even when there are no data bytes after the command.
            Result &= " Ex:"
            For i = 9 To UBound(a)
                Result &= " " & a(i)
            Next
        Catch ex As Exception
            gLogManager.ReportError("DecodeRawReceive", ex)
        End Try
        Return Result

    End Function

    ''' <summary>
    ''' This function returns the raw string with some subtitution chars to make it easier to read
    ''' </summary>
    ''' <param name="Raw">The raw incomming response will spaces separating the bytes</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DecodeRawTransmit(ByVal Raw As String) As String

        'Raws have the following base structure:  | SrcID.SrcDev, DstID.DstDev | Command | Data value(s) (only in StdMsgRcd and ExtMsgRcd events, represents direct command data)
        'Standard message:
        'SrcID.SrcDev = [Interfaces.InterfaceInsteonID]
        '.SrcDev = Primary device address for device requesting All-Link.  For responding devices, the Insteon ID of the responder replies with a Broadcast that does not contain the origin's ALDB address.
        'DstID.DstDev = Targeted device for a direct command, Group ID for broadcast commands (lower byte of grp=the ALDB group number).  
        'Command
        'Data value(s) (only in StdMsgRcd and ExtMsgRcd events, represents direct command data)
        '01.AA.BB 10.13.FF 0F 27
        '00.00.00 16.07.01 0F 18 -- Filtered recd.
        '19.0B.25 15.07.01 0F 12
        '00.7E.83 15.07.01 0F 12
        '00.E8.2C 00.00.00 0E 00 -- Filtered recd.
        '22.17.06 19.0B.25 2F 7F
        '19.0B.26 00.00.00 06 --From external controller
        '19.0B.25 00.00.00 0D --From external controller
        '00.7F.22 00.00.00 06 --Non-filtered

        Dim a() As String = {""}
        Dim i As Integer
        Dim Result As String = ""

        Try
            ' Expected fields: source (0-2), destination (3-5), flags (6, not shown), command (7),
            ' data (8 on).
            a = Split(Raw, " ")
            Result = Raw & ", Src[" & a(0) & "." & a(1) & "." & a(2)
            Result &= "] Dst[" & a(3) & "." & a(4) & "." & a(5)
            If UBound(a) > 6 Then
                ' The flags argument is always 0, so transmits are never named from the broadcast
                ' table.
                Result &= "] Cmd:" & CommandToString(a(7), "", "", "", 0)
            End If
            For i = 8 To UBound(a)
                Result &= " " & a(i)
            Next

        Catch ex As Exception
            gLogManager.ReportError("DecodeRawTransmit", ex)
            ' On any failure the raw text is returned unchanged, unlike DecodeRawReceive, which
            ' returns whatever it had built.
            Return Raw
        End Try


        Return Result
    End Function

    ''' <summary>
    ''' This function processes responses created by the automated modem
    ''' </summary>
    ''' <param name="CmdStr">The command to process</param>
    ''' <remarks></remarks>
    Public Sub ProcessRawReceive(ByVal CmdStr As String)

        'Map to {Event, SrcID.{Sub device}.UnitNum, DstID.{Sub device}.UnitNum, Flags, Command, bytes}

        Dim a() As String = {""}
        Dim PLM2DevSrcID_str As String = ""
        Dim SrcID_str As String = ""
        Dim Cmd As String = ""
        Dim SubDevice As String = ""
        Dim UnitID As String = ""

        Try

            'Initially send the command to the external device processing function to see if that code can handle this raw receive
            ProcessRawReceiveForExternalDevices(CmdStr, "")
            ' The raw line is queued before any parsing, so a waiter still gets it even when the
            ' dispatch below throws.
            If gWaitingForInsteonRaw = True Then gReceivedInsteonRaw.Enqueue(CmdStr)
            a = Split(CmdStr, " ")
            ' Dispatch uses only the top three flag bits of field 7. A line with fewer than 8
            ' fields throws and is logged.
            Select Case Convert.ToInt32(a(7), 16) And 224
                Case 0 '000 = Direct/Standard broadcast message - Insteon Device calling to another Insteon
                    ProcessDirectMessage(a)
                Case 32 '001 = Ack/Messages not supported
                Case 128 '100 = Insteon Device to PLM Direct Command Message with no data
                    'We've received an Insteon command broadcast from a Switched linc
                    'This is the only place where Tap-Add information can come from so check to see if we are adding a device
                    If gGlobalTapAddMode = True Then
                        'a = Switched linc (02), raining/ramping switch (07)
                        '02 50 AA BB CC DD EE FF GG {Brdcst} 01 AABB CC  :Setup Button pressed - Master
                        If (a(0) = PLM_STX_ASCII And a(8) = "01") Or a(0) = "07" Then
                            'Exclude the first byte which identifies the address check for Switched linc
                            'Save the device address
                            PLM2DevSrcID_str = a(1) & "." & a(2) & "." & a(3)
                            ' In a set-button broadcast the destination bytes carry the device
                            ' type (a(4) and a(5)) and the firmware (a(6)).
                            SrcID_str = a(4) & a(5)  'Save the device type number (missing the first two bytes "02" which is the broadcast - in this case it's the PLM address
                            Cmd = a(6) 'Save the current firmware version of the device
                            SubDevice = GetInsteonDeviceName(SrcID_str) 'Get the device name based on it's device type
                            gLogManager.OutputHSLog("Got a tap-add request from device " & PLM2DevSrcID_str & " (" & SubDevice & ")", 1)
                            ' The type name is kept after the job starts, so other code can see
                            ' why the interface was just linked.
                            gTapAddLastDeviceType = SubDevice  'Save this value so calling functions can acces this variable
                            ' Each tap-add replaces the shared gBkUpdate reference, so progress
                            ' messages from later link programming go to this job.
                            gBkUpdate = New BackgroundUpdate(Me)
                            ' Str puts a space before the count. With gTapAddModeDevices at 3 the
                            ' name is "Tap-Added " plus the type name plus " 3".
                            gBkUpdate.SetTapAddJobData(PLM2DevSrcID_str, "Tap-Added " & SubDevice & Str(gTapAddModeDevices), SrcID_str, Cmd)
                            gBkUpdate.StartJob(8)
                        End If
                    End If
                Case 160 '101 = Direct message - Insteon Device calling to another Insteon-Device
                Case 192 '110 = ACK/Messages not supported
                    ProcessGroupBroadcast(a, -1, -1, -1) 'Typically for an Imidiate Linc with program button pressing
                Case 224 '111 = NAK/not supported
                Case Else
                    'should never occur
            End Select

        Catch ex As Exception
            gLogManager.ReportError("ProcessRawReceive", ex)
        End Try

    End Sub
#End Region

#Region "Code not yet converted"


    ''' <summary>
    ''' This function adds a new Insteon Remote Device.
    ''' </summary>
    ''' <returns>An error string, Blank on success</returns>
    ''' <remarks></remarks>
    Public Function AddNewRemoteDevice(ByVal DeviceID As String, ByVal DeviceName As String, ByVal DeviceLocation As String, ByVal PollingInterval As Integer, ByVal DownloadLinksNow As Boolean, ByVal TapAddType As String, ByVal TapAddFirmware As String) As String

        Dim DeviceIndex As Integer
        Dim Result As String = ""
        Dim GroupNum As Integer
        Dim NumGroups As Integer
        Dim DeviceSection As String = ""
        Dim ChanIdx As Integer
        Dim i As Integer
        Dim ControllerBool As Boolean, ResponderBool As Boolean
        Dim DeviceType As String = ""
        Dim FirmwareVer As String = ""

        Try

            DeviceIndex = FindDeviceIndexFromInsteonID(DeviceID)
            ' Indices start at 1, so the not-found value (checked as -1 in
            ' ProgramRemoteLinksForDevice) falls through to registration.
            If DeviceIndex >= 1 Then 'Only check devices for duplicate entry

                Result = "This device has already been registered"
                ' Polling has not been touched yet, so this path has nothing to restore.
                GoTo ExitFunction

            End If

            ' Polling stays off from here. The failure paths below and the exception handler
            ' all turn it back on.
            gPollingEnabled = False 'Disable background polling
            Interface_AddRecord(DeviceID, 1, True) 'Create entry for Insteon Dimmer
            Interface_AddRecord(DeviceID, 1, False) 'Create entry for interface
            wait(1)

            If TapAddType = "" Then

                'First try another PING
                If Not PingAndWaitForInsteonIDBroadcast(DeviceID, DeviceType, FirmwareVer) Then

                    Interface_RemoveRecord(DeviceID, 1, True)
                    Interface_RemoveRecord(DeviceID, 1, False)

                    gHTMLSetupPage = PAGE_REPORT_INFO  'Show the info message special page
                    gHTMLInfoContinue = 1 'One-time error message option
                    gPollingEnabled = True
                    Result = "The Insteon device at " & DeviceID & " did not respond.  Please check to make sure the address is correct and that the device is powered-up.  The device was not registered."
                    GoTo ExitFunction

                End If

            Else

                ' A tap-add already supplied type and firmware from the broadcast, so no ping is
                ' needed.
                DeviceType = TapAddType
                FirmwareVer = TapAddFirmware

            End If

            'Update HomeSeer last as other parts of HomeSeer and the plug-in will get triggered when this is saved
            DeviceIndex = GetIntSetting("Config", "NumDevices", 0) + 1
            ' The stored count is raised before the section is written. With 4 stored, the new
            ' device goes to "Device 5".
            SaveIntSetting("Config", "NumDevices", DeviceIndex)
            ' The device number is used both as the settings section suffix and as the group
            ' number passed to UpdateDeviceSpecialValues.
            GroupNum = DeviceIndex

            'Set the description to include the group number
            DeviceSection = "Device " & Trim(Str(GroupNum))

            SaveStringSetting(DeviceSection, "DeviceID", DeviceID)
            SaveStringSetting(DeviceSection, "DeviceName", DeviceName)
            SaveStringSetting(DeviceSection, "DeviceLocation", DeviceLocation)
            SaveIntSetting(DeviceSection, "PollingInterval", PollingInterval)
            SaveStringSetting(DeviceSection, "DeviceType", DeviceType)
            SaveStringSetting(DeviceSection, "FirmwareVer", FirmwareVer)
            ' "-1" and False mark the links as not yet read. ProgramRemoteLinksForDevice refuses
            ' to program until LinksDownloaded is true.
            SaveStringSetting(DeviceSection, "DatabaseDelta", "-1")
            SaveBoolSetting(DeviceSection, "LinksDownloaded", False)


            'Some interfaces don't like the ASCII A2 command to look at the devices internal attributes
            'Leave these attributes blank for now even if they are blank.
            For ChanIdx = 1 To 16
                ' Section numbers can be reused after the count is lowered, so stale channel names
                ' are cleared. Only names that are not already blank are rewritten.
                If GetStringSetting(DeviceSection, "ChannelName" & ChanIdx.ToString, "") <> "" Then
                    SaveStringSetting(DeviceSection, "ChannelName" & ChanIdx.ToString, "")
                End If
            Next

            gNumDevices += 1
            ' gDevice must already have room for index gNumDevices + 1; otherwise this throws and
            ' the handler reports the add as failed.
            gDevice(gNumDevices).InsteonAddress = DeviceID.ToUpper 'Doing this here makes it show up in the UI immediately
            If Not UpdateDeviceSpecialValues(DeviceID, DeviceType, GroupNum) Then

                'Remove the record and continue on this time
                DeviceIndex = GetIntSetting("Config", "NumDevices", 0) - 1
                ' This rolls back the count saved above so the next add reuses this section
                ' number.
                SaveIntSetting("Config", "NumDevices", DeviceIndex)
                gNumDevices -= 1
                Interface_RemoveRecord(DeviceID, 1, True)
                Interface_RemoveRecord(DeviceID, 1, False)
                gPollingEnabled = True 'Enable background polling
                Result = "The device properties could not be read.  Communication failure.  The device was not added."
                GoTo ExitFunction

            End If

            ' The count returns to its earlier value before CreateDevices(False) runs below.
            gNumDevices -= 1

            Call GetInsteonDeviceInfo(DeviceType, ControllerBool, ResponderBool, False)

            NumGroups = GetInsteonDeviceNumGroups(DeviceType, QueryDeviceSpecialValue(GroupNum, "FPType", "0"))
            'Create links for multi-group devices
            If (NumGroups > 1 And ControllerBool = True) Then 'Create a link table for each group
                'Add new link addresses for this group from the master device to the interface
                For i = 1 To NumGroups ' must start from 1 as 0 cannot be used in interface link
                    Dim InterfaceLinkAddress As Integer
                    InterfaceLinkAddress = GetUnusedLinkAddress(1)
                    ' Str adds a leading space for non-negative numbers, so the key is
                    ' "GroupLinkAddress 1", not "GroupLinkAddress1". Anything that reads these
                    ' keys must build them the same way.
                    SaveIntSetting(DeviceSection, "GroupLinkAddress" & Str(i), InterfaceLinkAddress)
                    'This code was converted from button index table to GroupNumber table automatically.  Verify that it is proper to use NumGroups.2/3/2011
                    Interface_AddRecord(DeviceID, InterfaceLinkAddress, False) 'Create entry for interface
                    Interface_AddRecord(DeviceID, i, True) 'Create entry for Insteon Dimmer
                Next i

            End If

            CreateDevices(False) 'Add the record and create the HomeSeer device if it doesn't already exist
            gPollingEnabled = True 'Enable background polling

            ' Polling is already back on here. A failed link read returns a message, but the
            ' device stays registered.
            If DownloadLinksNow = True Then 'Read information from the device
                If Not GetLinkTableForDevice(DeviceID, False) Then
                    Result = "This plug-in was able to contact your device but the link table could not be read.  This device can be controlled through HomeSeer and can be polled but instant change notification is not available."
                    GoTo ExitFunction
                End If
            End If

            Return ""

' This is reached only by GoTo, from inside the Try. Execution then leaves the block and returns
' Result.
ExitFunction:


        Catch ex As Exception
            gLogManager.ReportError("AddNewRemoteDevice", ex)
            gPollingEnabled = True 'Enable background polling
            Return "Error In AddNewRemoteDevice, your device could not be added."
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' This function program a specific remote Insteon device
    ''' </summary>
    ''' <param name="DeviceID">The device to reprogram</param>
    ''' <param name="CreateLinks">Indicates if the links should be created or just requested for review</param>
    ''' <returns>An error string, Blank on success</returns>
    ''' <remarks>Might be modified to allow device reprogramming</remarks>
    Public Function ProgramRemoteLinksForDevice(ByVal DeviceID As String, ByVal CreateLinks As Boolean) As String

        Dim DeviceIndex As Integer

        Dim Location As String
        Dim Name As String
        Dim DeviceType As String
        Dim FirmwareVer As String
        Dim MaxDevices As Integer
        Dim Msg As String
        Dim DeviceSection As String
        Dim Counter As Integer
        Dim i As Integer
        Dim Dev As InsteonDeviceClass

        Try
            DeviceIndex = FindDeviceIndexFromInsteonID(DeviceID)

            ' Only -1 is treated as missing.
            If DeviceIndex = -1 Then
                Msg = "ProgramRemoteLinksForDevice Warning: The address " & DeviceID & " could not be located in the internal Insteon device database."
                gLogManager.OutputHSLog(Msg, 1)
                Return Msg
            End If

            DeviceSection = "Device " & Trim(Str(DeviceIndex))
            ' The flag is set False when a device is added, so a device added without a link
            ' download always stops here.
            If GetBoolSetting(DeviceSection, "LinksDownloaded", False) = False Then
                gLogManager.OutputHSLog("* The existing link tables for this device have not yet been downloaded.  They must be downloaded before any reprogramming.", 3)
                Return "You must download the remote link tables before attempting to reprogram this device."
            Else
                Location = GetStringSetting(DeviceSection, "DeviceLocation", "None")
                ' DeviceID is replaced by the stored form, which is the one used in the progress
                ' text below.
                DeviceID = GetStringSetting(DeviceSection, "DeviceID", "00.00.00")
                Name = GetStringSetting(DeviceSection, "DeviceName", "")
                DeviceType = GetStringSetting(DeviceSection, "DeviceType", "0000")
                FirmwareVer = GetStringSetting(DeviceSection, "FirmwareVer", "")
                'We have everything we need.  Create the links
            End If

            Dev = GetMasterDeviceInformation(DeviceType, "0000")
            If (CreateLinks = True) Then
                'Get the delta value and grab the link table before writing to it.  Only if a delta was not saved for this device.

                If Not GetDatabaseDeltaValue(DeviceID, False) Then GetLinkTableForDevice(DeviceID, False)

                ' MaxDevices is used only for the "link # of" progress text, not to limit the
                ' loops.
                If Dev.HasLocalControl Then
                    'Add a link for each group
                    MaxDevices = gDevice(DeviceIndex).DevClass.NumGroups
                End If

                If Dev.CanControl Then
                    If gDevice(DeviceIndex).DevClass.NumGroups > 1 Then
                        'Multigang master devices need a record for each group plus the master group to link back to the interface
                        MaxDevices = CInt(MaxDevices + CDbl(Str(gDevice(DeviceIndex).DevClass.NumGroups)) + 1)
                    Else
                        MaxDevices = MaxDevices + 1
                    End If
                End If

                ' The counter runs across all three loops, so the numbers in the progress text
                ' keep rising from one stage to the next.
                Counter = 1 'Just a running count for the status line
                If Dev.HasLocalControl Then

                    For i = 1 To gDevice(DeviceIndex).DevClass.NumGroups

                        Msg = "Programming Insteon device ID " & DeviceID & " link #" & Str(Counter) & " of" & Str(MaxDevices)
                        Counter += 1
                        If gBkUpdate IsNot Nothing Then gBkUpdate.SetPrimaryProgressMsg(Msg)
                        ' The first failure returns at once. Links already written by earlier
                        ' passes stay in the device.
                        If ProgramRemoteLink(gDevice(DeviceIndex).InsteonAddress, gInterfaceInsteonID, gDevice(DeviceIndex).DevClass.GroupButtonNumber(i), 100, 100, False, gDevice(DeviceIndex).DevClass.GroupButtonNumber(i)) = False Then
                            Return "Remote link database could *not* be updated, programming failed."
                        End If

                    Next

                End If

                If Dev.CanControl Then

                    Msg = "Programming Insteon device ID " & DeviceID & " link #" & Str(Counter) & " of" & Str(MaxDevices)
                    Counter += 1
                    If gBkUpdate IsNot Nothing Then gBkUpdate.SetPrimaryProgressMsg(Msg)
                    ' This link is written after the per-group links above and before the
                    ' GroupLinkAddresses links below.
                    If ProgramRemoteLink(gDevice(DeviceIndex).InsteonAddress, gInterfaceInsteonID, 254, 100, 100, True, 0) = False Then
                        Return "Remote link database could *not* be updated, programming failed."
                    End If

                    If gDevice(DeviceIndex).DevClass.NumGroups > 1 Then
                        'Add a link for the device to interface for each group
                        For i = 1 To gDevice(DeviceIndex).DevClass.NumGroups

                            Msg = "Programming Insteon device ID " & DeviceID & " link #" & Str(Counter) & " of" & Str(MaxDevices)
                            Counter += 1
                            If gBkUpdate IsNot Nothing Then gBkUpdate.SetPrimaryProgressMsg(Msg)
                            ' GroupLinkAddresses(i) is the number used as the group here, paired
                            ' with the button for the same index.
                            If ProgramRemoteLink(gDevice(DeviceIndex).InsteonAddress, gInterfaceInsteonID, gDevice(DeviceIndex).DevClass.GroupLinkAddresses(i), 100, 100, True, gDevice(DeviceIndex).DevClass.GroupButtonNumber(i)) = False Then
                                Return "Remote link database could *not* be updated, programming failed."
                            End If

                        Next

                    End If

                End If

            End If

            ' With CreateLinks False nothing is written; only the stored settings are read, and
            ' success is returned.
            Return ""

        Catch ex As Exception
            gLogManager.ReportError("ProgramRemoteLinksForDevice", ex)
            Return "Error In ProgramRemoteLinksForDevice, device programming failed."
        End Try

    End Function

    ''' <summary>
    ''' This function adds a new Insteon Remote Group.
    ''' </summary>
    ''' <returns>The group number that was created or -1 to signify an error</returns>
    ''' <remarks>The settings are saved here but the group must be programmed directly.</remarks>
    Public Function AddNewRemoteGroup(ByVal NumPartic As Integer, ByVal Partic As String, ByVal Name As String, ByVal Location As String) As Integer

        Dim GroupNum As Integer
        Dim GroupLinkNr As Integer
        Dim DeviceID(255) As String
        Dim Device As String
        Dim DeviceIndex As Integer
        Dim FoundDevice As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim Parts() As String
        Dim NumUnits As Integer
        Dim GroupSection As String

        Try

            '***Assign the link record to all responder devices*****
            'Get an unused link address to work with
            GroupLinkNr = GetUnusedLinkAddress(2)
            ' No free link address means nothing has been saved yet.
            If GroupLinkNr = -1 Then Return -1

            ' The group number is the count before the increment below, so the first group is
            ' written to the section "Group 0".
            GroupNum = gNumGroups 'Get a new group number

            'Save the group parameters
            gLogManager.OutputHSLog("New Insteon group" & Str(GroupNum) & "(Index" & Str(gNumGroups) & ") is being created...", 3)
            GroupSection = "Group " & Trim(Str(GroupNum))
            SaveStringSetting(GroupSection, "GroupName", Name)
            SaveStringSetting(GroupSection, "GroupLocation", Location)
            SaveIntSetting(GroupSection, "GroupNum", GroupLinkNr)
            SaveIntSetting(GroupSection, "NumParticipants", NumPartic)
            SaveStringSetting(GroupSection, "Participants", Partic)
            SaveIntSetting("Config", "NumGroups", gNumGroups)

            gNumGroups += 1
            CreateDevices(False)

            'Add a device link back to the interface
            'Participant#1:Type:On-Level:Ramp-Rate, TYP:LVL:RATE, .....
            Parts = Split(Partic, ",")
            ' Participants are three comma-separated fields per unit (device:button, level, ramp).
            ' For example "11.22.33:01,255,28,44.55.66:02,128,28" splits into 6 parts, giving 2
            ' units.
            NumUnits = CInt((UBound(Parts) + 1) / 3)
            i = 0
            For j = 1 To NumUnits
                Device = Parts(((j - 1) * 3)) 'AABBCC:#
                ' A participant field without ":" throws here. The group settings and the group
                ' count are already saved by then, and the function returns -1.
                Device = Device.Substring(0, Device.IndexOf(":"))
                FoundDevice = False
                ' A device that appears with several buttons gets only one interface record.
                ' DeviceID is filled from index 1, so it holds at most 255 distinct devices.
                For DeviceIndex = 1 To i
                    If DeviceID(DeviceIndex) = Device Then FoundDevice = True
                Next
                'Link working with interface first.
                If FoundDevice = False Then
                    i = i + 1
                    DeviceID(i) = Device
                    Interface_AddRecord(Device, GroupLinkNr, False) 'Create entry for interface
                End If
            Next

            Return GroupNum

        Catch ex As Exception
            gLogManager.ReportError("AddNewRemoteGroup", ex)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' This function programs a remote group
    ''' </summary>
    ''' <param name="GroupIndex">The group index to program</param>
    ''' <returns>Status of TRUE=success, FALSE=failure</returns>
    ''' <remarks></remarks>
    Public Function ProgramRemoteGroup(ByVal GroupIndex As Integer) As Boolean

        Dim GroupNr As Integer
        Dim NumPartic As Integer
        Dim Partic As String
        Dim i As Integer
        Dim Parts() As String
        Dim Device As String
        Dim Level As Integer
        Dim Ramp As Integer
        Dim Success As Boolean
        Dim Button As Integer
        Dim GroupSection As String
        Dim StatusMsg As String

        Try

            GroupSection = "Group " & Trim(Str(GroupIndex))
            GroupNr = GetIntSetting(GroupSection, "GroupNum", 0)
            NumPartic = GetIntSetting(GroupSection, "NumParticipants", 0)
            Partic = GetStringSetting(GroupSection, "Participants", "")
            Success = False
            Parts = Split(Partic, ",")
            ' The loop count comes from the stored NumParticipants, so Parts must hold 3 ×
            ' NumPartic fields. A failed link does not stop the loop, so every participant is
            ' attempted.
            For i = 1 To NumPartic
                Device = Parts(((i - 1) * 3))
                ' Val gives 0 for text that is not numeric, so a bad level or ramp is sent as 0
                ' rather than throwing.
                Level = CInt(Val(Parts(((i - 1) * 3) + 1)))
                Ramp = CInt(Val(Parts(((i - 1) * 3) + 2)))

                StatusMsg = "Programming a link record for group" & Str(GroupNr) & " to Insteon device ID " & Device & " (" & Trim(Str(i)) & " of " & Trim(Str(NumPartic)) & ")..."
                gLogManager.OutputHSLog(StatusMsg, 3)
                If gBkUpdate IsNot Nothing Then gBkUpdate.SetPrimaryProgressMsg(StatusMsg)

                ' Each participant entry has the form "AA.BB.CC:0A": the 8-character address, then
                ' a colon, then the button in hex from position 9. For "11.22.33:0A" the button is
                ' 10 and the address is "11.22.33".
                Button = Convert.ToInt32(Device.Substring(9), 16)
                Device = Device.Substring(0, 8)
                ' The link table is fetched first only when no database delta is stored for the
                ' device, matching ProgramRemoteLinksForDevice.
                If GetDatabaseDeltaValue(Device, False) = False Then GetLinkTableForDevice(Device, False)
                If ProgramRemoteLink(Device, gInterfaceInsteonID, GroupNr, Level, Ramp, True, Button) = False Then Success = True

            Next

            If Success = True Then Return False

            Return True

        Catch ex As Exception
            gLogManager.ReportError("ProgramNewRemoteGroup", ex)
            Return False
        End Try

    End Function

#End Region


End Class
