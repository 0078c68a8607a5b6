' Keeps in-memory tables of Insteon devices and groups in step with a settings store whose
' sections are named "Device N" and "Group N". The two loaders read those sections into gDevice
' and gGroup, the delete routines shift later sections down one slot and blank the last one, and
' the Find functions search the loaded arrays from index 1 upward. The delete routines change only
' the settings store, so the arrays reflect a delete once the matching loader runs again.
' gLinkAddressAllocated is shared: the device loader marks addresses with 1 and the group loader
' marks them with 2, and each loader clears only its own marks first.
Option Strict Off
Option Explicit On

Imports System.Math

Imports System.IO
Imports System.IO.Ports


Partial Public Class HSPI

    'This section contains global definitions


    'Purpose      : Load the Insteon Device information tables from the ini file
    'Inputs       : Nothing
    Public Function LoadInsteonDeviceTable() As Boolean
        Dim i, r As Integer
        Dim tempstr As String
        Dim skey As String
        Dim l() As String
        Dim strTmp As String
        Dim j As Integer

        Try
            ' Only slots marked 1 (device group link addresses) are released, so marks of 2 left
            ' by LoadInsteonGroupTable survive a device reload.
            For i = 1 To 254
                If gLinkAddressAllocated(i) = 1 Then
                    gLinkAddressAllocated(i) = 0
                End If
            Next

            ' CInt on a non-numeric value throws, and the Catch then ends the load with
            ' gNumDevices unchanged; a negative count is clamped to 0 so the loop below does
            ' nothing.
            j = CInt(util.GetStringSetting("Config", "NumDevices", "0"))
            If j < 0 Then j = 0
            util.gLogManager.OutputHSLog("(Re)Loading" & Str(j) & " Insteon device information tables...", 2)
            ' The count is set before any entry is filled, so an exception partway through leaves
            ' it covering slots that were not read in this pass.
            gNumDevices = j
            For r = 1 To gNumDevices

                'Determine section header name....
                skey = "Device " & Trim(Str(r))

                ' Section keys come from Trim(Str(r)), because Str puts a leading space before
                ' positive numbers: r = 3 gives "Device 3". The address is stored trimmed and
                ' upper-cased.
                gDevice(r).InsteonAddress = UCase(Trim(util.GetStringSetting(skey, "DeviceID", "")))
                gDevice(r).Type = util.GetStringSetting(skey, "DeviceType", "")
                ' The device class depends on both the type string and the FPType value queried
                ' for this index, which defaults to "0".
                gDevice(r).DevClass = GetMasterDeviceInformation(gDevice(r).Type, QueryDeviceSpecialValue(r, "FPType", "0"))
                gDevice(r).FirmwareVer = util.GetStringSetting(skey, "FirmwareVer", "")
                gDevice(r).PollingInterval = util.GetIntSetting(skey, "PollingInterval", 0)
                ' LastHeard is reset to load time; it is not read back from the stored LastContact
                ' value.
                gDevice(r).LastHeard = Now()
                ' A missing DatabaseDelta loads as -1.
                gDevice(r).DatabaseDelta = util.GetIntSetting(skey, "DatabaseDelta", -1)
                gDevice(r).NumLinks = util.GetIntSetting(skey, "NumLinks", 0)
                ' Link keys keep Str's leading space, so link 1 is read from "Link 1". That is the
                ' same key DeleteInsteonDeviceFromReg writes "EOL" into.
                For i = 1 To gDevice(r).NumLinks
                    tempstr = util.GetStringSetting(skey, "Link" & Str(i), "")
                    ' A link line is space-separated: flags, group, three address bytes, three
                    ' data bytes, and an optional internal index. For example, "A2 01 1A 2B 3C FF
                    ' 1F 00 5" gives Flags 162, GroupNum 1, DeviceID "1A.2B.3C", Data1 255, Data2
                    ' 31, Data3 0 and InternalIndex 5.
                    l = Split(tempstr, " ")
                    ' Eight fields (UBound 7) are the minimum. An empty or "EOL" line splits into
                    ' one element and takes the placeholder branch instead.
                    If UBound(l) >= 7 Then
                        ' Fields other than the address bytes are parsed as hex, and a non-hex
                        ' field throws, which ends the whole device load through the Catch. The
                        ' address bytes are joined with dots unparsed.
                        gDevice(r).Links(i).Flags = Convert.ToInt32(l(0), 16)
                        gDevice(r).Links(i).GroupNum = Convert.ToInt32(l(1), 16)
                        gDevice(r).Links(i).DeviceID = l(2) + "." + l(3) + "." + l(4)
                        gDevice(r).Links(i).Data1 = Convert.ToInt32(l(5), 16)
                        gDevice(r).Links(i).Data2 = Convert.ToInt32(l(6), 16)
                        gDevice(r).Links(i).Data3 = Convert.ToInt32(l(7), 16)
                        If UBound(l) > 7 Then
                            ' The optional ninth field is parsed as decimal, not hex.
                            gDevice(r).Links(i).InternalIndex = Convert.ToInt32(l(8))
                        Else
                            gDevice(r).Links(i).InternalIndex = -1
                        End If
                    Else
                        util.gLogManager.OutputHSLog("Bad link table entry #" & Str(i) & " for device index" & Str(r) & " ID:" & gDevice(r).InsteonAddress, 3)
                        ' The slot is still filled so that links 1 to NumLinks stay contiguous:
                        ' zero flags and data, group 1, address 00.00.00, and no internal index.
                        gDevice(r).Links(i).Flags = 0
                        gDevice(r).Links(i).GroupNum = 1
                        gDevice(r).Links(i).DeviceID = "00.00.00"
                        gDevice(r).Links(i).Data1 = 0
                        gDevice(r).Links(i).Data2 = 0
                        gDevice(r).Links(i).Data3 = 0
                        gDevice(r).Links(i).InternalIndex = -1
                    End If
                Next

                ' Only devices with more than one group that can also act as controllers read
                ' per-group link addresses.
                If gDevice(r).DevClass.NumGroups > 1 And gDevice(r).DevClass.CanControl Then
                    For i = 1 To gDevice(r).DevClass.NumGroups
                        ' The key is "GroupLinkAddress 1", "GroupLinkAddress 2" and so on. A
                        ' missing key defaults to "-1", which triggers the warning and is not
                        ' marked.
                        gDevice(r).DevClass.GroupLinkAddresses(i) = CInt(util.GetStringSetting(skey, "GroupLinkAddress" & Str(i), "-1"))
                        If gDevice(r).DevClass.GroupLinkAddresses(i) = -1 Then
                            strTmp = "WARNING: The GroupLinkAddress INI section for device" & Str(r) & "(" & gDevice(r).InsteonAddress & ") is corrupted.  Please delete and re-add your device!"
                            util.gLogManager.OutputHSLog(strTmp, 1)
                        Else
                            ' The stored value is used directly as an index into
                            ' gLinkAddressAllocated, and 1 marks it as held by a device group.
                            gLinkAddressAllocated(gDevice(r).DevClass.GroupLinkAddresses(i)) = 1
                        End If
                    Next
                End If
            Next r

        Catch ex As Exception
            util.gLogManager.ReportError("LoadInsteonDeviceTable", ex)
        End Try
    End Function

    'Purpose      : Load the Insteon Group from the registry section
    'Inputs       : Nothing
    Public Function LoadInsteonGroupTable() As Boolean
        Dim r As Integer
        Dim skey As String
        Dim l() As String
        Dim numEntries As Integer
        Dim j As Integer

        Try
            ' Only marks of 2 (group numbers) are released; device marks from
            ' LoadInsteonDeviceTable are kept.
            For r = 1 To 254
                If gLinkAddressAllocated(r) = 2 Then gLinkAddressAllocated(r) = 0
            Next

            ' A missing or negative NumGroups leaves the loop below empty, but the report-page
            ' group is still appended.
            j = util.GetIntSetting("Config", "NumGroups", 0)
            util.gLogManager.OutputHSLog("(Re)Loading" & Str(j) & " Insteon group information tables...", 2)
            gNumGroups = j
            For r = 1 To gNumGroups

                'Determine section header name....
                skey = "Group " & Trim(Str(r))
                ' Missing GroupNum and NumParticipants load as -1.
                gGroup(r).GroupNum = util.GetIntSetting(skey, "GroupNum", -1)
                gGroup(r).NumParticipants = util.GetIntSetting(skey, "NumParticipants", -1)
                gGroup(r).Participants = util.GetStringSetting(skey, "Participants", "")
                ' Every group loaded here starts with UnitCode -1. FindGroupNumFromHCDC and
                ' FindGroupIndexFromHCDC compare against this value.
                gGroup(r).UnitCode = -1
                ' The format upgrade runs before the participant count is checked, so the split
                ' below sees the converted list.
                CheckForGroupUpgrade(r)

                ' GroupNum is used directly as the gLinkAddressAllocated index, with 2 marking it
                ' as a group.
                gLinkAddressAllocated(gGroup(r).GroupNum) = 2

                l = Split(gGroup(r).Participants, ",")
                ' Participants are stored as triplets, so the count is elements / 3, assigned with
                ' rounding to an Integer. For example, 6 elements give 2, 7 give 2, 8 give 3, and
                ' an empty string (one element) gives 0.
                numEntries = (UBound(l) + 1) / 3
                ' A mismatch is fixed both in memory and in the stored NumParticipants.
                If numEntries <> gGroup(r).NumParticipants Then
                    util.gLogManager.OutputHSLog("NumParticipants for group index" & Str(r) & " is corrupt.  Updating count (was " & gGroup(r).NumParticipants & ") to match actual listed number of participants of " & numEntries & "...", 3)
                    gGroup(r).NumParticipants = numEntries
                    util.SaveIntSetting(skey, "NumParticipants", gGroup(r).NumParticipants)
                End If
            Next r
            ' add a special group that does nothing but hold the reporting page
            gNumGroups += 1
            ' This extra entry exists only in memory, so after loading, gNumGroups is one more
            ' than the stored NumGroups, and the group lookups below also scan it. It is not
            ' appended if an exception ended the loop.
            gGroup(gNumGroups).GroupNum = PAGE_REPORT_INFO
            gGroup(gNumGroups).NumParticipants = -1
        Catch ex As Exception
            util.gLogManager.ReportError("LoadInsteonGroupTable", ex)
        End Try
    End Function


    ''' <summary>
    ''' Converts a participant list whose triplets start with a bare 8-character address into the
    ''' channel form by appending ":1" to each address, then saves it. For example, "11.22.33,FF,01"
    ''' becomes "11.22.33:1,FF,01". Only the first element is checked to detect the old form, and
    ''' the loop reads NumParticipants × 3 elements using the stored count.
    ''' </summary>
    Public Sub CheckForGroupUpgrade(ByVal GrpNum As Integer)
        Dim r As Integer
        Dim l() As String
        Dim skey As String


        Try

            ' Nothing is converted for groups with no participants or an empty list.
            If gGroup(GrpNum).NumParticipants < 1 Then Exit Sub
            If Len(gGroup(GrpNum).Participants) < 1 Then Exit Sub
            l = Split(gGroup(GrpNum).Participants, ",")
            ' An address with a channel suffix such as "11.22.33:1" is longer than 8 characters,
            ' which marks the list as already converted.
            If Len(l(0)) > 8 Then Exit Sub ' already in channel format

            util.gLogManager.OutputHSLog("Upgrading group index" & Str(GrpNum) & " to new channel format...", 3)


            util.gLogManager.OutputHSLog("-Before:" & gGroup(GrpNum).Participants, 3)
            ' The list is rebuilt from the split copy in l, so clearing the field here loses
            ' nothing.
            gGroup(GrpNum).Participants = ""
            For r = 0 To gGroup(GrpNum).NumParticipants - 1
                If Len(gGroup(GrpNum).Participants) > 0 Then gGroup(GrpNum).Participants = gGroup(GrpNum).Participants + ","
                gGroup(GrpNum).Participants = gGroup(GrpNum).Participants + l(r * 3) + ":1"
                gGroup(GrpNum).Participants = gGroup(GrpNum).Participants + "," + l(r * 3 + 1)
                gGroup(GrpNum).Participants = gGroup(GrpNum).Participants + "," + l(r * 3 + 2)
            Next

            util.gLogManager.OutputHSLog("-After:" & gGroup(GrpNum).Participants, 3)

            skey = "Group " & Trim(Str(GrpNum))
            util.SaveStringSetting(skey, "Participants", gGroup(GrpNum).Participants)

        Catch ex As Exception
            util.gLogManager.ReportError("CheckForGroupUpgrade", ex)
        End Try
    End Sub

    'Purpose      : To Delete the Insteon Device Registry entries by Adjusting the even up the list
    'Inputs       : Index
    'Returns      : Nothing
    Public Sub DeleteInsteonDeviceFromReg(ByVal Index As Integer)
        Dim i As Integer
        Dim r As Integer
        Dim skey As String
        Dim skeyNew As String
        Dim v As String
        Dim n As Integer
        Dim deltaNum As String
        Dim recentDeltaNum As String
        Dim dName As String
        Dim dLocation As String
        Dim dType As String
        Dim eVal As String
        Dim fwVer As String
        Dim pInt As String
        Dim lastC As String
        Dim linksDown As Boolean
        ' Holds link strings 1 to 256 of the section being moved.
        Dim linkInfo(256) As String
        Dim count As Integer
        Dim NumLinks As Integer
        Dim Pi(256) As String
        Dim ChannelNames(16) As String

        Try

            ' Each section after Index is copied one slot down, then the last section is blanked
            ' and NumDevices is decremented. When Index is the last entry, no copying happens.
            ' gDevice is untouched until LoadInsteonDeviceTable runs again.
            count = util.GetIntSetting("Config", "NumDevices", 0)
            ' A store with no devices is left unchanged.
            If count < 1 Then Exit Sub ' this checking code from GET failure

            util.gLogManager.OutputHSLog("Delete Device Index: " & Str(Index) & ", Currently " & Str(count) & " devices registered.", 3)
            If count > Index Then
                For r = Index + 1 To count
                    skey = "Device " & Trim(Str(r))
                    ' Values are copied as raw strings, so no parsing can fail while sections are
                    ' moved.
                    v = util.GetStringSetting(skey, "DeviceID", "")
                    dName = util.GetStringSetting(skey, "DeviceName", "")
                    dLocation = util.GetStringSetting(skey, "DeviceLocation", "")
                    dType = util.GetStringSetting(skey, "DeviceType", "")
                    fwVer = util.GetStringSetting(skey, "FirmwareVer", "")
                    eVal = util.GetStringSetting(skey, "EEValues", "")
                    deltaNum = util.GetStringSetting(skey, "DatabaseDelta", "")
                    recentDeltaNum = util.GetStringSetting(skey, "RecentDatabaseDelta", "")
                    pInt = util.GetStringSetting(skey, "PollingInterval", "")
                    lastC = util.GetStringSetting(skey, "LastContact", "")
                    linksDown = util.GetBoolSetting(skey, "LinksDownloaded", False)
                    NumLinks = util.GetIntSetting(skey, "NumLinks", 0)
                    For i = 1 To NumLinks
                        linkInfo(i) = util.GetStringSetting(skey, "Link" & Str(i), "")
                    Next i


                    ' Group link addresses are read from key 1 upward until an empty or "EOL"
                    ' value. n stops on that terminator, so n - 1 entries are copied. For example,
                    ' keys 1 and 2 present and key 3 missing gives n = 3 and two copies.
                    n = 0
                    Do
                        n = n + 1
                        Pi(n) = util.GetStringSetting(skey, "GroupLinkAddress" & Str(n), "")
                    Loop Until Pi(n) = "" Or Pi(n) = "EOL"

                    ' Channel name keys use ToString and have no space ("ChannelName1"), unlike
                    ' the Str-built keys above.
                    For i = 1 To 16
                        ChannelNames(i) = util.GetStringSetting(skey, "ChannelName" & i.ToString, "")
                    Next i


                    skeyNew = "Device " & Trim(Str(r - 1))
                    util.SaveStringSetting(skeyNew, "DeviceID", v)
                    util.SaveStringSetting(skeyNew, "DeviceName", dName)
                    util.SaveStringSetting(skeyNew, "DeviceLocation", dLocation)
                    util.SaveStringSetting(skeyNew, "DeviceType", dType)
                    util.SaveStringSetting(skeyNew, "FirmwareVer", fwVer)
                    util.SaveStringSetting(skeyNew, "EEValues", eVal)
                    util.SaveStringSetting(skeyNew, "DatabaseDelta", deltaNum)
                    util.SaveStringSetting(skeyNew, "RecentDatabaseDelta", recentDeltaNum)
                    util.SaveStringSetting(skeyNew, "PollingInterval", pInt)
                    util.SaveStringSetting(skeyNew, "LastContact", lastC)
                    util.SaveBoolSetting(skeyNew, "LinksDownloaded", linksDown)
                    util.SaveIntSetting(skeyNew, "NumLinks", NumLinks)

                    For i = 1 To NumLinks
                        util.SaveStringSetting(skeyNew, "Link" & Str(i), linkInfo(i))
                    Next

                    For i = 1 To (n - 1)
                        util.SaveStringSetting(skeyNew, "GroupLinkAddress" & Str(i), Pi(i))
                    Next i

                    For i = 1 To 16
                        ' An empty name is written only when the target section holds a different,
                        ' non-empty name, so stale names are cleared without adding empty keys.
                        If ChannelNames(i) <> "" Or util.GetStringSetting(skeyNew, "ChannelName" & i.ToString, "") <> ChannelNames(i) Then
                            util.SaveStringSetting(skeyNew, "ChannelName" & i.ToString, ChannelNames(i))
                        End If
                    Next

                Next r
            End If

            ' now clean out final entry
            skey = "Device " & Trim(Str(count))
            ' The final section, now duplicated one slot down, is blanked. "Link 1" = "EOL"
            ' matches the key LoadInsteonDeviceTable reads for link 1.
            util.SaveStringSetting(skey, "DeviceID", "")
            util.SaveStringSetting(skey, "DeviceName", "Deleted Device")
            util.SaveStringSetting(skey, "DeviceLocation", "")
            util.SaveStringSetting(skey, "DeviceType", "")
            util.SaveStringSetting(skey, "FirmwareVer", "")
            util.SaveStringSetting(skey, "EEValues", "")
            util.SaveStringSetting(skey, "PollingInterval", "")
            util.SaveStringSetting(skey, "LastContact", "")
            util.SaveStringSetting(skey, "NumLinks", "0")
            util.SaveStringSetting(skey, "Link 1", "EOL")


            For i = 1 To 16
                ' Only names that are present are cleared.
                If util.GetStringSetting(skey, "ChannelName" & i.ToString, "") <> "" Then
                    util.SaveStringSetting(skey, "ChannelName" & i.ToString, "")
                End If
            Next

            ' NumDevices is saved last, so if an exception occurs earlier, the stored count stays
            ' unchanged.
            count = count - 1
            util.SaveIntSetting("Config", "NumDevices", count)

        Catch ex As Exception
            util.gLogManager.ReportError("DeleteInsteonDeviceFromReg", ex)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' For each stored group, rebuilds the participant list without every triplet whose address
    ''' matches InsteonID, so a device listed under several channels ("00.11.22:1", "00.11.22:2")
    ''' loses all of them. Only the settings store changes; gGroup is refreshed by
    ''' LoadInsteonGroupTable.
    ''' </summary>
    Public Sub DeleteInsteonDeviceFromGroups(ByVal InsteonID As String)
        Dim Pi(1024) As String
        Dim i As Integer
        Dim n As Integer ' number of participants
        Dim Apply As Boolean ' if we need to update the INI file with new data

        Dim j2 As Integer
        Dim skey, CleanedUp As String
        Dim numGroups As Integer
        Dim cmd As String
        Dim numProcessed As Integer

        Try

            numGroups = util.GetIntSetting("Config", "NumGroups", 0)
            util.gLogManager.OutputHSLog("Delete Insteon ID " & InsteonID & " from all groups, " & "Currently " & Str(numGroups) & " groups registered.", 3)

            For i = 1 To numGroups
                skey = "Group " & Trim(Str(i))
                n = util.GetIntSetting(skey, "NumParticipants", 0)

                cmd = util.GetStringSetting(skey, "Participants", "")
                ' Split replaces the preallocated array, so its declared size sets no limit.
                Pi = Split(cmd, ",")

                CleanedUp = ""
                Apply = False ' assume no changes are needed
                numProcessed = 0
                ' The loop runs over the stored NumParticipants, not the number of split elements.
                For j2 = 1 To n
                    Dim offset As Integer = (j2 - 1) * 3
                    Dim p As String = Pi(offset)

                    'p contains something that may look like this: 00.11.22 or 00.11.22:1
                    If Len(p) > 8 Then
                        ' The channel suffix is dropped before comparing, so "00.11.22:1" is
                        ' compared as "00.11.22".
                        p = Pi(offset).Substring(0, 8)
                    End If
                    If p <> InsteonID Then
                        util.gLogManager.OutputHSLog("Group index" & Str(i) & " participant number" & Str(j2) & "(" & Pi(offset) & ") was not a match to " & InsteonID, 3)
                        If CleanedUp.Length > 0 Then
                            CleanedUp &= ","
                        End If
                        CleanedUp &= Pi(offset) & "," & Pi(offset + 1) & "," & Pi(offset + 2)
                        numProcessed += 1
                    Else
                        util.gLogManager.OutputHSLog("Group index" & Str(i) & " participant number" & Str(j2) & "(" & Pi(offset) & ") matched " & InsteonID, 3)
                        Apply = True ' something did get changed!
                    End If
                Next j2
                ' Groups that did not contain the device are not rewritten.
                If (Apply = True) Then
                    util.gLogManager.OutputHSLog("Device participated in Group index" & Str(i) & " which had" & Str(n) & " members, now it has" & Str(numProcessed), 3)
                    util.SaveStringSetting(skey, "Participants", CleanedUp)
                    util.SaveIntSetting(skey, "NumParticipants", numProcessed)
                End If
            Next i
        Catch ex As Exception
            util.gLogManager.ReportError("DeleteInsteonDeviceFromGroups", ex)
            Exit Sub
        End Try
    End Sub

    'Purpose      : To Delete the Insteon Group Registry entries by Adjusting the even up the list
    'Inputs       : Index
    'Returns      : Nothing
    Public Sub DeleteInsteonGroupFromReg(ByVal Index As Integer)
        Dim r As Integer
        Dim skey As String

        Dim gname As String
        Dim gLocation As String
        Dim gNum As String
        Dim gPartic As String
        Dim gNumPartic As Integer
        Dim count As Integer

        Try
            'First get the group count "NumGroups"
            count = util.GetIntSetting("Config", "NumGroups", 0)
            util.gLogManager.OutputHSLog("Delete Group Index: " & Str(Index) & ", Currently " & Str(count) & " groups registered.", 3)
            ' When Index is the last group, there is nothing to shift, and only the final section
            ' is blanked.
            If count <= Index Then GoTo ResetWhole
            For r = Index + 1 To count
                skey = "Group " & Trim(Str(r))
                gname = util.GetStringSetting(skey, "GroupName", "")
                gLocation = util.GetStringSetting(skey, "GroupLocation", "")
                gNum = util.GetStringSetting(skey, "GroupNum", "")
                gPartic = util.GetStringSetting(skey, "Participants", "")
                ' CInt on an empty or non-numeric NumParticipants throws, which ends the shift
                ' through the Catch before NumGroups is decremented.
                gNumPartic = CInt(util.GetStringSetting(skey, "NumParticipants", ""))

                ' Each moved section keeps its own GroupNum; only its slot number changes.
                skey = "Group " & Trim(Str(r - 1))
                util.SaveStringSetting(skey, "GroupName", gname)
                util.SaveStringSetting(skey, "GroupLocation", gLocation)
                util.SaveStringSetting(skey, "GroupNum", gNum)
                util.SaveStringSetting(skey, "Participants", gPartic)
                util.SaveStringSetting(skey, "NumParticipants", CStr(gNumPartic))
            Next r
ResetWhole:
            ' The last section is now duplicated one slot down, so it is blanked and the stored
            ' count is reduced by one.
            skey = "Group " & Trim(Str(count))
            util.SaveStringSetting(skey, "GroupName", "Deleted Group")
            util.SaveStringSetting(skey, "GroupLocation", "Deleted")
            util.SaveStringSetting(skey, "GroupNum", "")
            util.SaveStringSetting(skey, "Participants", "")
            util.SaveStringSetting(skey, "NumParticipants", "")

            count = count - 1
            util.SaveIntSetting("Config", "NumGroups", count)
        Catch ex As Exception
            util.gLogManager.ReportError("DeleteInsteonGroupFromReg", ex)
            Exit Sub
        End Try
    End Sub

    'Purpose      : To Find the House Code and Unit Code from INSTEON ID
    'Inputs       : InsteonID
    'Returns      : HouseCode (in variable) and Unit Code
    Public Function FindHCDCFromInsteonID(ByVal InsteonID As String, ByVal Group As Integer, ByRef HouseCode As String) As Integer
        ' Returns the unit code for channel Group of the first device whose address matches
        ' without regard to case, and sets HouseCode through the ByRef argument. When there is no
        ' match, it returns -1 and HouseCode keeps its old value.
        Dim i As Integer
        For i = 1 To gNumDevices
            If InsteonID.ToUpper = gDevice(i).InsteonAddress.ToUpper() Then
                HouseCode = gDevice(i).HouseCode(Group)
                Return gDevice(i).UnitCode(Group)
            End If
        Next i
        Return -1
    End Function

    ''' <summary>
    ''' Returns the 1-based slot in gDevice for the address, or -1. Letter case is ignored.
    ''' </summary>
    Public Function FindDeviceIndexFromInsteonID(ByVal InsteonID As String) As Integer
        Dim i As Integer
        For i = 1 To gNumDevices
            If InsteonID.ToUpper = gDevice(i).InsteonAddress.ToUpper() Then
                Return i
            End If
        Next i
        Return -1
    End Function

    Public Function FindDeviceIndexFromHCDC(ByVal HouseCode As String, ByVal UnitCode As String, ByRef SubGrp As Integer) As Integer
        Dim i As Integer
        Dim j As Integer

        ' Each device's channels 1 to NumGroups are checked in order, and the first matching house
        ' and unit code pair decides the result.
        For i = 1 To gNumDevices
            For j = 1 To gDevice(i).DevClass.NumGroups
                If HouseCode = gDevice(i).HouseCode(j) And UnitCode = gDevice(i).UnitCode(j) Then
                    SubGrp = j
                    Return i
                End If
            Next
        Next i
        ' On no match, both the index and SubGrp are set to -1.
        SubGrp = -1
        Return -1
    End Function

    ''' <summary>
    ''' Same search as FindDeviceIndexFromHCDC, but it returns the address. On no match it returns
    ''' an empty string and leaves GrpNum unchanged.
    ''' </summary>
    Public Function FindInsteonIDFromHCDC(ByVal HouseCode As String, ByVal UnitCode As String, ByRef GrpNum As Integer) As String
        Dim i As Integer
        Dim j As Integer

        For i = 1 To gNumDevices
            For j = 1 To gDevice(i).DevClass.NumGroups
                If HouseCode = gDevice(i).HouseCode(j) And UnitCode = gDevice(i).UnitCode(j) Then
                    GrpNum = j
                    Return gDevice(i).InsteonAddress
                End If
            Next
        Next i
        Return ""
    End Function

    ''' <summary>
    ''' Searches gGroup, including the in-memory report-page entry. It returns -1 and leaves HC
    ''' unchanged when no group has that number.
    ''' </summary>
    Public Function FindHCDCFromGroupNum(ByVal GroupNum As Integer, ByRef HC As String) As Integer
        Dim i As Integer
        For i = 1 To gNumGroups
            If GroupNum = gGroup(i).GroupNum Then
                HC = gGroup(i).HouseCode
                Return gGroup(i).UnitCode
            End If
        Next i
        Return -1
    End Function


    ''' <summary>
    ''' Returns the first slot in gGroup holding GroupNum, or -1.
    ''' </summary>
    Public Function FindGroupIndexFromGroupNum(ByVal GroupNum As Integer) As Integer
        Dim i As Integer
        For i = 1 To gNumGroups
            If GroupNum = gGroup(i).GroupNum Then Return i
        Next i
        Return -1
    End Function

    ''' <summary>
    ''' Groups loaded by LoadInsteonGroupTable carry UnitCode -1, so they match here only after
    ''' something else assigns a unit code.
    ''' </summary>
    Public Function FindGroupNumFromHCDC(ByVal HouseCode As String, ByVal UnitCode As Integer) As Integer
        Dim i As Integer
        For i = 1 To gNumGroups
            If HouseCode = gGroup(i).HouseCode And UnitCode = gGroup(i).UnitCode Then
                Return gGroup(i).GroupNum
            End If
        Next i
        Return -1
    End Function

    ''' <summary>
    ''' Same match as FindGroupNumFromHCDC, but it returns the slot in gGroup instead of the group
    ''' number.
    ''' </summary>
    Public Function FindGroupIndexFromHCDC(ByVal HouseCode As String, ByVal UnitCode As Integer) As Integer
        Dim i As Integer
        For i = 1 To gNumGroups
            If HouseCode = gGroup(i).HouseCode And UnitCode = gGroup(i).UnitCode Then
                Return i
            End If
        Next i
        Return -1
    End Function

    'Purpose      : Load the Insteon global config from the registry 
    'Inputs       : Nothing
    'Returns      : Nothing
    Public Sub LoadGlobalConfigs()

        ' Missing settings fall back to 2 hops, 5 retries, a wait timeout of 3 and cleanups
        ' enabled.
        gHops = util.GetIntSetting("Config", "MaxHops", 2)
        gLLRetries = util.GetIntSetting("Config", "NumRetries", 5)
        gWaitTimeout = util.GetIntSetting("Config", "WaitTimeout", 3)
        gDoCleanups = util.GetBoolSetting("Config", "DoCleanups", True)
    End Sub


End Class
