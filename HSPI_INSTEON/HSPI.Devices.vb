' Keeps HomeSeer device records and the plugin's saved INSTEON settings in step, in both
' directions. CreateDevices walks the configured INSTEON devices and groups and locates or creates
' one HomeSeer device for each device channel and each group. It writes their attributes, stores
' the resulting house and unit codes back into gDevice and gGroup, and then deletes any HomeSeer
' device with interface "Insteon" that this pass did not touch. HSEvent works the other way,
' copying names and locations edited inside HomeSeer into the saved settings. The shared
' gInCreateDevices flag makes HSEvent ignore the changes CreateDevices itself makes.
Imports System.Net.Sockets

Partial Public Class HSPI


    '************************
    '* Updates the Name or Location field for a device within INSTEON
    '* if it is changed from within HS.
    '*****
    Sub HSEvent(ByVal parms)
        ' The event is handled only when the first parameter is 32 and the second is 0; the
        ' affected device ref is read from parms(3).
        If parms(0) = 32 Then 'Configuration change
            If parms(1) = 0 Then
                ' CreateDevices renames and relocates devices itself, so reacting while it runs
                ' would copy its own writes back into the settings before the rebuild finishes.
                If gInCreateDevices Then
                    'Do Nothing - Interferes with CreateDevices if we take action on those config changes.  
                Else
                    'Process this Event Type.
                    Try
                        Dim refID As Long = parms(3)
                        If refID > 0 Then
                            Dim DevPointer As Object = hs.GetDeviceByRef(refID)
                            Dim HouseCode As String
                            Dim DeviceCode As String
                            Dim tmpDeviceIndex As Integer
                            Dim DeviceName, DeviceLocation As String
                            Dim ChannelName As String
                            Dim ChannelNum As Integer
                            If Not DevPointer Is Nothing Then
                                Dim Name As String = DevPointer.name
                                Dim Location As String = DevPointer.location
                                HouseCode = DevPointer.hc
                                DeviceCode = DevPointer.dc
                                ' The house and unit codes map the HomeSeer device back to its
                                ' settings index, and ChannelNum is then used as this device's
                                ' channel within the INSTEON device.
                                tmpDeviceIndex = FindDeviceIndexFromHCDC(HouseCode, DeviceCode, ChannelNum)
                                ' An index of zero or less means no INSTEON device matched, so
                                ' nothing is saved.
                                If (tmpDeviceIndex > 0) Then
                                    ' Str gives a leading space for positive numbers, so Trim is
                                    ' needed: index 7 gives the key "Device 7".
                                    Dim DeviceKey As String = "Device " + Trim(Str(tmpDeviceIndex))
                                    DeviceName = GetStringSetting(DeviceKey, "DeviceName", "")
                                    DeviceLocation = GetStringSetting(DeviceKey, "DeviceLocation", "") 'HS 2 and above can set location on child devs
                                    ChannelName = GetStringSetting(DeviceKey, "ChannelName" & ChannelNum.ToString, "")
                                    ' ConcatName rebuilds the default name CreateDevices would
                                    ' assign, so a difference from the current HomeSeer name means
                                    ' the user renamed it. For example, device name "Kitchen" with
                                    ' group name "Load" gives "Kitchen - Load".
                                    Dim ConcatName As String
                                    'Are there multiple channels on this device
                                    If gDevice(tmpDeviceIndex).DevClass.NumGroups > 1 Then
                                        ConcatName = DeviceName + " - " + gDevice(tmpDeviceIndex).DevClass.GroupName(ChannelNum)
                                    Else
                                        ConcatName = DeviceName
                                    End If
                                    'Update the name
                                    If ChannelName <> "" Then 'If there is a channel name override
                                        ' Names are compared trimmed, so whitespace alone is not
                                        ' treated as a rename.
                                        If ChannelName.Trim <> Name.Trim Then
                                            'Name changed within HomeSeer.  Update this channel name override
                                            gLogManager.OutputHSLog("Detected device attribute change within HomeSeer.  Device " & HouseCode & DeviceCode & " (Idx:" & tmpDeviceIndex.ToString & " Changing ChannelNameOverride:" & ChannelNum & ") now has name: " & Name, 2)
                                            SaveStringSetting(DeviceKey, "ChannelName" & ChannelNum.ToString, Name)
                                        End If
                                    ElseIf ChannelName = "" And gDevice(tmpDeviceIndex).DevClass.NumGroups > 1 Then  'No ChannelName override and multi-channel dev
                                        If ConcatName.Trim <> Name.Trim Then
                                            'Name Changed within HomeSeer.  Create channel name override for this device
                                            gLogManager.OutputHSLog("Detected device attribute change within HomeSeer.  Device " & HouseCode & DeviceCode & " (Idx:" & tmpDeviceIndex.ToString & " Adding ChannelNameOverride:" & ChannelNum & ") now has name: " & Name, 2)
                                            SaveStringSetting(DeviceKey, "ChannelName" & ChannelNum.ToString, Name)
                                        End If
                                    Else 'Single Channel device with no ChannelName Override
                                        ' A single-channel device uses DeviceName as its full
                                        ' name, so the rename is saved there directly.
                                        If ConcatName.Trim <> Name.Trim Then
                                            'Device name changed within HomeSeer. Save it for the device
                                            gLogManager.OutputHSLog("Detected device attribute change within HomeSeer.  Device " & HouseCode & DeviceCode & " (Idx:" & tmpDeviceIndex.ToString & ") now has name: " & Name, 2)
                                            SaveStringSetting(DeviceKey, "DeviceName", Name)
                                        End If
                                    End If

                                    'Update the location only for the first channel, since a location change
                                    ' on a multi-channel device is also applied to its child devs
                                    If DeviceLocation.Trim <> Location.Trim And ChannelNum = 1 Then
                                        'location changed within HomeSeer.  Save it to this device here.
                                        gLogManager.OutputHSLog("Detected device attribute change within HomeSeer.  Device " & HouseCode & DeviceCode & " (Idx:" & tmpDeviceIndex.ToString & ") now has location: " & Location, 2)
                                        ' There is one DeviceLocation per INSTEON device, and
                                        ' CreateDevices gives it to every channel, so only channel
                                        ' 1 writes it back.
                                        SaveStringSetting(DeviceKey, "DeviceLocation", Location)
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ' The exception is logged and not rethrown, so a failed lookup ends this
                        ' event only.
                        gLogManager.OutputHSLog("Failure attempting to handle EV_TYPE_CONFIG_CHANGE for ref " & parms(3) & ": " & ex.ToString, 2)
                    End Try
                End If
            End If
        End If
    End Sub
    '************************

    'DISCOVERY
    Public Sub CreateDevices(ByVal ForceCreate As Boolean)
        ' DevPointer receives each device found or created by LocateOrCreateHSDeviceByID and is
        ' then used to set that device's attributes.
        Dim DevPointer As Object = New Object
        Dim DevEnumerator As Object
        Dim LocalIndex As Integer
        Dim gIOEnabled As Boolean
        Dim tmpCodeLocked As Boolean
        Dim atleastone As Boolean
        Dim DeviceNum As Short
        Dim DeviceID As String
        Dim tmpName As String
        Dim tmpLocation As String
        Dim rootName As String
        Dim Device_Type As String
        ' Collects the ref of every device and group touched in this pass. Slots from 1 upward are
        ' used, because i is incremented before each store.
        Dim KnownRef(1024) As Long
        Dim i As Integer
        Dim x As Integer
        Dim j As Integer
        Dim SpecificChannelName As String
        Dim FullDeviceName As String
        Dim DeviceCreatedFlag As Boolean


        gLogManager.OutputHSLog("In CreateDevices", 3)
        Try

            ' These flags are set before any device is touched. Polling is saved in the local
            ' gIOEnabled and switched off, and the Finally block restores all three even when an
            ' exception occurs.
            gIgnoreSetIO = True
            gInCreateDevices = True
            gIOEnabled = gPollingEnabled
            gPollingEnabled = False
            ' Both tables are reloaded before the loops that read gNumDevices, gDevice, gNumGroups
            ' and gGroup.
            LoadInsteonDeviceTable()
            LoadInsteonGroupTable()

            gDeviceHouseCode = New util.HouseCodeManager("Config", "DeviceBaseCode", 1)
            ' j counts existing HomeSeer records that were matched. i counts refs stored in
            ' KnownRef and keeps running across both loops.
            j = 0
            i = 0
            For DeviceNum = 1 To gNumDevices
                Dim DeviceKey As String = "Device " + Trim(Str(DeviceNum))
                DeviceID = GetStringSetting(DeviceKey, "DeviceID", "")
                tmpName = GetStringSetting(DeviceKey, "DeviceName", "")
                tmpLocation = GetStringSetting(DeviceKey, "DeviceLocation", "")
                Device_Type = GetStringSetting(DeviceKey, "DeviceType", "")
                gDevice(DeviceNum).NeedsPoll = False

                ' Each configured device gets its LastContact reset to the current time on every
                ' run.
                SaveDateSetting(DeviceKey, "LastContact", Now)

                ' One HomeSeer device is made per group of the INSTEON device. Str(2) yields " 2",
                ' so the ID reads "Grp: 2" with the space included. Changing this format would
                ' stop existing records from matching, and they would then be deleted as
                ' unreferenced.
                For x = 1 To gDevice(DeviceNum).DevClass.NumGroups
                    'Channel ID for HS
                    rootName = "Insteon ID:" & DeviceID & " Grp:" & Str(x)
                    'Add HomeSeer device
                    If gDevice(DeviceNum).DevClass.NumGroups > 1 Then
                        'The Insteon device has multiple channels - retrieve the channel name override if any
                        SpecificChannelName = GetStringSetting(DeviceKey, "ChannelName" & x.ToString, "")
                        ' A per-channel override name takes precedence; otherwise the name is
                        ' "DeviceName - GroupName". HSEvent relies on this same rule to detect
                        ' renames.
                        If SpecificChannelName.Length > 0 Then
                            FullDeviceName = SpecificChannelName
                        Else
                            FullDeviceName = tmpName + " - " + gDevice(DeviceNum).DevClass.GroupName(x)
                        End If
                    Else  'No channels on Insteon Device
                        FullDeviceName = tmpName
                    End If

                    ' A False result is counted as an existing record that was found and updated,
                    ' as the log line after the loop reports.
                    DeviceCreatedFlag = gDeviceHouseCode.LocateOrCreateHSDeviceByID(rootName, FullDeviceName, DevPointer)
                    If (Not DeviceCreatedFlag) Then j = j + 1
                    ' The codes are stored per channel so a HomeSeer house and unit code can later
                    ' be mapped back to this device and channel.
                    gDevice(DeviceNum).UnitCode(x) = DevPointer.dc
                    gDevice(DeviceNum).HouseCode(x) = DevPointer.hc

                    ' Only channel 1 can be dimmable; the other channels of a multi-channel device
                    ' are always non-dimmable.
                    If (x = 1) Then
                        DevPointer.can_dim = gDevice(DeviceNum).DevClass.CanDim
                    Else
                        DevPointer.can_dim = False
                    End If

                    If (DevPointer.can_dim = True) Then
                        ' 57344 is &HE000 and sets bits 13 to 15. On the non-dimming path, 49152
                        ' (&HC000) sets bits 14 and 15, and And -8193 (Not &H2000) clears bit 13.
                        DevPointer.misc = (DevPointer.misc Or 57344)
                        DevPointer.can_dim = True
                    Else
                        DevPointer.can_dim = False
                        DevPointer.misc = (DevPointer.misc Or 49152)
                        DevPointer.misc = (DevPointer.misc And -8193)
                    End If
                    DevPointer.name = FullDeviceName

                    DevPointer.location = tmpLocation
                    DevPointer.status_support = True
                    ' iomisc holds the same ID string used to locate this device on the next run
                    ' and shown in the deletion log.
                    DevPointer.iomisc = rootName
                    DevPointer.dev_type_string = "Insteon " + gDevice(DeviceNum).DevClass.DeviceDescription + " " + gDevice(DeviceNum).DevClass.GroupName(x)
                    DevPointer.interface = "Insteon"
                    DevPointer.iotype = 1
                    i = i + 1
                    KnownRef(i) = DevPointer.ref
                Next
            Next
            gLogManager.OutputHSLog(Trim(Str(j)) & " Matching HS device records were found and updated for the Insteon device database.", 3)

            ' The group manager is created after the device manager, so the device manager's codes
            ' can be checked for a clash below.
            gGroupHouseCode = New util.HouseCodeManager("Config", "GroupBaseCode", 1)
            If gGroupHouseCode.GetInitialHouseCode <> "" Then 'If no housecodes are available for assigning then an empty string is returned
                ' If the group base code is one the device manager owns, a new base code is forced
                ' so groups and devices do not share house codes.
                If gDeviceHouseCode.IsThisOneOfMyHouseCodes(gGroupHouseCode.GetInitialHouseCode) Then
                    'OK - Time to change the group base housecode.
                    gLogManager.OutputHSLog("WARNING: Group base house code is used by the device house code manager, ** ASSIGNING NEW GROUP BASE HOUSE CODE **", 1)
                    gGroupHouseCode.ForceNewBaseHouseCode()
                End If
            End If


            j = 0
            For DeviceNum = 1 To gNumGroups
                Dim DeviceKey As String = "Group " + Trim(Str(DeviceNum))

                'if group 255 (an insteon thing, not homeseer), device 1 = printer, 2 = console; for mon insteon_line set it to 1
                If gGroup(DeviceNum).GroupNum <> PAGE_REPORT_INFO Then
                    ' The PAGE_REPORT_INFO group gets a fixed name and location instead of values
                    ' from the settings.
                    tmpName = GetStringSetting(DeviceKey, "GroupName", "")
                    tmpLocation = GetStringSetting(DeviceKey, "GroupLocation", "")
                Else
                    tmpName = "All Devices"
                    tmpLocation = "Global Insteon"
                End If

                'Create HomeSeer Device
                rootName = "Insteon PLC Group ID:" & gGroup(DeviceNum).GroupNum
                ' Group IDs append GroupNum directly, without Str, so they carry no leading space.
                DeviceCreatedFlag = gGroupHouseCode.LocateOrCreateHSDeviceByID(rootName, tmpName, DevPointer)
                If (Not DeviceCreatedFlag) Then j = j + 1
                gGroup(DeviceNum).UnitCode = DevPointer.dc
                gGroup(DeviceNum).HouseCode = DevPointer.hc

                DevPointer.misc = (DevPointer.misc Or 49152)
                ' The value list pairs each label with its value, using Chr(2) between label and
                ' value and Chr(1) between entries. For example, "On" is 1, "Off" is 2, "Ramp
                ' Stop" is 7 and "Any Value" is 999.
                hs.DeviceValuesAdd(DevPointer.hc & DevPointer.dc, "~None" & Chr(2) & "0" & Chr(1) & "On" & Chr(2) & "1" & Chr(1) & "Off" & Chr(2) & "2" & _
                Chr(1) & "Brighten 1 Step" & Chr(2) & "3" & Chr(1) & "Dim 1 Step" & Chr(2) & "4" & Chr(1) & "Start Ramp Bright" & Chr(2) & "5" & Chr(1) & "Start Ramp Dim" & _
                Chr(2) & "6" & Chr(1) & "Ramp Stop" & Chr(2) & "7" & Chr(1) & "Any Value" & Chr(2) & "999", True)

                DevPointer.can_dim = False

                DevPointer.name = tmpName
                DevPointer.location = tmpLocation
                DevPointer.status_support = True
                DevPointer.iomisc = rootName
                DevPointer.dev_type_string = "Insteon Group/Scene"
                DevPointer.interface = "Insteon"
                DevPointer.iotype = 1
                i = i + 1
                KnownRef(i) = DevPointer.ref
            Next
            gLogManager.OutputHSLog(Trim(Str(j)) & " Matching HS device records were found and updated for the Insteon group database.", 3)

            ' Cleanup runs only after both loops, when KnownRef is complete. Any "Insteon" device
            ' whose ref is not found by the linear scan of KnownRef is deleted.
            DevEnumerator = hs.GetDeviceEnumerator

            Do While Not DevEnumerator.Finished
                'find only my devices
                DevPointer = DevEnumerator.GetNext
                If Not DevPointer Is Nothing Then
                    If DevPointer.interface = "Insteon" Then
                        tmpCodeLocked = False
                        For x = 1 To i
                            If DevPointer.ref = KnownRef(x) Then tmpCodeLocked = True
                        Next
                        If Not tmpCodeLocked Then
                            gLogManager.OutputHSLog("Deleted " + DevPointer.iomisc + " because it is was present in the HS database as ours but not actually referenced.", 3)
                            hs.DeleteDevice(DevPointer.ref)
                        End If
                    End If
                End If
            Loop

            ' VB's Or evaluates both operands, so both managers update their counts.
            atleastone = gGroupHouseCode.UpdateDeviceCounts Or gDeviceHouseCode.UpdateDeviceCounts

        Catch ex As Exception
            ' Errors are reported rather than rethrown, and the Finally block still restores the
            ' flags and polling.
            gLogManager.ReportError("CreateDevices", ex)
        Finally
            gIgnoreSetIO = False
            gInCreateDevices = False
            gPollingEnabled = gIOEnabled
            gLogManager.OutputHSLog("Exit CreateDevices", 3)
        End Try
    End Sub

    Private Sub InitDevices()
        ' InitDevices always passes True for ForceCreate.
        CreateDevices(True)
    End Sub

    Public Function GetDeviceOnLevel(ByVal DeviceIndex As Integer) As Integer
        ' Non-dimmable devices always turn on at 100.
        If Not gDevice(DeviceIndex).DevClass.CanDim Then Return 100
        ' When bit value 2 of ResumeDim is set, the last on level is reused. For example, a
        ' ResumeDim of 3 gives 3 And 2 = 2.
        If (Val(QueryDeviceSpecialValue(DeviceIndex, "ResumeDim", "0")) And 2) > 0 Then Return gLastOnLevel(DeviceIndex)
        ' DefaultOnLevel is on a 0 to 254 scale and is converted to a percentage: 254 gives 100,
        ' 127 gives 50, and a missing value defaults to 254.
        GetDeviceOnLevel = Val(QueryDeviceSpecialValue(DeviceIndex, "DefaultOnLevel", "254")) * 100 / 254
    End Function


End Class
