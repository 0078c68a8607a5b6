' Shared, serializable types for a music player layer. The enums cover repeat mode, what a
' selection refers to, control commands, playback state and kinds of change notice. The records
' are a cached library entry, a short track summary and the last music played. The module holds
' declarations only, with no behavior, and the MusicAPI interface uses repeat_modes,
' player_state_values, track_desc and player_status_change in its signatures.
Imports VB = Microsoft.VisualBasic
Public Module MediaCommon
#Region "Public Class, Enums and Structures"
'-----------------------------
<System.Serializable()> Public Enum repeat_modes
    repeat_off = 0
    repeat_one = 1
    repeat_all = 2
End Enum
<System.Serializable()> Public Enum player_selections
    Track = 1
    Album = 2
    Artist = 3
    Album_Track = 4
    Artist_Track = 5
    Artist_Album = 6
    Artist_Album_Track = 7
    Playlist = 8
    Playlist_Track = 9
    Genre = 10
    All_Tracks = 11
    URL = 12
    ''' <summary>
    ''' Unknown_Nothing is the zero member, so an uninitialized player_selections variable reads as
    ''' this value.
    ''' </summary>
    Unknown_Nothing = 0
End Enum
<System.Serializable()> Public Enum player_control_values
    player_play = 1
    player_stop = 2
    player_pause = 3
    player_unpause = 4
    player_volume_up = 5
    player_volume_down = 6
    player_next = 7
    player_prev = 8
    player_mute = 9
    player_unmute = 10
    player_enable_visuals = 11
    player_hide_video = 12
    player_enable_fullscreen_visuals = 13
    player_disable_fullscreen_visuals = 14
    player_disable_visuals = 15
End Enum
<System.Serializable()> Public Enum player_state_values
    playing = 1
    stopped = 2
    paused = 3
    forwarding = 4
    rewinding = 5
End Enum
<System.Serializable()> Public Enum player_status_change
    SongChanged = 1
    PlayStatusChanged = 2
    PlayList = 3
    Library = 4
End Enum
<System.Serializable()> Public Structure lib_cache_entry
    ''' <summary>
    ''' Structure fields cannot have initializers, so these strings start as Nothing rather than
    ''' empty.
    ''' </summary>
    Dim artist, album, track_name, genre As String
    Dim index As Integer
    Dim kind As String
    ''' <summary>
    ''' Collection is a reference type, so copies of the structure refer to the same collection
    ''' object.
    ''' </summary>
    Dim playlist_tracks As Collection
    Dim URL As String
    Dim length As String
    Dim key As String
    Dim track_number As Integer
    Dim source As Integer
End Structure
<System.Serializable()> Public Class track_desc
    Public name, artist, album, length As String
End Class

<System.Serializable()> Public Class LastMusic
    ''' <summary>
    ''' Unlike lib_cache_entry, these string fields start as empty strings, and iMode starts at 0.
    ''' </summary>
    Public Album As String = ""
    Public Artist As String = ""
    Public Track As String = ""
    Public Genre As String = ""
    Public Playlist As String = ""
    Public iMode As Integer
    Public WasPlaying As Boolean = False
End Class
'-----------------------------
#End Region
End Module
