' Maps Insteon device type codes to device capabilities and button/group layouts, reprograms
' remote link records when a stored group's participant list changes, and mirrors KeypadLinc
' button changes onto other buttons. GetMasterDeviceInformation is the single table that the small
' Get* lookups wrap, and the GroupButtonNumber layout it builds is what TranslateButtonNumToHCDC
' searches to find the house and unit codes that SyncExtraChannels then sets.
' UpdateRemoteGroupProgramming reads the old participant list from settings, saves the new one
' first, and then deletes, updates or creates link records by comparing the two lists. The event
' handler at the end requests external device registrations once loading is flagged and IO is
' initialized, then runs the poll.
Partial Public Class HSPI


    ''' <summary>
    ''' Participant strings are flat comma lists of triples "ID,level,ramp", so participant n starts
    ''' at element (n-1)*3. Each ID is expected to hold an eight-character device ID, one separator
    ''' character, and a hex group address from position 9 on. For example, "xxxxxxxx:1F" gives
    ''' device ID "xxxxxxxx" and address &amp;H1F = 31. Returns False on a corrupt stored record or
    ''' on any exception, and True otherwise.
    ''' </summary>
    Public Function UpdateRemoteGroupProgramming(ByVal GroupIndex As Integer, ByVal NumNewPartic As Integer, ByVal NewPartic As String, _
                                                 ByVal GroupName As String, ByVal Location As String) As Boolean
        Dim ID As String
        Dim ADDR(3) As Integer
        Dim NewParticP() As String
        Dim P As Integer
        Dim idx As Integer
        Dim GroupNum As Integer
        Dim ParticP() As String
        Dim NumOldPartic As Integer
        Dim OldParticList As String
        Dim TraceMsg As String

        Dim LeveL(3) As Integer
        Dim RamP(3) As Integer

        Try
            ' TraceMsg first serves as the settings section name, e.g. "Group 7"; Trim removes the
            ' leading space that Str puts before positive numbers. It is overwritten with log text
            ' inside the loops, so every settings read and write that uses it must come before
            ' them.
            TraceMsg = "Group " & Trim(Str(GroupIndex))
            OldParticList = GetStringSetting(TraceMsg, "Participants", "")
            NumOldPartic = GetIntSetting(TraceMsg, "NumParticipants", 0)
            GroupNum = GetIntSetting(TraceMsg, "GroupNum", 0)

            'Set Current Record to Old Participants
            ParticP = Split(OldParticList, ",")
            ' Each stored participant needs three list entries, or the indexing below would run
            ' past the array. With zero old participants and an empty list, Split returns one
            ' empty element, so the check is 1 < 0 and passes.
            If UBound(ParticP) + 1 < NumOldPartic * 3 Then
                gLogManager.OutputHSLog("Warning:  Could not update the group programming because the group record has been corrupted. Incorrect number of participant records error.", 1)
                Return False
            End If

            gLogManager.OutputHSLog("Changes to group" & Str(GroupNum) & "(Index" & Str(GroupIndex) & ") are being saved and programmed into the remote devices...", 3)

            ' The new list is written to settings before any device is programmed, so a failure
            ' later leaves the saved group ahead of the devices. With zero new participants the
            ' whole group is removed from the registry instead, and every old member then falls to
            ' the delete branch below.
            If NumNewPartic > 0 Then
                SaveStringSetting(TraceMsg, "GroupName", GroupName)
                SaveStringSetting(TraceMsg, "GroupLocation", Location)
                SaveIntSetting(TraceMsg, "NumParticipants", NumNewPartic)
                SaveStringSetting(TraceMsg, "Participants", NewPartic)
            Else
                DeleteInsteonGroupFromReg(GroupIndex)
            End If

            'Remove all links to the group that no longer exist
            For idx = 1 To NumOldPartic

                ' Loop one walks the old members: any member missing from the new list has its
                ' link deleted, and any member whose level or ramp changed is reprogrammed.
                ID = ParticP((idx - 1) * 3)

                LeveL(1) = Val(ParticP((idx - 1) * 3 + 1))
                RamP(1) = Val(ParticP((idx - 1) * 3 + 2))

                ' Presence is tested with a plain substring search on the raw new list, and P is
                ' the character offset where the ID text starts, not an element index.
                If NewPartic.Length > 0 Then
                    P = NewPartic.IndexOf(ID)
                Else
                    P = -1
                End If

                If P = -1 Then
                    TraceMsg = "Insteon ID " & ID & " is no longer participating in group" & Str(GroupNum) & " so the link record is being deleted..."
                    If gBkUpdate IsNot Nothing Then
                        gBkUpdate.SetPrimaryProgressMsg(TraceMsg)
                    End If
                    gLogManager.OutputHSLog(TraceMsg, 3)
                    ' Parse the hex address after the separator before ID is cut down to its first
                    ' eight characters, because the cut drops that suffix.
                    ADDR(1) = Convert.ToInt32(ID.Substring(9), 16)
                    'strip out the ':'
                    ID = ID.Substring(0, 8)
                    DeleteLinkByGroup(ID, GroupNum, ADDR(1))
                Else
                    ' Splitting from offset P with a limit of 3 yields ID, level and the rest of
                    ' the string. For example, "xxxxxxxx:01,80,20,yyyyyyyy:02,..." gives elements
                    ' "80" and "20,yyyyyyyy:02,...". Val reads only the leading number, so the
                    ' ramp becomes 20.
                    NewParticP = Split(NewPartic.Substring(P), ",", 3)
                    LeveL(2) = Val(NewParticP(1))
                    RamP(2) = Val(NewParticP(2))

                    ' Members that are unchanged produce no device traffic at all.
                    If (LeveL(1) <> LeveL(2)) Or (RamP(1) <> RamP(2)) Then
                        TraceMsg = "ID " & ID & " has new level or ramp properties for group" & Str(GroupNum) & " so the link record is being updated..."
                        If gBkUpdate IsNot Nothing Then
                            gBkUpdate.SetPrimaryProgressMsg(TraceMsg)
                        End If
                        gLogManager.OutputHSLog(TraceMsg, 3)
                        ADDR(1) = Convert.ToInt32(ID.Substring(9), 16)
                        'strip out the ':'
                        ID = ID.Substring(0, 8)
                        ' When GetDatabaseDeltaValue returns False, the device's link table is
                        ' fetched first, so ProgramRemoteLink works against a loaded table.
                        If Not GetDatabaseDeltaValue(ID, False) Then
                            GetLinkTableForDevice(ID, False)
                        End If
                        ' Writes the link on the remote device with the interface's own ID as the
                        ' other end, using the new level and ramp and the parsed group address.
                        ProgramRemoteLink(ID, gInterfaceInsteonID, GroupNum, LeveL(2), RamP(2), True, ADDR(1))
                    End If

                End If

            Next

            'Add to remote new participants
            If NewPartic.Length > 0 Then
                ' ParticP is reused for the new list. Loop two only creates links for IDs not
                ' found in the old list, because members that already existed were handled in loop
                ' one.
                ParticP = Split(NewPartic, ",")
                For idx = 1 To NumNewPartic

                    ID = ParticP((idx - 1) * 3)

                    LeveL(1) = Val(ParticP((idx - 1) * 3 + 1))
                    RamP(1) = Val(ParticP((idx - 1) * 3 + 2))

                    ' Substring search against the raw old list, the same way loop one searches
                    ' the new list.
                    P = OldParticList.IndexOf(ID)

                    If P = -1 Then
                        'Program new group membership into remote node
                        TraceMsg = "ID " & ID & " has been added to group" & Str(GroupNum) & " so the link record is being created..."
                        If gBkUpdate IsNot Nothing Then
                            gBkUpdate.SetPrimaryProgressMsg(TraceMsg)
                        End If
                        ADDR(1) = Convert.ToInt32(ID.Substring(9), 16)
                        ID = ID.Substring(0, 8)

                        gLogManager.OutputHSLog(TraceMsg, 3)
                        If Not GetDatabaseDeltaValue(ID, False) Then
                            GetLinkTableForDevice(ID, False)
                        End If
                        ' Two records are written for a newly added member: one on the interface
                        ' for the group, and one on the remote device pointing back at the
                        ' interface.
                        Interface_AddRecord(ID, GroupNum, False)
                        ProgramRemoteLink(ID, gInterfaceInsteonID, GroupNum, LeveL(1), RamP(1), True, ADDR(1))
                    End If

                Next
            End If

        Catch ex As Exception
            ' The error is reported under the name "ProgramNewRemoteGroup". The Finally block
            ' still runs after this Return, so on an exception CreateDevices(False) runs twice.
            gLogManager.ReportError("ProgramNewRemoteGroup", ex)
            CreateDevices(False)
            Return False

        Finally
            ' Runs on every exit path, including the early Return False for a corrupt record.
            CreateDevices(False)
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Converts a physical button number into the house and unit codes stored for the device's
    ''' matching group. It scans groups 1..NumGroups for a GroupButtonNumber equal to ButtonNum, and
    ''' if several groups match, the last one wins. For example, on a 6-button KeypadLinc, button 8
    ''' maps to group 6. If no group matches, Hc and Dc come back empty and a warning is logged.
    ''' </summary>
    Public Sub TranslateButtonNumToHCDC(ByVal DeviceIndex As Integer, ByVal ButtonNum As Integer, ByRef Hc As String, ByRef Dc As String)
        Dim I As Integer
        Dim UseIndex As Integer = -1

        For I = 1 To gDevice(DeviceIndex).DevClass.NumGroups
            If gDevice(DeviceIndex).DevClass.GroupButtonNumber(I) = ButtonNum Then
                'found it
                UseIndex = I
            End If
        Next

        ' UseIndex is a group index, not a button number, and it indexes the device's HouseCode
        ' and UnitCode arrays.
        If UseIndex > -1 Then
            Hc = gDevice(DeviceIndex).HouseCode(UseIndex)
            Dc = gDevice(DeviceIndex).UnitCode(UseIndex).ToString()
        Else
            gLogManager.OutputHSLog("Warning: Could not locate a HC DC for specified button index (" & ButtonNum.ToString() & " on device " & _
                                     gDevice(DeviceIndex).InsteonAddress, 1)
            Hc = ""
            Dc = ""
            Return
        End If


    End Sub

    ''' <summary>
    ''' Propagates a KeypadLinc button change to related buttons by setting their status to 100 (on)
    ''' or 0 (off). The NoChannelSync setting, read per device from section "Device N", turns the
    ''' whole sync off. Two independent rules run: the 6-button load/Off pairing, and the per-button
    ''' On/Off LED masks when the source button is a sync target. Exceptions are logged and
    ''' swallowed.
    ''' </summary>
    Public Sub SyncExtraChannels(ByVal DeviceIndex As Integer, ByVal ButtonNum As Integer, ByVal WentOn As Boolean, ByVal SrcIsSyncTarget As Boolean)
        Dim Dc As String = ""
        Dim Hc As String = ""
        Dim I As Integer
        Dim OnMask As Integer
        Dim OffMask As Integer
        Dim DeviceAddress As String = ""
        Dim NoSyncStr As Boolean = False

        Try

            ' First see if this is a KeypadLinc
            If Not gDevice(DeviceIndex).DevClass.IsKeypadLincType Then Return

            ' Lookup the device address string
            DeviceAddress = "Device " & Trim(Str(DeviceIndex))

            NoSyncStr = GetBoolSetting(DeviceAddress, "NoChannelSync", False)
            If NoSyncStr Then
                gLogManager.OutputHSLog("Not syncing KPL because of NoSync user option for " & gDevice(DeviceIndex).InsteonAddress & " src index " & ButtonNum.ToString() & ", SrcIsSyncTarget=" & SrcIsSyncTarget.ToString(), 3)
                Return
            End If

            gLogManager.OutputHSLog("Checking for keypadlinc button sync on device " & gDevice(DeviceIndex).InsteonAddress & " src index " & ButtonNum.ToString() & ", SrcIsSyncTarget=" & SrcIsSyncTarget.ToString() & "...", 3)


            ' Do a special sync in the case of a 6-button KPL
            If (ButtonNum = 1) AndAlso (gDevice(DeviceIndex).DevClass.NumGroups = 6) Then
                If WentOn = True Then
                    gLogManager.OutputHSLog("--KPL Load Sync, Need to turn button 8 OFF because load went ON", 3)
                    Call TranslateButtonNumToHCDC(DeviceIndex, 8, Hc, Dc)
                    ' Hc and Dc may be empty here if button 8 has no group on this device. They
                    ' are passed on without being checked.
                    SetHSDeviceStatusAndValue(Hc, Dc, 0, False)
                Else
                    gLogManager.OutputHSLog("--KPL Load Sync, Need to turn button 8 ON because load went OFF", 3)
                    Call TranslateButtonNumToHCDC(DeviceIndex, 8, Hc, Dc)
                    SetHSDeviceStatusAndValue(Hc, Dc, 100, False)
                End If
            End If

            ' Now do a linkage between different buttons on a KPL
            If SrcIsSyncTarget Then
                ' The mask is read per source button, e.g. "OnLEDMask3", with a default of "0".
                ' Bit I-1 selects button I, so a mask of 6 (bits 1 and 2) makes buttons 2 and 3
                ' follow the source button both on and off.
                OnMask = QueryDeviceSpecialValue(DeviceIndex, "OnLEDMask" & ButtonNum.ToString(), "0")
                For I = 1 To 8
                    If (OnMask And (1 << (I - 1))) > 0 Then
                        If WentOn Then
                            gLogManager.OutputHSLog("--KPL button Sync, Need to turn button " & I.ToString() & " ON because button " & ButtonNum.ToString() & " went ON", 3)
                            Call TranslateButtonNumToHCDC(DeviceIndex, I, Hc, Dc)
                            SetHSDeviceStatusAndValue(Hc, Dc, 100, False)
                        Else
                            gLogManager.OutputHSLog("--KPL button Sync, Need to turn button " & I.ToString() & " OFF because button " & ButtonNum.ToString() & " went OFF", 3)
                            Call TranslateButtonNumToHCDC(DeviceIndex, I, Hc, Dc)
                            SetHSDeviceStatusAndValue(Hc, Dc, 0, False)
                        End If
                    End If
                Next

                ' Buttons in the Off mask react only when the source goes on, and are then turned
                ' off. For example, mask 8 turns button 4 off. When the source goes off, these
                ' buttons are left alone.
                OffMask = QueryDeviceSpecialValue(DeviceIndex, "OffLEDMask" & ButtonNum.ToString(), "0")
                For I = 1 To 8
                    If (OffMask And (1 << (I - 1))) > 0 Then
                        If WentOn Then
                            gLogManager.OutputHSLog("-- KPL button Sync, Need to turn button " & I.ToString() & " OFF because button " & ButtonNum.ToString() & " went ON", 3)
                            Call TranslateButtonNumToHCDC(DeviceIndex, I, Hc, Dc)
                            SetHSDeviceStatusAndValue(Hc, Dc, 0, False)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            gLogManager.ReportError("SyncExtraChannels", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Central table from a device type code to its capabilities, description and group layout.
    ''' GroupName and GroupButtonNumber are used from index 1. SpecialValue matters only for
    ''' KeypadLinc types, where it picks the 6- or 8-button layout. Any exception is logged, and R
    ''' is returned with whatever had been set up to that point.
    ''' </summary>
    Public Function GetMasterDeviceInformation(ByVal TypeNum As String, Optional ByVal SpecialValue As String = "0000") As InsteonDeviceClass
        Dim GroupIndex As Integer

        Dim R As InsteonDeviceClass

        Try

            ' Initialize runs before any field is assigned, so fields that a case leaves unset
            ' keep the values it gives them.
            R.Initialize()

            R.DeviceTypeNum = TypeNum
            R.IsKeypadLincType = False
            ' Determine if this device can control or be controlled

            Select Case TypeNum

                ' KeypadLinc codes share one capability set. The inner Select only varies the
                ' description, and any code not named there is described as a V2 Dimmer.
                Case "0109", "010C", "0105", "010A", "020F"

                    R.IsKeypadLincType = True
                    R.CanControl = True
                    R.CanDim = True
                    R.HasLocalControl = True
                    Select Case TypeNum
                        Case "0105"
                            R.DeviceDescription = "Keypadlinc Dimmer Countdown Timer"
                        Case "020F"
                            R.DeviceDescription = "KeypadLinc V2 Relay"
                        Case Else
                            R.DeviceDescription = "KeypadLinc V2 Dimmer"
                    End Select

                    ' In here we need to make a determination of 6 or 8 button keypadlinc
                    If SpecialValue = "" Then SpecialValue = "0"
                    ' SpecialValue is parsed as hex, and bit &H2 selects the 8-button layout. For
                    ' example, "0002" gives 2, which is 8 buttons; "0000", which the other Get*
                    ' helpers pass, gives 0, which is 6 buttons. An empty string was replaced with
                    ' "0" above because it cannot be parsed.
                    If (Convert.ToInt16(SpecialValue, 16) And &H2) = 2 Then
                        R.NumGroups = 8
                        R.GroupName(1) = "Button A/Load"
                        R.GroupName(2) = "Button B"
                        R.GroupName(3) = "Button C"
                        R.GroupName(4) = "Button D"
                        R.GroupName(5) = "Button E"
                        R.GroupName(6) = "Button F"
                        R.GroupName(7) = "Button G"
                        R.GroupName(8) = "Button H"
                        For GroupIndex = 1 To 8
                            R.GroupButtonNumber(GroupIndex) = GroupIndex
                        Next
                    Else
                        R.NumGroups = 6
                        R.GroupName(1) = "Button On/Load"
                        R.GroupName(2) = "Button A"
                        R.GroupName(3) = "Button B"
                        R.GroupName(4) = "Button C"
                        R.GroupName(5) = "Button D"
                        R.GroupName(6) = "Button Off"
                        ' The six groups map onto physical positions 1,3,4,5,6,8, so no group has
                        ' button number 2 or 7. SyncExtraChannels depends on this mapping when it
                        ' drives button 8 as the Off button.
                        R.GroupButtonNumber(1) = 1
                        R.GroupButtonNumber(2) = 3
                        R.GroupButtonNumber(3) = 4
                        R.GroupButtonNumber(4) = 5
                        R.GroupButtonNumber(5) = 6
                        R.GroupButtonNumber(6) = 8
                    End If

                ' ControLinc, RemoteLinc and ICON ControLinc only send commands, so CanControl and
                ' CanDim are False while their buttons still get groups numbered 1..N.
                Case "0004"

                    R.NumGroups = 5
                    R.CanControl = False
                    R.CanDim = False
                    R.HasLocalControl = True
                    R.DeviceDescription = "ControLinc V2"
                    R.GroupName(1) = "Button 1"
                    R.GroupName(2) = "Button 2"
                    R.GroupName(3) = "Button 3"
                    R.GroupName(4) = "Button 4"
                    R.GroupName(5) = "Button 5"
                    For GroupIndex = 1 To 5
                        R.GroupButtonNumber(GroupIndex) = GroupIndex
                    Next

                Case "0005"

                    R.NumGroups = 6
                    R.CanControl = False
                    R.CanDim = False
                    R.HasLocalControl = True
                    R.DeviceDescription = "RemoteLinc"
                    R.GroupName(1) = "Button 1"
                    R.GroupName(2) = "Button 2"
                    R.GroupName(3) = "Button 3"
                    R.GroupName(4) = "Button 4"
                    R.GroupName(5) = "Button 5"
                    R.GroupName(6) = "Button 6"
                    For GroupIndex = 1 To 6
                        R.GroupButtonNumber(GroupIndex) = GroupIndex
                    Next

                Case "0006"

                    R.NumGroups = 5
                    R.CanControl = False
                    R.CanDim = False
                    R.HasLocalControl = True
                    R.DeviceDescription = "ICON ControLinc V2"
                    R.GroupName(1) = "Button 1"
                    R.GroupName(2) = "Button 2"
                    R.GroupName(3) = "Button 3"
                    R.GroupName(4) = "Button 4"
                    R.GroupName(5) = "Button 5"
                    For GroupIndex = 1 To 5
                        R.GroupButtonNumber(GroupIndex) = GroupIndex
                    Next

                Case "0003"

                    ' NumGroups is 0 here, so TranslateButtonNumToHCDC, which loops 1 to
                    ' NumGroups, never reaches the GroupButtonNumber(1) that is set below.
                    R.NumGroups = 0
                    R.CanControl = False
                    R.CanDim = False
                    R.HasLocalControl = False
                    R.DeviceDescription = "SignaLinc RF"
                    R.GroupButtonNumber(1) = 1

                Case "0100"

                    ' Single-load devices all use one group on button 1. In these cases CanDim
                    ' separates dimmers from relays, and HasLocalControl marks devices with a
                    ' local switch.
                    R.NumGroups = 1
                    R.CanControl = True
                    R.CanDim = True
                    R.HasLocalControl = False
                    R.DeviceDescription = "LampLinc V2 3-Pin"
                    R.GroupName(1) = "Outlet"
                    R.GroupButtonNumber(1) = 1
                Case "0101"
                    R.NumGroups = 1
                    R.CanControl = True
                    R.CanDim = True
                    R.HasLocalControl = True
                    R.DeviceDescription = "SwitchLinc V2 600W Dimmer"
                    R.GroupName(1) = "Switch/Load"
                    R.GroupButtonNumber(1) = 1
                Case "0102"
                    R.NumGroups = 1
                    R.CanControl = True
                    R.CanDim = True
                    R.HasLocalControl = False
                    R.DeviceDescription = "In-LineLinc Dimmer"
                    R.GroupName(1) = "Switch/Load"
                    R.GroupButtonNumber(1) = 1
                Case "0103"
                    R.NumGroups = 1
                    R.CanControl = True
                    R.CanDim = True
                    R.HasLocalControl = True
                    R.DeviceDescription = "ICON SwitchLinc Dimmer"
                    R.GroupName(1) = "Outlet"
                    R.GroupButtonNumber(1) = 1
                Case "0104"
                    R.NumGroups = 1
                    R.CanControl = True
                    R.CanDim = True
                    R.HasLocalControl = True
                    R.DeviceDescription = "SwitchLinc V2 1000w Dimmer"
                    R.GroupName(1) = "Switch/Load"
                    R.GroupButtonNumber(1) = 1
                Case "0106"
                    R.NumGroups = 1
                    R.CanControl = True
                    R.CanDim = True
                    R.HasLocalControl = False
                    R.DeviceDescription = "LampLinc V2 2-Pin"
                    R.GroupName(1) = "Outlet"
                    R.GroupButtonNumber(1) = 1
                Case "0107"
                    R.NumGroups = 1
                    R.CanControl = True
                    R.CanDim = True
                    R.HasLocalControl = False
                    R.DeviceDescription = "ICON Lamp Dimmer"
                    R.GroupName(1) = "Outlet"
                    R.GroupButtonNumber(1) = 1
                Case "010D"
                    R.NumGroups = 1
                    R.CanControl = True
                    R.CanDim = True
                    R.HasLocalControl = False
                    R.DeviceDescription = "SocketLinc"
                    R.GroupName(1) = "Lightbulb"
                    R.GroupButtonNumber(1) = 1
                Case "0113"
                    R.NumGroups = 1
                    R.CanControl = True
                    R.CanDim = True
                    R.HasLocalControl = True
                    R.DeviceDescription = "ICON Switchlinc Dimmer"
                    R.GroupName(1) = "Switch/Load"
                    R.GroupButtonNumber(1) = 1
                Case "0115"
                    R.NumGroups = 1
                    R.CanControl = True
                    R.CanDim = True
                    R.HasLocalControl = True
                    R.DeviceDescription = "SwitchLinc V2 Companion (SF)"
                    R.GroupName(1) = "Switch/Load"
                    R.GroupButtonNumber(1) = 1
                Case "0117"
                    R.NumGroups = 1
                    R.CanControl = True
                    R.CanDim = True
                    R.HasLocalControl = True
                    R.DeviceDescription = "ToggleLinc V2 600w Dimmer"
                    R.GroupName(1) = "Switch/Load"
                    R.GroupButtonNumber(1) = 1
                Case "0118"
                    R.NumGroups = 1
                    R.CanControl = True
                    R.CanDim = True
                    R.HasLocalControl = True
                    R.DeviceDescription = "ICON SL Dimmer Inline Companion"
                    R.GroupName(1) = "Switch/Load"
                    R.GroupButtonNumber(1) = 1
                Case "0208"
                    R.NumGroups = 1
                    R.CanControl = True
                    R.CanDim = False
                    R.HasLocalControl = False
                    R.DeviceDescription = "OutletLinc"
                    R.GroupName(1) = "Outlet"
                    R.GroupButtonNumber(1) = 1
                Case "0209"
                    R.NumGroups = 1
                    R.CanControl = True
                    R.CanDim = False
                    R.HasLocalControl = False
                    R.DeviceDescription = "ApplianceLinc"
                    R.GroupName(1) = "Outlet"
                    R.GroupButtonNumber(1) = 1
                Case "020A"
                    R.NumGroups = 1
                    R.CanControl = True
                    R.CanDim = False
                    R.HasLocalControl = True
                    R.DeviceDescription = "SwitchLinc V2 Relay"
                    R.GroupName(1) = "Switch/Load"
                    R.GroupButtonNumber(1) = 1
                Case "020B"
                    R.NumGroups = 1
                    R.CanControl = True
                    R.CanDim = False
                    R.HasLocalControl = True
                    R.DeviceDescription = "ICON SwitchLinc Relay"
                    R.GroupName(1) = "Switch/Load"
                    R.GroupButtonNumber(1) = 1
                Case "020C"
                    R.NumGroups = 1
                    R.CanControl = True
                    R.CanDim = False
                    R.HasLocalControl = False
                    R.DeviceDescription = "ICON ApplianceLinc"
                    R.GroupName(1) = "Outlet"
                    R.GroupButtonNumber(1) = 1
                Case "020D"
                    R.NumGroups = 1
                    R.CanControl = True
                    R.CanDim = False
                    R.HasLocalControl = True
                    R.DeviceDescription = "ToggleLinc V2 Relay"
                    R.GroupName(1) = "Switch/Load"
                    R.GroupButtonNumber(1) = 1
                Case "020E"
                    R.NumGroups = 1
                    R.CanControl = True
                    R.CanDim = False
                    R.HasLocalControl = True
                    R.DeviceDescription = "SwitchLinc Relay Timer"
                    R.GroupName(1) = "Switch/Load"
                    R.GroupButtonNumber(1) = 1
                Case "0210"
                    R.NumGroups = 1
                    R.CanControl = True
                    R.CanDim = False
                    R.HasLocalControl = False
                    R.DeviceDescription = "In-LineLinc Relay"
                    ' No GroupName(1) is assigned for this type, so it keeps the value left by
                    ' Initialize.
                    R.GroupButtonNumber(1) = 1
                Case "0301"
                    ' The PowerLinc interface types have no groups or buttons and are neither
                    ' controllable nor dimmable.
                    R.NumGroups = 0
                    R.CanControl = False
                    R.CanDim = False
                    R.HasLocalControl = False
                    R.DeviceDescription = "PowerLinc Serial"
                Case "0302"
                    R.NumGroups = 0
                    R.CanControl = False
                    R.CanDim = False
                    R.HasLocalControl = False
                    R.DeviceDescription = "PowerLinc USB"
                Case "0303"
                    R.NumGroups = 0
                    R.CanControl = False
                    R.CanDim = False
                    R.HasLocalControl = False
                    R.DeviceDescription = "ICON PowerLinc Serial"
                Case "0304"
                    R.NumGroups = 0
                    R.CanControl = False
                    R.CanDim = False
                    R.HasLocalControl = False
                    R.DeviceDescription = "ICON PowerLinc USB"
                Case "0305"
                    R.NumGroups = 0
                    R.CanControl = False
                    R.CanDim = False
                    R.HasLocalControl = False
                    R.DeviceDescription = "PowerLinc Modem Serial"
                Case "1200"
                    R.NumGroups = 1
                    R.CanControl = True
                    R.CanDim = False
                    R.HasLocalControl = True
                    R.DeviceDescription = "Broan SwitchLinc Relay"
                    R.GroupName(1) = "Switch/Load"
                    R.GroupButtonNumber(1) = 1

                ' Unrecognized codes are treated as a controllable, dimmable single-group device,
                ' so they remain usable. Only a level-3 log warning marks them.
                Case Else
                    ' Unknown device
                    R.NumGroups = 1
                    R.CanControl = True
                    R.CanDim = True
                    R.HasLocalControl = True
                    R.DeviceDescription = "Unknown Device Type " & TypeNum.ToString()
                    R.GroupName(1) = "Unknown"
                    R.GroupButtonNumber(1) = 1
                    gLogManager.OutputHSLog("Warning: An unknown Insteon device of type " & TypeNum.ToString() & " was added to the system.", 3)

            End Select

        Catch ex As Exception
            gLogManager.OutputHSLog("Error in GetMasterDeviceInformation: " & ex.ToString(), 3)
        End Try

        Return R

    End Function


    Public Function GetInsteonDeviceInfoGroupName(ByVal TypeNum As String, ByVal FPTypeValue As String, ByVal Idx As Integer) As String
        Dim R As InsteonDeviceClass

        ' The caller's layout value selects the 6- or 8-button names for keypad types here.
        R = GetMasterDeviceInformation(TypeNum, FPTypeValue)

        ' Idx is not range-checked here. A value outside the GroupName array throws to the caller,
        ' because no handler exists in this function.
        Return R.GroupName(Idx)

    End Function

    Public Function GetInsteonDeviceIsDimmable(ByVal TypeNum As String) As Boolean
        Dim R As InsteonDeviceClass

        ' "0000" resolves KeypadLinc types to the 6-button layout, which has no effect on CanDim.
        R = GetMasterDeviceInformation(TypeNum, "0000")

        Return R.CanDim

    End Function

    Public Function GetInsteonDeviceInfo(ByVal TypeNum As String, ByRef CanControl As Boolean, ByRef CanDim As Boolean, Optional ByRef IsKPLType As Boolean = False) As String
        Dim R As InsteonDeviceClass

        ' The layout value does not affect CanControl, CanDim, IsKeypadLincType or the
        ' description, so the fixed "0000" is sufficient.
        R = GetMasterDeviceInformation(TypeNum, "0000")

        CanControl = R.CanControl
        CanDim = R.CanDim
        IsKPLType = R.IsKeypadLincType
        Return R.DeviceDescription

    End Function

    Public Function GetInsteonDeviceName(ByVal TypeNum As String) As String
        Dim R As InsteonDeviceClass

        R = GetMasterDeviceInformation(TypeNum, "0000")

        Return R.DeviceDescription

    End Function

    Public Function GetInsteonDeviceNumGroups(ByVal TypeNum As String, ByVal FPTypeValue As String) As Integer
        Dim R As InsteonDeviceClass

        ' The layout value matters here: a KeypadLinc code returns 8 when bit &H2 of FPTypeValue
        ' is set, and 6 otherwise.
        R = GetMasterDeviceInformation(TypeNum, FPTypeValue)

        Return R.NumGroups

    End Function

    Private Sub OnScheduledScheduledPollDevices(ByVal source As Object, ByVal e As System.EventArgs)
        Try

            ' External device registration is requested only when a reload is flagged, IO is
            ' initialized, and the host has finished starting. The flag is cleared and the count
            ' reset before the request, so the reload runs once per flag, and registrations are
            ' counted again from zero.
            If gExtDevicesNeedLoading = True And gIOInitialized = True AndAlso hs.AppStarting = False Then
                gExtDevicesNeedLoading = False
                gNumExtDevices = 0
                RequestExtDeviceRegistrations()
            End If

            ' The poll runs on every call, whether or not registrations were requested.
            ScheduledPollDevices()

        Catch ex As Exception
            ' Exceptions are logged and not rethrown, so a failure in one call does not stop later
            ' calls from running.
            gLogManager.ReportError("OnScheduledScheduledPollDevices", ex)
        End Try
    End Sub

End Class
