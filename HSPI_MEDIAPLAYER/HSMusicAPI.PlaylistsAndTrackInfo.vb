' Builds and edits the media player's library view. LoadLib fills sorted lists of album artists,
' albums, genres and playlists. The Local methods add, remove and skip tracks and delete playlists
' directly on mpapp, reporting outcomes through a ByRef result string or change notifications.
' Most public members put a request into an MPAPPQItem, pass it to QueueAndWaitForMPQueue and then
' read the answer from fields of that same item. Artwork lookup writes a cover image into a folder
' and caches the answer per media source URL in LastRawArtworkFile and LastCurrentArtworkFile.
Imports System.Drawing
Imports System.IO

Partial Public Class HSMusicAPI
    Inherits MarshalByRefObject

    Private Sub LoadLib()
        'iterate through all tracks and populate collections for artists, albums and genres
        Dim i, x As Integer
        Dim curItem As WMPLib.IWMPMedia3
        Dim tArray As WMPLib.IWMPMedia3() = Nothing
        x = 0
        ' gLoading stays True for the whole scan and is reset at the end even when the outer Try
        ' catches an error, because the reset sits after the Try block.
        gLoading = True

        'clear out our static library
        AllAlbums = New SortedList
        ' The four lists are replaced, not cleared, so a rescan never mixes old and new entries.
        AllArtists = New SortedList
        AllGenres = New SortedList
        AllPlaylists = New SortedList

        Dim colAll As WMPLib.IWMPPlaylist
        Dim plItem As WMPLib.IWMPPlaylist

        Try
            Dim ItemInfo As String
            hs.writelog("Media Player", "Getting track information...")
            colAll = mpapp.mediaCollection.getAll

            For i = 0 To colAll.count - 1
                Try
                    ' Playlist entries in the media collection are skipped here; playlists are
                    ' gathered separately from playlistCollection below.
                    If colAll.Item(i).getItemInfo("MediaType") <> "playlist" Then

                        ItemInfo = colAll.Item(i).getItemInfo("WM/AlbumArtist")
                        If ItemInfo = "" Then ItemInfo = "Unknown"
                        Try
                            ' SortedList.Add throws on a duplicate key, and the empty Catch
                            ' swallows it, so each name is kept once. For example, ten tracks by
                            ' one album artist leave a single entry. Blank tags are stored under
                            ' "Unknown".
                            AllArtists.Add(ItemInfo, ItemInfo)
                        Catch ex As Exception
                        End Try

                        ItemInfo = colAll.Item(i).getItemInfo("album")
                        If ItemInfo = "" Then ItemInfo = "Unknown"
                        Try
                            AllAlbums.Add(ItemInfo, ItemInfo)
                        Catch ex As Exception
                        End Try

                        ItemInfo = colAll.Item(i).getItemInfo("genre")
                        If ItemInfo = "" Then ItemInfo = "Unknown"
                        Try
                            AllGenres.Add(ItemInfo, ItemInfo)
                        Catch ex As Exception
                        End Try

                    End If
                Catch ex As Exception
                    ' A failure on one item is logged and the loop moves on, so one bad track does
                    ' not stop the scan.
                    hs.WriteLog("Media Player", "Error adding track: " & colAll.Item(i).name & " ->" & ex.Message)
                End Try
            Next

            Dim plCol As WMPLib.IWMPPlaylistArray
            plCol = mpapp.playlistCollection.getAll
            For i = 0 To plCol.count - 1
                plItem = plCol.Item(i)
                If plItem IsNot Nothing Then
                    ItemInfo = plItem.name
                    ' Playlists are keyed by their index as a string, not by name, so duplicate
                    ' names do not collide. Because the keys sort as text, key "10" comes before
                    ' "2".
                    AllPlaylists.Add(i.ToString, ItemInfo)
                End If
            Next

            ' The library size is taken from a fresh getAll call, so it counts every media
            ' collection item, playlist entries included, not just the tracks that were added to
            ' the lists.
            gLibSize = mpapp.mediaCollection.getAll.count

            hs.writelog("Media Player", "Done getting track information")

        Catch ex As Exception
            If gIOEnabled Then
                hs.WriteLog("Media Player", "Error adding tracks: " & ex.Message)
            End If
        End Try

        gLoading = False
    End Sub

    Private Sub AddTrackToCurrentPlaylistLocal(ByVal artist As String, ByVal album As String, ByVal track As String)
        'Adds a track to the user view of Current Playlist.  This track shows up in the bottom of the playlist and must be moved
        'by drag and drop in the player.

        If mpapp.currentPlaylist Is Nothing Then Exit Sub

        Dim query As Object
        Dim myPlaylist As WMPLib.IWMPPlaylist

        ' The query is built through late binding on Object, so a misspelled method name fails
        ' only at run time.
        query = CType(mpapp.mediaCollection, Object).createQuery

        ' Conditions added within one group must all match; beginNextGroup starts a second group
        ' that is ORed with the first. A track is therefore found when its album artist or its
        ' track artist equals the given artist, with album and title also matching. Empty
        ' arguments add no condition.
        If artist <> "" Then query.addCondition("WM/AlbumArtist", "Equals", artist)

        If album <> "" Then query.addCondition("album", "Equals", album)

        If track <> "" Then query.addCondition("Title", "Equals", track)

        query.beginNextGroup()

        If artist <> "" Then query.addCondition("Artist", "Equals", artist)

        If album <> "" Then query.addCondition("album", "Equals", album)

        If track <> "" Then query.addCondition("Title", "Equals", track)

        myPlaylist = CType(mpapp.mediaCollection, Object).getPlaylistByQuery(query, "audio", "", False)

        If Not myPlaylist Is Nothing Then
            If myPlaylist.count > 0 Then
                ' Only the first match is appended, even when the query returns several tracks.
                mpapp.currentPlaylist.appendItem(myPlaylist.Item(0))
                PlayChangeNotifyCallback(player_status_change.PlayList)
            End If
        End If

    End Sub

    ''' <summary>
    ''' On return, result is "" on success or otherwise an error message; callers should check it
    ''' instead of expecting an exception.
    ''' </summary>
    Private Sub PlayListAddTrackLocal(ByVal playlist_name As String, ByVal track_name As String, ByRef result As String, Optional ByVal Album As String = "")
        Dim pls As WMPLib.IWMPPlaylistArray = mpapp.playlistCollection.getAll
        Dim say As Integer
        Dim pl As WMPLib.IWMPPlaylist
        Dim trk As WMPLib.IWMPMedia3
        Dim i As Integer
        Dim colAll As WMPLib.IWMPPlaylist

        Try
            For say = 0 To pls.count - 1
                pl = pls.Item(say)
                ' Playlist names are compared exactly and case-sensitively; only the first
                ' playlist with that name is searched.
                If pl.name = playlist_name Then
                    'find track
                    colAll = mpapp.mediaCollection.getAll()
                    For i = 0 To colAll.count - 1
                        trk = colAll.Item(i)
                        ' Track names are trimmed and compared case-insensitively, but the
                        ' optional album must match WM/AlbumTitle exactly. Or evaluates both
                        ' sides, so getItemInfo is called even when Album is empty.
                        If trk.name.Trim.ToLower = track_name.Trim.ToLower AndAlso (Album = "" Or Album = trk.getItemInfo("WM/AlbumTitle")) Then
                            Try
                                'do item
                                pl.appendItem(trk)
                            Catch ex As Exception
                                result = "Error adding track to playlist:" & ex.Message
                                Exit Sub
                            End Try
                            ' The notification is sent only after appendItem succeeds, so a failed
                            ' append reports an error and no change.
                            PlayChangeNotifyCallback(player_status_change.PlayList)
                            result = ""
                            Exit Sub
                        End If
                    Next
                    ' Reached when the named playlist exists but no library track matched; later
                    ' playlists with the same name are not tried.
                    result = "Unable to find requested track: " & track_name
                    Exit Sub

                End If
            Next
            result = "Unable to find playlist " & playlist_name

        Catch ex As Exception
            result = "Error while addding track to playlist: " & ex.Message
        End Try
    End Sub

    Private Sub PlayListDeleteTrackLocal(ByVal playlist_name As String, ByVal track_name As String, ByRef result As String, Optional ByVal album As String = "")
        Dim pls As WMPLib.IWMPPlaylistArray = mpapp.playlistCollection.getAll
        Dim say As Integer
        Dim pl As WMPLib.IWMPPlaylist
        Dim trk As WMPLib.IWMPMedia3
        Dim i As Integer

        Try
            For say = 0 To pls.count - 1
                pl = pls.Item(say)
                If pl.name = playlist_name Then
                    'find track
                    For i = 0 To pl.count - 1
                        trk = pl.Item(i)
                        If trk.name.Trim.ToLower = track_name.Trim.ToLower AndAlso (album = "" Or album = trk.getItemInfo("WM/AlbumTitle")) Then
                            'do item
                            Try
                                pl.removeItem(trk)
                            Catch ex As Exception
                                result = "Error deleting track from playlist:" & ex.Message
                                Exit Sub
                            End Try
                            result = ""
                            Exit Sub
                        End If
                    Next
                    result = "Unable to find requested track: " & track_name
                    Exit Sub
                End If
            Next
            result = "Unable to find playlist " & playlist_name
        Catch ex As Exception
            result = "Error: " & ex.Message
        End Try

    End Sub

    Private Sub PlayListDeletePlaylistLocal(ByVal playlist_name As String, ByRef result As String)
        Dim pls As WMPLib.IWMPPlaylistArray = mpapp.playlistCollection.getAll
        Dim say As Integer
        Dim colCur As WMPLib.IWMPPlaylist
        Dim pc As WMPLib.IWMPPlaylistCollection
        pc = mpapp.playlistCollection

        Try
            For say = 0 To pls.count - 1
                colCur = pls.Item(say)

                If colCur.name = playlist_name Then

                    ' The playlist is flagged as deleted and removed from the collection. The
                    ' local reference is still held, so clear then empties its items before
                    ' success is reported.
                    pc.setDeleted(colCur, True)
                    pc.remove(colCur)

                    colCur.clear()
                    result = ""
                    Exit Sub
                End If

            Next
        Catch ex As Exception
            result = "Error in PlayListDeletePlayList" & ex.Message
            Exit Sub
        End Try

        ' Reached only when the loop finishes without a match; the Catch path has already exited
        ' with its own message.
        result = "Unable to find playlist " & playlist_name

    End Sub

    Private Sub SkipToTrackName(ByVal track_name As String)
        Dim i As Integer
        Dim curPlaylist As WMPLib.IWMPPlaylist

        Try
            curPlaylist = mpapp.currentPlaylist
            If curPlaylist Is Nothing Then Exit Sub
            For i = 0 To curPlaylist.count - 1
                ' The argument is trimmed and both sides are uppercased, but the item's name is
                ' not trimmed, so a stored name with trailing spaces never matches.
                If (curPlaylist.Item(i).name).ToUpper = (track_name.Trim.ToUpper) Then
                    ' After playing the item, status is refreshed first so that listeners reacting
                    ' to the trigger and the two notifications read the new track. Any exception
                    ' is swallowed silently.
                    mpapp.Ctlcontrols.playItem(curPlaylist.Item(i))
                    UpdatePlayerStatus() 'update our current info

                    RaiseEvent DeviceTrigger("Player Start Playing")

                    PlayChangeNotifyCallback(player_status_change.SongChanged)
                    PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)

                    Exit Sub
                End If
            Next
        Catch ex As Exception
        End Try

    End Sub

    Private Sub SkipToTrackNumber(ByVal track_num As Integer)
        Dim i As Integer
        Dim curPlaylist As WMPLib.IWMPPlaylist

        Try
            curPlaylist = mpapp.currentPlaylist
            If curPlaylist Is Nothing Then Exit Sub
            ' track_num is 1-based. For example, 3 plays Item(2), and a value above count does
            ' nothing at all.
            If track_num <= curPlaylist.count Then
                For i = 0 To curPlaylist.count - 1
                    If i + 1 = track_num Then
                        mpapp.Ctlcontrols.playItem(curPlaylist.Item(i))
                        UpdatePlayerStatus() 'update our current info
                        Exit For
                    End If
                Next

                ' The trigger and notifications are raised after the loop whenever the count check
                ' passed.
                RaiseEvent DeviceTrigger("Player Start Playing")

                PlayChangeNotifyCallback(player_status_change.SongChanged)
                PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)

            End If
        Catch ex As Exception
        End Try

    End Sub

    Public Sub AddTrackToCurrentPlaylist(ByVal artist_name As String, ByVal album_name As String, ByVal track_name As String)
        Dim mqi As New MPAPPQItem
        mqi.command = mp_command_types.add_track_to_playlist
        mqi.artist = artist_name
        mqi.album = album_name
        mqi.track_name = track_name
        ' The call blocks until the queued command is handled, so by the time this returns the
        ' track has been added or the attempt has failed.
        QueueAndWaitForMPQueue(mqi)
    End Sub

    Public Function GetCurrentPlaylistTracks() As String()
        Dim mqi As New MPAPPQItem
        mqi.command = mp_command_types.get_currentplaylist_tracks
        QueueAndWaitForMPQueue(mqi)

        ' tracks is filled in by whatever handles the queued command; it is read only after the
        ' wait returns.
        Return (mqi.tracks)
    End Function

    Public Sub ClearCurrentPlaylist()
        Dim mqi As New MPAPPQItem
        mqi.command = mp_command_types.clear_currentplaylist
        QueueAndWaitForMPQueue(mqi)
    End Sub

    Public ReadOnly Property CTComposer As String
        Get
            Try
                Dim mqi As New MPAPPQItem
                mqi.command = mp_command_types.track_iteminfo
                ' Asks for the current track's WM/Composer value; any failure in queueing gives
                ' "".
                mqi.ItemInfoToGet = "WM/Composer"
                QueueAndWaitForMPQueue(mqi)

                Return (mqi.result)
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property CurrentArtworkFile(Optional ByVal sPath As String = "") As String
        Get
            Try

                ' A supplied folder is normalised to end in one backslash. For example, "C:\art"
                ' becomes "C:\art\", GetDirectoryName gives "C:\art", and the final result is
                ' again "C:\art\". With no folder, the images folder under hs.GetAppPath is used.
                If sPath <> "" Then
                    'if they pass a path use it
                    If sPath.EndsWith("\") Or sPath.EndsWith("/") Then
                        'do nothing here
                    Else
                        'append trailing backslash
                        sPath = sPath & "\"
                    End If
                    sPath = Path.GetDirectoryName(sPath) & "\"
                Else

                    sPath = hs.GetAppPath & "\html\MediaPlayer\images\"
                End If


                'check if we already have the correct path fo this file, and if so just return it.  If not this track is differnt
                ' so update our cached items
                Dim sCurrentMediaSourceURL As String = ""
                Try
                    sCurrentMediaSourceURL = Me.gCurrentMediaSourceURL
                Catch ex As Exception
                    sCurrentMediaSourceURL = ""
                End Try

                If sCurrentMediaSourceURL Is Nothing Then sCurrentMediaSourceURL = ""
                ' The cache is keyed only on the source URL, so a repeat call for the same track
                ' returns the earlier path even when a different sPath is passed.
                If sCurrentMediaSourceURL = LastRawArtworkFile And LastRawArtworkFile <> "" Then
                    Return (LastCurrentArtworkFile)
                Else
                    ' The URL is recorded before any work, so a lookup that fails still counts as
                    ' done and is not retried for that track.
                    LastRawArtworkFile = sCurrentMediaSourceURL
                    If sCurrentMediaSourceURL <> "" Then
                        'we have something to work with

                        Dim AlbumArtFile As String = ""
                        Dim FileName As String = ""
                        ' The output name embeds GetLastFP's value.
                        Dim sfile1 As String = "CoverMP" & GetLastFP().ToString & ".jpg"

                        'Check the path structure of kaleidescape, since we'll be using that often.  If that fails, we'll try another way in a little bit
                        Try
                            ' First choice is a sidecar file beside the media, named from
                            ' gCurrentMediaCollectionID; if it is absent or the path is bad,
                            ' embedded art is tried instead.
                            AlbumArtFile = Path.Combine(Path.GetDirectoryName(sCurrentMediaSourceURL), String.Format("AlbumArt_{0}_Large.jpg", gCurrentMediaCollectionID))

                            If Not File.Exists(AlbumArtFile) Then
                                AlbumArtFile = ""
                            End If
                        Catch ex As Exception
                            AlbumArtFile = ""
                        End Try

                        'Delete all CoverMP.jpg files in existence
                        Try
                            ' Every earlier CoverMP* file in the target folder is deleted before a
                            ' new one is written, so at most one cover is left there. Delete
                            ' errors are ignored.
                            For Each sFile As String In My.Computer.FileSystem.GetFiles(sPath, FileIO.SearchOption.SearchTopLevelOnly, "CoverMP*.*")
                                File.Delete(sFile)
                            Next
                        Catch ex As Exception

                        End Try

                        If AlbumArtFile = "" Then
                            'extract id3 tag embedded album art
                            Dim TagLibFile As TagLib.File
                            Try
                                TagLibFile = TagLib.File.Create(sCurrentMediaSourceURL)

                            Catch ex As Exception
                                LastCurrentArtworkFile = sPath & "noart.jpeg"
                                Return (sPath & "noart.jpeg")
                            End Try

                            If Not (TagLibFile Is Nothing) Then
                                ' The code goes on only if the file has an ID3v2 tag, but the
                                ' pictures are read from the combined Tag, which can include other
                                ' tag types.
                                Dim theaftag As TagLib.Id3v2.Tag = TagLibFile.GetTag(TagLib.TagTypes.Id3v2)

                                If Not (theaftag Is Nothing) Then

                                    Dim theframe As TagLib.Id3v2.AttachedPictureFrame = Nothing

                                    ' CoverPic starts at 0, so when no picture is marked
                                    ' FrontCover, the first picture is used.
                                    If (TagLibFile.Tag.Pictures.Length >= 1) Then
                                        Dim CoverPic As Integer
                                        Dim ThisPic As Integer
                                        For ThisPic = 0 To UBound(TagLibFile.Tag.Pictures)
                                            If (TagLibFile.Tag.Pictures(ThisPic).Type = TagLib.PictureType.FrontCover) Then
                                                CoverPic = ThisPic
                                                Exit For
                                            End If
                                        Next

                                        Dim buff() As Byte = TagLibFile.Tag.Pictures(CoverPic).Data.Data
                                        ' Decoding the bytes with Image.FromStream checks that
                                        ' they form an image. A decode failure here is outside the
                                        ' inner Try, so it reaches the outer Catch, which logs it
                                        ' and returns "".
                                        Dim i1 As Image = Image.FromStream(New MemoryStream(buff))

                                        Try
                                            ' The picture's own bytes, written by the framework's file IO (GDI+ under Mono
                                            ' takes the path's backslashes literally).
                                            If Not (i1 Is Nothing) Then File.WriteAllBytes(sPath & sfile1, buff)
                                        Catch ex As Exception

                                        End Try

                                        ' The path is cached and returned even if the write in the
                                        ' Try above failed.
                                        LastCurrentArtworkFile = sPath & sfile1
                                        Return (sPath & sfile1)
                                    End If

                                End If
                            End If

                        End If


                        ' Reached with no sidecar file and no usable embedded picture, for example
                        ' a file with no ID3v2 tag or no pictures.
                        If AlbumArtFile = "" Then GoTo noalbumart

                        Try
                            ' Copy does not overwrite, but the CoverMP* cleanup above normally
                            ' leaves no file with this name; any copy error returns the no-art
                            ' image.
                            File.Copy(AlbumArtFile, sPath & sfile1)
                            File.SetAttributes(sPath & sfile1, FileAttributes.Normal) 'We do this because the source may be read only
                        Catch ex As Exception
                            LastCurrentArtworkFile = sPath & "noart.jpeg"
                            Return (sPath & "noart.jpeg")
                        End Try

                        LastCurrentArtworkFile = sPath & sfile1
                        Return (sPath & sfile1)
                    End If
                End If

noalbumart:

                ' Also reached when the source URL is empty, so callers always get a path unless
                ' an unexpected error occurs.
                LastCurrentArtworkFile = sPath & "noart.jpeg" 'Make sure we return the no cover image
                Return (sPath & "noart.jpeg")

            Catch ex As Exception
                hs.WriteLog("Media Player", "Error building album artwork file: " & ex.Message)
                Return ("")
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The current track's artwork file, made in the folder sPath (see CurrentArtworkFile).
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal sPath As String) As String
        Get
            ' Allows an indexer call such as obj(folder) to return the artwork path for the
            ' current track.
            Return CurrentArtworkFile(sPath)
        End Get
    End Property

    Public Property PlayerPosition() As Integer
        Get
            Try
                Dim mqi As New MPAPPQItem
                mqi.command = mp_command_types.get_player_position
                QueueAndWaitForMPQueue(mqi)

                ' CInt rounds to the nearest even integer on halves, so 12.5 becomes 12 and 13.5
                ' becomes 14.
                Dim myreturn As Integer = CInt(mqi.result_dbl)


                Return (myreturn)

            Catch ex As Exception
                Return (0) 'Silent Fail
            End Try
        End Get
        Set(ByVal value As Integer)
            Try
                Dim mqi As New MPAPPQItem
                mqi.command = mp_command_types.set_player_position
                mqi.set_val_int = value
                ' The setter uses QueueItem and does not wait, so the new position may not have
                ' taken effect when the setter returns; errors are ignored.
                QueueItem(mqi)
            Catch ex As Exception
            End Try
        End Set
    End Property

    Public Property LastPlayInfo() As LastMusic
        Get
            ' When nothing was playing, each read replaces the stored value with a fresh LastMusic
            ' set to mode 11, so earlier details are dropped.
            If LastPlay.WasPlaying = False Then
                LastPlay = New LastMusic
                LastPlay.iMode = 11 'Mode 11 means Music          
            End If
            Return (LastPlay)
        End Get
        Set(ByVal value As LastMusic)
            LastPlay = value
        End Set
    End Property

    ''' <summary>
    ''' Wrapper function for playerstate.  Returns a player_state_values value.
    ''' </summary>
    ''' <returns>Player state</returns>
    ''' <remarks></remarks>
    Public Function PlayerState() As player_state_values
        Try
            Dim mqi As New MPAPPQItem
            mqi.command = mp_command_types.player_state
            QueueAndWaitForMPQueue(mqi)

            ' On an exception the function ends without a Return, so the caller gets the enum's
            ' default zero value.
            Return (CType(mqi.result_int, player_state_values))
        Catch ex As Exception
        End Try

    End Function

    Public ReadOnly Property CurrentStreamTitle() As String
        Get
            ' Returns a cached field without querying the player; it is only as current as the
            ' code that last set it.
            Return (gCurrentStreamTitle)
        End Get
    End Property

    ''' <summary>
    ''' No type is declared, so this returns Object: the player's current media item, or Nothing if
    ''' reading it throws.
    ''' </summary>
    Public ReadOnly Property CurrentTrackInfo()
        Get
            Try
                Return mpapp.currentMedia
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property CurrentArtworkCollection()
        Get
            Try
                ' Always logs this message and returns Nothing.
                hs.WriteLog("Media Player", "Error: This function is not supported in Media Player.")
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property CurrentTrack() As String
        Get
            Return (gCurrentTrack)
        End Get
    End Property


    ''' <summary>
    ''' The name of the player's current playlist ("" for one made from a selection).
    ''' </summary>
    Public ReadOnly Property Playlist() As String
        Get
            Try
                ' Read directly from mpapp instead of through the queue; an error, such as having
                ' no current playlist, gives "".
                Return mpapp.currentPlaylist.name
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property CurrentAlbum() As String
        Get
            ' Like CurrentTrack and CurrentArtist, this returns a cached value set elsewhere and
            ' never queries the player.
            Return (gCurrentAlbum)
        End Get
    End Property

    Public ReadOnly Property CurrentArtist() As String
        Get
            Return (gCurrentArtist)
        End Get
    End Property

End Class
