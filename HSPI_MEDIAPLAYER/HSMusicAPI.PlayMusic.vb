' Drives the media player's library and current playlist. PlayMusicExLocal turns a selection kind
' and name filters into one of three things: a URL play, a named-playlist play, or a library query
' whose results become the current playlist. It then notifies listeners through
' PlayChangeNotifyCallback. ClearCurrentPlaylistLocal swaps in a new empty playlist, and
' GetCurrentPlaylistLocal reads the current playlist back as an array of track_desc records. All
' three share the mpapp player object and log failures through hs.writelog instead of throwing
' them to the caller.
Imports System.Xml.XPath

Partial Public Class HSMusicAPI
    Inherits MarshalByRefObject


    ''' <summary>
    ''' Null name arguments are turned into empty strings first, so the later Equals conditions
    ''' compare against an empty string rather than failing. URL and both Playlist kinds return
    ''' early with their own notifications. The remaining kinds build a library query in the Select
    ''' Case below.
    ''' </summary>
    Private Sub PlayMusicExLocal(ByVal PlayWhat As player_selections, ByVal track_name As String, ByVal album_name As String, ByVal artist_name As String, ByVal playlist_name As String, ByVal genre_name As String, Optional ByVal Faux As Boolean = False, Optional ByVal TrackContains As Boolean = False, Optional ByVal URL As String = "", _
                                Optional ByVal StartWithArtist As String = "", Optional ByVal StartWithTrack As String = "")
        Dim i = 0
        Dim x = 0
        Dim y = 0

        Try
            If track_name Is Nothing Then track_name = ""
            If album_name Is Nothing Then album_name = ""
            If artist_name Is Nothing Then artist_name = ""
            If playlist_name Is Nothing Then playlist_name = ""
            If genre_name Is Nothing Then genre_name = ""
            ' Without Faux, an Unknown_Nothing selection does nothing and raises no notification.
            If PlayWhat = player_selections.Unknown_Nothing AndAlso Not Faux Then Return
            ' With Faux set, any kind outside the eleven listed becomes All_Tracks. For example,
            ' PlayWhat = URL with Faux = True is rewritten to All_Tracks, so the URL branch is
            ' skipped and the whole library plays. Unknown_Nothing with Faux likewise plays
            ' everything.
            If Faux And Not PlayWhat = player_selections.Album And Not PlayWhat = player_selections.Album_Track And Not PlayWhat = player_selections.All_Tracks And Not PlayWhat = player_selections.Artist And Not PlayWhat = player_selections.Artist_Album And Not PlayWhat = player_selections.Artist_Album_Track And Not PlayWhat = player_selections.Artist_Track And Not PlayWhat = player_selections.Genre And Not PlayWhat = player_selections.Playlist And Not PlayWhat = player_selections.Playlist_Track And Not PlayWhat = player_selections.Track Then
                PlayWhat = player_selections.All_Tracks
            End If
        Catch ex As Exception
            ' A failure here is only logged, and execution continues into the branches below with
            ' whatever values were set before the exception.
            hs.writelog("error", "PlayMusicEx error: " & ex.Message)
        End Try

        ' unless track is explicity planned to be added or 
        ' there is a filter, there is no track 
        ' to be specified by the name of the track
        ' the seach criteria for all other infromation 
        ' should be specfic enough

        If PlayWhat = player_selections.URL Then
            ' Playback is stopped before the URL is handed to APIPlayURL, and only the PlayList
            ' change is reported on this path.
            PlayerControl(player_control_values.player_stop)
            APIPlayURL(URL, False)
            Me.PlayChangeNotifyCallback(player_status_change.PlayList)
            Exit Sub
        End If

        If PlayWhat = player_selections.Playlist Then
            ' The whole-playlist path passes StartWithTrack and True, while the Playlist_Track
            ' branch passes track_name and False. Both raise the same two DeviceTrigger events,
            ' then UpdatePlayerStatus refreshes state before listeners are notified.
            MediaPlayerPlayPlaylist(playlist_name, StartWithTrack, TrackContains, Faux, True)
            RaiseEvent DeviceTrigger("Playlist Change")
            RaiseEvent DeviceTrigger("Player Start Playing")
            UpdatePlayerStatus()
            Me.PlayChangeNotifyCallback(player_status_change.SongChanged)
            Me.PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)
            Me.PlayChangeNotifyCallback(player_status_change.PlayList)
            Exit Sub
        End If

        ' Unlike the Playlist branch, this one does not send the PlayList notification.
        If PlayWhat = player_selections.Playlist_Track Then
            MediaPlayerPlayPlaylist(playlist_name, track_name, TrackContains, Faux, False)
            RaiseEvent DeviceTrigger("Playlist Change")
            RaiseEvent DeviceTrigger("Player Start Playing")
            UpdatePlayerStatus()
            Me.PlayChangeNotifyCallback(player_status_change.SongChanged)
            Me.PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)
            Exit Sub
        End If


        Try
            ' Track has no Case here, so that kind starts nothing but still reaches the PlayList
            ' notification after the Select.
            Select Case PlayWhat
                Case player_selections.Album
                    ' Each query case follows the same pattern. Conditions added to one group must
                    ' all match, and the resulting audio playlist replaces the current playlist.
                    ' Then either the first item whose name equals StartWithTrack is played, or
                    ' playback starts from the top.
                    Dim query = mpapp.mediaCollection.createQuery
                    query.addCondition("album", "Equals", album_name)
                    Dim tracks = mpapp.mediaCollection.getPlaylistByQuery(query, "audio", "", False)
                    mpapp.currentPlaylist = tracks

                    ' If no item's name equals StartWithTrack, the loop ends without calling
                    ' playItem. Playback is then not started, even though the current playlist was
                    ' already replaced.
                    If Not StartWithTrack = "" Then
                        For x = 0 To tracks.count - 1
                            If (tracks.Item(x).name = StartWithTrack) Then
                                mpapp.Ctlcontrols.playItem(tracks(x))
                                Exit For
                            End If
                        Next
                    Else
                        mpapp.Ctlcontrols.play()
                    End If
                Case player_selections.Album_Track
                    Dim query = mpapp.mediaCollection.createQuery
                    query.addCondition("album", "Equals", album_name)
                    query.addCondition("Title", "Equals", track_name)
                    Dim tracks = mpapp.mediaCollection.getPlaylistByQuery(query, "audio", "", False)
                    mpapp.currentPlaylist = tracks
                    If Not StartWithTrack = "" Then
                        For x = 0 To tracks.count - 1
                            If (tracks.Item(x).name = StartWithTrack) Then
                                mpapp.Ctlcontrols.playItem(tracks(x))
                                Exit For
                            End If
                        Next
                    Else
                        mpapp.Ctlcontrols.play()
                    End If
                Case player_selections.Artist
                    Dim query = mpapp.mediaCollection.createQuery
                    query.addCondition("WM/AlbumArtist", "Equals", artist_name)
                    ' beginNextGroup starts an alternative group, so a track matches when either
                    ' its album artist or its artist equals artist_name.
                    query.beginNextGroup()
                    query.addCondition("Artist", "Equals", artist_name)
                    Dim tracks = mpapp.mediaCollection.getPlaylistByQuery(query, "audio", "", False)
                    mpapp.currentPlaylist = tracks
                    If Not StartWithTrack = "" Then
                        For x = 0 To tracks.count - 1
                            If (tracks.Item(x).name = StartWithTrack) Then
                                mpapp.Ctlcontrols.playItem(tracks(x))
                                Exit For
                            End If
                        Next
                    Else
                        mpapp.Ctlcontrols.play()
                    End If
                Case player_selections.Artist_Album
                    Dim query = mpapp.mediaCollection.createQuery
                    query.addCondition("WM/AlbumArtist", "Equals", artist_name)
                    query.addCondition("album", "Equals", album_name)
                    ' Both groups repeat the album condition because each group is matched on its
                    ' own: album artist and album, or artist and album.
                    query.beginNextGroup()
                    query.addCondition("Artist", "Equals", artist_name)
                    query.addCondition("album", "Equals", album_name)
                    Dim tracks = mpapp.mediaCollection.getPlaylistByQuery(query, "audio", "", False)
                    mpapp.currentPlaylist = tracks
                    If Not StartWithTrack = "" Then
                        For x = 0 To tracks.count - 1
                            If (tracks.Item(x).name = StartWithTrack) Then
                                mpapp.Ctlcontrols.playItem(tracks(x))
                                Exit For
                            End If
                        Next
                    Else
                        mpapp.Ctlcontrols.play()
                    End If
                Case player_selections.Artist_Album_Track
                    Dim query = mpapp.mediaCollection.createQuery
                    ' This case and Artist_Track match only on the album artist attribute, with no
                    ' alternative Artist group.
                    query.addCondition("WM/AlbumArtist", "Equals", artist_name)
                    query.addCondition("album", "Equals", album_name)
                    query.addCondition("Title", "Equals", track_name)
                    Dim tracks = mpapp.mediaCollection.getPlaylistByQuery(query, "audio", "", False)
                    mpapp.currentPlaylist = tracks
                    If Not StartWithTrack = "" Then
                        For x = 0 To tracks.count - 1
                            If (tracks.Item(x).name = StartWithTrack) Then
                                mpapp.Ctlcontrols.playItem(tracks(x))
                                Exit For
                            End If
                        Next
                    Else
                        mpapp.Ctlcontrols.play()
                    End If

                Case player_selections.Genre
                    Dim query = mpapp.mediaCollection.createQuery
                    query.addCondition("genre", "Equals", genre_name)
                    Dim tracks = mpapp.mediaCollection.getPlaylistByQuery(query, "audio", "", False)
                    mpapp.currentPlaylist = tracks
                    If Not StartWithTrack = "" Then
                        For x = 0 To tracks.count - 1
                            If (tracks.Item(x).name = StartWithTrack) Then
                                mpapp.Ctlcontrols.playItem(tracks(x))
                                Exit For
                            End If
                        Next
                    Else
                        mpapp.Ctlcontrols.play()
                    End If
                Case player_selections.Artist_Track
                    Dim query = mpapp.mediaCollection.createQuery
                    query.addCondition("WM/AlbumArtist", "Equals", artist_name)
                    query.addCondition("Title", "Equals", track_name)
                    Dim tracks = mpapp.mediaCollection.getPlaylistByQuery(query, "audio", "", False)
                    mpapp.currentPlaylist = tracks
                    If Not StartWithTrack = "" Then
                        For x = 0 To tracks.count - 1
                            If (tracks.Item(x).name = StartWithTrack) Then
                                mpapp.Ctlcontrols.playItem(tracks(x))
                                Exit For
                            End If
                        Next
                    Else
                        mpapp.Ctlcontrols.play()
                    End If
                Case player_selections.All_Tracks
                    ' getAll takes the whole library without the audio filter that the query cases
                    ' pass.
                    Dim tracks = mpapp.mediaCollection.getAll
                    mpapp.currentPlaylist = tracks
                    If Not StartWithTrack = "" Then
                        For x = 0 To tracks.count - 1
                            If (tracks.Item(x).name = StartWithTrack) Then
                                mpapp.Ctlcontrols.playItem(tracks(x))
                                Exit For
                            End If
                        Next
                    Else
                        mpapp.Ctlcontrols.play()
                    End If
            End Select

            ' This is reached after any case, including a kind with no matching Case or a
            ' StartWithTrack that matched nothing. The PlayList notification therefore does not
            ' confirm that playback started.
            Me.PlayChangeNotifyCallback(player_status_change.PlayList)

        Catch ex As Exception
            ' Errors from the query, playlist assignment or play calls are logged and the
            ' notification above is skipped.
            hs.writelog("Media Player", "Error in PlayMusicEx: " & ex.Message)
        End Try
    End Sub

    Private Sub ClearCurrentPlaylistLocal()
        Try
            ' A fresh playlist built from an empty name and an empty URL is made current, and the
            ' previous playlist object is left as it was.
            Dim _list = mpapp.newPlaylist("", "")
            mpapp.currentPlaylist = _list
            ' this clears the playlist that is playing
            ' if we also try to clear a playlist object 
            ' we saw confict and mediaplayer 
            ' was always left locked.
            Me.PlayChangeNotifyCallback(player_status_change.PlayList)
        Catch ex As Exception
            hs.writelog("Media Player", "Error in ClearCurrentPlaylist: " & ex.Message)
        End Try

    End Sub

    Private Function GetCurrentPlaylistLocal() As track_desc()

        ' descs starts with one default element, so a missing or empty current playlist returns a
        ' one-element array rather than an empty one.
        Dim descs(0) As track_desc
        Try
            Dim PL = mpapp.currentPlaylist
            If PL Is Nothing Then Return descs
            For i = 0 To PL.count - 1
                ' The array grows by one slot per item, so a playlist of 3 items ends with indices
                ' 0, 1 and 2 and a length of 3.
                ReDim Preserve descs(i)
                Dim desc As New track_desc
                Try
                    desc.album = PL.Item(i).getItemInfo("Album")
                    desc.artist = PL.Item(i).getItemInfo("Artist")
                    desc.name = PL.Item(i).name
                    desc.length = PL.Item(i).durationString
                    descs(i) = desc
                Catch ex As Exception
                    ' A failure reading one item's info leaves Nothing in that slot and the loop
                    ' moves on to the next item, so callers must allow for null or default
                    ' entries.
                    descs(i) = Nothing
                End Try
            Next
        Catch ex As Exception
            hs.WriteLog("Media Player Error", "GetCurrentPlaylist experienced exception: " & ex.Message)
            ' An error outside the per-item handler returns the items gathered so far.
            Return descs
        End Try
        Return descs
    End Function


End Class
