' Support routines for the media player plugin class. They build or remove a voice-command event
' listing library albums, artists, genres or playlists, and play a URL either directly on the
' player control or through a command queue. They also save last-play settings to mediaplayer.ini,
' detect library size changes and turn player control actions into queued commands. Most player
' operations are wrapped in MPAPPQItem objects: some are handed to QueueAndWaitForMPQueue, others
' to QueueItem or MPAPPQ.Enqueue. Shared flags such as gPlayerPaused, HSPlaying and bTrackStop are
' set before the command is queued.
Imports System.Threading
Imports System.IO

Partial Public Class HSMusicAPI
    Inherits MarshalByRefObject

#Region "Delegates and Events"

    'Triggered when the player playback is stopped from playing.

#End Region

#Region "Public Variables"

    ' Current Playing State 

#End Region


#Region "Plugin Stuff"

    ''' <summary>
    ''' Keeps one event per list, named "Media Player &lt;vr_name&gt; VR". When gEnableVRCommands is
    ''' off, the event is deleted if present and nothing else happens. Otherwise the event is
    ''' created if missing and its actions are rebuilt. Its vcmd becomes the list's prefix followed
    ''' by the cleaned names in parentheses, joined by " | ". For example, cleaned values A, "", B
    ''' give "prefix (A | B)". A vr_name matching no case leaves vcmd empty.
    ''' </summary>
    Friend Sub UpdateVR(ByVal vr_name As String)
        Dim CurAlbum As String, CurArtist As String, sPlaylist As String, CurGenre As String
        Dim FC As Boolean = True
        Dim dtv As DictionaryEntry
        Dim evo As Object
        evo = hs.GetEventEx("Media Player " & vr_name & " VR")
        If Not gEnableVRCommands Then ' Are we supposed to be controlling with external devices(voice commands)?
            If evo IsNot Nothing Then
                hs.DeleteEvent("Media Player " & vr_name & " VR")
            End If
            Exit Sub
        End If
        If evo Is Nothing Then
            evo = hs.NewEventEx("Media Player " & vr_name & " VR")
            ' These flag bits are only applied when the event is first created; an existing event
            ' keeps whatever misc and misc2 values it already has.
            evo.misc = (evo.misc Or &H8 Or &H40 Or &H4000) And Not &H20
            evo.misc2 = evo.misc2 Or &H1
        End If
        evo.ev_abs_time = 7
        evo.group = "Media Player"
        ' Clearing first means repeated calls replace the single action below instead of stacking
        ' extra copies.
        hs.ClearActions(evo.evref)
        Dim SelDvRef As Integer
        Try
            ' If the device lookup throws, the error is logged and SelDvRef stays 0, and that 0 is
            ' still passed to AddAction.
            SelDvRef = CInt(hs.GetDeviceEx("Media Player Status").ref)
        Catch ex As Exception
            hs.WriteLog("Media Player", "Error, unable to find Select " & vr_name & " device to set voice commands")
        End Try

        Dim ScriptEnt As String = CStr(hs.AddAction(evo.evref, 1, SelDvRef, 13))
        Dim sb As New System.Text.StringBuilder
        ' FC starts True and is only cleared by the first non-empty name, so the separator goes
        ' before the second and later names only. Only one branch runs per call, so sharing FC
        ' between them is harmless.
        Select Case vr_name
            Case "Album"
                sb.Append(albumvr & " (")
                For Each dtv In AllAlbums
                    CurAlbum = CStr(dtv.Value)
                    CurAlbum = RemoveNonAlpha(CurAlbum)
                    If CurAlbum <> "" Then
                        If FC Then
                            sb.Append(CurAlbum)
                            FC = False
                        Else
                            sb.Append(" | " & CurAlbum)
                        End If
                    End If
                    ' Sleeping and pumping messages on every item keeps the application responsive
                    ' during large collections, but each item costs at least a millisecond. A
                    ' 5000-entry list therefore takes five seconds or more.
                    System.Threading.Thread.Sleep(1)
                    Application.DoEvents()
                Next
                sb.Append(")")
            Case "Artist"
                sb.Append(artistvr & " (")
                For Each dtv In AllArtists
                    CurArtist = CStr(dtv.Value)
                    CurArtist = RemoveNonAlpha(CurArtist)
                    If CurArtist <> "" Then
                        If FC Then
                            sb.Append(CurArtist)
                            FC = False
                        Else
                            sb.Append(" | " & CurArtist)
                        End If
                    End If
                    System.Threading.Thread.Sleep(1)
                    Application.DoEvents()
                Next
                sb.Append(")")
            Case "Genre"
                sb.Append(genrevr & " (")
                For Each dtv In AllGenres
                    CurGenre = CStr(dtv.Value)
                    CurGenre = RemoveNonAlpha(CurGenre)
                    If CurGenre <> "" Then
                        If FC Then
                            sb.Append(CurGenre)
                            FC = False
                        Else
                            sb.Append(" | " & CurGenre)
                        End If
                    End If
                    System.Threading.Thread.Sleep(1)
                    Application.DoEvents()
                Next
                sb.Append(")")
            Case "Playlist"
                sb.Append(playlistvr & " (")
                For Each dtv In AllPlaylists
                    sPlaylist = CStr(dtv.Value)
                    sPlaylist = RemoveNonAlpha(sPlaylist)
                    If sPlaylist <> "" Then
                        If FC Then
                            sb.Append(sPlaylist)
                            FC = False
                        Else
                            sb.Append(" | " & sPlaylist)
                        End If
                    End If
                    System.Threading.Thread.Sleep(1)
                    Application.DoEvents()
                Next
                sb.Append(")")
        End Select
        evo.vcmd = sb.ToString()

    End Sub

    ''' <summary>
    ''' Stops the pause-check thread through KillPCThread; no other cleanup happens here.
    ''' </summary>
    Friend Sub Shutdown()
        KillPCThread()
    End Sub
#End Region

#Region "Play Track"

    ''' <summary>
    ''' With NoQueue, the player control is driven directly from the calling thread and the video
    ''' form is shown for video media. Otherwise three commands are queued: the URL, a media-type
    ''' query whose answer is read from MPQ2 after the wait returns, and, for video only, an
    ''' enable-visuals command queued without waiting. False is returned only when an exception is
    ''' caught.
    ''' </summary>
    Private Function APIPlayURL(ByVal url As String, ByVal NoQueue As Boolean) As Boolean
        Dim RetVal As Boolean = False
        ' Err.Number is included in the log below, so it is reset here to keep an earlier error
        ' from being reported for this call.
        Err.Clear()
        Try
            If NoQueue Then
                mpapp.Ctlcontrols.stop()
                mpapp.URL = url
                mpapp.Ctlcontrols.play()
                ' Exit Try jumps past the Catch to the final Return True, so a play that loads no
                ' media still counts as success.
                If mpapp.currentMedia Is Nothing Then Exit Try
                If mpapp.currentMedia.getItemInfo("MediaType").Trim.ToLower = "video" Then mpform.Show() ' show the video form if this is playing a video
            Else
                Dim MPQ As New MPAPPQItem
                MPQ.command = mp_command_types.set_url
                MPQ.url = url
                QueueAndWaitForMPQueue(MPQ)
                ' now find out if this song is a video so we can show the form
                Dim MPQ2 As MPAPPQItem = New MPAPPQItem
                MPQ2.command = mp_command_types.track_mediatype
                QueueAndWaitForMPQueue(MPQ2)
                ' if the current track is a video we wnat to show the mp form
                If MPQ2.mediatype.Trim.ToLower = "video" Then
                    Dim MPQ3 As New MPAPPQItem
                    MPQ3.command = mp_command_types.video_enable_visuals
                    QueueItem(MPQ3)
                End If
            End If
        Catch ex As Exception
            hs.WriteLog("Media Player", "APIPlayTrack Unable to play selection (" & Err.Number.ToString & "): " & ex.Message)
            ' A failed play resets the album art to the noart image under the application path, so
            ' no art from a previous track lingers.
            CurrentAlbumArtPath = hs.GetAppPath & "\html\MediaPlayer\images\noart.jpeg"
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "Private Functions"


    ''' <summary>
    ''' Writes the six Last Play keys one after another. Any exception is swallowed, which can leave
    ''' the earlier keys updated and the later ones not.
    ''' </summary>
    Private Sub SaveLastPlay()
        Try
            hs.SaveINISetting("Last Play", "Album", LastPlay.Album, "mediaplayer.ini")
            hs.SaveINISetting("Last Play", "Artist", LastPlay.Artist, "mediaplayer.ini")
            hs.SaveINISetting("Last Play", "Genre", LastPlay.Genre, "mediaplayer.ini")
            hs.SaveINISetting("Last Play", "Playlist", LastPlay.Playlist, "mediaplayer.ini")
            hs.SaveINISetting("Last Play", "Track", LastPlay.Track, "mediaplayer.ini")
            hs.SaveINISetting("Last Play", "Mode", LastPlay.iMode.ToString(), "mediaplayer.ini")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when not loading and the collection count differs from gLibSize. For
    ''' example, gLibSize 1200 with 1201 items gives True. Any exception from the player collection
    ''' yields False.
    ''' </summary>
    Friend Function CheckLibChange() As Boolean
        CheckLibChange = False
        If Not gLoading Then
            Try
                If mpapp.mediaCollection.getAll().count <> gLibSize Then
                    Return True
                End If
            Catch ex As Exception

            End Try
        End If
    End Function

    ''' <summary>
    ''' Abort is only attempted on a thread that exists and is still running; otherwise the call
    ''' does nothing.
    ''' </summary>
    Private Sub KillPCThread()
        If PauseCheckThread IsNot Nothing Then
            If PauseCheckThread.IsAlive Then
                PauseCheckThread.Abort()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The counter is incremented and saved to the INI before it is returned, so consecutive calls
    ''' give increasing values. For example, LastFP 41 writes and returns 42.
    ''' </summary>
    Private Function GetLastFP() As Integer
        LastFP += 1
        hs.SaveINISetting("Last Play", "LastFP", LastFP, "mediaplayer.ini")
        Return LastFP
    End Function

    ''' <summary>
    ''' Nothing or whitespace-only input gives "". Otherwise each character is kept unless it
    ''' appears among Path.GetInvalidPathChars, so "AC&lt;DC" becomes "ACDC". Surrounding spaces on
    ''' non-blank input are kept.
    ''' </summary>
    Private Function StripChars(ByVal sIn As String) As String
        If sIn Is Nothing Then Return ""
        If sIn.Trim = "" Then Return ""
        Dim sOut As String = ""
        Dim i As Integer
        Dim badChars() As Char = Path.GetInvalidPathChars
        Dim bc As String = ""
        For i = 0 To UBound(badChars)
            bc &= badChars(i).ToString()
        Next
        ' Mid and InStr are 1-based, so the loop runs from 1 to Len(sIn). InStr returning 0 means
        ' the character is not in the invalid set.
        For i = 1 To Len(sIn)
            If InStr(bc, Mid(sIn, i, 1)) = 0 Then
                sOut &= Mid(sIn, i, 1)
            End If
        Next
        Return sOut
    End Function

    ' For now basic playback and browsing control
    Friend Sub PlayerControl(ByVal action As player_control_values)
        ' Transport and mute commands wait on QueueAndWaitForMPQueue. Volume commands use
        ' QueueItem. Video commands go straight onto MPAPPQ. Only pause, next and previous raise
        ' notifications, and these come after their queued command returns.
        Try
            Select Case action
                Case player_control_values.player_unpause
                    gPlayerPaused = False ' just set this to false so that any playing track will not pickup coming strait out of pause
                    bTrackStop = False
                    HSPlaying = True
                    Dim MPQ As New MPAPPQItem
                    MPQ.command = mp_command_types.player_resume
                    QueueAndWaitForMPQueue(MPQ)
                Case player_control_values.player_play
                    gPlayerPaused = False ' just set this to false so that any playing track will not pickup coming strait out of pause
                    bTrackStop = False
                    HSPlaying = True
                    Dim MPQ As New MPAPPQItem
                    MPQ.command = mp_command_types.player_play
                    QueueAndWaitForMPQueue(MPQ)
                Case player_control_values.player_pause
                    ' When an audio event paused playback, the flag is consumed and this one pause
                    ' request is skipped entirely: no command, event or notification.
                    If AudioEventPausedUs Then AudioEventPausedUs = False : Exit Sub
                    gPlayerPaused = True
                    Dim MPQ As New MPAPPQItem
                    MPQ.command = mp_command_types.player_pause
                    QueueAndWaitForMPQueue(MPQ)
                    RaiseEvent DeviceTrigger("Player Paused")
                    PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)
                Case player_control_values.player_stop
                    HSPlaying = False
                    gPlayerPaused = False
                    Dim MPQ As New MPAPPQItem
                    MPQ.command = mp_command_types.player_stop
                    QueueAndWaitForMPQueue(MPQ)
                Case player_control_values.player_next
                    Dim MPQ As New MPAPPQItem
                    MPQ.command = mp_command_types.player_next
                    QueueAndWaitForMPQueue(MPQ)
                    ' Song change is announced before the play status change, and both come after
                    ' the queued skip has returned.
                    PlayChangeNotifyCallback(player_status_change.SongChanged)
                    PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)
                Case player_control_values.player_prev
                    Dim MPQ As New MPAPPQItem
                    MPQ.command = mp_command_types.player_prev
                    QueueAndWaitForMPQueue(MPQ)
                    PlayChangeNotifyCallback(player_status_change.SongChanged)
                    PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)
                Case player_control_values.player_mute
                    Dim MPQ As New MPAPPQItem
                    MPQ.command = mp_command_types.player_mute
                    QueueAndWaitForMPQueue(MPQ)
                Case player_control_values.player_unmute
                    Dim MPQ As New MPAPPQItem
                    MPQ.command = mp_command_types.player_unmute
                    QueueAndWaitForMPQueue(MPQ)
                Case player_control_values.player_volume_up
                    Dim MPQ As New MPAPPQItem
                    MPQ.command = mp_command_types.player_volume_up
                    QueueItem(MPQ)
                Case player_control_values.player_volume_down
                    Dim MPQ As New MPAPPQItem
                    MPQ.command = mp_command_types.player_volume_down
                    QueueItem(MPQ)
                Case player_control_values.player_enable_visuals
                    Dim MPQ As New MPAPPQItem
                    MPQ.command = mp_command_types.video_enable_visuals
                    MPAPPQ.Enqueue(MPQ)
                Case player_control_values.player_hide_video
                    Dim MPQ As New MPAPPQItem
                    MPQ.command = mp_command_types.video_hide_video
                    MPAPPQ.Enqueue(MPQ)
                Case player_control_values.player_enable_fullscreen_visuals
                    Dim MPQ As New MPAPPQItem
                    MPQ.command = mp_command_types.video_enable_fullscreen_visuals
                    MPAPPQ.Enqueue(MPQ)
                Case player_control_values.player_disable_fullscreen_visuals
                    Dim MPQ As New MPAPPQItem
                    MPQ.command = mp_command_types.video_disable_fullscreen_visuals
                    MPAPPQ.Enqueue(MPQ)
            End Select
        Catch ex As Exception
            ' Exceptions are logged with the requested action and not rethrown, so callers get no
            ' sign that the command failed.
            hs.WriteLog("Media Player Error", "Exception in player control attempting " & action.ToString & ": " & ex.Message)
        End Try
    End Sub

#End Region

End Class
