Imports System.Runtime.Remoting.Lifetime
Imports System.Text.RegularExpressions

''' <summary>
''' The calendar page (002), served by the core's web server through ASP.NET.
''' </summary>
Public Class CalendarTests

    ''' <summary>
    ''' Drives the calendar page over HTTP against a core started for each test, and reads the
    ''' page's state back from the returned HTML. Day picks the postback argument of the n-th day
    ''' link, DateOf turns that argument into the date text expected back, and Box reads the
    ''' DateSelect field so each click can be compared with it. Each test holds its CoreHost in a
    ''' Using block, so the shared web port is free again before the next host starts.
    ''' </summary>
    Private Shared Function Box(ByVal page As String) As String
        Dim m As Match = Regex.Match(page, "<input[^>]*name=""DateSelect""[^>]*>")
        ' When the page has no DateSelect input, m.Value is empty, this match fails and Box
        ' returns an empty string.
        Dim v As Match = Regex.Match(m.Value, "value=""([^""]*)""")
        Return If(v.Success, v.Groups(1).Value, "")
    End Function

    ''' <summary>
    ''' The calendar's day arguments are days since 1 January 2000.
    ''' </summary>
    Private Shared Function Day(ByVal page As String, ByVal n As Integer) As String
        ' n counts from zero over the HSCal links in page order, so a page with n or fewer of them
        ' makes the indexer throw.
        Return Regex.Matches(page, "__doPostBack\('HSCal','(\d+)'\)")(n).Groups(1).Value
    End Function

    Private Shared Function DateOf(ByVal arg As String) As String
        ' For example, "10" gives 11 January 2000, formatted with the current culture's short date
        ' pattern.
        Return New Date(2000, 1, 1).AddDays(CInt(arg)).ToShortDateString
    End Function

    <Fact>
    Public Sub OpenForAnEventShowsTheCalendarAndAnotherEventClearsTheDates()
        Using h As New CoreHost(New String() {})
            Dim c As New PageClient
            Dim page As String = c.Get("/hs_calendar.aspx?EvRef=1")
            Assert.Contains("id=""HSCal""", page)
            Assert.Equal("", Box(page))
            Dim d As String = Day(page, 10)
            Assert.Equal(DateOf(d), Box(c.PostBack("HSCal", d)))

            ' Opening another event clears the selection, so the next click leaves only its own
            ' date in the box.
            c.Get("/hs_calendar.aspx?EvRef=2")
            Dim e As String = Day(c.Page, 11)
            Assert.Equal(DateOf(e), Box(c.PostBack("HSCal", e)))
        End Using
    End Sub

    <Fact>
    Public Sub ClickingDaysTogglesThemInTheList()
        Using h As New CoreHost(New String() {})
            Dim c As New PageClient
            c.Get("/hs_calendar.aspx?EvRef=1")
            Dim d1 As String = Day(c.Page, 3), d2 As String = Day(c.Page, 5)
            c.PostBack("HSCal", d1)
            Assert.Equal(DateOf(d1) & ", " & DateOf(d2), Box(c.PostBack("HSCal", d2)))
            Assert.Equal(DateOf(d2), Box(c.PostBack("HSCal", d1)))
            ' Removing the last date leaves a single space in the box, not an empty string.
            Assert.Equal(" ", Box(c.PostBack("HSCal", d2)))
        End Using
    End Sub

    <Fact>
    Public Sub AnUnknownEventChangesNothingAndAUserWithoutRightsIsRefused()
        Using h As New CoreHost(New String() {})
            Dim c As New PageClient
            c.Get("/hs_calendar.aspx?EvRef=1")
            Dim d As String = Day(c.Page, 4)
            c.PostBack("HSCal", d)
            ' An unknown event number keeps the dates chosen for event 1, so the next click adds
            ' to them.
            c.Get("/hs_calendar.aspx?EvRef=99")
            Dim e As String = Day(c.Page, 6)
            Assert.Equal(DateOf(d) & ", " & DateOf(e), Box(c.PostBack("HSCal", e)))

            Assert.Contains("id=""HSCal""", New PageClient().Get("/hs_calendar.aspx?EvRef=abc"))
        End Using
        ' Web user rights of 1, against the default of 2, must be refused. This host starts only
        ' after the first is disposed, because both listen on CoreHost.Port.
        Using h As New CoreHost(New String() {}, New String() {"gWebUserRights=1"}, New String() {})
            Dim page As String = New PageClient().Get("/hs_calendar.aspx?EvRef=1")
            Assert.StartsWith("You do not have permission to access this page.", page)
            Assert.DoesNotContain("__doPostBack('HSCal'", page)
        End Using
    End Sub

    ''' <summary>
    ''' The page's reference to the core's hs, handed to ASP.NET once, outlives an idle time longer
    ''' than a remoting lease (shortened here to a second).
    ''' </summary>
    <Fact>
    Public Sub PagesAnswerAfterTheCoreWasIdlePastALease()
        ' These settings are process-wide, so they are saved here and restored in Finally even if
        ' an assertion fails.
        Dim lease As TimeSpan = LifetimeServices.LeaseTime, renew As TimeSpan = LifetimeServices.RenewOnCallTime, poll As TimeSpan = LifetimeServices.LeaseManagerPollTime
        LifetimeServices.LeaseTime = TimeSpan.FromSeconds(1)
        LifetimeServices.RenewOnCallTime = TimeSpan.FromSeconds(1)
        LifetimeServices.LeaseManagerPollTime = TimeSpan.FromSeconds(1)
        Try
            Using h As New CoreHost(New String() {})
                Dim c As New PageClient
                Assert.Contains("id=""HSCal""", c.Get("/hs_calendar.aspx?EvRef=1"))
                ' Four seconds idle is several times the one-second lease and poll interval, so
                ' the second request comes after any lease on the page's reference has run out.
                Threading.Thread.Sleep(4000)
                Assert.Contains("id=""HSCal""", c.Get("/hs_calendar.aspx?EvRef=1"))
            End Using
        Finally
            LifetimeServices.LeaseTime = lease
            LifetimeServices.RenewOnCallTime = renew
            LifetimeServices.LeaseManagerPollTime = poll
        End Try
    End Sub
End Class
