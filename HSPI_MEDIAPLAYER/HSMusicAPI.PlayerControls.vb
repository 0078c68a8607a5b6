Option Strict Off
Option Explicit On

Imports AxWMPLib
Partial Public Class HSMusicAPI
    Inherits MarshalByRefObject

#Disable Warning BC42301 ' XML comment block must immediately precede the language element to which it applies.
    ''' <param name="value">True to Mute, False to Unmute</param>
#Enable Warning BC42301 ' XML comment block must immediately precede the language element to which it applies.
    Public Property PlayerMute() As Boolean
        Get
            Return gPlayerMute
        End Get

        Set(ByVal value As Boolean)
            ' The request is queued without waiting for it to run. gPlayerMute is not changed
            ' here, so the getter keeps returning whatever was last stored elsewhere. Failures to
            ' queue are ignored.
            Try

                Dim qi As New MPAPPQItem
                qi.command = mp_command_types.set_player_mute
                ' Under Option Strict Off the Boolean converts to an Integer, so True is sent as
                ' -1 and False as 0.
                qi.set_val_int = value
                Me.QueueItem(qi)

            Catch ex As Exception
            End Try
        End Set
    End Property
    Public Sub Mute()
        Try
            Try
                Dim qi As New MPAPPQItem
                qi.command = mp_command_types.set_player_mute
                ' True is sent as -1, the same value PlayerMute sends for muting.
                qi.set_val_int = True
                Me.QueueItem(qi)
            Catch ex As Exception
            End Try
        Catch ex As Exception
            hs.WriteLog("Media Player", "Error in Mute, " & ex.Message)
        End Try

    End Sub

    Public Sub UnMute()
        Try
            PlayerControl(player_control_values.player_unmute)
        Catch ex As Exception

        End Try
    End Sub

    Sub ShuffleToggle()
        ' Cycles between 1 and 2 only, and any other starting value is brought back into range: 0
        ' becomes 1, 3 becomes 1 and -5 becomes 2. Only the field changes; unlike the Shuffle
        ' setter, nothing is saved or queued.
        gShuffle = gShuffle + 1
        If gShuffle > 2 Then gShuffle = 1
        If gShuffle < 1 Then gShuffle = 2
    End Sub

    Public Property Shuffle() As Integer
        Get
            Shuffle = gShuffle
        End Get
        Set(ByVal Value As Integer)
            gShuffle = Value
            ' The setting is saved before the player is told, so it is written even if queueing
            ' fails.
            hs.SaveINISetting("Settings", "gShuffle", gShuffle.ToString(), "mediaplayer.ini")
            ' Only 1 turns shuffle on. The values 2 and 3, and any other value, all send shuffle
            ' off, even though ShuffleStatus reports 3 as "Sorted".
            If gShuffle = 1 Then
                Dim qi As New MPAPPQItem
                qi.command = mp_command_types.set_shuffle_on
                QueueAndWaitForMPQueue(qi)
            Else
                Dim qi As New MPAPPQItem
                qi.command = mp_command_types.set_shuffle_off
                QueueAndWaitForMPQueue(qi)
            End If
        End Set
    End Property

    Public ReadOnly Property ShuffleStatus() As String
        Get
            Select Case gShuffle
                Case 1
                    ShuffleStatus = "Shuffled"
                Case 2
                    ShuffleStatus = "Ordered"
                Case 3
                    ShuffleStatus = "Sorted"
                Case Else
                    ShuffleStatus = "Unknown"
            End Select
        End Get
    End Property

    Public Property Repeat() As repeat_modes
        Get
            Repeat = gRepeatMode
        End Get
        Set(ByVal Value As repeat_modes)
            ' The queued item carries only the command, not the mode, so the new mode is stored in
            ' gRepeatMode before the item is queued.
            gRepeatMode = Value
            Dim qi As New MPAPPQItem
            qi.command = mp_command_types.set_repeat
            QueueAndWaitForMPQueue(qi)
        End Set
    End Property

    Public ReadOnly Property RepeatStatus() As String
        Get
            Select Case gRepeatMode
                Case repeat_modes.repeat_all
                    RepeatStatus = "All Repeat"
                Case repeat_modes.repeat_off
                    RepeatStatus = "No Repeat"
                Case repeat_modes.repeat_one
                    RepeatStatus = "Repeat One"
                Case Else
                    RepeatStatus = "Unknown"
            End Select
        End Get
    End Property
    Public Sub Play()
        PlayerControl(player_control_values.player_play)
    End Sub
    Public Sub Pause()

        Try
            PlayerControl(player_control_values.player_pause)
        Catch ex As Exception

        End Try


    End Sub
    Public Sub PlayIfPaused()
        ' Unpause is sent only when the player reports paused; in any other state nothing is
        ' queued.
        If PlayerState() = player_state_values.paused Then
            PlayerControl(player_control_values.player_unpause)
        End If
    End Sub

    Public Sub ResumeFromPause()
        PlayerControl(player_control_values.player_unpause)
    End Sub

    Public Sub PauseIfPlaying()
        ' Pauses in any state other than paused or stopped. And does not short-circuit, so
        ' PlayerState is always called twice.
        If Not PlayerState() = player_state_values.paused And Not PlayerState() = player_state_values.stopped Then
            PlayerControl(player_control_values.player_pause)
        End If
    End Sub
    Public Sub StopPlay()
        PlayerControl(player_control_values.player_stop)
    End Sub
    Public Sub TrackNext()
        PlayerControl(player_control_values.player_next)
    End Sub
    Public Sub TrackPrev()
        PlayerControl(player_control_values.player_prev)
    End Sub
    Public Sub EnableVideo()
        PlayerControl(player_control_values.player_enable_visuals)
    End Sub
    Public Sub HideVideo()
        PlayerControl(player_control_values.player_hide_video)
    End Sub
    Public Sub EnableFullscreenVisuals()
        PlayerControl(player_control_values.player_enable_fullscreen_visuals)
    End Sub
    Public Sub DisableFullscreenVisuals()
        PlayerControl(player_control_values.player_disable_fullscreen_visuals)
    End Sub
    Public Property Volume() As Integer
        Get
            Dim qi As New MPAPPQItem
            qi.command = mp_command_types.get_volume
            QueueAndWaitForMPQueue(qi)
            Return qi.result_int
        End Get
        Set(ByVal Value As Integer)

            ' Values outside 0–100 are dropped without queueing anything or updating the device.
            If Value >= 0 And Value <= 100 Then
                Dim qi As New MPAPPQItem
                qi.command = mp_command_types.set_volume
                qi.set_val_int = Value
                Me.QueueItem(qi)
                Try
                    ' Failures in the device lookup or update are swallowed; the volume request
                    ' has already been queued above either way.
                    Dim dv = util.GetOurDevice(util.gBaseCode, "2")
                    If Not dv Is Nothing Then
                        Dim vval As Integer = Value
                        ' Rounds to the nearest multiple of 5 before offsetting into the device's
                        ' value range. For example, 47 becomes 9.4, then 9, then 45, then 245, and
                        ' 100 becomes 300. An integer divided by 5 never ends in .5, so the
                        ' midpoint rule of Math.Round never comes into play.
                        vval = CInt(Math.Round(vval / 5, 0))
                        vval = vval * 5
                        vval = vval + 200
                        Dim cval As Integer = hs.DeviceValue(dv.hc & dv.dc)
                        ' The device value is written only when it differs, so repeated sets to
                        ' the same rounded level leave the device untouched.
                        If vval <> cval Then
                            hs.SetDeviceValue(dv.hc & dv.dc, vval)
                        End If
                    End If
                Catch ex As Exception

                End Try

            End If

        End Set
    End Property
    Sub VolumeUp()
        Try
            ' The same item is reused: its result is read, then its command and value are
            ' overwritten for the set. Each step is 10, clamped at 100, so 95 becomes 100. Unlike
            ' the Volume setter, this does not update the device value.
            Dim qi As New MPAPPQItem
            qi.command = mp_command_types.get_volume
            QueueAndWaitForMPQueue(qi)
            Dim iVol As Integer = qi.result_int
            iVol = iVol + 10
            If iVol > 100 Then iVol = 100
            qi.command = mp_command_types.set_volume
            qi.set_val_int = iVol
            QueueAndWaitForMPQueue(qi)
        Catch ex As Exception

        End Try

    End Sub
    Sub VolumeDown()
        Try
            ' Works like VolumeUp in the other direction, clamped at 0, so 5 becomes 0.
            Dim qi As New MPAPPQItem
            qi.command = mp_command_types.get_volume
            QueueAndWaitForMPQueue(qi)
            Dim iVol As Integer = qi.result_int
            iVol = iVol - 10
            If iVol < 0 Then iVol = 0
            qi.command = mp_command_types.set_volume
            qi.set_val_int = iVol
            QueueAndWaitForMPQueue(qi)
        Catch ex As Exception

        End Try

    End Sub
    Sub PlayMusic(ByVal Artist As String, Optional ByVal Album As String = "", Optional ByVal PlayList As String = "", Optional ByVal Genre As String = "", Optional ByVal Track As String = "", Optional ByVal URL As String = "", Optional ByVal StartWithArtist As String = "", Optional ByVal StartWithTrack As String = "")
        ' Only these five arguments are normalised from Nothing; URL and the StartWith arguments
        ' are passed on as given.
        If Artist Is Nothing Then Artist = ""
        If Album Is Nothing Then Album = ""
        If PlayList Is Nothing Then PlayList = ""
        If Genre Is Nothing Then Genre = ""
        If Track Is Nothing Then Track = ""
        Try

            ' A valid Track decides the branch first. With a track, a playlist takes precedence
            ' over artist and album, and Genre is ignored. Without one, the order is playlist,
            ' album with artist, album, artist, genre, URL, then all tracks.
            If util.Valid(Track) Then ' track or playlist specified first
                If util.Valid(PlayList) Then
                    PlayMusicEx(player_selections.Playlist_Track, Track, "", "", PlayList, "", False, False, , StartWithArtist, StartWithTrack)
                Else
                    If util.Valid(Artist) And util.Valid(Album) Then
                        'specific song by artist and album (all three valid)
                        PlayMusicEx(player_selections.Artist_Album_Track, Track, Album, Artist, "", "", False, False, , StartWithArtist, StartWithTrack)
                    ElseIf util.Valid(Artist) Then
                        ' specific song by artist (artist valid)
                        PlayMusicEx(player_selections.Artist_Track, Track, "", Artist, "", "", False, False, , StartWithArtist, StartWithTrack)
                    ElseIf util.Valid(Album) Then
                        ' specific song on album (album valid)
                        PlayMusicEx(player_selections.Album_Track, Track, Album, "", "", "", False, False, , StartWithArtist, StartWithTrack)
                    Else
                        ' specific song only
                        PlayMusicEx(player_selections.Track, Track, "", "", "", "", False, False, , , )
                    End If
                End If
            Else
                If util.Valid(PlayList) Then
                    'playlist
                    PlayMusicEx(player_selections.Playlist, "", "", "", PlayList, "", False, False, , StartWithArtist, StartWithTrack)
                ElseIf util.Valid(Album) And util.Valid(Artist) Then
                    'specific Album by artist 
                    PlayMusicEx(player_selections.Artist_Album, "", Album, Artist, "", "", False, False, , StartWithArtist, StartWithTrack)
                ElseIf util.Valid(Album) Then
                    'specific Album only
                    PlayMusicEx(player_selections.Album, "", Album, "", "", "", False, False, , StartWithArtist, StartWithTrack)
                ElseIf util.Valid(Artist) Then
                    'specific artist albums
                    PlayMusicEx(player_selections.Artist, "", "", Artist, "", "", False, False, , StartWithArtist, StartWithTrack)
                ElseIf util.Valid(Genre) Then
                    'specific Genre
                    PlayMusicEx(player_selections.Genre, "", "", "", "", Genre, False, False, , StartWithArtist, StartWithTrack)
                ElseIf util.Valid(URL) Then
                    'specific URL
                    PlayMusicEx(player_selections.URL, "", "", "", "", "", False, False, URL, , )
                Else
                    PlayMusicEx(player_selections.All_Tracks, "", "", "", "", "", False, False, , StartWithArtist, StartWithTrack)
                End If
            End If

        Catch ex As Exception
            ' MsgBox blocks until it is dismissed, so an exception here holds the calling thread
            ' before the error is logged.
            MsgBox("PlayMusic Exception:" & ex.Message & ", " & ex.StackTrace, vbOKOnly + vbCritical, "Error")
            hs.WriteLog("Media Player Error", "PlayMusic experienced an exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the current play list
    ''' </summary>
    ''' <returns>An array of track_desc structures containing the track descriptions</returns>
    Public Function GetCurrentPlaylist() As track_desc()
        Dim qi As New MPAPPQItem
        qi.command = mp_command_types.get_currentplaylist
        QueueAndWaitForMPQueue(qi)
        Return qi.tracksdesc
    End Function

    ''' <param name="artist">This can be artist name or "*" for all</param>
    ''' <param name="album">This can be album name or "*" for all</param>
    ''' <param name="genre">"" for no genre, otherwise a specific genre or all genres.</param>
    ''' <returns>An array of strings containing track names.</returns>
    Public Function LibGetTracks(ByVal artist As String, ByVal album As String, ByVal genre As String) As String()
        Dim qi As New MPAPPQItem
        qi.artist = artist
        qi.album = album
        qi.genre = genre
        qi.command = mp_command_types.lib_get_tracks
        QueueAndWaitForMPQueue(qi)
        Return qi.tracks
    End Function
    ''' <param name="artist">This can be artist name or "*" for all</param>
    ''' <param name="genre">"" for no genre, otherwise a specific genre or all genres.</param>
    ''' <returns>An array of strings containing album names.</returns>
    Public Function LibGetAlbums(ByVal artist As String, ByVal genre As String) As String()
        Dim qi As New MPAPPQItem
        qi.artist = artist
        qi.genre = genre
        qi.command = mp_command_types.lib_get_albums
        QueueAndWaitForMPQueue(qi)
        Return qi.tracks
    End Function
    ''' <param name="album">This can be album name or "*" for all</param>
    ''' <param name="genre">"" for no genre, otherwise a specific genre or all genres.</param>
    ''' <returns>An array of strings containing artist</returns>
    Public Function LibGetArtists(ByVal album As String, ByVal genre As String) As String()
        Dim qi As New MPAPPQItem
        qi.album = album
        qi.genre = genre
        qi.command = mp_command_types.lib_get_artists
        QueueAndWaitForMPQueue(qi)
        Return qi.tracks
    End Function
    ''' <param name="playlist_name"> Playlist name.</param>
    ''' <returns>An array of strings containing track names.</returns>
    Public Function LibGetPlaylistTracks(ByVal playlist_name As String) As String()
        Dim qi As New MPAPPQItem
        qi.command = mp_command_types.lib_get_playlist_tracks
        qi.playlist_name = playlist_name
        QueueAndWaitForMPQueue(qi)
        Return qi.tracks
    End Function
    ''' <returns>A list of all playlists known to the media player</returns>
    Public Function LibGetPlaylists() As String()
        Dim k As DictionaryEntry
        Dim i As Integer
        Dim pl(0) As String
        pl(0) = ""
        ' If AllPlaylists is Nothing, the exception comes from Count before ReDim runs. The
        ' failure is logged and the single-element array holding "" is returned.
        Try
            i = 0
            ' ReDim takes an upper bound, so Count - 1 gives exactly Count elements; three
            ' playlists give three entries. Entries follow the SortedList's
            ' key order but hold its values.
            ReDim pl(AllPlaylists.Count - 1)
            For Each k In AllPlaylists
                pl(i) = CStr(k.Value)
                i = i + 1
            Next
        Catch ex As Exception
            hs.WriteLog("Media Player Error", "LibGetPlaylists exception: " & ex.Message)
        End Try
        Return pl
    End Function
    Public Function LibGetGenres() As String()
        Dim k As DictionaryEntry
        Dim i As Integer
        Dim pl(0) As String
        ' Uses the same Count - 1 upper bound as LibGetPlaylists, giving one element per genre.
        ' There is no Try here, so a Nothing AllGenres throws to the caller.
        ReDim pl(AllGenres.Count - 1)
        For Each k In AllGenres
            pl(i) = CStr(k.Value)
            i = i + 1
        Next
        Return pl
    End Function

    ''' <summary>
    ''' Skips immediately to the track, doesn't wait until the end of the current track
    ''' </summary>
    ''' <param name="track_num">First track is 0</param>
    ''' <returns>None</returns>
    Public Sub SkipToTrack(ByVal track_num As Integer)
        Dim qi As New MPAPPQItem
        qi.track_number = track_num
        qi.command = mp_command_types.skip_to_track_num
        QueueAndWaitForMPQueue(qi)
    End Sub
    ''' <summary>
    ''' Skips immediately to the track, doesn't wait until the end of the current track
    ''' </summary>
    ''' <param name="track_name">The name of the track</param>
    Public Sub SkipToTrack(ByVal track_name As String)
        Dim qi As New MPAPPQItem
        qi.track_name = track_name
        qi.command = mp_command_types.skip_to_track_name
        QueueAndWaitForMPQueue(qi)
    End Sub
    ''' <param name="PlayWhat">player_selections value: Play_All_Tracks, Play_Genre, Play_URL, Play_Playlist, Play_Artist, Play_Album, Play_Track
    ''' </param>
    ''' <param name="track_name">Song title</param>
    ''' <param name="album_name">Album name</param>
    ''' <param name="artist_name">Artist</param>
    ''' <param name="playlist_name">Playlist name</param>
    ''' <param name="genre_name">Genre</param>
    ''' <param name="Faux">Not used - always set to false</param>
    ''' <param name="TrackContains">Not used - always set to false</param>
    Public Sub PlayMusicEx(ByVal PlayWhat As player_selections, _
                         ByVal track_name As String, _
                         ByVal album_name As String, _
                         ByVal artist_name As String, _
                         ByVal playlist_name As String, _
                         ByVal genre_name As String, _
                         Optional ByVal Faux As Boolean = False, _
                         Optional ByVal TrackContains As Boolean = False, _
                         Optional ByVal URL As String = "", _
                         Optional ByVal StartWithArtist As String = "", _
                         Optional ByVal StartWithTrack As String = "")

        Dim qi As New MPAPPQItem
        qi.PlayWhat = PlayWhat
        qi.track_name = track_name
        qi.album = album_name
        qi.artist = artist_name
        qi.playlist_name = playlist_name
        qi.genre = genre_name
        qi.Faux = Faux
        qi.TrackContains = TrackContains
        qi.url = URL
        qi.StartWithArtist = StartWithArtist
        qi.StartWithTrack = StartWithTrack
        ' The command is set last, after every field the request reads has been filled in.
        qi.command = mp_command_types.PlayMusic
        QueueAndWaitForMPQueue(qi)


        Exit Sub
    End Sub
    Public Sub StartPlay()

        Dim qi As New MPAPPQItem
        qi.set_val_int = 0
        ' The playlist starts from index 0, carried in set_val_int.
        qi.command = mp_command_types.start_playlist_at_index
        QueueAndWaitForMPQueue(qi)
    End Sub
    Public ReadOnly Property LibLoading() As Boolean
        Get
            Return gLoading
        End Get
    End Property
    Public ReadOnly Property IndexC() As Integer
        Get
            Return CurrentTrackIndex
        End Get
    End Property
    ''' <param name="playlist_name">Playlist Name</param>
    ''' <returns>Blank if successful, error message text if unsuccessful.</returns>
    ''' <remarks>Playlist names are case-sensitive.</remarks>
    Public Function PlayListCreateNew(ByVal playlist_name As String) As String
        Dim qi As New MPAPPQItem
        qi.playlist_name = playlist_name
        qi.command = mp_command_types.playlists_add_playlist
        QueueAndWaitForMPQueue(qi)
        Return qi.result
    End Function

    Public Sub NewPlayList(ByVal playlist_name As String, ByRef result As String)

        Try
            mpapp.playlistCollection.newPlaylist(playlist_name)
        Catch ex As Exception
            result = "Unable to create new playlist: " & ex.Message
            Exit Sub
        End Try
        result = ""

    End Sub
    ''' <param name="playlist_name">Name of playlist to delete</param>
    ''' <returns>Blank for success, error message text if "unable to turn url into track" when deleting an invalid track.</returns>
    Public Function PlayListDeletePlaylist(ByVal playlist_name As String) As String
        Dim qi As New MPAPPQItem
        qi.command = mp_command_types.playlists_delete_playlist
        qi.playlist_name = playlist_name
        QueueAndWaitForMPQueue(qi)
        Return qi.result
    End Function
    ''' <param name="playlist_name">Playlist</param>
    ''' <param name="track_name">Name of track in playlist</param>
    ''' <param name="Album">Name of associated album (Optional)</param>
    ''' <returns>Blank if succesful (even if no matching track exists), otherwise error message info.</returns>
    Public Function PlayListDeleteTrack(ByVal playlist_name As String, ByVal track_name As String, Optional ByVal Album As String = "") As String
        Dim qi As New MPAPPQItem
        qi.command = mp_command_types.playlists_delete_track
        qi.playlist_name = playlist_name
        qi.track_name = track_name
        qi.album = Album
        QueueAndWaitForMPQueue(qi)
        Return qi.result
    End Function
    ''' <param name="playlist_name">Playlist name</param>
    ''' <param name="track_name">Name of track in playlist</param>
    ''' <param name="Album">Name of associated album (Optional)</param>
    ''' <returns>Blank if load successful, otherwse error message info</returns>
    Public Function PlayListAddTrack(ByVal playlist_name As String, ByVal track_name As String, Optional ByVal Album As String = "") As String
        Dim qi As New MPAPPQItem
        qi.command = mp_command_types.playlists_add_track
        qi.playlist_name = playlist_name
        qi.track_name = track_name
        qi.album = Album
        QueueAndWaitForMPQueue(qi)
        Return qi.result
    End Function

    ''' <summary>
    ''' Year of the current track (Enabled - 3.0.3)
    ''' </summary>
    ''' <returns>Year as integer</returns>
    Public ReadOnly Property CTYear() As Integer
        Get
            Try
                Dim qi As New MPAPPQItem
                qi.command = mp_command_types.track_iteminfo
                qi.ItemInfoToGet = "WM/Year"
                QueueAndWaitForMPQueue(qi)
                ' The result is converted implicitly to Integer, so a value that cannot convert
                ' returns -1 from the Catch.
                Return qi.result
            Catch ex As Exception
                Return -1
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Size in bytes of the current track (Enabled - 3.0.3)
    ''' </summary>
    ''' <returns>size in bytes as integer</returns>
    Public ReadOnly Property CTSize() As Integer
        Get
            Try
                Dim qi As New MPAPPQItem
                qi.command = mp_command_types.track_iteminfo
                qi.ItemInfoToGet = "FileSize"
                QueueAndWaitForMPQueue(qi)
                Return qi.result
            Catch ex As Exception
                Return -1
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Sample Rate of the current track (Not implemented in MP API)
    ''' </summary>
    ''' <returns>integer; currently unsupported.</returns>
    Public ReadOnly Property CTSampleRate() As Integer
        Get
            Try
                ' Always -1; no request is sent to the player.
                CTSampleRate = -1
            Catch ex As Exception
                Return -1
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Rating of the current track (Enabled - 3.0.3)
    ''' </summary>
    ''' <returns>Rating as integer from 0 (none) to 100</returns>
    ''' <remarks>If you increase or decrease a rating greater than 100, it will be set to 100; less than 0, set to 0.</remarks>
    Public Sub RatingIncrease()
        Dim i As Integer = 0
        Try
            Select Case CTRating
                ' Maps the 0–100 rating onto steps of 20, where 1–20 is step 1 and 81–100 is step
                ' 5. Any other reading counts as step 0, including 0 and the -1 returned when the
                ' read fails.
                Case 1 To 20
                    i = 1
                Case 21 To 40
                    i = 2
                Case 41 To 60
                    i = 3
                Case 61 To 80
                    i = 4
                Case 81 To 100
                    i = 5
            End Select
            ' One step up, written back as a multiple of 20. A rating of 50 is step 3, which
            ' becomes 4 and is written as 80. A rating of 0 becomes 20, and 100 becomes step 6, or
            ' 120, clamped to 100.
            i = i + 1
            i = i * 20
            If i > 100 Then i = 100
            CTRating = i
        Catch ex As Exception

        End Try
    End Sub
    Public Sub RatingDecrease()
        Dim i As Integer = 0
        Try
            Select Case CTRating
                Case 1 To 20
                    i = 1
                Case 21 To 40
                    i = 2
                Case 41 To 60
                    i = 3
                Case 61 To 80
                    i = 4
                Case 81 To 100
                    i = 5
            End Select
            ' One step down. A rating of 50 is step 3, which becomes 2 and is written as 40. A
            ' rating of 10 becomes 0, and 0 becomes step -1, or -20, clamped to 0.
            i = i - 1
            i = i * 20
            If i < 0 Then i = 0
            CTRating = i

        Catch ex As Exception

        End Try

    End Sub

    Public Property CTRating() As Integer
        Get
            Try
                Dim qi As New MPAPPQItem
                qi.command = mp_command_types.track_iteminfo
                qi.ItemInfoToGet = "UserRating"
                QueueAndWaitForMPQueue(qi)
                ' The result is converted implicitly to Integer; anything that cannot convert ends
                ' in the Catch and returns -1.
                Return qi.result
            Catch ex As Exception
                Return -1
            End Try
        End Get
        Set(ByVal Value As Integer)

            Try
                Dim qi As New MPAPPQItem
                qi.command = mp_command_types.set_track_iteminfo
                qi.ItemInfoToSet = "UserRating"
                qi.set_val_int = Value
                QueueAndWaitForMPQueue(qi)
            Catch ex As Exception

            End Try
        End Set
    End Property
    ''' <summary>
    ''' Stores the number of times current track has been played (Enabled - 3.0.3)
    ''' </summary>
    ''' <returns>integer</returns>
    Public ReadOnly Property CTPlayedCount() As Integer
        Get
            Try
                Dim qi As New MPAPPQItem
                qi.command = mp_command_types.track_iteminfo
                qi.ItemInfoToGet = "UserPlayCount"
                QueueAndWaitForMPQueue(qi)
                Return qi.result
            Catch ex As Exception
                ' Unlike the other track details, a failed read returns 0, which cannot be told
                ' apart from a track that was never played.
                Return 0
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Equalizer setting used for the current track (Not implemented in MP API)
    ''' </summary>
    ''' <returns>string (unimplemented as of MP api v6.0.14d)</returns>
    Public ReadOnly Property CTEQ() As String
        Get
            Try
                CTEQ = ""
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property CTBitRate() As Integer
        Get
            Try
                Dim qi As New MPAPPQItem
                qi.command = mp_command_types.track_iteminfo
                qi.ItemInfoToGet = "CurrentBitRate"
                QueueAndWaitForMPQueue(qi)
                Return qi.result
            Catch ex As Exception
                Return -1
            End Try
        End Get
    End Property
    Public ReadOnly Property CTTime() As String
        Get
            Try
                Dim qi As New MPAPPQItem
                ' Uses the track_duration command rather than item info, unlike CTDuration, and
                ' returns the result as a string.
                qi.command = mp_command_types.track_duration
                QueueAndWaitForMPQueue(qi)
                Return qi.result
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Beats per minute for current track (not in MP API as of 3.0.3)
    ''' </summary>
    ''' <returns>Integer, currently unsupported.</returns>
    Public ReadOnly Property CTBPM() As Integer
        Get
            Try
                ' Always -1; no request is sent to the player.
                CTBPM = -1
            Catch ex As Exception
                Return -1
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Date current track was last played (Enabled - v3.0.3)
    ''' </summary>
    ''' <returns>Date () </returns>
    Public ReadOnly Property CTPlayedDate() As Date
        Get
            Try
                Dim qi As New MPAPPQItem
                qi.command = mp_command_types.track_iteminfo
                qi.ItemInfoToGet = "UserLastPlayedTime"
                QueueAndWaitForMPQueue(qi)
                ' The result is converted implicitly to Date, and ToLocalTime treats a Date of
                ' unspecified kind as UTC. On failure the return is Nothing, which for a Date is
                ' Date.MinValue.
                Dim d As Date = qi.result
                Return d.ToLocalTime()
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Gets the comment for the current track (Enabled - 3.0.3)
    ''' </summary>
    ''' <returns>String containing comment.</returns>
    Public ReadOnly Property CTComment() As String
        Get
            Try
                Dim qi As New MPAPPQItem
                qi.command = mp_command_types.track_iteminfo
                qi.ItemInfoToGet = "WM/Text"
                QueueAndWaitForMPQueue(qi)
                Return qi.result
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Gets the length of the current track in seconds (Enabled - 3.0.3)
    ''' </summary>
    ''' <returns>Duration in seconds as Integer</returns>
    Public ReadOnly Property CTDuration() As Integer
        Get
            Try
                Dim qi As New MPAPPQItem
                qi.command = mp_command_types.track_iteminfo
                qi.ItemInfoToGet = "Duration"
                QueueAndWaitForMPQueue(qi)
                Return qi.result
            Catch ex As Exception
                Return -1
            End Try
        End Get
    End Property

End Class
