' Drives the iTunes COM application as a music player, sending most of its COM calls through one
' worker thread; CurrentArtworkFile, CurrentTrackInfo and CheckLibChange are among the exceptions.
' Init starts MPAppThreadProc. That thread creates the shared iTunes object, parses the library
' XML into Track records and sorted name lists, and restores saved settings. It then loops without
' end, draining a synchronized queue of MPAPPQItem requests and refreshing cached status. Public
' members fill an MPAPPQItem and then either enqueue it and return (QueueItem) or block until the
' worker marks it done (QueueAndWaitForMPQueue). HandleQueueItem dispatches each command, mostly
' to the private *Local methods, and writes results back into the item. An artist, album, genre or
' playlist selection plays by rebuilding a temporary playlist named "HSTEMP" and starting it,
' while the parsed name lists also feed the voice-command events and lookup tables.
Imports iTunesLib
Imports System.Threading
Imports System.IO
Imports System.Xml
Imports System.Windows.Forms

''' <summary>
''' Deriving from MarshalByRefObject lets a caller in another application domain use this object
''' through a proxy rather than a copy. State lives in instance fields, except the COM object, which
''' is Shared.
''' </summary>
<Serializable()> _
Public Class HSMusicAPI
    Inherits MarshalByRefObject
    Implements MusicAPI

#Region "COM Variable Declaration"
    ''' <summary>
    ''' The single iTunes COM object, created on the worker thread by MPAppThreadProc and Nothing
    ''' until then. It is Shared so the nested Track class can reach it from GetTrack without
    ''' needing an outer instance.
    ''' </summary>
    Private Shared itunes As iTunesLib.iTunesApp
#End Region

#Region "Events"
    Public Event TrackPlay()
    ''' <summary>
    ''' Raised from PlayChangeNotifyCallback with this instance as Sender. Handlers run on whichever
    ''' thread produced the change, which is often the worker thread.
    ''' </summary>
    Public Event PlayChangeNotify(ByVal ChangeType As player_status_change, ByRef Sender As HSMusicAPI)
    Private bTrackStop As Boolean = False
    ''' <summary>
    ''' Raised with the fixed names "Track Change", "Playlist Change", "Player Start Playing" and
    ''' "Player Stop", chosen in PlayChangeNotifyCallback.
    ''' </summary>
    Public Event DeviceTrigger(ByVal trigger_name As String)
#End Region

    ''' <summary>
    ''' Name lists built while parsing the library. Key and value are the same string, so a second
    ''' Add of a name throws and is swallowed, leaving one sorted entry per distinct name. LoadLib
    ''' replaces these with new empty lists before each parse.
    ''' </summary>
    Public AllAlbums As New SortedList
    Public AllArtists As New SortedList

    Public AllGenres As New SortedList
    ''' <summary>
    ''' Filled by LoadLib from the first iTunes source, without the temporary "HSTEMP" list.
    ''' LibGetPlaylists, SetPlaylists and UpdateVR read it without contacting iTunes.
    ''' </summary>
    Public AllPlaylists As New SortedList

    ''' <summary>
    ''' One library entry taken from the XML file, holding only the fields the filters compare.
    ''' PIDHigh and PIDLow are the first and last eight hex digits of the 16-digit persistent ID,
    ''' each parsed as a signed 32-bit value.
    ''' </summary>
    Public Class Track
        Public Name As String
        Public Album As String
        Public Artist As String
        Public Genre As String
        Public ID As Integer
        Public PIDHigh As Integer
        Public PIDLow As Integer

        ''' <summary>
        ''' Resolves the parsed entry back to the live COM track by persistent ID through the shared
        ''' iTunes object. It works only once that object exists, and it makes its COM call on the
        ''' calling thread.
        ''' </summary>
        Public Function GetTrack() As iTunesLib.IITTrack
            Return itunes.LibraryPlaylist.Tracks.ItemByPersistentID(PIDHigh, PIDLow)
        End Function

    End Class

    ''' <summary>
    ''' Fixed-capacity ring buffer: Add writes at head and Remove reads at tail, and both wrap to
    ''' zero at Size. When full, Add discards the new item; when empty, Remove returns Nothing.
    ''' Example with Size 3: adding A, B and C leaves head at 0 and Count at 3, a fourth Add is
    ''' dropped, and Remove then returns A and moves tail to 1.
    ''' </summary>
    Private Class MyQ
        Private items() As Object
        Private head As Integer
        Private tail As Integer
        Public Count As Integer
        Public Size As Integer

        Public Sub Add(ByVal item As Object)
            If Count = Size Then Exit Sub
            items(head) = item
            head += 1
            If head = Size Then head = 0
            Count += 1
        End Sub

        Public Function Remove() As Object
            If Count = 0 Then Return Nothing
            Remove = items(tail)
            tail += 1
            If tail = Size Then tail = 0
            Count -= 1
            Return Remove
        End Function

        ''' <summary>
        ''' ReDim takes an upper bound, so the array has NumItems + 1 slots, of which Add and Remove
        ''' touch only indices 0 to Size - 1.
        ''' </summary>
        Public Sub New(ByVal NumItems As Integer)
            ReDim items(NumItems)
            Size = NumItems
        End Sub

    End Class

    ''' <summary>
    ''' Parsed tracks in file order. GenerateTrack can return Nothing when the reader runs out, so
    ''' every loop over this list skips Nothing entries.
    ''' </summary>
    Private library As New System.Collections.Generic.List(Of Track)()
    Public bNoPLDupes As Boolean = True
    ''' <summary>
    ''' Counter for exported cover image names. It is restored from the ini file at start-up, and
    ''' GetLastFP bumps and saves it before each export.
    ''' </summary>
    Public LastFP As Integer = 0

    Public ReadOnly Property APIInstance() As Integer Implements MusicAPI.APIInstance
        Get
            Return mvarAPIInstance
        End Get
    End Property


    Public ReadOnly Property APIName() As String Implements MusicAPI.APIName
        Get
            Return mvarAPIName
        End Get
    End Property


    ''' <summary>
    ''' The getter exports artwork through CurrentArtworkFile on each read, and the setter discards
    ''' its value. Assignments such as CurrentAlbumArtPath = CurrentArtworkFile(...) elsewhere
    ''' therefore matter only for the side effect of evaluating the right-hand side.
    ''' </summary>
    Public Property CurrentAlbumArtPath() As String
        Get
            Return CurrentArtworkFile(hs.GetAppPath & "\html\iTunes\images\")
        End Get
        Set(ByVal Value As String)
            'do nothing
        End Set
    End Property

    ''' <summary>
    ''' True after a pause issued through this class. player_resume acts only while it is set, and
    ''' play, stop, set_url and resume clear it.
    ''' </summary>
    Private gPlayerPaused As Boolean

    Private PauseCheckThread As Threading.Thread
    Public LastPlay As New LastMusic
    Private CurrentTrackIndex As Integer
    Private HSPlaying As Boolean
    ''' <summary>
    ''' True while ReloadLib is parsing. It is exposed as LibLoading and makes CheckLibChange report
    ''' no change until loading ends.
    ''' </summary>
    Private gLoading As Boolean
    Public load_message_interval As Integer = 500
    Public load_message As Boolean = True
    ''' <summary>
    ''' Counts captured by LoadLib that CheckLibChange compares with live iTunes counts. gLibSize is
    ''' the COM library track count, and gPlaylistsSize is the number of distinct playlist names
    ''' kept.
    ''' </summary>
    Private gLibSize As Integer
    Private gPlaylistsSize As Integer
    ''' <summary>
    ''' Repeat and shuffle choices are kept here and written to an iTunes playlist only when a
    ''' playlist is started or a set_repeat or set_shuffle command runs, because in the iTunes
    ''' object model they are properties of a playlist.
    ''' </summary>
    Private gRepeatMode As repeat_modes
    Private gShuffle As Boolean
    ''' <summary>
    ''' Unsynchronized backing store; access goes through the MPAPPQ wrapper.
    ''' </summary>
    Private MPAPPQ_Real As New System.Collections.Queue
    ''' <summary>
    ''' Synchronized wrapper over MPAPPQ_Real, created by the worker only after the COM object
    ''' exists. QueueItem silently discards items while this is still Nothing.
    ''' </summary>
    Private MPAPPQ As Queue
    ''' <summary>
    ''' Its name, "iTunes Access", is how QueueAndWaitForMPQueue recognises calls made on the worker
    ''' itself.
    ''' </summary>
    Private MPAPPThread As Threading.Thread

    'internal data for iTunes API
    Private InitDone As Boolean
    ''' <summary>
    ''' Cached values read by CurrentStreamTitle, CurrentTrack, PlayerMute, CurrentAlbum and
    ''' CurrentArtist without any COM call. UpdatePlayerStatus refreshes them every two seconds
    ''' while the worker loop is idle, and also after each batch of commands or a player state
    ''' change, so a read can lag the player slightly.
    ''' </summary>
    Private gCurrentStreamTitle As String
    Private gCurrentTrack As String
    Private gPlayerMute As Boolean

    Private gCurrentAlbum As String
    Private gCurrentArtist As String
    Private gCurrentMediaSourceURL As String
    Private gCurrentMediaCollectionID As String

    Private LastCurrentArtworkFile As String = ""
    Private LastRawArtworkFile As String = ""

    Private mvarAPIInstance As Integer
    ''' <summary>
    ''' Default name, replaced by whatever the constructor receives.
    ''' </summary>
    Private mvarAPIName As String = "iTunes"

#Region "Initializers"

    ''' <summary>
    ''' Only records identity; no thread or COM object exists until Init is called.
    ''' </summary>
    Public Sub New(ByVal APIInstance As Integer, ByVal APIName As String)
        mvarAPIInstance = APIInstance
        mvarAPIName = APIName
    End Sub

#End Region

#Region "Initializer/Shutdown"
    ''' <summary>
    ''' Starts the worker thread and returns an empty string at once, before iTunes is connected or
    ''' the library loaded; a failure to start the thread is logged, not returned. Queued calls made
    ''' before the worker sets up MPAPPQ are discarded.
    ''' </summary>
    Friend Function Init() As String
        Try

            MPAPPThread = New Threading.Thread(AddressOf MPAppThreadProc)
            MPAPPThread.Name = "iTunes Access"
            MPAPPThread.Start()
        Catch ex As Exception
            hs.WriteLog("iTunes", "Error creating iTunes thread: " & ex.Message)
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Stops the pause-check thread if one is running.
    ''' </summary>
    Friend Sub Shutdown()
        KillPCThread()
    End Sub

#End Region

#Region "Internal Functions"


    ''' <summary>
    ''' Reads the body of the Tracks dictionary. The reader arrives just past the "Tracks" key. Each
    ''' key element at depth 3 is taken as a track's ID key, and the three reads step over its text
    ''' and end tag to land on that track's dict, whose contents GenerateTrack consumes. The loop
    ''' then carries on to the end of the document, acting only on depth-3 key elements.
    ''' </summary>
    Private Sub GenerateLibrary(ByRef xml As XmlReader)
        Dim t As Track
        While xml.Read
            ' Depth 3 is the level of the per-track keys; deeper nodes are a track's own fields
            ' and are left to GenerateTrack.
            If xml.Depth > 2 AndAlso xml.Depth <= 3 Then
                Select Case xml.NodeType
                    Case XmlNodeType.Element
                        If xml.Name = "key" Then
                            xml.Read()
                            xml.Read()
                            xml.Read()
                            t = GenerateTrack(xml)
                            library.Add(t)
                        End If

                End Select
            End If

        End While
    End Sub

    ''' <summary>
    ''' Collects one track's fields from its dict. Each field is a key element followed by a value
    ''' element: the first read gives the key's text, and three more pass the key's end tag and the
    ''' value's start tag to reach the value text. The track is returned when the reader climbs back
    ''' to depth 3 or above, which ends this dict, and Nothing is returned only if the document ends
    ''' first.
    ''' </summary>
    Private Function GenerateTrack(ByRef xml As XmlReader) As Track
        Dim t As New Track
        While xml.Read
            If xml.Depth <= 3 Then
                Return t
            End If
            Select Case xml.NodeType
                Case XmlNodeType.Element
                    ' Only key elements start a field. Value elements seen here belong to keys
                    ' that matched no case below, and the loop simply reads past them.
                    If xml.Name <> "key" Then Continue While
                    xml.Read()
                    Select Case xml.Value
                        Case "Track ID"
                            xml.Read()
                            xml.Read()
                            xml.Read()
                            ' Assigned through an implicit String-to-Integer conversion, so a
                            ' non-numeric value throws and ends the whole parse in LoadLib's
                            ' handler.
                            t.ID = xml.Value
                        Case "Name"
                            xml.Read()
                            xml.Read()
                            xml.Read()
                            t.Name = xml.Value
                        Case "Genre"
                            xml.Read()
                            xml.Read()
                            xml.Read()
                            t.Genre = xml.Value
                            Try
                                ' A second Add of a name already present throws; swallowing it
                                ' keeps the list distinct while the track still records its genre.
                                AllGenres.Add(xml.Value, xml.Value)
                            Catch ex As Exception
                            End Try
                        Case "Album"
                            xml.Read()
                            xml.Read()
                            xml.Read()
                            t.Album = xml.Value
                            Try
                                AllAlbums.Add(xml.Value, xml.Value)
                            Catch ex As Exception
                            End Try
                        Case "Artist"
                            xml.Read()
                            xml.Read()
                            xml.Read()
                            t.Artist = xml.Value
                            Try
                                AllArtists.Add(xml.Value, xml.Value)
                            Catch ex As Exception
                            End Try
                        Case "Persistent ID"
                            xml.Read()
                            xml.Read()
                            xml.Read()
                            ' The persistent ID is 16 hex digits split into two 8-digit halves.
                            ' Example: "0123456789ABCDEF" gives PIDHigh 19088743 and PIDLow
                            ' -1985229329, since Convert.ToInt32 with base 16 reads 89ABCDEF as a
                            ' two's-complement value. A value shorter than 16 characters makes
                            ' Substring throw.
                            t.PIDHigh = Convert.ToInt32(xml.Value.Substring(0, 8), 16)
                            t.PIDLow = Convert.ToInt32(xml.Value.Substring(8, 8), 16)
                    End Select
            End Select
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the names of tracks that match all four criteria, where Nothing means no filter and
    ''' any other value must be equal. Callers turn empty strings into Nothing first, since "" would
    ''' match only empty fields. Example: (Nothing, "X", Nothing, Nothing) yields every track name
    ''' by artist X in library order, with duplicates kept.
    ''' </summary>
    Private Function LibraryFilter(ByVal genre As String, ByVal artist As String, ByVal album As String, ByVal track As String) As List(Of String)
        Dim result As New List(Of String)
        For Each t As Track In library
            If t Is Nothing Then Continue For
            ' Or and And evaluate both sides. Comparing a String with Nothing using = treats
            ' Nothing as an empty string, so a track with a missing field does not throw.
            If ((genre Is Nothing) Or genre = t.Genre) And ((artist Is Nothing) Or artist = t.Artist) And ((album Is Nothing) Or album = t.Album) And ((track Is Nothing) Or track = t.Name) Then
                result.Add(t.Name)
            End If
        Next
        Return (result)
    End Function

    ''' <summary>
    ''' Same test as LibraryFilter, but returns the Track objects so callers can resolve them to COM
    ''' tracks by persistent ID.
    ''' </summary>
    Private Function LibraryFilterByTrack(ByVal genre As String, ByVal artist As String, ByVal album As String, ByVal track As String) As List(Of Track)
        Dim result As New List(Of Track)
        For Each t As Track In library
            If t Is Nothing Then Continue For
            If ((genre Is Nothing) Or genre = t.Genre) And ((artist Is Nothing) Or artist = t.Artist) And ((album Is Nothing) Or album = t.Album) And ((track Is Nothing) Or track = t.Name) Then
                result.Add(t)
            End If
        Next
        Return result
    End Function


    ''' <summary>
    ''' Central notifier: raises PlayChangeNotify for every change type, then maps some types to
    ''' named DeviceTrigger events. The play-status branch asks PlayerState up to twice, each a
    ''' queued round trip or, on the worker thread, an inline COM read. Exceptions from handlers or
    ''' the player are swallowed, so a failing listener does not abort the command that triggered
    ''' it.
    ''' </summary>
    Private Sub PlayChangeNotifyCallback(ByVal ChangeType As player_status_change) Implements MusicAPI.PlayChangeNotifyCallback
        Try
            RaiseEvent PlayChangeNotify(ChangeType, Me)
            If ChangeType = player_status_change.SongChanged Then
                RaiseEvent DeviceTrigger("Track Change")
            End If
            If ChangeType = player_status_change.PlayList Then
                RaiseEvent DeviceTrigger("Playlist Change")
            End If

            If ChangeType = player_status_change.PlayStatusChanged Then
                ' States other than playing and stopped raise no DeviceTrigger here.
                If PlayerState() = player_state_values.playing Then
                    RaiseEvent DeviceTrigger("Player Start Playing")
                ElseIf PlayerState() = player_state_values.stopped Then
                    RaiseEvent DeviceTrigger("Player Stop")
                End If
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Caches for the current playlist's track names and descriptions, reused while the matching
    ''' _valid flag is True. The flags are cleared wherever this class creates or deletes HSTEMP.
    ''' </summary>
    Private ar_current_playlist_tracks(0) As String
    Private ar_current_playlist_tracks_valid As Boolean = False
    Private ar_current_playlist_valid As Boolean = False
    Private ar_current_playlist(0) As track_desc

    ''' <summary>
    ''' Command codes carried by MPAPPQItem.command. HandleQueueItem has no case for several of
    ''' them, such as video_disable_visuals, player_track_ended, player_fast_forward and
    ''' player_rewind; those items pass through with no action and are still marked done.
    ''' </summary>
    Public Enum mp_command_types
        player_play = 1
        player_stop = 2
        set_url = 3
        player_pause = 4
        player_resume = 5
        player_mute = 6
        player_unmute = 7
        player_volume_up = 10
        player_volume_down = 11
        player_track_ended = 12
        lib_get_playlist_tracks = 13
        lib_play_playlist_one = 14
        lib_reload = 15
        playlists_add_playlist = 16
        playlists_delete_playlist = 17
        playlists_add_track = 18
        playlists_delete_track = 19
        get_current_item_url = 20
        get_current_item_name_mediaplayer = 21
        video_enable_visuals = 22
        video_disable_visuals = 23
        video_hide_video = 24
        video_enable_fullscreen_visuals = 25
        video_disable_fullscreen_visuals = 26
        track_mediatype = 27
        track_iteminfo = 29
        lib_play_playlist_all = 30
        player_state = 31
        get_volume = 32
        set_volume = 33
        get_player_position = 34
        set_player_position = 35
        get_current_track = 36
        get_player_mute = 37
        set_player_mute = 38
        start_playlist_at_index = 40
        player_next = 41
        player_prev = 42
        set_repeat = 43
        lib_get_tracks = 44
        lib_get_artists = 45
        lib_get_albums = 46
        get_currentplaylist_tracks = 47
        PlayMusic = 48
        add_track_to_playlist = 49
        get_currentplaylist = 50
        clear_currentplaylist = 51
        set_shuffle_on = 52
        set_shuffle_off = 53
        set_track_iteminfo = 54
        track_duration = 55
        skip_to_track_name = 56
        skip_to_track_num = 57
        player_prep_next_track = 58
        player_play_next_track = 59
        player_fast_forward = 60
        player_rewind = 61
        player_current_state = 62
        player_play_by_key = 63
        player_play_track_by_name = 64
        track_album = 65
        track_artist = 66
        track_rating = 67
    End Enum

    ''' <summary>
    ''' Request and reply in one object. The caller sets command and the inputs; the worker writes
    ''' result, result_int, result_dbl, tracks, tracksdesc or mediatype and then sets done, which a
    ''' waiting caller polls.
    ''' </summary>
    Private Class MPAPPQItem
        Public command As mp_command_types
        Public url As String
        ''' <summary>
        ''' Set by HandleQueueItem after the command finishes or fails.
        ''' </summary>
        Public done As Boolean
        Public playlist_name As String
        Public tracks() As String
        Public tracksdesc() As track_desc
        Public track_name As String
        Public track_number As Integer
        ''' <summary>
        ''' Filled from a Boolean in PlayMusicEx, so it carries the text "True" or "False" and is
        ''' converted back to Boolean when passed on to PlayMusicExLocal.
        ''' </summary>
        Public TrackContains As String
        ''' <summary>
        ''' Suppresses the change notifications in MediaPlayerPlayPlaylist and changes how
        ''' PlayMusicExLocal treats an unknown selection.
        ''' </summary>
        Public Faux As Boolean
        Public album As String
        Public artist As String
        Public genre As String
        Public result As String
        Public result_int As Integer
        Public result_dbl As Double
        Public mediatype As String
        Public playlist As iTunesLib.IITPlaylist
        Public playlist_index As Integer
        Public ItemInfoToGet As String
        Public ItemInfoToSet As String
        Public set_val_int As Integer
        Public StartWithArtist As String
        Public StartWithTrack As String
        ''' <summary>
        ''' Holds a player_selections value as an Integer; it is converted back when handed to
        ''' PlayMusicExLocal.
        ''' </summary>
        Public PlayWhat As Integer

    End Class

    ''' <summary>
    ''' Executes one queued command against iTunes, only on the worker thread or inline from a call
    ''' made on it, and sends results back through the item's fields. Any exception is logged with
    ''' the command name. done is set afterwards in every case, so a waiting caller is released even
    ''' when the command fails.
    ''' </summary>
    Private Sub HandleQueueItem(ByRef mp_item As MPAPPQItem)
        Try
            Select Case mp_item.command
                Case mp_command_types.set_shuffle_on
                    gShuffle = True
                    ' gShuffle is kept either way and applied to the next playlist this class
                    ' starts; the current playlist is updated only when there is one.
                    If Not itunes.CurrentPlaylist Is Nothing Then
                        itunes.CurrentPlaylist.Shuffle = True
                    End If
                Case mp_command_types.set_shuffle_off
                    gShuffle = False
                    If Not itunes.CurrentPlaylist Is Nothing Then
                        itunes.CurrentPlaylist.Shuffle = False
                    End If
                Case mp_command_types.set_repeat
                    If Not itunes.CurrentPlaylist Is Nothing Then
                        ' SetRepeatMode writes to CurrentPlaylist, which was checked just above.
                        SetRepeatMode()
                        PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)
                    End If
                Case mp_command_types.player_next
                    itunes.NextTrack()
                    UpdatePlayerStatus()
                Case mp_command_types.player_prev
                    itunes.PreviousTrack()
                    UpdatePlayerStatus()
                ' Index 0 means Play, which starts or resumes the current playlist. Any other
                ' value is a 1-based index into its tracks, and the inner Try ignores an
                ' out-of-range index.
                Case mp_command_types.start_playlist_at_index
                    If itunes.CurrentPlaylist Is Nothing Then Exit Select
                    Dim idx As Integer = mp_item.set_val_int
                    itunes.CurrentPlaylist.Shuffle = gShuffle
                    If idx = 0 Then
                        itunes.Play()
                    Else
                        Try
                            itunes.CurrentPlaylist.Tracks.Item(idx).Play()
                        Catch ex As Exception
                        End Try
                    End If
                    PlayChangeNotifyCallback(player_status_change.PlayList)
                    UpdatePlayerStatus()
                Case mp_command_types.get_player_mute
                    ' Mute is Boolean; stored as an Integer it becomes -1 for True and 0 for
                    ' False.
                    mp_item.result_int = itunes.Mute
                Case mp_command_types.set_player_mute
                    ' Any non-zero value mutes. Mute() sends -1, and PlayerMute's setter sends its
                    ' Boolean converted to -1 or 0.
                    itunes.Mute = mp_item.set_val_int
                Case mp_command_types.get_current_track
                    ' With no current track, result stays Nothing.
                    If itunes.CurrentTrack Is Nothing Then Exit Select
                    mp_item.result = itunes.CurrentTrack.Name
                Case mp_command_types.set_player_position
                    If itunes.CurrentPlaylist Is Nothing Then Exit Select
                    itunes.PlayerPosition = mp_item.set_val_int
                Case mp_command_types.get_player_position
                    If itunes.CurrentPlaylist Is Nothing Then Exit Select
                    ' Read only while a playlist is current; otherwise result_dbl stays 0.
                    mp_item.result_dbl = itunes.PlayerPosition
                Case mp_command_types.get_volume
                    mp_item.result_int = itunes.SoundVolume
                Case mp_command_types.set_volume
                    itunes.SoundVolume = mp_item.set_val_int
                ' Translated to small integer codes that PlayerState casts to player_state_values:
                ' playing 1, stopped 2, fast forward 4 and rewind 5. Any other iTunes state leaves
                ' result_int at 0.
                Case mp_command_types.player_state
                    Select Case itunes.PlayerState
                        Case ITPlayerState.ITPlayerStatePlaying
                            mp_item.result_int = 1
                        Case ITPlayerState.ITPlayerStateFastForward
                            mp_item.result_int = 4
                        Case ITPlayerState.ITPlayerStateRewind
                            mp_item.result_int = 5
                        Case ITPlayerState.ITPlayerStateStopped
                            mp_item.result_int = 2
                    End Select
                Case mp_command_types.player_play
                    Try
                        If itunes.CurrentPlaylist IsNot Nothing Then
                            ' PlayFirstTrack restarts the current playlist from its first track
                            ' instead of resuming at the current position.
                            itunes.CurrentPlaylist.PlayFirstTrack()
                            gPlayerPaused = False
                            UpdatePlayerStatus()
                        End If
                    Catch ex As Exception
                    End Try
                Case mp_command_types.player_resume
                    ' Resumes only a pause made through this class. If the player was paused some
                    ' other way, gPlayerPaused is False and nothing happens.
                    If Not gPlayerPaused Then Exit Select
                    If itunes.CurrentPlaylist IsNot Nothing Then
                        itunes.Play()
                        UpdatePlayerStatus()
                        gPlayerPaused = False
                    End If
                Case mp_command_types.set_url
                    itunes.Stop()
                    itunes.PlayFile(mp_item.url)
                    gPlayerPaused = False
                    UpdatePlayerStatus()
                Case mp_command_types.player_stop
                    gPlayerPaused = False
                    itunes.Stop()
                    UpdatePlayerStatus()
                Case mp_command_types.player_pause
                    gPlayerPaused = True
                    itunes.Pause()
                Case mp_command_types.player_mute
                    itunes.Mute = True
                Case mp_command_types.player_unmute
                    itunes.Mute = False
                Case mp_command_types.player_volume_up
                    ' Moves 10 relative to the current iTunes volume. VolumeUp and VolumeDown
                    ' clamp to 0 to 100; no clamp is applied here.
                    itunes.SoundVolume += 10
                Case mp_command_types.player_volume_down
                    itunes.SoundVolume -= 10
                Case mp_command_types.lib_get_playlist_tracks
                    mp_item.tracks = LibGetPlaylistTracksLocal(mp_item.playlist_name)
                Case mp_command_types.lib_play_playlist_all
                    MediaPlayerPlayPlaylist(mp_item.playlist_name, mp_item.track_name, mp_item.TrackContains, mp_item.Faux, True)
                    UpdatePlayerStatus()
                Case mp_command_types.lib_play_playlist_one
                    MediaPlayerPlayPlaylist(mp_item.playlist_name, mp_item.track_name, mp_item.TrackContains, mp_item.Faux, False)
                    UpdatePlayerStatus()
                Case mp_command_types.lib_reload
                    ReloadLib()
                Case mp_command_types.playlists_add_playlist
                    ' NewPlayList fills result through ByRef with "" on success or the error text.
                    NewPlayList(mp_item.playlist_name, mp_item.result)
                Case mp_command_types.playlists_delete_playlist
                    PlayListDeletePlaylistLocal(mp_item.playlist_name, mp_item.result)
                Case mp_command_types.playlists_add_track
                    PlayListAddTrackLocal(mp_item.playlist_name, mp_item.track_name, mp_item.result, mp_item.album)
                Case mp_command_types.playlists_delete_track
                    PlayListDeleteTrackLocal(mp_item.playlist_name, mp_item.track_name, mp_item.result, mp_item.album)
                Case mp_command_types.get_current_item_url
                    ' The exception is caught below and logged, and result stays Nothing.
                    Throw New System.InvalidOperationException("Cannot get the URL of an item in iTunes.")
                Case mp_command_types.get_current_item_name_mediaplayer
                    If itunes.CurrentTrack Is Nothing Then Exit Select
                    mp_item.result = itunes.CurrentTrack.Name
                Case mp_command_types.video_enable_fullscreen_visuals
                    itunes.VisualsEnabled = True
                    itunes.FullScreenVisuals = True
                    itunes.VisualSize = iTunesLib.ITVisualSize.ITVisualSizeLarge
                Case mp_command_types.video_hide_video
                    'not supported
                Case mp_command_types.video_enable_visuals
                    itunes.VisualsEnabled = True
                Case mp_command_types.track_mediatype
                    If itunes.CurrentTrack Is Nothing Then Exit Select
                    mp_item.mediatype = itunes.CurrentTrack.Kind
                Case mp_command_types.track_iteminfo
                    'mp_item.ItemInfoToGet has the track_iteminfo.PlsPropertyName to return. 
                    'mp_item.result needs to be set to the result
                    Try
                        ' The keys are the names used by the CT* properties. Each value is
                        ' converted to String on assignment, and the CT* getters convert it back.
                        ' With no current track, reading its members throws and result becomes "",
                        ' which the numeric getters then fail to convert and replace with their
                        ' fallback.
                        Select Case mp_item.ItemInfoToGet
                            Case "WM/Composer"
                                mp_item.result = itunes.CurrentTrack.Composer
                            Case "WM/Year"
                                mp_item.result = itunes.CurrentTrack.Year.ToString
                            Case "FileSize"
                                mp_item.result = itunes.CurrentTrack.Size
                            Case "UserRating"
                                mp_item.result = itunes.CurrentTrack.Rating
                            Case "UserPlayCount"
                                mp_item.result = itunes.CurrentTrack.PlayedCount
                            Case "CurrentBitRate"
                                mp_item.result = itunes.CurrentTrack.BitRate
                            Case "UserLastPlayedTime"
                                mp_item.result = itunes.CurrentTrack.PlayedDate.ToString
                            Case "WM/Text"
                                mp_item.result = itunes.CurrentTrack.Comment
                            Case "Duration"
                                mp_item.result = itunes.CurrentTrack.Duration
                            Case "MediaType"
                                mp_item.result = itunes.CurrentTrack.KindAsString
                            Case "WM/Lyrics"
                                ' Lyrics is read through late binding on Object rather than
                                ' through the typed track interface.
                                mp_item.result = CObj(itunes.CurrentTrack).Lyrics
                            Case "WM/Genre"
                                mp_item.result = itunes.CurrentTrack.Genre
                            Case "SampleRate"
                                mp_item.result = itunes.CurrentTrack.SampleRate
                        End Select
                    Catch ex As Exception
                        mp_item.result = ""
                    End Try
                Case mp_command_types.set_track_iteminfo
                    ' Only UserRating can be set; other names are ignored.
                    Select Case mp_item.ItemInfoToSet
                        Case "UserRating"
                            itunes.CurrentTrack.Rating = mp_item.set_val_int
                    End Select
                Case mp_command_types.lib_get_tracks
                    mp_item.tracks = LibGetTracksLocal(mp_item.artist, mp_item.album, mp_item.genre)
                Case mp_command_types.lib_get_albums
                    mp_item.tracks = LibGetAlbumsLocal(mp_item.artist, mp_item.genre)
                Case mp_command_types.lib_get_artists
                    mp_item.tracks = LibGetArtistsLocal(mp_item.album, mp_item.genre)
                Case mp_command_types.get_currentplaylist_tracks
                    mp_item.tracks = GetCurrentPlaylistTracksLocal()
                Case mp_command_types.PlayMusic
                    PlayMusicExLocal(mp_item.PlayWhat, mp_item.track_name, mp_item.album, mp_item.artist, mp_item.playlist_name, mp_item.genre, mp_item.Faux, mp_item.TrackContains, mp_item.url, mp_item.StartWithArtist, mp_item.StartWithTrack)
                    UpdatePlayerStatus()
                Case mp_command_types.add_track_to_playlist
                    AddTrackToCurrentPlaylistLocal(mp_item.artist, mp_item.album, mp_item.track_name)
                Case mp_command_types.get_currentplaylist
                    mp_item.tracksdesc = GetCurrentPlaylistLocal()
                Case mp_command_types.clear_currentplaylist
                    ClearCurrentPlaylistLocal()
                Case mp_command_types.track_duration
                    ' The duration is stored as text for CTTime; with no current track this throws
                    ' and is logged by the Catch below.
                    mp_item.result = itunes.CurrentTrack.Duration
                Case mp_command_types.skip_to_track_name
                    SkipToTrackName(mp_item.track_name)
                Case mp_command_types.skip_to_track_num
                    SkipToTrackNumber(mp_item.track_number)
            End Select

        Catch ex As Exception
            hs.WriteLog("iTunes", "Error accessing iTunes application with command " & mp_item.command.ToString & " " & ex.Message)
        End Try
        ' Set even after an exception so QueueAndWaitForMPQueue stops waiting.
        mp_item.done = True
    End Sub

    ''' <summary>
    ''' Copies gRepeatMode onto the current playlist's SongRepeat. Callers must make sure a current
    ''' playlist exists, since it is dereferenced without a check.
    ''' </summary>
    Private Sub SetRepeatMode()
        Select Case gRepeatMode
            Case repeat_modes.repeat_all
                itunes.CurrentPlaylist.SongRepeat = ITPlaylistRepeatMode.ITPlaylistRepeatModeAll
            Case repeat_modes.repeat_off
                itunes.CurrentPlaylist.SongRepeat = ITPlaylistRepeatMode.ITPlaylistRepeatModeOff
            Case repeat_modes.repeat_one
                itunes.CurrentPlaylist.SongRepeat = ITPlaylistRepeatMode.ITPlaylistRepeatModeOne
        End Select
    End Sub

    ''' <summary>
    ''' Queues a reload without waiting. The parse then runs on the worker, which handles no other
    ''' commands until it finishes.
    ''' </summary>
    Friend Sub ReloadLibrary()
        Dim mp_item As New MPAPPQItem
        mp_item.command = mp_command_types.lib_reload
        QueueItem(mp_item)
    End Sub
    ''' <summary>
    ''' Full reload: parse the library, rebuild the voice lists and events, and publish the library
    ''' size through gstatus. gLoading brackets the work and is cleared even when a step throws,
    ''' because the Catch swallows everything.
    ''' </summary>
    Private Sub ReloadLib()

        Try
            hs.WriteLog("iTunes", "Loading library in the background, this could take a few minutes...")
            gLoading = True
            LoadTracks()
            gstatus.gSize = gLibSize
            UpdateEvents()
            hs.WriteLog("iTunes", "Library loading completed.")
        Catch ex As Exception
        End Try

        gLoading = False
    End Sub


    ''' <summary>
    ''' Parses the library through LoadLib, then rebuilds the voice-command lookup lists.
    ''' util.AllAlbumsVR, AllArtistsVR and AllGenresVR map a name passed through util.RemoveNonAlpha
    ''' to the original name. These lists are reset on each run but filled only when
    ''' util.gEnableVRCommands is True; playlists follow in SetPlaylists regardless of that flag.
    ''' </summary>
    Private Sub LoadTracks()
        LoadLib()

        'Get all of the information for music control VR
        Dim d As System.Collections.DictionaryEntry
        Dim sAlbum As String
        Dim sArtist As String
        Dim sGenre As String
        Dim vc As String
        Dim pos As Integer
        Try

            util.AllAlbumsVR = New SortedList
            util.AllArtistsVR = New SortedList
            util.AllGenresVR = New SortedList

            If util.gEnableVRCommands = True Then
                'Albums
                pos = 2
                vc = "*Play All*" & Chr(2) & 1 & Chr(1)
                For Each d In AllAlbums
                    sAlbum = d.Value
                    vc = vc & (sAlbum & Chr(2) & pos & Chr(1))
                    Try
                        ' Two names that reduce to the same key make Add throw; the warning is
                        ' logged and the name added first keeps the key.
                        If Not util.AllAlbumsVR.ContainsKey(sAlbum) Then
                            util.AllAlbumsVR.Add(util.RemoveNonAlpha(sAlbum), sAlbum)
                        End If
                    Catch ex As Exception
                        hs.WriteLog("iTunes", "Warning, could not add voice command for album " & sAlbum & ":" & ex.Message)
                    End Try
                    pos = pos + 1
                    ' Sleeps 10 ms and pumps messages for each entry, so this pass costs at least
                    ' 10 seconds per thousand names.
                    Threading.Thread.Sleep(10)
                    Application.DoEvents()
                Next

                'Artists
                pos = 2
                vc = "*Play All*" & Chr(2) & 1 & Chr(1)
                For Each d In AllArtists
                    sArtist = d.Value
                    vc = vc & (sArtist & Chr(2) & pos & Chr(1))
                    Try
                        If Not util.AllArtistsVR.ContainsKey(sArtist) Then
                            util.AllArtistsVR.Add(util.RemoveNonAlpha(sArtist), sArtist)
                        End If
                    Catch ex As Exception
                        hs.WriteLog("iTunes", "Warning, could not add voice command for artist " & sArtist & ":" & ex.Message)
                    End Try
                    pos = pos + 1
                    Threading.Thread.Sleep(10)
                    Application.DoEvents()
                Next

                'Genres
                pos = 2
                vc = "*Play All*" & Chr(2) & 1 & Chr(1)
                For Each d In AllGenres
                    sGenre = d.Value
                    vc = vc & (sGenre & Chr(2) & pos & Chr(1))
                    Try
                        If Not util.AllGenresVR.ContainsKey(sGenre) Then
                            util.AllGenresVR.Add(util.RemoveNonAlpha(sGenre), sGenre)
                        End If
                    Catch ex As Exception
                        hs.WriteLog("iTunes", "Warning, could not add voice command for genre " & sGenre & ":" & ex.Message)
                    End Try
                    pos = pos + 1
                    Threading.Thread.Sleep(10)
                    Application.DoEvents()
                Next

            End If
        Catch ex As Exception
            If util.gIOEnabled Then hs.WriteLog("iTunes", "Error building collections, " & ex.Message)
        End Try

        'Get all of the playlists for music control VR
        SetPlaylists()

    End Sub

    ''' <summary>
    ''' Rebuilds util.AllPlaylistsVR from AllPlaylists using the same reduced-name keys as the other
    ''' lists. It then saves events and devices and logs completion, even if the loop failed.
    ''' </summary>
    Private Sub SetPlaylists()
        Try
            Dim sPlaylist As String
            Dim s As String = ""
            Dim d As System.Collections.DictionaryEntry
            util.AllPlaylistsVR = New SortedList
            Dim pos As Integer = 1
            Dim temps As String

            For Each d In AllPlaylists
                sPlaylist = d.Value
                ' s is built like vc in LoadTracks, but positions start at 1 and there is no
                ' "*Play All*" entry.
                s = s & (sPlaylist & Chr(2) & pos & Chr(1))
                temps = sPlaylist

                If Not util.AllPlaylistsVR.ContainsKey(temps) Then
                    Try
                        util.AllPlaylistsVR.Add(util.RemoveNonAlpha(temps), temps)
                    Catch ex As Exception
                        hs.WriteLog("iTunes", "Warning, could not add voice command for playlist " & temps & ", might be a duplicate.")
                    End Try
                End If

                pos = pos + 1
                Threading.Thread.Sleep(10)
                Application.DoEvents()
            Next

        Catch ex As Exception
            hs.WriteLog("iTunes", "Error building playlists collection, " & ex.Message)
        End Try

        hs.SaveEventsDevices()

        hs.WriteLog("iTunes", "Finished loading Playlists")
    End Sub

    ''' <summary>
    ''' Keeps the "iTunes Controls VR" event in step with util.gEnableVRCommands. When voice
    ''' commands are off, it deletes the event. Otherwise it creates the event if missing and
    ''' rewrites its voice pattern, flags, group and single action on each call. It then refreshes
    ''' the four per-list VR events through UpdateVR and saves.
    ''' </summary>
    Friend Sub UpdateEvents()
        Dim hsEvent As Object
        Dim s As String

        Try

            'update event for VR commands
            hsEvent = hs.GetEventEx("iTunes Controls VR")

            If util.gEnableVRCommands = False Then
                If Not hsEvent Is Nothing Then
                    Call hs.DeleteEvent("iTunes Controls VR")
                End If
            Else
                If hsEvent Is Nothing Then 'does not exist? add it
                    hsEvent = hs.NewEventEx("iTunes Controls VR")
                End If
                ' The voice pattern is util.playercontrolsvr followed by a parenthesised set of
                ' alternatives separated by |.
                hsEvent.vcmd = util.playercontrolsvr & "(Play|Stop|Next|Previous|Restart|Pause|Resume|Shuffle|Order|In Order|Sorted|Repeat One|Repeat All|Repeat Off|Mute|UnMute|Volume Up|Volume Down)"

                ' Not binds tighter than And, so this ORs 8, 64 and 16384 into misc and clears 32,
                ' leaving the other bits as they were; misc2 gets 1 ORed in.
                hsEvent.misc = (hsEvent.misc Or 8 Or 64 Or 16384) And Not 32
                hsEvent.misc2 = hsEvent.misc2 Or 1

                hsEvent.ev_abs_time = 7
                hsEvent.group = "iTunes"
                ' Actions are cleared before one is added, so repeated calls do not build up
                ' duplicate actions.
                hs.ClearActions(hsEvent.evref)

                Dim dev As Integer
                Try
                    ' If the device lookup fails, the error is logged, dev stays 0, and the action
                    ' is still added with that reference.
                    dev = hs.GetDeviceEx("iTunes Status").ref
                Catch ex As Exception
                    hs.WriteLog("iTunes", "Error, unable to find Controls device to set voice commands")
                End Try
                s = hs.AddAction(hsEvent.evref, 1, dev, 13)

            End If

            UpdateVR("Album")
            UpdateVR("Artist")
            UpdateVR("Genre")
            UpdateVR("Playlist")
            hs.SaveEventsDevices()
        Catch ex As Exception
            hs.WriteLog("iTunes", "Error in UpdateEvents: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Maintains the "iTunes &lt;vr_name&gt; VR" event, where vr_name is Album, Artist, Genre or
    ''' Playlist. When voice commands are on, it clears and re-adds the event's single action and
    ''' sets vcmd to the list's prefix followed by its reduced names as alternatives. The misc flags
    ''' are set only when the event is first created here.
    ''' </summary>
    Friend Sub UpdateVR(ByVal vr_name As String)
        Dim d As System.Collections.DictionaryEntry
        Dim album As String
        Dim artist As String
        Dim genre As String
        Dim playlist As String
        Dim first As Boolean = True
        Dim hsEvent As Object

        hsEvent = hs.GetEventEx("iTunes " & vr_name & " VR")

        If util.gEnableVRCommands = False Then
            If Not hsEvent Is Nothing Then
                Call hs.DeleteEvent("iTunes " & vr_name & " VR")
            End If
        Else
            If hsEvent Is Nothing Then 'does not exist? add it
                hsEvent = hs.NewEventEx("iTunes " & vr_name & " VR")
                hsEvent.misc = (hsEvent.misc Or 8 Or 64 Or 16384) And Not 32
                hsEvent.misc2 = hsEvent.misc2 Or 1
            End If

            hsEvent.ev_abs_time = 7
            hsEvent.group = "iTunes"
            hs.ClearActions(hsEvent.evref)
            Dim dev As Integer
            Try
                dev = hs.GetDeviceEx("iTunes Status").ref
            Catch ex As Exception
                hs.WriteLog("iTunes", "Error, unable to find Select " & vr_name & " device to set voice commands")
            End Try
            Dim Result As String = hs.AddAction(hsEvent.evref, 1, dev, 13)

            ' Example: AllAlbums values that reduce to "X", "" and "Y" produce util.albumvr
            ' followed by " (X | Y)". Empty reductions are skipped, and the first flag keeps a
            ' separator from leading the list. A vr_name outside the four cases leaves vcmd empty.
            Dim sfinal As New System.Text.StringBuilder

            Select Case vr_name
                Case "Album"
                    sfinal.Append(util.albumvr & " (")
                    For Each d In AllAlbums
                        album = d.Value
                        album = util.RemoveNonAlpha(album)
                        If album <> "" Then
                            If first Then
                                sfinal.Append(album)
                                first = False
                            Else
                                sfinal.Append(" | " & album)
                            End If
                        End If
                        ' Each entry costs at least 1 ms, so a list of 5,000 names takes five
                        ' seconds or more.
                        Threading.Thread.Sleep(1)
                        Application.DoEvents()
                    Next
                    sfinal.Append(")")
                Case "Artist"
                    sfinal.Append(util.artistvr & " (")
                    For Each d In AllArtists
                        artist = d.Value
                        artist = util.RemoveNonAlpha(artist)
                        If artist <> "" Then
                            If first Then
                                sfinal.Append(artist)
                                first = False
                            Else
                                sfinal.Append(" | " & artist)
                            End If
                        End If
                        Threading.Thread.Sleep(1)
                        Application.DoEvents()
                    Next
                    sfinal.Append(")")
                Case "Genre"
                    sfinal.Append(util.genrevr & " (")
                    For Each d In AllGenres
                        genre = d.Value
                        genre = util.RemoveNonAlpha(genre)
                        If genre <> "" Then
                            If first Then
                                sfinal.Append(genre)
                                first = False
                            Else
                                sfinal.Append(" | " & genre)
                            End If
                        End If
                        Threading.Thread.Sleep(1)
                        Application.DoEvents()
                    Next
                    sfinal.Append(")")
                Case "Playlist"
                    sfinal.Append(util.playlistvr & " (")
                    For Each d In AllPlaylists
                        playlist = d.Value
                        playlist = util.RemoveNonAlpha(playlist)
                        If playlist <> "" Then
                            If first Then
                                sfinal.Append(playlist)
                                first = False
                            Else
                                sfinal.Append(" | " & playlist)
                            End If
                        End If
                        Threading.Thread.Sleep(1)
                        Application.DoEvents()
                    Next
                    sfinal.Append(")")
            End Select

            hsEvent.vcmd = sfinal.ToString
        End If
    End Sub

    ''' <summary>
    ''' Enqueues without waiting. It returns True even when the queue does not exist yet, in which
    ''' case the item is dropped and never marked done.
    ''' </summary>
    Private Function QueueItem(ByRef mp_item As MPAPPQItem) As Boolean
        If MPAPPQ Is Nothing Then Return True
        MPAPPQ.Enqueue(mp_item)
        Return True
    End Function

    ''' <summary>
    ''' Runs the command and blocks until it is done. On the worker thread it calls HandleQueueItem
    ''' directly, since waiting there for the worker to drain its own queue would never finish. On
    ''' other threads it polls done every 10 ms while pumping messages, and gives up after 120,000
    ''' ms with a log entry, leaving the item's result fields as they were.
    ''' </summary>
    Private Sub QueueAndWaitForMPQueue(ByRef mp_item As MPAPPQItem)
        Dim s As String

        s = System.Threading.Thread.CurrentThread.Name
        ' Requires Init to have created MPAPPThread; the check compares thread names.
        If s = MPAPPThread.Name Then
            HandleQueueItem(mp_item)
            Exit Sub
        End If

        Dim sw As New Stopwatch

        If QueueItem(mp_item) Then
            sw.Start()
            Do
                Threading.Thread.Sleep(10)
                Application.DoEvents()
                If sw.ElapsedMilliseconds > 120000 Then
                    hs.writelog("iTunes", "Warning, queued command did not complete due to timeout: " & mp_item.command.ToString)
                    Exit Do
                End If
                'loop until item is processed
            Loop Until mp_item.done
        End If

    End Sub

    ''' <summary>
    ''' Worker thread body, in a required order. The COM object must exist before the queue is
    ''' published, and the library is parsed before any queued command runs. Saved repeat and
    ''' shuffle settings are applied through their property setters, which run inline here because
    ''' this is the worker thread. After that the loop drains the queue and refreshes status
    ''' indefinitely.
    ''' </summary>
    Private Sub MPAppThreadProc()
        Try
            itunes = New iTunesLib.iTunesApp
        Catch ex As Exception
            ' Without iTunes the thread ends here and MPAPPQ stays Nothing, so commands queued
            ' later are discarded.
            hs.WriteLog("iTunes", "Error initializing iTunes, either iTunes is not installed or the iTunes Player application is not running.")
            InitDone = True
            Exit Sub
        End Try

        ' The synchronized queue is published only now, so QueueItem drops any command sent before
        ' iTunes was reachable.
        MPAPPQ = Queue.Synchronized(MPAPPQ_Real)

        ' Runs synchronously on this thread; commands queued meanwhile are handled once it
        ' finishes.
        ReloadLib()

        Try
            With LastPlay
                .Album = hs.GetINISetting("Last Play", "Album", "", "itunes.ini")
                .Artist = hs.GetINISetting("Last Play", "Artist", "", "itunes.ini")
                .Genre = hs.GetINISetting("Last Play", "Genre", "", "itunes.ini")
                .Playlist = hs.GetINISetting("Last Play", "Playlist", "", "itunes.ini")
                .Track = hs.GetINISetting("Last Play", "Track", "", "itunes.ini")
                ' Values are read as text. iMode and LastFP take them through implicit numeric
                ' conversion, so a non-numeric entry throws and skips the rest of this block.
                .iMode = Trim(hs.GetINISetting("Last Play", "Mode", "-1", "itunes.ini"))
                LastFP = Trim(hs.GetINISetting("Last Play", "LastFP", "0", "itunes.ini"))

            End With

        Catch ex As Exception
            InitDone = True
        End Try

        Try
            If itunes.PlayerState = ITPlayerState.ITPlayerStateStopped Then
                ' Exports the current track's artwork when the player is stopped at start-up; the
                ' property discards the assignment itself.
                CurrentAlbumArtPath = CurrentArtworkFile(hs.GetAppPath & "\html\iTunes\images\")
            End If
        Catch ex As Exception
            InitDone = True
        End Try


        gRepeatMode = repeat_modes.repeat_off
        Try
            ' Val gives 0 for missing or non-numeric text. The setter then sends set_repeat, which
            ' runs inline on this thread.
            Repeat = Val(hs.GetINISetting("Settings", "gRepeatMode", "0", "itunes.ini"))
        Catch ex As Exception
        End Try
        Try
            ' The default "2" means off; only 1 turns shuffle on.
            Shuffle = Trim(hs.GetINISetting("Settings", "gShuffle", "2", "itunes.ini"))
        Catch ex As Exception
        End Try

        InitDone = True

        Dim sw As New Stopwatch
        Dim iLastState As Integer
        Dim DidSomething As Boolean
        sw.Start()
        Do
            Try
                Threading.Thread.Sleep(10)
                Application.DoEvents()
                ' The inner loop empties the queue before status is refreshed, so a burst of
                ' commands is handled in one pass.
                If MPAPPQ.Count > 0 Then
                    Do
                        HandleQueueItem(MPAPPQ.Dequeue)
                    Loop While MPAPPQ.Count > 0
                    DidSomething = True
                Else
                    DidSomething = False
                End If
                ' Status is refreshed when two seconds have passed, when commands were just
                ' handled, or when the player state differs from the last value seen. Example: a
                ' state change 300 ms after a refresh triggers an update at once and restarts the
                ' two-second timer.
                If sw.ElapsedMilliseconds >= 2000 Or DidSomething Or (itunes.PlayerState <> iLastState) Then
                    iLastState = itunes.PlayerState
                    UpdatePlayerStatus()
                    sw.Reset()
                    sw.Start()
                End If
            Catch ex As Exception
            End Try
        Loop
    End Sub


    ''' <summary>
    ''' Reads the current track's name, album and artist, and the mute flag, from iTunes into the
    ''' cached fields. Each read has its own Try, so one failed read does not stop the others. With
    ''' no current track the names become empty strings.
    ''' </summary>
    Private Sub UpdatePlayerStatus()
        Dim songChanged As Boolean
        Try
            If itunes.CurrentTrack Is Nothing = False Then
                If itunes.PlayerState = ITPlayerState.ITPlayerStatePlaying Then 'this will only be called while things are actually playing
                    ' SongChanged fires only while playing, and it is checked before
                    ' gCurrentStreamTitle is updated and sent at the end, once the track, album
                    ' and artist are current. A change seen while stopped is taken in without a
                    ' notification.
                    songChanged = gCurrentStreamTitle <> itunes.CurrentTrack.Name
                End If
                gCurrentStreamTitle = itunes.CurrentTrack.Name
                If gCurrentStreamTitle Is Nothing Then gCurrentStreamTitle = ""
                If itunes.CurrentTrack.Name Is Nothing = False Then
                    gCurrentTrack = itunes.CurrentTrack.Name
                    If gCurrentTrack Is Nothing Then gCurrentTrack = ""
                Else
                    gCurrentTrack = ""
                End If
            Else
                gCurrentStreamTitle = ""
                gCurrentTrack = ""
            End If
        Catch ex As Exception
        End Try

        Try
            gPlayerMute = itunes.Mute
        Catch ex As Exception
        End Try

        'update the album and artist info
        Try
            If itunes.CurrentTrack Is Nothing = False Then
                gCurrentAlbum = itunes.CurrentTrack.Album
                If gCurrentAlbum Is Nothing Then gCurrentAlbum = ""
            Else
                gCurrentAlbum = ""
            End If
        Catch ex As Exception
        End Try

        Try
            If itunes.CurrentTrack Is Nothing = False Then
                gCurrentArtist = itunes.CurrentTrack.Artist
                If gCurrentArtist Is Nothing Then gCurrentArtist = ""
            Else
                gCurrentArtist = ""
            End If
        Catch ex As Exception
        End Try
        If songChanged Then PlayChangeNotifyCallback(player_status_change.SongChanged)
    End Sub

#End Region

#Region "Current Item Properties"

    ''' <summary>
    ''' Pattern shared by the CT* properties: build a track_iteminfo request naming the field, wait
    ''' for the worker, then convert the String result. A failure in the wait or the conversion
    ''' returns the property's fallback value, which here is an empty string.
    ''' </summary>
    Public ReadOnly Property CTComposer() As String
        Get
            Try
                Dim mp_item As New MPAPPQItem
                mp_item.command = mp_command_types.track_iteminfo
                mp_item.ItemInfoToGet = "WM/Composer"
                QueueAndWaitForMPQueue(mp_item)
                CTComposer = mp_item.result
            Catch ex As Exception
                CTComposer = ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns a path to an image of the current track's artwork, written into sPath, which
    ''' defaults to html\iTunes\images under hs.GetAppPath. Embedded artwork is saved from iTunes;
    ''' failing that, the best image file beside the track's file is copied; failing that,
    ''' noart.jpeg in the same folder is returned. It calls iTunes directly on the caller's thread,
    ''' not through the queue, and an unexpected error returns an empty string.
    ''' </summary>
    Public ReadOnly Property CurrentArtworkFile(Optional ByVal sPath As String = "") As String Implements MusicAPI.CurrentArtworkFile
        Get
            Try
                If sPath <> "" Then
                    ' Normalises to a folder path ending in a backslash. Example: "C:\art" becomes
                    ' "C:\art\", GetDirectoryName returns "C:\art", and the final value is
                    ' "C:\art\".
                    If Not (sPath.EndsWith("\") Or sPath.EndsWith("/")) Then sPath = sPath & "\"
                    sPath = Path.GetDirectoryName(sPath) & "\"
                Else
                    sPath = hs.GetAppPath & "\html\iTunes\images\"
                End If
            Catch ex As Exception
            End Try
            Try

                ' Throws when there is no current track; the outer Catch then returns "".
                Dim artworks As iTunesLib.IITArtworkCollection = itunes.CurrentTrack.Artwork
                If artworks.Count > 0 Then
                    ' Only the base name is used; the extension is replaced by one chosen from the
                    ' artwork format below.
                    Dim sFName As String = "Cover.jpg"
                    For Each artwork As iTunesLib.IITArtwork In artworks
                        Dim myFormat As ITArtworkFormat = artwork.Format 'format of the artwork
                        If sPath <> "" Then
                            If Not (sPath.EndsWith("\") Or sPath.EndsWith("/")) Then sPath = sPath & "\"
                            sPath = Path.GetDirectoryName(sPath) & "\"
                            sFName = Path.GetFileName(sFName)
                        End If
                        sFName = Path.GetFileNameWithoutExtension(sFName)
                        'check if its the same as the last one
                        Try
                            ' LastArtist holds the album and LastName the track name. If both
                            ' match the last export, the earlier file is returned without writing
                            ' anything.
                            If itunes.CurrentTrack.Album = LastArtist And itunes.CurrentTrack.Name = LastName Then
                                Return LastFullPath
                            End If
                        Catch ex As Exception
                        End Try

                        LastArtist = itunes.CurrentTrack.Album  'reset to get again
                        LastName = itunes.CurrentTrack.Name

                        'remove all of the other artwork
                        Try
                            ' Earlier exports named cover*.* in the folder are deleted before the
                            ' new one is written, so only the latest cover file remains.
                            For Each sI As String In My.Computer.FileSystem.GetFiles(sPath, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "cover*.*")
                                File.Delete(sI)
                            Next
                        Catch ex As Exception
                        End Try

                        ' Each export gets a new number from GetLastFP. Example: with LastFP at 41
                        ' and JPEG artwork the file is Cover42.jpg, and 42 is saved to the ini
                        ' file.
                        sFName = sFName & GetLastFP.ToString
                        Select Case myFormat
                            Case ITArtworkFormat.ITArtworkFormatBMP
                                sFName = sFName & ".bmp"
                            Case ITArtworkFormat.ITArtworkFormatJPEG
                                sFName = sFName & ".jpg"
                            Case ITArtworkFormat.ITArtworkFormatPNG
                                sFName = sFName & ".png"
                            Case ITArtworkFormat.ITArtworkFormatUnknown
                                sFName = sFName & ".bmp"
                        End Select
                        LastFullPath = sPath & sFName
                        artwork.SaveArtworkToFile(sPath & sFName)
                        ' Only the first artwork in the collection is used.
                        Exit For
                    Next
                    Return sPath & sFName
                Else
                    If sPath <> "" Then
                        If Not (sPath.EndsWith("\") Or sPath.EndsWith("/")) Then sPath = sPath & "\"
                        sPath = Path.GetDirectoryName(sPath) & "\"
                    End If
                    'no artwork info stored in the album, check for folder images
                    Dim sRawArtworkFile As String = ""
                    Try
                        ' Location is read through late binding. An empty or missing location
                        ' skips the folder search.
                        sRawArtworkFile = CObj(itunes.CurrentTrack).Location
                    Catch ex As Exception
                        sRawArtworkFile = ""
                    End Try
                    If sRawArtworkFile Is Nothing Then sRawArtworkFile = ""
                    If sRawArtworkFile <> "" Then
                        Dim extensions As String() = {"*.jpg", "*.jpeg", "*.gif", "*.png", "*.bmp"}
                        Dim sBestArtworkFile As String = ""
                        Dim sFoundArtworkFile As String = ""
                        Try
                            ' Chooses among the images in the track's folder: first the first file
                            ' found, then any whose name contains "large", and among "large" files
                            ' one containing ".jp". Example: a.png, large.png and large.jpg found
                            ' in that order give a.png, then large.png, then large.jpg. The
                            ' outcome depends on the order GetFiles returns.
                            For Each sFile As String In Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(Path.GetDirectoryName(sRawArtworkFile) & "\", Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, extensions)
                                sFoundArtworkFile = sFile
                                If sBestArtworkFile = "" Then sBestArtworkFile = sFile
                                If sFoundArtworkFile.ToLower.Contains("large") Then
                                    If sBestArtworkFile.ToLower.Contains("large") Then
                                        If sFoundArtworkFile.ToLower.Contains(".jp") Then
                                            sBestArtworkFile = sFoundArtworkFile
                                        End If
                                    Else
                                        sBestArtworkFile = sFoundArtworkFile
                                    End If
                                End If
                            Next
                        Catch ex As Exception
                            sBestArtworkFile = ""
                        End Try
                        If sBestArtworkFile = "" Then
                            ' No image was found. Clearing the cache keys forces a fresh search
                            ' next time, and the code falls through to noart.jpeg.
                            LastArtist = ""
                            LastName = ""
                        Else
                            'check if this file has the same artwork as the last one
                            Try
                                If itunes.CurrentTrack.Album = LastArtist And itunes.CurrentTrack.Name = LastName Then
                                    Return LastFullPath
                                End If
                            Catch ex As Exception
                            End Try
                            LastArtist = itunes.CurrentTrack.Album  'reset to get again
                            LastName = itunes.CurrentTrack.Name

                            ' The copy keeps the source file's extension and uses the next counter
                            ' value, for example Cover43.jpg.
                            Dim sCpy As String = "Cover" & GetLastFP.ToString & Path.GetExtension(sBestArtworkFile)

                            'remove all of the other artwork
                            For Each sI As String In My.Computer.FileSystem.GetFiles(sPath, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "cover*.*")
                                File.Delete(sI)
                            Next
                            'we have the artwork file, copy it to the local image file
                            Try
                                File.Copy(sBestArtworkFile, sPath & sCpy)
                                ' File.Copy keeps a read-only attribute, and File.Delete fails on
                                ' read-only files, so without this the cover*.* cleanup on the
                                ' next export could not remove the copy.
                                File.SetAttributes(sPath & sCpy, FileAttributes.Normal)
                            Catch ex As Exception
                                hs.writelog("iTunes Error", "Copying image file from " & sBestArtworkFile & ", to: " & sPath & sCpy & " - Error:" & ex.Message)
                                ' A failed copy is logged and the noart.jpeg path is returned.
                                Return sPath & "noart.jpeg"
                            End Try

                            LastFullPath = sPath & sCpy
                            Return sPath & sCpy
                        End If
                    End If
                End If

                ' Reached when no image was found. The noart.jpeg path is cached and returned
                ' without checking that the file exists.
                LastFullPath = sPath & "noart.jpeg"
                Return sPath & "noart.jpeg"
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Last artwork result, reused while the current track's album and name equal LastArtist and
    ''' LastName.
    ''' </summary>
    Private LastFullPath As String

    Private LastArtist As String
    Private LastName As String

    ''' <summary>
    ''' Get waits for the worker, and the Double result is converted to Integer; with no current
    ''' playlist the result stays 0. Set queues the new position and returns without waiting.
    ''' </summary>
    Public Property PlayerPosition() As Integer Implements MusicAPI.PlayerPosition
        Get
            Try
                Dim mp_item As New MPAPPQItem
                mp_item.command = mp_command_types.get_player_position
                QueueAndWaitForMPQueue(mp_item)
                Return mp_item.result_dbl
            Catch ex As Exception
            End Try
            Return 0
        End Get
        Set(ByVal value As Integer)
            Try
                Dim mp_item As New MPAPPQItem
                mp_item.command = mp_command_types.set_player_position
                mp_item.set_val_int = value
                QueueItem(mp_item)
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' When LastPlay is not marked as playing, it is replaced with a fresh LastMusic whose iMode is
    ''' 11 before being returned, so the old values are discarded on read.
    ''' </summary>
    Public Property LastPlayInfo() As LastMusic
        Get
            If Not LastPlay.WasPlaying Then
                LastPlay = New LastMusic
                LastPlay.iMode = 11
            End If
            Return LastPlay
        End Get
        Set(ByVal value As LastMusic)
            LastPlay = value
        End Set
    End Property

    ''' <summary>
    ''' Asks the worker for the state code and casts it to player_state_values. If the wait throws,
    ''' the function ends without a Return and yields the default value 0.
    ''' </summary>
    Public Function PlayerState() As player_state_values Implements MusicAPI.PlayerState
        Try
            Dim mp_item As New MPAPPQItem
            mp_item.command = mp_command_types.player_state
            QueueAndWaitForMPQueue(mp_item)
            Return mp_item.result_int
        Catch ex As Exception
        End Try
    End Function

    Public ReadOnly Property CurrentStreamTitle() As String Implements MusicAPI.CurrentStreamTitle
        Get
            Return gCurrentStreamTitle
        End Get
    End Property

    ''' <summary>
    ''' Returns the live COM track object to the caller, bypassing the worker queue.
    ''' </summary>
    Public ReadOnly Property CurrentTrackInfo() As Object Implements MusicAPI.CurrentTrackInfo
        Get
            Try
                Return itunes.CurrentTrack
            Catch ex As Exception
            End Try
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property CurrentArtworkCollection() As Object
        Get
            Try
                Return itunes.CurrentTrack.Artwork
            Catch ex As Exception
            End Try
            Return Nothing
        End Get
    End Property


    Public ReadOnly Property CurrentTrack() As String Implements MusicAPI.CurrentTrack
        Get
            Return gCurrentTrack
        End Get
    End Property

    Public ReadOnly Property CurrentAlbum() As String Implements MusicAPI.CurrentAlbum
        Get
            Return gCurrentAlbum
        End Get
    End Property

    Public ReadOnly Property CurrentArtist() As String Implements MusicAPI.CurrentArtist
        Get
            Return gCurrentArtist
        End Get
    End Property

    ''' <summary>
    ''' Get returns the flag cached by the last UpdatePlayerStatus. Set queues set_player_mute
    ''' without waiting, so an immediate Get may still show the old value.
    ''' </summary>
    Public Property PlayerMute() As Boolean Implements MusicAPI.PlayerMute
        Get
            Return gPlayerMute
        End Get
        Set(ByVal Value As Boolean)
            Try
                Dim mp_item As New MPAPPQItem
                mp_item.command = mp_command_types.set_player_mute
                mp_item.set_val_int = Value
                QueueItem(mp_item)
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Sends -1, which HandleQueueItem turns into Mute = True.
    ''' </summary>
    Public Sub Mute() Implements MusicAPI.Mute
        Try
            Try
                Dim mp_item As New MPAPPQItem
                mp_item.command = mp_command_types.set_player_mute
                mp_item.set_val_int = -1
                QueueItem(mp_item)
            Catch ex As Exception
            End Try
        Catch ex As Exception
            hs.WriteLog("iTunes", "Error in Mute, " & ex.Message)
        End Try

    End Sub

    Public Sub UnMute() Implements MusicAPI.UnMute
        Try
            PlayerControl(player_control_values.player_unmute)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Flips the stored flag only. Nothing reaches iTunes until the next playlist start or
    ''' set_shuffle command, and the ini file is not updated.
    ''' </summary>
    Public Sub ShuffleToggle() Implements MusicAPI.ShuffleToggle
        gShuffle = Not gShuffle
    End Sub

    ''' <summary>
    ''' 1 means shuffled and 2 ordered; any other value given to the setter is treated as ordered.
    ''' The setter waits for the worker to apply it and saves 1 or 2 to the ini file, which
    ''' MPAppThreadProc reads back at start-up.
    ''' </summary>
    Public Property Shuffle() As Integer Implements MusicAPI.Shuffle
        Get
            If gShuffle Then Return 1
            Return 2
        End Get
        Set(ByVal Value As Integer)
            If Value = 1 Then
                gShuffle = True
                Dim mp_item As New MPAPPQItem
                mp_item.command = mp_command_types.set_shuffle_on
                QueueAndWaitForMPQueue(mp_item)
                hs.SaveINISetting("Settings", "gShuffle", "1", "itunes.ini")
            Else
                gShuffle = False
                Dim mp_item As New MPAPPQItem
                mp_item.command = mp_command_types.set_shuffle_off
                QueueAndWaitForMPQueue(mp_item)
                hs.SaveINISetting("Settings", "gShuffle", "2", "itunes.ini")
            End If
        End Set
    End Property
    Public ReadOnly Property ShuffleStatus() As String Implements MusicAPI.ShuffleStatus
        Get
            If gShuffle = True Then
                Return "shuffled"
            Else
                Return "ordered"
            End If
        End Get
    End Property
    ''' <summary>
    ''' The setter stores the mode, then waits for set_repeat, which applies it only if a current
    ''' playlist exists. Otherwise it takes effect when StartPlaying or MediaPlayerPlayPlaylist next
    ''' starts a playlist.
    ''' </summary>
    Public Property Repeat() As repeat_modes Implements MusicAPI.Repeat
        Get
            Return gRepeatMode
        End Get
        Set(ByVal Value As repeat_modes)
            gRepeatMode = Value
            Dim mp_item As New MPAPPQItem
            mp_item.command = mp_command_types.set_repeat
            QueueAndWaitForMPQueue(mp_item)
        End Set
    End Property
    Public ReadOnly Property RepeatStatus() As String Implements MusicAPI.RepeatStatus
        Get

            Select Case gRepeatMode
                Case repeat_modes.repeat_all
                    Return "All Repeat"
                Case repeat_modes.repeat_off
                    Return "No Repeat"
                Case repeat_modes.repeat_one
                    Return "Repeat One"
                Case Else
                    Return "Unknown"
            End Select
        End Get
    End Property

#End Region

#Region "playback controls"

    Public Sub Play() Implements MusicAPI.Play
        PlayerControl(player_control_values.player_play)
    End Sub

    Public Sub Pause() Implements MusicAPI.Pause
        Try
            PlayerControl(player_control_values.player_pause)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Same as ResumeFromPause: it resumes only a pause made through this class.
    ''' </summary>
    Public Sub PlayIfPaused() Implements MusicAPI.PlayIfPaused
        PlayerControl(player_control_values.player_unpause)
    End Sub

    Public Sub ResumeFromPause() Implements MusicAPI.ResumeFromPause
        PlayerControl(player_control_values.player_unpause)
    End Sub

    ''' <summary>
    ''' Makes two separate PlayerState round trips; the pause goes out only when neither reports
    ''' paused or stopped.
    ''' </summary>
    Public Sub PauseIfPlaying() Implements MusicAPI.PauseIfPlaying
        If PlayerState() <> player_state_values.paused And PlayerState() <> player_state_values.stopped Then
            PlayerControl(player_control_values.player_pause)
        End If
    End Sub

    Public Sub StopPlay() Implements MusicAPI.StopPlay
        PlayerControl(player_control_values.player_stop)
    End Sub

    Public Sub TrackNext() Implements MusicAPI.TrackNext
        PlayerControl(player_control_values.player_next)
    End Sub

    Public Sub TrackPrev() Implements MusicAPI.TrackPrev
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

    ''' <summary>
    ''' Get waits for the iTunes volume. Set accepts only 0 to 100 and queues the change without
    ''' waiting. It also mirrors the value into the device from GetOurDevice(gBaseCode, "2") as 200
    ''' plus the volume rounded to the nearest 5. Example: 47 / 5 = 9.4 rounds to 9, times 5 is 45,
    ''' plus 200 is 245. Whole numbers divided by 5 never end in .5, so no tie rounding occurs. The
    ''' device is written only when the value differs.
    ''' </summary>
    Public Property Volume() As Integer Implements MusicAPI.Volume
        Get

            Dim mp_item As New MPAPPQItem
            mp_item.command = mp_command_types.get_volume
            QueueAndWaitForMPQueue(mp_item)
            Return mp_item.result_int
        End Get
        Set(ByVal value As Integer)

            If value >= 0 And value <= 100 Then
                Dim mp_item As New MPAPPQItem
                mp_item.command = mp_command_types.set_volume
                mp_item.set_val_int = value
                QueueItem(mp_item)
                'set device value 
                'round the value to the nearest 5
                Dim iVal As Integer
                Try
                    Dim vd As Object = GetOurDevice(gBaseCode, "2")
                    If vd IsNot Nothing Then
                        iVal = value
                        iVal = (Math.Round(iVal / 5, 0))
                        iVal = iVal * 5
                        iVal = iVal + 200
                        If iVal <> CInt(hs.DeviceValue(vd.hc & vd.dc)) Then hs.SetDeviceValue((vd.hc & vd.dc), iVal)
                    End If
                Catch ex As Exception
                End Try
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the volume, adds 10 and caps at 100, then sends the new value. Example: 95 becomes
    ''' 100.
    ''' </summary>
    Public Sub VolumeUp() Implements MusicAPI.VolumeUp
        Try
            Dim mp_item As New MPAPPQItem
            mp_item.command = mp_command_types.get_volume
            QueueAndWaitForMPQueue(mp_item)
            Dim iVal As Integer = mp_item.result_int
            iVal = iVal + 10
            If iVal > 100 Then iVal = 100
            mp_item.command = mp_command_types.set_volume
            mp_item.set_val_int = iVal
            QueueAndWaitForMPQueue(mp_item)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Mirror of VolumeUp: subtracts 10 and floors at 0, so 4 becomes 0.
    ''' </summary>
    Public Sub VolumeDown() Implements MusicAPI.VolumeDown

        Try

            Dim mp_item As New MPAPPQItem
            mp_item.command = mp_command_types.get_volume
            QueueAndWaitForMPQueue(mp_item)
            Dim iVal As Integer = mp_item.result_int
            iVal = iVal - 10
            If iVal < 0 Then iVal = 0
            mp_item.command = mp_command_types.set_volume
            mp_item.set_val_int = iVal
            QueueAndWaitForMPQueue(mp_item)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Chooses a selection type from whichever arguments util.Valid accepts and hands it to
    ''' PlayMusicEx. A track takes priority and is paired first with a playlist, then with artist
    ''' and album, artist, album, or nothing else. Without a track the order is playlist, artist
    ''' with album, album, artist, genre, URL, and finally all tracks. Example: Artist "X" with
    ''' Genre "Y" plays artist X, because artist is tested before genre.
    ''' </summary>
    Public Sub PlayMusic(ByVal Artist As String, Optional ByVal Album As String = "", Optional ByVal PlayList As String = "", Optional ByVal Genre As String = "", Optional ByVal Track As String = "", Optional ByVal URL As String = "", Optional ByVal StartWithArtist As String = "", Optional ByVal StartWithTrack As String = "") Implements MusicAPI.PlayMusic
        Try
            If Artist Is Nothing Then Artist = ""
            If Album Is Nothing Then Album = ""
            If PlayList Is Nothing Then PlayList = ""
            If Genre Is Nothing Then Genre = ""
            If Track Is Nothing Then Track = ""

            If util.Valid(Track) Then
                If util.Valid(PlayList) Then
                    PlayMusicEx(player_selections.Playlist_Track, Track, "", "", PlayList, "", False, False, "", StartWithArtist, StartWithTrack)
                    Exit Sub
                End If
                If util.Valid(Artist) And util.Valid(Album) Then
                    PlayMusicEx(player_selections.Artist_Album_Track, Track, Album, Artist, "", "", False, False, "", StartWithArtist, StartWithTrack)
                    Exit Sub
                ElseIf util.Valid(Artist) Then
                    PlayMusicEx(player_selections.Artist_Track, Track, "", Artist, "", "", False, False, "", StartWithArtist, StartWithTrack)
                    Exit Sub
                ElseIf util.Valid(Album) Then
                    PlayMusicEx(player_selections.Album_Track, Track, Album, "", "", "", False, False, "", StartWithArtist, StartWithTrack)
                    Exit Sub
                Else
                    ' A track-only request drops StartWithArtist and StartWithTrack.
                    PlayMusicEx(player_selections.Track, Track, "", "", "", "", False, False, "", "", "")
                    Exit Sub
                End If
            End If

            If util.Valid(PlayList) Then
                PlayMusicEx(player_selections.Playlist, "", "", "", PlayList, "", False, False, "", StartWithArtist, StartWithTrack)
                Exit Sub
            End If

            If util.Valid(Album) And util.Valid(Artist) Then
                PlayMusicEx(player_selections.Artist_Album, "", Album, Artist, "", "", False, False, "", StartWithArtist, StartWithTrack)
                Exit Sub
            End If

            If util.Valid(Album) Then
                PlayMusicEx(player_selections.Album, "", Album, "", "", "", False, False, "", StartWithArtist, StartWithTrack)
                Exit Sub
            End If

            If util.Valid(Artist) Then
                PlayMusicEx(player_selections.Artist, "", "", Artist, "", "", False, False, "", StartWithArtist, StartWithTrack)
                Exit Sub
            End If

            If util.Valid(Genre) Then
                PlayMusicEx(player_selections.Genre, "", "", "", "", Genre, False, False, "", StartWithArtist, StartWithTrack)
                Exit Sub
            End If

            If util.Valid(URL) Then
                PlayMusicEx(player_selections.URL, "", "", "", "", "", False, False, URL, "", "")
                Exit Sub
            End If

            PlayMusicEx(player_selections.All_Tracks, "", "", "", "", "", False, False, "", StartWithArtist, StartWithTrack)
        Catch ex As Exception
            ' Failures show a message box and are logged.
            MsgBox("PlayMusic Exception:" & ex.Message & ", " & ex.StackTrace, MsgBoxStyle.Critical, "Error")
            hs.WriteLog("iTunes Error", "PlayMusic experienced an exception: " & ex.Message)
        End Try
    End Sub


    Public Function GetCurrentPlaylist() As track_desc() Implements MusicAPI.GetCurrentPlaylist
        Dim mp_item As New MPAPPQItem
        mp_item.command = mp_command_types.get_currentplaylist
        QueueAndWaitForMPQueue(mp_item)
        GetCurrentPlaylist = mp_item.tracksdesc
    End Function

    Public Function LibGetTracks(ByVal artist As String, ByVal album As String, ByVal genre As String) As System.Array Implements MusicAPI.LibGetTracks
        Dim mp_item As New MPAPPQItem
        mp_item.artist = artist
        mp_item.album = album
        mp_item.genre = genre
        mp_item.command = mp_command_types.lib_get_tracks
        QueueAndWaitForMPQueue(mp_item)
        LibGetTracks = mp_item.tracks
    End Function

    Public Function LibGetAlbums(ByVal artist As String, ByVal genre As String) As System.Array Implements MusicAPI.LibGetAlbums
        Dim mp_item As New MPAPPQItem
        mp_item.artist = artist
        mp_item.genre = genre
        mp_item.command = mp_command_types.lib_get_albums
        QueueAndWaitForMPQueue(mp_item)
        LibGetAlbums = mp_item.tracks
    End Function

    Public Function LibGetArtists(ByVal album As String, ByVal genre As String) As System.Array Implements MusicAPI.LibGetArtists
        Dim mp_item As New MPAPPQItem
        mp_item.album = album
        mp_item.genre = genre
        mp_item.command = mp_command_types.lib_get_artists
        QueueAndWaitForMPQueue(mp_item)
        LibGetArtists = mp_item.tracks
    End Function


    Public Function LibGetPlaylistTracks(ByVal playlist_name As String) As System.Array Implements MusicAPI.LibGetPlaylistTracks
        Dim mp_item As New MPAPPQItem
        mp_item.command = mp_command_types.lib_get_playlist_tracks
        mp_item.playlist_name = playlist_name
        QueueAndWaitForMPQueue(mp_item)
        LibGetPlaylistTracks = mp_item.tracks
    End Function

    ''' <summary>
    ''' Reads the cached AllPlaylists without contacting iTunes, so the result reflects the last
    ''' library load. Names come back in sorted-key order, or as a single "No Playlists" element
    ''' when the list is empty.
    ''' </summary>
    Public Function LibGetPlaylists() As System.Array Implements MusicAPI.LibGetPlaylists
        Dim d As System.Collections.DictionaryEntry
        Dim ar_playlists(0) As String
        ar_playlists(0) = ""
        Try
            Dim i As Integer = 0
            If AllPlaylists.Count = 0 Then
                ar_playlists(0) = "No Playlists"
                Return ar_playlists
            End If
            ReDim ar_playlists(AllPlaylists.Count - 1)
            For Each d In AllPlaylists
                ar_playlists(i) = d.Value
                i = i + 1
            Next
        Catch ex As Exception
            hs.WriteLog("iTunes Error", "LibGetPlaylists exception: " & ex.Message)
        End Try
        Return ar_playlists
    End Function

    ''' <summary>
    ''' Same as LibGetPlaylists for genres, returning "No Genres" when the list is empty. There is
    ''' no Try, so exceptions reach the caller.
    ''' </summary>
    Public Function LibGetGenres() As System.Array Implements MusicAPI.LibGetGenres
        Dim d As System.Collections.DictionaryEntry
        Dim ar_genres(0) As String
        If AllGenres.Count = 0 Then
            ar_genres(0) = "No Genres"
            Return ar_genres
        End If
        ReDim ar_genres(AllGenres.Count - 1)
        Dim i As Integer = 0
        For Each d In AllGenres
            ar_genres(i) = d.Value
            i = i + 1
        Next
        Return ar_genres
    End Function

    ''' <summary>
    ''' Track numbers are 1-based positions in the current playlist.
    ''' </summary>
    Public Sub SkipToTrack(ByVal track_num As Integer) Implements MusicAPI.SkipToTrack
        Dim mp_item As New MPAPPQItem
        mp_item.track_number = track_num
        mp_item.command = mp_command_types.skip_to_track_num
        QueueAndWaitForMPQueue(mp_item)
    End Sub

    Public Sub SkipToTrack(ByVal track_name As String) Implements MusicAPI.SkipToTrack
        Dim mp_item As New MPAPPQItem
        mp_item.track_name = track_name
        mp_item.command = mp_command_types.skip_to_track_name
        QueueAndWaitForMPQueue(mp_item)
    End Sub

#End Region

#Region "commands that enqueue commands on the mp com app"

    ''' <summary>
    ''' Packs all arguments into one PlayMusic request and waits for the worker to run
    ''' PlayMusicExLocal and refresh status.
    ''' </summary>
    Public Sub PlayMusicEx(ByVal PlayWhat As player_selections, ByVal track_name As String, ByVal album_name As String, ByVal artist_name As String, ByVal playlist_name As String, ByVal genre_name As String, Optional ByVal Faux As Boolean = False, Optional ByVal TrackContains As Boolean = False, Optional ByVal URL As String = "", Optional ByVal StartWithArtist As String = "", Optional ByVal StartWithTrack As String = "")
        Dim mp_item As New MPAPPQItem
        mp_item.PlayWhat = PlayWhat
        mp_item.track_name = track_name
        mp_item.album = album_name
        mp_item.artist = artist_name
        mp_item.playlist_name = playlist_name
        mp_item.genre = genre_name
        mp_item.Faux = Faux
        mp_item.TrackContains = TrackContains
        mp_item.url = URL
        mp_item.StartWithArtist = StartWithArtist
        mp_item.StartWithTrack = StartWithTrack
        mp_item.command = mp_command_types.PlayMusic
        QueueAndWaitForMPQueue(mp_item)

    End Sub

    ''' <summary>
    ''' Index 0 makes the worker call Play, starting or resuming the current playlist.
    ''' </summary>
    Public Sub StartPlay() Implements MusicAPI.StartPlay
        Dim mp_item As New MPAPPQItem
        mp_item.set_val_int = 0
        mp_item.command = mp_command_types.start_playlist_at_index
        QueueAndWaitForMPQueue(mp_item)
    End Sub

    Public ReadOnly Property LibLoading() As Boolean Implements MusicAPI.LibLoading
        Get
            Return gLoading
        End Get
    End Property

    Public ReadOnly Property IndexC() As Integer
        Get
            Return CurrentTrackIndex
        End Get
    End Property

    Public Function PlayListCreateNew(ByVal playlist_name As String) As String Implements MusicAPI.PlayListCreateNew
        Dim mp_item As New MPAPPQItem
        mp_item.playlist_name = playlist_name
        mp_item.command = mp_command_types.playlists_add_playlist
        QueueAndWaitForMPQueue(mp_item)
        Return (mp_item.result)
    End Function

    ''' <summary>
    ''' Used by HandleQueueItem on the worker, but it is public; a direct call talks to iTunes on
    ''' the caller's thread. result is "" on success or the error text.
    ''' </summary>
    Public Sub NewPlayList(ByVal playlist_name As String, ByRef result As String)
        Try
            itunes.CreatePlaylist(playlist_name)
        Catch ex As Exception
            result = "Unable to create new playlist: " & ex.Message
            Exit Sub
        End Try
        result = ""
    End Sub

    Public Function PlayListDeletePlaylist(ByVal playlist_name As String) As String Implements MusicAPI.PlayListDeletePlaylist
        Dim mp_item As New MPAPPQItem
        mp_item.command = mp_command_types.playlists_delete_playlist
        mp_item.playlist_name = playlist_name
        QueueAndWaitForMPQueue(mp_item)
        Return (mp_item.result)
    End Function

    ''' <summary>
    ''' PlayListDeleteTrackLocal never sets result, so this returns Nothing whether or not a track
    ''' was removed.
    ''' </summary>
    Public Function PlayListDeleteTrack(ByVal playlist_name As String, ByVal track_name As String, Optional ByVal Album As String = "") As String Implements MusicAPI.PlayListDeleteTrack
        Dim mp_item As New MPAPPQItem
        mp_item.command = mp_command_types.playlists_delete_track
        mp_item.playlist_name = playlist_name
        mp_item.track_name = track_name
        mp_item.album = Album
        QueueAndWaitForMPQueue(mp_item)
        Return (mp_item.result)
    End Function

    ''' <summary>
    ''' Returns Nothing on success, and an error message when the add fails, for instance when no
    ''' library track matches.
    ''' </summary>
    Public Function PlayListAddTrack(ByVal playlist_name As String, ByVal track_name As String, Optional ByVal Album As String = "") As String Implements MusicAPI.PlayListAddTrack
        Dim mp_item As New MPAPPQItem
        mp_item.command = mp_command_types.playlists_add_track
        mp_item.playlist_name = playlist_name
        mp_item.track_name = track_name
        mp_item.album = Album
        QueueAndWaitForMPQueue(mp_item)
        Return (mp_item.result)
    End Function

    ''' <summary>
    ''' The year comes back as text. A "" from a failed read cannot be converted and yields -1.
    ''' </summary>
    Public ReadOnly Property CTYear() As Integer Implements MusicAPI.CTYear
        Get
            Try
                Dim mp_item As New MPAPPQItem
                mp_item.command = mp_command_types.track_iteminfo
                mp_item.ItemInfoToGet = "WM/Year"
                QueueAndWaitForMPQueue(mp_item)
                CTYear = mp_item.result
            Catch ex As Exception
                CTYear = -1
            End Try
        End Get
    End Property

    Public ReadOnly Property CTSize() As Integer Implements MusicAPI.CTSize
        Get
            Try
                Dim mp_item As New MPAPPQItem
                mp_item.command = mp_command_types.track_iteminfo
                mp_item.ItemInfoToGet = "FileSize"
                QueueAndWaitForMPQueue(mp_item)
                CTSize = mp_item.result
            Catch ex As Exception
                CTSize = -1
            End Try
        End Get
    End Property

    Public ReadOnly Property CTSampleRate() As Integer Implements MusicAPI.CTSampleRate
        Get
            Try
                Dim mp_item As New MPAPPQItem
                mp_item.command = mp_command_types.track_iteminfo
                mp_item.ItemInfoToGet = "SampleRate"
                QueueAndWaitForMPQueue(mp_item)
                CTSampleRate = mp_item.result
            Catch ex As Exception
                CTSampleRate = -1
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Maps the 0 to 100 rating to a star bucket, where 1 to 20 is 1 star and 81 to 100 is 5, with
    ''' anything else giving 0. It then adds one star and writes stars × 20, capped at 100.
    ''' Examples: 50 is 3 stars and becomes 80; 0 becomes 20; 100 stays 100. A failed read returns
    ''' -1, which also lands in bucket 0 and sets 20.
    ''' </summary>
    Public Sub RatingIncrease() Implements MusicAPI.RatingIncrease
        Dim i As Integer = 0
        Try
            Dim ir As Integer = CTRating
            If ir >= 1 AndAlso ir <= 20 Then '1 star
                i = 1
            ElseIf ir >= 21 AndAlso ir <= 40 Then
                i = 2
            ElseIf ir >= 41 AndAlso ir <= 60 Then
                i = 3
            ElseIf ir >= 61 AndAlso ir <= 80 Then
                i = 4
            ElseIf ir >= 81 AndAlso ir <= 100 Then
                i = 5
            End If
            i = i + 1
            i = i * 20
            If i > 100 Then i = 100
            CTRating = i
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same buckets, minus one star, floored at 0. Examples: 50 becomes 40, 10 becomes 0, and 0
    ''' stays 0.
    ''' </summary>
    Public Sub RatingDecrease() Implements MusicAPI.RatingDecrease
        Dim i As Integer = 0
        Try
            Dim ir As Integer = CTRating
            If ir >= 1 AndAlso ir <= 20 Then '1 star
                i = 1
            ElseIf ir >= 21 AndAlso ir <= 40 Then
                i = 2
            ElseIf ir >= 41 AndAlso ir <= 60 Then
                i = 3
            ElseIf ir >= 61 AndAlso ir <= 80 Then
                i = 4
            ElseIf ir >= 81 AndAlso ir <= 100 Then
                i = 5
            End If

            i = i - 1
            i = i * 20
            If i < 0 Then i = 0
            CTRating = i
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Uses the 0 to 100 scale that the rating buckets assume. Get returns -1 when the read or
    ''' conversion fails, and Set waits for the worker to write the value.
    ''' </summary>
    Public Property CTRating() As Integer Implements MusicAPI.CTRating
        Get
            Try
                Dim mp_item As New MPAPPQItem
                mp_item.command = mp_command_types.track_iteminfo
                mp_item.ItemInfoToGet = "UserRating"
                QueueAndWaitForMPQueue(mp_item)
                CTRating = mp_item.result
            Catch ex As Exception
                CTRating = -1
            End Try
        End Get
        Set(ByVal iRating As Integer)
            Try
                Dim mp_item As New MPAPPQItem
                mp_item.command = mp_command_types.set_track_iteminfo
                mp_item.ItemInfoToSet = "UserRating"
                mp_item.set_val_int = iRating
                QueueAndWaitForMPQueue(mp_item)
            Catch ex As Exception
            End Try
        End Set
    End Property

    Public ReadOnly Property CTPlayedCount() As Integer Implements MusicAPI.CTPlayedCount
        Get
            Try
                Dim mp_item As New MPAPPQItem
                mp_item.command = mp_command_types.track_iteminfo
                mp_item.ItemInfoToGet = "UserPlayCount"
                QueueAndWaitForMPQueue(mp_item)
                CTPlayedCount = mp_item.result
            Catch ex As Exception
                CTPlayedCount = 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Always returns an empty string; no equaliser data is read.
    ''' </summary>
    Public ReadOnly Property CTEQ() As String Implements MusicAPI.CTEQ
        Get
            Try
                CTEQ = ""
            Catch ex As Exception
                CTEQ = ""
            End Try
        End Get
    End Property

    Public ReadOnly Property CTBitRate() As Integer Implements MusicAPI.CTBitRate
        Get
            Try
                Dim mp_item As New MPAPPQItem
                mp_item.command = mp_command_types.track_iteminfo
                mp_item.ItemInfoToGet = "CurrentBitRate"
                QueueAndWaitForMPQueue(mp_item)
                CTBitRate = mp_item.result
            Catch ex As Exception
                CTBitRate = -1
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the track duration as text, or "" on failure.
    ''' </summary>
    Public ReadOnly Property CTTime() As String Implements MusicAPI.CTTime
        Get
            Try
                Dim mp_item As New MPAPPQItem
                mp_item.command = mp_command_types.track_duration
                QueueAndWaitForMPQueue(mp_item)
                CTTime = mp_item.result
            Catch ex As Exception
                CTTime = ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Always -1.
    ''' </summary>
    Public ReadOnly Property CTBPM() As Integer Implements MusicAPI.CTBPM
        Get
            Try
                CTBPM = -1
            Catch ex As Exception
                CTBPM = -1
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The worker returns PlayedDate as text. Converting it back yields a DateTime of unspecified
    ''' kind, which ToLocalTime treats as UTC and shifts by the local offset. Any failure returns
    ''' DateTime.MinValue.
    ''' </summary>
    Public ReadOnly Property CTPlayedDate() As DateTime Implements MusicAPI.CTPlayedDate
        Get
            Try
                Dim mp_item As New MPAPPQItem
                mp_item.command = mp_command_types.track_iteminfo
                mp_item.ItemInfoToGet = "UserLastPlayedTime"
                QueueAndWaitForMPQueue(mp_item)
                Dim t As DateTime = mp_item.result
                CTPlayedDate = t.ToLocalTime
            Catch ex As Exception
                CTPlayedDate = DateTime.MinValue
            End Try
        End Get
    End Property

    Public ReadOnly Property CTComment() As String Implements MusicAPI.CTComment
        Get
            Try
                Dim mp_item As New MPAPPQItem
                mp_item.command = mp_command_types.track_iteminfo
                mp_item.ItemInfoToGet = "WM/Text"
                QueueAndWaitForMPQueue(mp_item)
                CTComment = mp_item.result
            Catch ex As Exception
                CTComment = ""
            End Try
        End Get
    End Property

    Public ReadOnly Property CTDuration() As Integer Implements MusicAPI.CTDuration
        Get
            Try
                Dim mp_item As New MPAPPQItem
                mp_item.command = mp_command_types.track_iteminfo
                mp_item.ItemInfoToGet = "Duration"
                QueueAndWaitForMPQueue(mp_item)
                CTDuration = mp_item.result
            Catch ex As Exception
                CTDuration = -1
            End Try
        End Get
    End Property

    Public ReadOnly Property CTKind() As String Implements MusicAPI.CTKind
        Get
            Try
                Dim mp_item As New MPAPPQItem
                mp_item.command = mp_command_types.track_iteminfo
                mp_item.ItemInfoToGet = "MediaType"
                QueueAndWaitForMPQueue(mp_item)
                CTKind = mp_item.result
            Catch ex As Exception
                CTKind = ""
            End Try
        End Get
    End Property

    Public ReadOnly Property CTLyrics() As String Implements MusicAPI.CTLyrics
        Get
            Try
                Dim mp_item As New MPAPPQItem
                mp_item.command = mp_command_types.track_iteminfo
                mp_item.ItemInfoToGet = "WM/Lyrics"
                QueueAndWaitForMPQueue(mp_item)
                CTLyrics = mp_item.result
            Catch ex As Exception
                CTLyrics = ""
            End Try
        End Get
    End Property

    Public ReadOnly Property CTGenre() As String
        Get
            Try
                Dim mp_item As New MPAPPQItem
                mp_item.command = mp_command_types.track_iteminfo
                mp_item.ItemInfoToGet = "WM/Genre"
                QueueAndWaitForMPQueue(mp_item)
                CTGenre = mp_item.result
            Catch ex As Exception
                CTGenre = ""
            End Try
        End Get
    End Property

    Public Sub AddTrackToCurrentPlaylist(ByVal artist_name As String, ByVal album_name As String, ByVal track_name As String)
        Dim mp_item As New MPAPPQItem
        mp_item.command = mp_command_types.add_track_to_playlist
        mp_item.artist = artist_name
        mp_item.album = album_name
        mp_item.track_name = track_name
        QueueAndWaitForMPQueue(mp_item)
    End Sub

    Public Function GetCurrentPlaylistTracks() As String()
        Dim mp_item As New MPAPPQItem
        mp_item.command = mp_command_types.get_currentplaylist_tracks
        QueueAndWaitForMPQueue(mp_item)
        Return mp_item.tracks
    End Function

    Public Sub ClearCurrentPlaylist()
        Dim mp_item As New MPAPPQItem
        mp_item.command = mp_command_types.clear_currentplaylist
        QueueAndWaitForMPQueue(mp_item)
    End Sub

#End Region

#Region "code that runs in the com app background thread"

    ''' <summary>
    ''' Runs on the worker. Resets every name list and the track list, parses the library XML at the
    ''' path iTunes reports, and then lists playlists from the first COM source. On error, the log
    ''' records it and the lists keep whatever was gathered so far.
    ''' </summary>
    Private Sub LoadLib() Implements MusicAPI.LoadLib
        Try
            AllAlbums = New SortedList
            AllArtists = New SortedList
            AllGenres = New SortedList
            AllPlaylists = New SortedList
            library = New System.Collections.Generic.List(Of Track)()
            Dim xmlSettings As New XmlReaderSettings
            ' With the DTD ignored and no resolver, the reader does not fetch the document type.
            ' Ignoring whitespace is essential: GenerateLibrary and GenerateTrack advance with
            ' fixed counts of Read calls, and whitespace nodes between tags would shift every
            ' step.
            xmlSettings.DtdProcessing = DtdProcessing.Ignore
            xmlSettings.XmlResolver = Nothing
            xmlSettings.IgnoreWhitespace = True
            hs.writelog("iTunes", "iTunes library file: " & itunes.LibraryXMLPath)
            Dim libReader As XmlReader = XmlReader.Create(itunes.LibraryXMLPath, xmlSettings)
            Console.WriteLine("reading XML FILE")
            Dim stime As DateTime = System.DateTime.Now
            While libReader.Read()
                'find the "Tracks" key then the associated dict
                If libReader.NodeType = XmlNodeType.Text And libReader.Value = "Tracks" Then
                    libReader.Read()
                    GenerateLibrary(libReader)
                End If
            End While

            Dim ITPLs As iTunesLib.IITPlaylistCollection
            ' COM collections are 1-based, so Item(1) is the first source. Its playlists are the
            ' ones offered, apart from the temporary HSTEMP.
            ITPLs = itunes.Sources.Item(1).Playlists()
            For Each ITPL As iTunesLib.IITPlaylist In ITPLs
                If ITPL Is Nothing = False Then
                    Dim s As String = ITPL.Name
                    ' HSTEMP is the temporary list this class builds for playback, so it is kept
                    ' out of the playlist names.
                    If s <> "HSTEMP" Then
                        Try
                            AllPlaylists.Add(s, s)
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Next

            ' Stores the COM track count rather than the number parsed, because CheckLibChange
            ' later compares against the COM count.
            gLibSize = itunes.LibraryPlaylist.Tracks.Count
            gPlaylistsSize = AllPlaylists.Count
            hs.writelog("iTunes", "Done getting track information")


        Catch ex As Exception
            hs.writelog("iTunes", "Error loading library: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the first library track that matches artist, album and track name to the current
    ''' playlist; an empty argument means any. When no playlist is current, a fresh HSTEMP is
    ''' created first. If no track matches, nothing is added.
    ''' </summary>
    Private Sub AddTrackToCurrentPlaylistLocal(ByVal artist As String, ByVal album As String, ByVal track As String)

        Dim ITPL As iTunesLib.IITPlaylist
        ITPL = itunes.CurrentPlaylist()
        If itunes.CurrentPlaylist Is Nothing Then
            ' A leftover HSTEMP is deleted so the new one starts empty.
            If (Not itunes.LibrarySource.Playlists.ItemByName("HSTEMP") Is Nothing) Then
                itunes.LibrarySource.Playlists.ItemByName("HSTEMP").Delete()
            End If
            ITPL = itunes.CreatePlaylist("HSTEMP")

            ar_current_playlist_valid = False
            ar_current_playlist_tracks_valid = False
        End If
        If artist = "" Then artist = Nothing
        If album = "" Then album = Nothing
        If track = "" Then track = Nothing
        Dim tracklist As List(Of Track) = LibraryFilterByTrack(Nothing, artist, album, track)

        If tracklist.Count = 0 Then Exit Sub

        ' AddTrack is called through late binding on Object.
        CObj(ITPL).AddTrack(tracklist(0).GetTrack())
        ' If there is still no current playlist, HSTEMP was just created. Playing it muted and
        ' stopping at once makes it the current playlist without audible output.
        If itunes.CurrentPlaylist Is Nothing Then
            itunes.Mute = True
            ITPL.PlayFirstTrack()
            itunes.Stop()
            itunes.Mute = False
        End If
    End Sub

    ''' <summary>
    ''' Finds the playlist by exact name, takes the first library track name that matches album and
    ''' track, and adds the main-library track of that name; an empty album matches any. If nothing
    ''' matches, tracks(0) throws and result gets the error text. On success result is left as it
    ''' was.
    ''' </summary>
    Private Sub PlayListAddTrackLocal(ByVal playlist_name As String, ByVal track_name As String, ByRef result As String, Optional ByVal Album As String = Nothing)
        Dim playlists As iTunesLib.IITPlaylistCollection = itunes.LibrarySource.Playlists
        Dim pl As iTunesLib.IITPlaylist
        Dim tracks As List(Of String)
        Try
            If Album = "" Then Album = Nothing
            For Each pl In itunes.LibrarySource.Playlists
                If pl.Name = playlist_name Then
                    tracks = LibraryFilter(Nothing, Nothing, Album, track_name)
                    CObj(pl).AddTrack(itunes.LibraryPlaylist.Tracks.ItemByName(tracks(0)))
                    Exit For
                End If
            Next
            PlayChangeNotifyCallback(player_status_change.PlayList)
        Catch ex As Exception
            result = "Error while addding track to playlist: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Removes the first track in the named playlist whose name matches and whose album matches
    ''' when one is given. Errors are logged, and result is never set.
    ''' </summary>
    Private Sub PlayListDeleteTrackLocal(ByVal playlist_name As String, ByVal track_name As String, ByRef result As String, Optional ByVal album As String = "")
        Dim pl As iTunesLib.IITPlaylist = itunes.LibrarySource.Playlists.ItemByName(playlist_name)
        Dim t As iTunesLib.IITTrack
        Try
            If pl Is Nothing Then Exit Sub
            For Each t In pl.Tracks
                ' An album of "" matches any album.
                If t.Name = track_name And (album = "" Or album = t.Album) Then
                    t.Delete()
                    Exit Sub
                End If
            Next
        Catch ex As Exception
            hs.writeLog("iTunes", "Error while deleting playlist track: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' result is "" when the playlist was found and deleted, an error text on exception, or "Unable
    ''' to find playlist" when no name matched.
    ''' </summary>
    Private Sub PlayListDeletePlaylistLocal(ByVal playlist_name As String, ByRef result As String)
        Try
            For Each pl As iTunesLib.IITPlaylist In itunes.LibrarySource.Playlists
                If pl.Name = playlist_name Then
                    pl.Delete()
                    result = ""
                    Exit Sub
                End If
            Next
        Catch ex As Exception
            result = "Error in PlayListDeletePlayList" & ex.Message
            Exit Sub
        End Try
        result = "Unable to find playlist " & playlist_name
    End Sub

    ''' <summary>
    ''' Compares names case-insensitively, trimming only the search text, then plays the first match
    ''' and sends song and status notifications.
    ''' </summary>
    Private Sub SkipToTrackName(ByVal track_name As String)
        Dim pl As iTunesLib.IITPlaylist
        Dim t As iTunesLib.IITTrack
        Try
            pl = itunes.CurrentPlaylist
            If pl Is Nothing Then Exit Sub
            For Each t In pl.Tracks
                If t.Name.ToUpper = track_name.Trim.ToUpper Then
                    t.Play()
                    UpdatePlayerStatus()
                    PlayChangeNotifyCallback(player_status_change.SongChanged)
                    PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)
                    Exit Sub
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Takes a 1-based track number. Values above the count are ignored, while 0 or negative values
    ''' fail inside Item and are swallowed.
    ''' </summary>
    Private Sub SkipToTrackNumber(ByVal track_num As Integer)
        Try
            If itunes.CurrentPlaylist Is Nothing Then Exit Sub
            If track_num <= itunes.CurrentPlaylist.Tracks.Count Then
                itunes.CurrentPlaylist.Tracks.Item(track_num).Play()
                UpdatePlayerStatus()
                PlayChangeNotifyCallback(player_status_change.SongChanged)
                PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stops playback and deletes the current playlist only when it is HSTEMP, invalidating the
    ''' caches. With no current playlist, reading its Name throws after Stop and the error is
    ''' ignored.
    ''' </summary>
    Private Sub ClearCurrentPlaylistLocal()
        Try
            itunes.Stop()
            If itunes.CurrentPlaylist.Name = "HSTEMP" Then
                'playing things added via addtotrack.  remove the list
                ar_current_playlist_valid = False
                ar_current_playlist_tracks_valid = False
                itunes.CurrentPlaylist.Delete()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the cached description array, or builds it. The array has Count + 1 slots, filled
    ''' from 1-based COM indexes into 0-based positions, so the last slot stays empty. With three
    ''' tracks the result has four elements, and the fourth is empty. A track that fails to read
    ''' leaves an empty entry, and with no current playlist the previous cache is returned.
    ''' </summary>
    Private Function GetCurrentPlaylistLocal() As track_desc()
        Dim i As Integer
        Dim t As track_desc
        Try
            If ar_current_playlist_valid Then Return ar_current_playlist
            Dim pl As iTunesLib.IITPlaylist = itunes.CurrentPlaylist
            If pl Is Nothing Then
                GetCurrentPlaylistLocal = ar_current_playlist
                Exit Function
            End If
            ReDim ar_current_playlist(pl.Tracks.Count)
            For i = 1 To pl.Tracks.Count
                t = New track_desc
                Try
                    t.album = pl.Tracks.Item(i).Album
                    t.artist = pl.Tracks.Item(i).Artist
                    t.name = pl.Tracks.Item(i).Name
                    t.length = pl.Tracks.Item(i).Duration
                    ar_current_playlist(i - 1) = t
                Catch ex As Exception
                    ar_current_playlist(i - 1) = Nothing
                End Try
            Next i
        Catch ex As Exception
            hs.WriteLog("iTunes Error", "GetCurrentPlaylist experienced exception: " & ex.Message)
            Return ar_current_playlist
        End Try
        ' Marked valid only after a full pass; the exception path above returns without setting
        ' the flag.
        ar_current_playlist_valid = True
        Return ar_current_playlist
    End Function

    ''' <summary>
    ''' Caches track names the same way as GetCurrentPlaylistLocal, with a spare last slot left
    ''' empty. With no current playlist it returns a new one-element array and leaves the cache
    ''' unchanged.
    ''' </summary>
    Private Function GetCurrentPlaylistTracksLocal() As System.Array
        Dim ITTracks As iTunesLib.IITTrackCollection
        Dim i As Integer

        If itunes.CurrentPlaylist Is Nothing Then
            Dim ar_t(0) As String
            Return ar_t
        End If
        If ar_current_playlist_tracks_valid Then Return ar_current_playlist_tracks
        ReDim ar_current_playlist_tracks(itunes.CurrentPlaylist.Tracks.Count)

        ITTracks = itunes.CurrentPlaylist.Tracks
        For i = 1 To itunes.CurrentPlaylist.Tracks.Count
            ar_current_playlist_tracks(i - 1) = ITTracks.Item(i).Name
        Next i

        ar_current_playlist_tracks_valid = True
        Return ar_current_playlist_tracks
    End Function

    ''' <summary>
    ''' Empty strings become Nothing so they act as wildcards; the result may contain repeated
    ''' names.
    ''' </summary>
    Private Function LibGetTracksLocal(ByVal artist As String, ByVal album As String, ByVal genre As String) As String()
        If artist = "" Then artist = Nothing
        If genre = "" Then genre = Nothing
        If album = "" Then album = Nothing
        Return LibraryFilter(genre, artist, album, Nothing).ToArray()
    End Function

    ''' <summary>
    ''' Returns the distinct, non-empty album names among tracks that match artist and genre, sorted
    ''' with ArtistAlbumComparer; an empty argument means any. Contains is a linear search, so the
    ''' cost grows with the number of tracks times the number of albums.
    ''' </summary>
    Private Function LibGetAlbumsLocal(ByVal artist As String, ByVal genre As String) As String()
        If artist = "" Then artist = Nothing
        If genre = "" Then genre = Nothing
        Dim ar_albums As New List(Of String)
        For Each t As Track In library
            If t Is Nothing = False Then
                If ((artist Is Nothing) Or t.Artist = artist) And ((genre Is Nothing) Or t.Genre = genre) Then
                    If ar_albums.Contains(t.Album) = False Then
                        If Not t.Album Is Nothing Then
                            If t.Album <> "" Then
                                ar_albums.Add(t.Album)
                            End If
                        End If
                    End If
                End If
            End If
        Next
        Dim comparer As New ArtistAlbumComparer()
        Dim ITArray As String() = ar_albums.ToArray()
        Array.Sort(ITArray, comparer)
        Return ITArray
    End Function

    ''' <summary>
    ''' Orders names as if a leading "The " in any case were absent, then compares with
    ''' String.Compare. Example: "The Beatles" compares as "Beatles" and so sorts before "Cream".
    ''' </summary>
    Public Class ArtistAlbumComparer
        Implements IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim s1 As String = CType(x, String)
            Dim s2 As String = CType(y, String)
            If s1.ToLower().StartsWith("the ") Then
                s1 = s1.Remove(0, 4)
            End If
            If s2.ToLower.StartsWith("the ") Then
                s2 = s2.Remove(0, 4)
            End If
            Return String.Compare(s1, s2)
        End Function
    End Class

    ''' <summary>
    ''' Same as LibGetAlbumsLocal, but collects distinct artists among tracks that match album and
    ''' genre.
    ''' </summary>
    Private Function LibGetArtistsLocal(ByVal album As String, ByVal genre As String) As String()
        If album = "" Then album = Nothing
        If genre = "" Then genre = Nothing
        Dim ar_artists As New List(Of String)
        For Each t As Track In library
            If t Is Nothing = False Then
                If ((album Is Nothing) Or t.Album = album) And ((genre Is Nothing) Or t.Genre = genre) Then
                    If ar_artists.Contains(t.Artist) = False Then
                        If Not t.Artist Is Nothing Then
                            If t.Artist <> "" Then
                                ar_artists.Add(t.Artist)
                            End If
                        End If
                    End If
                End If
            End If
        Next
        Dim comparer As New ArtistAlbumComparer()
        Dim ITArray As String() = ar_artists.ToArray()
        Array.Sort(ITArray, comparer)
        Return ITArray
    End Function

    ''' <summary>
    ''' Returns the names of a playlist's tracks in order. A Nothing name gives a one-element array
    ''' holding "", and a playlist with no tracks gives Nothing. Errors inside the Try are logged,
    ''' and whatever was filled is returned.
    ''' </summary>
    Private Function LibGetPlaylistTracksLocal(ByVal playlist_name As String) As String()
        Dim i As Integer
        Dim ar_tracks() As String = Nothing
        If playlist_name Is Nothing Then
            ReDim ar_tracks(0)
            ar_tracks(0) = ""
            Return ar_tracks
        End If
        Dim playlist As iTunesLib.IITPlaylist = itunes.LibrarySource.Playlists.ItemByName(playlist_name)
        Try
            If playlist.Tracks.Count = 0 Then
                Return ar_tracks
            End If
            ReDim ar_tracks(playlist.Tracks.Count - 1)
            For i = 0 To playlist.Tracks.Count - 1
                ar_tracks(i) = playlist.Tracks.Item(i + 1).Name
            Next
        Catch ex As Exception
            hs.WriteLog("iTunes", "Error, could not get tracks for playlist: " & ex.Message)
        End Try

        Return ar_tracks
    End Function

    ''' <summary>
    ''' Copies the named playlist into a freshly created HSTEMP and plays the copy, so shuffle and
    ''' repeat are set on HSTEMP and the source playlist keeps its own settings. Play starts at a
    ''' track named track_name if one is given, otherwise at the first track. Unless Faux is set,
    ''' status is refreshed and song, status and playlist notifications are sent, even when the
    ''' source playlist was not found.
    ''' </summary>
    Private Sub MediaPlayerPlayPlaylist(ByVal playlist_name As String, ByVal track_name As String, ByVal TrackContains As Boolean, Optional ByVal Faux As Boolean = False, Optional ByVal playall As Boolean = False)
        Dim PlaylistCount As Integer, PL As iTunesLib.IITPlaylist = Nothing

        If playlist_name Is Nothing Then playlist_name = ""
        If track_name Is Nothing Then track_name = ""

        Dim findTrack As iTunesLib.IITTrack
        Try
            Try
                PL = itunes.LibrarySource.Playlists.ItemByName(playlist_name)
            Catch ex As Exception
            End Try
            If PL Is Nothing Then
                hs.WriteLog("iTunes", "Error attempting to play playlist, not found: " & playlist_name)
            Else

                Try
                    itunes.Stop()
                Catch ex As Exception
                End Try

                ' The old HSTEMP is removed first; any error here, such as there being none, is
                ' ignored.
                Try
                    itunes.Sources.Item(1).Playlists.ItemByName("HSTEMP").Delete()
                Catch ex As Exception
                End Try

                Dim ITPL As iTunesLib.IITPlaylist
                Try
                    ar_current_playlist_valid = False
                    ar_current_playlist_tracks_valid = False
                    ITPL = itunes.CreatePlaylist("HSTEMP")
                Catch ex As Exception
                    hs.WriteLog("iTunes", "Error creating temp playlist: " & ex.Message)
                    Exit Sub
                End Try

                Dim tracks As iTunesLib.IITTrackCollection = PL.Tracks

                ' COM track indexes run from 1 to Count.
                For PlaylistCount = 1 To PL.Tracks.Count
                    CObj(ITPL).AddTrack(tracks.Item(PlaylistCount))
                Next
                findTrack = Nothing
                If track_name <> "" Then
                    ' The loop has no early exit, so when several tracks share the name the last
                    ' one is played. The match is exact unless TrackContains is set.
                    For Each it As iTunesLib.IITTrack In ITPL.Tracks
                        If it.Name = track_name OrElse (TrackContains AndAlso it.Name.Contains(track_name)) Then
                            findTrack = it
                        End If
                    Next
                End If

                ITPL.Shuffle = gShuffle
                If Not findTrack Is Nothing Then
                    findTrack.Play()
                Else
                    ITPL.PlayFirstTrack()
                End If

                ' Evaluating CurrentArtworkFile exports the new track's artwork; the property
                ' discards the assignment itself.
                CurrentAlbumArtPath = CurrentArtworkFile(hs.GetAppPath & "\html\iTunes\images\")
                SetRepeatMode()
            End If

            If Faux = False Then
                UpdatePlayerStatus()
                PlayChangeNotifyCallback(player_status_change.SongChanged)
                PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)
                PlayChangeNotifyCallback(player_status_change.PlayList)
            End If
        Catch ex As Exception
            hs.WriteLog("iTunes", "Error: Unable to play playlist: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the worker for a PlayMusic request. Nothing strings become "", and an
    ''' Unknown_Nothing selection returns unless Faux is set. With Faux, any selection outside the
    ''' listed kinds, URL included, becomes All_Tracks. URL requests play the address directly,
    ''' playlist requests go to MediaPlayerPlayPlaylist, and other kinds build HSTEMP from the
    ''' library filter through StartPlaying and then send a playlist notification.
    ''' </summary>
    Private Sub PlayMusicExLocal(ByVal PlayWhat As player_selections, ByVal track_name As String, ByVal album_name As String, ByVal artist_name As String, ByVal playlist_name As String, ByVal genre_name As String, Optional ByVal Faux As Boolean = False, Optional ByVal TrackContains As Boolean = False, Optional ByVal URL As String = "", Optional ByVal StartWithArtist As String = "", Optional ByVal StartWithTrack As String = "")
        Dim iNowStartPos As Integer = 0
        Dim iPlayListCount As Integer = 0
        Try
            If track_name Is Nothing Then track_name = ""
            If album_name Is Nothing Then album_name = ""
            If artist_name Is Nothing Then artist_name = ""
            If playlist_name Is Nothing Then playlist_name = ""
            If genre_name Is Nothing Then genre_name = ""

            If PlayWhat = player_selections.Unknown_Nothing Then
                If Faux = False Then Exit Sub
            End If

            If Faux And (Not PlayWhat = player_selections.Album) And (Not PlayWhat = player_selections.Album_Track) And (Not PlayWhat = player_selections.All_Tracks) And (Not PlayWhat = player_selections.Artist) And (Not PlayWhat = player_selections.Artist_Album) And (Not PlayWhat = player_selections.Artist_Album_Track) And (Not PlayWhat = player_selections.Artist_Track) And (Not PlayWhat = player_selections.Genre) And (Not PlayWhat = player_selections.Playlist) And (Not PlayWhat = player_selections.Playlist_Track) And (Not PlayWhat = player_selections.Track) Then
                PlayWhat = player_selections.All_Tracks
            End If
        Catch ex As Exception
            hs.writelog("error", "PlayMusicEx error: " & ex.Message)
        End Try

        If PlayWhat = player_selections.URL Then
            ' PlayerControl and APIPlayURL both wait on the queue, which on this worker thread
            ' means their commands run inline.
            PlayerControl(player_control_values.player_stop)
            APIPlayURL(URL, False)
            PlayChangeNotifyCallback(player_status_change.PlayList)
            Exit Sub
        End If

        ' Playlist starts at StartWithTrack while Playlist_Track starts at track_name. Both return
        ' here, so MediaPlayerPlayPlaylist's own notifications replace the one sent below.
        If PlayWhat = player_selections.Playlist Then MediaPlayerPlayPlaylist(playlist_name, StartWithTrack, TrackContains, Faux, True) : Exit Sub
        If PlayWhat = player_selections.Playlist_Track Then MediaPlayerPlayPlaylist(playlist_name, track_name, TrackContains, Faux, False) : Exit Sub

        Try
            Select Case PlayWhat

                Case player_selections.Track
                    ' A track-only selection passes "" as the first track, so StartPlaying plays
                    ' from the start of the filtered list.
                    StartPlaying(Nothing, Nothing, Nothing, track_name, "")
                Case player_selections.Album
                    StartPlaying(Nothing, album_name, Nothing, Nothing, StartWithTrack)
                Case player_selections.Album_Track
                    ' Album_Track passes Nothing as the first track, so play starts at the first
                    ' matching track.
                    StartPlaying(Nothing, album_name, Nothing, track_name, Nothing)
                Case player_selections.Artist
                    StartPlaying(Nothing, Nothing, artist_name, Nothing, StartWithTrack)
                Case player_selections.Artist_Album
                    StartPlaying(Nothing, album_name, artist_name, Nothing, StartWithTrack)
                Case player_selections.Artist_Album_Track
                    StartPlaying(Nothing, album_name, artist_name, track_name, StartWithTrack)
                Case player_selections.Genre
                    StartPlaying(genre_name, Nothing, Nothing, Nothing, StartWithTrack)
                Case player_selections.Artist_Track
                    StartPlaying(Nothing, Nothing, artist_name, track_name, StartWithTrack)
                Case player_selections.All_Tracks
                    StartPlaying(Nothing, Nothing, Nothing, Nothing, StartWithTrack)
            End Select
            PlayChangeNotifyCallback(player_status_change.PlayList)
        Catch ex As Exception
            hs.writelog("iTunes", "Error in PlayMusicEx: " & ex.Message)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Plays a URL or file through set_url, then asks for the new track's kind. If it reads
    ''' "video", a request to enable visuals is queued without waiting. The normal path returns
    ''' True.
    ''' </summary>
    Private Function APIPlayURL(ByVal url As String, ByVal NoQueue As Boolean) As Boolean
        Err.Clear()
        Try
            Dim mp_item As New MPAPPQItem
            mp_item.command = mp_command_types.set_url
            mp_item.url = url
            QueueAndWaitForMPQueue(mp_item)
            Dim mp_itemy As New MPAPPQItem
            mp_itemy.command = mp_command_types.track_mediatype
            QueueAndWaitForMPQueue(mp_itemy)

            If mp_itemy.mediatype.Trim.ToLower = "video" Then
                Dim mp_itemz As New MPAPPQItem
                mp_itemz.command = mp_command_types.video_enable_visuals
                QueueItem(mp_itemz)
            End If

        Catch ex As Exception
            If Err.Number < 0 Then
                Try
                    Err.Clear()
                Catch excc As Exception
                    hs.WriteLog("iTunes", "APIPlayTrack Unable to play selection (" & Err.Number.ToString & "): " & excc.Message)
                    CurrentAlbumArtPath = hs.GetAppPath & "\html\iTunes\images\noart.jpeg"
                    Return False
                End Try
            End If
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Writes the last-play fields to the ini file under the keys MPAppThreadProc reads back;
    ''' GetLastFP saves LastFP separately. Failures are ignored.
    ''' </summary>
    Private Sub SaveLastPlay()
        Try
            hs.SaveINISetting("Last Play", "Album", LastPlay.Album, "itunes.ini")
            hs.SaveINISetting("Last Play", "Artist", LastPlay.Artist, "itunes.ini")
            hs.SaveINISetting("Last Play", "Genre", LastPlay.Genre, "itunes.ini")
            hs.SaveINISetting("Last Play", "Playlist", LastPlay.Playlist, "itunes.ini")
            hs.SaveINISetting("Last Play", "Track", LastPlay.Track, "itunes.ini")
            hs.SaveINISetting("Last Play", "Mode", LastPlay.iMode.ToString, "itunes.ini")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the library's track count, or the number of distinct non-HSTEMP playlist
    ''' names, differs from what the last load recorded, and logs which one changed. Only counts are
    ''' compared, so a rename, or a removal balanced by an addition, returns False. It returns False
    ''' while loading and on any error, and it calls iTunes directly on the caller's thread.
    ''' Example: 1,200 tracks loaded and 1,201 now gives True.
    ''' </summary>
    Friend Function CheckLibChange() As Boolean
        CheckLibChange = False
        If gLoading = True Then Exit Function 'no change while we are loading
        Try

            Dim ITPL As iTunesLib.IITPlaylist
            If itunes.LibraryPlaylist.Tracks.Count <> gLibSize Then
                hs.writelog("iTunes", "The number of tracks in the main library has changed from " & gLibSize.ToString & " to " & itunes.LibraryPlaylist.Tracks.Count.ToString)
                CheckLibChange = True
                Exit Function
            End If

            Dim ITPLs As iTunesLib.IITPlaylistCollection
            ITPLs = itunes.Sources.Item(1).Playlists()
            Dim sCur As String
            Dim c As Integer = 0


            ' A SortedList counts each distinct name once, the same way LoadLib filled
            ' AllPlaylists, so c is comparable with gPlaylistsSize.
            Dim ar_playlists As New SortedList
            For Each ITPL In ITPLs
                If ITPL Is Nothing = False Then
                    sCur = ITPL.Name
                    If sCur <> "HSTEMP" Then

                        Try
                            ar_playlists.Add(sCur, sCur)
                            c = c + 1
                        Catch ex As Exception
                        End Try

                    End If
                End If
            Next
            If c <> gPlaylistsSize Then
                hs.writelog("iTunes", "The number of playlists in the main library has changed from " & gPlaylistsSize.ToString & " to " & c.ToString)
                CheckLibChange = True
                Exit Function
            End If

        Catch ex As Exception
        End Try
    End Function


#Region "HS Interface"

#Region "Thread Control"

    ''' <summary>
    ''' Aborts the pause-check thread if it exists and is alive.
    ''' </summary>
    Private Sub KillPCThread()
        If PauseCheckThread Is Nothing = False Then
            If PauseCheckThread.IsAlive = True Then
                PauseCheckThread.Abort()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Increments, saves and returns the artwork counter, so numbers keep rising across restarts.
    ''' Example: 0 becomes 1, and 1 is saved.
    ''' </summary>
    Private Function GetLastFP() As Integer
        LastFP = LastFP + 1

        hs.SaveINISetting("Last Play", "LastFP", LastFP, "itunes.ini")

        GetLastFP = LastFP

    End Function


    ''' <summary>
    ''' Removes the characters listed by Path.GetInvalidPathChars; Nothing or whitespace-only input
    ''' gives "". Mid is 1-based, so the loop runs from 1 to Len. Example: "a|b" becomes "ab".
    ''' </summary>
    Private Function StripChars(ByVal sIn As String) As String
        Dim i As Integer, s As String
        Dim ar() As Char
        Dim sInvalid As String

        If sIn Is Nothing Then Return ""

        If sIn.Trim = "" Then Return ""
        s = ""
        ar = IO.Path.GetInvalidPathChars
        sInvalid = ""
        For i = 0 To UBound(ar)
            sInvalid = sInvalid & ar(i).ToString
        Next
        For i = 1 To Len(sIn)
            If InStr(sInvalid, Mid$(sIn, i, 1)) = 0 Then
                s = s & Mid$(sIn, i, 1)
            End If
        Next
        Return s
    End Function

#End Region

#Region "Player Functions"

    ''' <summary>
    ''' Maps a player_control_values action to a worker command. Play, pause, stop, next and
    ''' previous wait for the worker and then send notifications, and the volume steps are queued
    ''' without waiting. The video commands go straight onto MPAPPQ, which throws and is logged if
    ''' the worker has not created the queue. Actions with no case do nothing.
    ''' </summary>
    Friend Sub PlayerControl(ByVal action As player_control_values)
        Dim mp_item As MPAPPQItem
        Try
            Select Case action
                Case player_control_values.player_unpause 'play if we are paused, otherwise do nothing
                    bTrackStop = False
                    HSPlaying = True
                    mp_item = New MPAPPQItem
                    mp_item.command = mp_command_types.player_resume
                    QueueAndWaitForMPQueue(mp_item)

                    PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)
                Case player_control_values.player_play
                    gPlayerPaused = False
                    bTrackStop = False
                    HSPlaying = True
                    mp_item = New MPAPPQItem
                    mp_item.command = mp_command_types.player_play
                    QueueAndWaitForMPQueue(mp_item)
                    PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)
                Case player_control_values.player_pause
                    ' A pause flagged by util.AudioEventPausedUs is consumed here: the flag is
                    ' cleared and this request is dropped.
                    If util.AudioEventPausedUs Then
                        util.AudioEventPausedUs = False
                        Exit Sub
                    End If
                    gPlayerPaused = True
                    mp_item = New MPAPPQItem
                    mp_item.command = mp_command_types.player_pause
                    QueueAndWaitForMPQueue(mp_item)
                    PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)
                Case player_control_values.player_stop
                    HSPlaying = False
                    gPlayerPaused = False
                    mp_item = New MPAPPQItem
                    mp_item.command = mp_command_types.player_stop
                    QueueAndWaitForMPQueue(mp_item)
                    PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)
                Case player_control_values.player_next

                    mp_item = New MPAPPQItem
                    mp_item.command = mp_command_types.player_next
                    QueueAndWaitForMPQueue(mp_item)
                    ' UpdatePlayerStatus may already raise SongChanged, and this branch raises it
                    ' again regardless.
                    UpdatePlayerStatus()
                    PlayChangeNotifyCallback(player_status_change.SongChanged)
                    PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)
                Case player_control_values.player_prev
                    mp_item = New MPAPPQItem
                    mp_item.command = mp_command_types.player_prev
                    QueueAndWaitForMPQueue(mp_item)
                    UpdatePlayerStatus()
                    PlayChangeNotifyCallback(player_status_change.SongChanged)
                    PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)
                Case player_control_values.player_mute

                    mp_item = New MPAPPQItem
                    mp_item.command = mp_command_types.player_mute
                    QueueAndWaitForMPQueue(mp_item)

                Case player_control_values.player_unmute
                    mp_item = New MPAPPQItem
                    mp_item.command = mp_command_types.player_unmute
                    QueueAndWaitForMPQueue(mp_item)

                Case player_control_values.player_volume_up
                    mp_item = New MPAPPQItem
                    mp_item.command = mp_command_types.player_volume_up
                    QueueItem(mp_item)

                Case player_control_values.player_volume_down
                    mp_item = New MPAPPQItem
                    mp_item.command = mp_command_types.player_volume_down
                    QueueItem(mp_item)

                Case player_control_values.player_enable_visuals
                    mp_item = New MPAPPQItem
                    mp_item.command = mp_command_types.video_enable_visuals
                    MPAPPQ.Enqueue(mp_item)

                Case player_control_values.player_hide_video
                    mp_item = New MPAPPQItem
                    mp_item.command = mp_command_types.video_hide_video
                    MPAPPQ.Enqueue(mp_item)

                Case player_control_values.player_enable_fullscreen_visuals
                    mp_item = New MPAPPQItem
                    mp_item.command = mp_command_types.video_enable_fullscreen_visuals
                    MPAPPQ.Enqueue(mp_item)

                Case player_control_values.player_disable_fullscreen_visuals
                    mp_item = New MPAPPQItem
                    mp_item.command = mp_command_types.video_disable_fullscreen_visuals
                    MPAPPQ.Enqueue(mp_item)

            End Select
        Catch ex As Exception
            hs.WriteLog("iTunes Error", "Exception in player control attempting " & action.ToString & ": " & ex.Message)

        End Try
    End Sub

#End Region

#Region "New Code"


    ''' <summary>
    ''' Recreates HSTEMP and fills it with the library tracks that match the filters, resolving each
    ''' by persistent ID and adding only file-based tracks; an empty filter means any. Returns
    ''' Nothing if the playlist cannot be created, and a track that fails to resolve or add is
    ''' skipped.
    ''' </summary>
    Private Function GeneratePlayList(ByVal genre As String, ByVal album As String, ByVal artist As String, ByVal track As String) As iTunesLib.IITPlaylist

        Dim PL As iTunesLib.IITPlaylist
        Dim i As Integer
        Dim playlistTracks As List(Of Track)

        If genre = "" Then genre = Nothing
        If album = "" Then album = Nothing
        If artist = "" Then artist = Nothing
        If track = "" Then track = Nothing

        Try
            itunes.Sources.Item(1).Playlists.ItemByName("HSTEMP").Delete()
        Catch ex As Exception
        End Try

        Try
            ar_current_playlist_valid = False
            ar_current_playlist_tracks_valid = False
            PL = itunes.CreatePlaylist("HSTEMP")
        Catch ex As Exception
            hs.WriteLog("iTunes", ex.Message)
            Return Nothing
        End Try
        playlistTracks = LibraryFilterByTrack(genre, artist, album, track)

        For Each t As Track In playlistTracks
            Try
                Dim it As IITTrack = t.GetTrack
                ' Other kinds, such as URL tracks, are left out.
                If it.Kind = ITTrackKind.ITTrackKindFile Then
                    CObj(PL).AddTrack(it)
                End If
                i = i + 1
                ' Pumps messages once every 501 tracks: when i reaches 501, DoEvents runs and i
                ' resets to 0.
                If i > 500 Then
                    Application.DoEvents()
                    i = 0
                End If
            Catch ex As Exception
                Dim m As String
                m = ex.Message
            End Try
        Next
        Return PL
    End Function


    ''' <summary>
    ''' Builds HSTEMP for the filters, applies gShuffle and the repeat mode, then plays either the
    ''' first track or the first track named exactly firstTrack; if no track has that name, nothing
    ''' starts. If GeneratePlayList returns Nothing, setting Shuffle throws and the caller's Try
    ''' logs it.
    ''' </summary>
    Private Sub StartPlaying(ByVal genre As String, ByVal album As String, ByVal artist As String, ByVal track As String, ByVal firstTrack As String)
        Dim PL As iTunesLib.IITPlaylist

        Try
            PL = GeneratePlayList(genre, album, artist, track)
        Catch ex As Exception
            hs.writelog("iTunes", "Error starting to play: " & ex.Message)
            Exit Sub
        End Try

        PL.Shuffle = gShuffle

        ' Repeat returns gRepeatMode; any value other than all or one falls to repeat off.
        Select Case Repeat
            Case repeat_modes.repeat_all
                PL.SongRepeat = ITPlaylistRepeatMode.ITPlaylistRepeatModeAll
            Case repeat_modes.repeat_one
                PL.SongRepeat = ITPlaylistRepeatMode.ITPlaylistRepeatModeOne
            Case Else
                PL.SongRepeat = ITPlaylistRepeatMode.ITPlaylistRepeatModeOff
        End Select

        ' Or evaluates both sides, and comparing Nothing with "" in VB does not throw, so a
        ' Nothing firstTrack takes this branch.
        If firstTrack Is Nothing = True Or firstTrack = "" Then
            PL.PlayFirstTrack()
        Else
            Dim it As iTunesLib.IITTrack
            For Each it In PL.Tracks
                If it.Name = firstTrack Then
                    it.Play()
                    Exit Sub
                End If
            Next
        End If

    End Sub

#End Region

#End Region

End Class
