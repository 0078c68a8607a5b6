' Declares the shared types and state of the media player API class: a message record that carries
' a command, its arguments and its reply, a fixed-capacity ring queue, delegate signatures for
' notifications, and the command enum. The track properties show the message pattern. Each one
' builds a track_iteminfo message naming the attribute to read, passes it to
' QueueAndWaitForMPQueue, then returns the message's result field. On any exception it returns an
' empty string instead. Sorted lists hold the library's albums, artists, genres and playlists.
Imports System.Threading
Imports System.Net.Sockets
Imports WMPLib
Imports System.Web
Imports Scheduler
Imports HomeSeerAPI

Partial Public Class HSMusicAPI
    Inherits MarshalByRefObject

#Region "Internal Variables"


    Public bNoPLDupes As Boolean = True
    Public LastFP As Integer = 0
    Dim bTrackStop As Boolean = False

    Private mvarAPIName As String = "MediaPlayer"

    ''' <summary>
    ''' Stores the instance number and name; the given name replaces the "MediaPlayer" default set
    ''' on the field initializer.
    ''' </summary>
    Public Sub New(ByVal APIInstance As Integer, ByVal APIName As String)
        mvarAPIInstance = APIInstance
        mvarAPIName = APIName
    End Sub

#End Region

#Region "Structures and Enums"

    ' Media Player library/playlist data (non-core)
    Public ReadOnly Property CTKind() As String
        Get
            ' Reads the MediaType attribute through the command queue; msg.result is read as soon
            ' as QueueAndWaitForMPQueue returns, so that call has to have filled it by then.
            Try
                Dim msg As New MPAPPQItem
                msg.command = mp_command_types.track_iteminfo
                msg.ItemInfoToGet = "MediaType"
                QueueAndWaitForMPQueue(msg)
                Return msg.result
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Same queued lookup as CTKind but for the WM/Lyrics attribute; an empty string comes back
    ''' both for a track without lyrics and for a failed lookup, so callers cannot tell them apart.
    ''' </summary>
    Public ReadOnly Property CTLyrics() As String
        Get
            Try
                Dim msg As New MPAPPQItem
                msg.command = mp_command_types.track_iteminfo
                msg.ItemInfoToGet = "WM/Lyrics"
                QueueAndWaitForMPQueue(msg)
                Return msg.result
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Same queued lookup for the WM/Genre attribute, with the same empty-string fallback on error.
    ''' </summary>
    Public ReadOnly Property CTGenre() As String
        Get
            Try
                Dim msg As New MPAPPQItem
                msg.command = mp_command_types.track_iteminfo
                msg.ItemInfoToGet = "WM/Genre"
                QueueAndWaitForMPQueue(msg)
                Return msg.result
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' SortedList keeps entries ordered by key, so enumerating any of these yields them in key
    ''' order regardless of insertion order.
    ''' </summary>
    Public AllAlbums As New SortedList
    Public AllArtists As New SortedList
    Public AllGenres As New SortedList
    Public AllPlaylists As New SortedList

#End Region

#Region "Form Data"

    Public load_message_interval As Integer = 500
    Public load_message As Boolean = True

#End Region

#Region "Status Vars"

    ''' <summary>
    ''' A non-generic Queue stores Object, so items taken from it must be cast back to their type.
    ''' </summary>
    Private MPAPPQ_Real As New Queue

#End Region

#Region "Control Thread Data"

    ''' <summary>
    ''' One request-and-reply record: the caller sets command and only the argument fields that
    ''' command uses, and the reply comes back on the same object in result, result_int or
    ''' result_dbl, with done available to mark completion.
    ''' </summary>
    Private Class MPAPPQItem     ' Message queue items
        Public command As mp_command_types
        Public url As String
        Public done As Boolean
        Public playlist_name As String
        Public tracks As String()
        Public tracksdesc As track_desc()
        Public track_name As String
        Public track_number As Integer
        Public TrackContains As String
        Public Faux As Boolean
        Public album As String
        Public artist As String
        Public genre As String
        Public result As String
        Public result_int As Integer
        Public result_dbl As Double
        Public mediatype As String
        Public playlist As IWMPPlaylist
        Public playlist_index As Integer
        Public ItemInfoToGet As String
        Public ItemInfoToSet As String
        Public set_val_int As Integer
        Public StartWithArtist As String
        Public StartWithTrack As String
        Public PlayWhat As Integer
    End Class
    ''' <summary>
    ''' Fixed-capacity ring buffer where head is the next write slot and tail the next read slot,
    ''' both wrapping to 0 on reaching Size. Adding to a full queue drops the new item without
    ''' error. Example with Size 3: three adds fill slots 0 to 2 and wrap head to 0; a fourth add is
    ''' ignored until a Remove frees a slot.
    ''' </summary>
    Private Class MyQ 'Keeps a running list of events
        Private items() As Object
        Private head, tail As Integer
        Public Count, Size As Integer
        Public Sub Add(ByVal item As Object) 'Add item to queue if not full
            If Count = Size Then Exit Sub
            items(head) = item
            head += 1
            If head = Size Then head = 0
            Count += 1
        End Sub
        ''' <summary>
        ''' Returns Nothing when empty, so a stored Nothing and an empty queue look the same to the
        ''' caller; the vacated slot is not cleared and keeps its reference until overwritten.
        ''' </summary>
        Public Function Remove() As Object 'Return first item in queue
            If Count = 0 Then
                Return Nothing
            End If
            Remove = items(tail)
            tail += 1 'Set tail to next position
            If tail = Size Then tail = 0
            Count -= 1
        End Function

        ''' <summary>
        ''' ReDim items(NumItems) allocates NumItems+1 slots, but because head and tail wrap at Size
        ''' only slots 0 to NumItems-1 are used.
        ''' </summary>
        Public Sub New(ByVal NumItems As Integer)
            MyBase.New()
            ReDim items(NumItems)
            Size = NumItems
        End Sub
    End Class

    Private LastCurrentArtworkFile As String = ""
    Private LastRawArtworkFile As String = ""


#End Region

#Region "Delegates"

    ''' <summary>
    ''' Sender is passed ByRef, so a handler can replace the caller's reference.
    ''' </summary>
    Public Delegate Sub PlayChangeNotifyEventHandler(ByVal ChangeType As player_status_change, ByRef Sender As HSMusicAPI)

    Public Delegate Sub TrackPlayEventHandler()

    Public Delegate Sub DeviceTriggerEventHandler(ByVal trigger_name As String)

    ''' <summary>
    ''' Values are assigned explicitly and are not contiguous (8, 9, 28 and 39 are absent); keep
    ''' existing numbers unchanged so code or data relying on them stays valid.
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

#End Region

End Class
