Imports System.Threading

Partial Public Class HSPI

#Region "Plug-in State"

#End Region

#Region "Globals Used as Arrays or Collections"

#End Region

#Region "Global Simple Types"

#End Region

#Region "New Override Public Functions"
    Public Sub SetIOEx(ByVal dv As Object, ByVal housecode As String, ByVal devicecode As String, ByVal Command As Integer, ByVal brightness As Integer, ByVal data1 As Integer, ByVal data2 As Integer, ByVal voice_command As String, ByVal host As String)
        'IO for a X10 house code or device.
        Dim DeviceList() As String
        Dim index2 As Integer

        Try
            ' This returns silently, without logging, so commands are dropped while the interface
            ' is down.
            If Not gInterfaceIsGood Then Exit Sub 'This test will keep the program from sending commands if the interface is no longer good

            ' gIgnoreSetIO is reset to False during global initialization.
            If gIgnoreSetIO = False Then  'If we have not set the global flag to disable this SetIO, the process it
                ' Device house codes are tested before group house codes. A code in both lists is
                ' treated as a device, and a code in neither falls through to the final Exit Sub
                ' with no log.
                If gDeviceHouseCode.IsThisOneOfMyHouseCodes(housecode) Then

                    ' For example, "1+3" gives "1" and "3". Each is checked and sent on its own,
                    ' with its own update test.
                    DeviceList = Split(devicecode, "+") 'Multiple devices stacked with + signs
                    For index2 = LBound(DeviceList) To UBound(DeviceList)
                        ' Devices the update manager marks as being updated by the plug-in itself
                        ' are skipped, so an internal status change is not sent back out to the
                        ' device.
                        If Not (gDeviceUpdateManager.IsDeviceBeingUpdated(housecode & DeviceList(index2))) Then
                            'This is a device to process
                            gLogManager.OutputHSLog("Processing SetIO for device - " & housecode & DeviceList(index2) & " Cmd: " & Str(Command) & " Bright: " & Str(brightness) & " Data1: " & Str(data1) & " Data2: " & Str(data2), LogItemLevel.DEBUG)
                            TransmitDeviceCommand(housecode, DeviceList(index2), Command, brightness, data1, data2)
                        Else
                            'We ignore this SetIO
                            gLogManager.OutputHSLog("Ignoring SetIO for " & housecode & DeviceList(index2) & " Cmd: " & Str(Command) & " Bright: " & Str(brightness) & " because the device update manager indicated it was an internal update.", LogItemLevel.INFO2)
                        End If
                    Next
                    Exit Sub
                ElseIf gGroupHouseCode.IsThisOneOfMyHouseCodes(housecode) Then

                    DeviceList = Split(devicecode, "+")
                    For index2 = LBound(DeviceList) To UBound(DeviceList)
                        If Not (gDeviceUpdateManager.IsDeviceBeingUpdated(housecode & DeviceList(index2))) Then
                            'This is a group to process
                            gLogManager.OutputHSLog("Processing SetIO for group - " & housecode & DeviceList(index2) & " Cmd: " & Str(Command) & " Bright: " & Str(brightness) & " Data1: " & Str(data1) & " Data2: " & Str(data2), LogItemLevel.DEBUG)
                            TransmitGroupCommand(housecode, DeviceList(index2), Command, brightness, data1, data2)
                        Else
                            'We ignore this SetIO
                            gLogManager.OutputHSLog("Ignoring SetIO for " & housecode & DeviceList(index2) & " Cmd: " & Str(Command) & " Bright: " & Str(brightness) & " because the device update manager indicated it was an internal update", LogItemLevel.INFO2)
                        End If
                    Next
                    Exit Sub
                End If
            Else
                'We have the global flag set to ignore these commands
                gLogManager.OutputHSLog("Ignoring SetIO for " & housecode & devicecode & " Cmd: " & Str(Command) & " Bright: " & Str(brightness) & " because the global IgnoreSetIO flag is set.", LogItemLevel.INFO2)
            End If
            Exit Sub

        Catch ex As Exception
            gLogManager.ReportError("SetIOEx", ex)
        Finally

        End Try
    End Sub

    Public Function PollDevice(ByVal ref As Long, ByVal housecode As String, ByVal devicecode As String) As String
        'This function is called periodically by the HS system for every
        'device which has a PollType of DevTypePollLink.  It is also called
        'when selecting menus, when a trigger is setup with DevTypePollLink
        'specified as the device type, and when a page is created by
        'HS which references a device with DevTypePollLink.  The return
        'value from this function is used to display the status of a device.
        'The PollType is specified by the DevClass flag returned by this
        'plugin when enumerating devices.
        'e.g.:    PollDevice = "On"
        '         PollDevice = "Off"
        '         PollDevice = "Dim 50%"
        '         PollDevice = "50%"
        '         PollDevice = "Half Open"

        PollDevice = ""

        Dim InsteonID As String
        Dim status As Integer
        Dim DevIndex As Integer
        Dim BaseStatus As Integer

        status = -1
        BaseStatus = 0

        Try
            ' A house code that is not a device house code, including a group house code, returns
            ' "" with no poll.
            If gDeviceHouseCode.IsThisOneOfMyHouseCodes(housecode) Then 'Is this house code mine, I ask because some GroupHouseCode can also ask for a status
                If Not gInterfaceIsGood Then
                    ' This is checked after the house-code test, so codes owned by others still
                    ' get "" rather than this text.
                    PollDevice = "SDM not functional"
                    Exit Function
                End If
                'This happens to be a House Code in one of my Devices. Process the Poll.
                InsteonID = FindInsteonIDFromHCDC(housecode, devicecode, BaseStatus)
                DevIndex = FindDeviceIndexFromInsteonID(InsteonID)

                'We should only look for status from a device that is capable of Inputting signal
                If (gDevice(DevIndex).DevClass.CanControl And BaseStatus = 1) Then

                    gLogManager.OutputHSLog("Requesting Insteon status (Polling) for device " & InsteonID, 3)

                    'We convert percentage back to an 8 bit value. It is probably not exactly what the device has,
                    'But about equal. For exact status, look in the log file, I also report the 8 bit log files in the received CMD/ACK in the devices log
                    'Then we look at where we are and what we need to display, ON/OFF, %, etc...
                    status = GetInsteonDeviceStatus(InsteonID) '...Requesting status
                    If status > -1 Then
                        ' This scales the 0-254 level to a percentage. For example, 127 gives 50
                        ' and 254 gives 100. The next line caps any result above 100.
                        status = CInt(status * 100 / 254)
                        If status > 100 Then status = 100
                        Call SetHSDeviceStatusAndValue(housecode, devicecode, status, False) ' updating HS status with normalised %.... 
                        SyncExtraChannels(DevIndex, 1, (status > 0), False)
                        ' Only non-zero levels are kept, so an Off reading keeps the last on
                        ' level. That value defaults to 100 at initialization.
                        If status > 0 Then gLastOnLevel(DevIndex) = status
                        Select Case status
                            Case 0
                                PollDevice = "Off"
                            Case 100
                                PollDevice = "On"
                            Case Else
                                ' Str puts a leading space before a positive number, so 50 gives
                                ' "Dim 50%".
                                PollDevice = "Dim" & Str(status) & "%"
                        End Select
                    Else
                        PollDevice = "Polling Failed"
                        ' -1 marks the device status as failed instead of leaving the old value.
                        SetHSDeviceStatusAndValue(housecode, devicecode, -1, False)
                    End If
                Else
                    PollDevice = "Non load device"
                End If
            End If

        Catch ex As Exception
            gLogManager.ReportError("PollDevice", ex)
        End Try
    End Function

    Public Function SupportsConfigDevice() As Boolean
        'Return true if the plug-in supports device configuration.

        Return True

    End Function

    Public Sub ConfigDevice(ByVal HC As String, ByVal dc As String)
        'This function is called from HSCONFIG.VBS by the HS Config
        'application.  It indicates that a user wishes to configure
        'a device owned by this plug-in.  This would only be done if
        'SupportsConfigDevice() returns true.

    End Sub

    Public Function SupportsTriggerUI() As Boolean
        'Return true if the plug-in supports device control from the Trigger Dialog
        Return True     'We want the Triggers
    End Function

    Public Function SupportsActionUI() As Boolean
        'Return true if the plug-in supports device control from the Action Dialog
        Return False    'We don't have any Actions
    End Function

    Public Function ActionUI(ByVal action_str As String) As String
        'A trigger UI is being displayed, returns the HTML needed
        'to call for a configuration property list as used in the
        'TriggerUI function described in API.TXT.  This function will
        'only be called if the HS system has called SupportsActionUI()
        'and it returned true.
        Return ""
    End Function

    Public Sub TriggerAction(ByVal actionstr As String)
        'Calculate flags and notify HS trigger manager.  This function
        'will only be called if the HS system has called SupportsTriggerUI()
        'and it returned true.

    End Sub

    Public Function TriggerUI(ByVal trig_str As String) As String
        'Process Special Trigger, we give the list of the Groups available.
        'Trig_str example:
        'Insteon\06 1F 2D\11:1
        '[0]    [1]        [2]

        Dim GroupNumber As String
        Dim GroupNumIndex As Integer
        Dim DeviceName, DeviceLocation, DeviceID As String
        Dim ListIndex As Integer
        Dim GroupName As String
        Dim DeviceTriggerUI As String
        Dim SortedDeviceList As SortedList
        Dim DeviceIndex As Integer

        GroupName = ""
        DeviceName = ""
        DeviceLocation = ""
        DeviceID = ""

        DeviceTriggerUI = "" 'Default to No Trigger available

        Try
            GroupNumber = "0"
            SortedDeviceList = New SortedList

            LoadSortedDeviceList(SortedDeviceList)  ' Loads a sorted list with Location + Name + Control String and pairs this to the Device Pointer

            ' These are tab-separated fields for the HS trigger dialog. GroupNumber stays "0" for
            ' both lists.
            DeviceTriggerUI = "Insteon Special Triggers" & vbTab & 1 & vbTab & GroupNumber & vbTab _
                             & "Select Insteon Device:" & vbTab
            ' This assumes the sorted list holds exactly gNumDevices entries. GetByIndex is
            ' zero-based while device numbering starts at 1.
            For ListIndex = 1 To gNumDevices
                DeviceIndex = CInt(SortedDeviceList.GetByIndex(ListIndex - 1))

                GroupName = "Device " & Trim(CStr(DeviceIndex))
                DeviceName = GetStringSetting(GroupName, "DeviceName", "")
                DeviceLocation = GetStringSetting(GroupName, "DeviceLocation", "")
                DeviceID = GetStringSetting(GroupName, "DeviceID", "")

                If gDevice(DeviceIndex).DevClass.HasLocalControl Then
                    'Process trigger for Device Group
                    For GroupNumIndex = 1 To gDevice(DeviceIndex).DevClass.NumGroups
                        ' The bracketed " [ID:button]" part must match the text built in
                        ' ProcessInsteonTrigger and parsed in TriggerUIFormat. For example, " [06
                        ' 1F 2D:1]" is read back as address "06 1F 2D" and button 1.
                        DeviceTriggerUI &= DeviceLocation & " " & DeviceName & " " & gDevice(DeviceIndex).DevClass.GroupName(GroupNumIndex) & Chr(5) & " [" & DeviceID & ":" & gDevice(DeviceIndex).DevClass.GroupButtonNumber(GroupNumIndex).ToString & "]" & vbTab
                    Next
                End If
                'Process trigger for Network Controlable Device
                'When we implement Networkable Devices, this is where would we do it. Since we don't support them, skip
            Next
            ' vbCr starts the second list, which holds the actions the chosen device must perform.
            DeviceTriggerUI &= vbCr & vbTab & vbTab & 1 & vbTab & GroupNumber _
                                 & vbTab & "When the Selected Device Does the Following:"
            ' These action texts must stay word for word the same as the ones appended in
            ' ProcessInsteonTrigger, because the trigger string passed to PreCheckTrigger and
            ' CheckTrigger is built from those.
            DeviceTriggerUI &= vbTab & "Transmits a Start Ramp Down Command" & vbTab & "Transmits a Start Ramp Up Command" _
                                     & vbTab & "Transmits a Ramp Down 1 Command" & vbTab & "Transmits a Ramp Up 1 Command" _
                                     & vbTab & "Transmits a Ramp Stop Command" & vbTab & "Transmits a Fast On Command" _
                                     & vbTab & "Transmits a Fast Off Command"
            DeviceTriggerUI &= vbTab & "Transmits a Local Load Control Off Command" & vbTab & "Transmits a Local Load Control On Command" _
                                     & vbTab & "Transmits an On Command" & vbTab & "Transmits an Off Command"

        Catch ex As Exception
            gLogManager.ReportError("TriggerUI", ex)
            DeviceTriggerUI = ""
        End Try
        Return DeviceTriggerUI
    End Function

    Public Function SupportsConditionUI() As Boolean
        'We do not support Conditions active in HS II, instead use Triggers, so SupportsConditions = FALSE
        Return False
    End Function

    Public Function ConditionUI(ByVal cond_num As Integer) As String
        'No Condition Support
        Return ""
    End Function

    Public Function ConditionUIFormat(ByVal cond_str As String) As String
        'No Condition Support
        Return ""
    End Function

    Public Function ConditionCheck(ByVal cond_str As String) As Boolean
        'No Condition Support
        Return False
    End Function

    Public Function TriggerUIFormat(ByVal trig As String) As String
        'Process Trigger like this:
        '<Device ID>\Button Number\condition (>=, =, !=, <=) to set (On, Off, Dim, Half Open, etc) #\%
        'You can use vbTab to break up the action string
        Dim TrigText As String
        Dim TrigParts() As String
        Dim DeviceID As String
        Dim DeviceCMD As String  'This is the Live Link change to Device passed from HS
        Dim ReturnedString As String
        Dim ButtonNumber As Integer
        Dim DeviceIndex As Integer
        Dim ButtonNumIndex As Integer
        Dim DeviceNameIndex As Integer
        Dim StringConstructor2 As String
        Dim GroupName As String
        Dim DeviceName As String
        Dim DeviceLocation As String

        TrigText = ""
        ReturnedString = ""
        DeviceID = ""
        DeviceCMD = ""
        ButtonNumber = 0
        DeviceIndex = -1
        ButtonNumIndex = 0
        DeviceNameIndex = -1
        StringConstructor2 = ""
        GroupName = ""
        DeviceName = ""
        DeviceLocation = ""

        ' trig must have at least four Chr(2)-separated parts. Parts 2 and 3 are read outside the
        ' Try, so a shorter string throws out of this function.
        TrigParts = Split(trig, Chr(2))
        DeviceID = Trim(TrigParts(2))
        'In case the device no longer is valid, will output warning
        ReturnedString = DeviceID & " (Insteon device no longer valid)"

        Try
            If DeviceID.Length >= 12 Then 'Insteon Addresses are 8 Char. + 3 Chars for :99 ButtonNumber so trigger str cannot be less than 11
                ' This strips the surrounding brackets. For example, "[06 1F 2D:1]" (12 chars)
                ' becomes "06 1F 2D:1".
                DeviceID = DeviceID.Substring(1, DeviceID.Length - 2)
                DeviceCMD = DeviceID.Substring(0, DeviceID.LastIndexOf(":"))
                ' Val reads the leading digits after the last ":". Text that is not numeric gives
                ' button 0.
                ButtonNumber = CInt(Val(DeviceID.Substring(DeviceID.LastIndexOf(":") + 1)))

                If ValidateInsteonAddress(DeviceCMD) Then
                    DeviceIndex = FindDeviceIndexFromInsteonID(DeviceCMD)
                    If DeviceIndex > -1 Then
                        StringConstructor2 = "Device " & Trim(CStr(DeviceIndex)) 'Used for DB string Manipulation
                        DeviceName = GetStringSetting(StringConstructor2, "DeviceName", "")
                        DeviceLocation = GetStringSetting(StringConstructor2, "DeviceLocation", "")
                        'Calculate Device Group
                        For ButtonNumIndex = 1 To gDevice(DeviceIndex).DevClass.NumGroups
                            If ButtonNumber = gDevice(DeviceIndex).DevClass.GroupButtonNumber(ButtonNumIndex) Then DeviceNameIndex = ButtonNumIndex : Exit For
                        Next ButtonNumIndex

                        ' If the device exists but none of its groups has this button number, the
                        ' "no longer valid" text is kept.
                        If DeviceNameIndex > -1 Then 'We found the device group button number
                            ReturnedString = "'" & DeviceLocation & " " & DeviceName & " " & gDevice(DeviceIndex).DevClass.GroupName(DeviceNameIndex) & "'"
                        End If
                    End If
                End If
            End If
        Catch
        End Try

        TrigText = "Insteon device " & ReturnedString & " " & TrigParts(3)

        Return TrigText

    End Function

    Public Function ActionUIFormat(ByVal action As String) As String
        'No Trigger support
        Return ""
    End Function

    Public Sub ProcessInsteonTrigger(ByVal DeviceID As String, ByVal Command As String, ByVal Command2 As String, Optional ByVal Group As Integer = 1)
        'We Process Command from Devices for which we have Triggers set.
        Dim isTriggered() As String
        Dim devLocation As String
        Dim devID As String
        Dim DeviceIndex As Integer
        Dim myprocessstr As String = ""
        Dim DoTriggered As Boolean
        Dim SpecialTrigger As String = ""

        devID = ""
        devLocation = ""

        For DeviceIndex = 1 To gNumDevices
            If DeviceID = gDevice(DeviceIndex).InsteonAddress Then
                ' The loop does not stop at the first match, so if an address appears more than
                ' once, the last matching device builds the string.
                SpecialTrigger = "Insteon" & Chr(2) & "Insteon Special Triggers" & Chr(2) & " [" & DeviceID & ":" & Group.ToString & "]" & Chr(2)
                Select Case Command
                    'Process Command from Device
                    Case "22"
                        SpecialTrigger &= "Transmits a Local Load Control Off Command"
                    Case "23"
                        SpecialTrigger &= "Transmits a Local Load Control On Command"
                    Case "17"
                        'Both Start Ramp Up and Start Ramp Down commands send the same command, the first byte is what changes.
                        '00 = Start Ramp Down 
                        '40 = Start Ramp Up
                        If Command2 = "00" Then
                            SpecialTrigger &= "Transmits a Start Ramp Down Command"
                        Else
                            SpecialTrigger &= "Transmits a Start Ramp Up Command"
                        End If
                    Case "16"
                        SpecialTrigger &= "Transmits a Ramp Down 1 Command"
                    Case "15"
                        SpecialTrigger &= "Transmits a Ramp Up 1 Command"
                    Case "18"
                        SpecialTrigger &= "Transmits a Ramp Stop Command"
                    Case "12"
                        SpecialTrigger &= "Transmits a Fast On Command"
                    Case "14"
                        SpecialTrigger &= "Transmits a Fast Off Command"
                    Case "13"
                        SpecialTrigger &= "Transmits an Off Command"
                    Case "11"
                        SpecialTrigger &= "Transmits an On Command"
                End Select
            End If
        Next DeviceIndex
        ' Any matching address makes SpecialTrigger non-empty. An unlisted Command still reaches
        ' the callbacks, as the prefix ending in Chr(2) with no action text.
        If Not SpecialTrigger = "" Then
            'Now we process the triggers going to PreCheckTrigger/CheckTrigger
            'so any events tied to these triggers can happen
            'this line is for a plugin trigger to create the appropriate string
            isTriggered = callback.PreCheckTrigger(SpecialTrigger)
            'this line is for a plugin to test whether a trigger fires
            DoTriggered = callback.CheckTrigger(SpecialTrigger)
        End If
    End Sub

    Public Sub ModifyTriggerUI(ByVal controls As Collection)
        'Called from HS to change the UI.
    End Sub

    Public Sub ModifyActionUI(ByVal controls As Collection)
        'Called from HS to change the UI.
    End Sub

    Public Function ValidateTriggerUI(ByVal trigstr As String) As String
        'Validates a trigger UI after it was selected
        Return "" 'null means the trigger is fine

    End Function

    Public Function ValidateActionUI(ByVal actionstr As String) As String
        'Validates the actions after it was selected and displayed for the first time
        Return "" 'null means the action parameters OK.

    End Function

    Public Function CustomActionDialogUI(ByVal action_string As String) As String
        'Displays custom UI (which you create in ActionUI) if the user has selected it for this action.
        Return "Error: don't call this function for the Test plugin!"
    End Function

    Public Sub SelectMenu(ByVal menu_name As String)
        'The menu "menu_name" has been displayed and selected
    End Sub

    Public Sub ButtonPress(ByVal button_name As String)
        'The button "button_name" has been pressed.

    End Sub
#End Region

#Region "Plug-in Initialization and Shutdown"
    Private Function InitPlugin(ByVal Mode As Integer) As String
        gLogManager.OutputHSLog("Enter InitPlugin", 3)
        Dim ErrorText As String
        Dim ReturnValue As String
        Dim Index As Integer
        Dim HSVersion As Integer

        Try
            ErrorText = ""
            HSVersion = CInt(hs.InterfaceVersion())
            If HSVersion < 2 Then
                MsgBox("Sorry, you need a newer version of HomeSeer to run this plugin: Insteon", MsgBoxStyle.Critical)
                Return "Newer version of HomeSeer required to run Insteon"
            End If

            ' Global initialization is shared by both modes and runs once. The per-mode setup
            ' below still runs when it has already been done.
            If gPluginInitialized Then
                gLogManager.OutputHSLog("Global initialization already completed.", 3)
            Else
                gLogManager.InitializationRestarted()
                gLogManager.OutputHSLog("Global initialization of plug-in required, starting up.", 3)
                If gGlobalInitFailed Then
                    gLogManager.OutputHSLog("Global initialization previously failed.  Not trying again.", 3)
                    Return "2nd attempt to global init the plug-in was ignored."
                End If
                gShutdown = False
                gHTMLSetupPage = 0
                gIgnoreSetIO = False
                gInterfaceIsGood = False
                ' This flag is raised before the hardware is touched and cleared only at the end
                ' of a fully successful start. A failed or throwing Interface_Initialize therefore
                ' leaves it True, and every later call returns at the check above without
                ' retrying.
                gGlobalInitFailed = True
                gLogManager.OutputHSLog("Initializing Insteon hardware interface...", 3)
                ErrorText = Interface_Initialize()
                If ErrorText.Length = 0 Then
                    gLogManager.OutputHSLog("Insteon hardware interface initialized.", 3)
                    gInterfaceIsGood = True
                    gPluginInitialized = True
                    gTransmitMsgThread = New Thread(AddressOf TransmitMsgThread)
                    gTransmitMsgThread.Start()
                    ' The handler is added on every successful global initialization. The interval
                    ' of 15000 ms polls every 15 seconds.
                    AddHandler ScheduledPollTimer.Tick, AddressOf OnScheduledScheduledPollDevices
                    ScheduledPollTimer.Interval = 15000
                    ScheduledPollTimer.Enabled = True
                    gPollingEnabled = True
                    gGlobalInitFailed = False
                    hs.RegisterEventCB(32, Me)
                Else
                    gLogManager.OutputHSLog("Insteon hardware interface initialization failed.", 3)
                    Return ErrorText
                End If
            End If

            ' Mode 1 is the X10 interface and Mode 2 is the I/O (Insteon) interface. Each returns
            ' an error text if it is already initialized.
            If Mode = 1 Then
                If gX10Initialized Then
                    Return "X10 Protocol Interface Already initialized"
                End If
                gLogManager.OutputHSLog("X10 Protocol Interface Initializing...", 2)
                gX10AddrStack = ""
                gX10Initialized = True
            End If

            If Mode = 2 Then
                If gIOInitialized Then
                    Return "I/O(Insteon Protocol) Already initialized"
                End If
                gLogManager.OutputHSLog("I/O(Insteon Protocol) Interface Initializing...", 2)
                ' Device slots are indexed 1 to PAGE_REPORT_INFO (255) and link addresses 1 to
                ' 254. Index 0 is never set here.
                For Index = 1 To PAGE_REPORT_INFO
                    gDevice(Index).Initialize()
                Next
                For Index = 1 To 254
                    gLinkAddressAllocated(Index) = 0
                Next
                For Index = 1 To PAGE_REPORT_INFO
                    gLastOnLevel(Index) = 100
                Next
                LoadGlobalConfigs()
                InitDevices()
                ' The receive queues and wait flags are cleared only after devices are loaded, so
                ' no stale replies are left waiting.
                gIOInitialized = True
                gReceivedInsteonRaw.Clear()
                gReceivedInsteonText.Clear()
                gWaitingForInsteonText = False
                gWaitingForInsteonRaw = False
                ' This is set on both start and shutdown of the I/O interface, so extended devices
                ' are reloaded after any restart.
                gExtDevicesNeedLoading = True
                gLogManager.OutputHSLog("I/O(Insteon Protocol) Interface Initialized.", 2)
            End If

        Catch ex As Exception
            gLogManager.ReportError("InitPlugin", ex)
            ' The exception text becomes the return value, so HS sees the start as failed.
            ErrorText = ex.ToString()
        End Try

        ' This runs after a caught exception too, but the early Return paths above skip it and
        ' InitializationComplete.
        hs.RegisterLinkEx(Me, "Insteon")
        ReturnValue = ErrorText
        gLogManager.OutputHSLog("Exit InitPlugin", 3)
        gLogManager.InitializationComplete()
        Return ReturnValue
    End Function

    Private Sub ShutdownPlugin(ByVal Mode As Integer)
        If Mode = 1 Then
            gLogManager.OutputHSLog("X10 plug-in shutdown requested.", 3)
            gX10Initialized = False
        End If

        If Mode = 2 Then
            gLogManager.OutputHSLog("I/O plug-in shutdown requested.", 3)
            gPollingEnabled = False
            gIOInitialized = False
            gExtDevicesNeedLoading = True
        End If

        ' The expression reads as (Not a And Not b) AndAlso c. Global shutdown happens only when
        ' neither interface is still active and the global start had succeeded.
        If Not gIOInitialized And Not gX10Initialized AndAlso gPluginInitialized Then
            gLogManager.OutputHSLog("Global plug-in shutdown required, no interfaces active.", 3)
            ' gShutdown tells the transmit thread to end. The loop below waits for it before
            ' Interface_Shutdown, so the thread is not sending while the interface closes.
            ' DoEvents keeps the UI message loop running during the wait.
            gShutdown = True
            ScheduledPollTimer.Enabled = False
            RemoveHandler ScheduledPollTimer.Tick, AddressOf OnScheduledScheduledPollDevices
            Do While gTransmitMsgThread.IsAlive
                Application.DoEvents()
            Loop
            Interface_Shutdown()
            gPluginInitialized = False
            ' The interface ID is saved only on a global shutdown.
            SaveStringSetting("Config", "LastInterfaceAddress", gInterfaceInsteonID)
            Try
                ' Errors from unregistering the help links are ignored so shutdown always
                ' completes.
                hs.UnRegisterHelpLinks("Insteon")
            Catch ex As Exception
            End Try
        End If
    End Sub
#End Region

End Class
