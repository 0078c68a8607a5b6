''' <summary>
''' Contract that each music player back end implements, and through which callers drive it. It
''' covers playback control, volume, mute, shuffle and repeat, and details of the current track. It
''' also covers library queries and playlist editing. The shared MediaCommon types carry its states,
''' repeat modes, playlist rows and change notices.
''' </summary>
Public Interface MusicAPI
    ReadOnly Property APIInstance() As Integer
    ReadOnly Property APIName() As String

    Property PlayerPosition() As Integer
    Function PlayerState() As player_state_values

    ReadOnly Property CurrentStreamTitle() As String
    ''' <summary>
    ''' With no As clause this property is typed Object, so callers get no compile-time type for the
    ''' value.
    ''' </summary>
    ReadOnly Property CurrentTrackInfo()

    ''' <summary>
    ''' The optional sPath lets callers read the property without an argument, in which case an
    ''' empty string is passed.
    ''' </summary>
    ReadOnly Property CurrentArtworkFile(Optional ByVal sPath As String = "") As String
    ReadOnly Property CurrentTrack() As String
    ReadOnly Property CurrentAlbum() As String
    ReadOnly Property CurrentArtist() As String

    Property PlayerMute() As Boolean
    Sub Mute()
    Sub UnMute()
    Sub ShuffleToggle()
    Property Shuffle() As Integer
    ReadOnly Property ShuffleStatus() As String
    Property Repeat() As repeat_modes
    ReadOnly Property RepeatStatus() As String

    Sub Play()
    Sub Pause()
    Sub PlayIfPaused()
    Sub ResumeFromPause()
    Sub PauseIfPlaying()
    Sub StopPlay()
    Sub TrackNext()
    Sub TrackPrev()

    Property Volume() As Integer
    Sub VolumeUp()
    Sub VolumeDown()

    ''' <summary>
    ''' Only Artist is required; any omitted argument arrives as an empty string, so an
    ''' implementation can tell supplied filters from omitted ones by comparing with "".
    ''' </summary>
    Sub PlayMusic(ByVal Artist As String, Optional ByVal Album As String = "", Optional ByVal PlayList As String = "", Optional ByVal Genre As String = "", Optional ByVal Track As String = "", Optional ByVal URL As String = "", Optional ByVal StartWithArtist As String = "", Optional ByVal StartWithTrack As String = "")

    Function GetCurrentPlaylist() As track_desc()

    ''' <summary>
    ''' These queries return an untyped System.Array, so the element type is set by each
    ''' implementation and callers must cast the elements.
    ''' </summary>
    Function LibGetTracks(ByVal artist As String, ByVal album As String, ByVal genre As String) As System.Array
    Function LibGetGenres() As System.Array
    Function LibGetAlbums(ByVal artist As String, ByVal genre As String) As System.Array
    Function LibGetArtists(ByVal album As String, ByVal genre As String) As System.Array
    Function LibGetPlaylists() As System.Array
    Function LibGetPlaylistTracks(ByVal playlist_name As String) As System.Array


    ''' <summary>
    ''' Overloaded with the next line: an Integer argument selects this version, and a String
    ''' argument selects the by-name version.
    ''' </summary>
    Sub SkipToTrack(ByVal track_num As Integer)
    Sub SkipToTrack(ByVal track_name As String)
    Sub StartPlay()


    Sub LoadLib()
    ReadOnly Property LibLoading() As Boolean

    ReadOnly Property CTYear() As Integer
    ReadOnly Property CTSize() As Integer
    ReadOnly Property CTSampleRate() As Integer

    Sub RatingIncrease()
    Sub RatingDecrease()
    Property CTRating() As Integer

    ReadOnly Property CTPlayedCount() As Integer
    ReadOnly Property CTEQ() As String
    ReadOnly Property CTBitRate() As Integer
    ReadOnly Property CTTime() As String
    ReadOnly Property CTBPM() As Integer
    ReadOnly Property CTPlayedDate() As Date
    ReadOnly Property CTComment() As String
    ReadOnly Property CTDuration() As Integer
    ReadOnly Property CTKind() As String
    ReadOnly Property CTLyrics() As String

    '---itunes specific (so far)
    Function PlayListCreateNew(ByVal playlist_name As String) As String
    Function PlayListDeletePlaylist(ByVal playlist_name As String) As String
    ''' <summary>
    ''' Album is optional and defaults to an empty string, so a call may name only the playlist and
    ''' the track.
    ''' </summary>
    Function PlayListDeleteTrack(ByVal playlist_name As String, ByVal track_name As String, Optional ByVal Album As String = "") As String
    Function PlayListAddTrack(ByVal playlist_name As String, ByVal track_name As String, Optional ByVal Album As String = "") As String

    Sub PlayChangeNotifyCallback(ByVal ChangeType As player_status_change)
End Interface
