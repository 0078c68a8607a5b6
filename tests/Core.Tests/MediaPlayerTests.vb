Imports Scheduler

''' <summary>
''' The media player plug-in loaded by the core, against the media player stand-in and the small
''' library in tests/data/mediaplayer. Its music enums are the plug-in's own (1 playing, 2 stopped,
''' 3 paused), so its music API is called late-bound.
''' </summary>
Public Class MediaPlayerTests
    ''' <summary>
    ''' Prefix every late-bound ButtonPress, SetIOEx, ConditionCheck, ValidateActionUI and
    ''' TriggerAction call goes to; it also forms the DLL name in Start.
    ''' </summary>
    Private Const Plugin As String = "HSPI_MEDIAPLAYER"
    ''' <summary>
    ''' Trigger string prefix: the plug-in name and the trigger name, each followed by the Chr(2)
    ''' field separator, so a test only appends the trigger's sub-type such as "Player Start
    ''' Playing".
    ''' </summary>
    Private Shared ReadOnly Trigger As String = "Media Player" & Chr(2) & "Media Player Trigger" & Chr(2)

    ''' <summary>
    ''' A core with the plug-in, after its library has loaded and its player answers (commands sent
    ''' before the player's queue exists are dropped); library is the library file.
    ''' </summary>
    Private Shared Function Start(Optional ByVal library As String = Nothing) As CoreHost
        ' File.Delete throws when the folder is missing (though not when the file is), so the
        ' config folder is made first.
        IO.Directory.CreateDirectory(IO.Path.Combine(CoreHost.Dir, "config"))
        ' Removing the plug-in's ini gives every test default settings, and lets Setting read back
        ' only what the current test caused to be saved.
        IO.File.Delete(IO.Path.Combine(CoreHost.Dir, "config/mediaplayer.ini"))
        ' The default library sits three folders above CoreHost.Dir in tests/data; GetFullPath
        ' resolves the ".." steps so the setting holds a plain absolute path.
        If library Is Nothing Then library = IO.Path.GetFullPath(IO.Path.Combine(CoreHost.Dir, "../../../data/mediaplayer/mediaplayer library.txt"))
        ' Loads the plug-in DLL into the core and passes web rights 2 and the library path as
        ' settings; the third array is left empty.
        Dim h As New CoreHost(New String() {Plugin & ".dll=IO,0"}, New String() {"gWebUserRights=2", "MediaPlayerLibrary=" & library}, New String() {})
        ' The library must be read before any test browses or plays it.
        CoreHost.WaitFor(Function() h.Logged("Media Player~!~Library loading completed."))
        ' 0 is outside the plug-in's states 1 to 3, so the wait ends once the player reports any
        ' state, after which commands are no longer dropped.
        CoreHost.WaitFor(Function() CInt(Api(h).PlayerState) <> 0)
        Return h
    End Function

    ''' <summary>
    ''' Returned as Object, so every member used on it is resolved at run time and a misspelt member
    ''' fails only when that line runs.
    ''' </summary>
    Private Shared Function Api(ByVal h As CoreHost) As Object
        Return h.Call(Plugin, "GetMusicAPI", 1)
    End Function

    ''' <summary>
    ''' Reads key from the [Settings] section of mediaplayer.ini, the file Start deletes, so only
    ''' values this test caused to be written are seen.
    ''' </summary>
    Private Shared Function Setting(ByVal key As String) As String
        Return CoreHost.Setting("mediaplayer.ini", "Settings", key)
    End Function

    <Fact>
    Public Sub StartCreatesTheStatusDevicesVoiceEventsAndPages()
        Using h As CoreHost = Start()
            Assert.True(h.Logged("Plug-in Media Player started"))
            Assert.True(IO.Directory.Exists(IO.Path.Combine(CoreHost.Dir, "html/MediaPlayer")))
            ' Device codes are compared as strings; with single digits that sort equals numeric
            ' order, 1 to 5.
            Assert.Equal({"1", "2", "3", "4", "5"}, h.Devices("Media Player").Select(Function(d) d.dc).OrderBy(Function(d) d).ToArray)
            Assert.Contains("Play", h.Devices("Media Player").First(Function(d) d.dc = "1").buttons)
            Assert.NotNull(h.Core.hs.GetEventEx("Media Player Controls VR"))
            Assert.NotNull(h.Core.hs.GetEventEx("Media Player Artist VR"))
            ' A new PageClient for each page, so no cookies or page state carry over between the
            ' two requests.
            Assert.Contains("mediaplayer/MusicPage.aspx", New PageClient().Get("/Media_Player_control"))
            Assert.Contains("<h3>Media Player</h3>", New PageClient().Get("/mediaplayer/MusicPage.aspx?plugin=media%20player"))
        End Using
    End Sub

    <Fact>
    Public Sub ButtonsDriveThePlayerAndRepeatShuffleAndRatingAreKept()
        Using h As CoreHost = Start()
            Dim music As Object = Api(h)
            ' The test expects The Valves' tracks to play in library order, Morning Tide then
            ' Night Ferry, which the Next and Previous presses below step between.
            music.PlayMusic("The Valves")
            CoreHost.WaitFor(Function() music.CurrentTrack = "Morning Tide")
            h.Call(Plugin, "ButtonPress", "Next")
            CoreHost.WaitFor(Function() music.CurrentTrack = "Night Ferry")
            h.Call(Plugin, "ButtonPress", "Previous")
            CoreHost.WaitFor(Function() music.CurrentTrack = "Morning Tide")
            h.Call(Plugin, "ButtonPress", "Pause")
            ' 3 is the plug-in's paused state and 1 playing, per its own enum rather than the
            ' player's.
            CoreHost.WaitFor(Function() CInt(music.PlayerState) = 3)
            h.Call(Plugin, "ButtonPress", "Resume")
            CoreHost.WaitFor(Function() CInt(music.PlayerState) = 1)
            h.Call(Plugin, "ButtonPress", "Mute")
            CoreHost.WaitFor(Function() music.PlayerMute)
            h.Call(Plugin, "ButtonPress", "Volume +")
            ' Volume and mute come back through the music API, while repeat and shuffle are
            ' checked in the ini below, showing the button saved them.
            CoreHost.WaitFor(Function() music.Volume = 60)
            h.Call(Plugin, "ButtonPress", "Repeat All")
            CoreHost.WaitFor(Function() Setting("gRepeatMode") = "2")
            h.Call(Plugin, "ButtonPress", "Order")
            CoreHost.WaitFor(Function() Setting("gShuffle") = "2")
            h.Call(Plugin, "ButtonPress", "Raise Rating")
            ' No WaitFor here: the rating change is expected to be visible as soon as ButtonPress
            ' returns, going to 80 after a raise and back to 60 after a lower.
            Assert.Equal(80, music.CTRating)
            h.Call(Plugin, "ButtonPress", "Lower Rating")
            Assert.Equal(60, music.CTRating)
            h.Call(Plugin, "ButtonPress", "Stop")
            CoreHost.WaitFor(Function() CInt(music.PlayerState) = 2)
        End Using
    End Sub

    <Fact>
    Public Sub VolumeAndVoiceCommandsComeThroughSetIOEx()
        Using h As CoreHost = Start()
            Dim music As Object = Api(h)
            ' A SetIOEx call for "Q"/"2" whose numeric arguments are expected to make the volume
            ' 45.
            h.Call(Plugin, "SetIOEx", Nothing, "Q", "2", 19, 245, 0, 0, "", "")
            CoreHost.WaitFor(Function() music.Volume = 45)
            ' The eighth argument carries the spoken command text, which the plug-in parses into
            ' an album request.
            h.Call(Plugin, "SetIOEx", Nothing, "Q", "1", 13, 0, 0, 0, "Play Album Quiet Hours", "")
            CoreHost.WaitFor(Function() music.CurrentAlbum = "Quiet Hours" AndAlso CInt(music.PlayerState) = 1)
            ' Each song change names the track that now plays.
            CoreHost.WaitFor(Function() h.Logged("SongChanged: "))
            h.Call(Plugin, "SetIOEx", Nothing, "Q", "1", 13, 0, 0, 0, "Play Playlist Road Trip", "")
            ' Waits until the playlist has reached its Harbour Lights track, logged together with
            ' the playlist name.
            CoreHost.WaitFor(Function() h.Logged(", Harbour Lights, Road Trip, "))
            ' Every SongChanged line so far must name Quiet Hours or Harbour Lights, so a song
            ' change for any track outside the two requests fails the test.
            Assert.All(h.Log.ToList.Where(Function(l) l.Contains("SongChanged: ")), Sub(l) Assert.Matches(", (Quiet Hours|Harbour Lights), ", l))
            h.Call(Plugin, "SetIOEx", Nothing, "Q", "1", 13, 0, 0, 0, "Player Stop", "")
            CoreHost.WaitFor(Function() CInt(music.PlayerState) = 2)
        End Using
    End Sub

    <Fact>
    Public Sub AnnouncementsPauseOnlyMusicThatIsPlaying()
        Using h As CoreHost = Start()
            Dim music As Object = Api(h)
            music.PlayMusic("Anna Berg")
            CoreHost.WaitFor(Function() CInt(music.PlayerState) = 1)
            ' Raising event 8 with True is expected to pause music that is playing, and raising it
            ' with False to resume it.
            h.Core.RaiseHSEvent(8, True)
            CoreHost.WaitFor(Function() CInt(music.PlayerState) = 3)
            h.Core.RaiseHSEvent(8, False)
            CoreHost.WaitFor(Function() CInt(music.PlayerState) = 1)

            ' Second half: with the player stopped, the same pair of raises must not start it.
            music.StopPlay()
            CoreHost.WaitFor(Function() CInt(music.PlayerState) = 2)
            h.Core.RaiseHSEvent(8, True)
            h.Core.RaiseHSEvent(8, False)
            ' Nothing can be waited for when the state must stay unchanged, so the test gives the
            ' plug-in half a second to react wrongly before checking.
            Threading.Thread.Sleep(500)
            Assert.Equal(2, CInt(music.PlayerState))
        End Using
    End Sub

    <Fact>
    Public Sub TriggersFireCoreEventsAndConditionsReadThePlayer()
        Using h As CoreHost = Start()
            ' The new core event fires when the plug-in raises the Player Start Playing trigger.
            h.Core.hs.NewEventEx("Music started").trigger = Trigger & "Player Start Playing"
            ' Only the third argument is set, naming the Road Trip playlist.
            Api(h).PlayMusic("", "", "Road Trip")
            CoreHost.WaitFor(Function() h.Logged("Event Trigger Music started"))
            CoreHost.WaitFor(Function() h.Logged(", Road Trip, 0"))
            ' A condition string is the plug-in name, "Status" and the state, separated by Chr(2);
            ' only the state matching the player is true.
            Assert.True(CBool(h.Call(Plugin, "ConditionCheck", "Media Player" & Chr(2) & "Status" & Chr(2) & "Playing")))
            Assert.False(CBool(h.Call(Plugin, "ConditionCheck", "Media Player" & Chr(2) & "Status" & Chr(2) & "Stopped")))
        End Using
    End Sub

    <Fact>
    Public Sub EventActionsSetThePlayerAndAreChecked()
        Using h As CoreHost = Start()
            Dim music As Object = Api(h)
            ' Thirteen Chr(2)-separated fields: plug-in, action name, then the action's values,
            ' with "30" as the volume, shuffle and repeat modes, and Anna Berg as an artist
            ' choice.
            Dim action As String = String.Join(Chr(2), {"Media Player", "Media Player Action", "No Action", "30", "Shuffled", "Repeat All", "", "No Action", "Anna Berg", "No Action", "No Action", "No Action", ""})
            Assert.Equal("", h.Call(Plugin, "ValidateActionUI", action))
            ' The separators on both sides make the replacement hit only the whole volume field,
            ' giving 150, which validation rejects with the value in its message.
            Assert.Equal("Invalid Volume Setting: 150", h.Call(Plugin, "ValidateActionUI", action.Replace(Chr(2) & "30" & Chr(2), Chr(2) & "150" & Chr(2))))
            h.Call(Plugin, "TriggerAction", action)
            ' Shuffled is read back as Shuffle 1 and Repeat All as Repeat 2, the same 2 the Repeat
            ' All button stores as gRepeatMode.
            CoreHost.WaitFor(Function() music.Volume = 30 AndAlso music.Shuffle = 1 AndAlso CInt(music.Repeat) = 2)
            CoreHost.WaitFor(Function() music.CurrentArtist = "Anna Berg")
            Dim contains As String = String.Join(Chr(2), {"Media Player", "Media Player Action", "No Action", "30", "", "", "", "No Action", "No Action", "No Action", "Road Trip", "No Action", "River"})
            ' Replaces the "No Action" just before the last field, so the action names Slow River
            ' as its track and River as its track-contains value at once, which validation
            ' refuses.
            Assert.Equal("You cannot specify a track and a track contains value.  Please choose only one.", h.Call(Plugin, "ValidateActionUI", contains.Replace(Chr(2) & "No Action" & Chr(2) & "River", Chr(2) & "Slow River" & Chr(2) & "River")))
            ' With only the contains value "River", the action is expected to pick Slow River.
            h.Call(Plugin, "TriggerAction", contains)
            CoreHost.WaitFor(Function() music.CurrentTrack = "Slow River")
        End Using
    End Sub

    <Fact>
    Public Sub TheTimerKeepsTheStatusDevicesCurrentAndALibraryChangeReloads()
        ' The library is copied into the writable program folder so the test can edit it while the
        ' plug-in watches it; True overwrites a copy left by an earlier run.
        Dim library As String = IO.Path.Combine(CoreHost.Dir, "library.txt")
        IO.File.Copy(IO.Path.Combine(CoreHost.Dir, "../../../data/mediaplayer/mediaplayer library.txt"), library, True)
        Using h As CoreHost = Start(library)
            Dim music As Object = Api(h)
            music.PlayMusic("Anna Berg")
            ' Device 1's string is refreshed by the plug-in's timer with the current track in HTML
            ' bold.
            CoreHost.WaitFor(Function() h.Devices("Media Player").First(Function(d) d.dc = "1").dev_string.Contains("Playing <b>Slow River</b>"))
            Dim lines As List(Of String) = IO.File.ReadAllLines(library).ToList
            ' Inserted at index 1, just after the header line, so its tab-separated values fall
            ' under the header's columns.
            lines.Insert(1, "Harbour Bells" & vbTab & "Anna Berg" & vbTab & "Anna Berg" & vbTab & "Quiet Hours")
            IO.File.WriteAllLines(library, lines)
            CoreHost.WaitFor(Function() h.Logged("A change to the main library has been detected, re-loading..."))
            ' Library queries return the new track only after the reload has run.
            CoreHost.WaitFor(Function() CType(music.LibGetTracks("Anna Berg", "", ""), String()).Contains("Harbour Bells"))
        End Using
    End Sub

    <Fact>
    Public Sub TheConfigurationPageSavesTheVoicePrefixesAndRebuildsTheEvents()
        Using h As CoreHost = Start()
            Dim c As New PageClient
            Assert.Contains("artistvr", c.Get("/Media_Player_config"))
            ' Post goes to the URL of the last Get, the config page; "+" decodes to a space, so
            ' the saved prefix is "Put on Artist".
            Assert.Contains("Configuration Saved", c.Post("artistvr=Put+on+Artist&button=Save"))
            Assert.Equal("Put on Artist", Setting("artistvr"))
            ' Saving rebuilds the voice event, whose voice command then begins with the new
            ' prefix.
            CoreHost.WaitFor(Function() h.Core.hs.GetEventEx("Media Player Artist VR").vcmd.StartsWith("Put on Artist"))
        End Using
    End Sub

    <Fact>
    Public Sub TheMusicApiBrowsesPlaysAndEditsPlaylists()
        Using h As CoreHost = Start()
            Dim music As Object = Api(h)
            ' Artists come back in alphabetical order; an empty filter returns all of them.
            Assert.Equal({"Anna Berg", "The Valves", "Various"}, CType(music.LibGetArtists("", ""), String()))
            Assert.Equal({"Quiet Hours"}, CType(music.LibGetAlbums("Anna Berg", ""), String()))
            ' Only the third filter is set, and the two Jazz tracks come back in library order.
            Assert.Equal({"Slow River", "Blue Hour"}, CType(music.LibGetTracks("", "", "Jazz"), String()))
            Assert.Contains("Road Trip", CType(music.LibGetPlaylists(), String()))

            music.PlayMusicEx(4, "Blue Hour", "Quiet Hours", "", "", "")
            CoreHost.WaitFor(Function() music.CurrentTrack = "Blue Hour")
            music.PlayMusic("", "", "", "Rock")
            CoreHost.WaitFor(Function() music.CurrentTrack = "Morning Tide")
            music.AddTrackToCurrentPlaylist("Anna Berg", "", "Slow River")
            ' AddTrackToCurrentPlaylist appends after the two Rock tracks already queued.
            Assert.Equal({"Morning Tide", "Night Ferry", "Slow River"}, CType(music.GetCurrentPlaylistTracks(), String()))
            ' SkipToTrack takes a 1-based position or a name: 3 is Slow River, 2 Night Ferry, and
            ' "Morning Tide" goes back to the first entry.
            music.SkipToTrack(3)
            CoreHost.WaitFor(Function() music.CurrentTrack = "Slow River")
            music.SkipToTrack(2)
            CoreHost.WaitFor(Function() music.CurrentTrack = "Night Ferry")
            music.SkipToTrack("Morning Tide")
            CoreHost.WaitFor(Function() music.CurrentTrack = "Morning Tide")
            Assert.Equal(1999, music.CTYear)
            ' Track length in minutes and seconds, two digits each.
            Assert.Equal("04:01", music.CTTime)
            music.PlayMusicEx(12, "", "", "", "", "", False, False, "http://127.0.0.1/radio.mp3")
            ' For a stream URL the current track is the file name without its extension, "radio".
            CoreHost.WaitFor(Function() music.CurrentTrack = "radio")
            music.ClearCurrentPlaylist()
            ' A cleared playlist comes back as one empty string, not as an empty array.
            Assert.Equal({""}, CType(music.GetCurrentPlaylistTracks(), String()))
            music.AddTrackToCurrentPlaylist("Anna Berg", "", "Slow River")
            music.Play()
            CoreHost.WaitFor(Function() music.CurrentTrack = "Slow River" AndAlso CInt(music.PlayerState) = 1)

            Assert.Equal("", music.PlayListCreateNew("Mine"))
            ' The track is found despite the lower case and trailing space, so the lookup ignores
            ' case and surrounding spaces.
            Assert.Equal("", music.PlayListAddTrack("Mine", "slow river "))
            Assert.Equal("Unable to find requested track: Nothing", music.PlayListAddTrack("Mine", "Nothing"))
            Assert.Equal({"Slow River"}, CType(music.LibGetPlaylistTracks("Mine"), String()))
            Assert.Equal("", music.PlayListDeleteTrack("Mine", "Slow River"))
            Assert.Equal("", music.PlayListDeletePlaylist("Mine"))
            ' A second delete of the same playlist reports it missing instead of succeeding.
            Assert.Equal("Unable to find playlist Mine", music.PlayListDeletePlaylist("Mine"))
        End Using
    End Sub

    <Fact>
    Public Sub ArtworkComesFromTheSidecarFileOrTheTagsPicture()
        Dim dir As String = IO.Path.Combine(CoreHost.Dir, "music")
        IO.Directory.CreateDirectory(dir)
        ' PNG bytes of a 4 by 4 bitmap, used both as the sidecar file and as the tag's picture.
        Dim picture As New IO.MemoryStream
        Using b As New Drawing.Bitmap(4, 4)
            b.Save(picture, Drawing.Imaging.ImageFormat.Png)
        End Using
        ' The 7 in the name is the WM/WMCollectionID that the library gives the Sidecar track; the
        ' file holds PNG bytes despite its .jpg name.
        IO.File.WriteAllBytes(IO.Path.Combine(dir, "AlbumArt_7_Large.jpg"), picture.ToArray)
        ' One 417-byte block: four fixed bytes and the 413 zero bytes of New Byte(412); the file
        ' written next is three copies, 1251 bytes.
        Dim frame() As Byte = New Byte() {&HFF, &HFB, &H90, &H64}.Concat(New Byte(412) {}).ToArray
        IO.File.WriteAllBytes(IO.Path.Combine(dir, "tagged.mp3"), frame.Concat(frame).Concat(frame).ToArray)
        Using f As TagLib.File = TagLib.File.Create(IO.Path.Combine(dir, "tagged.mp3"))
            f.Tag.Pictures = {New TagLib.Picture(New TagLib.ByteVector(picture.ToArray)) With {.Type = TagLib.PictureType.FrontCover}}
            f.Save()
        End Using
        Dim library As String = IO.Path.Combine(CoreHost.Dir, "art.txt")
        ' Three tracks with their collection ID and file path; bare.mp3 is never written and ID 9
        ' has no sidecar, so Bare has no art at all.
        IO.File.WriteAllLines(library, {"Title" & vbTab & "WM/WMCollectionID" & vbTab & "SourceURL", "Sidecar" & vbTab & "7" & vbTab & dir & "/side.mp3", "Tagged" & vbTab & "8" & vbTab & dir & "/tagged.mp3", "Bare" & vbTab & "9" & vbTab & dir & "/bare.mp3"})
        Using h As CoreHost = Start(library)
            Dim music As Object = Api(h)
            Dim images As String = IO.Path.Combine(CoreHost.Dir, "html/MediaPlayer/images/")
            For Each track As String In {"Sidecar", "Tagged", "Bare"}
                ' Only the eleventh argument is set, naming the track to play.
                music.PlayMusicEx(11, "", "", "", "", "", False, False, "", "", track)
                CoreHost.WaitFor(Function() music.CurrentTrack = track)
                ' The art path is set after the track change, so the test pauses briefly before
                ' reading it.
                Threading.Thread.Sleep(300)
                ' Backslashes are turned into slashes so the path compares equal whichever
                ' separator the plug-in used.
                Dim art As String = CStr(music.CurrentAlbumArtPath).Replace("\", "/")
                If track = "Bare" Then
                    Assert.Equal(images & "noart.jpeg", art)
                Else
                    ' Found art is copied into the images folder under a name beginning CoverMP,
                    ' and that copy must exist.
                    Assert.StartsWith(images & "CoverMP", art)
                    Assert.True(IO.File.Exists(art), art)
                End If
            Next
        End Using
    End Sub

    <Fact>
    Public Sub TheVideoWindowShowsAndHides()
        Using h As CoreHost = Start()
            Dim music As Object = Api(h)
            ' The plug-in runs in the test's process, so its video form is found among this
            ' process's open forms by name and visibility.
            Dim window As Func(Of Boolean) = Function() Windows.Forms.Application.OpenForms.OfType(Of Windows.Forms.Form).Any(Function(f) f.Name = "MPForm" AndAlso f.Visible)
            music.EnableVideo()
            CoreHost.WaitFor(window)
            music.HideVideo()
            CoreHost.WaitFor(Function() Not window())
        End Using
    End Sub
End Class
