' Answers music library and playlist queries against the Windows Media Player control held in
' mpapp, and starts playback of a named playlist. Library lookups build a WMP query, then read
' either matching tracks or distinct album or artist strings from the media collection. Unfiltered
' album and artist requests are answered from the cached AllAlbums and AllArtists collections
' instead of querying the library. Most lookups signal that nothing was found with a one-element
' array holding an empty string, and several log failures through hs.WriteLog rather than
' throwing.
Imports HomeSeerAPI

Partial Public Class HSMusicAPI
    Inherits MarshalByRefObject


    Private Function LibGetTracksLocal(ByVal artist As String, ByVal album As String, ByVal genre As String) As String()
        Dim CurrentTrack As WMPLib.IWMPPlaylist
        Dim queryresult As Object
        Dim item_count, i As Integer
        ' Starts as a one-element array holding an empty string, which the caller receives
        ' unchanged if the query finds nothing or throws.
        Dim results(0) As String

        item_count = 0
        results(0) = ""

        Try
            queryresult = mpapp.mediaCollection.createQuery()
            If artist <> "" Then
                queryresult.addCondition("WM/AlbumArtist", "Equals", artist)
            End If
            If album <> "" Then
                queryresult.addCondition("album", "Equals", album)
            End If
            If genre <> "" Then
                queryresult.addCondition("genre", "Equals", genre)
            End If
            ' In a WMP query, conditions in one group are ANDed and beginNextGroup starts a group
            ' ORed with the previous one. A track therefore matches if either its album-artist tag
            ' or its artist tag equals artist. The album and genre filters are repeated in both
            ' groups so they apply either way.
            queryresult.beginNextGroup()
            If artist <> "" Then
                queryresult.addCondition("Artist", "Equals", artist)
            End If
            If album <> "" Then
                queryresult.addCondition("album", "Equals", album)
            End If
            If genre <> "" Then
                queryresult.addCondition("genre", "Equals", genre)
            End If

            ' Fetches matching audio items with no sort attribute.
            CurrentTrack = mpapp.mediaCollection.getPlaylistByQuery(queryresult, "audio", "", False)

            If (Not CurrentTrack Is Nothing) Then
                item_count = CurrentTrack.count
                If item_count > 0 Then
                    ReDim results(item_count - 1)
                    For i = 0 To item_count - 1
                        ' Only item names are copied out; the media objects themselves are not
                        ' returned.
                        results(i) = CurrentTrack.item(i).name
                    Next
                End If
            End If
        Catch ex As Exception
            hs.WriteLog("Media Player Error", "LibGetTracks exception: " & ex.Message)
        End Try
        LibGetTracksLocal = results
    End Function

    Private Function GetCurrentPlaylistTracksLocal() As String()
        Dim CurrentTrack As WMPLib.IWMPPlaylist
        Dim results(0) As String
        Dim item_count, i As Integer

        results(0) = ""

        Try
            ' With no current playlist, or an empty one, the caller gets the one-empty-string
            ' array.
            If mpapp.currentPlaylist Is Nothing Then
                Return results
            End If
            If mpapp.currentPlaylist.count > 0 Then ' there is a running list

                CurrentTrack = mpapp.currentPlaylist
                ReDim results(CurrentTrack.count - 1)
                For i = 0 To CurrentTrack.count - 1
                    results(i) = CurrentTrack.item(i).name
                Next
            End If
            Return results
        Catch ex As Exception
            Return results
        End Try
    End Function

    Private Function LibGetAlbumsLocal(ByVal artist As String, ByVal genre As String) As String()
        Dim results(0) As String
        Dim sl As New SortedList
        Dim info As DictionaryEntry
        Dim i As Integer
        Dim queryresult As Object
        Dim CurrentStringCollection As WMPLib.IWMPStringCollection


        results(0) = ""

        Try
            If artist Is Nothing Then artist = ""
            If genre Is Nothing Then genre = ""

            ' With no filter, answers from the cached AllAlbums without touching the media
            ' library, copying each entry's Value in the collection's enumeration order.
            If (artist = "") And (genre = "") Then
                If (AllAlbums.Count = 0) Then
                    Return results
                End If
                Dim j As Integer = 0
                ReDim results(AllAlbums.Count - 1)
                For Each info In AllAlbums
                    results(j) = info.Value
                    j = j + 1
                Next
                Return results
            End If


            queryresult = mpapp.mediaCollection.createQuery()
            If artist <> "" Then
                queryresult.addCondition("WM/AlbumArtist", "Equals", artist)
            End If

            If genre <> "" Then
                queryresult.addCondition("genre", "Equals", genre)
            End If

            ' Same two ORed groups as in LibGetTracksLocal, so an album matches on either artist
            ' field while genre applies to both.
            queryresult.BeginNextGroup()
            If artist <> "" Then
                queryresult.addCondition("Artist", "Equals", artist)
            End If

            If genre <> "" Then
                queryresult.addCondition("genre", "Equals", genre)
            End If

            ' Asks WMP for the distinct album attribute values of the matching audio items.
            CurrentStringCollection = mpapp.mediaCollection.getStringcollectionbyquery("album", queryresult, "audio", "", True)

            For i = 0 To CurrentStringCollection.count - 1
                ' Empty album names are skipped. The SortedList sorts the names by key and throws
                ' on a repeated key, which sends control to the catch with results still holding
                ' the single empty string.
                If (CurrentStringCollection.Item(i) <> "") Then
                    sl.Add(CurrentStringCollection.Item(i), CurrentStringCollection.Item(i))
                End If
            Next

            If sl.Count = 0 Then
                Return results
            End If

            Dim count As Integer = 0
            ' For example, three distinct albums fill results(0) to results(2) in sorted key
            ' order.
            ReDim results(sl.Count - 1)
            For Each info In sl
                results(count) = info.Value
                count = count + 1
            Next
        Catch ex As Exception
            hs.WriteLog("Media Player Error", "LibGetAlbums exception: " & ex.Message)
        End Try
        Return results
    End Function

    Private Function LibGetArtistsLocal(ByVal album As String, ByVal genre As String) As String()
        Dim results(0) As String
        Dim sl As New SortedList
        Dim info As DictionaryEntry
        Dim i As Integer
        Dim queryresult As Object
        Dim CurrentStringCollection As WMPLib.IWMPStringCollection

        results(0) = ""

        ' An empty artist cache returns the empty-string array at once, even when album or genre
        ' filters are given.
        If AllArtists.Count = 0 Then Return results

        Try
            If album Is Nothing Then album = ""
            If genre Is Nothing Then genre = ""

            If (album = "") And (genre = "") Then
                If (AllArtists.Count = 0) Then
                    Return results
                End If
                Dim j As Integer = 0
                ReDim results(AllArtists.Count - 1)
                For Each info In AllArtists
                    results(j) = info.Value
                    j = j + 1
                Next
                Return results
            End If

            ' Unlike the album lookup, this query has one group only. Values are read from the
            ' album-artist tag, so tracks carrying only an Artist tag contribute nothing.
            queryresult = mpapp.mediaCollection.createQuery()
            If album <> "" Then
                queryresult.addCondition("album", "Equals", album)
            End If

            If genre <> "" Then
                queryresult.addCondition("genre", "Equals", genre)
            End If

            CurrentStringCollection = mpapp.mediaCollection.getStringcollectionbyquery("WM/AlbumArtist", queryresult, "audio", "", True)

            For i = 0 To CurrentStringCollection.count - 1
                ' Empty names are skipped and the names are sorted, with the same repeated-key
                ' behaviour as in LibGetAlbumsLocal.
                If (CurrentStringCollection.Item(i) <> "") Then
                    sl.Add(CurrentStringCollection.Item(i), CurrentStringCollection.Item(i))
                End If
            Next

            If sl.Count = 0 Then Return results

            Dim count As Integer = 0
            ReDim results(sl.Count - 1)
            For Each info In sl
                results(count) = info.Value
                count = count + 1
            Next
        Catch ex As Exception
            hs.WriteLog("Media Player Error", "LibGetArtists exception: " & ex.Message)
        End Try
        Return results
    End Function

    Private Function LibGetPlaylistTracksLocal(ByVal playlist_name As String) As String()
        Dim count As Integer
        ' results stays Nothing until the ReDim, so a first playlist with no items yields Nothing
        ' rather than the empty-string array.
        Dim results() As String = Nothing
        If playlist_name Is Nothing Then
            ReDim results(0)
            results(0) = ""
            Return results
        End If
        ' getByName runs outside the Try, so an exception from it reaches the caller. Only the
        ' first playlist with that name is read.
        Dim playlists As WMPLib.IWMPPlaylistArray = mpapp.playlistCollection.getByName(playlist_name)
        Dim smartlist As WMPLib.IWMPPlaylist

        Try
            smartlist = playlists.Item(0)

            If (smartlist.count = 0) Then
                Return results
            End If
            ReDim results(smartlist.count - 1)
            For count = 0 To smartlist.count - 1
                results(count) = smartlist.Item(count).name
            Next
            If smartlist.count <= 1 Then
                If smartlist.Item(0).sourceURL.StartsWith("http:") Then
                End If
            End If
        Catch e As Exception
            hs.WriteLog("Media Player", "Error, could not get tracks for playlist: " & e.Message)
        End Try
        Return results

    End Function

    Private Sub MediaPlayerPlayPlaylist(ByVal playlist_name As String, ByVal track_name As String, ByVal TrackContains As Boolean, Optional ByVal Faux As Boolean = False, Optional playall As Boolean = False)
        Dim playlists As WMPLib.IWMPPlaylistArray = Nothing
        Dim smartlist As WMPLib.IWMPPlaylist
        Dim i As Integer = 0

        ' Nothing arguments become empty strings so the comparisons below need no null checks.
        If playlist_name Is Nothing Then playlist_name = ""
        If track_name Is Nothing Then track_name = ""

        Try

            ' Lookup failures are ignored here. playlists then stays Nothing, and the Item(0) call
            ' below lands in the outer catch, which logs it.
            Try
                playlists = mpapp.playlistCollection.getByName(playlist_name)
            Catch ex As Exception
            End Try

            smartlist = playlists.Item(0)

            If smartlist Is Nothing Then
                hs.WriteLog("Media Player Error", "Error attempting to play playlist, not found: " & playlist_name)
            Else

                Dim m As WMPLib.IWMPMedia3 = Nothing
                ' The chosen playlist becomes the player's current one before any item is picked,
                ' so the search below runs over it.
                mpapp.currentPlaylist = smartlist
                If track_name <> "" Then
                    ' The loop does not stop on a match, so the last matching item wins. With
                    ' track_name "Love", TrackContains True and items "Love Me" then "Lovely", m
                    ' ends as "Lovely".
                    For i = 0 To mpapp.currentPlaylist.count - 1
                        If (mpapp.currentPlaylist.item(i).name = track_name) OrElse (TrackContains AndAlso mpapp.currentPlaylist.item(i).name.Contains(track_name)) Then
                            m = mpapp.currentPlaylist.item(i)
                        End If
                    Next
                End If
                If (Not m Is Nothing) Then
                    mpapp.Ctlcontrols.playItem(m)
                Else
                    ' not found, just play first one
                    m = mpapp.currentPlaylist.item(0)
                    ' A first item whose source carries a scheme separator is started by setting
                    ' URL and calling play. Other items go through playItem.
                    If (m.sourceURL.Contains("://")) Then
                        mpapp.URL = m.sourceURL
                        mpapp.Ctlcontrols.play()
                    Else
                        mpapp.Ctlcontrols.playItem(m)
                    End If
                End If
                CurrentAlbumArtPath = Me(hs.GetAppPath & "\html\MediaPlayer\images\")

            End If
            ' Faux plays without raising the device triggers or status callbacks. This block sits
            ' outside the not-found check.
            If Not Faux Then
                ' The two device triggers fire first, then, once the track is current, the song,
                ' play-status and playlist callbacks.
                RaiseEvent DeviceTrigger("Playlist Change")
                RaiseEvent DeviceTrigger("Player Start Playing")
                UpdatePlayerStatus()
                PlayChangeNotifyCallback(player_status_change.SongChanged)
                PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)
                PlayChangeNotifyCallback(player_status_change.PlayList)
            End If
        Catch ex As Exception
            hs.WriteLog("Media Player Error", "Unable to play playlist: " & ex.Message)
        End Try
    End Sub

End Class
