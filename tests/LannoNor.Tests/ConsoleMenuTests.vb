Imports LannoNor
Imports Scheduler

''' <summary>
''' The console's menus and the notices its core sends it.
''' </summary>
Public Class ConsoleMenuTests

    ''' <summary>
    ''' Raises one of the core's events, as the core does.
    ''' </summary>
    Private Shared Sub RaiseCore(ByVal h As ConsoleHost, ByVal name As String, ByVal ParamArray args() As Object)
        ' Visual Basic keeps each event's handlers in a private field named after the event plus
        ' "Event", so reading that field on the core and calling DynamicInvoke runs every handler
        ' the window attached, synchronously and on the calling thread; if nothing is attached the
        ' field is Nothing and the call fails.
        Dim handlers As [Delegate] = CType(GetType(SC_main).GetField(name & "Event", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(h.Core), [Delegate])
        handlers.DynamicInvoke(args)
    End Sub

    Private Shared Function LogHas(ByVal h As ConsoleHost, ByVal msg As String) As Boolean
        ' The third column (SubItems index 2) holds the message, and the rows are read inside Run
        ' so the ListView is only touched on the thread that owns it.
        Return h.Run(Function() h.Form.ListView.Items.Cast(Of ListViewItem).Any(Function(r) r.SubItems(2).Text = msg))
    End Function

    <Fact>
    Public Sub PluginMenusTakeASlotAndAClickReachesTheCore()
        ' Settings are written before the host is created because the window reads them while it
        ' starts.
        ConsoleHost.WriteSettings(ConsoleHost.AppDir, "DisableSplash=True")
        Using h As New ConsoleHost
            ' The plain call passes a top name and one item; the Ex call adds a third string,
            ' which the assertions below expect to become the second slot's text.
            RaiseCore(h, "HSAddMenu", "Insteon", "Setup")
            RaiseCore(h, "HSAddMenuEx", "HSPI_X", "Status", "X Plug-in")
            ' A menu added under a top name that is already present reuses that slot, so the first
            ' slot ends with two items (Setup and Links) and the next plug-in takes the second
            ' slot.
            CType(h.Form, IAdminMessageReceiver).AddPluginMenu("Insteon", "Links")
            Assert.Equal("Insteon", h.Run(Function() h.Form.MnuPlug01.Text))
            Assert.Equal(2, h.Run(Function() h.Form.MnuPlug01.DropDownItems.Count))
            Assert.Equal("X Plug-in", h.Run(Function() h.Form.MnuPlug02.Text))

            ' Both clicks run in one UI-thread call: the top menu is opened, then its first item,
            ' Status, is clicked.
            h.Run(Sub()
                      h.Form.MnuPlug02.PerformClick()
                      h.Form.MnuPlug02.DropDownItems(0).PerformClick()
                  End Sub)
            ' The click reaches the core as a log row of the form "plug-in: item", which may
            ' appear after Invoke returns, hence the polling.
            ConsoleHost.WaitFor(Function() LogHas(h, "HSPI_X: Status"))

            ' Removal by top name empties the slot's text and items.
            RaiseCore(h, "HSRemoveMenu", "Insteon")
            Assert.Equal("", h.Run(Function() h.Form.MnuPlug01.Text))
            Assert.Equal(0, h.Run(Function() h.Form.MnuPlug01.DropDownItems.Count))
        End Using
    End Sub

    <Fact>
    Public Sub CoreNoticesClearTheLogReReadSettingsAndAnswer()
        ConsoleHost.WriteSettings(ConsoleHost.AppDir, "DisableSplash=True", "logsize=30000")
        Using h As New ConsoleHost
            ' Waiting for the start-up row first keeps a late start-up row from spoiling the zero
            ' count after the clear.
            ConsoleHost.WaitFor(Function() LogHas(h, "Start up complete."))
            RaiseCore(h, "HSClearLog")
            Assert.Equal(0, h.Run(Function() h.Form.ListView.Items.Count))

            ' The file is rewritten before the notices so the handlers find new values: logsize
            ' goes from 30000 to 500.
            ConsoleHost.WriteSettings(ConsoleHost.AppDir, "DisableSplash=True", "logsize=500", "configfile=Other.xml")
            RaiseCore(h, "HSConfigChanged")
            ' HSMaxLog can be checked at once from the test thread because the raise ran the
            ' handler to completion.
            Assert.Equal(500, h.Form.HSMaxLog)
            RaiseCore(h, "ConfigFileChanged")
            Assert.Equal("BravoBex - Other.xml", h.Run(Function() h.Form.Text))

            RaiseCore(h, "TestConnection")
            Assert.Equal("Yes, I am here.", h.Core.TestConnectionResponse)
        End Using
    End Sub

    <Fact>
    Public Sub SaveAsOpenAndImportGoThroughTheCoresConfigurationFile()
        ConsoleHost.WriteSettings(ConsoleHost.AppDir, "DisableSplash=True")
        Using h As New ConsoleHost
            Dim file As String = ConsoleHost.AppDir & "/config/Saved.mdb"
            h.Core.hs.NewDeviceEx("Volume").values = "No Volume" & Chr(2) & "200" & Chr(1) & "Max Volume" & Chr(2) & "300"
            ' Though given an .mdb path, the save writes the .xml of the same name, reports that
            ' path and retitles the window.
            Assert.Equal("Configuration saved to " & IO.Path.ChangeExtension(file, ".xml"), h.Core.SaveAsConfigDB(file))
            Assert.Equal("BravoBex - Saved.xml", h.Run(Function() h.Form.Text))

            Dim bad As String = ConsoleHost.AppDir & "/config/settings.ini"
            ' settings.ini is a file that exists but is not a configuration, so opening it returns
            ' a message that starts with its path.
            Assert.StartsWith(bad & " is not a BravoBex XML configuration", h.Core.OpenConfig(bad))
            Assert.Equal("Configuration Loaded Successfully.", h.Core.OpenConfig(IO.Path.ChangeExtension(file, ".xml")))
            Assert.True(h.Core.ImportDB(IO.Path.ChangeExtension(file, ".xml")))
            Assert.False(h.Core.ImportDB(bad))
        End Using
    End Sub

    <Fact>
    Public Sub EditTogglesAreSavedAtOnceAndHonouredAtTheNextStart()
        ConsoleHost.WriteSettings(ConsoleHost.AppDir, "DisableSplash=False")
        Using h As New ConsoleHost
            h.Run(Sub()
                      h.Form.SubMenuMinimizeToSystemTray.PerformClick()
                      h.Form.SubMenuXCloses.PerformClick()
                      h.Form.SubMenuDisableSplashScreen.PerformClick()
                      h.Form.MenuEdit.HideDropDown()
                  End Sub)
            ' The file is read straight after the clicks with no wait, so each toggle must write
            ' settings.ini inside its own click handler.
            Assert.Equal("True", ConsoleHost.Setting(ConsoleHost.AppDir, "gMinimizeToSystemTray"))
            Assert.Equal("True", ConsoleHost.Setting(ConsoleHost.AppDir, "gXcloses"))
            Assert.Equal("True", ConsoleHost.Setting(ConsoleHost.AppDir, "DisableSplash"))
        End Using
        ' A second window reads the same file, so its checked items and the absent splash show the
        ' saved values taking effect at start.
        Using h As New ConsoleHost
            Assert.True(h.Run(Function() h.Form.SubMenuMinimizeToSystemTray.Checked))
            Assert.True(h.Run(Function() h.Form.SubMenuXCloses.Checked))
            Assert.False(h.Run(Function() Application.OpenForms.OfType(Of FrmSplash).Any))
        End Using
    End Sub

    <Fact>
    Public Sub BrowserMenusOpenTheirPagesInTheUsersBrowser()
        ' The script appends the arguments of each launch to opened.txt as one line, so the three
        ' clicks below leave three lines.
        Dim browser As String = ConsoleHost.AppDir & "/browser.sh", opened As String = ConsoleHost.AppDir & "/opened.txt"
        IO.File.WriteAllText(browser, "#!/bin/sh" & vbLf & "echo ""$@"" >> '" & opened & "'" & vbLf)
        Process.Start("chmod", "+x " & browser).WaitForExit()
        If IO.File.Exists(opened) Then IO.File.Delete(opened)
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\IEXPLORE.EXE").SetValue("", browser)
        ConsoleHost.WriteSettings(ConsoleHost.AppDir, "DisableSplash=True", "gUseIEBrowser=True", "gWebSvrPort=8791", "gSelectedIRInterface=IR")
        Using h As New ConsoleHost
            h.Run(Sub() h.Form.SubMenuDevices.PerformClick())
            ' Each wait checks the line count, so one click's line is not taken for the previous
            ' one's.
            ConsoleHost.WaitFor(Function() IO.File.Exists(opened))
            h.Run(Sub() h.Form.SubMenuUpdates.PerformClick())
            ConsoleHost.WaitFor(Function() IO.File.ReadAllLines(opened).Length = 2)
            h.Run(Sub() h.Form.SubMenuInfraredSignals.PerformClick())
            ConsoleHost.WaitFor(Function() IO.File.ReadAllLines(opened).Length = 3)
            Assert.Equal({"-new http://127.0.0.1:8791/stat", "-new http://127.0.0.1:8791/updater/updater.aspx", "-new http://127.0.0.1:8791/irsg"}, IO.File.ReadAllLines(opened))

            h.Run(Sub() h.Form.MenuView.ShowDropDown())
            Assert.False(h.Run(Function() h.Form.SubMenuStartPage.Enabled))
            h.Run(Sub() h.Form.MenuView.HideDropDown())
        End Using
    End Sub

    <Fact>
    Public Sub AboutShowsTheLicenceAndACrashOpensTheErrorReport()
        ConsoleHost.WriteSettings(ConsoleHost.AppDir, "DisableSplash=True")
        Using h As New ConsoleHost
            h.Core.gLicenseID = "LIC-42"
            ' BeginInvoke queues the click without waiting for it, so a dialog that keeps the
            ' click running cannot block the test, which polls for the form instead.
            h.Form.BeginInvoke(New Action(Sub() h.Form.SubMenuAbout.PerformClick()))
            ConsoleHost.WaitFor(Function() h.Run(Function() Application.OpenForms.OfType(Of About).Any))
            Assert.Contains("License ID: LIC-42", h.Run(Function() Application.OpenForms.OfType(Of About).First.LblInfo.Text))
            h.Run(Sub() Application.OpenForms.OfType(Of About).First.Close())

            ' Under Mono a UI-thread exception does not reach Application.ThreadException, and one on
            ' another thread ends the test runner after the report: the handler is called as the
            ' runtime calls it, with a thrown exception.
            Dim crash As Exception = Nothing
            Try
                Throw New InvalidOperationException("boom")
            Catch ex As Exception
                crash = ex
            End Try
            ' The private handler is found by reflection and queued on the UI thread with a
            ' Nothing sender and the thrown exception, whose stack trace the report must include.
            Dim handler As Reflection.MethodInfo = GetType(HS_main1).GetMethod("MYExceptionHandler", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            h.Form.BeginInvoke(New Action(Sub() handler.Invoke(h.Form, New Object() {Nothing, New UnhandledExceptionEventArgs(crash, False)})))
            ConsoleHost.WaitFor(Function() h.Run(Function() Application.OpenForms.OfType(Of FrmError).Any))
            Dim report As String = h.Run(Function() Application.OpenForms.OfType(Of FrmError).First.TxtMessage.Text)
            Assert.Contains("boom", report)
            Assert.Contains("Stack trace:", report)
            Assert.ThrowsAny(Of Net.WebException)(Function() New Net.WebClient().DownloadString("http://127.0.0.1:8746/hs_calendar.aspx"))
            h.Run(Sub() Application.OpenForms.OfType(Of FrmError).First.Close())
        End Using
    End Sub
End Class
