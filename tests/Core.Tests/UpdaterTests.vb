Imports System.Text.RegularExpressions

''' <summary>
''' The updater page (004) through the core's web server, against the update server stand-in.
''' </summary>
Public Class UpdaterTests
    ''' <summary>
    ''' Every Get of this page starts a new visit; Click posts back to whichever URL was last
    ''' fetched.
    ''' </summary>
    Private Const Url As String = "/updater/updater.aspx"

    ''' <summary>
    ''' The update server stand-in on port 8751, serving tests/data/updates, and a core that points
    ''' at it; the program folder starts with no catalogue or queue (html\updates2 stays: Mono's
    ''' ASP.NET ends the process when a folder of its application is deleted under it).
    ''' </summary>
    Private Class Updater
        Implements IDisposable

        ''' <summary>
        ''' Made by the constructor and disposed before the server in Dispose.
        ''' </summary>
        Public Host As CoreHost
        ''' <summary>
        ''' Stays Nothing when the constructor is told not to serve.
        ''' </summary>
        Private server As Process

        ''' <summary>
        ''' rights becomes gWebUserRights; "2" opens the page and "1" is refused, as the last test
        ''' shows.
        ''' </summary>
        Public Sub New(Optional ByVal serve As Boolean = True, Optional ByVal rights As String = "2")
            ' Clears the program folder's updates2 so the queue files pending.txt and
            ' DownloadPending.txt start absent.
            If IO.Directory.Exists(IO.Path.Combine(CoreHost.Dir, "updates2")) Then IO.Directory.Delete(IO.Path.Combine(CoreHost.Dir, "updates2"), True)
            ' updater.txt holds the downloaded catalogue; a failed fetch must leave it absent.
            IO.File.Delete(IO.Path.Combine(CoreHost.Dir, "updater.txt"))
            IO.Directory.CreateDirectory(IO.Path.Combine(CoreHost.Dir, "config"))
            IO.File.WriteAllLines(IO.Path.Combine(CoreHost.Dir, "config/updater.ini"), {"[Installed]", "Night Script=1.0.0.0"})
            If serve Then
                server = New Process
                server.StartInfo = New ProcessStartInfo("mono", """" & IO.Path.Combine(CoreHost.Dir, "../../../../app/UpdateServer.exe") & """ 8751 """ & IO.Path.Combine(CoreHost.Dir, "../../../data/updates") & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
                server.Start()
                ' Blocks until the server prints its first line, so the core is not started before
                ' the server is; Served later reads its output from the next line on.
                server.StandardOutput.ReadLine()
            End If
            Host = New CoreHost(New String() {}, New String() {"gWebUserRights=" & rights, "gUpdaterURL=http://127.0.0.1:8751/"}, New String() {})
        End Sub

        ''' <summary>
        ''' Holds the server's answers (a download stays running) or lets them go again.
        ''' </summary>
        Public Sub Hold(ByVal held As Boolean)
            ' SIGSTOP freezes the server process, so a request it has taken stays unanswered until
            ' SIGCONT; WaitForExit makes the signal sent before the caller goes on.
            Process.Start("kill", If(held, "-STOP ", "-CONT ") & server.Id).WaitForExit()
        End Sub

        ''' <summary>
        ''' Waits until the server has answered for name.
        ''' </summary>
        Public Sub Served(ByVal name As String)
            ' Consumes output lines until one ends with name; it blocks for as long as no such
            ' line comes.
            Do Until server.StandardOutput.ReadLine().EndsWith(name)
            Loop
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Host.Dispose()
            ' The core goes first; the server is resumed, in case a test left it held, and then
            ' killed.
            If server IsNot Nothing Then Hold(False) : server.Kill()
        End Sub
    End Class

    ''' <summary>
    ''' Takes the first submit input with that name; when the button is absent the match is empty
    ''' and it counts as enabled.
    ''' </summary>
    Private Shared Function Enabled(ByVal page As String, ByVal button As String) As Boolean
        Return Not Regex.Match(page, "<input type=""submit"" name=""" & button & """[^>]*>").Value.Contains("disabled")
    End Function

    Private Shared Function Click(ByVal c As PageClient, ByVal button As String, ByVal ParamArray fields() As String) As String
        ' Posts the page's hidden fields with an empty event target plus "button=x", the form
        ' value a submit button adds when clicked, followed by any extra fields.
        Return c.PostBack("", "", {button & "=x"}.Concat(fields).ToArray)
    End Function

    Private Shared Function Row(ByVal page As String, ByVal name As String) As String
        ' The (?:(?!</tr>).)* parts stop the match at the first </tr>, so it spans one row holding
        ' name; Singleline lets it cross line breaks, and no match gives "".
        Return Regex.Match(page, "<tr[^>]*>(?:(?!</tr>).)*" & Regex.Escape(name) & "(?:(?!</tr>).)*</tr>", RegexOptions.Singleline).Value
    End Function

    <Fact>
    Public Sub StartPageThenNextFetchesTheCatalogueAndItsFiles()
        Using u As New Updater
            Dim c As New PageClient
            Dim page As String = c.Get(Url)
            Assert.Contains("Click 'Next' to get update information", page)
            Assert.True(Enabled(page, "ButNext"))
            ' Or evaluates all three, so each of Previous, More and Cancel Pending must be
            ' disabled on the start page.
            Assert.False(Enabled(page, "ButPrev") Or Enabled(page, "ButMore") Or Enabled(page, "ButCancelPending"))

            ' The first Next fetches the catalogue and the description, icon and notice files it
            ' names into html/updates2.
            page = Click(c, "ButNext")
            Assert.Contains("Update information downloaded successfully", page)
            Assert.Contains("New Update Notices are available", page)
            Dim html As String = IO.Path.Combine(CoreHost.Dir, "html/updates2/")
            Assert.True(IO.File.Exists(html & "descriptions/lampcontrol.htm"))
            Assert.True(IO.File.Exists(html & "icons/lamp.gif"))
            Assert.True(IO.File.Exists(html & "notices/notices.htm"))
            ' Only the standard notices are fetched, matching the list that leaves out Pro Scenes.
            Assert.False(IO.File.Exists(html & "notices/noticespro.htm"))
        End Using
    End Sub

    <Fact>
    Public Sub AServerThatDoesNotAnswerGivesAnErrorAndLeavesNoCatalogue()
        ' No server runs, so nothing answers on port 8751.
        Using u As New Updater(False)
            Dim c As New PageClient
            c.Get(Url)
            Dim page As String = Click(c, "ButNext")
            Assert.Contains("Error accessing server: ", page)
            Assert.False(Enabled(page, "ButNext"))
            Assert.False(IO.File.Exists(IO.Path.Combine(CoreHost.Dir, "updater.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub TheListShowsThePackagesOfThisEditionAndWhatIsInstalled()
        Using u As New Updater
            Dim c As New PageClient
            c.Get(Url)
            Click(c, "ButNext")
            ' The second Next turns the fetched catalogue into the package list.
            Dim page As String = Click(c, "ButNext")
            Assert.Contains("Lamp Control", page)
            Assert.DoesNotContain("Pro Scenes", page)
            Assert.Matches(">Yes<", Row(page, "Night Script"))
            ' A package whose entry is not formatted correctly is shown with a disabled checkbox.
            Assert.Contains("disabled", Row(page, "not formatted correctly"))
            Assert.Contains("/updates2/icons/lamp.gif", Row(page, "Lamp Control"))
            Assert.Contains("BravoBex", Row(page, "Lamp Control"))
        End Using
    End Sub

    <Fact>
    Public Sub ReviewInstallAndDownloadStatus()
        Using u As New Updater
            Dim c As New PageClient
            c.Get(Url)
            Click(c, "ButNext")
            Click(c, "ButNext")
            ' With nothing selected, the review step says so and Next stays disabled.
            Dim page As String = Click(c, "ButNext")
            Assert.Contains("No updates were selected", page)
            Assert.False(Enabled(page, "ButNext"))

            Assert.DoesNotContain("page=download_status", Click(c, "ButPrev"))
            ' Selects Lamp Control by its checkbox, whose name is already URL-encoded: %7C is "|"
            ' and "+" a space.
            page = Click(c, "ButNext", "4%7CLamp+Control=on")
            Assert.Contains("The following updates will be installed:", page)
            Assert.True(Enabled(page, "ButNext"))
            ' More returns to the selection list, so the package is ticked again before going on.
            Assert.Contains("Select the updates you wish to install", Click(c, "ButMore"))
            Click(c, "ButNext", "4%7CLamp+Control=on")

            ' This Next starts the download and shows its status page.
            page = Click(c, "ButNext")
            Assert.Contains("Update Download Status", page)
            Dim pending As String = IO.Path.Combine(CoreHost.Dir, "updates2/pending.txt")
            ' pending.txt gains a line beginning "Lamp Control," once the zip is downloaded.
            CoreHost.WaitFor(Function() IO.File.Exists(pending) AndAlso IO.File.ReadAllText(pending).StartsWith("Lamp Control,"))
            Assert.True(IO.File.Exists(IO.Path.Combine(CoreHost.Dir, "updates2/zips/lampcontrol.zip")))
            ' DownloadPending.txt is emptied when nothing is left to download.
            Assert.Equal("", IO.File.ReadAllText(IO.Path.Combine(CoreHost.Dir, "updates2/DownloadPending.txt")).Trim)
            Assert.True(u.Host.Logged("Updater~!~Downloaded Lamp Control"))

            page = c.Get(Url & "?page=download_status")
            Assert.Contains("Downloaded Successfully", Row(page, "Lamp Control"))
            Assert.Contains("Downloading complete", page)

            ' Cancel Pending removes the queue file altogether.
            page = Click(c, "ButCancelPending")
            Assert.False(IO.File.Exists(pending))
        End Using
    End Sub

    ''' <summary>
    ''' The install step with Lamp Control's download held by the server; the status page.
    ''' </summary>
    Private Shared Function InstallHeld(ByVal u As Updater, ByVal c As PageClient) As String
        ' Get, catalogue fetch, list, then selecting Lamp Control for review.
        c.Get(Url)
        Click(c, "ButNext")
        Click(c, "ButNext")
        Click(c, "ButNext", "4%7CLamp+Control=on")
        ' Held before the final Next, so the download that Next starts cannot finish until the
        ' test releases the server.
        u.Hold(True)
        Return Click(c, "ButNext")
    End Function

    ''' <summary>
    ''' While Lamp Control's download is held, button (More or Cancel Pending) and then Night Script
    ''' installed; pending.txt once Night Script is downloaded.
    ''' </summary>
    Private Shared Function PendingAfterNightScriptInstalledDuringADownload(ByVal button As String) As String
        Using u As New Updater
            Dim c As New PageClient
            InstallHeld(u, c)
            Click(c, button)
            ' The second package is selected while the first download is still held.
            Click(c, "ButNext", "7%7CNight+Script=on")
            Assert.Contains("Update Download Status", Click(c, "ButNext"))
            u.Hold(False)
            Dim pending As String = IO.Path.Combine(CoreHost.Dir, "updates2/pending.txt")
            ' Waits for Night Script's line only; the caller checks the returned text for Lamp
            ' Control.
            CoreHost.WaitFor(Function() IO.File.Exists(pending) AndAlso IO.File.ReadAllText(pending).Contains("Night Script,"))
            Return IO.File.ReadAllText(pending)
        End Using
    End Function

    <Fact>
    Public Sub PackagesQueuedWhileADownloadRunsAreDownloaded()
        ' After More, the held Lamp Control download is still recorded once it ends.
        Assert.Contains("Lamp Control,", PendingAfterNightScriptInstalledDuringADownload("ButMore"))
    End Sub

    <Fact>
    Public Sub CancelPendingWhileADownloadRunsLeavesNothingQueued()
        Using u As New Updater
            Dim c As New PageClient
            InstallHeld(u, c)
            Click(c, "ButCancelPending")
            u.Hold(False)
            ' Waits until the server has answered for the zip, so the download has really ended
            ' before the check.
            u.Served("lampcontrol.zip")
            ' Absence cannot be waited for, so a second is allowed for any late write to appear.
            Threading.Thread.Sleep(1000)
            Assert.False(IO.File.Exists(IO.Path.Combine(CoreHost.Dir, "updates2/pending.txt")))
            Assert.False(IO.File.Exists(IO.Path.Combine(CoreHost.Dir, "updates2/DownloadPending.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub ADownloadThatEndsAfterMoreIsRecorded()
        Using u As New Updater
            Dim c As New PageClient
            InstallHeld(u, c)
            Click(c, "ButMore")
            u.Hold(False)
            Dim pending As String = IO.Path.Combine(CoreHost.Dir, "updates2/pending.txt")
            ' Both conditions must hold together: Lamp Control recorded and DownloadPending.txt
            ' emptied.
            CoreHost.WaitFor(Function() IO.File.Exists(pending) AndAlso IO.File.ReadAllText(pending).StartsWith("Lamp Control,") AndAlso IO.File.ReadAllText(IO.Path.Combine(CoreHost.Dir, "updates2/DownloadPending.txt")).Trim = "")
        End Using
    End Sub

    <Fact>
    Public Sub ADownloadCancelledPendingStaysCancelledWhenAnotherIsInstalledDuringIt()
        ' The cancelled Lamp Control stays out of pending.txt even though Night Script's download
        ' writes to it.
        Assert.DoesNotContain("Lamp Control,", PendingAfterNightScriptInstalledDuringADownload("ButCancelPending"))
    End Sub

    <Fact>
    Public Sub AUserWithoutRightsIsRefused()
        Using u As New Updater(True, "1")
            Dim page As String = New PageClient().Get(Url)
            Assert.Contains("You do not have permission to access this page", page)
            ' Enabled counts a missing button as enabled, so this also needs all four buttons
            ' present, each disabled.
            Assert.False(Enabled(page, "ButNext") Or Enabled(page, "ButPrev") Or Enabled(page, "ButMore") Or Enabled(page, "ButCancelPending"))
        End Using
    End Sub
End Class
