' Renders the plug-in's configuration screens as one HTML form string, choosing the screen by page
' index and filling it from stored settings and the in-memory device, group and link arrays. Every
' screen starts from the same form header and the hidden ref_page and pageindex fields. It then
' appends text, inputs and buttons whose labels and field names are what the browser posts back.
' The device and group listings are ordered by location and name and can be narrowed by a saved
' location filter. Screens that act on one item read it from gHTMLDevice or the gHTMLSelectedArray
' flags, and the progress screens read the shared gBkUpdate job and record themselves in
' gHTMLSetupPage; an unknown index or any exception yields an empty string.
Partial Public Class HSPI

#Region "Web Page building functions"

    ' this function is responsible for building all the web page interface for this plug-in
    Private Function BuildPage(ByVal PageIndex As Integer) As String

        ' Stat collects the page as it is built and is copied to RetStr only as the last step of a
        ' matched case. Until then RetStr keeps the empty value set before the Try, so a failure
        ' part-way through never returns half a page.
        Dim Stat As String
        Dim RetStr As String

        Dim DeviceID As String
        Dim DeviceName As String
        Dim DeviceLocation As String
        Dim SceneLocationName As String
        Dim DeviceType As String
        Dim FirmwareVersion As String

        Dim ValStr As String
        Dim SelIndex As Integer
        Dim SelValue As Integer
        Dim LocationFilter As Integer
        Dim SceneLocationFilter As Integer
        ' Starts False so the keypad checkbox on the device edit page is unchecked unless the
        ' stored NoChannelSync setting turns it on.
        Dim DoNoSyncSetting As Boolean = False

        ' Three scratch option tables for FormDropDown, indexed 0 to 512. Each case refills only
        ' the leading entries it needs and passes that count, so the Name/Value pairs from an
        ' earlier table on the same page are simply overwritten.
        Dim KeyValue(512) As Pair
        Dim RampRates(512) As Pair
        Dim OnOffOptions(512) As Pair

        Dim DevNum As Integer
        Dim c As Integer
        Dim i As Integer
        Dim j As Integer
        Dim OnLevel As Integer
        Dim RampRate As Integer
        Dim LinkFound As Boolean
        Dim GroupNum As Integer
        Dim LinkEntry As Integer
        Dim LinkIDX As Integer
        Dim BtnCounter As Integer

        ' Set from the background job state before the page is chosen; the tap-add page uses it to
        ' switch between its idle instructions and its "reading device" text.
        Dim bGroupMapInProgress As Boolean

        Dim CleanupGroups As Boolean

        Dim NumTries As Integer
        Dim WaitTimeout As Integer
        Dim logLevel As Integer
        Dim MaxHops As Integer
        Dim DevPclIDStr() As String

        Dim bLocationMatch As Boolean

        Dim DoNWAYFound As Boolean

        Dim SceneName As String

        Dim ReqPollInterval As Integer

        ' An empty FirstLocation means "no device shown yet" in the device list, which suppresses
        ' the button bar before the first location. The edit-group page reuses the variable as a
        ' scratch buffer for sort keys.
        Dim FirstLocation As String = ""

        Dim DeviceAndButtonStr As String
        ' Holds device indices sorted by a text key on the device and group-edit pages; on the
        ' group list it is reused to hold the group location entries for the filter.
        Dim NewSortedDeviceArray As SortedList
        Dim LocationList As SortedList
        Dim NewIDX As Integer

        ' RetStr is initialised here so that the failure path and an unmatched page index both
        ' return an empty string rather than Nothing.
        RetStr = ""

        Try
            ' if an update is in progress, remember it for the progress pages
            bGroupMapInProgress = False
            ' gBkUpdate is checked for Nothing before IsJobRunning is read, so the flag stays
            ' False when no background job object has been created.
            If Not (gBkUpdate Is Nothing) Then
                If gBkUpdate.IsJobRunning Then bGroupMapInProgress = True
            End If

            ' Saved filter indices for the two listings: 0 shows everything, and n compares
            ' against entry n-1 of the location list built later on that page. For example, 3
            ' keeps only items whose location equals the third location entry.
            LocationFilter = util.GetIntSetting("Config", "DeviceLocationFilterIndex", 0)
            SceneLocationFilter = util.GetIntSetting("Config", "GroupLocationFilterIndex", 0)

            ' early page formatting.  Output function will replace <%PAGETITLE%> with the
            ' browser window title.  This is set here so that it can be customized for
            ' each page and so the user can have more than one instance of the page
            ' open in multiple windows or tabs at a time without confusion

            Stat = HTML_StartForm("")

            ' The heading and version text are shared by every screen; only the text after the
            ' hidden fields differs between pages.
            Stat = Stat & "<p><h3>"
            Stat = Stat & "Insteon Plug-in Configuration - " & VERSIONTEXT
            Stat = Stat & "<hr noshade>"
            ' close the header
            Stat = Stat & "</p>" & vbCrLf & "</h3>"

            ' we want to submit the response to this page, so we set the action
            ' to the link to this plugin.  In this example, since we are only
            ' generating one page, the hidden reference field could just be hard
            ' coded to this plugin name directly, but having the reference here
            ' allows you to include the page name as part of the reference so
            ' you have more than one page that you are generating and the
            ' ref based on the current page name being passed (rather than a
            ' hardcoded name)

            Stat = Stat & AddHidden("ref_page", "insteon_config")

            ' add a hidden field for the page
            Stat = Stat & AddHidden("pageindex", Trim(Str(PageIndex)))

            ' Select Case takes the first matching Case, so the literal indices 0 to 4 and the
            ' PAGE_ constants must stay distinct values; a constant equal to an earlier value
            ' would never reach its own branch.
            Select Case PageIndex
                Case 0
                    ' main configuration page

                    logLevel = util.GetIntSetting("Config", "DetailedLog", 1)
                    ' Defaults when a setting is absent: 2 for hops, 5 retries, a 3 second
                    ' timeout, log level 1 and group clean-ups on.
                    MaxHops = util.GetIntSetting("Config", "MaxHops", 2)
                    NumTries = util.GetIntSetting("Config", "NumRetries", 5)
                    WaitTimeout = util.GetIntSetting("Config", "WaitTimeout", 3)
                    CleanupGroups = util.GetBoolSetting("Config", "DoCleanups", True)

                    ' The warnings are emitted above the form fields and do not stop the rest of
                    ' the page from being built, so the settings stay editable while the I/O
                    ' interface or the powerline interface is down.
                    If gIOInitialized = False Then
                        Stat = Stat & "<p><h4>"
                        Stat = Stat & "** You do not have the I/O interface enabled in HomeSeer **<br>" & vbCrLf
                        Stat = Stat & "Insteon functions are only available when the I/O interface is enabled."
                        Stat = Stat & "</p>" & vbCrLf & "</h4>"
                    End If

                    ' Only one heading is shown: the no-communication warning wins over the
                    ' address-mismatch warning, and the plain heading appears only when both
                    ' checks pass.
                    If gInterfaceIsGood = False Then
                        Stat = Stat & "<p><h4>"
                        Stat = Stat & "** Unable to communicate with the Insteon powerline interface ***<br>" & vbCrLf
                        Stat = Stat & "Please make sure the interface is configured correctly and restart the plug-in."
                        Stat = Stat & "</p>" & vbCrLf & "</h4>"
                    ElseIf (util.GetStringSetting("Config", "LastInterfaceAddress", gInterfaceInsteonID) <> gInterfaceInsteonID) Then
                        Stat = Stat & "<p><h4>"
                        Stat = Stat & "** The currently attached Insteon interface has a different address than the interface<br>" & vbCrLf
                        Stat = Stat & "** that was last attached/used to program the system.  Insteon communications are address<br>" & vbCrLf
                        Stat = Stat & "** specific.  In order for your system to operate properly you must use the original interface<br>" & vbCrLf
                        Stat = Stat & "** or use the 'Program Replacement / Swap Interface' option below if replacing the original."
                        Stat = Stat & "</p>" & vbCrLf & "</h4>"
                    Else
                        Stat = Stat & "<p><h4>"
                        Stat = Stat & "Main Insteon Configuration Page<br>" & vbCrLf
                        Stat = Stat & "</p>" & vbCrLf & "</h4>"
                    End If

                    ' Each hop value n is labelled n+1 hops. MaxHops is passed directly as the
                    ' selected index, which works because index and value are equal here: a stored
                    ' 2 selects "3 Hops Maximum".
                    KeyValue(0).Name = "1 Hop Maximum"
                    KeyValue(1).Name = "2 Hops Maximum"
                    KeyValue(2).Name = "3 Hops Maximum"
                    KeyValue(3).Name = "4 Hops Maximum"

                    KeyValue(0).Value = "0"
                    KeyValue(1).Value = "1"
                    KeyValue(2).Value = "2"
                    KeyValue(3).Value = "3"

                    Stat = Stat & FormDropDown("Insteon Hops Allowed", "hopsallowed", KeyValue, 4, MaxHops, False)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<br>" & vbCrLf

                    KeyValue(0).Name = "1 Retry"
                    KeyValue(1).Name = "2 Retries"
                    KeyValue(2).Name = "3 Retries"
                    KeyValue(3).Name = "4 Retries"
                    KeyValue(4).Name = "5 Retries"
                    KeyValue(5).Name = "10 Retries"
                    KeyValue(6).Name = "25 Retries"

                    KeyValue(0).Value = "1"
                    KeyValue(1).Value = "2"
                    KeyValue(2).Value = "3"
                    KeyValue(3).Value = "4"
                    KeyValue(4).Value = "5"
                    KeyValue(5).Value = "10"
                    KeyValue(6).Value = "25"
                    ' Retry values are not consecutive, so the selected index is found by
                    ' scanning. It starts at 4 ("5 Retries") and is replaced on a value match. For
                    ' example, NumTries 10 selects index 5, while a stored 7 matches nothing and
                    ' the list still shows "5 Retries".
                    SelIndex = 4
                    For i = 0 To 6
                        If (NumTries = KeyValue(i).Value) Then
                            SelIndex = i
                        End If
                    Next i

                    Stat = Stat & FormDropDown("Number of retries on communication failure", "numretries", KeyValue, 7, SelIndex, False)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<br>" & vbCrLf

                    KeyValue(0).Name = "1 Second"
                    KeyValue(1).Name = "2 Seconds"
                    KeyValue(2).Name = "3 Seconds"
                    KeyValue(3).Name = "5 Seconds"

                    KeyValue(0).Value = "1"
                    KeyValue(1).Value = "2"
                    KeyValue(2).Value = "3"
                    KeyValue(3).Value = "5"
                    ' Same scan for the timeout: 2 selects index 1, and an unlisted stored value
                    ' such as 4 leaves index 3 ("5 Seconds") selected.
                    SelIndex = 3
                    For i = 0 To 3
                        If (WaitTimeout = KeyValue(i).Value) Then
                            SelIndex = i
                        End If
                    Next i

                    Stat = Stat & FormDropDown("No Response Timeout for devices", "timeout", KeyValue, 4, SelIndex, False)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<br>" & vbCrLf

                    ' As with hops, the log level value equals its index, so logLevel is passed
                    ' directly as the selection; the default of 1 selects the normal level.
                    KeyValue(0).Name = "No Log Entries"
                    KeyValue(1).Name = "Normal Log Enries"
                    KeyValue(2).Name = "Debug Log Entries"
                    KeyValue(3).Name = "Detailed Debugging Log Entries"
                    KeyValue(0).Value = "0"
                    KeyValue(1).Value = "1"
                    KeyValue(2).Value = "2"
                    KeyValue(3).Value = "3"
                    Stat = Stat & FormDropDown("Logging Level", "loglevel", KeyValue, 4, logLevel, False)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<br>" & vbCrLf

                    ' The checkbox starts ticked or unticked from the stored DoCleanups flag; its
                    ' field name is cleanupcheck.
                    Stat = Stat & FormCheckBox("Perform group clean-ups when transmitting group commands.", "cleanupcheck", "checked", CleanupGroups, False)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<br>" & vbCrLf

                    ' info section
                    If (gInterfaceIsGood And (gNumDevices > 0)) Then
                        ' The summary appears only when the interface answered and at least one
                        ' internal device exists. The device, external device and group counts
                        ' come straight from the global totals.
                        Stat = Stat & "You have " & gNumDevices.ToString & " internal Insteon device(s) registered in the system, " & gNumExtDevices.ToString & " external device(s), and " & gNumGroups.ToString & " group(s)."
                        Stat = Stat & "<br>" & vbCrLf
                        Stat = Stat & "These devices and groups currently consume "
                        ' Interface_AddIdsToInterface is called with an empty string and True, and
                        ' the number it returns is printed as the count of interface link entries
                        ' in use.
                        Stat = Stat & (Interface_AddIdsToInterface("", True).ToString)
                        Stat = Stat & " link database entries in your interface."
                        Stat = Stat & "<br>" & vbCrLf
                        Stat = Stat & "You have "
                        ' The unused count from CountUnusedLinkAddresses is shown against a fixed
                        ' total of 254 outbound link addresses.
                        Stat = Stat & (CountUnusedLinkAddresses()).ToString
                        Stat = Stat & " unused outbound link addresses out of 254 total available."
                        Stat = Stat & "<br>" & vbCrLf
                    End If

                    ' list the externally registered devices
                    For DevNum = 1 To gNumExtDevices
                        ' External devices are stored 1-based, from 1 to gNumExtDevices. A count
                        ' of zero skips the loop, and only the blank spacing lines below are
                        ' written.
                        Stat = Stat & "Externally registered device: " & System.Net.WebUtility.HtmlEncode(gExtDevice(DevNum).UniqueName) & " (Insteon Address " & gExtDevice(DevNum).InsteonAddress & ") registered through " & gExtDevice(DevNum).CallbackScript & " method " & gExtDevice(DevNum).CallbackMethod
                        Stat = Stat & "<br>" & vbCrLf
                    Next
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<br>" & vbCrLf

                    Stat = Stat & "<hr noshade>"
                    ' The save button and the support log button are always offered. The device,
                    ' group and interface maintenance buttons appear only when gIOInitialized is
                    ' True, matching the warning shown above.
                    Stat = Stat & FormButton("button", "Save Changes On This Page", "", "", "formbutton", True)
                    If (gIOInitialized) Then
                        Stat = Stat & FormButton("button", "Manage Devices", "", "", "formbutton", True)
                    End If
                    If (gIOInitialized) Then
                        Stat = Stat & FormButton("button", "Manage Groups", "", "", "formbutton", True)
                    End If
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<br>" & vbCrLf

                    Stat = Stat & "<p><h4>"
                    Stat = Stat & "Plug-in utility Functions.<br>" & vbCrLf
                    Stat = Stat & "<br>" & vbCrLf
                    If gIOInitialized Then
                        Stat = Stat & FormButton("button", "Update Insteon Interface Address Database", "", "", "formbutton", True)
                    End If
                    If gIOInitialized Then
                        Stat = Stat & FormButton("button", "Hardware Reset and Reprogram Interface", "", "", "formbutton", True)
                    End If
                    If gIOInitialized Then
                        Stat = Stat & FormButton("button", "Program Replacement/Swapped Interface", "", "", "formbutton", True)
                    End If
                    Stat = Stat & FormButton("button", "Generate Support Log File", "", "", "formbutton", True)
                    Stat = Stat & "<br>" & vbCrLf
                    ' close the header
                    Stat = Stat & "</p>" & vbCrLf & "</h4>"

                    RetStr = Stat

                Case 1
                    ' Set up the location filter drop list.  It basically is a scan through all devices returned
                    ' when the filter reaches the desired index, the string value of the location at that index
                    ' will be selected
                    LocationList = New System.Collections.SortedList
                    ' BuildLocationFilterData is handed the empty list, the page text and the
                    ' saved index, with False for the device page; the group page passes True.
                    ' Afterwards the list holds the location entries that the filter test below
                    ' reads by position.
                    BuildLocationFilterData(LocationList, Stat, LocationFilter, False)

                    ' main page
                    Stat = Stat & "<p><h4>"
                    Stat = Stat & "-- Currently Registered Insteon Devices --<hr noshade>"
                    ' close the header
                    Stat = Stat & "</p>" & vbCrLf & "</h4>"

                    NewSortedDeviceArray = New System.Collections.SortedList

                    ' LoadSortedDeviceList fills the list whose values are read back as device
                    ' indices with GetByIndex(position). Walking positions 0 to gNumDevices-1
                    ' therefore visits the devices in sorted order, not in index order.
                    LoadSortedDeviceList(NewSortedDeviceArray)

                    ' With no devices the list, the per-location button bars and the bottom
                    ' Edit/Delete bar are all skipped; only the add, map and navigation buttons
                    ' remain.
                    If gNumDevices = 0 Then ' none registered
                        Stat = Stat & "No Insteon devices have been configured.  Please use the manual or tap-add buttons to add a device"
                    Else

                        For DevNum = 1 To gNumDevices
                            ' Each device has its own Try. A failing row, for example GetByIndex
                            ' throwing ArgumentOutOfRangeException when the sorted list holds
                            ' fewer than gNumDevices entries, loses only that row and does not
                            ' fall through to the outer handler that would empty the whole page.
                            Try
                                NewIDX = CInt(NewSortedDeviceArray.GetByIndex(DevNum - 1))

                                ' NewIDX is the device's stored index, not its sorted position. It
                                ' names the settings section, for example "Device 5", and indexes
                                ' gDevice.
                                DeviceAndButtonStr = "Device " & Trim(NewIDX)
                                DeviceName = util.GetStringSetting(DeviceAndButtonStr, "DeviceName", "")
                                DeviceLocation = util.GetStringSetting(DeviceAndButtonStr, "DeviceLocation", "Unknown")
                                DeviceID = util.GetStringSetting(DeviceAndButtonStr, "DeviceID", "")
                                DeviceType = util.GetStringSetting(DeviceAndButtonStr, "DeviceType", "0000")
                                FirmwareVersion = util.GetStringSetting(DeviceAndButtonStr, "FirmwareVer", "")

                                ' filtering support
                                bLocationMatch = False
                                If LocationFilter = 0 Then ' no filter
                                    bLocationMatch = True
                                Else
                                    ' Filter example: with LocationFilter 2, only devices whose
                                    ' location equals the second entry of LocationList
                                    ' (GetByIndex(1)) are shown.
                                    If LocationList.GetByIndex(LocationFilter - 1) = DeviceLocation Then bLocationMatch = True
                                End If

                                If bLocationMatch = True Then
                                    ' Show the location once for a group of devices
                                    If ((FirstLocation.Length > 0) And (Not (FirstLocation = DeviceLocation))) Then
                                        FirstLocation = DeviceLocation

                                        If (gNumDevices > PAGE_EDIT_DEVICE) Then

                                            Stat = Stat & "<hr noshade>"

                                            Stat = Stat & FormButton("button", "Edit Selected Device", "", "", "formbutton", True)
                                            Stat = Stat & FormButton("button", "Delete Selected Device(s)", "", "", "formbutton", True)

                                            Stat = Stat & "<hr noshade>"

                                        End If

                                    ElseIf (FirstLocation.Length = 0) Then
                                        FirstLocation = DeviceLocation
                                    End If

                                    ' Trim removes the leading space that Str puts before
                                    ' non-negative numbers, giving names like "devicecheck5".
                                    ' Because the number is the device index, the posted name
                                    ' identifies the device whatever its place in the sorted list.
                                    Stat = Stat & FormCheckBox(" ", "devicecheck" & Trim(Str(NewIDX)), "checked", False, False)

                                    ' write the device's name
                                    Stat = Stat & "Device: '<b>" & System.Net.WebUtility.HtmlEncode(DeviceLocation) & " " & System.Net.WebUtility.HtmlEncode(DeviceName) & "</b>', Address: " & System.Net.WebUtility.HtmlEncode(DeviceID) & " Type: " & gDevice(NewIDX).DevClass.DeviceDescription
                                    Stat = Stat & " [Comm Reliability %: "
                                    ' Reliability is shown only once TotalInteractions reaches
                                    ' PAGE_EDIT_DEVICE. The percentage is Round(100 -
                                    ' 100*failed/total): 3 failures out of 60 gives 95%.
                                    ' Math.Round sends halves to the even neighbour, so 1 out of 8
                                    ' gives 87.5 and then 88. Zero failures prints 100% without
                                    ' dividing.
                                    If (gDevice(NewIDX).TotalInteractions < PAGE_EDIT_DEVICE) Then
                                        Stat = Stat & "(Not enough data)"
                                    ElseIf (gDevice(NewIDX).FailedInteractions > 0) Then
                                        Stat = Stat & (System.Math.Round(100 - (100 * gDevice(NewIDX).FailedInteractions) / gDevice(NewIDX).TotalInteractions)).ToString & "% (" & gDevice(NewIDX).FailedInteractions.ToString & " failed out of " & gDevice(NewIDX).TotalInteractions & " cmds)"
                                    Else
                                        Stat = Stat & "100%"
                                    End If
                                    Stat = Stat & "]<br>" & vbCrLf

                                End If

                            Catch ex As Exception
                                ' skip any errors so the scan through all devices finishes
                            End Try

                        Next DevNum

                        ' Add the buttons to act on the device list
                        Stat = Stat & "<hr noshade>"
                        ' A final Edit/Delete bar always closes the list when devices exist, even
                        ' if the filter hid every row.
                        Stat = Stat & FormButton("button", "Edit Selected Device", "", "", "formbutton", True)
                        Stat = Stat & FormButton("button", "Delete Selected Device(s)", "", "", "formbutton", True)
                    End If
                    Stat = Stat & "<hr noshade>"
                    Stat = Stat & FormButton("button", "Main Configuration Page", "", "", "formbutton", True)
                    Stat = Stat & FormButton("button", "Add a New Insteon Device", "", "", "formbutton", True)
                    Stat = Stat & FormButton("button", "Tap-Add New Insteon Devices", "", "", "formbutton", True)
                    Stat = Stat & FormButton("button", "Update programming on all new and updated devices", "", "", "formbutton", True)
                    Stat = Stat & FormButton("button", "Map Device Interconnections", "", "", "formbutton", True)

                    RetStr = Stat

                Case PAGE_CONFIRM_DEVICE_DELETE
                    Stat = Stat & "<hr noshade>"
                    Stat = Stat & "<p><h4>"
                    Stat = Stat & "Are you sure you want to delete the following device(s)?<br>" & vbCrLf
                    ' close the header
                    Stat = Stat & "</p>" & vbCrLf & "</h4>"
                    ' Walks every selection flag from MAX_LINKS_SUPPORTED down to 1, so flagged
                    ' devices are listed highest index first. If nothing is flagged, the Yes/No
                    ' buttons are still shown under an empty list.
                    For c = MAX_LINKS_SUPPORTED To 1 Step -1
                        If gHTMLSelectedArray(c) Then
                            ' Details are read from the settings section of the flagged index. A
                            ' flagged index with no stored section falls back to empty strings
                            ' instead of failing.
                            DeviceAndButtonStr = "Device " & Trim(Str(c))
                            DeviceID = util.GetStringSetting(DeviceAndButtonStr, "DeviceID", "")
                            DeviceName = util.GetStringSetting(DeviceAndButtonStr, "DeviceName", "")
                            DeviceLocation = util.GetStringSetting(DeviceAndButtonStr, "DeviceLocation", "")

                            ' write the device's name
                            Stat = Stat & System.Net.WebUtility.HtmlEncode(DeviceLocation) & " " & System.Net.WebUtility.HtmlEncode(DeviceName) & " Insteon Address:" & System.Net.WebUtility.HtmlEncode(DeviceID) & "<br>" & vbCrLf

                        End If
                    Next
                    Stat = Stat & "<hr noshade>"
                    Stat = Stat & "<hr noshade>"
                    Stat = Stat & FormButton("button", "Yes", "", "", "formbutton", True)
                    Stat = Stat & FormButton("button", "No", "", "", "formbutton", True)
                    RetStr = Stat

                Case 2
                    Stat = Stat & "<p><h4>"
                    Stat = Stat & "Currently Registered Insteon Groups<hr noshade>"
                    ' close the header
                    Stat = Stat & "</p>" & vbCrLf & "</h4>"

                    ' Groups are numbered 1 to gNumGroups-1, and the add page offers gNumGroups as
                    ' the next number. A value of 1 or less therefore means none exist and only
                    ' the hint text is shown.
                    If gNumGroups > 1 Then
                        ' On this page NewSortedDeviceArray holds the group locations filled by
                        ' BuildLocationFilterData with the True flag, and the filter test below
                        ' reads from it.
                        NewSortedDeviceArray = New System.Collections.SortedList

                        ' Set up the location filter drop list.  It basically is a scan through all devices returned
                        ' when the filter reaches the desired index, the string value of the location at that index
                        ' will be selected
                        BuildLocationFilterData(NewSortedDeviceArray, Stat, SceneLocationFilter, True)

                        Stat = Stat & "<hr noshade>"
                        Stat = Stat & "<br>" & vbCrLf

                        Dim NewSortedGroupArray As SortedList = New System.Collections.SortedList

                        For i = 1 To gNumGroups - 1
                            Dim GroupStr As String = ""

                            DeviceAndButtonStr = "Group " & Trim(Str(i))
                            SceneName = util.GetStringSetting(DeviceAndButtonStr, "GroupName", "")
                            SceneLocationName = util.GetStringSetting(DeviceAndButtonStr, "GroupLocation", "")
                            ' The key joins location, name and group number, so a group called
                            ' "Lights" in "House" with number 3 becomes "House Lights3". The key
                            ' sorts the list by location and then name. The number keeps two
                            ' groups with the same location and name apart, which SortedList.Add
                            ' requires because it throws on a duplicate key.
                            GroupStr = SceneLocationName & " " & SceneName & i.ToString
                            NewSortedGroupArray.Add(GroupStr, i)
                        Next

                        For i = 1 To gNumGroups - 1

                            ' Positions are walked in key order and NewIDX is the group number
                            ' stored as the value; it is used both for the settings section and
                            ' for gGroup.
                            NewIDX = CInt(NewSortedGroupArray.GetByIndex(i - 1))
                            DeviceAndButtonStr = "Group " & Trim(Str(NewIDX))
                            SceneName = util.GetStringSetting(DeviceAndButtonStr, "GroupName", "")
                            SceneLocationName = util.GetStringSetting(DeviceAndButtonStr, "GroupLocation", "")

                            ' filtering support
                            bLocationMatch = False
                            If SceneLocationFilter = 0 Then ' no filter
                                bLocationMatch = True
                            Else
                                ' Same rule as the device page: 0 shows all groups, and n compares
                                ' the group location with entry n-1 of the group location list.
                                If NewSortedDeviceArray.GetByIndex(SceneLocationFilter - 1) = SceneLocationName Then bLocationMatch = True
                            End If

                            If bLocationMatch = True Then
                                ' The checkbox name carries the group number, for example
                                ' "groupcheck4", independent of its sorted position.
                                Stat = Stat & FormCheckBox(" ", "groupcheck" & Trim(Str(NewIDX)), "checked", False, False)
                                Stat = Stat & "Group: " & System.Net.WebUtility.HtmlEncode(SceneLocationName) & " " & System.Net.WebUtility.HtmlEncode(SceneName) & ", Group ID: " & Str(gGroup(NewIDX).GroupNum)
                                Stat = Stat & " # of participants:" & Str(gGroup(NewIDX).NumParticipants)
                                Stat = Stat & "<br>" & vbCrLf
                            End If
                        Next i

                        Stat = Stat & "<hr noshade>"
                        Stat = Stat & FormButton("button", "Edit Selected Group", "", "", "formbutton", True)
                        Stat = Stat & FormButton("button", "Delete Selected Group", "", "", "formbutton", True)
                    Else
                        Stat = Stat & "No Insteon groups have been configured.  You can add a group by selecting the Add Group button below"
                    End If
                    Stat = Stat & "<hr noshade>"
                    Stat = Stat & FormButton("button", "Main Configuration Page", "", "", "formbutton", True)
                    Stat = Stat & FormButton("button", "Add a new Insteon Group", "", "", "formbutton", True)
                    Stat = Stat & FormButton("button", "Map Device Interconnections", "", "", "formbutton", True)
                    RetStr = Stat

                Case PAGE_CONFIRM_GROUP_DELETE
                    Stat = Stat & "<hr noshade>"
                    Stat = Stat & "<p><h4>"
                    Stat = Stat & "Are you sure you want to delete the following group?<br>" & vbCrLf
                    ' close the header
                    Stat = Stat & "</p>" & vbCrLf & "</h4>"
                    ' Uses the same descending scan over gHTMLSelectedArray as the device
                    ' confirmation. Here each flagged index is also used to read gGroup, so a flag
                    ' outside gGroup's bounds raises an exception, and the outer handler then
                    ' returns an empty page.
                    For c = MAX_LINKS_SUPPORTED To 1 Step -1
                        If gHTMLSelectedArray(c) Then
                            DeviceAndButtonStr = "Group " & Trim(Str(c))
                            SceneName = util.GetStringSetting(DeviceAndButtonStr, "GroupName", "")
                            SceneLocationName = util.GetStringSetting(DeviceAndButtonStr, "GroupLocation", "")
                            ' write the group's name
                            Stat = Stat & "Group: " & System.Net.WebUtility.HtmlEncode(SceneName) & " " & System.Net.WebUtility.HtmlEncode(SceneLocationName) & ", Group ID: " & Str(gGroup(c).GroupNum)
                            Stat = Stat & " # of participants:" & Str(gGroup(c).NumParticipants)
                            Stat = Stat & "<br>" & vbCrLf
                        End If
                    Next
                    Stat = Stat & "<hr noshade>"
                    Stat = Stat & "<hr noshade>"
                    Stat = Stat & FormButton("button", "Yes", "", "", "formbutton", True)
                    Stat = Stat & FormButton("button", "No", "", "", "formbutton", True)
                    RetStr = Stat

                Case 4
                    Stat = Stat & "<p><h4>"
                    Stat = Stat & "Add New Insteon Group<hr noshade>"
                    ' close the header
                    Stat = Stat & "</p>" & vbCrLf & "</h4>"
                    ' The number shown for the new group is gNumGroups, the value just past the
                    ' existing groups 1 to gNumGroups-1.
                    Stat = Stat & "Adding a new group, this will be group #" & Str(gNumGroups)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<br>" & vbCrLf

                    ' Default field values for a new group are "New Group" and "House", each
                    ' limited to 32 characters by the text box.
                    Stat = Stat & FormTextBox("Group Name:", "name", "New Group", 32, False)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & FormTextBox("Group Location:", "location", "House", 32, False)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<br>" & vbCrLf

                    Stat = Stat & "Select the devices and the on level / ramp rates for this group:"
                    Stat = Stat & "<br>" & vbCrLf

                    ' build the on/off level options
                    KeyValue(0).Name = "Off"
                    KeyValue(0).Value = "0"

                    ' Builds the on-level table: index 0 is Off (0), indices 1 to 19 are 5% to 95%
                    ' in steps of 5, and after the loop c is 20, so the next entry becomes On
                    ' (100). That makes 21 entries.
                    c = 1
                    For i = 5 To 95 Step 5
                        KeyValue(c).Name = Trim(Str(i)) & "%"
                        KeyValue(c).Value = Trim(Str(i))
                        c = c + 1
                    Next i

                    KeyValue(c).Name = "On"
                    KeyValue(c).Value = "100"

                    ' BuildRampRateValues fills RampRates; the drop-downs below offer its first 32
                    ' entries and preselect index 31.
                    BuildRampRateValues(RampRates)

                    ' A two-entry table for buttons that only switch, with Off as 0 and On as 100.
                    ' It uses the same values as the ends of the level table.
                    OnOffOptions(0).Name = "Off"
                    OnOffOptions(0).Value = "0"
                    OnOffOptions(1).Name = "On"
                    OnOffOptions(1).Value = "100"

                    Dim NewSortedArray As SortedList = New System.Collections.SortedList
                    ' The device order comes from LoadSortedDeviceList, as on the device list
                    ' page, so the rows appear in the same order as that page.
                    LoadSortedDeviceList(NewSortedArray)

                    ' track how many buttons we have displayed
                    BtnCounter = 0
                    For i = 1 To gNumDevices
                        DevNum = CInt(NewSortedArray.GetByIndex(i - 1))

                        ' Only devices whose class reports CanControl are offered. Each of their
                        ' NumGroups buttons gets its own row, so a device with 8 buttons
                        ' contributes 8 rows.
                        If gDevice(DevNum).DevClass.CanControl Then
                            DeviceAndButtonStr = "Device " & Trim(DevNum)
                            For c = 1 To gDevice(DevNum).DevClass.NumGroups
                                ' BtnCounter numbers rows across all devices in display order,
                                ' starting at 1. The same number is shared by a row's
                                ' grpparticipate, onlevel and ramprate fields, which ties the
                                ' three posted values together; the numbering depends on the
                                ' sorted order and on the CanControl filter.
                                BtnCounter = BtnCounter + 1
                                Stat = Stat & FormCheckBox(" ", "grpparticipate" & Trim(Str(BtnCounter)), "checked", False, False)
                                Stat = Stat & System.Net.WebUtility.HtmlEncode(util.GetStringSetting(DeviceAndButtonStr, "DeviceLocation", ""))
                                Stat = Stat & " " & System.Net.WebUtility.HtmlEncode(util.GetStringSetting(DeviceAndButtonStr, "DeviceName", ""))
                                Stat = Stat & " (Address: " & System.Net.WebUtility.HtmlEncode(util.GetStringSetting(DeviceAndButtonStr, "DeviceID", ""))
                                Stat = Stat & ", "
                                DeviceType = util.GetStringSetting(DeviceAndButtonStr, "DeviceType", "0000")
                                Stat = Stat & gDevice(DevNum).DevClass.DeviceDescription
                                Stat = Stat & ") "
                                Stat = Stat & gDevice(DevNum).DevClass.GroupName(c)

                                ' Only button 1 of a dimmable device gets a level and ramp-rate
                                ' choice. The level list passes PAGE_ADD_DEVICE as the entry count
                                ' and PAGE_EDIT_DEVICE as the preselected index. Every other row
                                ' gets the On/Off choice with On (index 1) preselected.
                                If gDevice(DevNum).DevClass.CanDim And (c = 1) Then
                                    Stat = Stat & " - "
                                    Stat = Stat & " On Level:"
                                    Stat = Stat & FormDropDown("", "onlevel" & Trim(Str(BtnCounter)), KeyValue, PAGE_ADD_DEVICE, PAGE_EDIT_DEVICE, False)
                                    Stat = Stat & " Ramp Rate:"
                                    Stat = Stat & FormDropDown("", "ramprate" & Trim(Str(BtnCounter)), RampRates, 32, 31, False)
                                Else
                                    Stat = Stat & " - "
                                    Stat = Stat & " On Command:"
                                    Stat = Stat & FormDropDown("", "onlevel" & Trim(Str(BtnCounter)), OnOffOptions, 2, 1, False)
                                End If

                                Stat = Stat & "<br>" & vbCrLf

                            Next c
                        End If
                    Next i

                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<br>" & vbCrLf

                    Stat = Stat & FormButton("button", "Add And Program Group", "", "", "formbutton", True)
                    Stat = Stat & FormButton("button", "Abort Add Group", "", "", "formbutton", True)
                    RetStr = Stat

                Case 3
                    Stat = Stat & "<p><h4>"
                    Stat = Stat & "Edit Insteon Group<hr noshade>"
                    ' close the header
                    Stat = Stat & "</p>" & vbCrLf & "</h4>"

                    ' On this page gHTMLDevice holds a group number rather than a device index. It
                    ' selects both the "Group n" settings section and the gGroup entry whose
                    ' Participants text is searched below.
                    DeviceAndButtonStr = "Group " & Trim(Str(gHTMLDevice))
                    DeviceLocation = util.GetStringSetting(DeviceAndButtonStr, "GroupLocation", "None")
                    DeviceName = util.GetStringSetting(DeviceAndButtonStr, "GroupName", "")

                    ' get group participants
                    ValStr = gGroup(gHTMLDevice).Participants
                    Stat = Stat & "Editing group #" & Str(gHTMLDevice)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & FormTextBox("Group Name:", "name", DeviceName, 32, False)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & FormTextBox("Group Location:", "location", DeviceLocation, 32, False)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<br>" & vbCrLf

                    Stat = Stat & "Select the devices and the on level / ramp rates for this group:"
                    Stat = Stat & "<br>" & vbCrLf

                    ' build the on/off level options
                    KeyValue(0).Name = "Off"
                    KeyValue(0).Value = "0"

                    c = 1
                    For i = 5 To 95 Step 5
                        KeyValue(c).Name = Trim(Str(i)) & "%"
                        KeyValue(c).Value = Trim(Str(i))
                        c = c + 1
                    Next i

                    KeyValue(c).Name = "On"
                    KeyValue(c).Value = "100"

                    BuildRampRateValues(RampRates)

                    OnOffOptions(0).Name = "Off"
                    OnOffOptions(0).Value = "0"
                    OnOffOptions(1).Name = "On"
                    OnOffOptions(1).Value = "100"

                    ' This page builds its own sorted list inline, with location, a space, name
                    ' and index as the key and the device index as the value. FirstLocation is
                    ' cleared and reused only as the key buffer, so the location grouping of the
                    ' device list page does not apply here.
                    Dim NewSortedArray As SortedList = New System.Collections.SortedList
                    For i = 1 To gNumDevices
                        FirstLocation = ""

                        DeviceAndButtonStr = "Device " & Trim(Str(i))
                        DeviceName = util.GetStringSetting(DeviceAndButtonStr, "DeviceName", "")
                        DeviceLocation = util.GetStringSetting(DeviceAndButtonStr, "DeviceLocation", "")
                        FirstLocation = DeviceLocation & " " & DeviceName & i.ToString
                        NewSortedArray.Add(FirstLocation, i)
                    Next

                    ' track how many buttons we have displayed
                    BtnCounter = 0
                    For i = 1 To gNumDevices
                        DevNum = CInt(NewSortedArray.GetByIndex(i - 1))
                        ' Rows are produced exactly as on the add page, with the same CanControl
                        ' filter, the same per-button rows and the same BtnCounter numbering, so
                        ' field numbers line up with the add form's scheme.
                        If gDevice(DevNum).DevClass.CanControl Then
                            DeviceAndButtonStr = "Device " & Trim(DevNum)
                            For c = 1 To gDevice(DevNum).DevClass.NumGroups
                                BtnCounter = BtnCounter + 1

                                ' is this device+button setup to be in this group?
                                j = ValStr.IndexOf(gDevice(DevNum).InsteonAddress & ":" & Hex(gDevice(DevNum).DevClass.GroupButtonNumber(c)))
                                ' Membership is decided by finding the device address, a colon and
                                ' the button number in hex in the group's Participants text;
                                ' button 12, for example, is searched as ":C". A result of -1
                                ' means the button is not in the group.
                                If (j > -1) Then
                                    ' Split with a limit of 3 starts at the match, so piece 0 is
                                    ' the address:button token, piece 1 is the on level, and piece
                                    ' 2 holds the ramp rate plus everything after it. Val reads
                                    ' only the leading number of each piece, so the trailing
                                    ' participants in piece 2 do not affect the result.
                                    DevPclIDStr = Split(ValStr.Substring(j), ",", 3)

                                    ' on levels
                                    OnLevel = CInt(Val(DevPclIDStr(1)) * 20 / 100)

                                    ' ramp rates
                                    RampRate = CInt(Val(DevPclIDStr(2)) * 31 / 100)

                                    ' The stored 0 to 100 values are turned into drop-down
                                    ' indices. For the on level, 50 times 20/100 gives 10 ("50%")
                                    ' and 100 gives 20 ("On"). For the ramp rate, 100 times 31/100
                                    ' gives 31, and 50 gives 15.5, which CInt rounds to the even
                                    ' value 16.
                                    Stat = Stat & FormCheckBox(" ", "grpparticipate" & Trim(Str(BtnCounter)), "checked", True, False)
                                Else
                                    ' A button that is not a member gets the same starting
                                    ' selections as the add page: level index PAGE_EDIT_DEVICE and
                                    ' ramp index 31, with the checkbox left unticked.
                                    OnLevel = PAGE_EDIT_DEVICE
                                    RampRate = 31
                                    Stat = Stat & FormCheckBox(" ", "grpparticipate" & Trim(Str(BtnCounter)), "checked", False, False)
                                End If
                                Stat = Stat & System.Net.WebUtility.HtmlEncode(util.GetStringSetting(DeviceAndButtonStr, "DeviceLocation", ""))
                                Stat = Stat & " " & System.Net.WebUtility.HtmlEncode(util.GetStringSetting(DeviceAndButtonStr, "DeviceName", ""))
                                Stat = Stat & " (Address: " & System.Net.WebUtility.HtmlEncode(util.GetStringSetting(DeviceAndButtonStr, "DeviceID", ""))
                                Stat = Stat & ", "
                                DeviceType = util.GetStringSetting(DeviceAndButtonStr, "DeviceType", "0000")
                                Stat = Stat & gDevice(DevNum).DevClass.DeviceDescription
                                Stat = Stat & ") "
                                Stat = Stat & gDevice(DevNum).DevClass.GroupName(c)

                                If gDevice(DevNum).DevClass.CanDim And (c = 1) Then
                                    Stat = Stat & " - "
                                    Stat = Stat & " On Level:"
                                    ' The level and ramp indices computed from the participant
                                    ' entry preselect the stored values; the level list is sized
                                    ' by PAGE_ADD_DEVICE as on the add page.
                                    Stat = Stat & FormDropDown("", "onlevel" & Trim(Str(BtnCounter)), KeyValue, PAGE_ADD_DEVICE, OnLevel, False)
                                    Stat = Stat & " Ramp Rate:"
                                    Stat = Stat & FormDropDown("", "ramprate" & Trim(Str(BtnCounter)), RampRates, 32, RampRate, False)
                                Else
                                    ' For on/off rows any level above 0 preselects On (index 1),
                                    ' and exactly 0 preselects Off, so a stored 5% shows as On.
                                    If OnLevel > 0 Then
                                        SelValue = 1
                                    Else
                                        SelValue = 0
                                    End If
                                    Stat = Stat & " - "
                                    Stat = Stat & " On Command:"
                                    Stat = Stat & FormDropDown("", "onlevel" & Trim(Str(BtnCounter)), OnOffOptions, 2, SelValue, False)
                                End If

                                Stat = Stat & "<br>" & vbCrLf

                            Next c
                        End If
                    Next i

                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<br>" & vbCrLf

                    Stat = Stat & FormButton("button", "Save Changes And Reprogram Group", "", "", "formbutton", True)
                    Stat = Stat & FormButton("button", "Return to Group Listing", "", "", "formbutton", True)
                    RetStr = Stat

                Case PAGE_DETECT_NWAY

                    Stat = Stat & "<p><h4>"
                    Stat = Stat & "Currently Linked Devices<hr noshade>"
                    ' close the header
                    Stat = Stat & "</p>" & vbCrLf & "</h4>"

                    ' For every device, each button group is taken in turn, and within it each
                    ' link record. A record is reported under the button whose number it carries,
                    ' so the output is grouped by button even though every record is revisited
                    ' once per group.
                    For DevNum = 1 To gNumDevices

                        ' check to see if there are any two way links that have not been detected
                        ' this device that it can control should also have a link back

                        DoNWAYFound = False
                        DeviceAndButtonStr = "Device " & Trim(Str(DevNum))
                        DeviceID = util.GetStringSetting(DeviceAndButtonStr, "DeviceID", "")
                        DeviceName = util.GetStringSetting(DeviceAndButtonStr, "DeviceName", "")
                        DeviceLocation = util.GetStringSetting(DeviceAndButtonStr, "DeviceLocation", "")

                        For GroupNum = 1 To gDevice(DevNum).DevClass.NumGroups    ' first we'll scan through all the groups it reports 
                            For LinkEntry = 1 To gDevice(DevNum).NumLinks ' for every link record it has recorded
                                ' LinkFound is reset for each link record. A record qualifies when
                                ' it points somewhere other than the interface, has flag bit 64
                                ' set and carries the current group number. Records aimed at the
                                ' interface never reach the report.
                                LinkFound = False
                                ' if this is a controller record then see if it has a match
                                If (gDevice(DevNum).Links(LinkEntry).DeviceID <> gInterfaceInsteonID And ((gDevice(DevNum).Links(LinkEntry).Flags And 64) > 0) And (gDevice(DevNum).Links(LinkEntry).GroupNum = GroupNum)) Then

                                    ' The source device's heading is written once, just before its
                                    ' first qualifying record. Devices with no qualifying records
                                    ' produce no output at all.
                                    If (Not DoNWAYFound) Then
                                        Stat = Stat & "<b>"
                                        Stat = Stat & System.Net.WebUtility.HtmlEncode(DeviceLocation) & " " & System.Net.WebUtility.HtmlEncode(DeviceName) & " (" & System.Net.WebUtility.HtmlEncode(DeviceID) & "):"
                                        Stat = Stat & "</b>"
                                        Stat = Stat & "<br>" & vbCrLf
                                        DoNWAYFound = True

                                    End If
                                    ' is the device it IS controlling in the list of Devices?
                                    j = FindDeviceIndexFromInsteonID(gDevice(DevNum).Links(LinkEntry).DeviceID)
                                    ' FindDeviceIndexFromInsteonID returns -1 when the target
                                    ' address is not a registered device. In that case the raw
                                    ' address is printed as an unknown device and no back-link
                                    ' check is made.
                                    If (j > -1) Then ' found the sub-device device, see if it has a link back

                                        ' see if we can detect an entry that is being controlled
                                        For LinkIDX = 1 To gDevice(j).NumLinks

                                            ' if this is a controller record AND the device Id's match to what we are looking for
                                            If ((gDevice(j).Links(LinkIDX).Flags And 64) > 0) Then
                                                ' A back-link is any target record with bit 64 set
                                                ' that names the source device's address, whatever
                                                ' its button. Every such record prints its own 2-way
                                                ' line, so a target with two back-links shows two
                                                ' lines.
                                                If (gDevice(j).Links(LinkIDX).DeviceID = gDevice(DevNum).InsteonAddress) Then
                                                    LinkFound = True
                                                    ' The shared DeviceID, DeviceName and DeviceLocation
                                                    ' now hold the target's details. The source heading
                                                    ' has already been written, so the overwrite only
                                                    ' affects text printed after this point.
                                                    DeviceAndButtonStr = "Device " & Trim(Str(j))

                                                    DeviceID = util.GetStringSetting(DeviceAndButtonStr, "DeviceID", "")
                                                    DeviceName = util.GetStringSetting(DeviceAndButtonStr, "DeviceName", "")
                                                    DeviceLocation = util.GetStringSetting(DeviceAndButtonStr, "DeviceLocation", "")


                                                    Stat = Stat & "->Button" & Str(GroupNum) & " controls " & System.Net.WebUtility.HtmlEncode(DeviceLocation) & " " & System.Net.WebUtility.HtmlEncode(DeviceName) & " (" & System.Net.WebUtility.HtmlEncode(DeviceID) & ").  Button" & Str(gDevice(j).Links(LinkIDX).GroupNum) & " reflects back (2-way)"
                                                    Stat = Stat & "<br>" & vbCrLf

                                                End If ' the link is for the device that, that other device links to
                                            End If ' found another device link entry we can now analyze
                                        Next LinkIDX ' do the next link entry of the device that it links to to see if it has an inverse link

                                        ' The target's details are read again because the inner
                                        ' loop may have found no back-link and so never loaded
                                        ' them; the 1-way line below needs them.
                                        DeviceAndButtonStr = "Device " & Trim(Str(j))

                                        DeviceID = util.GetStringSetting(DeviceAndButtonStr, "DeviceID", "")
                                        DeviceName = util.GetStringSetting(DeviceAndButtonStr, "DeviceName", "")
                                        DeviceLocation = util.GetStringSetting(DeviceAndButtonStr, "DeviceLocation", "")

                                        If (Not LinkFound) Then
                                            Stat = Stat & "->Button" & Str(GroupNum) & " controls " & System.Net.WebUtility.HtmlEncode(DeviceLocation) & " " & System.Net.WebUtility.HtmlEncode(DeviceName) & " (" & System.Net.WebUtility.HtmlEncode(DeviceID) & ") (1-way)"
                                            Stat = Stat & "<br>" & vbCrLf
                                        End If

                                    Else ' couldn't find the device it was linked to
                                        Stat = Stat & "->Button" & Str(GroupNum) & " controls Unkown Device " & gDevice(DevNum).Links(LinkEntry).DeviceID
                                        Stat = Stat & "<br>" & vbCrLf
                                    End If ' found device it is controlling

                                End If ' found a match to analyze
                            Next LinkEntry 'Do next link
                        Next GroupNum ' no more groups to analyze, going to the next device
                        ' The blank separator lines follow only devices that printed a heading,
                        ' which keeps silent devices from leaving gaps in the list.
                        If (DoNWAYFound) Then
                            Stat = Stat & "<br>" & vbCrLf
                            Stat = Stat & "<br>" & vbCrLf
                        End If
                    Next DevNum
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & FormButton("button", "Main Configuration Page", "", "", "formbutton", True)
                    RetStr = Stat

                Case PAGE_ADD_DEVICE
                    Stat = Stat & "<p><h4>"
                    Stat = Stat & "Add New Insteon Device<hr noshade>"
                    ' close the header
                    Stat = Stat & "</p>" & vbCrLf & "</h4>"
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<br>" & vbCrLf

                    ' The address is entered as three 2-character boxes, id1 to id3, each
                    ' defaulting to 00. The page does not check their contents.
                    Stat = Stat & FormTextBox("Insteon Device ID :", "id1", "00", 2, False)
                    Stat = Stat & FormTextBox(".", "id2", "00", 2, True)
                    Stat = Stat & FormTextBox(".", "id3", "00", 2, True)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<br>" & vbCrLf

                    Stat = Stat & FormTextBox("Device Name:", "name", "New Lamp Module", 32, False)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & FormTextBox("Device Location:", "location", "House", 32, False)
                    Stat = Stat & "<br>" & vbCrLf
                    ' The polling interval box takes minutes and allows two characters, so values
                    ' up to 99 can be typed; 0 means no polling.
                    Stat = Stat & FormTextBox("Polling Interval (Minutes, 0=None):", "interval", "0", 2, False)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "(Note: You do not need to add the computer interface (PLC) device)<br>" & vbCrLf

                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & FormButton("button", "Confirm Add Device", "", "", "formbutton", True)
                    Stat = Stat & FormButton("button", "Abort Add Device", "", "", "formbutton", True)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<br>" & vbCrLf
                    RetStr = Stat

                Case PAGE_EDIT_DEVICE
                    Stat = Stat & "<p><h4>"
                    Stat = Stat & "Edit Insteon Device<hr noshade>"
                    ' close the header
                    Stat = Stat & "</p>" & vbCrLf & "</h4>"

                    ' gHTMLDevice holds the device index here. All the details come from that
                    ' device's settings section, with fallbacks such as "None" and "00.00.00" when
                    ' a value is missing.
                    DeviceAndButtonStr = "Device " & Trim(Str(gHTMLDevice))
                    DeviceLocation = util.GetStringSetting(DeviceAndButtonStr, "DeviceLocation", "None")
                    DeviceID = util.GetStringSetting(DeviceAndButtonStr, "DeviceID", "00.00.00")
                    DeviceName = util.GetStringSetting(DeviceAndButtonStr, "DeviceName", "")
                    DeviceType = util.GetStringSetting(DeviceAndButtonStr, "DeviceType", "0000")
                    FirmwareVersion = util.GetStringSetting(DeviceAndButtonStr, "FirmwareVer", "")
                    ReqPollInterval = util.GetIntSetting(DeviceAndButtonStr, "PollingInterval", 0)

                    ' The edit request is written to the log at level 2 with the device number,
                    ' address, name and location.
                    util.gLogManager.OutputHSLog("Edit Insteon Device #" & Str(gHTMLDevice) & " Addr: " & DeviceID & ", Name:" & DeviceName & ", Location:" & DeviceLocation, 2)
                    Stat = Stat & "Insteon Device ID: " & System.Net.WebUtility.HtmlEncode(DeviceID)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<br>" & vbCrLf

                    Stat = Stat & FormTextBox("Device Name:", "name", DeviceName, 32, False)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & FormTextBox("Device Location:", "location", DeviceLocation, 32, False)
                    Stat = Stat & "<br>" & vbCrLf

                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "Device Type: " & gDevice(gHTMLDevice).DevClass.DeviceDescription
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "Firmware Version: " & FirmwareVersion
                    Stat = Stat & "    [Comm Reliability: "
                    ' Same reliability rule as the device list. Below the PAGE_EDIT_DEVICE
                    ' interaction count the text reads "Currently Unavailable"; otherwise it is
                    ' the rounded success percentage or 100% when nothing failed.
                    If (gDevice(gHTMLDevice).TotalInteractions < PAGE_EDIT_DEVICE) Then
                        Stat = Stat & "Currently Unavailable"
                    ElseIf (gDevice(gHTMLDevice).FailedInteractions > 0) Then
                        Stat = Stat & (System.Math.Round(100 - (100 * gDevice(gHTMLDevice).FailedInteractions) / gDevice(gHTMLDevice).TotalInteractions)).ToString & "% (" & gDevice(gHTMLDevice).FailedInteractions.ToString & " failed out of " & gDevice(gHTMLDevice).TotalInteractions & " cmds)"
                    Else
                        Stat = Stat & "100%"
                    End If
                    Stat = Stat & "]<br>" & vbCrLf
                    If gDevice(gHTMLDevice).DevClass.CanDim Then

                        ' bLocationMatch is reused to hold the resume-dim flag. The ResumeDim
                        ' value is parsed with Val and tested against bit 2: "6" gives 6 And 2 =
                        ' 2, so True, while "1" or the default "0" gives False. The last on level
                        ' is shown only when the flag is set.
                        bLocationMatch = (CLng(Val(QueryDeviceSpecialValue(gHTMLDevice, "ResumeDim", "0"))) And 2L) > 0L

                        Stat = Stat & "Resume dim mode: " & bLocationMatch.ToString
                        Stat = Stat & "<br>" & vbCrLf
                        If (bLocationMatch) Then
                            Stat = Stat & "Last known 'on' level: " & Str(gLastOnLevel(gHTMLDevice))
                            Stat = Stat & "<br>" & vbCrLf
                        End If
                        ' DefaultOnLevel is stored on a 0 to 254 scale and shown as a percentage.
                        ' 254, also the default, shows 100, and 127 shows 50. Str adds its leading
                        ' space before the number.
                        Stat = Stat & "Default local on level: " & Str(CInt(Val(QueryDeviceSpecialValue(gHTMLDevice, "DefaultOnLevel", "254")) * 100.0 / 254.0)) & "%"
                        Stat = Stat & "<br>" & vbCrLf
                    End If

                    If gDevice(gHTMLDevice).DevClass.IsKeypadLincType Then
                        Stat = Stat & "<br>" & vbCrLf
                        ' Only keypad-type classes get this checkbox; it starts from the stored
                        ' NoChannelSync flag, which defaults to False.
                        DoNoSyncSetting = util.GetBoolSetting(DeviceAndButtonStr, "NoChannelSync", False)
                        Stat = Stat & FormCheckBox("Do not auto-sync keypad buttons.", "nosynccheck", "checked", DoNoSyncSetting, False)
                        Stat = Stat & "<br>" & vbCrLf
                    End If

                    ' The polling interval box appears only for devices whose class can control,
                    ' and it is prefilled from the stored interval, 0 by default.
                    If gDevice(gHTMLDevice).DevClass.CanControl Then
                        Stat = Stat & "<br>" & vbCrLf
                        Stat = Stat & "<br>" & vbCrLf
                        Stat = Stat & FormTextBox("Polling Interval (Minutes, 0=None):", "interval", Trim(Str(ReqPollInterval)), 2, False)
                    End If

                    Stat = Stat & "<br>" & vbCrLf

                    ' only show the group names if there is more than 1 group 
                    If gDevice(gHTMLDevice).DevClass.NumGroups > 1 Then

                        ' Channel name boxes appear only for devices with more than one group.
                        ' Each box shows the saved ChannelName<c>, or the class's default name
                        ' when that is blank, and its label always shows the default in
                        ' parentheses. The field names run group_name1, group_name2, and so on.
                        For c = 1 To gDevice(gHTMLDevice).DevClass.NumGroups
                            ' Note that this option can be reset to the devices default name
                            ' so we suppress using the default setting from the device
                            ' dictionary array to enable the loading of the string value 
                            ' from the config file
                            SceneName = util.GetStringSetting(DeviceAndButtonStr, "ChannelName" & c.ToString, "")

                            ' if there is no channel name from the config file then get it from the device
                            If SceneName.Length = 0 Then SceneName = gDevice(gHTMLDevice).DevClass.GroupName(c)
                            Stat = Stat & FormTextBox("Channel " & c.ToString & " Name: (" & gDevice(gHTMLDevice).DevClass.GroupName(c) & ")", "group_name" & c.ToString, SceneName, 32, False)
                            Stat = Stat & "<br>" & vbCrLf
                        Next
                    End If
                    Stat = Stat & "<br>" & vbCrLf

                    ' show link table for this device
                    DisplayLinkTable(Stat, False)

                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & FormButton("button", "Save Changes", "", "", "formbutton", True)
                    Stat = Stat & FormButton("button", "Main Device Menu", "", "", "formbutton", True)
                    Stat = Stat & FormButton("button", "Setup / Program Device for Use With BravoBex", "", "", "formbutton", True)

                    Stat = Stat & "<hr noshade>"
                    Stat = Stat & "Device Utility Functions"
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & FormButton("button", "Re-Read Device Links and Settings", "", "", "formbutton", True)
                    Stat = Stat & FormButton("button", "Check for New Links", "", "", "formbutton", True)
                    Stat = Stat & FormButton("button", "Delete a Link Entry", "", "", "formbutton", True)
                    Stat = Stat & FormButton("button", "Replace / Swap Out This Device", "", "", "formbutton", True)
                    Stat = Stat & "<br>" & vbCrLf

                    RetStr = Stat
                ' Shows the same device details as the edit page, but as read-only text, followed
                ' by the link table built with True and the delete and return buttons.
                Case PAGE_REMOVE_LINK
                    Stat = Stat & "<p><h4>"
                    Stat = Stat & "Delete Device Link Record<hr noshade>"
                    ' close the header
                    Stat = Stat & "</p>" & vbCrLf & "</h4>"

                    DeviceAndButtonStr = "Device " & Trim(Str(gHTMLDevice))
                    DeviceLocation = util.GetStringSetting(DeviceAndButtonStr, "DeviceLocation", "None")
                    DeviceID = util.GetStringSetting(DeviceAndButtonStr, "DeviceID", "00.00.00")
                    DeviceName = util.GetStringSetting(DeviceAndButtonStr, "DeviceName", "")
                    DeviceType = util.GetStringSetting(DeviceAndButtonStr, "DeviceType", "0000")
                    FirmwareVersion = util.GetStringSetting(DeviceAndButtonStr, "FirmwareVer", "")

                    ' The log entry matches the edit page's, with a different prefix so the two
                    ' entry points can be told apart.
                    util.gLogManager.OutputHSLog("In Edit - Insteon Device #" & Str(gHTMLDevice) & " Addr: " & DeviceID & ", Name:" & DeviceName & ", Location:" & DeviceLocation, 2)
                    Stat = Stat & "Insteon Device ID: " & System.Net.WebUtility.HtmlEncode(DeviceID)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "Device Name:" & System.Net.WebUtility.HtmlEncode(DeviceName)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "Device Location:" & System.Net.WebUtility.HtmlEncode(DeviceLocation)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "Device Type: " & gDevice(gHTMLDevice).DevClass.DeviceDescription
                    Stat = Stat & " Firmware Version: " & FirmwareVersion
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<br>" & vbCrLf

                    DisplayLinkTable(Stat, True)

                    Stat = Stat & "<hr noshade>"
                    Stat = Stat & "WARNING: Deleting links can cause devices to function improperly.  Using the 'Reprogram links' and 'Reprogram group' options in the device and group edit page will restore the links that are managed by this plug-in,"
                    Stat = Stat & " but NOT ANY OTHER LINKS, SUCH AS ONES CREATED BY MANUALLY TAP-LINKING DEVICES!"
                    Stat = Stat & "<hr noshade>"
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & FormButton("button", "Delete Selected Links", "", "", "formbutton", True)
                    Stat = Stat & FormButton("button", "Edit Device Page", "", "", "formbutton", True)
                    RetStr = Stat

                Case PAGE_REPLACE_PLC
                    Stat = Stat & "<p><h4>"
                    Stat = Stat & "Reprogram Insteon system for replacement Insteon Interface<hr noshade>"
                    ' close the header
                    Stat = Stat & "</p>" & vbCrLf & "</h4>"

                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "Current Interface Installed on the system: <hr noshade>"
                    ' The current interface address is printed as is. The "last" address falls
                    ' back to the current one when none is stored, so on a fresh setup both lines
                    ' match.
                    Stat = Stat & gInterfaceInsteonID
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<hr noshade>"
                    Stat = Stat & "Last Interface Installed on the system: <hr noshade>"
                    Stat = Stat & util.GetStringSetting("Config", "LastInterfaceAddress", gInterfaceInsteonID)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<hr noshade>"
                    ' The old interface address is entered in three 2-character boxes with the
                    ' same id1 to id3 names as the add device page.
                    Stat = Stat & FormTextBox("Old PLC Insteon Address :", "id1", "00", 2, False)
                    Stat = Stat & FormTextBox(".", "id2", "00", 2, False)
                    Stat = Stat & FormTextBox(".", "id3", "00", 2, False)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<hr noshade>"
                    Stat = Stat & "CAUTION: This function assumes that you have had to replace the Insteon computer interface on your"
                    Stat = Stat & " system with a new one.  Since each device has its own unique address that is encoded into every Insteon"
                    Stat = Stat & " device that it communicates with, all of the devices that used to communicate with the old interface can not"
                    Stat = Stat & " now communicate with the new one without reprogramming.  This function will reprogram all the remote devices"
                    Stat = Stat & " with the new interface address for you."
                    Stat = Stat & " Make sure all your Insteon devices are available for programming.  This process can not be undone."
                    Stat = Stat & " This process may take a considerable amount of time to complete depending on the number of devices that"
                    Stat = Stat & " are linked to the original interface.  Please check the final screen for any errors or messages."
                    Stat = Stat & "<hr noshade>"
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & FormButton("button", "DO IT NOW", "", "", "formbutton", True)
                    Stat = Stat & FormButton("button", "Back to Main Configuration Page", "", "", "formbutton", True)
                    RetStr = Stat
                Case PAGE_REPLACE_DEVICE
                    Stat = Stat & "<p><h4>"
                    Stat = Stat & "Replace and Reprogram Device<hr noshade>"
                    ' close the header
                    Stat = Stat & "</p>" & vbCrLf & "</h4>"

                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "Original device that will be replaced: <hr noshade>"

                    ' The device being replaced is the one selected in gHTMLDevice; its stored
                    ' details are shown read-only above the boxes for the new address.
                    DeviceAndButtonStr = "Device " & Trim(Str(gHTMLDevice))
                    DeviceLocation = util.GetStringSetting(DeviceAndButtonStr, "DeviceLocation", "None")
                    DeviceID = util.GetStringSetting(DeviceAndButtonStr, "DeviceID", "00.00.00")
                    DeviceName = util.GetStringSetting(DeviceAndButtonStr, "DeviceName", "")
                    DeviceType = util.GetStringSetting(DeviceAndButtonStr, "DeviceType", "0000")
                    FirmwareVersion = util.GetStringSetting(DeviceAndButtonStr, "FirmwareVer", "")

                    util.gLogManager.OutputHSLog("In Replace - Device #" & Str(gHTMLDevice) & " Addr: " & DeviceID & ", Name:" & DeviceName & ", Location:" & DeviceLocation, 2)
                    Stat = Stat & "Insteon Device ID: " & System.Net.WebUtility.HtmlEncode(DeviceID)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "Device Name:" & System.Net.WebUtility.HtmlEncode(DeviceName)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "Device Location:" & System.Net.WebUtility.HtmlEncode(DeviceLocation)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "Device Type: " & gDevice(gHTMLDevice).DevClass.DeviceDescription
                    Stat = Stat & " Firmware Version: " & FirmwareVersion
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<hr noshade>"
                    ' The replacement address uses the same three-box id1 to id3 fields as the add
                    ' device and interface swap pages.
                    Stat = Stat & FormTextBox("New/Replacement Device ID :", "id1", "00", 2, False)
                    Stat = Stat & FormTextBox(".", "id2", "00", 2, False)
                    Stat = Stat & FormTextBox(".", "id3", "00", 2, False)
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & "<hr noshade>"
                    Stat = Stat & "CAUTION: This function will try to program the new device with the currently selected device's settings."
                    Stat = Stat & " It will also remove the old device address from the plug-in and associate the new device address with"
                    Stat = Stat & " this device record.  As well all other devices that have a link to the currently selected device *WILL"
                    Stat = Stat & " BE REPROGRAMMED WITH THE NEW DEVICE ADDRESS anywhere the old address appeared.  Groups will also be"
                    Stat = Stat & " updated with the new device address anywhere the old device address appeared."
                    Stat = Stat & " Make sure all your Insteon devices are available for programming.  This process can not be undone."
                    Stat = Stat & " This process may take a considerable amount of time to complete depending on the number of devices that"
                    Stat = Stat & " are linked to the original device."
                    Stat = Stat & "<hr noshade>"
                    Stat = Stat & "<br>" & vbCrLf
                    Stat = Stat & FormButton("button", "DO IT NOW", "", "", "formbutton", True)
                    Stat = Stat & FormButton("button", "Back to Edit Device Page", "", "", "formbutton", True)
                    RetStr = Stat

                Case PAGE_PROGRESS
                    ' check progress while device programming happens

                    Stat = Stat & "<p><h4>"
                    ' The status message is always shown. While the job runs, the progress text
                    ' and a "do not leave" note are added. The Continue button appears only after
                    ' IsJobRunning turns False, so this form offers no way forward mid-job.
                    Stat = Stat & (gBkUpdate.GetStatusMsg & "<br>" & vbCrLf)
                    Stat = Stat & "<hr noshade>"

                    If (gBkUpdate.IsJobRunning) Then
                        Stat = Stat & (gBkUpdate.GetProgressMsg & "<br>" & vbCrLf)
                        Stat = Stat & "</p>" & vbCrLf & "</h4>"
                        Stat = Stat & "The plug-in is currently working.  This page will refresh regularly and update the status.  Do not leave this page until the 'Continue' button is presented."
                        Stat = Stat & "<hr noshade>"
                    Else
                        ' close the header
                        Stat = Stat & "</p>" & vbCrLf & "</h4>"
                        Stat = Stat & "Press the 'Continue' button to continue setting up the plug-in"
                        Stat = Stat & "<hr noshade>"

                        Stat = Stat & FormButton("button", "Continue", "", "", "formbutton", True)
                        Stat = Stat & "<hr noshade>"

                    End If

                    ' gHTMLSetupPage is set to the progress page on both the running and the
                    ' finished path.
                    gHTMLSetupPage = PAGE_PROGRESS
                    RetStr = Stat
                Case PAGE_TAPADD_PROGRESS
                    ' check progress while device programming happens

                    If (Not bGroupMapInProgress) Then
                        ' The choice uses bGroupMapInProgress, taken from gBkUpdate at the top of
                        ' the function. With no job running, the tap-link instructions and the
                        ' Done button are shown. While a job runs, only the reading message
                        ' appears, with no button, until a later refresh finds the job finished.
                        Stat = Stat & "<p><h4>"
                        Stat = Stat & "The Insteon interface is now in Tap-link mode.<br>" & vbCrLf
                        Stat = Stat & "</p>" & vbCrLf & "</h4>"
                        Stat = Stat & "For each device you wish to add/register with the plug-in simply go to the device and activate it's tap-link function (see the device documentation)."
                        Stat = Stat & "<br>" & vbCrLf
                        Stat = Stat & "When done select the 'Done Tap-Adding' button below and go back to the device edit screen to add your device details like name and location"
                        Stat = Stat & "<br>" & vbCrLf
                        Stat = Stat & "then select the 'Program for use with HomeSeer' option."
                        Stat = Stat & "<br>" & vbCrLf
                        Stat = Stat & "If you are going to be adding multiple devices just keep track of the order you added them.  They will be listed in the same order."
                        Stat = Stat & "<br>" & vbCrLf

                        Stat = Stat & "<hr noshade>"
                        Stat = Stat & "This page will refresh regularly and update the status."
                        Stat = Stat & "<hr noshade>"

                        Stat = Stat & "<br>" & vbCrLf
                        ' The last tap-added device text is shown only when it is non-empty, so
                        ' the first visit shows just the instructions and the Done button.
                        If gTapAddLastDeviceType.Length > 0 Then
                            Stat = Stat & gTapAddLastDeviceType

                            Stat = Stat & "<hr noshade>"
                            Stat = Stat & "<br>" & vbCrLf
                        End If
                        Stat = Stat & FormButton("button", "Done Tap-Adding Devices", "", "", "formbutton", True)
                        Stat = Stat & "<br>" & vbCrLf

                        RetStr = Stat
                        gHTMLSetupPage = PAGE_TAPADD_PROGRESS
                    Else ' tap-add is active, but reading device
                        Stat = Stat & "<p><h4>"
                        Stat = Stat & "The Insteon interface is now in reading the basic programming information for your newly tap-added device.<br>" & vbCrLf
                        Stat = Stat & "</p>" & vbCrLf & "</h4>"
                        Stat = Stat & "This will only take a few seconds.  Please do not tap-add another device until the normal tap-add mode screen appears."
                        Stat = Stat & "<br>" & vbCrLf
                        Stat = Stat & "<br>" & vbCrLf
                        Stat = Stat & "This page will refresh regularly and update the status."
                        Stat = Stat & "<hr noshade>"
                        Stat = Stat & "<br>" & vbCrLf

                        Stat = Stat & "Reading settings for: " & gTapAddLastDeviceType
                        Stat = Stat & "<hr noshade>"
                        Stat = Stat & "<br>" & vbCrLf

                        RetStr = Stat
                        gHTMLSetupPage = PAGE_TAPADD_PROGRESS
                    End If

                Case PAGE_REPORT_INFO
                    ' a generic page that isn't to be used for heavy scripting, but may be handy for simply things like
                    ' reporting the progress of something
                    Stat = Stat & "<hr noshade>"
                    Stat = Stat & "<p><h4>"
                    ' gHTMLInfoMessage is inserted as is between the heading tags, so any markup
                    ' it holds is rendered. The Continue button is the page's only action.
                    Stat = Stat & (gHTMLInfoMessage & "<br>" & vbCrLf)
                    Stat = Stat & "</p>" & vbCrLf & "</h4>"
                    Stat = Stat & "<hr noshade>"
                    Stat = Stat & "<hr noshade>"

                    Stat = Stat & FormButton("button", "Continue", "", "", "formbutton", True)

                    RetStr = Stat

            End Select

        Catch ex As Exception
            ' The failure is logged under the name BuildPage. Because every case assigns RetStr
            ' only as its last step, RetStr is still empty here and the caller receives an empty
            ' page.
            util.gLogManager.ReportError("BuildPage", ex)
        End Try

        Return RetStr

    End Function

#End Region

End Class
