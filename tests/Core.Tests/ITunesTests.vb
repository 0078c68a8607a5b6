Imports MediaCommon
Imports Scheduler

''' <summary>
''' The iTunes plug-in loaded by the core, against the iTunes stand-in and the small library in
''' tests/data/itunes.
''' </summary>
Public Class ITunesTests
    ''' <summary>
    ''' Exercises the music plug-in through the core it is loaded into. Start deletes any saved
    ''' plug-in ini so each test begins from defaults. Restart boots a CoreHost pointed at the test
    ''' library and blocks until the plug-in logs that loading completed. Api fetches the MusicAPI
    ''' object that the tests drive. Results are read through that API, the core's log, devices and
    ''' events, the plug-in's ini and the web pages, mostly by polling with CoreHost.WaitFor,
    ''' because the player changes state asynchronously. Trigger holds the first two
    ''' Chr(2)-separated fields of a trigger string, and tests append the trigger's name to it.
    ''' </summary>
    Private Shared ReadOnly Trigger As String = "iTunes" & Chr(2) & "iTunes Trigger" & Chr(2)

    ''' <summary>
    ''' A core with the plug-in, after its library has loaded.
    ''' </summary>
    Private Shared Function Start(ByVal ParamArray settings() As String) As CoreHost
        ' The folder must exist before File.Delete runs, which throws for a missing directory but
        ' not for a missing file.
        IO.Directory.CreateDirectory(IO.Path.Combine(CoreHost.Dir, "config"))
        ' Both spellings are deleted because CoreHost.Setting finds the file without regard to
        ' case, so a leftover copy in either spelling would carry settings into the new test.
        IO.File.Delete(IO.Path.Combine(CoreHost.Dir, "config/iTunes.ini"))
        IO.File.Delete(IO.Path.Combine(CoreHost.Dir, "config/itunes.ini"))
        Return Restart(settings)
    End Function

    ''' <summary>
    ''' As Start, keeping what the plug-in saved in iTunes.ini.
    ''' </summary>
    Private Shared Function Restart(ByVal ParamArray settings() As String) As CoreHost
        ' The library sits three levels above the build folder, and GetFullPath collapses the ..
        ' segments into an absolute path before the path goes into settings.ini.
        Dim library As String = IO.Path.GetFullPath(IO.Path.Combine(CoreHost.Dir, "../../../data/itunes/iTunes Music Library.xml"))
        ' Extra settings are appended after the rights line and the library line.
        Dim h As New CoreHost(New String() {"HSPI_ITUNES.dll=IO,0"}, {"gWebUserRights=2", "iTunesLibraryXML=" & library}.Concat(settings).ToArray, New String() {})
        ' Returning only after the load-completed log line lets tests query the library at once.
        CoreHost.WaitFor(Function() h.Logged("iTunes~!~Library loading completed."))
        Return h
    End Function

    ''' <summary>
    ''' The plug-in's music API, held as the MediaCommon contract.
    ''' </summary>
    Private Shared Function Api(ByVal h As CoreHost) As MusicAPI
        ' CType throws InvalidCastException if the object returned through CallPlugin does not
        ' implement MusicAPI.
        Return CType(h.Call("HSPI_ITUNES", "GetMusicAPI", 1), MusicAPI)
    End Function

    Private Shared Function Setting(ByVal key As String) As String
        ' Reads the Settings section of the plug-in's ini, which is how tests confirm that a value
        ' was saved.
        Return CoreHost.Setting("iTunes.ini", "Settings", key)
    End Function

    <Fact>
    Public Sub StartCreatesTheStatusDevicesVoiceEventsAndPages()
        Using h As CoreHost = Start()
            Assert.True(h.Logged("Plug-in iTunes started"))
            ' The plug-in must own exactly five devices, with codes 1 to 5. Sorting makes the
            ' comparison independent of enumeration order.
            Assert.Equal({"1", "2", "3", "4", "5"}, h.Devices("iTunes").Select(Function(d) d.dc).OrderBy(Function(d) d).ToArray)
            Assert.Contains("Play", h.Devices("iTunes").First(Function(d) d.dc = "1").buttons)
            Assert.NotNull(h.Core.hs.GetEventEx("iTunes Controls VR"))
            Assert.NotNull(h.Core.hs.GetEventEx("iTunes Artist VR"))
            ' Only checks that the control page refers to the music page.
            Assert.Contains("itunes/MusicPage.aspx", New PageClient().Get("/itunes_control"))
        End Using
    End Sub

    <Fact>
    Public Sub ButtonsDriveThePlayerAndRepeatAndShuffleAreSaved()
        Using h As CoreHost = Start()
            Dim music As MusicAPI = Api(h)
            ' Play starts the current playlist, which iTunes has once something played.
            music.PlayMusic("", "", "Road Trip")
            ' Stopping at once leaves a current playlist and a stopped player, so the Play button
            ' below has something to start.
            music.StopPlay()
            h.Call("HSPI_ITUNES", "ButtonPress", "Play")
            CoreHost.WaitFor(Function() music.PlayerState = player_state_values.playing)
            Dim first As String = music.CurrentTrack
            h.Call("HSPI_ITUNES", "ButtonPress", "Next")
            ' Waiting for a different track name proves that Next advanced, without fixing which
            ' track comes next.
            CoreHost.WaitFor(Function() music.CurrentTrack <> first)
            h.Call("HSPI_ITUNES", "ButtonPress", "Pause")
            CoreHost.WaitFor(Function() music.PlayerState <> player_state_values.playing)
            h.Call("HSPI_ITUNES", "ButtonPress", "Mute")
            CoreHost.WaitFor(Function() music.PlayerMute)
            h.Call("HSPI_ITUNES", "ButtonPress", "Repeat All")
            ' The repeat mode is checked in the ini rather than on the player, because the next
            ' block reads it back after a restart.
            CoreHost.WaitFor(Function() Setting("gRepeatMode") = "2")
            h.Call("HSPI_ITUNES", "ButtonPress", "Shuffle")
            CoreHost.WaitFor(Function() music.Shuffle = 1)
        End Using
        Using h As CoreHost = Restart()
            CoreHost.WaitFor(Function() Api(h).Repeat = repeat_modes.repeat_all)
        End Using
    End Sub

    <Fact>
    Public Sub VolumeAndVoiceCommandsComeThroughSetIOEx()
        Using h As CoreHost = Start()
            Dim music As MusicAPI = Api(h)
            ' Passing 245 here must leave the player at volume 45. The test pins only that pair of
            ' values.
            h.Call("HSPI_ITUNES", "SetIOEx", Nothing, "Q", "2", 19, 245, 0, 0, "", "")
            CoreHost.WaitFor(Function() music.Volume = 45)
            ' The voice command arrives as the text argument, and "Play Artist The Valves" must
            ' start that artist playing.
            h.Call("HSPI_ITUNES", "SetIOEx", Nothing, "Q", "1", 13, 0, 0, 0, "Play Artist The Valves", "")
            CoreHost.WaitFor(Function() music.CurrentArtist = "The Valves" AndAlso music.PlayerState = player_state_values.playing)
            ' Each song change names the track that now plays.
            CoreHost.WaitFor(Function() h.Logged("SongChanged: 1, iTunes, "))
            ' A snapshot of the log is taken with ToList, and every SongChanged line in it must
            ' name The Valves.
            Assert.All(h.Log.ToList.Where(Function(l) l.Contains("SongChanged: ")), Sub(l) Assert.Contains(", The Valves, ", l))
            h.Call("HSPI_ITUNES", "SetIOEx", Nothing, "Q", "1", 13, 0, 0, 0, "Player Stop", "")
            CoreHost.WaitFor(Function() music.PlayerState = player_state_values.stopped)
        End Using
    End Sub

    <Fact>
    Public Sub AnnouncementsPauseOnlyMusicThatIsPlaying()
        Using h As CoreHost = Start()
            Dim music As MusicAPI = Api(h)
            music.PlayMusic("Ann Lake")
            CoreHost.WaitFor(Function() music.PlayerState = player_state_values.playing)
            ' Raising core event 8 with True must pause music that is playing, and raising it with
            ' False must resume it.
            h.Core.RaiseHSEvent(8, True)
            CoreHost.WaitFor(Function() music.PlayerState <> player_state_values.playing)
            h.Core.RaiseHSEvent(8, False)
            CoreHost.WaitFor(Function() music.PlayerState = player_state_values.playing)

            music.StopPlay()
            CoreHost.WaitFor(Function() music.PlayerState = player_state_values.stopped)
            ' The player is already stopped here, so the same pair of events must leave it
            ' stopped. The half-second sleep gives any resume time to show before the single
            ' check.
            h.Core.RaiseHSEvent(8, True)
            h.Core.RaiseHSEvent(8, False)
            Threading.Thread.Sleep(500)
            Assert.Equal(player_state_values.stopped, music.PlayerState)
        End Using
    End Sub

    <Fact>
    Public Sub TriggersFireCoreEventsAndConditionsReadThePlayer()
        Using h As CoreHost = Start()
            Api(h).PlayMusic("Mia Stone")
            Api(h).StopPlay()
            ' NewEventEx creates a core event whose trigger is the plug-in prefix plus the
            ' condition name, so starting playback must fire it by that name.
            h.Core.hs.NewEventEx("Music started").trigger = Trigger & "Player Start Playing"
            h.Call("HSPI_ITUNES", "ButtonPress", "Play")
            CoreHost.WaitFor(Function() h.Logged("Event Trigger Music started"))
            CoreHost.WaitFor(Function() h.Logged(": 1, iTunes, playing"))
            ' ConditionCheck takes the same Chr(2)-separated form as triggers. It is polled
            ' because it may turn true only after the plug-in notices the state change.
            CoreHost.WaitFor(Function() CBool(h.Call("HSPI_ITUNES", "ConditionCheck", "iTunes" & Chr(2) & "Status" & Chr(2) & "Playing")))
            Assert.False(CBool(h.Call("HSPI_ITUNES", "ConditionCheck", "iTunes" & Chr(2) & "Status" & Chr(2) & "Stopped")))
        End Using
    End Sub

    <Fact>
    Public Sub TheMusicApiBrowsesPlaysAndEditsPlaylists()
        Using h As CoreHost = Start()
            Dim music As MusicAPI = Api(h)
            Assert.Equal({"Ann Lake", "Mia Stone", "The Valves"}, CType(music.LibGetArtists("", ""), String()))
            Assert.Equal({"Harbor Lights", "City Nights"}.OrderBy(Function(a) a), CType(music.LibGetAlbums("Ann Lake", ""), String()).OrderBy(Function(a) a))
            Assert.Contains("Road Trip", CType(music.LibGetPlaylists(), String()))
            ' Nothing has played: the track goes to a new current playlist of its own.
            CObj(music).AddTrackToCurrentPlaylist("Ann Lake", "", "Blue Morning")
            ' Empty slots in the returned playlist are filtered out before the names are compared.
            Assert.Equal({"Blue Morning"}, music.GetCurrentPlaylist.Where(Function(t) t IsNot Nothing).Select(Function(t) t.name).ToArray)

            music.PlayMusic("", "", "Road Trip")
            CoreHost.WaitFor(Function() music.CurrentTrack = "Red Engine")
            Assert.Equal({"Red Engine", "Gravel Road", "Night Drive"}, music.GetCurrentPlaylist.Where(Function(t) t IsNot Nothing).Select(Function(t) t.name).ToArray)
            ' SkipToTrack takes a position counted from 1, so 3 reaches the third track, Night
            ' Drive. The next call passes a track name instead.
            music.SkipToTrack(3)
            CoreHost.WaitFor(Function() music.CurrentTrack = "Night Drive")
            music.SkipToTrack("Gravel Road")
            CoreHost.WaitFor(Function() music.CurrentTrack = "Gravel Road")
            ' The year, album and duration of 222 come from the library entry for Gravel Road.
            Assert.Equal(2019, music.CTYear)
            Assert.Equal("Full Throttle", music.CurrentAlbum)
            Assert.Equal(222, music.CTDuration)

            ' Playlist edits return an empty string on success. PlayListAddTrack may also return
            ' Nothing, hence IsNullOrEmpty.
            Assert.Equal("", music.PlayListCreateNew("Mine"))
            Assert.True(String.IsNullOrEmpty(music.PlayListAddTrack("Mine", "Paper Planes")))
            Assert.Equal({"Paper Planes"}, CType(music.LibGetPlaylistTracks("Mine"), String()))
            music.PlayListAddTrack("Mine", "Red Engine")
            ' Deleting Red Engine from Mine must leave Road Trip, which holds the same track, with
            ' its three tracks.
            music.PlayListDeleteTrack("Mine", "Red Engine")
            Assert.Equal({"Paper Planes"}, CType(music.LibGetPlaylistTracks("Mine"), String()))
            Assert.Equal(3, CType(music.LibGetPlaylistTracks("Road Trip"), String()).Length)
            Assert.Equal("", music.PlayListDeletePlaylist("Mine"))
        End Using
    End Sub

    <Fact>
    Public Sub TheTimerKeepsTheStatusDevicesCurrentAndALibraryChangeReloads()
        Using h As CoreHost = Start()
            Dim music As MusicAPI = Api(h)
            music.PlayMusic("Mia Stone")
            ' The dev_string of device code 1 carries the playing track, and it is polled until
            ' the plug-in's timer refreshes it.
            CoreHost.WaitFor(Function() h.Devices("iTunes").First(Function(d) d.dc = "1").dev_string.Contains("Playing <b>Paper Planes</b>"))
            ' Playing a URL takes the player's track count from 6 to 7. The plug-in must log that
            ' change and load the library again, which gives a second completion line.
            CObj(music).PlayMusicEx(player_selections.URL, "", "", "", "", "", False, False, "http://127.0.0.1/radio.mp3")
            CoreHost.WaitFor(Function() h.Logged("The number of tracks in the main library has changed from 6 to 7"))
            CoreHost.WaitFor(Function() h.Log.ToList.Where(Function(l) l.EndsWith("Library loading completed.")).Count = 2)
            ' The library file is read again: each of its tracks once.
            Assert.Equal(6, music.LibGetTracks("", "", "").Length)
        End Using
    End Sub

    <Fact>
    Public Sub TheMusicPageShowsThePlayerAndItsButtonsDriveIt()
        Using h As CoreHost = Start()
            Dim c As New PageClient
            Api(h).PlayMusic("", "", "Road Trip")
            ' The page for plugin=itunes shows the current track even while stopped. Each button
            ' post returns the refreshed page, so the state is read from its reply.
            Assert.Contains("Track: Red Engine<br>", c.Get("/itunes/MusicPage.aspx?plugin=itunes"))
            Assert.Contains("State: stopped", c.Post("button=Stop"))
            c.Post("button=Play")
            CoreHost.WaitFor(Function() Api(h).PlayerState = player_state_values.playing)
            c.Post("button=Next")
            CoreHost.WaitFor(Function() Api(h).CurrentTrack = "Gravel Road")
            ' A name with no loaded music plug-in gets this message instead. The second host shows
            ' the same message for a loaded plug-in that does not offer music.
            Assert.Contains("No music plug-in named Radio is loaded", c.Get("/itunes/MusicPage.aspx?plugin=Radio"))
        End Using
        Using h As New CoreHost(New String() {"HSPI_CM15AUSB.dll=X10,1"})
            Assert.Contains("No music plug-in named X10 CM15AUSB is loaded", New PageClient().Get("/itunes/MusicPage.aspx?plugin=X10%20CM15AUSB"))
        End Using
    End Sub

    <Fact>
    Public Sub TheConfigurationPageSavesTheVoicePrefixesAndRebuildsTheEvents()
        Using h As CoreHost = Start()
            Dim c As New PageClient
            Assert.Contains("artistvr", c.Get("/iTunes_config"))
            ' Plus signs in the form body decode to spaces, which gives the value checked in the
            ' ini.
            c.Post("artistvr=Put+on+Artist&button=Save")
            Assert.Equal("Put on Artist", Setting("artistvr"))
            ' Saving also rebuilds the voice event, whose command must now start with the new
            ' prefix.
            CoreHost.WaitFor(Function() h.Core.hs.GetEventEx("iTunes Artist VR").vcmd.StartsWith("Put on Artist"))
        End Using
    End Sub

    <Fact>
    Public Sub EventActionsSetThePlayerAndAreChecked()
        Using h As CoreHost = Start()
            Dim music As MusicAPI = Api(h)
            ' The action is thirteen Chr(2)-separated fields that begin with the plug-in name and
            ' the action name. The 30 is the volume field, which Replace below swaps for 150.
            Dim action As String = String.Join(Chr(2), {"iTunes", "iTunes Action", "No Action", "30", "Shuffled", "Repeat All", "", "No Action", "Mia Stone", "No Action", "No Action", "No Action", ""})
            ' Validation returns an empty string for a valid action, and a message naming the bad
            ' value otherwise.
            Assert.Equal("", h.Call("HSPI_ITUNES", "ValidateActionUI", action))
            Assert.Equal("Invalid Volume Setting: 150", h.Call("HSPI_ITUNES", "ValidateActionUI", action.Replace(Chr(2) & "30" & Chr(2), Chr(2) & "150" & Chr(2))))
            h.Call("HSPI_ITUNES", "TriggerAction", action)
            CoreHost.WaitFor(Function() music.Volume = 30 AndAlso music.Shuffle = 1 AndAlso music.Repeat = repeat_modes.repeat_all)
            CoreHost.WaitFor(Function() music.CurrentArtist = "Mia Stone")

            ' An artist missing from the library must leave the current artist unchanged. The
            ' one-second sleep gives a wrong switch time to show.
            music.PlayMusic("Nobody Known")
            Threading.Thread.Sleep(1000)
            Assert.Equal("Mia Stone", music.CurrentArtist)
        End Using
    End Sub
End Class
