' Handles each form post from the web configuration pages and turns it into settings writes,
' device and group changes, or queued background jobs. GetFormData first splits the posted data
' into the class-level lPairs count and tPair name/value array, and the "pageindex" field then
' picks which page handler reads them. Each handler walks the pairs in posted order, gathering
' field values into locals and acting when it reaches the "button" pair, so an action sees only
' fields posted before the button. Handlers choose the next page through gHTMLSetupPage, leave a
' message in gHTMLInfoMessage and a return page in gHTMLInfoContinue for the info and progress
' pages, and start long work through a fresh BackgroundUpdate held in gBkUpdate. Selections made
' on the device and group lists reach later posts through gHTMLSelectedArray and gHTMLDevice.
Option Strict Off
Option Explicit On

Partial Public Class HSPI
#Region "Web Page Support Procedures"
    ''' <summary>
    ''' Always returns the result of GenPage("config"). Any exception raised in a handler is logged
    ''' through ReportError and the page is still generated, with whatever global state was set
    ''' before the failure.
    ''' </summary>
    Function PagePut(ByRef data As String) As String
        Dim pIndex, logLevel, hops, NumRetries, timeout, jdx As Integer
        Dim idx2, kdx, grp As Integer
        Dim idx As Short
        Dim TempDevice As Integer
        ' Starts False because an HTML checkbox is posted only when it is ticked. The
        ' "cleanupcheck" pair sets it True, so an unticked box is saved as False.
        Dim DevCleanupFlag As Boolean = False
        Dim LinkFilter As Integer
        Dim GroupFilter As Integer
        Dim tId1, tId2, tId3 As String
        Dim tName, tLocation As String
        Dim tID As String
        Dim DevAddress As String
        Dim KeyVal, ValIdx, ID As Integer
        Dim LookFor As String
        Dim GroupArray() As Boolean
        Dim LinkArray() As Boolean
        Dim OnLevel() As Integer
        Dim RampRate() As Integer
        Dim NumSelected As Integer
        Dim SortedList As Collections.SortedList
        Dim LocName As String
        Dim TempBool2 As Boolean = False
        Dim NumDevices As Integer
        Dim ErrMsg As String

        tName = ""
        tLocation = ""
        DevAddress = ""
        tID = ""
        ' The four working arrays run from 0 to 512. The group editors index them from 1 by
        ' KeyVal, one slot per controller group, and the link remover indexes LinkArray by link
        ' number, so 512 is the highest slot either can address.
        ReDim GroupArray(512)
        ReDim LinkArray(512)
        ReDim OnLevel(512)
        ReDim RampRate(512)

        ' Posted channel names for the edited device, indexed by group number from 1. Slots with
        ' no "group_nameN" field stay Nothing, which VB string comparison treats as equal to "",
        ' so a missing field matches an empty stored name.
        Dim NewGroups(512) As String

        Try
            ' parse the returned data
            HTMLPublic.GetFormData(data, lPairs, tPair)

            ' get the post page index
            pIndex = 0
            ' If pageindex appears more than once, the last one wins. A missing or non-numeric
            ' value leaves 0, because Val returns 0, and routes the post to the main configuration
            ' handler.
            For idx = 0 To lPairs - 1
                Select Case tPair(idx).Name
                    Case "pageindex"
                        pIndex = Val(tPair(idx).Value)
                End Select
            Next

            NumDevices = GetIntSetting("Config", "NumDevices", 0)

            ' Starting from the saved filter indexes lets "Set Filter" re-save the current value
            ' when the post carries no locationfilter field.
            LinkFilter = GetIntSetting("Config", "DeviceLocationFilterIndex", 0)
            GroupFilter = GetIntSetting("Config", "GroupLocationFilterIndex", 0)
            ' Pages 0 to 4 appear here as literals and the others as named constants. The same
            ' numbers are assigned to gHTMLSetupPage for navigation: 0 is the main page, 1 the
            ' device list, 2 the group list, 3 the group editor and 4 the add-group page.
            Select Case pIndex
                Case 0
                    ' this is on the configuration page
                    For idx = 0 To lPairs - 1
                        Select Case tPair(idx).Name
                            Case "loglevel"
                                ' logLevel, hops, NumRetries and timeout default to 0 and are set
                                ' only when their field comes before the button pair, so a missing
                                ' field is saved as 0.
                                logLevel = Val(tPair(idx).Value)
                            Case "hopsallowed"
                                hops = Val(tPair(idx).Value)
                            Case "numretries"
                                NumRetries = Val(tPair(idx).Value)
                            Case "timeout"
                                timeout = Val(tPair(idx).Value)
                            Case "cleanupcheck"
                                DevCleanupFlag = True
                            Case "button"
                                Select Case tPair(idx).Value
                                    Case "Manage Devices"
                                        gHTMLSetupPage = 1
                                    Case "Manage Groups"
                                        gHTMLSetupPage = 2
                                    Case "Save Changes On This Page"
                                        gLogManager.OutputHSLog("Submit Changes Selected", 3)
                                        ' save the new settings
                                        SaveIntSetting("Config", "MaxHops", hops)
                                        gHops = hops
                                        SaveIntSetting("Config", "NumRetries", NumRetries)
                                        gLLRetries = NumRetries
                                        SaveIntSetting("Config", "WaitTimeout", timeout)
                                        gWaitTimeout = timeout
                                        SaveIntSetting("Config", "DetailedLog", logLevel)
                                        SaveBoolSetting("Config", "DoCleanups", DevCleanupFlag)
                                        gLogManager.ResetLogLevel()
                                        LoadGlobalConfigs()

                                        ' show a page with the result
                                        gHTMLInfoMessage = "Your settings have been saved."
                                        ' Continue on PAGE_REPORT_INFO sends the user to
                                        ' gHTMLInfoContinue, here 0, the main configuration page.
                                        gHTMLSetupPage = PAGE_REPORT_INFO
                                        gHTMLInfoContinue = 0

                                    ' DevAddress is still "" at this point, so job 12 is queued
                                    ' with an empty device address. The job data is set before
                                    ' StartJob is called.
                                    Case "Hardware Reset and Reprogram Interface"
                                        gLogManager.OutputHSLog("Completely Reset Interface Selected", 3)
                                        ' move to a page with progress and queue up the interface action
                                        gBkUpdate = New BackgroundUpdate(Me)
                                        gBkUpdate.SetDeviceJobData(DevAddress)
                                        gBkUpdate.StartJob(12)
                                        gHTMLSetupPage = PAGE_PROGRESS
                                        gHTMLInfoContinue = 0
                                    Case "Update Insteon Interface Address Database"
                                        ' Follows the same pattern as the reset, with job 13 and
                                        ' an empty device address; Continue afterwards returns to
                                        ' page 0.
                                        gBkUpdate = New BackgroundUpdate(Me)
                                        gBkUpdate.SetDeviceJobData(DevAddress)
                                        gBkUpdate.StartJob(13)
                                        gHTMLSetupPage = PAGE_PROGRESS
                                        gHTMLInfoContinue = 0
                                    Case "Program Replacement/Swapped Interface"
                                        ' Only moves to the interface replacement page; the new
                                        ' address is posted and acted on by the PAGE_REPLACE_PLC
                                        ' handler.
                                        gHTMLSetupPage = PAGE_REPLACE_PLC
                                    Case "Generate Support Log File"
                                        ' write a full list of all addresses
                                        Interface_DumpLinkTable()
                                        gLogManager.ReportError("Forced error / log generation")
                                        gHTMLInfoMessage = "A report was generated and is located in your BravoBex config directory as 'INSTEON Error report.log'.  Please email it to technical support or post it to the BravoBex Insteon support forums as requested."
                                        gHTMLSetupPage = PAGE_REPORT_INFO
                                        gHTMLInfoContinue = 0
                                End Select
                        End Select
                    Next
                Case 1
                    ' this is on the devices configuration with the list of devices and all controls
                    For idx2 = 1 To UBound(gHTMLSelectedArray)
                        gHTMLSelectedArray(idx2) = False
                    Next
                    For idx = 0 To lPairs - 1
                        ' Each pair is tested against "devicecheck1" through "devicecheck" &
                        ' gNumDevices; Str puts a leading space before positive numbers, hence the
                        ' Trim. NumSelected counts the matching pairs, and gHTMLDevice ends as the
                        ' last index matched in posted order, which is the device Edit uses when
                        ' exactly one is ticked.
                        For idx2 = 1 To gNumDevices
                            If tPair(idx).Name = "devicecheck" & Trim(Str(idx2)) Then
                                gHTMLSelectedArray(idx2) = True
                                ' store the device number for the button press later
                                gHTMLDevice = idx2
                                gLogManager.OutputHSLog("Device index " & idx2 & " was selected.", 2)
                                NumSelected = NumSelected + 1
                            End If
                        Next
                    Next
                    For idx = 0 To lPairs - 1
                        Select Case tPair(idx).Name
                            Case "locationfilter"
                                LinkFilter = Val(tPair(idx).Value)
                            Case "button"
                                Select Case tPair(idx).Value
                                    Case "Main Configuration Page"
                                        ' Only the button pair matters here; the checkbox flags
                                        ' set above are kept even when leaving the list.
                                        gHTMLSetupPage = 0
                                    Case "Add a New Insteon Device"
                                        gLogManager.OutputHSLog("Manual Add Selected", 3)
                                        gHTMLSetupPage = PAGE_ADD_DEVICE
                                    Case "Tap-Add New Insteon Devices"
                                        gLogManager.OutputHSLog("Tap-Add Selected", 3)
                                        ' Tap-add mode starts here and stays on until "Done
                                        ' Tap-Adding Devices" on PAGE_TAPADD_PROGRESS calls
                                        ' EndTapAddMode.
                                        BeginTapAddMode()
                                        gHTMLSetupPage = PAGE_TAPADD_PROGRESS
                                    Case "Map Device Interconnections"
                                        gHTMLSetupPage = PAGE_DETECT_NWAY
                                    Case "Update programming on all new and updated devices"
                                        gLogManager.OutputHSLog("Refresh All Links Selected", 3)
                                        ' Job 6 receives an empty address. gHTMLInfoContinue 1
                                        ' returns the user to the device list when Continue is
                                        ' pressed on the progress page.
                                        DevAddress = ""
                                        gBkUpdate = New BackgroundUpdate(Me)
                                        gBkUpdate.SetDeviceJobData(DevAddress)
                                        gBkUpdate.StartJob(6)
                                        gHTMLSetupPage = PAGE_PROGRESS
                                        gHTMLInfoContinue = 1
                                    Case "Delete Selected Device(s)"
                                        gLogManager.OutputHSLog("Delete Device(s) Selected", 3)
                                        ' Nothing is deleted yet; the confirm page acts on the
                                        ' selection flags set above.
                                        gHTMLSetupPage = PAGE_CONFIRM_DEVICE_DELETE

                                    Case "Edit Selected Device"
                                        ' NumSelected counts only the checkbox pairs seen in this
                                        ' post, so both zero and several ticks produce the message
                                        ' instead of the edit page.
                                        If NumSelected <> 1 Then
                                            gHTMLInfoMessage = "You must select one device using the checkboxes."
                                            gHTMLSetupPage = PAGE_REPORT_INFO
                                            gHTMLInfoContinue = 1
                                        Else
                                            gHTMLSetupPage = PAGE_EDIT_DEVICE
                                        End If

                                    Case "Set Filter"
                                        ' LinkFilter holds the posted locationfilter value if that
                                        ' pair came before the button, and otherwise the saved
                                        ' value read at the top.
                                        SaveIntSetting("Config", "DeviceLocationFilterIndex", LinkFilter)
                                        gHTMLSetupPage = 1
                                End Select

                        End Select

                    Next
                ' Acts on the flags kept in gHTMLSelectedArray from the device-list post; this
                ' post carries only the Yes or No button.
                Case PAGE_CONFIRM_DEVICE_DELETE
                    ' this is on the confirm device delete page
                    For idx = 0 To lPairs - 1
                        Select Case tPair(idx).Name
                            Case "button"
                                Select Case tPair(idx).Value
                                    Case "Yes"
                                        ' actually lets do the device(s) delete now
                                        For ID = MAX_LINKS_SUPPORTED To 1 Step -1
                                            If gHTMLSelectedArray(ID) = True Then
                                                tId1 = "Device " & Trim(Str(ID))
                                                ' The device address is read from its "Device N"
                                                ' settings section before the registry delete below,
                                                ' since every removal call needs it.
                                                tID = GetStringSetting(tId1, "DeviceID", "")
                                                gLogManager.OutputHSLog("Delete Insteon device #" & Str(ID) & ", ID " & tID, 2)

                                                ' remove all links to this device on the interface
                                                Interface_RemoveRecord(tID, 1, True)

                                                ' get any group association addresses and remove the remote end as well
                                                For grp = 1 To gDevice(ID).DevClass.NumGroups
                                                    ' For groups 2 and up, the device's own record for
                                                    ' that group is removed. When GroupLinkAddresses
                                                    ' holds a value greater than -1, a second record
                                                    ' keyed by that value is removed, with False as the
                                                    ' third argument.
                                                    If grp > 1 Then
                                                        Interface_RemoveRecord(tID, grp, True)
                                                        If gDevice(ID).DevClass.GroupLinkAddresses(grp) > -1 Then
                                                            Interface_RemoveRecord(tID, gDevice(ID).DevClass.GroupLinkAddresses(grp), False)
                                                        End If
                                                    End If
                                                Next

                                                ' Deletes from the registry first and then from the
                                                ' groups by address; both happen before
                                                ' CreateDevices.
                                                DeleteInsteonDeviceFromReg(ID)
                                                DeleteInsteonDeviceFromGroups(tID)
                                                ' CreateDevices(True) runs once per deleted device,
                                                ' inside the loop, after both the registry and group
                                                ' deletes for that device.
                                                CreateDevices(True)


                                            End If
                                        Next
                                        ' lets kick back to the configuration page
                                        gHTMLInfoMessage = "The selected devices(s) were deleted from your configuration."
                                        gHTMLSetupPage = PAGE_REPORT_INFO
                                        gHTMLInfoContinue = 1
                                    ' Declining leaves the selection flags set and returns to the
                                    ' device list.
                                    Case "No"
                                        gHTMLSetupPage = 1
                                End Select
                        End Select
                    Next

                Case 2
                    ' this is on the groups configuration with the list of groups and all controls
                    For kdx = 1 To gNumGroups - 1
                        gHTMLSelectedArray(kdx) = False
                    Next
                    For idx = 0 To lPairs - 1
                        For idx2 = 1 To gNumGroups - 1
                            If tPair(idx).Name = "groupcheck" & Trim(Str(idx2)) Then
                                gHTMLSelectedArray(idx2) = True
                                ' store the group number for the button press later
                                gHTMLDevice = idx2
                                gLogManager.OutputHSLog("Group index " & idx2 & " was selected.", 2)
                                NumSelected = NumSelected + 1
                            End If
                        Next
                    Next
                    For idx = 0 To lPairs - 1
                        Select Case tPair(idx).Name
                            Case "locationfilter"
                                ' Like the device list, the posted filter is kept only in a local
                                ' and is saved only when "Set Filter" is the button.
                                GroupFilter = Val(tPair(idx).Value)
                            Case "button"
                                Select Case tPair(idx).Value
                                    Case "Main Configuration Page"
                                        gHTMLSetupPage = 0
                                    Case "Add a new Insteon Group"
                                        gHTMLSetupPage = 4
                                    Case "Delete Selected Group"
                                        gLogManager.OutputHSLog("Delete Group Selected", 3)
                                        ' Delete, like Edit, requires exactly one ticked group;
                                        ' the message page then returns to the group list (2).
                                        If NumSelected <> 1 Then
                                            gHTMLInfoMessage = "You must select one group using the checkboxes."
                                            gHTMLSetupPage = PAGE_REPORT_INFO
                                            gHTMLInfoContinue = 2
                                        Else
                                            gHTMLSetupPage = PAGE_CONFIRM_GROUP_DELETE
                                        End If

                                    Case "Edit Selected Group"
                                        If NumSelected <> 1 Then
                                            gHTMLInfoMessage = "You must select one group using the checkboxes."
                                            gHTMLSetupPage = PAGE_REPORT_INFO
                                            gHTMLInfoContinue = 2
                                        Else
                                            ' The group editor posts back as page 3, which passes
                                            ' gHTMLDevice to job 4 as the group number.
                                            gHTMLSetupPage = 3
                                        End If

                                    Case "Set Filter"
                                        SaveIntSetting("Config", "GroupLocationFilterIndex", GroupFilter)
                                        gHTMLSetupPage = 2
                                End Select

                        End Select

                    Next
                Case PAGE_CONFIRM_GROUP_DELETE
                    ' this is on the confirm group delete page
                    For idx = 0 To lPairs - 1
                        Select Case tPair(idx).Name
                            Case "button"
                                Select Case tPair(idx).Value
                                    Case "Yes"
                                        ' actually lets do the group(s) delete now
                                        For ID = MAX_LINKS_SUPPORTED To 1 Step -1
                                            If gHTMLSelectedArray(ID) = True Then
                                                ' create a background job to delete the group(s)
                                                gBkUpdate = New BackgroundUpdate(Me)
                                                gBkUpdate.SetGroupJobData(0, "", "Deleted", "Deleted", ID)
                                                gBkUpdate.StartJob(4)
                                                gHTMLSetupPage = PAGE_PROGRESS
                                                gHTMLInfoContinue = 2
                                            End If
                                        Next

                                    Case "No"
                                        gHTMLSetupPage = 2

                                End Select
                        End Select
                    Next
                ' This page accepts only the return button; any other posted field is ignored.
                Case PAGE_DETECT_NWAY
                    For idx = 0 To lPairs - 1
                        Select Case tPair(idx).Name
                            Case "button"
                                Select Case tPair(idx).Value
                                    Case "Main Configuration Page"
                                        gHTMLSetupPage = 0
                                End Select

                        End Select
                    Next
                Case 3
                    ' ok, this is from the group configuration page and has the options for devices that can control this group
                    SortedList = New Collections.SortedList

                    ' sort the devices by location and name
                    For jdx = 1 To gNumDevices
                        LocName = ""
                        DevAddress = "Device " & Trim(Str(jdx))
                        tName = GetStringSetting(DevAddress, "DeviceName", "")
                        tLocation = GetStringSetting(DevAddress, "DeviceLocation", "")
                        LocName = tLocation & " " & tName & jdx.ToString
                        SortedList.Add(LocName, jdx)
                    Next

                    ' KeyVal numbers every group of every device whose class CanControl, in sorted
                    ' order from 1. For example, sorted devices A (CanControl, 2 groups), B
                    ' (cannot control) and C (CanControl, 1 group) give A's groups keys 1 and 2
                    ' and C's group key 3. This pass only clears GroupArray; OnLevel and RampRate
                    ' stay 0 unless posted.
                    KeyVal = 0
                    For jdx = 1 To gNumDevices
                        ValIdx = SortedList.GetByIndex(jdx - 1)
                        If gDevice(ValIdx).DevClass.CanControl Then
                            For kdx = 1 To gDevice(ValIdx).DevClass.NumGroups
                                KeyVal = KeyVal + 1
                                GroupArray(KeyVal) = False
                            Next
                        Else
                            ' we dont do anything on this device
                        End If
                    Next
                    ' The same numbering walk is repeated for every posted pair, so
                    ' "grpparticipateK", "onlevelK" and "ramprateK" map to key K. The field names
                    ' must have been generated in this same device order for the keys to line up.
                    For idx = 0 To lPairs - 1
                        KeyVal = 0
                        For jdx = 1 To gNumDevices
                            ValIdx = SortedList.GetByIndex(jdx - 1)
                            If gDevice(ValIdx).DevClass.CanControl Then
                                For kdx = 1 To gDevice(ValIdx).DevClass.NumGroups
                                    KeyVal = KeyVal + 1
                                    If tPair(idx).Name = "grpparticipate" & Trim(Str(KeyVal)) Then
                                        GroupArray(KeyVal) = True
                                    ElseIf tPair(idx).Name = "onlevel" & Trim(Str(KeyVal)) Then
                                        OnLevel(KeyVal) = Val(tPair(idx).Value)
                                    ElseIf tPair(idx).Name = "ramprate" & Trim(Str(KeyVal)) Then
                                        ' The posted ramp value is scaled by 100/31 and stored in
                                        ' an Integer, which rounds: 31 gives 100, 15 gives 48.39
                                        ' stored as 48, and 0 gives 0.
                                        RampRate(KeyVal) = Val(tPair(idx).Value) * 100 / 31
                                    End If
                                Next
                            Else
                                ' we dont do anything on this device
                            End If
                        Next
                        ' tName and tLocation still hold the last sorted device's setting values
                        ' from the sort loop until the posted name and location pairs replace
                        ' them, so those fields must come before the button.
                        Select Case tPair(idx).Name
                            Case "name"
                                tName = tPair(idx).Value
                            Case "location"
                                tLocation = tPair(idx).Value
                            Case "button"
                                Select Case tPair(idx).Value
                                    Case "Return to Group Listing"
                                        gHTMLSetupPage = 2
                                    Case "Save Changes And Reprogram Group"
                                        gLogManager.OutputHSLog("Save Changes and Reprogram Group Selected", 3)
                                        ' user wants to setup / reprogram this guy right now.
                                        tId1 = ""
                                        ' tId1 and NumSelected are reused here: tId1 becomes the
                                        ' link list and NumSelected counts its entries.
                                        NumSelected = 0
                                        KeyVal = 0
                                        For jdx = 1 To gNumDevices
                                            ValIdx = SortedList.GetByIndex(jdx - 1)
                                            If gDevice(ValIdx).DevClass.CanControl Then
                                                For kdx = 1 To gDevice(ValIdx).DevClass.NumGroups
                                                    KeyVal = KeyVal + 1
                                                    ' if the group is checked, add it to the list
                                                    If GroupArray(KeyVal) = True Then
                                                        ' add a control link
                                                        If tId1.Length > 0 Then
                                                            tId1 = tId1 & ","
                                                        End If
                                                        ' Each ticked key adds an entry of the form
                                                        ' address:button,onlevel,ramprate, with the button
                                                        ' number in hexadecimal and entries joined by
                                                        ' commas. For example, button 10, on level 255 and
                                                        ' ramp 100 append the device address followed by
                                                        ' ":A,255,100".
                                                        tId1 = tId1 & gDevice(ValIdx).InsteonAddress & ":" & Hex(gDevice(ValIdx).DevClass.GroupButtonNumber(kdx))
                                                        tId1 = tId1 & "," & Trim(Str(OnLevel(KeyVal)))
                                                        tId1 = tId1 & "," & Trim(Str(RampRate(KeyVal)))
                                                        NumSelected = NumSelected + 1
                                                    End If
                                                Next
                                            Else
                                                ' we dont do anything on this guy
                                            End If
                                        Next
                                        gBkUpdate = New BackgroundUpdate(Me)
                                        ' gHTMLDevice, the group chosen on the group list,
                                        ' identifies the group for job 4. After the progress page,
                                        ' Continue returns to the group editor, page 3.
                                        gBkUpdate.SetGroupJobData(NumSelected, tId1, tName, tLocation, gHTMLDevice)
                                        gBkUpdate.StartJob(4)
                                        gHTMLSetupPage = PAGE_PROGRESS
                                        gHTMLInfoContinue = 3

                                End Select
                        End Select
                    Next
                ' Builds the same sorted key numbering and link list as the group editor above,
                ' but passes -1 instead of a group number and starts job 3.
                Case 4
                    ' ok, this is from the group configuration page and has the options for devices that can control this group
                    SortedList = New Collections.SortedList

                    ' sort the devices by location and name
                    For jdx = 1 To gNumDevices
                        LocName = ""
                        DevAddress = "Device " & Trim(Str(jdx))
                        tName = GetStringSetting(DevAddress, "DeviceName", "")
                        tLocation = GetStringSetting(DevAddress, "DeviceLocation", "")
                        LocName = tLocation & " " & tName & jdx.ToString
                        SortedList.Add(LocName, jdx)
                    Next

                    KeyVal = 0
                    For jdx = 1 To gNumDevices
                        ValIdx = SortedList.GetByIndex(jdx - 1)
                        If gDevice(ValIdx).DevClass.CanControl Then
                            For kdx = 1 To gDevice(ValIdx).DevClass.NumGroups
                                KeyVal = KeyVal + 1
                                GroupArray(KeyVal) = False
                            Next
                        Else
                            ' we dont do anything on this device
                        End If
                    Next
                    For idx = 0 To lPairs - 1
                        KeyVal = 0
                        For jdx = 1 To gNumDevices
                            ValIdx = SortedList.GetByIndex(jdx - 1)
                            If gDevice(ValIdx).DevClass.CanControl Then
                                For kdx = 1 To gDevice(ValIdx).DevClass.NumGroups
                                    KeyVal = KeyVal + 1
                                    If tPair(idx).Name = "grpparticipate" & Trim(Str(KeyVal)) Then
                                        gLogManager.OutputHSLog("Setting GroupParticipate on index " & Str(KeyVal) & " to TRUE", 3)
                                        GroupArray(KeyVal) = True
                                    ElseIf tPair(idx).Name = "onlevel" & Trim(Str(KeyVal)) Then
                                        OnLevel(KeyVal) = Val(tPair(idx).Value)
                                    ElseIf tPair(idx).Name = "ramprate" & Trim(Str(KeyVal)) Then
                                        RampRate(KeyVal) = Val(tPair(idx).Value) * 100 / 31
                                    End If
                                Next
                            Else
                                ' we dont do anything on this device
                            End If
                        Next
                        Select Case tPair(idx).Name
                            Case "name"
                                tName = tPair(idx).Value
                            Case "location"
                                tLocation = tPair(idx).Value
                            Case "button"
                                Select Case tPair(idx).Value
                                    Case "Abort Add Group"
                                        gHTMLSetupPage = 2
                                    Case "Add And Program Group"
                                        gLogManager.OutputHSLog("Add Group Confirmation Selected", 3)
                                        ' user wants to add the group and setup devices right now
                                        tId1 = ""
                                        NumSelected = 0
                                        KeyVal = 0
                                        For jdx = 1 To gNumDevices
                                            ValIdx = SortedList.GetByIndex(jdx - 1)
                                            If gDevice(ValIdx).DevClass.CanControl Then
                                                For kdx = 1 To gDevice(ValIdx).DevClass.NumGroups
                                                    KeyVal = KeyVal + 1
                                                    If GroupArray(KeyVal) = True Then
                                                        ' add a control link
                                                        If tId1.Length > 0 Then
                                                            tId1 = tId1 & ","
                                                        End If
                                                        tId1 = tId1 & gDevice(ValIdx).InsteonAddress & ":" & Hex(gDevice(ValIdx).DevClass.GroupButtonNumber(kdx))
                                                        tId1 = tId1 & "," & Trim(Str(OnLevel(KeyVal)))
                                                        tId1 = tId1 & "," & Trim(Str(RampRate(KeyVal)))
                                                        NumSelected = NumSelected + 1
                                                    End If
                                                Next
                                            Else
                                                ' we dont do anything on this guy
                                            End If
                                        Next
                                        gBkUpdate = New BackgroundUpdate(Me)
                                        ' -1 stands where the editor passes an existing group
                                        ' number. Continue afterwards returns to the group list,
                                        ' not the editor.
                                        gBkUpdate.SetGroupJobData(NumSelected, tId1, tName, tLocation, -1)
                                        gBkUpdate.StartJob(3)
                                        gHTMLSetupPage = PAGE_PROGRESS
                                        gHTMLInfoContinue = 2

                                End Select
                        End Select
                    Next
                Case PAGE_TAPADD_PROGRESS

                    For idx = 0 To lPairs - 1
                        Select Case tPair(idx).Name
                            Case "button"
                                Select Case tPair(idx).Value
                                    Case "Done Tap-Adding Devices"
                                        ' Ends the tap-add mode started from the device list, then
                                        ' returns there.
                                        EndTapAddMode()
                                        gHTMLSetupPage = 1
                                End Select
                        End Select
                    Next
                Case PAGE_ADD_DEVICE

                    ' id1, id2 and id3 are joined with dots and uppercased to form the address, so
                    ' "ab", "cd" and "ef" become "AB.CD.EF".
                    For idx = 0 To lPairs - 1
                        Select Case tPair(idx).Name
                            Case "id1"
                                tId1 = tPair(idx).Value
                            Case "id2"
                                tId2 = tPair(idx).Value
                            Case "id3"
                                tId3 = tPair(idx).Value
                            Case "name"
                                tName = tPair(idx).Value
                            Case "location"
                                tLocation = tPair(idx).Value
                            Case "interval"
                                ' The "interval" field is parsed into TempDevice and passed to
                                ' AddNewRemoteDevice as its fourth argument.
                                TempDevice = Val(tPair(idx).Value)
                            Case "button"
                                Select Case tPair(idx).Value
                                    Case "Confirm Add Device"
                                        gLogManager.OutputHSLog("Confirm Add Device Selected", 3)
                                        DevAddress = tId1 & "." & tId2 & "." & tId3
                                        DevAddress = UCase(DevAddress)
                                        ' When ValidateInsteonAddress rejects the address, nothing
                                        ' is set, so gHTMLSetupPage keeps its previous value and
                                        ' no message is produced.
                                        If ValidateInsteonAddress(DevAddress) Then
                                            ErrMsg = AddNewRemoteDevice(DevAddress, tName, tLocation, TempDevice, True, "", "")
                                            ' An empty return from AddNewRemoteDevice is treated
                                            ' as success and queues job 1 for the new address. Any
                                            ' other text is shown as the message, and Continue
                                            ' then returns to the device list.
                                            If ErrMsg <> "" Then
                                                gHTMLInfoMessage = ErrMsg
                                                gHTMLSetupPage = PAGE_REPORT_INFO
                                                gHTMLInfoContinue = 1
                                            Else
                                                gBkUpdate = New BackgroundUpdate(Me)
                                                gBkUpdate.SetDeviceJobData(DevAddress)
                                                gBkUpdate.StartJob(1)
                                                gHTMLSetupPage = PAGE_PROGRESS
                                                gHTMLInfoContinue = 1
                                            End If
                                        End If
                                    Case "Abort Add Device"
                                        gHTMLSetupPage = 1
                                End Select
                        End Select
                    Next
                Case PAGE_EDIT_DEVICE

                    For idx = 0 To lPairs - 1
                        ' Channel name fields run from "group_name1" to "group_name" & NumGroups
                        ' for the device chosen on the device list, so gHTMLDevice must still
                        ' point at that device.
                        For kdx = 1 To gDevice(gHTMLDevice).DevClass.NumGroups
                            If tPair(idx).Name = "group_name" & kdx.ToString Then
                                NewGroups(kdx) = tPair(idx).Value
                            End If
                        Next
                        Select Case tPair(idx).Name
                            Case "name"
                                tName = tPair(idx).Value
                            Case "location"
                                tLocation = tPair(idx).Value
                            Case "interval"
                                TempDevice = Val(tPair(idx).Value)
                            Case "nosynccheck"
                                ' nosynccheck is a checkbox: present means True and absent leaves
                                ' False, and either value is saved as NoChannelSync.
                                TempBool2 = True
                            Case "button"
                                Select Case tPair(idx).Value
                                    Case "Save Changes"
                                        gLogManager.OutputHSLog("Edit Device Save Changes Selected", 3)
                                        tId1 = "Device " & Trim(Str(gHTMLDevice))
                                        SaveStringSetting(tId1, "DeviceName", tName)
                                        SaveStringSetting(tId1, "DeviceLocation", tLocation)
                                        SaveStringSetting(tId1, "PollingInterval", TempDevice)
                                        ' determine if any group names have changed
                                        If (gDevice(gHTMLDevice).DevClass.NumGroups > 1) Then
                                            ' determine if the name changed
                                            For jdx = 1 To gDevice(gHTMLDevice).DevClass.NumGroups
                                                LookFor = GetStringSetting(tId1, "ChannelName" & jdx.ToString, "")
                                                If LookFor <> NewGroups(jdx) Then
                                                    ' something changed
                                                    If NewGroups(jdx) <> gDevice(gHTMLDevice).DevClass.GroupName(jdx) Then
                                                        SaveStringSetting(tId1, "ChannelName" & jdx.ToString, NewGroups(jdx))
                                                    Else
                                                        SaveStringSetting(tId1, "ChannelName" & jdx.ToString, "")
                                                    End If
                                                End If
                                            Next
                                        End If
                                        SaveBoolSetting(tId1, "NoChannelSync", TempBool2)

                                        ' CreateDevices(True) runs after all settings writes, and
                                        ' the edit page is shown again.
                                        CreateDevices(True)
                                        gHTMLSetupPage = PAGE_EDIT_DEVICE

                                    Case "Re-Read Device Links and Settings"
                                        gLogManager.OutputHSLog("Read Device Links and Settings Selected", 3)
                                        DevAddress = gDevice(gHTMLDevice).InsteonAddress
                                        ' start program now
                                        gBkUpdate = New BackgroundUpdate(Me)
                                        gBkUpdate.SetDeviceJobData(DevAddress)
                                        ' Job 2 is queued for the device's current address;
                                        ' Continue afterwards returns to the edit page.
                                        gBkUpdate.StartJob(2)
                                        gHTMLSetupPage = PAGE_PROGRESS
                                        gHTMLInfoContinue = PAGE_EDIT_DEVICE
                                    Case "Check for New Links"
                                        gLogManager.OutputHSLog("Check for new Links Selected", 3)
                                        ' Job 2, the same job as the re-read button, is queued
                                        ' only when GetDatabaseDeltaValue returns False; otherwise
                                        ' the edit page is shown again without a job.
                                        If GetDatabaseDeltaValue(gDevice(gHTMLDevice).InsteonAddress, False) = False Then
                                            DevAddress = gDevice(gHTMLDevice).InsteonAddress
                                            ' start program now
                                            gBkUpdate = New BackgroundUpdate(Me)
                                            gBkUpdate.SetDeviceJobData(DevAddress)
                                            gBkUpdate.StartJob(2)
                                            gHTMLSetupPage = PAGE_PROGRESS
                                            gHTMLInfoContinue = PAGE_EDIT_DEVICE
                                        Else
                                            gHTMLSetupPage = PAGE_EDIT_DEVICE
                                        End If
                                    Case "Delete a Link Entry"
                                        gLogManager.OutputHSLog("Delete a Link Selected", 3)
                                        ' off to a link deleter page
                                        gHTMLSetupPage = PAGE_REMOVE_LINK
                                    Case "Replace / Swap Out This Device"
                                        gLogManager.OutputHSLog("Replace Device Selected", 3)
                                        gHTMLSetupPage = PAGE_REPLACE_DEVICE
                                    Case "Setup / Program Device for Use With BravoBex"
                                        gLogManager.OutputHSLog("Reprogram Device Links Selected", 3)
                                        tId1 = "Device " & Trim(Str(gHTMLDevice))
                                        ' The address is read from this device's DeviceID setting
                                        ' rather than from gDevice, then queued as job 1, the same
                                        ' job the add page uses.
                                        DevAddress = GetStringSetting(tId1, "DeviceID", "00.00.00")
                                        gBkUpdate = New BackgroundUpdate(Me)
                                        gBkUpdate.SetDeviceJobData(DevAddress)
                                        gBkUpdate.StartJob(1)
                                        gHTMLSetupPage = PAGE_PROGRESS
                                        gHTMLInfoContinue = PAGE_EDIT_DEVICE
                                    Case "Main Device Menu"
                                        gHTMLSetupPage = 1
                                End Select
                        End Select
                    Next
                Case PAGE_REMOVE_LINK

                    ' Flags are cleared only for links 1 to NumLinks of the selected device. Each
                    ' "removelinkJ" pair ticks link J, and the whole LinkArray goes to job 7 with
                    ' the device index.
                    For jdx = 1 To gDevice(gHTMLDevice).NumLinks
                        LinkArray(jdx) = False
                    Next
                    For idx = 0 To lPairs - 1
                        ' see if the tag is for a device link
                        For jdx = 1 To gDevice(gHTMLDevice).NumLinks
                            If tPair(idx).Name = "removelink" & Trim(Str(jdx)) Then
                                gLogManager.OutputHSLog("Delete link requested for link index" & Str(jdx) & " on device " & gDevice(gHTMLDevice).InsteonAddress, 3)
                                LinkArray(jdx) = True
                            End If
                        Next
                        Select Case tPair(idx).Name
                            Case "button"
                                Select Case tPair(idx).Value
                                    Case "Delete Selected Links"
                                        gLogManager.OutputHSLog("Delete Links Confirmation Selected", 3)
                                        gBkUpdate = New BackgroundUpdate(Me)
                                        gBkUpdate.SetLinkManageJobData(gHTMLDevice, LinkArray)
                                        gBkUpdate.StartJob(7)
                                        gHTMLSetupPage = PAGE_PROGRESS
                                        gHTMLInfoContinue = PAGE_EDIT_DEVICE
                                    Case "Edit Device Page"
                                        gHTMLSetupPage = PAGE_EDIT_DEVICE
                                End Select
                        End Select
                    Next
                Case PAGE_REPLACE_DEVICE

                    For idx = 0 To lPairs - 1
                        Select Case tPair(idx).Name
                            Case "id1"
                                tId1 = tPair(idx).Value
                            Case "id2"
                                tId2 = tPair(idx).Value
                            Case "id3"
                                tId3 = tPair(idx).Value
                            Case "button"
                                Select Case tPair(idx).Value
                                    Case "DO IT NOW"
                                        gLogManager.OutputHSLog("Replace Device Confirmation Selected", 3)
                                        gBkUpdate = New BackgroundUpdate(Me)
                                        ' The old address comes from the device being edited and
                                        ' the new one from the three posted parts joined with
                                        ' dots; both go to job 10.
                                        gBkUpdate.SetReplaceDeviceJobData(gDevice(gHTMLDevice).InsteonAddress, tId1 & "." & tId2 & "." & tId3)
                                        gBkUpdate.StartJob(10)
                                        gHTMLSetupPage = PAGE_PROGRESS
                                        gHTMLInfoContinue = PAGE_EDIT_DEVICE
                                    Case "Back to Edit Device Page"
                                        gHTMLSetupPage = PAGE_EDIT_DEVICE
                                End Select
                        End Select
                    Next
                Case PAGE_REPLACE_PLC

                    For idx = 0 To lPairs - 1
                        Select Case tPair(idx).Name
                            Case "id1"
                                tId1 = tPair(idx).Value
                            Case "id2"
                                tId2 = tPair(idx).Value
                            Case "id3"
                                tId3 = tPair(idx).Value
                            Case "button"
                                Select Case tPair(idx).Value
                                    Case "DO IT NOW"
                                        gLogManager.OutputHSLog("Replace PLC Confirmation Selected", 3)
                                        gBkUpdate = New BackgroundUpdate(Me)
                                        ' Job 11 receives only the new interface address, joined
                                        ' from the three posted parts. Continue afterwards returns
                                        ' to the main page.
                                        gBkUpdate.SetReplacePLCJobData(tId1 & "." & tId2 & "." & tId3)
                                        gBkUpdate.StartJob(11)
                                        gHTMLSetupPage = PAGE_PROGRESS
                                        gHTMLInfoContinue = 0
                                    Case "Back to Main Configuration Page"
                                        gHTMLSetupPage = 0
                                End Select
                        End Select
                    Next
                Case PAGE_REPORT_INFO

                    For idx = 0 To lPairs - 1
                        Select Case tPair(idx).Name
                            Case "button"
                                Select Case tPair(idx).Value
                                    Case "Continue"
                                        ' Continue follows gHTMLInfoContinue, the page each
                                        ' handler above set when it sent the user here.
                                        gHTMLSetupPage = gHTMLInfoContinue
                                End Select
                        End Select
                    Next
                Case PAGE_PROGRESS
                    For idx = 0 To lPairs - 1
                        Select Case tPair(idx).Name
                            Case "button"
                                Select Case tPair(idx).Value
                                    Case "Continue"
                                        gHTMLSetupPage = gHTMLInfoContinue
                                        ' This is the only place the method clears gBkUpdate; each
                                        ' job started above replaces it with a fresh instance.
                                        gBkUpdate = Nothing
                                End Select
                        End Select
                    Next
            End Select
        Catch ex As Exception
            ' The error is logged with the method name, and execution then falls through to the
            ' page generation.
            gLogManager.ReportError("PagePut", ex)
        End Try

        Return GenPage("config")
    End Function

#End Region

End Class
