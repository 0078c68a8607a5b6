' Reads, stores and renders the remote link databases of Insteon devices for the plug-in's web
' pages. GetLinkTableForDevice walks the table record by record through
' OptimizedGetLinkTableEntry, which peeks eight bytes per record counting down from address
' &H1000. Each active record is copied into gDevice(...).Links and also saved under the "Device N"
' settings key. DisplayLinkTable later turns the Links of gDevice(gHTMLDevice) into HTML lines,
' using the button-name lookups and GetRampRateText to describe each one, and then appends
' warnings built from flags gathered in the loop and the stored database delta. The location
' filter and sorted device list helpers read the per-device and per-group settings to build
' drop-downs and ordered lists.
Option Strict Off
Option Explicit On

Imports Scheduler
Imports HomeSeerAPI
Imports Microsoft.Win32
Imports System.IO.Ports


Partial Public Class HSPI
    ' current global variables in use
    ' Interface variables: Interface Beta 2/14/05

    Public Function GetHCDCOfButtonByGroupButtonNumber(ByVal DeviceIndex As Integer, ByVal ButtonNum As Integer, ByRef HC As String, ByRef DC As String) As Boolean
        ' Scans groups 1 to NumGroups and returns on the first group whose GroupButtonNumber
        ' matches. HC and DC are written only on a match. An out-of-range index, no match or an
        ' exception all give False.
        Try
            If (DeviceIndex < 1) Or (DeviceIndex > gNumDevices) Then
                Return False
            End If
            ' Button 0 is looked up as button 1, so a link reporting button 0 resolves to the
            ' group whose button number is 1.
            If ButtonNum = 0 Then ButtonNum = 1 ' do not response to master broadcat
            Dim i As Integer
            For i = 1 To gDevice(DeviceIndex).DevClass.NumGroups
                If gDevice(DeviceIndex).DevClass.GroupButtonNumber(i) = ButtonNum Then
                    HC = gDevice(DeviceIndex).HouseCode(i)
                    DC = gDevice(DeviceIndex).UnitCode(i)
                    Return True
                End If
            Next
            ' Logged at info level only when no group matched, which is the normal miss case
            ' rather than an error.
            util.gLogManager.OutputHSLog("Could not get HCDC of group for DI:" & DeviceIndex.ToString & " ButtonNum:" & ButtonNum.ToString, util.LogManager.HSLogType.E_LOG_INFO)
            Return False

        Catch ex As Exception
            util.gLogManager.ReportError("Error In GetHCDCOfButtonByGroupButtonNumber (DI:" & DeviceIndex.ToString & " BN:" & ButtonNum.ToString & ") - " & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same group scan as GetHCDCOfButtonByGroupButtonNumber but returns GroupName. An
    ''' index outside 1 to gNumDevices gives "Unknown". A missing button gives the number in the
    ''' text, e.g. ButtonNum 5 gives "Unknown Group/Button Name #5". An exception falls through to
    ''' the final "Unknown".
    ''' </summary>
    Public Function GetNameOfButtonByGroupButtonNumber(ByVal DeviceIndex As Integer, ByVal ButtonNum As Integer) As String
        Try
            If (DeviceIndex < 1) Or (DeviceIndex > gNumDevices) Then
                Return "Unknown"
            End If
            If ButtonNum = 0 Then ButtonNum = 1 ' do not response to master broadcat
            Dim i As Integer
            For i = 1 To gDevice(DeviceIndex).DevClass.NumGroups

                If gDevice(DeviceIndex).DevClass.GroupButtonNumber(i) = ButtonNum Then
                    Return gDevice(DeviceIndex).DevClass.GroupName(i)
                End If
            Next
            Return "Unknown Group/Button Name #" & ButtonNum.ToString

        Catch ex As Exception
            util.gLogManager.ReportError("Error In GetNameOfButtonByGroupButtonNumber (DI:" & DeviceIndex.ToString & " BN:" & ButtonNum.ToString & ") - " & ex.ToString)
        End Try
        Return "Unknown"
    End Function

    ''' <summary>
    ''' Fills indices 0 to 31, from the slowest "9 Min." at 0 to the fastest ".1 Sec." at 31. The
    ''' array passed in must have at least 32 elements.
    ''' </summary>
    Public Sub BuildRampRateValues(ByRef Vals2() As Pair)
        Dim Cnt As Integer
        Vals2(0).Name = "9 Min."
        Vals2(1).Name = "8 Min."
        Vals2(2).Name = "7 Min."
        Vals2(3).Name = "6 Min."
        Vals2(4).Name = "5 Min."
        Vals2(5).Name = "4.5 Min."
        Vals2(6).Name = "4 Min."
        Vals2(7).Name = "3.5 Min."
        Vals2(8).Name = "3 Min."
        Vals2(9).Name = "2.5 Min."
        Vals2(10).Name = "2 Min."
        Vals2(11).Name = "1.5 Min."
        Vals2(12).Name = "1 Min."
        Vals2(13).Name = "47 Sec."
        Vals2(14).Name = "43 Sec."
        Vals2(15).Name = "38 Sec."
        Vals2(16).Name = "34 Sec."
        Vals2(17).Name = "32 Sec."
        Vals2(18).Name = "30 Sec."
        Vals2(19).Name = "28 Sec."
        Vals2(20).Name = "26 Sec."
        Vals2(21).Name = "23 Sec."
        Vals2(22).Name = "21 Sec."
        Vals2(23).Name = "19 Sec."
        Vals2(24).Name = "8 Sec."
        Vals2(25).Name = "6 Sec."
        Vals2(26).Name = "4 Sec."
        Vals2(27).Name = "2 Sec."
        Vals2(28).Name = ".5 Sec."
        Vals2(29).Name = ".3 Sec."
        Vals2(30).Name = ".2 Sec."
        Vals2(31).Name = ".1 Sec."
        For Cnt = 0 To 31
            ' Str gives a leading space for non-negative numbers and Trim removes it, so entry 5
            ' gets Value "5" rather than " 5".
            Vals2(Cnt).Value = Trim(Str(Cnt))
        Next Cnt
    End Sub

    ''' <summary>
    ''' Val indexes the table directly, so only 0 to 31 map to filled names; for example 28 gives
    ''' ".5 Sec.". The table is rebuilt on every call.
    ''' </summary>
    Public Function GetRampRateText(ByVal Val As Integer) As String
        Dim Vals2(32) As Pair
        BuildRampRateValues(Vals2)
        Return Vals2(Val).Name
    End Function

    ''' <summary>
    ''' Appends to the caller's data buffer rather than replacing it. Each link of
    ''' gDevice(gHTMLDevice) is described from this device's side. Flag bit &amp;H40 set means this
    ''' device controls the link group, and clear means it responds to it.
    ''' </summary>
    Public Sub DisplayLinkTable(ByRef data As String, Optional ByVal ShowChecks As Boolean = False)
        Dim Location As String
        Dim Name As String
        Dim LocationGroup As String
        Dim NameGroup As String
        Dim MatchDevIndex As Integer
        Dim NextKey As String
        Dim MatchGroupIndex As Integer
        Dim Cnt As Integer
        Dim HasUnRegDevices As Boolean
        Dim HasHomeSeerMasterLink As Boolean
        Dim HasHomeSeerSlaveLink As Boolean
        Dim tempdbdelta As Integer
        Dim DevIdKey As String
        Dim LinkDesc As String
        Dim BName As String

        NextKey = ""
        DevIdKey = ""
        Name = ""
        Location = ""
        LocationGroup = ""
        NameGroup = ""
        LinkDesc = ""
        BName = ""

        Try

            data = data & "------ Link table present in remote device: ------"
            data = data & "<hr noshade>"

            HasUnRegDevices = False
            HasHomeSeerMasterLink = False
            HasHomeSeerSlaveLink = False

            ' Links 1 to NumLinks are the records stored by GetLinkTableForDevice, numbered
            ' consecutively.
            For Cnt = 1 To gDevice(gHTMLDevice).NumLinks

                MatchDevIndex = FindDeviceIndexFromInsteonID(gDevice(gHTMLDevice).Links(Cnt).DeviceID)
                ' FindDeviceIndexFromInsteonID gives -1 for an unknown ID, so only registered
                ' devices get a location and name description.
                If MatchDevIndex > -1 Then
                    DevIdKey = "Device " & Trim(Str(MatchDevIndex))
                    ' A device with no stored location shows "None" in front of its name.
                    Location = util.GetStringSetting(DevIdKey, "DeviceLocation", "None")
                    Name = util.GetStringSetting(DevIdKey, "DeviceName", "")
                    LinkDesc = Location & " " & Name & " (" & gDevice(gHTMLDevice).Links(Cnt).DeviceID & ")"
                Else
                    LinkDesc = ""
                    If gDevice(gHTMLDevice).Links(Cnt).DeviceID = gInterfaceInsteonID Then
                        LinkDesc = "HomeSeer"
                        ' A link to the interface with bit &H40 set counts as a master link, and
                        ' without it as a slave link. These two flags drive the last two warnings.
                        If (gDevice(gHTMLDevice).Links(Cnt).Flags And &H40) > 0 Then
                            HasHomeSeerMasterLink = True
                        Else
                            HasHomeSeerSlaveLink = True
                        End If
                    Else
                        Dim DevIdx As Integer
                        ' Every external device is checked with no early exit, so if several share
                        ' the address the last one wins.
                        For DevIdx = 1 To gNumExtDevices
                            If gDevice(gHTMLDevice).Links(Cnt).DeviceID = gExtDevice(DevIdx).InsteonAddress Then
                                LinkDesc = "Externally registered device " & gExtDevice(DevIdx).UniqueName
                            End If
                        Next
                    End If
                    ' LinkDesc is still empty only when neither the interface nor any external
                    ' device matched the address.
                    If LinkDesc = "" Then
                        LinkDesc = "Unregistered Device (" & gDevice(gHTMLDevice).Links(Cnt).DeviceID & ")"
                        HasUnRegDevices = True
                    End If

                End If

                If ShowChecks = True Then
                    ' The checkbox name carries the link number, e.g. "removelink3" for link 3.
                    data = data & HTMLPublic.FormCheckBox(" ", "removelink" & Trim(Str(Cnt)), "checked", False, False)
                End If
                data = data & "Link# " & Str(Cnt) & " - "

                ' For a controller record, GroupNum is the button number on this device.
                If (gDevice(gHTMLDevice).Links(Cnt).Flags And &H40) > 0 Then
                    BName = GetNameOfButtonByGroupButtonNumber(gHTMLDevice, gDevice(gHTMLDevice).Links(Cnt).GroupNum)
                    If LinkDesc = "HomeSeer" Then
                        data = data & BName & " has local control reporting to HomeSeer"
                    Else
                        data = data & BName & " controls " & LinkDesc
                    End If
                Else
                    ' For a responder record, Data3 is taken as the local button number for the
                    ' name lookup.
                    data = data & " " & GetNameOfButtonByGroupButtonNumber(gHTMLDevice, gDevice(gHTMLDevice).Links(Cnt).Data3)
                    If LinkDesc = "HomeSeer" Then
                        data = data & " is controlled by HomeSeer (Using Insteon Link# " & Str(gDevice(gHTMLDevice).Links(Cnt).GroupNum) & ")"
                        ' GroupNum is looked up among the plug-in's groups first. Failing that,
                        ' &HFE is labelled the all devices group, and any other number is labelled
                        ' by whether gLinkAddressAllocated marks it as used.
                        MatchGroupIndex = FindGroupIndexFromGroupNum(gDevice(gHTMLDevice).Links(Cnt).GroupNum)
                        If MatchGroupIndex > -1 Then
                            ' Str gives a leading space, so index 3 yields the key "Group 3", the
                            ' same form that "Group " & Trim(Str(3)) builds elsewhere.
                            NextKey = "Group" & Str(MatchGroupIndex)
                            ' GroupName goes into LocationGroup and GroupLocation into NameGroup,
                            ' and the line below prints NameGroup first, so the text reads
                            ' location then name.
                            LocationGroup = util.GetStringSetting(NextKey, "GroupName", "")
                            NameGroup = util.GetStringSetting(NextKey, "GroupLocation", "")
                            data = data & " Group #" & MatchGroupIndex.ToString & " '" & NameGroup & " " & LocationGroup & "'"
                        ElseIf gDevice(gHTMLDevice).Links(Cnt).GroupNum = &HFE Then
                            data = data & " HomeSeer 'All Devices Group'"
                        Else
                            If gLinkAddressAllocated(gDevice(gHTMLDevice).Links(Cnt).GroupNum) <> 0 Then
                                data = data & " (Button Control Group)"
                            Else
                                data = data & " (Bad Link Entry, unreferenced link#)"
                            End If
                        End If
                    Else
                        ' MatchDevIndex is -1 for a device that isn't registered, and in that case
                        ' the button name lookup returns "Unknown".
                        data = data & " is controlled by " & LinkDesc & " (Using Insteon Link# " & Str(gDevice(gHTMLDevice).Links(Cnt).GroupNum) & ") " & GetNameOfButtonByGroupButtonNumber(MatchDevIndex, gDevice(gHTMLDevice).Links(Cnt).GroupNum)
                    End If

                    ' For a dimmable device with Data3 = 1, Data1 is an on level of 0 to 254
                    ' scaled to a percentage and capped at 100. For example, 127 gives 50% and 255
                    ' gives 100.39, capped to 100%. Data2 is the ramp rate index.
                    If gDevice(gHTMLDevice).Links(Cnt).Data3 = 1 And gDevice(gHTMLDevice).DevClass.CanDim = True Then
                        data = data & " - On Level " & Str(Convert.ToInt32(Math.Min(100.0, (gDevice(gHTMLDevice).Links(Cnt).Data1 * 100) / 254.0))) & "%"
                        data = data & ", Ramp Rate " & GetRampRateText(gDevice(gHTMLDevice).Links(Cnt).Data2)
                    Else
                        ' Otherwise only Data1 matters: zero is reported as Off and any other
                        ' value as On.
                        If (gDevice(gHTMLDevice).Links(Cnt).Data1 = 0) Then
                            data = data & " - Command: Off"
                        Else
                            data = data & " - Command: On"
                        End If
                    End If

                End If
                data = data & "<br>" & vbCrLf

            Next Cnt

            data = data & "<hr noshade>"

            ' A DatabaseDelta of -1 means the table was never downloaded. The early exit skips all
            ' the warnings below.
            If gDevice(gHTMLDevice).DatabaseDelta = -1 Then
                data = data & "Warning: The links for this device have not been downloaded.  Please use the 'Setup/Program Device' option to properly setup the device."
                data = data & "<br>" & vbCrLf
                Exit Sub
            Else
                DevIdKey = "Device " & Trim(Str(gHTMLDevice))
                ' A stored value of -1 means no recent delta was saved, which suppresses the
                ' changed-links warning.
                tempdbdelta = util.GetIntSetting(DevIdKey, "RecentDatabaseDelta", -1)
                If (gDevice(gHTMLDevice).DatabaseDelta <> tempdbdelta) And (tempdbdelta <> -1) Then
                    data = data & "<b>"
                    data = data & "Warning:"
                    data = data & "</b>"
                    data = data & " The links for this device have changed since you last downloaded the link tables.  Please use the 'Setup/Program Device' option so this device can operate properly."
                    data = data & "<br>" & vbCrLf
                End If
            End If

            If HasUnRegDevices = True Then
                data = data & "<b>"
                data = data & "Warning:"
                data = data & "</b>"
                data = data & " This Insteon device controls or is controlled by devices you have not yet registered with the plug-in.  HomeSeer may not be aware of any control commands that might come from the unregistered device.  Please add the unkown device to your system if possible."
                data = data & "<br>" & vbCrLf
            End If

            ' A slave link is one where HomeSeer controls the device, so its absence matters only
            ' for devices that can be controlled.
            If HasHomeSeerSlaveLink = False And (gDevice(gHTMLDevice).DevClass.CanControl = True) Then
                data = data & "<b>"
                data = data & "Warning:"
                data = data & "</b>"
                data = data & " This Insteon device has no links with the HomeSeer interface, so it can not respond to the ALL DEVICES group commands sent by HomeSeer. Please use the 'Setup/Program Device' option."
                data = data & "<br>" & vbCrLf
            End If

            ' A master link is needed only when the device has local control and can also be
            ' controlled.
            If HasHomeSeerMasterLink = False And (gDevice(gHTMLDevice).DevClass.HasLocalControl And gDevice(gHTMLDevice).DevClass.CanControl) Then
                data = data & "<b>"
                data = data & "Warning:"
                data = data & "</b>"
                data = data & " This Insteon device has no master links with the HomeSeer interface, so it can not report local control changes to HomeSeer. Please use the 'Setup/Program Device' option."
                data = data & "<br>" & vbCrLf
            End If

        Catch ex As Exception
            ' On an error, data keeps whatever HTML had already been appended.
            util.gLogManager.ReportError("Error In DisplayLinkTable: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Collects distinct non-empty locations into the caller's SortedList, which is not cleared
    ''' first, so earlier entries stay. It then builds a drop-down with "All Locations" at 0 and
    ''' each location at its 1-based sorted position.
    ''' </summary>
    Public Sub BuildLocationFilterData(ByRef LocationList As SortedList, ByRef HTMLStr As String, ByRef LocationFilterIndex As Integer, ByVal IsGroupList As Boolean)
        Dim MaxKeys As Integer
        Dim NextKey As String
        Dim NameLine As String
        Dim Cnt As Integer
        NextKey = ""
        NameLine = ""
        ' Vals holds 513 entries, so index 0 plus 512 locations. Writes beyond that fail inside
        ' the Try below and are skipped.
        Dim Vals(512) As Pair
        Dim prefix, suffix As String
        prefix = ""
        suffix = ""

        If IsGroupList = False Then
            MaxKeys = gNumDevices
            prefix = "Device "
            suffix = "DeviceLocation"
        Else
            ' Group settings are read for indices 1 to gNumGroups - 1 only.
            MaxKeys = gNumGroups - 1 ' there is a -1 here for off by one error
            prefix = "Group "
            suffix = "GroupLocation"
        End If
        For Cnt = 1 To MaxKeys
            Dim NewKey As String
            NewKey = ""
            NextKey = prefix & Trim(Str(Cnt))
            NameLine = util.GetStringSetting(NextKey, suffix, "")
            NewKey = NameLine
            If NameLine.Length > 0 Then

                ' Assigning by key instead of calling Add means a repeated location overwrites its
                ' entry instead of throwing, so each location appears once.
                LocationList(NewKey) = NewKey
            End If
        Next Cnt
        Vals(0).Name = "All Locations"
        Vals(0).Value = 0
        ' Once this loop ends, Cnt equals LocationList.Count + 1, which is the number of drop-down
        ' entries including "All Locations".
        For Cnt = 1 To LocationList.Count
            Try
                Vals(Cnt).Name = LocationList.GetByIndex(Cnt - 1)
                Vals(Cnt).Value = Cnt
            Catch ex As Exception
                ' Must be some error with very short data set
            End Try
        Next Cnt
        ' A saved filter index past the last entry resets to 0. For example, with 3 locations Cnt
        ' is 4, so an index of 4 or more becomes "All Locations".
        If LocationFilterIndex >= Cnt Then LocationFilterIndex = 0

        HTMLStr = HTMLStr & HTMLPublic.FormDropDown("Location Filter:", "locationfilter", Vals, Cnt, LocationFilterIndex, False)
        HTMLStr = HTMLStr & HTMLPublic.FormButton("button", "Set Filter", "", "", "formbutton", True)
        HTMLStr = HTMLStr & "<br>" & vbCrLf
    End Sub

    ''' <summary>
    ''' Maps a sortable key to each device index from 1 to gNumDevices, so iterating the list gives
    ''' devices ordered by location and then name.
    ''' </summary>
    Public Sub LoadSortedDeviceList(ByRef DevList As SortedList)
        Dim MaxKeys As Integer
        Dim NextKey As String
        Dim NameLine As String
        Dim LocaLine As String
        Dim Cnt As Integer
        NextKey = ""
        NameLine = ""
        LocaLine = ""
        MaxKeys = gNumDevices
        For Cnt = 1 To MaxKeys
            Dim NewKey As String
            NewKey = ""
            NextKey = "Device " & Trim(Str(Cnt))
            NameLine = util.GetStringSetting(NextKey, "DeviceName", "")
            LocaLine = util.GetStringSetting(NextKey, "DeviceLocation", "")
            ' The device index is appended, e.g. "Kitchen Lamp3", so two devices with the same
            ' location and name still get distinct keys. SortedList.Add throws on a duplicate key,
            ' which also means the list passed in must not already hold these keys.
            NewKey = LocaLine & " " & NameLine & Cnt.ToString
            DevList.Add(NewKey, Cnt)
        Next Cnt

    End Sub

    ''' <summary>
    ''' Record n sits at &amp;H1000 - 8n, so the table grows downward from the top of the device's
    ''' memory. The flags byte is read first. If bit &amp;H80 is clear, that byte is returned at
    ''' once and the other seven bytes are not read. LastAddr is threaded through every peek, and
    ''' LinkData must hold at least eight bytes.
    ''' </summary>
    Public Function OptimizedGetLinkTableEntry(ByVal InsteonID As String, ByVal EntryNum As Integer, ByRef LastAddr As Integer, ByRef LinkData() As Byte) As Integer
        'EntryNum from 1 for the first link
        ' returns: -1 is failure
        ' returns: <0x80 is unused addr flag for high water mark ( =0x02 for success )
        ' returns: >=0x80 is link record flags (typically: 0xE2 first/last record, 0xE0 all other records)
        Dim LinkAddr As Integer
        Dim Result As Byte
        Dim Cnt As Integer
        Try
            ' For example, record 1 is at &HFF8 and record 2 is at &HFF0.
            LinkAddr = &H1000 - (EntryNum * 8)
            If OptimizedPeekRemoteMemory(InsteonID, LinkAddr, Result, LastAddr) = False Then
                Return -1
            End If
            ' A record with bit &H80 clear is inactive, so the caller decides from this byte
            ' whether it is an empty slot or the end of the table.
            If ((Result And &H80) = 0) Then Return Result
            LinkData(0) = Result
            ' Bytes 1 to 7 follow the flags at consecutive addresses. Any failed peek returns -1
            ' and leaves LinkData partly filled.
            For Cnt = 1 To 7
                LinkAddr = LinkAddr + 1
                If OptimizedPeekRemoteMemory(InsteonID, LinkAddr, Result, LastAddr) = False Then
                    Return -1
                End If
                LinkData(Cnt) = Result
            Next Cnt
        Catch ex As Exception
            util.gLogManager.ReportError("Error In OptimizedGetLinkTableEntry: " & ex.ToString)
            Return -1
        End Try
        Return LinkData(0)
    End Function

    ''' <summary>
    ''' Returns False without reading anything when the interface is not good or the ID is unknown.
    ''' Records are read from 1 upward. A record with &amp;H80 set is stored as a link, one with
    ''' only &amp;H02 set is skipped as empty, and one with both bits clear ends the read
    ''' successfully.
    ''' </summary>
    Public Function GetLinkTableForDevice(ByVal InsteonID As String, Optional ByVal GetSpecialValues As Boolean = False) As Boolean

        Dim DeviceIndex As Integer
        Dim GetNextLink As Boolean
        Dim ErrorOccured As Boolean
        Dim ContinueMessage As Boolean
        ContinueMessage = True
        ErrorOccured = False
        Dim TempByte As Byte

        Dim LinkData(8) As Byte
        Dim CurRecordNum As Integer
        Dim Status As Integer
        Dim LinkIndex As Integer
        Dim SubKey As String
        Dim msgte As String
        Dim retrycount As Integer
        Dim lastaddr As Integer
        Dim linkdatabaseok As Boolean

        CurRecordNum = 1 '  start get link table operation at end of table
        SubKey = ""

        Try

            If gInterfaceIsGood = False Then
                Return False
            End If

            DeviceIndex = FindDeviceIndexFromInsteonID(InsteonID)
            If DeviceIndex = -1 Then
                util.gLogManager.OutputHSLog("Invalid Insteon ID passed to GetLinkTableForDevice of '" & InsteonID & "'", util.LogManager.HSLogType.E_LOG_DEBUG)
                Return False
            End If
            SubKey = "Device " & Trim(Str(DeviceIndex))

            ' Special values are refreshed before the table is read, and only on request.
            If GetSpecialValues = True Then
                UpdateDeviceSpecialValues(InsteonID, gDevice(DeviceIndex).Type, DeviceIndex)
            End If
            GetNextLink = True
            retrycount = 1
            CurRecordNum = 1
            ' lastaddr starts at -1 for each download and is then carried across all the peeks.
            lastaddr = -1

            Do While (GetNextLink = True)
                linkdatabaseok = False
                If retrycount = 1 Then
                    msgte = "Reading remote link database record for device ID " & InsteonID & " record #" & Str(CurRecordNum) & "..."
                Else
                    msgte = "Reading remote link database record for device ID " & InsteonID & " record #" & Str(CurRecordNum) & ", attempt #" & Str(retrycount) & "..."
                End If

                util.gLogManager.OutputHSLog(msgte, util.LogManager.HSLogType.E_LOG_INFO)
                ' The progress message goes to gBkUpdate only when a background updater exists.
                If gBkUpdate IsNot Nothing Then gBkUpdate.SetPrimaryProgressMsg(msgte)

                Status = OptimizedGetLinkTableEntry(InsteonID, CurRecordNum, lastaddr, LinkData)

                If Status = -1 Then
                    util.gLogManager.OutputHSLog("Failed to get remote link database record for Insteon device " & InsteonID & " record #" & Str(CurRecordNum) & ".", util.LogManager.HSLogType.E_LOG_INFO)
                Else

                    ' The old links are cleared only once record 1 has actually been read. If
                    ' record 1 never reads, the previous links stay in memory and in settings.
                    ' LinksDownloaded stays False until the whole read succeeds.
                    If CurRecordNum = 1 Then
                        gDevice(DeviceIndex).NumLinks = 0
                        util.SaveIntSetting(SubKey, "NumLinks", 0)
                        util.SaveBoolSetting(SubKey, "LinksDownloaded", False)
                    End If

                    ' Status is 0 to 255 here because -1 was handled above, so CByte cannot
                    ' overflow.
                    TempByte = CByte(Status)

                    If (TempByte And &H82) > 0 Then

                        If (TempByte And &H80) = 0 Then

                            util.gLogManager.OutputHSLog("Record #" & CurRecordNum.ToString & " is empty, skipping to next record", util.LogManager.HSLogType.E_LOG_INFO)
                            linkdatabaseok = True

                        Else

                            ' Links are numbered consecutively whatever empty records are skipped,
                            ' and InternalIndex keeps the record number. For example, if record 2
                            ' is empty and record 3 is active, link 2 gets InternalIndex 3.
                            gDevice(DeviceIndex).NumLinks = (gDevice(DeviceIndex).NumLinks + 1)
                            LinkIndex = gDevice(DeviceIndex).NumLinks
                            util.gLogManager.OutputHSLog("Record #" & CurRecordNum.ToString & " is an active record, updating link database entry" & Str(LinkIndex), util.LogManager.HSLogType.E_LOG_DEBUG)
                            gDevice(DeviceIndex).Links(LinkIndex).Flags = LinkData(0)
                            gDevice(DeviceIndex).Links(LinkIndex).GroupNum = LinkData(1)
                            ' Bytes 2 to 4 form the dotted ID that DisplayLinkTable compares with
                            ' device, interface and external addresses.
                            gDevice(DeviceIndex).Links(LinkIndex).DeviceID = util.HexDigits2(LinkData(2)) & "." & util.HexDigits2(LinkData(3)) & "." & util.HexDigits2(LinkData(4))
                            gDevice(DeviceIndex).Links(LinkIndex).Data1 = LinkData(5)
                            gDevice(DeviceIndex).Links(LinkIndex).Data2 = LinkData(6)
                            gDevice(DeviceIndex).Links(LinkIndex).Data3 = LinkData(7)
                            gDevice(DeviceIndex).Links(LinkIndex).InternalIndex = CurRecordNum

                            ' The count is saved after every record, so the stored count matches
                            ' the stored entries even if a later record aborts the read.
                            util.SaveIntSetting(SubKey, "NumLinks", LinkIndex)

                            ' Str gives a leading space, so the key is "Link 1" and so on. The
                            ' value is the eight bytes separated by spaces, followed by the record
                            ' number.
                            util.SaveStringSetting(SubKey, "Link" & Str(LinkIndex), util.HexDigits2(LinkData(0)) & " " & util.HexDigits2(LinkData(1)) & _
                             " " & util.HexDigits2(LinkData(2)) & " " & util.HexDigits2(LinkData(3)) & _
                             " " & util.HexDigits2(LinkData(4)) & " " & util.HexDigits2(LinkData(5)) & _
                             " " & util.HexDigits2(LinkData(6)) & " " & util.HexDigits2(LinkData(7)) & _
                             " " & Trim(Str(CurRecordNum)))
                            linkdatabaseok = True

                        End If

                    Else
                        util.gLogManager.OutputHSLog("Record #" & CurRecordNum.ToString & " is past the high water mark, ending link table query for ID " & InsteonID, util.LogManager.HSLogType.E_LOG_INFO)
                        GetNextLink = False
                    End If

                End If

                ' A good record advances to the next record and resets the retry counter.
                If linkdatabaseok = True Then
                    CurRecordNum = CurRecordNum + 1
                    retrycount = 1
                Else

                    ' The counter reaches 4 on the fourth failed attempt at the same record, so
                    ' each record gets four tries. When the end of the table was reached,
                    ' GetNextLink is already False and no error is raised.
                    If retrycount > 3 And GetNextLink = True Then
                        util.gLogManager.OutputHSLog("The database record for Insteon device " & InsteonID & " record #" & Str(CurRecordNum) & " could not be read after several tries, aborting.", util.LogManager.HSLogType.E_LOG_INFO)
                        GetNextLink = False
                        ErrorOccured = True
                    End If
                    retrycount = retrycount + 1
                End If

            Loop

        Catch ex As Exception
            util.gLogManager.ReportError("Error In OptimizedGetLinkTableForDevice: " & ex.ToString)
            ErrorOccured = True
        End Try

        ' On failure, LinksDownloaded stays False, while records read before the failure remain in
        ' memory and in settings.
        If ErrorOccured = True Then

            Return False
        End If

        ' These run only after the read reached the end of the table without an error.
        util.SaveBoolSetting(SubKey, "LinksDownloaded", True)
        GetDatabaseDeltaValue(InsteonID, True)

        Return True
    End Function

End Class
