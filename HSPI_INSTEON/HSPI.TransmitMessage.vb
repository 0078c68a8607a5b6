Partial Public Class HSPI
#Region "constants for program code page scripting"

#End Region


    ''' <summary>
    ''' Sends one queued message by type. The Insteon branches take exclusive use of PLM resource 1,
    ''' waiting up to 30 seconds, and drop the message if that fails.
    ''' </summary>
    Private Sub TransmitMessage(ByVal Msg As TransmitMsgType)
        'X10: 0=AllOff, 1=AllOn, 2=On, 3=Off, 4=Dim, 5=Bright, 6=AllLightsOff, 7=Ext, 8=HailReq, 9=HailAck
        'X10: D=ExtRet=PreDim, E=Status=On, F=Status=Off, G=Status request
        'Msg.Cmd: 2=On, 3=Off, 4=Dim by (1-15), 5=Bright (1-15), 6=Begin dim, 7=Begin bright, 8=End dim/bright, 9=Request Status
        Dim dim_level As Integer

        Dim sCmd As String = ""
        Dim UCList() As String = {""}
        Dim UnitCode As String = ""

        Dim HouseCode As String = ""
        Dim dim_levelStr As Short
        Dim i As Integer
        Dim dim_steps As Short
        Dim data1 As Short
        Dim data2 As Short

        Dim I1 As String, I2 As String, I3 As String 'First 3 octets of the PLM ID (ID.Hc) (ID.Mid) (ID.Lc)
        Dim D1 As String, D2 As String, D3 As String 'octets of the destination address
        Dim devIdx As Integer

        Dim sAddr As String = ""
        Dim sChkAddr As String = ""    'pattern to match against the data received from the PLM
        Dim sHex As String = ""        'the response we are waiting for from the PLM

        Dim iPersist As Integer
        Dim cpage As String
        Dim Response As Boolean

        Dim idx As Integer

        Try

            ' The interface ID must be in the 8-character "XX XX XX" form. A shorter string throws
            ' and is reported by the Catch below.
            I1 = gInterfaceInsteonID.Substring(0, 2)
            I2 = gInterfaceInsteonID.Substring(3, 2)
            I3 = gInterfaceInsteonID.Substring(6, 2)

            Select Case Msg.MsgType
                Case MessageType.X10Msg

                    'map msg types into our own class structures for the transmit queue. This probably could use a little clean up
                    'right now we have some mix matches between X10 msgs and Insteon structures. I wanted to have both msgs types
                    'in one queue and this works out, but it might be better to break these out into separate queues.
                    'in this version of the code I hard-coded some of the messaging to perform a pre-dim and set dim.
                    UnitCode = Msg.X10Msg.dc   'improper name, This is the group, or unit number or list of units as string delimited by +
                    HouseCode = Msg.X10Msg.hc  'the unit house code
                    dim_levelStr = Msg.X10Msg.pcnt 'percent to dim to
                    sCmd = Msg.X10Msg.cmd 'the X10 command
                    data1 = Msg.X10Msg.data1  '(0 - 100 %)
                    data2 = Msg.X10Msg.data2 '(0-255) - steps to dim or bright for 2 second duration, use 63 for normal X10 steps and timing

                    UnitCode = Trim(UnitCode)

                    ' Clamps the percentage to 0-100 before any step counts are derived from it.
                    If dim_levelStr > 100 Then dim_levelStr = 100
                    If dim_levelStr < 0 Then dim_levelStr = 0
                    'New Low For Dim Rate 4/27/09
                    dim_steps = CShort(20 * (dim_levelStr / 100))

                    ' Without a house code nothing is sent, not even the unit addresses.
                    If Len(HouseCode) = 0 Then

                        Exit Sub

                    End If

                    If Len(UnitCode) > 0 Then
                        UCList = Split(UnitCode, "+")
                    End If

                    sAddr = ""

                    ' For the listed commands every unit address in the "+" list goes out before
                    ' the command frame, since X10 acts on the addresses heard just before a
                    ' command. Presets send their own address inside case 10.
                    If sCmd <> 7 And sCmd <> 10 And sCmd <> 11 Then 'added 11 to look for Preset XDIM command 08/03/2008

                        If Len(UnitCode) = 0 Then 'no units to send

                        Else

                            For idx = 0 To UBound(UCList)

                                If ValidateX10Address(HouseCode, UCList(idx)) Then
                                    ' Address frames carry flag 00 and command frames carry 80.
                                    ' The receive side in ProcessPLMX10 likewise treats 0x80 as a
                                    ' command.
                                    sAddr = MakePLMX10HouseCode(HouseCode) & MakePLMX10UnitCode(UCList(idx)) & " 00"
                                    Transmit_Insteon_X10(sAddr)
                                End If

                            Next


                    End If

                    End If

                    ' Codes -1 and 17 stop here, but only after the unit addresses above have
                    ' already been sent.
                    If sCmd = -1 Or sCmd = 17 Then
                        Exit Sub
                    End If

                    Select Case sCmd
                        Case 0 'allunitsoff

                            If ValidateX10HouseCode(HouseCode) = True Then
                                sAddr = MakePLMX10HouseCode(HouseCode) & "0 80"
                                Transmit_Insteon_X10(sAddr)
                            End If


                        Case 1 'allunitson

                            If ValidateX10HouseCode(HouseCode) = True Then
                                sAddr = MakePLMX10HouseCode(HouseCode) & "1 80"
                                Transmit_Insteon_X10(sAddr)
                            End If

                        Case 2 'on

                            If ValidateX10HouseCode(HouseCode) = True Then
                                sAddr = MakePLMX10HouseCode(HouseCode) & "2 80"
                                Transmit_Insteon_X10(sAddr)
                            End If

                        Case 3 'off

                            If ValidateX10HouseCode(HouseCode) = True Then
                                sAddr = MakePLMX10HouseCode(HouseCode) & "3 80"
                                Transmit_Insteon_X10(sAddr)
                            End If

                        Case 4 'dim

                            '% to dim
                            Dim dimsteps As Integer = CInt(dim_levelStr / 5)
                            ' dimsteps sends one dim frame per 5 percent, rounded by CInt: 50%
                            ' gives 10 frames, 12% gives 2, and below 3% none.
                            If ValidateX10HouseCode(HouseCode) = True Then
                                sAddr = MakePLMX10HouseCode(HouseCode) & "4 80"
                                For i = 1 To dimsteps
                                    Transmit_Insteon_X10(sAddr)
                                Next

                            End If

                        Case 5 'bright
                            '% to bright
                            Dim Brightsteps As Integer = CInt(dim_levelStr / 5)
                            ' Same rule as dim: 40% gives 8 bright frames.
                            If ValidateX10HouseCode(HouseCode) = True Then
                                sAddr = MakePLMX10HouseCode(HouseCode) & "5 80"
                                For i = 1 To Brightsteps
                                    Transmit_Insteon_X10(sAddr)
                                Next
                            End If

                        Case 6 'alllightsoff

                            If ValidateX10HouseCode(HouseCode) = True Then
                                sAddr = MakePLMX10HouseCode(HouseCode) & "6 80"
                                Transmit_Insteon_X10(sAddr)
                            End If

                        Case 7 'extended code

                        Case 8 'hail request

                            If ValidateX10HouseCode(HouseCode) = True Then
                                sAddr = MakePLMX10HouseCode(HouseCode) & "8 80"
                                Transmit_Insteon_X10(sAddr)
                            End If

                        Case 9 'hail acknowledge

                            If ValidateX10HouseCode(HouseCode) = True Then
                                sAddr = MakePLMX10HouseCode(HouseCode) & "9 80"
                                Transmit_Insteon_X10(sAddr)
                            End If

                        Case 10 'preset dim - does not change status command

                            If ValidateX10Address(HouseCode, UCList(idx)) Then

                                'preset dim until the PLM responds
                                gLogManager.OutputHSLog("Preset DIM level" + Str(dim_levelStr), 3)

                                cpage = ""

                                ' Preset levels are capped at 31. Levels 16-31 use command nibble
                                ' A, 0-15 use B.
                                If dim_levelStr > 31 Then dim_levelStr = 31

                                If dim_levelStr > 15 Then
                                    cpage = "A"
                                Else
                                    cpage = "B"
                                End If

                                ' The unit address must precede the preset frame, or the preset
                                ' has no target.
                                sAddr = MakePLMX10HouseCode(HouseCode) + MakePLMX10UnitCode(UCList(idx)) + " 00"
                                Transmit_Insteon_X10(sAddr)
                                sAddr = Hex(dim_levelStr Mod 16) + cpage + " 80"
                                Transmit_Insteon_X10(sAddr)

                            End If


                        Case 13 'extended data transfer

                            If ValidateX10HouseCode(HouseCode) = True Then
                                sAddr = MakePLMX10HouseCode(HouseCode) & "D 80"
                                Transmit_Insteon_X10(sAddr)
                            End If

                        Case 14 'status on

                            If ValidateX10HouseCode(HouseCode) = True Then
                                sAddr = MakePLMX10HouseCode(HouseCode) & "E 80"
                                Transmit_Insteon_X10(sAddr)
                            End If

                        Case 15 'status off

                            If ValidateX10HouseCode(HouseCode) = True Then
                                sAddr = MakePLMX10HouseCode(HouseCode) & "F 80"
                                Transmit_Insteon_X10(sAddr)
                            End If

                    End Select


                    Exit Sub

                Case MessageType.ExtDeviceMessage

                    'want to make sure we have the exclusive right to transmit to the PLM
                    If gResourceMgr.RequestExclusive(RESOURCE_INTERFACE, 30.0!) = False Then
                        'wait a N secs for the PLM to become available
                        Exit Sub
                    End If

                    ' From here on every exit must call ReleaseExclusive(RESOURCE_INTERFACE), or the
                    ' PLM stays locked for the next sender.
                    iPersist = 1
                    Response = False 'StopTransmit

                    Try

                    ' Runs at most gLLRetries + 1 sends; with gLLRetries = 2 that is three. Only
                    ' an unanswered direct message advances iPersist.
                    Do While iPersist <= (gLLRetries + 1) And Response = False


                        D1 = Msg.InstMsg.Address.Substring(0, 2)
                        D2 = Msg.InstMsg.Address.Substring(3, 2)
                        D3 = Msg.InstMsg.Address.Substring(6, 2)

                        gLogManager.OutputHSLog("Transmitting message on behalf of external device support script...", 3)

                        If Transmit_Insteon_RAW("00 00 00 " & D1 & " " & D2 & " " & D3 & " " & HexDigits2(CByte(Msg.InstMsg.FlagByte)) & " " & HexDigits2(CByte(Msg.InstMsg.Cmd)) & " " & HexDigits2(CByte(Msg.InstMsg.Command2))) = False Then
                            gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
                            Exit Sub
                        End If

                        'If it was a broadcast, don't wait for a response
                        If (Msg.InstMsg.FlagByte And &HE0) = 0 Then
                            'lets wait for someone to respond for a short time 3 secs
                            gLogManager.OutputHSLog("Waiting for ACK on behalf of external device support script...", 3)

                            ' Only a flag byte with its top three bits clear waits for a reply.
                            ' Any other type is taken as done after one send (see the Else
                            ' branch). The pattern wants the destination replying to this
                            ' interface's ID with the same command byte.
                            sChkAddr = "0* "
                            sChkAddr = sChkAddr & D1 & " "
                            sChkAddr = sChkAddr & D2 & " "
                            sChkAddr = sChkAddr & D3 & " "

                            sChkAddr = sChkAddr & I1 & " "
                            sChkAddr = sChkAddr & I2 & " "
                            sChkAddr = sChkAddr & I3 & " "

                            sChkAddr = sChkAddr & "** "
                            sChkAddr = sChkAddr & HexDigits2(CByte(Msg.InstMsg.Cmd))

                            sHex = WaitForInsteonRaw(sChkAddr, gWaitTimeout)

                            If sHex.Length > 0 Then
                                'got a response, so return it
                                gLogManager.OutputHSLog("Recieved response " & sHex & " from the external device.", 3)
                                ' The reply is handed on together with the original command bytes
                                ' as "C1 C2", so the script can match it to its request.
                                ProcessRawReceiveForExternalDevices(sHex, HexDigits2(CType(Msg.InstMsg.Cmd, Byte)) & " " & HexDigits2(CType(Msg.InstMsg.Command2, Byte)))
                                Response = True
                            Else
                                gLogManager.OutputHSLog("**Did not receive a response from the external destination device for try #" & iPersist.ToString, 3)

                                iPersist += 1

                            End If
                        Else

                            ' Non-direct messages end the loop after a single send.
                            Response = True

                        End If

                    Loop

                    Catch
                        gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
                        Throw
                    End Try

                    gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)

                    Exit Sub

                Case MessageType.InsteonMsg

                    'want to make sure we have the exclusive right to transmit to the PLM
                    If gResourceMgr.RequestExclusive(RESOURCE_INTERFACE, 30.0!) = False Then
                        'wait a N secs for the PLM to become available
                        Exit Sub
                    End If

                    UnitCode = Msg.InstMsg.dc
                    HouseCode = Msg.InstMsg.hc

                    If Not ValidateInsteonAddress(Msg.InstMsg.Address) Then  ' changed this to validate as an ID

                        '10/05/2008 moved this up before computing the index to elements. The code was
                        'failing here because the address was 00 00 00 and it threw an exception
                        gLogManager.OutputHSLog("Invalid Insteon address specified in TransmitMessage (" & Msg.InstMsg.Address & ")", 2)
                        gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
                        Exit Sub
                    End If

                    devIdx = FindDeviceIndexFromInsteonID(Msg.InstMsg.Address)
                    ' LastHeard is stamped before sending, so it moves even if the device never
                    ' answers.
                    gDevice(devIdx).LastHeard = Now()

                    ' Any other command leaves dim_level at 0, so the frame carries level 00.
                    Select Case Msg.InstMsg.Cmd
                        Case 2  'On
                            dim_level = 100
                        Case 3  'Off
                            dim_level = 0
                        Case 4, 5, 19  'Dim, Bright, LightOnFast
                            dim_level = Msg.InstMsg.Bright
                    End Select

                    iPersist = 1
                    Response = False ' StopTransmit

                    ' Same retry count as the external path, but every send waits for the 11
                    ' reply, since these are always direct messages.
                    Do While iPersist <= (gLLRetries + 1) And Response = False

                        D1 = Msg.InstMsg.Address.Substring(0, 2)
                        D2 = Msg.InstMsg.Address.Substring(3, 2)
                        D3 = Msg.InstMsg.Address.Substring(6, 2)

                        'FYI: Cmd = 11 for ON/OFF commands. 15 for status request
                        If Transmit_Insteon_RAW("00 00 00 " & D1 & " " & D2 & " " & D3 & " 0" & HOPSNIBBLE(gHops) & " 11 " & HexDigits2(CByte(dim_level * 254 / 100))) = False Then
                            gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
                            Exit Sub
                        End If

                        ' TotalInteractions counts every send, and FailedInteractions counts every
                        ' try that got no reply, so one message can add several of each.
                        gDevice(devIdx).TotalInteractions += 1

                        'lets wait for someone to respond for a short time 3 secs

                        sChkAddr = "0* "
                        sChkAddr = sChkAddr & D1 & " "
                        sChkAddr = sChkAddr & D2 & " "
                        sChkAddr = sChkAddr & D3 & " "

                        sChkAddr = sChkAddr & I1 & " "
                        sChkAddr = sChkAddr & I2 & " "
                        sChkAddr = sChkAddr & I3 & " "

                        sChkAddr = sChkAddr & "** "
                        sChkAddr = sChkAddr & "11"

                        sHex = WaitForInsteonRaw(sChkAddr, gWaitTimeout)

                        If sHex.Length > 0 Then
                            'got a response
                            gLogManager.OutputHSLog("Recieved response " & sHex & " from the device.", 3)
                            Response = True
                        Else
                            gLogManager.OutputHSLog("**Did not receive a response from the destination device for try #" & iPersist.ToString, 3)
                            iPersist += 1
                            gDevice(devIdx).FailedInteractions += 1
                        End If

                    Loop

                    ' The device is marked -1 only after all tries fail. One late ack on any try
                    ' counts as success.
                    If Response = False Then
                        'no acknowledgement so mark as error status in HomeSeer
                        SetHSDeviceStatusAndValue(HouseCode, UnitCode, -1, False)
                    End If

                    gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)

                    Exit Sub

                Case MessageType.InsteonGroupMsg

                    TransmitGroupMsg(Msg)

            End Select

        Catch ex As Exception
            gLogManager.ReportError("TransmitMessage", ex)
        End Try

    End Sub


    Private Sub TransmitGroupMsg(ByVal Msg As TransmitMsgType)
        Dim valParts() As String
        Dim sWaitForMsg As String = ""
        Dim sBuffer As String = ""
        Dim UnitCode As String = ""
        Dim HouseCode As String = ""
        Dim iCntr As Integer
        Dim Lcntr As Integer
        Dim CmdCode As Byte
        Dim sAckPattern As String
        Dim I1 As String
        Dim I2 As String
        Dim I3 As String
        Dim Response As Boolean
        Dim NumResponses As Integer

        ' There is no Try here: exceptions reach TransmitMessage's handler. The group is parsed
        ' from hex before the lock is taken, so a bad value such as "ZZ" throws without holding
        ' resource 1. With a valid value, "1A" gives group 26.
        I1 = gInterfaceInsteonID.Substring(0, 2)
        I2 = gInterfaceInsteonID.Substring(3, 2)
        I3 = gInterfaceInsteonID.Substring(6, 2)

        'Determine the DeviceCmd 1-255.
        CmdCode = Convert.ToByte(Msg.InstMsg.Address, 16)

        'want to make sure we have the exclusive right to transmit to the PLM
        If gResourceMgr.RequestExclusive(RESOURCE_INTERFACE, 30.0!) = False Then
            'wait a N secs for the PLM to become available
            Exit Sub
        End If

        ' The group broadcast goes to 00 00 <group> with flag CF. Msg.InstMsg.Address holds the
        ' group as hex here, not a device ID.
        If Transmit_Insteon_RAW("00 00 00 00 00 " & Msg.InstMsg.Address & " CF " & HexDigits2(CType(Msg.InstMsg.Cmd, Byte)) & " " & HexDigits2(CType(Msg.InstMsg.Command2, Byte))) = False Then
            gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
            Exit Sub
        End If

        ' Cleanup is a per-device follow-up to the broadcast and runs only when gDoCleanups is
        ' set. Without it, devices that missed the broadcast stay unchecked.
        If gDoCleanups Then

            'need to send a group cleanup
            'for each insteon device that is programmed with this group nuber, and is a responder and is a device setup with HS

            'If msg is remove all or extract/remember
            'delete from anything other than All Links Database
            If Msg.InstMsg.Cmd = PAGE_REMOVE_LINK Or Msg.InstMsg.Cmd = PAGE_REMOVE_LINK Then
                gLogManager.OutputHSLog("* no clean-up possible for command " & _
                                       HexDigits2(CType(Msg.InstMsg.Cmd, Byte)) & " for group " & CmdCode.ToString & "...", 3)

            Else
                'All other types will search and find those devices that =1 HS linker for full cleanup

                gLogManager.OutputHSLog("* Now Initiating group clean-ups for group " & CmdCode.ToString & "...", 3)

                'for each insteon device that is programmed with this group nuber, and is a responder and is a device setup with HS
                For iCntr = 1 To gNumDevices
                    Dim DevFound As Boolean = False
                    Dim LinkFound As Boolean = False
                    Dim nLink As Integer = -1
                    Dim I1d As String
                    Dim I2d As String
                    Dim I3d As String
                    'N-Way PING has its own ack so no other devices respond since we are not sending to a group only the specific responders for the change
                    'and devices added after the fact needing programming to the HS groups+

                    For Lcntr = 1 To gDevice(iCntr).NumLinks
                        ' A link counts only if it points at this interface and carries the
                        ' broadcast group. PAGE_REPORT_INFO (255) matches every group.
                        If gDevice(iCntr).Links(Lcntr).DeviceID = gInterfaceInsteonID And _
                          (CmdCode = gDevice(iCntr).Links(Lcntr).GroupNum Or CmdCode = PAGE_REPORT_INFO) Then
                            If (gDevice(iCntr).Links(Lcntr).Flags And &H40) Then ' this is a controller so don't do a cleanup.
                                Continue For
                            End If

                            ' DevFound is set by the first matching non-controller link, but on a
                            ' multi-group device the scan goes on until a link with Data3 = 0 is
                            ' found, so nLink ends up on that link or on the last match.
                            DevFound = True
                            nLink = Lcntr
                            If gDevice(iCntr).DevClass.NumGroups = 1 Then
                                LinkFound = True  'only one group for the device to respond to single on/off switch 
                                Exit For
                            Else
                                If gDevice(iCntr).Links(Lcntr).Data3 = 0 Then
                                    LinkFound = True
                                    Exit For
                                End If  ' the link must also be for a device identified to respond to this group, on/Off table=0 or >0
                            End If
                        End If
                    Next

                    If DevFound Then

                        I1d = gDevice(iCntr).InsteonAddress.Substring(0, 2)
                        I2d = gDevice(iCntr).InsteonAddress.Substring(3, 2)
                        I3d = gDevice(iCntr).InsteonAddress.Substring(6, 2)

                        If gDevice(iCntr).DevClass.NumGroups = 1 Then ' only one responder
                            HouseCode = gDevice(iCntr).HouseCode(1)
                            UnitCode = gDevice(iCntr).UnitCode(1)
                        Else
                            ' On multi-group devices the HS house and unit codes are chosen by the
                            ' Data3 value of the matched link. Single-group devices always use
                            ' entry 1.
                            HouseCode = gDevice(iCntr).HouseCode(gDevice(iCntr).Links(nLink).Data3)
                            UnitCode = gDevice(iCntr).UnitCode(gDevice(iCntr).Links(nLink).Data3)
                        End If

                        'send the on/off Insteon message to cause state change and force the device to respond with an ack
                        'this will also return device status which we can use to update HS

                        'do more than one try, three or so times before calling it off

                        For iHops As Integer = 0 To 2

                            If gShutdown Then
                                gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
                                Exit Sub
                            End If

                            ' A waiting message takes priority over cleanup. The lock is released
                            ' first so the queue can send right away.
                            If gTransmitMsgQueue.Count > 0 Then
                                'we are about to send the next message so abort this one
                                gLogManager.OutputHSLog("* Group clean-up is being aborted because there is a request in-queue to transmit another command.", 3)
                                gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)  ' done
                                Exit Sub
                            End If


                            ' The direct cleanup uses flag 4F, repeats the broadcast command byte,
                            ' and puts the group number in the second command byte so the device
                            ' knows which group to act on.
                            If Transmit_Insteon_RAW("00 00 00 " & I1d & " " & I2d & " " & I3d & " 4F " & HexDigits2(CType(Msg.InstMsg.Cmd, Byte)) & " " & Msg.InstMsg.Address) = False Then
                                gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
                                Exit Sub
                            End If

                            sWaitForMsg = "0* "
                            sWaitForMsg = sWaitForMsg & I1d & " "
                            sWaitForMsg = sWaitForMsg & I2d & " "
                            sWaitForMsg = sWaitForMsg & I3d & " "

                            sWaitForMsg = sWaitForMsg & I1 & " "
                            sWaitForMsg = sWaitForMsg & I2 & " "
                            sWaitForMsg = sWaitForMsg & I3 & " "

                            'need to obtain the response from the device
                            sWaitForMsg = sWaitForMsg & "6* "
                            sWaitForMsg = sWaitForMsg & HexDigits2(CType(Msg.InstMsg.Cmd, Byte)) & " "
                            sWaitForMsg = sWaitForMsg & Msg.InstMsg.Address

                            sAckPattern = "0* "
                            sAckPattern = sAckPattern & I1d & " "
                            sAckPattern = sAckPattern & I2d & " "
                            sAckPattern = sAckPattern & I3d & " "

                            sAckPattern = sAckPattern & I1 & " "
                            sAckPattern = sAckPattern & I2 & " "
                            sAckPattern = sAckPattern & I3 & " "
                            sAckPattern = sAckPattern & "E*"

                            sBuffer = WaitForInsteonRawMulti(sWaitForMsg, sAckPattern, gWaitTimeout, NumResponses)

                            'test for existence of data in Command 2 and flagbyte 0xC in returned group message
                            'device must be a member of existing group (on/Off has 0 no data/extra bytes, >0 extra binary data, dimmers LevelNum.RampRate with Data3 the Levelnum

                            If sBuffer.Length > 0 Then
                                ' WaitForInsteonRawMulti reports two responses when the device had
                                ' to be driven by this direct message because it did not act on
                                ' the broadcast.
                                If NumResponses = 2 Then
                                    gLogManager.OutputHSLog("**The device did not hear the original group broadcast command or there is no load attached!", 3)
                                Else
                                    gLogManager.OutputHSLog("The device heard and executed the group broadcast command.", 3)

                                End If

                                'The cleanup wasn't necessary... no status is returned.
                                valParts = Split(sBuffer, " ")

                                Response = False
                                If Not Response Then
                                    Exit For
                                End If

                                If LinkFound And (Msg.InstMsg.Cmd = PAGE_ADD_DEVICE Or Msg.InstMsg.Cmd = PAGE_DETECT_NWAY) _
                                    And UBound(valParts) > 7 Then

                                    SetHSDeviceStatusAndValue(HouseCode, UnitCode, CInt(Math.Min(100.0, CDbl(valParts(8)) * 100 / 254.0)), False)
                                    gDevice(iCntr).NeedsPoll = False

                                Else

                                    gDevice(iCntr).LastHeard = Now()

                                End If

                                Exit For
                            Else
                                gLogManager.OutputHSLog("**No response, group clean-up process failed for device " & gDevice(iCntr).InsteonAddress & " Try #" & (iHops + 1).ToString & " FAILED", 3)
                            End If

                        Next

                    End If
                Next

            End If
        End If

        gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)

    End Sub

    Public Sub OnX10Text(ByVal Text As String)

        Dim sResult As String = ""
        Dim iExtra As Integer

        Try

            '--- For now, just log the text.  HomeSeer will have already logged the event.
            If gX10Initialized = False Then Exit Sub

            If Text.Length = 0 Then Exit Sub

            Text = UCase(Text)

            ' Two or three characters are taken as an address, such as "A1" or "A16". Anything
            ' longer is a command.
            If Len(Text) = 2 Or Len(Text) = 3 Then
                'we got an address so assume this is the device code
                gLogManager.OutputHSLog("Processing Received X10 Address: " & Text, 3)

                If Len(gX10AddrStack) = 0 Then
                    gX10AddrStack = gX10AddrStack & Text
                Else
                    gX10AddrStack = gX10AddrStack & "+" & Text
                End If

                Exit Sub

            Else
                'we got a command so send it along to HS

                gLogManager.OutputHSLog("Processing Received X10 Command: " & Text, 3)

                Dim CmdCode As Integer = X10CmdToCode(Text, sResult, iExtra)

                'note: if you send a direct message on insteon it will always show the "new unit" code X10 of A even if you
                'reprogrammed your device to a different code
                'I believe address space is removed when bridging so each device stores it's X10 address code in eeprom

                'unit code for direct commands from the switch will be A.

                If gX10AddrStack.Length > 0 Then
                    ' When addresses are pending, the house code comes from the first address and
                    ' overrides the one parsed from the command text.
                    sResult = gX10AddrStack.Substring(0, 1)
                End If

                callback.X10Event(gX10AddrStack, sResult, CmdCode, iExtra, 0)
                ' Cleared after every command, so the next address sequence starts fresh.
                gX10AddrStack = ""

            End If

        Catch ex As Exception
            gLogManager.ReportError("OnX10Text", ex)
        End Try

    End Sub

    Public Sub OnGetOnLevelRaw(ByVal Cmd As String)

        'this proc can be called by the Insteon layer to set the status of a hsdevice that returns status on a status request
        'this is called by the incomming interrupt thread
        '1st time this was called was when on/off light was power cycled.

        Dim sAddr As String = ""
        Dim deviceIdx As Integer
        Dim iVal As Integer

        Try

            If gIOInitialized = False Then Exit Sub

            ' The expected format is the 8-character ID, a space, then a hex level or "send
            ' failed".
            sAddr = Cmd.Substring(0, 8)

            'XUSB has a problem in that it returns a "send failed" message which is not correct 08/06/2008
            'fail to receive ACK if the module doesnt respond to the status request 08/10/2008
            If Cmd.Substring(9).StartsWith("send failed") Then
                gLogManager.OutputHSLog("Polling failed", 3)
                Exit Sub
            End If

            deviceIdx = FindDeviceIndexFromInsteonID(sAddr)

            ' The 0-255 level becomes a percentage: FF gives 100 and 80 gives 50.
            iVal = CInt(HexToDec(Cmd.Substring(9)) * 100 / 255)

            gLogManager.OutputHSLog("Got current level for ID " & sAddr & " Unit code" & Str(gDevice(deviceIdx).UnitCode(1)) & _
                                ", Level:" + Str(iVal), 3)

            'note that sync is used for status request only in order to keep lights that appear off when they
            'are really on in sync.
            'see comment near routine 'SetHSDeviceStatusAndValue' for more information
            SetHSDeviceStatusAndValue(gDevice(deviceIdx).HouseCode(1), Str(gDevice(deviceIdx).UnitCode(1)), iVal, True)
            gDevice(deviceIdx).LastHeard = Now()

        Catch ex As Exception
            gLogManager.ReportError("OnGetOnLevelRaw", ex)
        End Try

    End Sub

    'this proc can be called by the X10 layer when X10 commands come in from HS or from assigned X10 addresses to set the status of a hsdevice
    'this is called by the incomming interrupt thread
    Public Sub ProcessPLMX10(ByVal Data As Byte, ByVal Flags As Byte)

        'unit code is sent first and then house code is being stored in the X10addrstack
        'this breaks some scripts that store the unit code from the stack in a variable adcode in the ON event
        'Reversing the last two calls fixes the problem

        Dim Addr As String = ""
        Dim iCode As Integer
        Dim sHouseCode As String = ""

        If gX10Initialized = False Then Exit Sub

        'Should be in the following format:
        'Flags=0x80 Data=0xHU return basic X10 command. H=House code, U=unit code (or Flags=0x80, Data=0x0H and a second callback with Flags=0x8X, Data=0xUx)
        'Flags=0x9X, Data=0xHC extended X10 command. H=House code, C=command code

        If Flags = &H80 Then

            ' With flag 0x80 the low nibble of Data is the command code and the high nibble gives
            ' the house code.
            iCode = Data And &HF
            sHouseCode = DecodePLMX10HouseCode(Data)

            gLogManager.OutputHSLog("Processing Received X10 Command: " & sHouseCode & "X10 Code:" & iCode.ToString, 3)

            ' Pending addresses go to the host with the command and are then dropped.
            callback.X10Event(gX10AddrStack, sHouseCode, iCode, 0, 0)

            gX10AddrStack = ""


        Else
            'assume we are processing X10 Addressing and store this in the Addr variable
            Addr = DecodePLMX10HouseCode(Data) + DecodePLMX10DeviceCode(Data)

            gLogManager.OutputHSLog("Processing Received X10 Address: " & Addr, 3)

            'this code will construct the format of what Insteon is sending us. i.e. A1+A2+A3
            If Len(gX10AddrStack) = 0 Then
                gX10AddrStack = gX10AddrStack & Addr
            Else
                gX10AddrStack = gX10AddrStack & "+" & Addr
            End If

        End If

    End Sub

    Function X10CmdToCode(ByVal CmdStr As String, ByRef HC As String, ByRef Extra As Integer) As Integer

        Try
            ' Empty text yields -1, the same code used for unknown commands.
            If CmdStr.Length = 0 Then
                Return -1
            End If

            If CmdStr.StartsWith("PRESET DIM") Then
                ' The preset value is divided by 3.22, so 63 gives 20 and 31 gives 10.
                Extra = Val(CmdStr.Substring(11)) / 3.22
                HC = ""
                'constants in the scripts are 0-63 mapped to values 2-20 at the end for fast dim rates.
                Return 10
            Else
                ' Text is expected as "<house> <command>", for example "A ON", so the command
                ' starts at the third character.
                HC = CmdStr.Substring(0, 1)
                CmdStr = CmdStr.Substring(2)

                Select Case CmdStr
                    Case "ALL UNITS OFF"
                        Return 0
                    Case "ALL LIGHTS ON"
                        Return 1
                    Case "ON"
                        Return 2
                    Case "OFF"
                        Return 3
                    Case "DIM"
                        Return 4
                    Case "BRIGHT"
                        Return 5
                    Case "ALL LIGHTS OFF"
                        Return 6
                    Case "EXTENDED" 'x10 data / direct x10 command
                        Return 7
                    Case "HAIL REQUEST" 'x10 idle
                        Return 8
                    Case "HAIL ACKNOWLEDGE" 'x10 idle
                        Return 9
                    Case "STATUS=ON"
                        Return 13
                    Case "STATUS=OFF"
                        Return 14
                    Case "STATUS REQUEST"
                        Return 15
                    Case Else
                        gLogManager.OutputHSLog("Unknown X10 command: " & CmdStr, 2)
                        Return -1
                End Select
            End If

        Catch ex As Exception
            gLogManager.ReportError("X10CmdToCode", ex)
            Return -1
        End Try

    End Function

End Class
