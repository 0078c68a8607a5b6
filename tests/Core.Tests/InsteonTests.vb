Imports Scheduler
Imports System.Text.RegularExpressions

''' <summary>
''' The INSTEON plug-in loaded by the core, against the PLM stand-in on a pseudo-terminal pair,
''' with a dimmer (11.22.33, Lamp in Den) in its Insteon.ini.
''' </summary>
Public Class InsteonTests
    ''' <summary>
    ''' Exercises the modem plug-in, loaded into the core, against PLM.exe. PLM.exe runs on a
    ''' pseudo-terminal pair, prints what the plug-in sends and accepts typed lines that simulate
    ''' device traffic. Modem writes a two-device Insteon.ini, starts PLM.exe with the modem address
    ''' AA.BB.CC and the device list, then boots a CoreHost whose plug-in line names port 5.
    ''' Disposing a Modem stops the host before the terminal pair. Tests act through plug-in calls
    ''' such as SetIOEx, typed device events and the configuration pages reached by Click. They
    ''' check the printed lines, the core's devices and the ini file.
    ''' </summary>
    Private Const Plugin As String = "HSPI_Insteon"

    ''' <summary>
    ''' Reads any section of the plug-in's ini, such as Config or a "Device n" section.
    ''' </summary>
    Private Shared Function Setting(ByVal section As String, ByVal key As String) As String
        Return CoreHost.Setting("Insteon.ini", section, key)
    End Function

    ''' <summary>
    ''' The pseudo-terminal pair on port 5, the PLM stand-in on it with the devices given, and a core
    ''' with the plug-in on port 5.
    ''' </summary>
    Private Class Modem
        Inherits PtyDevice

        ''' <summary>
        ''' Created by the constructor and disposed with the Modem that owns it.
        ''' </summary>
        Public Host As CoreHost

        Public Sub New(ByVal ParamArray devices() As String)
            ' Port 5 matches the ",5" in the plug-in line and the COM5 named in the start-failure
            ' message.
            MyBase.New(5)
            IO.Directory.CreateDirectory(IO.Path.Combine(CoreHost.Dir, "config"))
            ' The ini is written before either process starts, so the plug-in finds both devices
            ' at start. Device 2 has no EEValues line, which the button-press test relies on.
            IO.File.WriteAllLines(IO.Path.Combine(CoreHost.Dir, "config/Insteon.ini"), {"[Config]", "NumDevices=2", "WaitTimeout=1", "NumRetries=1", "[Device 1]", "DeviceID=11.22.33", "DeviceName=Lamp", "DeviceLocation=Den", "DeviceType=0101", "EEValues=DefaultOnLevel=254", "[Device 2]", "DeviceID=44.55.66", "DeviceName=Fan", "DeviceLocation=Hall", "DeviceType=0101"})
            ' Each device argument is an address, optionally with a suffix. The tests pair "=128"
            ' with a polled level of 50%, "!" with a device whose polling fails, "/02.09" with
            ' DeviceType 0209, and "/30" on the modem address with the older-firmware message.
            ' Start waits for "PLM ready".
            Start("PLM.exe", "AA.BB.CC " & String.Join(" ", devices), "PLM ready")
            ' Ports is appended to the plug-in list, so its lines land in the [Plugins] section of
            ' settings.ini.
            Host = New CoreHost(New String() {Plugin & ".dll=X10+IO,5"}.Concat(Ports).ToArray)
        End Sub

        Public Function Lamp() As DeviceClass
            ' Devices are looked up by location and name joined with a space, as both are written
            ' in the ini.
            Return Host.Core.hs.GetDeviceEx("Den Lamp")
        End Function

        Public Function Fan() As DeviceClass
            Return Host.Core.hs.GetDeviceEx("Hall Fan")
        End Function

        ''' <summary>
        ''' The host is disposed before the terminal pair that its plug-in uses.
        ''' </summary>
        Public Overrides Sub Dispose()
            Host.Dispose()
            MyBase.Dispose()
        End Sub
    End Class

    <Fact>
    Public Sub StartReadsTheModemAndCreatesTheDevices()
        Using m As New Modem("11.22.33")
            Assert.True(m.Host.Logged("Plug-in Insteon started"), String.Join(vbLf, m.Host.Log))
            ' InterfaceStatus is 0 after a good start, and 2 when the modem cannot be reached, as
            ' the next test shows.
            Assert.Equal(0, m.Host.Call(Plugin, "InterfaceStatus"))
            Assert.NotNull(m.Lamp)
            Assert.Equal("Insteon", m.Lamp.interface)
        End Using
    End Sub

    <Fact>
    Public Sub AModemThatIsMissingOrTooOldFailsTheStart()
        Using pty As New PtyDevice(5)
            Using h As New CoreHost(New String() {Plugin & ".dll=IO,5"}.Concat(pty.Ports).ToArray)
                ' With nothing on the terminal, the start must fail and name COM5. The same
                ' terminal pair is then reused with a modem that reports old firmware.
                Assert.True(h.Logged("Plug-in Insteon failed to start: Could not contact PLM on COM5"))
                Assert.Equal(2, h.Call(Plugin, "InterfaceStatus"))
            End Using
            pty.Start("PLM.exe", "AA.BB.CC/30", "PLM ready")
            Using h As New CoreHost(New String() {Plugin & ".dll=IO,5"}.Concat(pty.Ports).ToArray)
                Assert.True(h.Logged("contains older firmware"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub OnOffAndDimReachTheDeviceAndSetItInTheCore()
        Using m As New Modem("11.22.33", "44.55.66!")
            Dim lamp As DeviceClass = m.Lamp, fan As DeviceClass = m.Fan
            ' Turning the lamp on must send FE, which is its DefaultOnLevel of 254 in hex.
            m.Host.Call(Plugin, "SetIOEx", Nothing, lamp.hc, lamp.dc, 2, 0, 0, 0, "", "")
            CoreHost.WaitFor(Function() m.Printed("SEND 11.22.33 11 FE"))
            CoreHost.WaitFor(Function() lamp.status = 2)
            ' Device codes joined with + address both devices in one call. Level 50 goes out as 7F
            ' to each, because 50 percent of 255 is 127.5, sent as 127.
            m.Host.Call(Plugin, "SetIOEx", Nothing, lamp.hc, lamp.dc & "+" & fan.dc, 4, 50, 0, 0, "", "")
            CoreHost.WaitFor(Function() m.Printed("SEND 11.22.33 11 7F"))
            CoreHost.WaitFor(Function() lamp.status = 4 AndAlso lamp.value = 50)
            CoreHost.WaitFor(Function() m.Printed("SEND 44.55.66 11 7F"))
            m.Host.Call(Plugin, "SetIOEx", Nothing, lamp.hc, lamp.dc, 3, 0, 0, 0, "", "")
            CoreHost.WaitFor(Function() lamp.status = 3)
            ' The fan, created with "!", must end at status 17 rather than follow the lamp's
            ' command 3.
            CoreHost.WaitFor(Function() fan.status = 17)
        End Using
    End Sub

    <Fact>
    Public Sub X10GoesOutThroughTheModemAndComesInToTheCore()
        Using m As New Modem("11.22.33")
            m.Host.Call(Plugin, "ExecWait", Nothing, "A", "1", 2, 0, 0, 0)
            ' Each X10 line is checked on its own, so their order is not tested.
            CoreHost.WaitFor(Function() m.Printed("X10 66 00") AndAlso m.Printed("X10 62 80"))
            m.Host.Call(Plugin, "ExecWait", Nothing, "A", "1", 10, 20, 0, 0)
            CoreHost.WaitFor(Function() m.Printed("X10 4A 80"))
            ' A typed x10 line makes PLM.exe report incoming X10, which the core must log as
            ' received.
            m.Type("x10 B5 off")
            CoreHost.WaitFor(Function() m.Host.Logged("Received B5"))
        End Using
    End Sub

    <Fact>
    Public Sub PollingReadsTheLevelOrFails()
        Using m As New Modem("11.22.33=128", "44.55.66!")
            Dim lamp As DeviceClass = m.Lamp, fan As DeviceClass = m.Fan
            ' A level of 128 read from the device is reported as "Dim 50%" and stored as value 50.
            Assert.Equal("Dim 50%", m.Host.Call(Plugin, "PollDevice", lamp.ref, lamp.hc, lamp.dc))
            Assert.Equal(50, lamp.value)
            Assert.Equal("Polling Failed", m.Host.Call(Plugin, "PollDevice", fan.ref, fan.hc, fan.dc))
        End Using
    End Sub

    <Fact>
    Public Sub AButtonPressSetsTheDeviceAndFiresItsTrigger()
        Using m As New Modem("11.22.33", "44.55.66")
            ' The trigger is Chr(2)-separated: plug-in name, trigger kind, the device address with
            ' button 1, then the command text. The space before the bracket is part of the text
            ' that must match.
            m.Host.Core.hs.NewEventEx("Lamp pressed").trigger = "Insteon" & Chr(2) & "Insteon Special Triggers" & Chr(2) & " [11.22.33:1]" & Chr(2) & "Transmits an On Command"
            m.Type("press 11.22.33 on")
            CoreHost.WaitFor(Function() m.Lamp.status = 2)
            CoreHost.WaitFor(Function() m.Host.Logged("Event Trigger Lamp pressed"))
            ' The fan's EEValues are empty: its on level is the default, full on.
            m.Type("press 44.55.66 on")
            CoreHost.WaitFor(Function() m.Fan.status = 2)
        End Using
    End Sub

    <Fact>
    Public Sub ARenameInTheCoreIsKeptInInsteonIni()
        Using m As New Modem("11.22.33")
            Dim lamp As DeviceClass = m.Lamp
            lamp.name = "Reading Lamp"
            lamp.location = "Study"
            ' The name and location are edited directly on the DeviceClass. Core event 32 with the
            ' device reference must then make the plug-in copy both into Device 1 of the ini.
            m.Host.Core.RaiseHSEvent(32, 0, 0, lamp.ref)
            CoreHost.WaitFor(Function() Setting("Device 1", "DeviceName") = "Reading Lamp" AndAlso Setting("Device 1", "DeviceLocation") = "Study")
        End Using
    End Sub

    <Fact>
    Public Sub AnExternalDeviceIsReachedAndAnswersItsScript()
        Using m As New Modem("11.22.33", "77.88.99")
            Assert.True(m.Host.Call(Plugin, "ExtDev_RegisterExternalDeviceSupport", "Sprinkler", "77.88.99", "sprinkler.vb", "Reply"))
            ' Registration fails for 77.88.98, which is not in the device list given to PLM.exe.
            Assert.False(m.Host.Call(Plugin, "ExtDev_RegisterExternalDeviceSupport", "Sprinkler", "77.88.98", "sprinkler.vb", "Reply"))
            Assert.Equal("AA.BB.CC", m.Host.Call(Plugin, "ExtDev_GetPLCAddress", ""))
            ' Of the three bytes passed, only the last two appear in the SEND line. The device's
            ' reply must then run the registered script.
            m.Host.Call(Plugin, "ExtDev_TransmitToExternalDevice", "Sprinkler", CByte(&HF), CByte(&H11), CByte(&HFF))
            CoreHost.WaitFor(Function() m.Printed("SEND 77.88.99 11 FF"))
            CoreHost.WaitFor(Function() m.Host.Logged("Run sprinkler.vb Reply ("))
        End Using
    End Sub

    ''' <summary>
    ''' Posts a button of the configuration page pageindex with the other fields; a long task's
    ''' progress page is read again until it offers Continue (a minute at most: the modem's reset
    ''' takes twenty seconds).
    ''' </summary>
    Private Shared Function Click(ByVal c As PageClient, ByVal page As Integer, ByVal button As String, ByVal ParamArray fields() As String) As String
        ' The fields go into one form body after ref_page and pageindex, with the escaped button
        ' name last. page selects the configuration screen that handles the button.
        c.Post(String.Join("&", {"ref_page=insteon_config", "pageindex=" & page}.Concat(fields).Concat({"button=" & Uri.EscapeDataString(button)})))
        Dim limit As Date = Now.AddSeconds(60)
        ' The loop ends when the working message is gone or sixty seconds pass. It returns
        ' whatever page it saw last, so a timeout shows up as a failed assertion rather than an
        ' exception.
        Do While c.Page.Contains("The plug-in is currently working") AndAlso Now < limit
            Threading.Thread.Sleep(200)
            c.Get("/insteon_config")
        Loop
        Return c.Page
    End Function

    <Fact>
    Public Sub TheMainPageSavesTheSettingsAndWritesTheSupportLog()
        Using m As New Modem("11.22.33")
            Dim c As New PageClient
            Assert.Contains("You have 2 internal Insteon device(s) registered", c.Get("/insteon_config"))
            Assert.Contains("Your settings have been saved", Click(c, 0, "Save Changes On This Page", "hopsallowed=3", "numretries=2", "timeout=2", "loglevel=2"))
            ' The four posted fields must land in MaxHops, NumRetries, WaitTimeout and DetailedLog
            ' after a single save.
            Assert.Equal({"3", "2", "2", "2"}, {Setting("Config", "MaxHops"), Setting("Config", "NumRetries"), Setting("Config", "WaitTimeout"), Setting("Config", "DetailedLog")})
            Assert.Contains("A report was generated", Click(c, 0, "Generate Support Log File"))
            Assert.True(IO.File.Exists(IO.Path.Combine(CoreHost.Dir, "config/Insteon Error Report.Log")))
        End Using
    End Sub

    <Fact>
    Public Sub AddingADevicePingsItProgramsItsLinksAndCreatesIt()
        Using m As New Modem("11.22.33", "44.55.66", "77.88.99/02.09")
            Dim c As New PageClient
            c.Get("/insteon_config")
            Click(c, 0, "Manage Devices")
            Assert.Contains("name=""id1""", Click(c, 1, "Add a New Insteon Device"))
            ' Confirming the add must ping the device, program its links and create it as Garage
            ' Heater. The type that PLM.exe reports for 77.88.99 becomes DeviceType 0209 of the
            ' new Device 3.
            Click(c, 21, "Confirm Add Device", "id1=77", "id2=88", "id3=99", "name=Heater", "location=Garage", "interval=0")
            CoreHost.WaitFor(Function() m.Host.Core.hs.GetDeviceEx("Garage Heater") IsNot Nothing)
            Assert.True(m.Printed("SEND 77.88.99 10 00"))
            Assert.True(m.Printed("SEND 77.88.99 29 "))
            Assert.Equal("0209", Setting("Device 3", "DeviceType"))
            Assert.Contains("devicecheck3", Click(c, 250, "Continue"))
            Click(c, 1, "Add a New Insteon Device")
            ' An id byte that is not hex, 7Z, sends the form back to the main page without
            ' creating a device.
            Assert.Contains("Main Insteon Configuration Page", Click(c, 21, "Confirm Add Device", "id1=7Z", "id2=88", "id3=99", "name=Bad", "location=Garage", "interval=0"))
            Assert.Null(m.Host.Core.hs.GetDeviceEx("Garage Bad"))
        End Using
    End Sub

    <Fact>
    Public Sub TapAddingTakesEachLinkedDevice()
        Using m As New Modem("11.22.33", "44.55.66")
            Dim c As New PageClient
            c.Get("/insteon_config")
            Click(c, 0, "Manage Devices")
            Assert.Contains("Tap-link mode", Click(c, 1, "Tap-Add New Insteon Devices"))
            ' In tap-link mode, a typed link event is taken as a new device and written as Device
            ' 3.
            m.Type("linked 0A.0B.0C 1 01.20")
            CoreHost.WaitFor(Function() Setting("Device 3", "DeviceID") = "0A.0B.0C")
            Click(c, 251, "Done Tap-Adding Devices")
            ' Leaving tap mode must turn linking off in the modem.
            CoreHost.WaitFor(Function() m.Printed("LINKING OFF"))
        End Using
    End Sub

    <Fact>
    Public Sub TheInterfaceJobsReprogramTheModemAndReadTheDevicesLinks()
        Using m As New Modem("11.22.33", "44.55.66")
            Dim c As New PageClient
            c.Get("/insteon_config")
            Assert.Contains("Continue", Click(c, 0, "Update Insteon Interface Address Database"))
            Assert.True(m.Printed("LINK 41 11.22.33"))
            Assert.Contains("name=""id1""", Click(c, 250, "Continue") & Click(c, 0, "Program Replacement/Swapped Interface"))
            ' The replacement modem address is posted as three id fields, and each known device is
            ' then reprogrammed, so 44.55.66 receives 2B FF.
            Assert.Contains("Your system was reprogrammed.", Click(c, 25, "DO IT NOW", "id1=0D", "id2=0E", "id3=0F"))
            Assert.True(m.Printed("SEND 44.55.66 2B FF"))
            Click(c, 250, "Continue")
            Click(c, 0, "Hardware Reset and Reprogram Interface")
            ' The hardware reset must be followed by the device links being written to the modem
            ' again.
            Assert.True(m.Printed("RESET"))
            Assert.True(m.Printed("LINK 41 44.55.66"))
        End Using
    End Sub

    <Fact>
    Public Sub DevicesAreListedEditedReReadMappedAndDeleted()
        Using m As New Modem("11.22.33", "44.55.66")
            Dim c As New PageClient
            c.Get("/insteon_config")
            Assert.Contains("devicecheck2", Click(c, 0, "Manage Devices"))
            ' Filter 1 hides devicecheck2 and stores its index in the ini. The filter is set back
            ' to 0 before the following steps.
            Assert.DoesNotContain("devicecheck2", Click(c, 1, "Set Filter", "locationfilter=1"))
            Assert.Equal("1", Setting("Config", "DeviceLocationFilterIndex"))
            Click(c, 1, "Set Filter", "locationfilter=0")
            Assert.Contains("Currently Linked Devices", Click(c, 1, "Map Device Interconnections"))
            Click(c, 22, "Main Configuration Page")
            Click(c, 0, "Manage Devices")
            ' Editing with no device checked gives an error page, which is left through its
            ' Continue on page 255.
            Assert.Contains("You must select one device", Click(c, 1, "Edit Selected Device"))
            Click(c, 255, "Continue")
            Assert.Contains("name=""name""", Click(c, 1, "Edit Selected Device", "devicecheck1=checked"))
            Click(c, 20, "Save Changes", "name=Desk+Lamp", "location=Study", "interval=5")
            CoreHost.WaitFor(Function() Setting("Device 1", "DeviceName") = "Desk Lamp" AndAlso Setting("Device 1", "PollingInterval") = "5")
            Assert.NotNull(m.Host.Core.hs.GetDeviceEx("Study Desk Lamp"))
            ' Re-reading sends 2B F8 to the lamp and must keep DefaultOnLevel=254 in its EEValues.
            Click(c, 20, "Re-Read Device Links and Settings")
            Assert.True(m.Printed("SEND 11.22.33 2B F8"))
            Assert.Contains("DefaultOnLevel=254", Setting("Device 1", "EEValues"))
            Click(c, 250, "Continue")
            Assert.Contains("Continue", Click(c, 1, "Update programming on all new and updated devices"))
            Click(c, 250, "Continue")
            Click(c, 1, "Delete Selected Device(s)", "devicecheck2=checked")
            Click(c, 26, "Yes")
            CoreHost.WaitFor(Function() m.Host.Core.hs.GetDeviceEx("Hall Fan") Is Nothing)
            Assert.True(m.Printed("LINK 80 44.55.66"))
            ' After the fan is deleted, NumDevices drops to 1, and the next delete confirmation
            ' lists exactly one address.
            Assert.Equal("1", Setting("Config", "NumDevices"))
            Assert.Equal(1, Regex.Matches(Click(c, 1, "Delete Selected Device(s)", "devicecheck1=checked"), "Insteon Address:").Count)
            Click(c, 26, "Yes")
            CoreHost.WaitFor(Function() m.Host.Core.hs.GetDeviceEx("Study Desk Lamp") Is Nothing)
            Assert.True(m.Printed("LINK 80 11.22.33"))
        End Using
    End Sub

    <Fact>
    Public Sub AGroupIsAddedEditedAndDeleted()
        Using m As New Modem("11.22.33", "44.55.66")
            Dim c As New PageClient
            c.Get("/insteon_config")
            Click(c, 0, "Manage Groups")
            Assert.Contains("grpparticipate1", Click(c, 2, "Add a new Insteon Group"))
            ' Members are chosen by device index through grpparticipate fields, each with onlevel
            ' and ramprate fields of the same index.
            Click(c, 4, "Add And Program Group", "name=Evening", "location=House", "grpparticipate1=checked", "onlevel1=20", "ramprate1=31")
            CoreHost.WaitFor(Function() m.Host.Core.hs.GetDeviceEx("House Evening") IsNot Nothing)
            Assert.True(m.Printed("LINK 40 11.22.33"))
            Assert.Contains("groupcheck1", Click(c, 250, "Continue"))
            Assert.Contains("grpparticipate1", Click(c, 2, "Edit Selected Group", "groupcheck1=checked"))
            Click(c, 3, "Save Changes And Reprogram Group", "name=Late", "location=House", "grpparticipate1=checked", "grpparticipate2=checked", "onlevel1=20", "onlevel2=10", "ramprate1=31", "ramprate2=31")
            CoreHost.WaitFor(Function() m.Host.Core.hs.GetDeviceEx("House Late") IsNot Nothing)
            Assert.True(m.Printed("LINK 40 44.55.66"))
            Click(c, 250, "Continue")
            Click(c, 2, "Delete Selected Group", "groupcheck1=checked")
            Click(c, 27, "Yes")
            CoreHost.WaitFor(Function() m.Host.Core.hs.GetDeviceEx("House Late") Is Nothing)
        End Using
    End Sub

    <Fact>
    Public Sub AGroupCommandCleansUpItsMembersUntilCleanUpsAreSwitchedOff()
        Using m As New Modem("11.22.33", "44.55.66")
            Dim c As New PageClient
            c.Get("/insteon_config")
            Click(c, 0, "Manage Groups")
            Click(c, 2, "Add a new Insteon Group")
            Click(c, 4, "Add And Program Group", "name=Evening", "location=House", "grpparticipate1=checked", "onlevel1=20", "ramprate1=31")
            CoreHost.WaitFor(Function() m.Host.Core.hs.GetDeviceEx("House Evening") IsNot Nothing)
            Dim group As DeviceClass = m.Host.Core.hs.GetDeviceEx("House Evening")
            m.Host.Call(Plugin, "SetIOEx", Nothing, group.hc, group.dc, 19, 1, 0, 0, "", "")
            CoreHost.WaitFor(Function() m.Printed("SEND 11.22.33 11 01"))
            Threading.Thread.Sleep(2500)
            ' After the first send to the member, 2.5 seconds must pass without another identical
            ' send.
            Assert.Equal(1, m.Count("SEND 11.22.33 11 01"))

            Click(c, 250, "Continue")
            Click(c, 0, "Save Changes On This Page", "hopsallowed=3", "numretries=1", "timeout=1", "loglevel=1")
            ' The main page is saved with no cleanup field, and DoCleanups must then read 0.
            Assert.Equal("0", Setting("Config", "DoCleanups"))
            m.Host.Call(Plugin, "SetIOEx", Nothing, group.hc, group.dc, 19, 2, 0, 0, "", "")
            CoreHost.WaitFor(Function() m.Printed("SEND 00.00.01 13"))
            Threading.Thread.Sleep(1500)
            ' With cleanups off, the group command goes to 00.00.01, and no 13 01 may follow to
            ' the member within 1.5 seconds.
            Assert.False(m.Printed("SEND 11.22.33 13 01"))
        End Using
    End Sub

    <Fact>
    Public Sub TheEditPageProgramsTheDeviceDeletesALinkAndReplacesTheDevice()
        Using m As New Modem("11.22.33", "44.55.66", "0D.0E.0F/01.01")
            Dim c As New PageClient
            c.Get("/insteon_config")
            Click(c, 0, "Manage Devices")
            Assert.Contains("value=""Setup / Program Device for Use With BravoBex""", Click(c, 1, "Edit Selected Device", "devicecheck1=checked"))
            Click(c, 20, "Setup / Program Device for Use With BravoBex")
            ' Programming the device must fill NumLinks for Device 1 before the link can be
            ' deleted.
            CoreHost.WaitFor(Function() Setting("Device 1", "NumLinks") <> "")
            Assert.Contains("removelink1", Click(c, 250, "Continue") & Click(c, 20, "Delete a Link Entry"))
            Assert.Contains("Links were deleted.", Click(c, 23, "Delete Selected Links", "removelink1=checked"))
            Assert.True(m.Printed("SEND 11.22.33 29 22"))
            Click(c, 250, "Continue")
            Assert.Contains("DO IT NOW", Click(c, 20, "Replace / Swap Out This Device"))
            ' Swapping posts the new address 0D.0E.0F, which must replace the DeviceID of Device
            ' 1.
            Click(c, 24, "DO IT NOW", "id1=0D", "id2=0E", "id3=0F")
            CoreHost.WaitFor(Function() Setting("Device 1", "DeviceID") = "0D.0E.0F")
        End Using
    End Sub
End Class
