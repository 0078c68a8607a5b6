Imports System.Drawing
Imports LannoNor

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The console window's start, live log, log menu and exit, each on the real core.
''' </summary>
Public Class ConsoleTests

    Private Shared Function Rows(ByVal h As ConsoleHost) As List(Of ListViewItem)
        ' Builds the list on the UI thread so the ListView is not enumerated from the test thread.
        Return h.Run(Function() h.Form.ListView.Items.Cast(Of ListViewItem).ToList)
    End Function

    Private Shared Function RowWith(ByVal h As ConsoleHost, ByVal msg As String) As ListViewItem
        ' Polls because core log lines reach the window some time after WriteLog returns, then
        ' fetches the first row whose message column matches.
        ConsoleHost.WaitFor(Function() Rows(h).Any(Function(r) r.SubItems(2).Text = msg))
        Return Rows(h).First(Function(r) r.SubItems(2).Text = msg)
    End Function

    <Fact>
    Public Sub StartOpensTheWindowOnTheCoreWithTheSettingsShown()
        ConsoleHost.WriteSettings(ConsoleHost.AppDir, "configfile=House.xml", "gXcloses=True", "gMinimizeToSystemTray=False", "DisableSplash=False", "MainLeft=40", "MainTop=30")
        Using h As New ConsoleHost
            Assert.Equal(New Point(40, 30), h.Run(Function() h.Form.Location))
            ' DisableSplash=False means the splash is open while the console starts and closes
            ' only after start-up, as the last wait checks.
            Assert.True(h.Run(Function() Application.OpenForms.OfType(Of FrmSplash).Any))
            Assert.Equal("BravoBex - House.xml", h.Run(Function() h.Form.Text))
            Assert.Equal("Idle", h.Run(Function() h.Form.StatusBarPanel1.Text))
            Assert.True(h.Run(Function() h.Form.SubMenuXCloses.Checked))
            Assert.False(h.Run(Function() h.Form.SubMenuMinimizeToSystemTray.Checked))
            Assert.False(h.Run(Function() h.Form.SubMenuDisableSplashScreen.Checked))
            Assert.False(h.Core.IsLoading)
            RowWith(h, "Start up complete.")
            ConsoleHost.WaitFor(Function() Not h.Run(Function() Application.OpenForms.OfType(Of FrmSplash).Any))
        End Using
    End Sub

    <Fact>
    Public Sub CoreLogLinesAreColouredAndTheOldestGoPastTheLogSize()
        ConsoleHost.WriteSettings(ConsoleHost.AppDir, "logsize=600", "LogOrder=True", "DisableSplash=True")
        Using h As New ConsoleHost
            h.Core.hs.WriteLog("Error", "disk full")
            h.Core.hs.WriteLog("Plugin", "a warning here")
            h.Core.hs.WriteLog("Updater", "package queued")
            ' The expected colours differ by column: error and warning rows colour the message
            ' column, while the Updater row is checked on the first column.
            Assert.Equal(Color.Red, RowWith(h, "disk full").SubItems(2).ForeColor)
            Assert.Equal(Color.Orange, RowWith(h, "a warning here").SubItems(2).ForeColor)
            Assert.Equal(Color.Green, RowWith(h, "package queued").SubItems(0).ForeColor)
            Assert.Equal(Color.Black, RowWith(h, "Start up complete.").SubItems(2).ForeColor)
            ' LogOrder=True appends, so the newest row is last.
            Assert.Equal("package queued", Rows(h).Last.SubItems(2).Text)

            ' Each filler message is 32 characters for i of 1 to 9 and 33 for 10 to 12, 387 in
            ' all, which with the earlier rows passes logsize 600 and pushes the oldest rows,
            ' including "disk full", out.
            For i As Integer = 1 To 12
                h.Core.hs.WriteLog("Info", "line number " & i & " of the filler text")
            Next
            RowWith(h, "line number 12 of the filler text")
            Assert.DoesNotContain(Rows(h), Function(r) r.SubItems(2).Text = "disk full")
            ' The running count must stay positive and may sit at most 80 characters above
            ' logsize.
            Assert.InRange(h.Form.lCharCount, 1, 600 + 80)
        End Using
    End Sub

    <Fact>
    Public Sub LogOrderFalsePutsNewRowsAtTheTopAndMalformedLinesGoToTheLogFile()
        ConsoleHost.WriteSettings(ConsoleHost.AppDir, "LogOrder=False", "DisableSplash=True")
        ' The console writes its own errors beside the program, as BaseDirectory & "BRAVOBEX.LOG".
        Dim logFile As String = AppDomain.CurrentDomain.BaseDirectory & "BRAVOBEX.LOG"
        ' Deleting the file first means the later check can only match text written during this
        ' run.
        If IO.File.Exists(logFile) Then IO.File.Delete(logFile)
        Using h As New ConsoleHost
            h.Core.hs.WriteLog("Info", "newest")
            RowWith(h, "newest")
            ' With LogOrder=False the newest row is inserted at the top rather than appended.
            Assert.Equal("newest", Rows(h).First.SubItems(2).Text)

            ' The handler is called directly with a line that has no separators; it cannot be
            ' split into columns, so it is written to BRAVOBEX.LOG and no row is added.
            h.Form.gSC_main_LogEntry("no separators here")
            ConsoleHost.WaitFor(Function() IO.File.Exists(logFile) AndAlso IO.File.ReadAllText(logFile).Contains("LogEntry Append error"))
            Assert.DoesNotContain(Rows(h), Function(r) r.SubItems(0).Text = "no separators here")
        End Using
    End Sub

    <Fact>
    Public Sub LogMenuCopiesSelectedRowsAndClears()
        ConsoleHost.WriteSettings(ConsoleHost.AppDir, "DisableSplash=True")
        Using h As New ConsoleHost
            h.Core.hs.WriteLog("Info", "copy me")
            Dim row As ListViewItem = RowWith(h, "copy me")
            h.Run(Sub()
                      For Each r As ListViewItem In h.Form.ListView.Items
                          r.Selected = (r.SubItems(2).Text = "copy me")
                      Next
                      ' Only the "copy me" row is selected, so the second context item copies one
                      ' line, formatted as "time - category - message" plus CRLF.
                      h.Form.ctxMenu.MenuItems(1).PerformClick()
                  End Sub)
            ' The X clipboard takes the text asynchronously.
            ConsoleHost.WaitFor(Function() h.Run(Function() Clipboard.GetText()) = row.SubItems(0).Text & " - Info - copy me" & vbCrLf)

            ' The first context item clears the rows and resets lCharCount to zero.
            h.Run(Sub() h.Form.ctxMenu.MenuItems(0).PerformClick())
            Assert.Empty(Rows(h))
            Assert.Equal(0, h.Form.lCharCount)
        End Using
    End Sub

    <Fact>
    Public Sub ExitSavesTheWindowPlaceShutsTheCoreDownAndEnds()
        ' In a process of its own the program's folder is the one that holds the exe.
        Dim exe As String = New Uri(GetType(ConsoleTests).Assembly.CodeBase).LocalPath
        Dim dir As String = IO.Path.GetDirectoryName(exe)
        ' Settings go beside the exe here, not in AppDir, because the child process works out its
        ' folder from where the exe is.
        ConsoleHost.WriteSettings(dir, "DisableSplash=True")
        Dim p As New Process
        p.StartInfo.FileName = "mono"
        ' The test assembly is run as a program: its Main opens the window and chooses File > Exit
        ' once the File menu is enabled.
        p.StartInfo.Arguments = """" & exe & """"
        p.StartInfo.UseShellExecute = False
        p.Start()
        Assert.True(p.WaitForExit(30000), "the program did not end")
        Assert.Equal(0, p.ExitCode)
        ' After exit, settings.ini is expected to hold the window size, 640 by 480.
        Assert.Equal("640", ConsoleHost.Setting(dir, "MainWidth"))
        Assert.Equal("480", ConsoleHost.Setting(dir, "MainHeight"))
    End Sub
    <Fact>
    Public Sub ServiceModeConnectsToTheServiceAndShowsItsLog()
        ConsoleHost.WriteSettings(ConsoleHost.AppDir, "DisableSplash=True")
        Dim lock As String = IO.Path.Combine(ConsoleHost.AppDir, "service.lock")
        ' The lock file is deleted so the file read later holds the process ID of this run's
        ' service.
        IO.File.Delete(lock)
        ' The service also loads the iTunes plug-in, whose worker thread never ends by itself.
        Dim settings As String = IO.Path.Combine(ConsoleHost.AppDir, "../../../../app/config/settings.ini"), shipped As String = IO.File.ReadAllText(settings)
        ' The shipped settings are edited in place and restored in the Finally block whatever the
        ' outcome.
        IO.File.WriteAllText(settings, shipped.Replace("[Plugins]", "[Plugins]" & vbLf & "HSPI_ITUNES.dll=IO,0"))
        Dim service As Process = Process.Start(New ProcessStartInfo("mono-service", "--no-daemon -l:" & lock & " BravoBexService.exe") With {.UseShellExecute = False, .WorkingDirectory = IO.Path.Combine(ConsoleHost.AppDir, "../../../../app")})
        Try
            ' The TcpClient constructor throws while nothing listens on 8739, and WaitFor swallows
            ' that and retries until the service accepts.
            ConsoleHost.WaitFor(Function() New Net.Sockets.TcpClient("127.0.0.1", 8739).Connected)
            Using h As New ConsoleHost
                Assert.True(h.Run(Function() h.Form.ConnectToService()))
                h.Core.hs.WriteLog("Service", "written by the service's core")
                RowWith(h, "written by the service's core")
                ' Single checks that the service's line arrives exactly once, not once per
                ' connection.
                Assert.Single(Rows(h), Function(r) r.SubItems(2).Text = "written by the service's core")

                ' A console in a process of its own connects and is killed: the next line still
                ' comes, once.
                Dim other As Process = Process.Start(New ProcessStartInfo("mono", """" & New Uri(GetType(ConsoleTests).Assembly.CodeBase).LocalPath & """ connect") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                Dim said As String
                ' Reads output until the child prints True or its output ends; Nothing then fails
                ' the assertion below.
                Do
                    said = other.StandardOutput.ReadLine()
                Loop Until said Is Nothing OrElse said = "True"
                Assert.Equal("True", said)
                other.Kill()
                other.WaitForExit()
                h.Core.hs.WriteLog("Service", "written once a console went")
                RowWith(h, "written once a console went")
                ' After the other console is killed the next line must still arrive, and only
                ' once.
                Assert.Single(Rows(h), Function(r) r.SubItems(2).Text = "written once a console went")

                ' Stopping the service, as mono-service is stopped, ends its process.
                Process.Start("kill", IO.File.ReadAllText(lock).Trim).WaitForExit()
                Assert.True(service.WaitForExit(30000))
                Assert.Equal(0, service.ExitCode)
            End Using
        Finally
            ' Whatever failed above, the service process is ended and the shipped settings are put
            ' back.
            If Not service.HasExited Then service.Kill()
            IO.File.WriteAllText(settings, shipped)
        End Try
    End Sub
End Class
