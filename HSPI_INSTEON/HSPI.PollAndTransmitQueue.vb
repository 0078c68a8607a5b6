Imports System.Threading
Imports util

Partial Public Class HSPI


    'Scheduled polling handler
    Public Sub ScheduledPollDevices()
        Dim i As Integer
        Dim Value As Integer
        Dim ID As String = ""
        Dim PollDevForUpdate As Integer
        Try
            'Don't proceed if scheduled polling if disabled
            If gPollingEnabled = False Then
                ' Exit Sub inside Try still runs Finally, so the timer is re-enabled on this path
                ' and on every early exit below.
                Exit Sub
            End If
            'disable the timer
            ScheduledPollTimer.Enabled = False

            'Safe guard in case of excessive PLC traffic
            PollDevForUpdate = 0

            'First check if the serial port is available.  Only proceed if it is
            Dim tDiff As DateTime
            If (gInterfaceIsGood) Then
                For i = 1 To gNumDevices
                    'Only proceed if we can control this type of device
                    If gDevice(i).DevClass.CanControl And gPollingEnabled Then
                        Dim PollingInterval As Integer = gDevice(i).PollingInterval  'duration between polls
                        ID = gDevice(i).InsteonAddress 'get the insteon ID
                        ' And binds tighter than Or, so this reads (valid address And interval >
                        ' 0) Or NeedsPoll. A device flagged NeedsPoll is polled even with a zero
                        ' interval or an address that fails validation.
                        If (ValidateInsteonAddress(ID) And PollingInterval > 0 Or gDevice(i).NeedsPoll = True) Then

                            'look for devices that haven't been heard from
                            'First check if the update is running
                            If Not gBkUpdate Is Nothing Then
                                'Abort any polling if any kind of an update is running
                                If gBkUpdate.IsJobRunning Then
                                    ' This leaves the whole scan, not only this device. The timer
                                    ' restarts in Finally, and a later tick starts again from the
                                    ' first device.
                                    Exit Sub
                                End If
                            End If

                            tDiff = gDevice(i).LastHeard 'get the start time
                            'Only ask for device status if it's over the set polling interval!
                            'or if a poll is required
                            If ((DateDiff(DateInterval.Second, tDiff, Now) >= PollingInterval * 60) Or gDevice(i).NeedsPoll = True) And gTransmitMsgQueue.Count = 0 Then
                                'Device wasn't heard from
                                gLogManager.OutputHSLog("Timed poll for Insteon device ID " & ID & " Unit code" & Str(gDevice(i).UnitCode(1)) & ", Last contact " & tDiff.ToString & ". Polling interval of" & Str(PollingInterval) & " min. reached, polling...", LogType.LOG_TYPE_INFO)

                                ' LastHeard and NeedsPoll are reset before the query. A device
                                ' that does not answer therefore waits a full interval again
                                ' instead of being retried on the next tick.
                                gDevice(i).LastHeard = Now  'reset the time interval
                                gDevice(i).NeedsPoll = False
                                'Ask for the device status
                                Value = GetInsteonDeviceStatus(ID)
                                If Value > -1 Then 'val is the level and not the on-off status of the device as is asked by the GET STATUS CMD
                                    '0-254 is a level in insteon terms and not 0-100
                                    Value = (Value * 100) / 254  'convert level to 0-100
                                    If Value > 100 Then Value = 100
                                    'Update the TOSTATE with the current status of the relevant device
                                    SetHSDeviceStatusAndValue(gDevice(i).HouseCode(1), gDevice(i).UnitCode(1), Value, False)
                                    SyncExtraChannels(i, 1, (Value > 0), False)
                                    ' An off reading keeps the previous level, so gLastOnLevel
                                    ' holds the last nonzero level on the 0-100 scale.
                                    If Value > 0 Then gLastOnLevel(i) = Value   'save last on level
                                End If
                                PollDevForUpdate += 1
                                ' The count rises before the test, so at most six devices are
                                ' polled per tick. The rest are reached on later ticks because
                                ' their LastHeard is unchanged.
                                If PollDevForUpdate > 5 Then Exit Sub

                            End If
                        End If
                    End If
                Next i
            End If

        Catch ex As Exception
            gLogManager.ReportError("SchedulePollDevices", ex)
        Finally
            'Restart the timer
            ScheduledPollTimer.Enabled = True
        End Try
    End Sub


    ''' <summary>
    ''' With UpdateCurrentDelta set, returns True only when the stored DatabaseDelta was changed.
    ''' Without it, returns True when the device's delta matches the stored DatabaseDelta and False
    ''' when it differs. Running out of retries, or an exception, also returns True. A failed
    ''' transmit, a lock timeout or an unknown ID returns False.
    ''' </summary>
    Public Function GetDatabaseDeltaValue(ByVal InsteonID As String, ByVal UpdateCurrentDelta As Boolean) As Boolean
        Dim Response() As String
        Dim CurrentDeltaValue As Integer
        Dim RspStr As String = ""
        Dim Insteonaddy1, Insteonaddy2, Insteonaddy3 As String
        Dim k, del, devindex As Integer
        Dim InsteonInterfaceAddy1, InsteonInterfaceAddy2, InsteonInterfaceAddy3 As String
        Dim RecvZzz As String = ""
        Dim sDev As String
        Try
            gLogManager.OutputHSLog("Attempting to update the database delta values for " & InsteonID, LogType.LOG_TYPE_INFO)
            'Insure that we did not miss anything when we update the database
            'Get the device status
            'Try to talk to the device
            If Not gResourceMgr.RequestExclusive(RESOURCE_INTERFACE, 5) Then
                Return False
            End If
            ' InsteonID and gInterfaceInsteonID need at least eight characters, with the address
            ' bytes at offsets 0, 3 and 6, e.g. "1A.2B.3C". A shorter string throws here.
            Insteonaddy1 = InsteonID.Substring(0, 2)
            Insteonaddy2 = InsteonID.Substring(3, 2)
            Insteonaddy3 = InsteonID.Substring(6, 2)
            InsteonInterfaceAddy1 = gInterfaceInsteonID.Substring(0, 2)
            InsteonInterfaceAddy2 = gInterfaceInsteonID.Substring(3, 2)
            InsteonInterfaceAddy3 = gInterfaceInsteonID.Substring(6, 2)
            'get the current device index
            devindex = FindDeviceIndexFromInsteonID(InsteonID)
            If devindex = -1 Then
                gLogManager.OutputHSLog("A bad Insteon device ID of " & InsteonID & " was passed to GetDatabaseDeltaValue", LogType.LOG_TYPE_INFO)
                Call gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
                Return (False)
            End If
            sDev = "Device " & Trim(Str(devindex))

            k = 1
            Do
                gDevice(devindex).TotalInteractions += 1
                If (Not Transmit_Insteon_RAW("00 00 00" & " " & Insteonaddy1 & " " & Insteonaddy2 & " " & Insteonaddy3 & " " & "0" & HOPSNIBBLE(gHops) & " 19" & " 00")) Then
                    Call gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
                    Return False
                End If
                'now append the commands
                RecvZzz = "0* "
                RecvZzz = RecvZzz & Insteonaddy1 & " "
                RecvZzz = RecvZzz & Insteonaddy2 & " "
                RecvZzz = RecvZzz & Insteonaddy3 & " "
                RecvZzz = RecvZzz & InsteonInterfaceAddy1 & " "
                RecvZzz = RecvZzz & InsteonInterfaceAddy2 & " "
                RecvZzz = RecvZzz & InsteonInterfaceAddy3 & " "
                RecvZzz = RecvZzz & "2* "

                RspStr = WaitForInsteonRaw(RecvZzz, gWaitTimeout)
                If RspStr.Length > 0 Then 'check for a reply STAUS_RESP
                    Response = Split(RspStr)
                    'the first byte contains the on level 
                    'the 2nd byte always appear to be 1f and uncertain as to what it represents
                    'get the 3rd byte in order to update the DatabaseDelta
                    CurrentDeltaValue = Convert.ToInt32(Response(8), 16)
                    If UpdateCurrentDelta Then
                        'The caller wants us to update the current Database delta value
                        If gDevice(devindex).DatabaseDelta <> CurrentDeltaValue Then
                            'update the delta value permanently
                            'There is a change from the original DatabaseDelta
                            SaveIntSetting(sDev, "DatabaseDelta", CurrentDeltaValue)
                            SaveIntSetting(sDev, "RecentDatabaseDelta", CurrentDeltaValue)
                            gLogManager.OutputHSLog("[UpdateDelta] Database delta value for device was NOT current, " & InsteonID & " updated from " & gDevice(devindex).DatabaseDelta.ToString & " to " & CurrentDeltaValue.ToString, LogType.LOG_TYPE_INFO)
                            gDevice(devindex).DatabaseDelta = CurrentDeltaValue
                            Call gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
                            Return True
                        Else
                            'We successfully updated the DatabaseDelta but it was current
                            gLogManager.OutputHSLog("[UpdateDeltas] Database delta value for device " & InsteonID & "of " & CurrentDeltaValue.ToString + " is current.", LogType.LOG_TYPE_INFO)
                            Call gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
                            Return False
                        End If
                    Else
                        'We simply checking the delta from what we heard by the responding device on this query only. Then check it
                        'against the current DatabaseDelta value we saved if the caller wants us to do so
                        del = GetIntSetting(sDev, "RecentDatabaseDelta", -1)
                        If CurrentDeltaValue <> del Then  'does the current saved Recent Database delta agree with what we heard?
                            SaveIntSetting(sDev, "RecentDatabaseDelta", CurrentDeltaValue)
                            gLogManager.OutputHSLog("[CheckDeltas] Database recently heard delta value for device " & InsteonID & " updated from " & del.ToString & " to " & CurrentDeltaValue.ToString + ".", LogType.LOG_TYPE_INFO)
                        Else
                            'They agree so we don't do anything
                            gLogManager.OutputHSLog("[CheckDeltas] Database recently heard delta value for device " & InsteonID & " is current.", LogType.LOG_TYPE_INFO)
                        End If
                        'Now check to see if the Saved DatabaseDelta value agree with the latest device provided one
                        If CurrentDeltaValue <> gDevice(devindex).DatabaseDelta Then
                            ' The check-only path reports a mismatch but leaves DatabaseDelta
                            ' alone. Only the update path changes it.
                            gLogManager.OutputHSLog(" Database delta value of " & CurrentDeltaValue.ToString & " for device " & InsteonID & " is NOT current, database changed since last DatabaseDelta update value of " & gDevice(devindex).DatabaseDelta.ToString + ".", LogType.LOG_TYPE_INFO)
                            Call gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
                            Return False
                        Else
                            gLogManager.OutputHSLog(" Database delta value of " & CurrentDeltaValue.ToString & " for device " & InsteonID & " is current.  No changes since last database update.", LogType.LOG_TYPE_INFO)
                            Call gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
                            Return True
                        End If
                    End If
                Else 'no reply
                    ' TotalInteractions counts every transmit and FailedInteractions every missing
                    ' reply, so their difference is the number of answered requests.
                    gDevice(devindex).FailedInteractions += 1
                    gLogManager.OutputHSLog("Failed to query info. Try #" & k.ToString & " FAILED", LogType.LOG_TYPE_INFO)
                End If 'rspstr.length
                k += 1
            Loop While k <= gLLRetries
        Catch ex As Exception
            gLogManager.ReportError("GetDatabaseDeltaValue", ex)
        End Try
        gLogManager.OutputHSLog("Did not get any status response from " & InsteonID & " after " & (k - 1).ToString + " tries, can't update database delta value.", LogType.LOG_TYPE_INFO)
        Call gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
        Return True 'not sure if there is any point in sending this "true"
    End Function

    ''' <summary>
    ''' Returns the raw level from the reply, 0-255 for a two-digit hex field. Returns -1 on an
    ''' unknown ID, lock timeout, failed transmit, exception, or no reply within gLLRetries
    ''' attempts. It records the heard delta in RecentDatabaseDelta but never changes DatabaseDelta.
    ''' </summary>
    Public Function GetInsteonDeviceStatus(ByVal InsteonID As String) As Integer
        Dim Response() As String
        Dim CurrentDeltaValue As Integer
        Dim RspStr, Insteonaddy1, Insteonaddy2, Insteonaddy3 As String
        Dim k, del, devindex, ValueNow As Integer
        Dim InsteonInterfaceAddy1, InsteonInterfaceAddy2, InsteonInterfaceAddy3 As String
        Dim RecvZzz As String
        Dim sDev As String

        Try
            'Try to talk to the device
            Insteonaddy1 = InsteonID.Substring(0, 2)
            Insteonaddy2 = InsteonID.Substring(3, 2)
            Insteonaddy3 = InsteonID.Substring(6, 2)
            InsteonInterfaceAddy1 = gInterfaceInsteonID.Substring(0, 2)
            InsteonInterfaceAddy2 = gInterfaceInsteonID.Substring(3, 2)
            InsteonInterfaceAddy3 = gInterfaceInsteonID.Substring(6, 2)
            'get the current device index
            devindex = FindDeviceIndexFromInsteonID(InsteonID)
            If devindex = -1 Then
                gLogManager.OutputHSLog("A bad Insteon device ID of " & InsteonID & " was passed to GetInsteonDeviceStatus", LogType.LOG_TYPE_INFO)
                Return -1
            End If
            sDev = "Device " & Trim(Str(devindex))

            k = 1
            ' The lock is taken after the ID lookup, so the unknown-ID return above has nothing to
            ' release.
            If Not gResourceMgr.RequestExclusive(RESOURCE_INTERFACE, 5) Then
                Return -1
            End If
            Do
                gDevice(devindex).TotalInteractions += 1
                If (Not Transmit_Insteon_RAW("00 00 00" & " " & Insteonaddy1 & " " & Insteonaddy2 & " " & Insteonaddy3 & " " & "0" & HOPSNIBBLE(gHops) & " 19" & " 00")) Then
                    Call gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
                    Return -1
                End If
                'now append the commands
                RecvZzz = "0* "
                RecvZzz = RecvZzz & Insteonaddy1 & " "
                RecvZzz = RecvZzz & Insteonaddy2 & " "
                RecvZzz = RecvZzz & Insteonaddy3 & " "
                RecvZzz = RecvZzz & InsteonInterfaceAddy1 & " "
                RecvZzz = RecvZzz & InsteonInterfaceAddy2 & " "
                RecvZzz = RecvZzz & InsteonInterfaceAddy3 & " "
                RecvZzz = RecvZzz & "2* "
                RspStr = WaitForInsteonRaw(RecvZzz, gWaitTimeout)
                If RspStr.Length > 0 Then 'check for a reply STAUS_RESP
                    Response = Split(RspStr)
                    'the first byte contains the on level 
                    'the 2nd byte always appear to be 1f and uncertain as to what it represents
                    'get the 3rd byte in order to update the DatabaseDelta
                    ValueNow = Convert.ToInt32(Response(9), 16)
                    CurrentDeltaValue = Convert.ToInt32(Response(8), 16)
                    'Get the index of the device we just talked to
                    devindex = FindDeviceIndexFromInsteonID(InsteonID)
                    sDev = "Device " & Trim(Str(devindex))
                    'Check the deltas that were heard in the signal
                    del = GetIntSetting(sDev, "RecentDatabaseDelta", -1)
                    If CurrentDeltaValue <> del Then
                        SaveIntSetting(sDev, "RecentDatabaseDelta", CurrentDeltaValue)
                        gLogManager.OutputHSLog("Database recently heard delta value for device " & InsteonID & " updated to" & Str(CurrentDeltaValue) & " from" & Str(del), LogType.LOG_TYPE_INFO)
                    End If
                    Call gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
                    Return (ValueNow)
                Else 'no reply
                    gDevice(devindex).FailedInteractions += 1
                End If 'rspstr.length
                k += 1
            Loop While k <= gLLRetries
        Catch ex As Exception
            ' The Catch returns, so an exception skips the no-reply log line below.
            gLogManager.ReportError("GetDeviceStatus", ex)
            Call gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
            Return -1
        End Try
        gLogManager.OutputHSLog("Did not get any status response from " & InsteonID & " after " & (k - 1).ToString + " tries, can't update the device status.", LogType.LOG_TYPE_INFO)
        Call gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
        Return -1
    End Function

    ''' <summary>
    ''' Reads one entry from the EEValues list written by UpdateDeviceSpecialValues, in the form
    ''' "Name=Value,Name=Value". Names are matched trimmed and case-insensitively, and the first
    ''' match wins. Example: with "ResumeDim=1,FPType=2", asking for "fptype" returns "2".
    ''' </summary>
    Function QueryDeviceSpecialValue(DeviceIndex As Integer, ValName As String, Optional DefaultValue As String = "") As String
        Dim Name, Value As String
        Dim Vals() As String
        Dim SpecialValList As String = GetStringSetting("Device " & Trim(Str(DeviceIndex)), "EEValues", "")
        ' An empty or missing list, like a list that holds no matching name, returns DefaultValue.
        If SpecialValList = "" Then Return DefaultValue
        Vals = Split(SpecialValList, ",")
        For k = 0 To UBound(Vals)
            Dim EqualPos = Vals(k).IndexOf("=")      'is there any other way to do this?
            'Break down the record
            Name = Vals(k).Substring(0, EqualPos)
            If Trim(ValName.ToLower) = Trim(Name.ToLower) Then
                'We found the one we want
                Value = Trim(Vals(k).Substring(EqualPos + 1))
                Return Value
            End If
        Next
        Return DefaultValue
    End Function

    ''' <summary>
    ''' Replaces the whole EEValues list with what the device returns now. A failed read leaves the
    ''' saved list untouched and returns False.
    ''' </summary>
    Function UpdateDeviceSpecialValues(InsteonID As String, Type As String, DevIndex As Integer) As Boolean
        Dim sDev As String
        ' Each array holds 65 entries. The largest set read below, a dimmable SwitchLink, fills
        ' 20.
        Dim SpecialValNames(64) As String
        Dim SpecialValValues(64) As String
        Dim NumSpecialValues As Integer
        sDev = "Device " & Trim(Str(DevIndex))
        Dim StatusOk As Boolean = ReadDeviceSpecialValues(InsteonID, Type, SpecialValNames, SpecialValValues, NumSpecialValues)
        If StatusOk = False Then Return False
        Dim NewList As String = ""
        'Now build save the new list
        For k As Integer = 0 To NumSpecialValues - 1
            If Len(NewList) > 0 Then NewList = NewList & ","
            NewList = NewList & SpecialValNames(k) & "=" & SpecialValValues(k).ToString
        Next
        SaveStringSetting(sDev, "EEValues", NewList)
        Return True
    End Function
    ''' <summary>
    ''' Each read runs only if all earlier ones succeeded. On the first failure NumSpecialValues is
    ''' set to 0, so whatever was already placed in SPVN and SPVV is not counted. A type that is
    ''' neither dimmable nor a SwitchLink reads nothing and returns True with zero values.
    ''' </summary>
    Public Function ReadDeviceSpecialValues(ByVal InsteonID As String, Type As String, ByRef SPVN() As String, ByRef SPVV() As String, ByRef NumSpecialValues As Integer) As Boolean
        'We'll read back the Special values here from the device
        Dim NumVals As Integer = 0
        Dim Status As Boolean = True
        Dim IsDimmableDevice As Boolean
        Dim IsSwitchLink As Boolean
        Dim IsRelaxedPollDevice As Boolean
        Dim DimmingDeviceType As Integer = -1
        Try
            GetInsteonDeviceInfo(Type, IsRelaxedPollDevice, IsDimmableDevice, IsSwitchLink)
            If IsDimmableDevice Then
                'Insteon dimmable lighting device
                If Status = True Then Status = PeekRemoteAndSaveAsSpecialValue(InsteonID, &H32, DimmingDeviceType, SPVN, SPVV, NumVals, "DefaultOnLevel")   'default local load switch on level
                If Status = True Then Status = PeekRemoteAndSaveAsSpecialValue(InsteonID, &H22, DimmingDeviceType, SPVN, SPVV, NumVals, "ResumeDim")   'Resume dim flag
            End If
            If IsSwitchLink Then
                If Status = True Then Status = PeekRemoteAndSaveAsSpecialValue(InsteonID, &H23, DimmingDeviceType, SPVN, SPVV, NumVals, "FPType")   'Faceplate type. 1 means switch type 2 dimmer type
                'Now read each LED channel on status
                If Status = True Then Status = PeekRemoteAndSaveAsSpecialValue(InsteonID, &H241, DimmingDeviceType, SPVN, SPVV, NumVals, "OnLEDMask1")    'Read LED mask 1 from the device
                If Status = True Then Status = PeekRemoteAndSaveAsSpecialValue(InsteonID, &H242, DimmingDeviceType, SPVN, SPVV, NumVals, "OnLEDMask2")    'Read LED mask 2 from the device
                If Status = True Then Status = PeekRemoteAndSaveAsSpecialValue(InsteonID, &H243, DimmingDeviceType, SPVN, SPVV, NumVals, "OnLEDMask3")    'Read LED mask 3 from the device
                If Status = True Then Status = PeekRemoteAndSaveAsSpecialValue(InsteonID, &H244, DimmingDeviceType, SPVN, SPVV, NumVals, "OnLEDMask4")    'Read LED mask 4 from the device
                If Status = True Then Status = PeekRemoteAndSaveAsSpecialValue(InsteonID, &H245, DimmingDeviceType, SPVN, SPVV, NumVals, "OnLEDMask5")    'Read LED mask 5 from the device
                If Status = True Then Status = PeekRemoteAndSaveAsSpecialValue(InsteonID, &H246, DimmingDeviceType, SPVN, SPVV, NumVals, "OnLEDMask6")    'Read LED mask 6 from the device
                If Status = True Then Status = PeekRemoteAndSaveAsSpecialValue(InsteonID, &H247, DimmingDeviceType, SPVN, SPVV, NumVals, "OnLEDMask7")    'Read LED mask 7 from the device
                If Status = True Then Status = PeekRemoteAndSaveAsSpecialValue(InsteonID, &H248, DimmingDeviceType, SPVN, SPVV, NumVals, "OnLEDMask8")    'Read LED mask 8 from the device
                If Status = True Then Status = PeekRemoteAndSaveAsSpecialValue(InsteonID, &H24A, DimmingDeviceType, SPVN, SPVV, NumVals, "OffLEDMask1")    'Read OFF LED mask 1 from the device
                If Status = True Then Status = PeekRemoteAndSaveAsSpecialValue(InsteonID, &H24B, DimmingDeviceType, SPVN, SPVV, NumVals, "OffLEDMask2")    'Read OFF LED mask 2 from the device
                If Status = True Then Status = PeekRemoteAndSaveAsSpecialValue(InsteonID, &H24C, DimmingDeviceType, SPVN, SPVV, NumVals, "OffLEDMask3")    'Read OFF LED mask 3 from the device
                If Status = True Then Status = PeekRemoteAndSaveAsSpecialValue(InsteonID, &H24D, DimmingDeviceType, SPVN, SPVV, NumVals, "OffLEDMask4")    'Read OFF LED mask 4 from the device
                If Status = True Then Status = PeekRemoteAndSaveAsSpecialValue(InsteonID, &H24E, DimmingDeviceType, SPVN, SPVV, NumVals, "OffLEDMask5")    'Read OFF LED mask 5 from the device
                If Status = True Then Status = PeekRemoteAndSaveAsSpecialValue(InsteonID, &H24F, DimmingDeviceType, SPVN, SPVV, NumVals, "OffLEDMask6")    'Read OFF LED mask 6 from the device
                If Status = True Then Status = PeekRemoteAndSaveAsSpecialValue(InsteonID, &H250, DimmingDeviceType, SPVN, SPVV, NumVals, "OffLEDMask7")    'Read OFF LED mask 7 from the device
                If Status = True Then Status = PeekRemoteAndSaveAsSpecialValue(InsteonID, &H251, DimmingDeviceType, SPVN, SPVV, NumVals, "OffLEDMask8")    'Read OFF LED mask 8 from the device
                If Status = True Then Status = PeekRemoteAndSaveAsSpecialValue(InsteonID, &H249, DimmingDeviceType, SPVN, SPVV, NumVals, "NonToggleButtons")    'Read Non-Toggle buttons from the device
            End If
        Catch ex As Exception
            gLogManager.ReportError("ReadDeviceSpecialValues", ex)
            NumSpecialValues = 0
            Return False
        End Try
        If Status = True Then
            'We have finished all the reads so save the values away
            NumSpecialValues = NumVals
            Return True
        Else
            NumSpecialValues = 0
            Return False
        End If
    End Function

    ''' <summary>
    ''' Channel m = 1 is sent as a direct message to the device address. Any other channel is sent
    ''' as a group message to that channel's group link address. The host status is set before the
    ''' message is queued, so it shows the expected state ahead of transmission.
    ''' </summary>
    Sub TransmitDeviceCommand(ByVal Hc As String, ByVal Dc As String, ByVal Cmd As Integer, ByVal Dimlvl As Integer, ByVal Data1 As Integer, ByVal Data2 As Integer)
        Dim InsteonID As String
        Dim m, k As Integer
        Dim vt As Integer
        Dim InsMsg As TransmitMsgType
        ' Resets every field to its default, so fields not set below, such as Command2 on the
        ' direct path, stay zero.
        InsMsg = Nothing
        InsteonID = ""
        Try
            'receiving a message from unref, device structure may have changed due to a delete 
            'device operation in the form show device or add device
            k = FindDeviceIndexFromHCDC(Hc, Dc, m)
            If k > -1 Then
                If gDevice(k).DevClass.CanControl Then 'only transmit to CM14 com-aware devices. Others are just pure x10
                    InsteonID = FindInsteonIDFromHCDC(Hc, Dc, m)
                    If m = 1 Then
                        'Transmit the command onto the air with the validated insteon ID
                        InsMsg.InstMsg.Address = InsteonID
                        'only send an x10 prefix for an Insteon UNIT CODE address
                        InsMsg.MsgType = 2
                        InsMsg.InstMsg.Cmd = Cmd
                        InsMsg.InstMsg.Bright = Dimlvl    'knock this off right away
                        InsMsg.InstMsg.hc = Hc
                        InsMsg.InstMsg.dc = Dc
                        Select Case InsMsg.InstMsg.Cmd
                            Case 2  'turn on
                                vt = 100
                            Case 3  'turn off
                                vt = 0
                            Case 4, 5, 19
                                ' Only the host value is limited to 100; Bright keeps Dimlvl as
                                ' passed in.
                                vt = Math.Min(InsMsg.InstMsg.Bright, 100)
                        End Select
                        SetHSDeviceStatusAndValue(Hc, Dc, vt, False)
                        SyncExtraChannels(k, m, (vt > 0), False)  'added for grasslin conversion
                        'put a request into the XMTR queue
                        gTransmitMsgQueue.Enqueue(InsMsg)

                    Else
                        'if a group is detected then we transmit the command to the group address with a prefix message
                        InsMsg.InstMsg.Address = HexDigits2(gDevice(k).DevClass.GroupLinkAddresses(m))
                        InsMsg.MsgType = 3
                        InsMsg.InstMsg.Command2 = 0
                        InsMsg.InstMsg.Bright = Dimlvl
                        InsMsg.InstMsg.hc = Hc
                        InsMsg.InstMsg.dc = Dc
                        ' A group message can only switch on (17) or off (19), so any dim level
                        ' above zero becomes full on. Example: Cmd 19 with Dimlvl 40 queues Cmd 17
                        ' and shows 100 in the host.
                        Select Case Cmd
                            Case 2  'turn on
                                vt = 100
                                InsMsg.InstMsg.Cmd = 17
                            Case 3  'turn off
                                vt = 0
                                InsMsg.InstMsg.Cmd = 19
                            Case 4, 5, 19
                                If Dimlvl > 0 Then
                                    vt = 100
                                    InsMsg.InstMsg.Cmd = 17
                                Else
                                    vt = 0
                                    InsMsg.InstMsg.Cmd = 19
                                End If
                        End Select
                        SetHSDeviceStatusAndValue(Hc, Dc, vt, False)
                        SyncExtraChannels(k, m, (vt > 0), False)  'added for grasslin conversion
                        gTransmitMsgQueue.Enqueue(InsMsg)
                    End If
                End If
            End If

        Catch ex As Exception
            gLogManager.ReportError("TransmitDeviceCommand", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Only Cmd 19 is accepted. Dimlvl then selects an action 1-7 rather than a level, and that
    ''' selector is what SetHSDeviceValue stores.
    ''' </summary>
    Sub TransmitGroupCommand(ByVal Hc As String, ByVal Dc As String, ByVal Cmd As Integer, ByVal Dimlvl As Integer, ByVal Data1 As Integer, ByVal Data2 As Integer)
        Dim GroupIndex As Integer
        Dim InsMsg As TransmitMsgType
        InsMsg = Nothing
        Try
            'receiving a message from unref, device structure may have changed due to a delete
            'device operation in the form show device or add device
            GroupIndex = FindGroupIndexFromHCDC(Hc, Dc)
            If GroupIndex > -1 Then
                If Cmd <> 19 Then
                    gLogManager.OutputHSLog("Attempted to send CMD " & Cmd.ToString & " to a group device.  Only VALUE_SET is permitted.", LogType.LOG_TYPE_WARNING)
                    Exit Sub
                End If
                InsMsg.MsgType = 3
                InsMsg.InstMsg.Address = HexDigits2(FindGroupNumFromHCDC(Hc, Dc))
                InsMsg.InstMsg.Bright = Dimlvl
                InsMsg.InstMsg.Command2 = 0
                InsMsg.InstMsg.hc = Hc
                InsMsg.InstMsg.dc = Dc
                ' Selectors 5 and 6 send the same Cmd and differ only in Command2: 1 for remove, 0
                ' for retension.
                Select Case Dimlvl
                    Case 1  'turn on
                        InsMsg.InstMsg.Cmd = 17
                    Case 2  'turn off
                        InsMsg.InstMsg.Cmd = 19
                    Case 3  'add device
                        InsMsg.InstMsg.Cmd = PAGE_ADD_DEVICE
                    Case 4  'detect n-way
                        InsMsg.InstMsg.Cmd = PAGE_DETECT_NWAY
                    Case 5  'remove device
                        InsMsg.InstMsg.Cmd = PAGE_REMOVE_LINK
                        InsMsg.InstMsg.Command2 = 1
                    Case 6  'retension
                        InsMsg.InstMsg.Cmd = PAGE_REMOVE_LINK
                        InsMsg.InstMsg.Command2 = 0
                    Case 7  'replace device
                        InsMsg.InstMsg.Cmd = PAGE_REPLACE_DEVICE
                End Select
                SetHSDeviceValue(Hc, Dc, Dimlvl, False)
                ' The group number travels as hex text in Address and is parsed back with base 16
                ' here. ProcessGroupBroadcast runs before the message is queued.
                ProcessGroupBroadcast(Nothing, Convert.ToInt16(InsMsg.InstMsg.Address, 16), InsMsg.InstMsg.Cmd, InsMsg.InstMsg.Bright)
                'send the message to the transmit queue
                gTransmitMsgQueue.Enqueue(InsMsg)
            End If
        Catch ex As Exception
            gLogManager.ReportError("TransmitDeviceCommand", ex)
        End Try
    End Sub

    'Main transmitting thread.  Handles all message traffic between the server and the EL PLC and the reponse handling
    Sub TransmitMsgThread()
        Dim InsMsg As TransmitMsgType
        Dim sQueue As Queue = Queue.Synchronized(gTransmitMsgQueue)

        ' The Try wraps the whole loop, so an exception from TransmitMessage ends this thread.
        Try
            gLogManager.OutputHSLog("In TransmitMessageThread", LogType.LOG_TYPE_INFO)

            ' Messages go out one at a time in queue order. gShutdown is checked only once the
            ' queue is empty, so shutdown waits for queued messages. The 100 ms sleep bounds the
            ' delay before a new message is picked up.
            Do While Not gShutdown
                Do While (sQueue.Count > 0)
                    InsMsg = CType(sQueue.Dequeue(), TransmitMsgType)
                    TransmitMessage(InsMsg)
                Loop
                Thread.Sleep(100)
            Loop
        Catch ex As Exception
            gLogManager.ReportError("TransmitMsgThread", ex)
        Finally
            gLogManager.OutputHSLog("Exit TransmitMessageThread", LogType.LOG_TYPE_INFO)
        End Try
    End Sub


End Class
