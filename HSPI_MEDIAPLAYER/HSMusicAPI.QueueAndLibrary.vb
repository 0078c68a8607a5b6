' Queued commands are run here against the Windows Media Player control held in mpapp, and the
' media library and its voice commands are rebuilt. HandleQueueItem switches on an item's command
' and drives the player or a library or playlist helper. It writes any answer back into the same
' item and then sets its done flag. A library reload also travels as a queued command:
' ReloadLibrary enqueues lib_reload, and the handler runs ReloadLib, which calls LoadTracks, then
' SetPlaylists, then UpdateEvents. gLoading is set while this runs, and the sorted voice lists for
' albums, artists, genres and playlists are rebuilt.
Imports System.Threading
Imports WMPLib

Partial Public Class HSMusicAPI
    Inherits MarshalByRefObject

    'Variable to hold VR counts

    'forms
    'form apps

    Private Sub HandleQueueItem(ByRef mp_item As MPAPPQItem)
        ' The item is passed ByRef and is both request and reply: getters fill result, result_int,
        ' result_dbl, tracks, tracksdesc or mediatype. Unknown commands match no case and fall
        ' through to the done flag at the end.
        Select Case mp_item.command
            Case mp_command_types.set_shuffle_on
                mpapp.settings.setMode("shuffle", True)
                PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)
            Case mp_command_types.set_shuffle_off
                mpapp.settings.setMode("shuffle", False)
                PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)
            Case mp_command_types.set_repeat
                ' Repeat reads the global gRepeatMode, not a value on the item. Any mode other
                ' than repeat_all or repeat_off leaves the loop setting unchanged, but the status
                ' notification below still fires.
                Select Case gRepeatMode
                    Case repeat_modes.repeat_all
                        mpapp.settings.setMode("loop", True)
                    Case repeat_modes.repeat_off
                        mpapp.settings.setMode("loop", False)
                End Select
                PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)
            Case mp_command_types.player_next
                mpapp.Ctlcontrols.next()
                UpdatePlayerStatus()
            Case mp_command_types.player_prev
                mpapp.Ctlcontrols.previous()
                UpdatePlayerStatus()

            Case mp_command_types.start_playlist_at_index
                If Not (mpapp.currentPlaylist Is Nothing) Then
                    Dim index As Integer = mp_item.set_val_int
                    ' Index 0 resumes with play() instead of selecting item 0. For any other
                    ' index, a failing Item lookup or playItem call is swallowed, and the PlayList
                    ' and status updates still run.
                    If index = 0 Then
                        mpapp.Ctlcontrols.play()
                    Else
                        Try
                            mpapp.Ctlcontrols.playItem(mpapp.currentPlaylist.Item(index))
                        Catch ex As Exception

                        End Try
                    End If
                    PlayChangeNotifyCallback(player_status_change.PlayList)
                    UpdatePlayerStatus()
                End If
            Case mp_command_types.get_player_mute
                ' The Boolean mute flag goes into an Integer field, so muted reads back as -1 and
                ' unmuted as 0.
                mp_item.result_int = mpapp.settings.mute

            Case mp_command_types.set_player_mute
                ' Any nonzero value mutes; 0 unmutes.
                mpapp.settings.mute = CBool(mp_item.set_val_int)

            Case mp_command_types.get_current_track
                If Not (mpapp.currentMedia Is Nothing) Then
                    mp_item.result = mpapp.currentMedia.name
                End If

            Case mp_command_types.set_player_position
                ' The position comes from an Integer field, so seeks are whole seconds; a value of
                ' 90 seeks to 1:30.
                mpapp.Ctlcontrols.currentPosition = mp_item.set_val_int

            Case mp_command_types.get_player_position
                mp_item.result_dbl = mpapp.Ctlcontrols.currentPosition

            Case mp_command_types.get_volume
                mp_item.result_int = mpapp.settings.volume

            Case mp_command_types.set_volume
                mpapp.settings.volume = mp_item.set_val_int

            Case mp_command_types.player_state
                ' Player states are reduced to a small code: 1 for playing-like states (including
                ' buffering and transitioning), 2 for stopped, idle, undefined or any unlisted
                ' state, 3 for paused, 4 for scan forward, 5 for scan reverse.
                Select Case mpapp.playState
                    Case WMPLib.WMPPlayState.wmppsStopped, WMPLib.WMPPlayState.wmppsWaiting, WMPLib.WMPPlayState.wmppsMediaEnded, WMPLib.WMPPlayState.wmppsReady, WMPLib.WMPPlayState.wmppsLast
                        mp_item.result_int = 2
                    Case WMPLib.WMPPlayState.wmppsPlaying, WMPLib.WMPPlayState.wmppsBuffering, WMPLib.WMPPlayState.wmppsTransitioning, WMPLib.WMPPlayState.wmppsReconnecting
                        mp_item.result_int = 1
                    Case WMPLib.WMPPlayState.wmppsScanForward
                        mp_item.result_int = 4
                    Case WMPLib.WMPPlayState.wmppsScanReverse
                        mp_item.result_int = 5
                    Case WMPLib.WMPPlayState.wmppsUndefined
                        mp_item.result_int = 2
                    Case WMPLib.WMPPlayState.wmppsPaused
                        mp_item.result_int = 3

                    Case Else
                        mp_item.result_int = 2
                End Select
            Case mp_command_types.player_play
                Try
                    ' Play restarts from the first entry of the current playlist. A missing or
                    ' empty playlist throws, and the exception is swallowed, which also skips
                    ' UpdatePlayerStatus.
                    mpapp.Ctlcontrols.playItem(mpapp.currentPlaylist.Item(0))
                    UpdatePlayerStatus()
                Catch ex As Exception
                End Try
            Case mp_command_types.player_resume
                mpapp.Ctlcontrols.play()
                UpdatePlayerStatus()
            Case mp_command_types.set_url
                ' The player is stopped before the URL is replaced, then told to play the new
                ' source.
                mpapp.Ctlcontrols.stop()
                mpapp.URL = mp_item.url
                mpapp.Ctlcontrols.play()
                UpdatePlayerStatus()
            Case mp_command_types.player_stop
                mpapp.Ctlcontrols.stop()
                UpdatePlayerStatus()
            Case mp_command_types.player_pause
                ' Pause, mute and volume commands change the control directly and do not call
                ' UpdatePlayerStatus or PlayChangeNotifyCallback.
                mpapp.Ctlcontrols.pause()

            Case mp_command_types.player_mute
                mpapp.settings.mute = True

            Case mp_command_types.player_unmute
                mpapp.settings.mute = False

            Case mp_command_types.player_volume_up
                ' Volume moves in steps of 10 with no bounds checking here, so three volume-up
                ' commands from 50 ask for 80.
                mpapp.settings.volume += 10

            Case mp_command_types.player_volume_down
                mpapp.settings.volume -= 10
            Case mp_command_types.lib_get_playlist_tracks
                mp_item.tracks = LibGetPlaylistTracksLocal(mp_item.playlist_name)
            Case mp_command_types.lib_play_playlist_all
                'end the current track, empty the queue play the playlist
                MediaPlayerPlayPlaylist(mp_item.playlist_name, mp_item.track_name, mp_item.TrackContains, mp_item.Faux, True)
                UpdatePlayerStatus()
            ' This differs from lib_play_playlist_all only in the final False argument passed to
            ' MediaPlayerPlayPlaylist.
            Case mp_command_types.lib_play_playlist_one
                MediaPlayerPlayPlaylist(mp_item.playlist_name, mp_item.track_name, mp_item.TrackContains, mp_item.Faux, False)
                UpdatePlayerStatus()

            Case mp_command_types.lib_reload
                ReloadLib()
            Case mp_command_types.playlists_add_playlist
                NewPlayList(mp_item.playlist_name, mp_item.result)
            Case mp_command_types.playlists_delete_playlist
                PlayListDeletePlaylistLocal(mp_item.playlist_name, mp_item.result)

            Case mp_command_types.playlists_add_track
                PlayListAddTrackLocal(mp_item.playlist_name, mp_item.track_name, mp_item.result, mp_item.album)

            Case mp_command_types.playlists_delete_track
                PlayListDeleteTrackLocal(mp_item.playlist_name, mp_item.track_name, mp_item.result, mp_item.album)

            Case mp_command_types.get_current_item_url
                If (Not mpapp.currentMedia Is Nothing) Then
                    mp_item.result = mpapp.currentMedia.sourceURL 'could return null
                End If
            Case mp_command_types.get_current_item_name_mediaplayer
                If Not (mpapp.currentMedia Is Nothing) Then
                    mp_item.result = mpapp.currentMedia.name  'could return null
                End If
            Case mp_command_types.video_enable_fullscreen_visuals
                mpform.Show()
                mpform.WindowState = System.Windows.Forms.FormWindowState.Maximized
            Case mp_command_types.video_hide_video
                mpform.Hide()
            Case mp_command_types.video_enable_visuals
                mpform.Show()
            Case mp_command_types.track_mediatype
                If (Not mpapp.currentMedia Is Nothing) Then
                    mp_item.mediatype = mpapp.currentMedia.getItemInfo("MediaType")
                End If
            Case mp_command_types.track_iteminfo
                If (Not mpapp.currentMedia Is Nothing) Then
                    mp_item.result = mpapp.currentMedia.getItemInfo(mp_item.ItemInfoToGet)
                End If
            Case mp_command_types.set_track_iteminfo
                If (Not mpapp.currentMedia Is Nothing) Then
                    ' The new value comes from the integer field through CStr, so only numeric
                    ' values can be written, for example 5 becomes "5".
                    mpapp.currentMedia.setItemInfo(mp_item.ItemInfoToSet, CStr(mp_item.set_val_int))
                End If
            Case mp_command_types.lib_get_tracks
                mp_item.tracks = LibGetTracksLocal(mp_item.artist, mp_item.album, mp_item.genre)
            Case mp_command_types.lib_get_albums
                mp_item.tracks = LibGetAlbumsLocal(mp_item.artist, mp_item.genre)  'returns a string(list) of all albums
            Case mp_command_types.lib_get_artists
                mp_item.tracks = LibGetArtistsLocal(mp_item.album, mp_item.genre)
            Case mp_command_types.get_currentplaylist_tracks
                mp_item.tracks = GetCurrentPlaylistTracksLocal()
            Case mp_command_types.PlayMusic
                PlayMusicExLocal(mp_item.PlayWhat, mp_item.track_name, mp_item.album, mp_item.artist, _
                                 mp_item.playlist_name, mp_item.genre, mp_item.Faux, mp_item.TrackContains, _
                                 mp_item.url, mp_item.StartWithArtist, mp_item.StartWithTrack)
                UpdatePlayerStatus()
            Case mp_command_types.add_track_to_playlist
                AddTrackToCurrentPlaylistLocal(mp_item.artist, mp_item.album, mp_item.track_name)
            Case mp_command_types.get_currentplaylist
                mp_item.tracksdesc = GetCurrentPlaylistLocal()
            Case mp_command_types.clear_currentplaylist
                ClearCurrentPlaylistLocal()

            Case mp_command_types.track_duration
                If (Not mpapp.currentMedia Is Nothing) Then
                    mp_item.result = mpapp.currentMedia.durationString
                End If
            Case mp_command_types.skip_to_track_name
                SkipToTrackName(mp_item.track_name)
            Case mp_command_types.skip_to_track_num
                SkipToTrackNumber(mp_item.track_number)
        End Select
        ' done is set after every command, including unmatched ones and those whose exceptions
        ' were swallowed.
        mp_item.done = True
    End Sub

    ''' <summary>
    ''' The reload goes through the same queue as player commands, where HandleQueueItem dispatches
    ''' lib_reload to ReloadLib.
    ''' </summary>
    Friend Sub ReloadLibrary()
        'now load the library
        Dim Item As New MPAPPQItem
        Item.command = mp_command_types.lib_reload
        QueueItem(Item)
    End Sub
    Private Sub ReloadLib()
        Try
            util.hs.WriteLog("Media Player", "Loading library in the background, this could take a few minutes...")
            ' gLoading is cleared after the Try block, so a failed load does not leave it set.
            gLoading = True
            LoadTracks()
            ' The library size is published to the shared status only after LoadTracks has
            ' finished.
            util.gstatus.gSize = gLibSize
            UpdateEvents()
            util.hs.WriteLog("Media Player", "Library loading completed.")
        Catch ex As Exception
            util.hs.WriteLog("Media Player", "Error loading library: " & ex.Message)
        End Try
        gLoading = False
    End Sub
    Private Sub LoadTracks()
        ' LoadLib runs first; the loops below read the AllAlbums, AllArtists and AllGenres lists.
        LoadLib()

        'create voice commands pair
        Dim DE As DictionaryEntry
        Dim album, artist, genre As String
        Try
            ' The three voice lists are recreated even when voice commands are disabled, so in
            ' that case they end up empty.
            AllAlbumsVR = New SortedList
            AllArtistsVR = New SortedList
            AllGenresVR = New SortedList

            If gEnableVRCommands Then 'build collections
                Dim VRSubCount As Integer = 2
                ' Each category string numbers "*Play All*" as 1 and the names from 2 onward, with
                ' Chr(2) between name and number and Chr(1) after each pair. Albums A and B give
                ' "*Play All*",2,1 then "A",2,2 then "B",2,3 in that layout.
                Dim sObs As String = "*Play All*" & Chr(2) & 1 & Chr(1)

                For Each DE In AllAlbums
                    album = CStr(DE.Value)
                    sObs &= album & Chr(2) & VRSubCount & Chr(1)
                    Try
                        ' The duplicate test checks the raw name, but the key stored is
                        ' RemoveNonAlpha of it. Two names that reduce to the same key make Add
                        ' throw; that is logged as a warning and the first entry is kept.
                        If AllAlbumsVR.ContainsKey(album) <> True Then
                            AllAlbumsVR.Add(RemoveNonAlpha(album), album)
                        End If
                    Catch ex As Exception
                        util.hs.WriteLog("Media Player", "Warning, could not add voice command for album " & album & ":" & ex.Message)
                    End Try
                    VRSubCount += 1
                    ' Every entry sleeps 10 ms and pumps the message loop. A library with 1000
                    ' albums spends at least 10 seconds sleeping in this loop alone.
                    Thread.Sleep(10)
                    Application.DoEvents()
                Next
                ' The numbering and the accumulated string restart for the artist pass, and again
                ' for genres below.
                VRSubCount = 2
                sObs = "*Play All*" & Chr(2) & 1 & Chr(1)
                For Each DE In AllArtists
                    artist = CStr(DE.Value)
                    sObs &= artist & Chr(2) & VRSubCount & Chr(1)
                    Try
                        If AllArtistsVR.ContainsKey(artist) <> True Then
                            AllArtistsVR.Add(RemoveNonAlpha(artist), artist)
                        End If
                    Catch ex As Exception
                        util.hs.WriteLog("Media Player", "Warning, could not add voice command for artist " & artist & ":" & ex.Message)
                    End Try
                    VRSubCount += 1
                    Thread.Sleep(10)
                    Application.DoEvents()
                Next
                VRSubCount = 2
                sObs = "*Play All*" & Chr(2) & 1 & Chr(1)
                For Each DE In AllGenres
                    genre = CStr(DE.Value)
                    sObs &= genre & Chr(2) & VRSubCount & Chr(1)
                    Try
                        If AllGenresVR.ContainsKey(genre) <> True Then
                            AllGenresVR.Add(RemoveNonAlpha(genre), genre)
                        End If
                    Catch ex As Exception
                        util.hs.WriteLog("Media Player", "Warning, could not add voice command for genre " & genre & ":" & ex.Message)
                    End Try
                    VRSubCount += 1
                    Thread.Sleep(10)
                    Application.DoEvents()
                Next

            End If

        Catch ex As Exception
            ' Errors here are logged only when gIOEnabled is set, and SetPlaylists still runs
            ' afterwards.
            If gIOEnabled Then util.hs.WriteLog("Media Player", "Error building collections, " & ex.Message)
        End Try
        SetPlaylists()
    End Sub
    Private Sub SetPlaylists()
        Dim DE As DictionaryEntry
        'create playlist voice commands pair
        Dim VRSubCount As Integer
        Dim sObs As String = ""
        Dim playlist As String
        Try
            AllPlaylistsVR = New SortedList

            ' Playlists are numbered from 1, with no "*Play All*" entry. Unlike the other
            ' categories, this list is built whether or not voice commands are enabled.
            VRSubCount = 1
            For Each DE In AllPlaylists
                playlist = CStr(DE.Value)
                sObs &= playlist & Chr(2) & VRSubCount & Chr(1)
                ' As with albums, the raw name is checked while RemoveNonAlpha of it is stored. A
                ' clash on the reduced key is caught and logged as a possible duplicate.
                If AllPlaylistsVR.ContainsKey(playlist) <> True Then
                    Try
                        AllPlaylistsVR.Add(RemoveNonAlpha(playlist), playlist)
                    Catch ex As Exception
                        util.hs.WriteLog("Media Player", "Warning, could not add voice command for playlist " & playlist & ", might be a duplicate.")
                    End Try
                End If
                VRSubCount += 1
                Thread.Sleep(10)
                Application.DoEvents()
            Next
        Catch ex As Exception
            util.hs.WriteLog("Media Player", "Error building playlists collection, " & ex.Message)
        End Try
        ' Events and devices are saved once the playlist pass finishes, whether or not it raised
        ' an error.
        util.hs.SaveEventsDevices()
        util.hs.WriteLog("Media Player", "Finished loading Playlists")
    End Sub
    Friend Sub UpdateEvents()

        Try
            ' The control event is looked up by name, so renaming it breaks both the delete and
            ' the reuse paths.
            Dim evg As Object = util.hs.GetEventEx("Media Player Controls VR")
            If gEnableVRCommands = False Then
                'remove events
                If evg IsNot Nothing Then util.hs.DeleteEvent("Media Player Controls VR")
            Else 'let's build the complete control voice command event
                ' An existing event is reused and updated in place, so repeated calls keep one
                ' event.
                If evg Is Nothing Then evg = util.hs.NewEventEx("Media Player Controls VR")
                evg.vcmd = playercontrolsvr & "(Play|Stop|Next|Previous|Restart|Pause|Resume|Shuffle|Order|In Order|Sorted|Repeat One|Repeat All|Repeat Off|Mute|UnMute|Volume Up|Volume Down)"
                ' Bits 8, 64 and 16384 are set and bit 32 is cleared, leaving every other bit in
                ' misc as it was.
                evg.misc = (evg.misc Or 8 Or 64 Or 16384) And Not 32
                evg.misc2 = evg.misc2 Or 1
                evg.ev_abs_time = 7
                evg.group = "Media Player"
                ' Actions are cleared before one is added, so calling UpdateEvents repeatedly does
                ' not pile up duplicate actions.
                util.hs.ClearActions(evg.evref)
                Dim devref As Integer
                Try
                    ' If the status device is not found, devref stays 0 and the action below is
                    ' still added with that reference.
                    devref = util.hs.GetDeviceEx("Media Player Status").ref
                Catch ex As Exception
                    util.hs.WriteLog("Media Player", "Error, unable to find Controls device to set voice commands")
                End Try
                Dim result As String = util.hs.AddAction(evg.evref, 1, devref, 13)
            End If
            ' The per-category voice commands are refreshed whether voice commands are enabled or
            ' not, after the control event has been added or removed.
            UpdateVR("Album")
            UpdateVR("Artist")
            UpdateVR("Genre")
            UpdateVR("Playlist")
            util.hs.SaveEventsDevices()
        Catch ex As Exception
            util.hs.WriteLog("Media Player", "Error in UpdateEvents: " & ex.Message)

        End Try
    End Sub

End Class
