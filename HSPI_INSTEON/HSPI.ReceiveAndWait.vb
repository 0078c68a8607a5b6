Option Strict Off
Option Explicit On

Imports System.Windows.Forms

Partial Public Class HSPI

    'PLM commands
    Private Const PLM_STX_ASCII As String = "02"



#Region "addition for 1.0.10.0"

    ''' <summary>
    ''' Handles a group broadcast either from the wire (Bytes set) or from a local dashboard button
    ''' (Bytes is Nothing, the optional arguments supply group and commands). Wire tokens used are
    ''' 1-3 source ID, 6 group in hex, 8 command, 9 second command byte.
    ''' </summary>
    Public Sub ProcessGroupBroadcast(ByVal Bytes() As String, Optional ByVal LocalTransmitGroup As Integer = -1, Optional ByVal LocalTransmitCmd As Integer = -1, Optional ByVal LocalTransmitCmd2 As Integer = -1)

        Dim Val As String = ""
        Dim Val2 As String = ""
        Dim i As Integer
        Dim x As Integer
        Dim HouseUnit1 As String
        Dim HouseUnit2 As String
        Dim LocalTx As Boolean
        Dim SrcDevice As Integer
        Dim TgtChan As Integer
        Dim SrcID As String
        Dim TgtGroup As Integer
        Dim bAlreadyDone(16) As Boolean
        HouseUnit1 = ""
        HouseUnit2 = ""

        Try

            ' The local path takes the modem's own ID as source and skips both trigger processing
            ' and the source-device section below. Only link records that name the modem are
            ' updated.
            If Bytes Is Nothing Then

                'must be a local command button on the Dashboard was pushed
                SrcID = gInterfaceInsteonID
                TgtGroup = LocalTransmitGroup

                Val = Util.HexDigits2(LocalTransmitCmd)
                Val2 = Util.HexDigits2(LocalTransmitCmd2)
                LocalTx = True

            Else

                ' Fewer than ten tokens means index 9 would be out of range, so short messages are
                ' dropped without a log entry.
                If UBound(Bytes) < 9 Then Exit Sub

                SrcID = Bytes(1) & "." & Bytes(2) & "." & Bytes(3)
                ' A token that is not valid hex throws here. The Catch below then abandons the
                ' whole broadcast.
                TgtGroup = Convert.ToInt32(Bytes(6), 16)
                Val = Bytes(8)
                Val2 = Bytes(9)
                LocalTx = False

                ' Triggers run before any device status is changed, and only for wire messages.
                ProcessInsteonTrigger(SrcID, Val, Val2, TgtGroup)

            End If

            If LocalTx = False Then

                'with a group broadcast, we MUST match the source DeviceID as well as the group number
                'all channels on all devices that have links with the target group will respond to the broadcast
                'by changing to the state of the link record's group command ON/OFF/STOPRAMP etc.
                For SrcDevice = 1 To gNumDevices

                    ' There is no Exit For, so every device record carrying this address is
                    ' updated. Groups above the device class's NumGroups are ignored.
                    If (SrcID = gDevice(SrcDevice).InsteonAddress) And (TgtGroup <= gDevice(SrcDevice).DevClass.NumGroups) Then
                        Util.gLogManager.OutputHSLog("ProcessGroupBroadcast: Device index" & Str(SrcDevice) & " " & gDevice(SrcDevice).InsteonAddress & " is group broadcast source (tgt group/button:" & Str(TgtGroup) & ") sending cmd " & Val, 3)

                        'group broadcasts from a device (which is operating in SCENE mode) affects all other devices but the source does not
                        'change it's state. SCENE mode devices store the second byte in their current STATE field.
                        '
                        'Therefore, if we have detected a group broadcast for THIS device operating in scene mode,
                        'we need to note the second byte (stored as Local_Data3) and spread that to all
                        'devices linked to this one via it's scene members.

                        If TgtGroup = 1 Then
                            'by default group 1 is usually the "most" important group, so set the Event status of DCx to it's "group 1" state
                            x = GetDeviceOnLevel(SrcDevice)
                        Else
                            'assume "group only" devices are either OFF or FULL ON
                            x = 100
                        End If

                        If GetHCDCOfButtonByGroupButtonNumber(SrcDevice, TgtGroup, HouseUnit1, HouseUnit2) = True Then

                            Select Case Val
                                Case "11", "23"
                                    SetHSDeviceStatusAndValue(HouseUnit1, HouseUnit2, x, False)
                                    SyncExtraChannels(SrcDevice, TgtGroup, x > 0, True)
                                    ' Only a positive group 1 level is remembered as the last on
                                    ' level; off commands leave it untouched.
                                    If (TgtGroup = 1) And (x > 0) Then gLastOnLevel(SrcDevice) = x

                                Case "12"
                                    SetHSDeviceStatusAndValue(HouseUnit1, HouseUnit2, x, False)
                                    SyncExtraChannels(SrcDevice, TgtGroup, x > 0, True)
                                    If (TgtGroup = 1) And (x > 0) Then gLastOnLevel(SrcDevice) = x

                                Case "13", "22"
                                    SetHSDeviceStatusAndValue(HouseUnit1, HouseUnit2, 0, False)
                                    SyncExtraChannels(SrcDevice, TgtGroup, False, True)

                                Case "14"
                                    SetHSDeviceStatusAndValue(HouseUnit1, HouseUnit2, 0, False)
                                    SyncExtraChannels(SrcDevice, TgtGroup, False, True)

                                Case "17"
                                    'beep - we ignore the visual effect of a beep
                                Case "15", "16", "18"

                                    ' A ramp gives no final level, so the status is left alone and
                                    ' the device is marked for a later poll instead.
                                    If gDevice(SrcDevice).DevClass.CanControl = True And (TgtGroup = 1) Then
                                        Util.gLogManager.OutputHSLog("Setting NeedsPoll flag for " & gDevice(SrcDevice).InsteonAddress & " because a stop-ramp broadcast was detected.", 3)
                                        gDevice(SrcDevice).NeedsPoll = True
                                    End If
                                Case Else
                                    Util.gLogManager.OutputHSLog("Did not process group transmit command, unknown command directive", 3)
                            End Select

                        End If
                    End If
                Next
            End If

            'move on to see if the DEVICE who passed off this group broadcast on the wire was a remote device that
            'includes a link record that matches this broadcast.
            For SrcDevice = 1 To gNumDevices
                ' Reset per device. A channel already set by an earlier link record of the same
                ' device is not set again, so the first matching record decides the level.
                For i = 0 To 15 : bAlreadyDone(i) = False : Next
                For i = 1 To gDevice(SrcDevice).NumLinks

                    If (SrcID = gDevice(SrcDevice).Links(i).DeviceID) Then
                        ' Link records with bit &H40 set in Flags are skipped.
                        If ((gDevice(SrcDevice).Links(i).Flags And &H40) <= 0) Then
                            ' PAGE_REPORT_INFO (255) acts as a wildcard that matches every group
                            ' number.
                            If (gDevice(SrcDevice).Links(i).GroupNum = TgtGroup) Or (TgtGroup = PAGE_REPORT_INFO) Then

                                ' modified to support Data3 of on level allowing it to update the responder for 1-1 linking.
                                If gDevice(SrcDevice).Links(i).Data3 = 0 Then
                                    ' Data3 of 0 means the record targets channel 1. This keeps
                                    ' TgtChan at 1 or above.
                                    TgtChan = 1
                                Else
                                    TgtChan = gDevice(SrcDevice).Links(i).Data3
                                    ' Channels above 15 would index past the channel flags and
                                    ' button mapping, so they fall back to channel 1.
                                    If TgtChan > 15 Then
                                        Util.gLogManager.OutputHSLog("ProcessGroupBroadcast: Data3 link target invalid, bad link table entry:" & gDevice(SrcDevice).InsteonAddress & " link record #" & Str(i) & " target channel" & Str(TgtChan) & " Data3:" & TgtChan.ToString, 3)
                                        TgtChan = 1 'default any corruptions to the first channel
                                    End If
                                End If

                                If Not bAlreadyDone(TgtChan) Then
                                    Util.gLogManager.OutputHSLog("ProcessGroupBroadcast: Located remote link record match for group broadcast - Device:" & gDevice(SrcDevice).InsteonAddress & " link record #" & Str(i) & " target channel" & Str(TgtChan), 3)
                                    bAlreadyDone(TgtChan) = True

                                    'this inbound light or device is set to respond to this group (and it is not a local transmission)
                                    'set it's level appropriately (make sure we dont set the level ot the group, set it to the target data)

                                    If TgtChan = 1 Then
                                        If gDevice(SrcDevice).DevClass.CanDim = False Then
                                            x = 100
                                        Else
                                            ' Data1 on the 0-255 scale becomes a percent, capped
                                            ' at 100. For example, 127 gives 50, 255 gives 100.39
                                            ' and becomes 100, and 0 gives 0, so an ON command
                                            ' then sets the status to 0.
                                            x = Math.Min(100, gDevice(SrcDevice).Links(i).Data1 * 100 / 254)
                                        End If
                                    Else
                                        'assume any other buttons on this device are "on only" devices
                                        x = 100
                                    End If

                                    If GetHCDCOfButtonByGroupButtonNumber(SrcDevice, TgtChan, HouseUnit1, HouseUnit2) = True Then

                                        ' Only commands 11-18 are handled here. 22 and 23, which
                                        ' the source-device section accepts, reach Case Else on
                                        ' this path.
                                        Select Case Val
                                            Case "11"
                                                SetHSDeviceStatusAndValue(HouseUnit1, HouseUnit2, x, False)
                                                SyncExtraChannels(SrcDevice, TgtChan, x > 0, False)
                                                If (TgtChan = 1) And (x > 0) Then gLastOnLevel(SrcDevice) = x
                                            Case "12"
                                                SetHSDeviceStatusAndValue(HouseUnit1, HouseUnit2, x, False)
                                                SyncExtraChannels(SrcDevice, TgtChan, x > 0, False)
                                                If (TgtChan = 1) And (x > 0) Then gLastOnLevel(SrcDevice) = x
                                            Case "13"
                                                SetHSDeviceStatusAndValue(HouseUnit1, HouseUnit2, 0, False)
                                                SyncExtraChannels(SrcDevice, TgtChan, False, False)
                                            Case "14" 'Group Cleanup-Off
                                                SetHSDeviceStatusAndValue(HouseUnit1, HouseUnit2, 0, False)
                                                SyncExtraChannels(SrcDevice, TgtChan, False, False)
                                            Case "17"
                                                'beep - ignore
                                            Case "15", "16", "18"
                                                'fade up/down/stop - linked devices are supposed to note the button pushed not go into fade-up-down state
                                                'so we never set the device status to anything other than ON or OFF. So, somewhat undesireable, we set
                                                'a flag here so we can poll the real device at a later time to find out it's level. The POLLING code will handle syncing
                                                'any extra channels when it detects a level change.

                                                If gDevice(SrcDevice).DevClass.CanControl = True And (TgtChan = 1) Then
                                                    Util.gLogManager.OutputHSLog("Setting NeedsPoll flag for " & gDevice(SrcDevice).InsteonAddress & " because a stop-ramp broadcast was detected.", 3)
                                                    gDevice(SrcDevice).NeedsPoll = True
                                                End If

                                            Case Else
                                                Util.gLogManager.OutputHSLog("Did not process group transmit command, unknown command directive", 3)
                                        End Select
                                    End If
                                Else
                                    Util.gLogManager.OutputHSLog("ProcessGroupBroadcast: Ignoring remote link record match for group broadcast - Device:" & gDevice(SrcDevice).InsteonAddress & " link record #" & Str(i) & " target channel" & Str(TgtChan) & " because the target was already updated by a previous link match.", 3)
                                End If
                            End If
                        End If
                    End If
                Next
            Next


        Catch ex As Exception
            ' One exception ends processing for all remaining devices and link records.
            Util.gLogManager.ReportError("ProcessGroupBroadcast", ex)
        End Try

    End Sub

#End Region


    'handles an ASCII raw message from the PLM
    '0* 01 02 03 0* 0* 0* 0* 00 00 00 00 00 00 2D CE 05 C8 06
    '0* 01 02 03 0* 0* 0* 0* 00 00 00 00 00 00 00 0F C9 0E 00
    '100000000203** ********** **** ****000000026346CC1C16360F5700406281FF1383FD0044 "world changed" after group broadcast of "ON"
    '100100000213** ********** **** ****000000026346CB202E360A68A0401C0000 "device changed" after group broadcast of "OFF" then "ON" the 3rd byte being a "scene" level which is incorrect (0x2E)
    '100200000223** ********** **** ****000000026346D120BA360D810140201C0000 "device changed" after group broadcast of "OFF" then "ON" with group level of 0xBA. The 1st byte is INCORRECT (0x13 should be 0x20)
    Public Sub ProcessDirectMessage(ByVal Bytes() As String)

        Dim SrcID As String
        Dim x As Integer
        Dim TgtID As String
        Dim NewLevel As Integer

        Try

            ' Needs tokens 0-9. Tokens 4-6 are the target ID, 1-3 the source, 8 the command and 9
            ' its level byte.
            If UBound(Bytes) < 9 Then Exit Sub

            TgtID = Bytes(4) & "." & Bytes(5) & "." & Bytes(6)
            SrcID = Bytes(1) & "." & Bytes(2) & "." & Bytes(3)

            ' Messages the modem sent itself are ignored, so its own commands do not fire triggers
            ' or change status twice.
            If SrcID = gInterfaceInsteonID Then Exit Sub

            ' Direct messages always report group 1 to the trigger code.
            ProcessInsteonTrigger(SrcID, Bytes(8), Bytes(9), 1)

            For x = 1 To gNumDevices

                ' Not exited on a match, so duplicate address entries are all updated. Only
                ' channel 1 (HouseCode(1)/UnitCode(1)) is ever changed.
                If TgtID = gDevice(x).InsteonAddress Then

                    Util.gLogManager.OutputHSLog("ProcessDirectMessage: Match on device index" & Str(x), 3)

                    'found the right device
                    If gDevice(x).DevClass.CanDim = False Then
                        NewLevel = 100
                    Else
                        ' The level byte is scaled to a percent and rounded. For example, "80" is
                        ' 128*100/254 = 50.39, giving 50, and "FF" gives 100.39, which rounds to
                        ' 100.
                        NewLevel = CType(Convert.ToInt32(Bytes(9), 16) * 100 / 254, Int32)
                    End If

                    ' Commands not listed, including 17 and 19, change nothing and are not logged.
                    Select Case Bytes(8)
                        Case "11"
                            SetHSDeviceStatusAndValue(gDevice(x).HouseCode(1), gDevice(x).UnitCode(1), NewLevel, False)
                            SyncExtraChannels(x, 1, NewLevel > 0, False)
                            If NewLevel > 0 Then gLastOnLevel(x) = NewLevel

                        Case "12"
                            SetHSDeviceStatusAndValue(gDevice(x).HouseCode(1), gDevice(x).UnitCode(1), NewLevel, False)
                            SyncExtraChannels(x, 1, NewLevel > 0, False)
                            If NewLevel > 0 Then gLastOnLevel(x) = NewLevel
                        Case "13"
                            SetHSDeviceStatusAndValue(gDevice(x).HouseCode(1), gDevice(x).UnitCode(1), 0, False)
                            SyncExtraChannels(x, 1, False, False)
                        Case "14"
                            SetHSDeviceStatusAndValue(gDevice(x).HouseCode(1), gDevice(x).UnitCode(1), 0, False)
                            SyncExtraChannels(x, 1, False, False)
                        Case "17"
                        Case "15", "16", "18"

                            'fade-start up and down - linked devices are supposed to note the button pushed not go into fade-up-down state
                            'so we never set the device status to anything other than ON or OFF. So, somewhat undesireable, we set
                            'a flag here so we can poll the real device at a later time to find out it's level. The POLLING code will handle syncing
                            'any extra channels when it detects a level change.

                            If gDevice(x).DevClass.CanControl = True Then
                                Util.gLogManager.OutputHSLog("Setting NeedsPoll flag for " & gDevice(x).InsteonAddress & " because a stop-ramp direct command was detected.", 3)
                                gDevice(x).NeedsPoll = True
                            End If

                        Case "19"
                            'status request
                    End Select
                End If
            Next


        Catch ex As Exception
            Util.gLogManager.ReportError("ProcessDirectMessage", ex)
        End Try


    End Sub

    ''' <summary>
    ''' Returns the text reply for one remote link record, or an empty string after 120 seconds or
    ''' on shutdown.
    ''' </summary>
    Public Function GetRemoteDeviceRecord(ByVal ID As String, ByVal RecNo As Integer) As String

        Dim oldPoll As Boolean
        Dim OutputKey As String
        Dim text As String

        ' Polling is held off while waiting and restored to its earlier setting, not forced back
        ' on.
        oldPoll = gPollingEnabled
        gPollingEnabled = False

        SDM_SendText("GetRemoteRecord=" & ID & "," & Trim(Str(RecNo)), False)
        ' Matched as a case-insensitive substring of a text reply, so the CRLF after "==" must
        ' appear in the reply exactly as here.
        OutputKey = "==" & vbCrLf & "remoterec(" & ID & "):#" & Trim(Str(RecNo))
        text = WaitForInsteonText(OutputKey, 120)

        gPollingEnabled = oldPoll
        Return (text)

    End Function

    ''' <summary>
    ''' Pings ID (format "XX.XX.XX") and returns True only after a matching reply. DeviceType and
    ''' FirmwareVer are set only on success.
    ''' </summary>
    Public Function PingAndWaitForInsteonIDBroadcast(ByVal ID As String, ByRef DeviceType As String, ByRef FirmwareVer As String) As Boolean
        ' returns true if the broadcast was seen
        Dim answer2 As String
        Dim answerTokens() As String
        Dim InsteonWaitKey As String
        Dim InsteonWaitKey2 As String
        Dim DevNum As Integer
        Dim tgtid1 As String
        Dim tgtid2 As String
        Dim tgtid3 As String

        Dim Id1 As String
        Dim Id2 As String
        Dim Id3 As String

        Dim i As Integer
        Dim j As Integer


        Try

            ' An ID or interface ID shorter than 8 characters throws here. The Catch turns that
            ' into a False result.
            tgtid1 = ID.Substring(0, 2)
            tgtid2 = ID.Substring(3, 2)
            tgtid3 = ID.Substring(6, 2)

            Id1 = gInterfaceInsteonID.Substring(0, 2)
            Id2 = gInterfaceInsteonID.Substring(3, 2)
            Id3 = gInterfaceInsteonID.Substring(6, 2)

            Util.gLogManager.OutputHSLog("PingAndWaitForInsteonIDBroadcast for '" & ID & "'", 3)


            If gInterfaceIsGood = False Then Return (False)
            DevNum = FindDeviceIndexFromInsteonID(ID)

            'make sure we ask for exclusive use of the resource in a serialized fashion
            If gResourceMgr.RequestExclusive(RESOURCE_INTERFACE, 5) = False Then Return (False)

            ' With gLLRetries below 1 no ping is sent and the result is False.
            For i = 1 To gLLRetries 'try a few times

                If gShutdown = True Then
                    gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
                    Return (False)
                End If
                ' DevNum of -1 means the ID is not in the device table, so no statistics are kept.
                If (DevNum > -1) Then gDevice(DevNum).TotalInteractions += 1

                ' HOPSNIBBLE is indexed by gHops, which must stay within its bounds. A send
                ' failure returns at once without using the remaining retries.
                If Not Transmit_Insteon_RAW("00 00 00 " & tgtid1 & " " & tgtid2 & " " & tgtid3 & " 0" & HOPSNIBBLE(gHops) & " 10 00") Then
                    gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
                    Return (False)
                End If

                'so Dad understands the following, the looks for EITHER - as examples

                '02 62 38 73 8A 00 19 01 06 50
                '02 62 38 73 8A 00 03 01 05 72

                'a controller only type response (if our native device is a responder)
                InsteonWaitKey2 = "0* " _
                & tgtid1 & " " _
                & tgtid2 & " " _
                & tgtid3 & " " _
                & "** " _
                & "** " _
                & "** " _
                & "8* " _
                & "06"

                'or a responder only type response (if this device is a responder AND controller)
                InsteonWaitKey = "0* " _
                & tgtid1 & " " _
                & tgtid2 & " " _
                & tgtid3 & " " _
                & "** " _
                & "** " _
                & "** " _
                & "8* " _
                & "01"

                '02 62 00 00 04 12 90 2F 80 00 34 17 FF 01 15 FE 05 00 00 00 00 00 00 00
                '02 62 19 09 04 0F 00 2F 80 00 12 7F FF 06 1B FE 05 DD C0 0A 00 01 00 00

                answer2 = WaitForInsteonRawMulti(InsteonWaitKey, InsteonWaitKey2, gWaitTimeout, j)


                ' Both keys put "**" at tokens 4, 5 and 6, so those tokens carry the device type
                ' (4 and 5 joined) and the firmware version (6).
                If answer2.Length > 0 Then
                    ' j is 1 when the key ending "01" matched and 2 when the key ending "06"
                    ' matched.
                    If j = 1 Then
                        answerTokens = Split(answer2, " ")
                        DeviceType = answerTokens(4) & answerTokens(5)
                        FirmwareVer = answerTokens(6)
                        Util.gLogManager.OutputHSLog("Got responder type broadcast for Insteon ID " & ID & " of type " & DeviceType & ", Firmware version " & FirmwareVer, 3)
                    Else
                        answerTokens = Split(answer2, " ")
                        DeviceType = answerTokens(4) & answerTokens(5)
                        FirmwareVer = answerTokens(6)
                        Util.gLogManager.OutputHSLog("Got controller only type broadcast for Insteon ID " & ID & " of type " & DeviceType & ", Firmware version " & FirmwareVer, 3)
                    End If
                    gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
                    Return (True)
                Else
                    ' Counted once per attempt without a reply.
                    If (DevNum > -1) Then gDevice(DevNum).FailedInteractions += 1
                End If
                Util.gLogManager.OutputHSLog("Did not get response from PING to " & ID & " on try #" & Str(i), 3)
            Next

        Catch ex As Exception
            Util.gLogManager.ReportError("PingAndWaitForInsteonIDBroadcast", ex)
            answer2 = ""
        End Try

        Util.gLogManager.OutputHSLog("Did not get any device type broadcast for Insteon device " & ID, 3)
        gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)

        Return (False)

    End Function

    ''' <summary>
    ''' Polls every 100 ms, with DoEvents keeping the form responsive, for WaitTime seconds. Returns
    ''' "" on timeout, shutdown or error, so callers cannot tell these apart.
    ''' </summary>
    Public Function WaitForInsteonText(ByVal Cmd As String, ByVal WaitTime As Integer) As String

        Try
            gWaitingForInsteonText = True
            ' Cleared on entry, so only text that arrives after this call can match.
            gReceivedInsteonText.Clear()
            Util.gLogManager.OutputHSLog("Wait: Waiting for Insteon text message: " & Cmd & "*", 4)
            Dim tm As Date
            tm = Now

            Do
                If gShutdown = True Then Return ("")

                While gReceivedInsteonText.Count > 0

                    Dim s As String

                    ' Non-matching messages are dequeued and discarded, so they are no longer
                    ' available to other readers of the queue.
                    s = gReceivedInsteonText.Dequeue

                    If CheckTextMessageMatch(s, Cmd) = True Then
                        'we got it - return the string
                        Util.gLogManager.OutputHSLog("Wait: Saw a matching Insteon text message, returning: " & s, 4)
                        gWaitingForInsteonText = False
                        Return (s)
                    End If


                End While

                Application.DoEvents()
                System.Threading.Thread.Sleep(100)


            Loop Until DateDiff(DateInterval.Second, tm, Now) >= WaitTime

            Util.gLogManager.OutputHSLog("Wait: Did not see the message in time.", 4)
        Catch ex As Exception
            Util.gLogManager.ReportError("WaitForInsteonText", ex)
        End Try
        gWaitingForInsteonText = False
        Return ("")

    End Function

    ''' <summary>
    ''' Like WaitForInsteonRaw, but each message is tested against Cmd first and then Cmd2. MatchOn
    ''' is left unchanged when nothing matches.
    ''' </summary>
    Public Function WaitForInsteonRawMulti(ByVal Cmd As String, ByVal Cmd2 As String, ByVal WaitTime As Integer, ByRef MatchOn As Integer) As String

        gWaitingForInsteonRaw = True
        Try
            Util.gLogManager.OutputHSLog("Wait: Waiting for Insteon raw messages: " & Cmd & " or " & Cmd2, 4)
            Dim tm As Date
            tm = Now

            Do
                If gShutdown = True Then Return ("")

                While gReceivedInsteonRaw.Count > 0

                    Dim s As String

                    s = gReceivedInsteonRaw.Dequeue

                    If CheckRawMessageMatch(s, Cmd) = True Then
                        'we got it - return the string
                        Util.gLogManager.OutputHSLog("Wait: Saw a matching Insteon raw message to Cmd1: " & s, 4)
                        gWaitingForInsteonRaw = False
                        MatchOn = 1
                        Return (s)
                    End If

                    ' An empty Cmd2 turns off the second key.
                    If Cmd2.Length > 0 Then
                        If CheckRawMessageMatch(s, Cmd2) = True Then
                            'we got it - return the string
                            Util.gLogManager.OutputHSLog("Wait: Saw a matching Insteon raw message to Cmd2: " & s, 4)
                            gWaitingForInsteonRaw = False
                            MatchOn = 2
                            Return (s)
                        End If
                    End If
                End While

                Application.DoEvents()
                System.Threading.Thread.Sleep(100)

            Loop Until DateDiff(DateInterval.Second, tm, Now) >= WaitTime

            Util.gLogManager.OutputHSLog("Wait: Did not see the message in time.", 3)

        Catch ex As Exception
            Util.gLogManager.ReportError("WaitForInsteonRaw", ex)
        End Try
        gWaitingForInsteonRaw = False
        Return ("")

    End Function

    ''' <summary>
    ''' Unlike WaitForInsteonText, the raw queue is not cleared here, so messages already queued
    ''' before the call can match.
    ''' </summary>
    Public Function WaitForInsteonRaw(ByVal Cmd As String, ByVal WaitTime As Integer) As String

        gWaitingForInsteonRaw = True
        Try
            Util.gLogManager.OutputHSLog("Wait: Waiting for Insteon raw message: " & Cmd, 4)
            Dim tm As Date
            tm = Now

            Do
                If gShutdown = True Then Return ("")

                While gReceivedInsteonRaw.Count > 0

                    Dim s As String

                    s = gReceivedInsteonRaw.Dequeue

                    If CheckRawMessageMatch(s, Cmd) = True Then
                        'we got it - return the string

                        Util.gLogManager.OutputHSLog("Wait: Saw a matching Insteon raw message: " & s, 4)
                        gWaitingForInsteonRaw = False
                        Return (s)
                    End If


                End While

                Application.DoEvents()
                System.Threading.Thread.Sleep(100)

            Loop Until DateDiff(DateInterval.Second, tm, Now) >= WaitTime

            Util.gLogManager.OutputHSLog("Wait: Did not see the message in time.", 4)

        Catch ex As Exception
            Util.gLogManager.ReportError("WaitForInsteonRaw", ex)
        End Try
        gWaitingForInsteonRaw = False
        Return ("")

    End Function

    ''' <summary>
    ''' Compares by space-separated tokens, case-insensitively. "**" matches any token, "8*" matches
    ''' only the first nibble, "*6" matches only the second, and anything else must be equal. Raw
    ''' tokens past the end of the key are ignored, so this is a prefix match.
    ''' </summary>
    Public Function CheckRawMessageMatch(ByVal RawMsg As String, ByVal MatchMsg As String) As Boolean
        'Msg: returns true if raw message contains the raw message that we seek
        Dim i As Integer
        Dim CheckGood As Boolean = True

        Try

            Util.gLogManager.OutputHSLog("CheckRawMessageMatch: " & RawMsg & " against key " & MatchMsg, 4)

            'we do a match of Msg against WaitMsg
            Dim s1() As String = Split(Trim(UCase(RawMsg)), " ")
            Dim s2() As String = Split(Trim(UCase(MatchMsg)), " ")

            For i = 0 To UBound(s2)
                ' A raw message shorter than the key never matches.
                If i > UBound(s1) Then
                    'raw message is shorter than the key
                    CheckGood = False
                    Exit For
                End If

                If s2(i) = "**" Then
                    'nops. always match
                ElseIf s2(i).Substring(0, 1) <> "*" And s2(i).Substring(1, 1) <> "*" Then
                    'we have to match the explicit bytes
                    If s2(i) = s1(i) Then
                        'bytes match
                    Else
                        CheckGood = False
                        Exit For
                    End If
                ElseIf s2(i).Substring(0, 1) = "*" Then
                    'weve got a nibble to match
                    If s2(i).Substring(1, 1) = s1(i).Substring(1, 1) Then
                        'bytes match
                    Else
                        CheckGood = False
                        Exit For
                    End If
                Else
                    'we must have a first character nibble match
                    If s2(i).Substring(0, 1) = s1(i).Substring(0, 1) Then
                        'bytes match
                    Else
                        CheckGood = False
                        Exit For
                    End If
                End If
            Next

        Catch ex As Exception
            Util.gLogManager.ReportError("CheckRawMessageMatch", ex)
        End Try
        Return (CheckGood)

    End Function

    Public Function CheckTextMessageMatch(ByVal TextMsg As String, ByVal MatchMsg As String) As Boolean

        'Msg: returns true if text message contains the text that we seek
        If LCase(TextMsg).IndexOf(LCase(MatchMsg)) > -1 Then
            Return (True)
        Else
            Return (False)
        End If

    End Function

    Private Function EventToString(ByVal EventNum As String) As String

        ' A single digit is padded, so "5" and "05" both map. The codes are compared
        ' case-sensitively, so "0a" falls to the unknown result.
        If EventNum.Length = 1 Then EventNum = "0" & EventNum

        Select Case EventNum

            Case "00" : Return ("PLC Init")
            Case "01" : Return ("New msg for PLC ")
            Case "02" : Return ("New msg")
            Case "03" : Return ("Repeat of msg")
            Case "04" : Return ("ACK msg")
            Case "05" : Return ("No ACK was received after retry")
            Case "06" : Return ("Msg with ID not in table received")
            Case "07" : Return ("Link msg received while in link mode")
            Case "08" : Return ("An X10 message was received")
            Case "09" : Return ("An X10 extended msg was received")
            Case "0A" : Return ("PLC Button was tapped")
            Case "0B" : Return ("PLC Button was held")
            Case "0C" : Return ("PLC Button was released")
            Case "0D" : Return ("Tick counter has expired")

        End Select
        Return ("Unknown event " & EventNum)

    End Function

End Class
