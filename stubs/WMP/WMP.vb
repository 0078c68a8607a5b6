' Stand-in for Windows Media Player and its control libraries AxWMPLib and WMPLib, a host program
' these machines lack. The player control keeps a media library and playlists in memory, loaded
' from the library file that the setting MediaPlayerLibrary in config\settings.ini names (relative
' to config\, default config\mediaplayer library.txt), and read again when that file changes. It
' plays nothing: its play state, current media and playlist change as the calls ask, and
' PlayStateChange is raised as the player would.
'
' The library file is text with tab-separated fields. Its first line names the attributes (Title,
' Artist, WM/AlbumArtist, Album, WM/Genre, Duration in seconds, SourceURL, ...); each line after it
' is one media item. A line "Playlist<tab>NAME" starts a playlist, whose following lines are the
' titles of its items.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace WMPLib

    Public Enum WMPPlayState
        wmppsUndefined = 0
        wmppsStopped = 1
        wmppsPaused = 2
        wmppsPlaying = 3
        wmppsScanForward = 4
        wmppsScanReverse = 5
        wmppsBuffering = 6
        wmppsWaiting = 7
        wmppsMediaEnded = 8
        wmppsTransitioning = 9
        wmppsReady = 10
        wmppsReconnecting = 11
        wmppsLast = 12
    End Enum

    Public Interface IWMPMedia
        ReadOnly Property name() As String
        ReadOnly Property sourceURL() As String
        ReadOnly Property durationString() As String
        Function getItemInfo(ByVal attribute As String) As String
        Sub setItemInfo(ByVal attribute As String, ByVal value As String)
    End Interface

    Public Interface IWMPMedia3
        Inherits IWMPMedia
    End Interface

    Public Interface IWMPPlaylist
        ReadOnly Property count() As Integer
        Default ReadOnly Property Item(ByVal index As Integer) As IWMPMedia
        ReadOnly Property name() As String
        Sub appendItem(ByVal media As IWMPMedia)
        Sub removeItem(ByVal media As IWMPMedia)
        Sub clear()
    End Interface

    Public Interface IWMPPlaylistArray
        ReadOnly Property count() As Integer
        ReadOnly Property Item(ByVal index As Integer) As IWMPPlaylist
    End Interface

    Public Interface IWMPStringCollection
        ReadOnly Property count() As Integer
        ReadOnly Property Item(ByVal index As Integer) As String
    End Interface

    Public Interface IWMPQuery
        Sub addCondition(ByVal attribute As String, ByVal op As String, ByVal value As String)
        Sub beginNextGroup()
    End Interface

    Public Interface IWMPPlaylistCollection
        Function newPlaylist(ByVal name As String) As IWMPPlaylist
        Function getAll() As IWMPPlaylistArray
        Function getByName(ByVal name As String) As IWMPPlaylistArray
        Sub remove(ByVal playlist As IWMPPlaylist)
        Sub setDeleted(ByVal playlist As IWMPPlaylist, ByVal deleted As Boolean)
    End Interface

    ''' <summary>
    ''' A media item: its attributes by name, with the player's alternative names for the same
    ''' attribute.
    ''' </summary>
    Friend Class Media
        Implements IWMPMedia3

        Private ReadOnly Info As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly Aliases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"Name", "Title"}, {"Genre", "WM/Genre"}, {"WM/AlbumTitle", "Album"}, {"Author", "Artist"}}

        Private Shared Function Key(ByVal attribute As String) As String
            Return If(Aliases.ContainsKey(attribute), Aliases(attribute), attribute)
        End Function

        Public Function getItemInfo(ByVal attribute As String) As String Implements IWMPMedia.getItemInfo
            Dim value As String = Nothing
            ' An item with no MediaType attribute always reports "audio" in this stub, whereas
            ' Windows Media Player reads the real media type of the item.
            If attribute = "MediaType" AndAlso Not Info.ContainsKey("MediaType") Then Return "audio"
            Return If(Info.TryGetValue(Key(attribute), value), value, "")
        End Function

        Public Sub setItemInfo(ByVal attribute As String, ByVal value As String) Implements IWMPMedia.setItemInfo
            Info(Key(attribute)) = value
        End Sub

        Public ReadOnly Property name() As String Implements IWMPMedia.name
            Get
                Return getItemInfo("Title")
            End Get
        End Property

        Public ReadOnly Property sourceURL() As String Implements IWMPMedia.sourceURL
            Get
                Return getItemInfo("SourceURL")
            End Get
        End Property

        Public ReadOnly Property durationString() As String Implements IWMPMedia.durationString
            Get
                Dim seconds As Integer = CInt(Val(getItemInfo("Duration")))
                Return (seconds \ 60).ToString("00") & ":" & (seconds Mod 60).ToString("00")
            End Get
        End Property
    End Class

    Friend Class Playlist
        Implements IWMPPlaylist

        Friend ReadOnly Items As New List(Of IWMPMedia)
        Private ReadOnly PlaylistName As String

        Public Sub New(ByVal name As String, ByVal items As IEnumerable(Of IWMPMedia))
            PlaylistName = name
            Me.Items.AddRange(items)
        End Sub

        Public ReadOnly Property count() As Integer Implements IWMPPlaylist.count
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As IWMPMedia Implements IWMPPlaylist.Item
            Get
                Return Items(index)
            End Get
        End Property

        Public ReadOnly Property name() As String Implements IWMPPlaylist.name
            Get
                Return PlaylistName
            End Get
        End Property

        Public Sub appendItem(ByVal media As IWMPMedia) Implements IWMPPlaylist.appendItem
            Items.Add(media)
        End Sub

        Public Sub removeItem(ByVal media As IWMPMedia) Implements IWMPPlaylist.removeItem
            Items.Remove(media)
        End Sub

        Public Sub clear() Implements IWMPPlaylist.clear
            Items.Clear()
        End Sub
    End Class

    Friend Class PlaylistArray
        Implements IWMPPlaylistArray

        Private ReadOnly Lists As List(Of IWMPPlaylist)

        Public Sub New(ByVal lists As IEnumerable(Of IWMPPlaylist))
            Me.Lists = lists.ToList
        End Sub

        Public ReadOnly Property count() As Integer Implements IWMPPlaylistArray.count
            Get
                Return Lists.Count
            End Get
        End Property

        ''' <summary>
        ''' Nothing past the end (getByName of a name no playlist has).
        ''' </summary>
        Public ReadOnly Property Item(ByVal index As Integer) As IWMPPlaylist Implements IWMPPlaylistArray.Item
            Get
                Return If(index < Lists.Count, Lists(index), Nothing)
            End Get
        End Property
    End Class

    Friend Class StringCollection
        Implements IWMPStringCollection

        Private ReadOnly Strings As List(Of String)

        Public Sub New(ByVal strings As IEnumerable(Of String))
            Me.Strings = strings.ToList
        End Sub

        Public ReadOnly Property count() As Integer Implements IWMPStringCollection.count
            Get
                Return Strings.Count
            End Get
        End Property

        Public ReadOnly Property Item(ByVal index As Integer) As String Implements IWMPStringCollection.Item
            Get
                Return Strings(index)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Conditions are ANDed within a group and the groups are ORed; an empty group matches all.
    ''' The only operator is Equals (case-insensitive).
    ''' </summary>
    Friend Class Query
        Implements IWMPQuery

        Private ReadOnly Groups As New List(Of List(Of String())) From {New List(Of String())}

        Public Sub addCondition(ByVal attribute As String, ByVal op As String, ByVal value As String) Implements IWMPQuery.addCondition
            Groups.Last.Add(New String() {attribute, value})
        End Sub

        Public Sub beginNextGroup() Implements IWMPQuery.beginNextGroup
            Groups.Add(New List(Of String()))
        End Sub

        Friend Function Matches(ByVal media As IWMPMedia) As Boolean
            Return Groups.Any(Function(g) g.All(Function(c) String.Equals(media.getItemInfo(c(0)), c(1), StringComparison.OrdinalIgnoreCase)))
        End Function
    End Class

    Public Class MediaCollection
        Private ReadOnly Player As AxWMPLib.AxWindowsMediaPlayer

        Friend Sub New(ByVal player As AxWMPLib.AxWindowsMediaPlayer)
            Me.Player = player
        End Sub

        Public Function getAll() As IWMPPlaylist
            Return New Playlist("All Music", Player.Library)
        End Function

        Public Function createQuery() As IWMPQuery
            Return New Query
        End Function

        Private Function Found(ByVal query As IWMPQuery, ByVal mediaType As String, ByVal sortAttribute As String, ByVal sortAscending As Boolean) As List(Of IWMPMedia)
            Dim items As List(Of IWMPMedia) = Player.Library.Where(Function(m) (mediaType = "" OrElse m.getItemInfo("MediaType") = mediaType) AndAlso CType(query, Query).Matches(m)).ToList
            If sortAttribute <> "" Then items = items.OrderBy(Function(m) m.getItemInfo(sortAttribute)).ToList
            If sortAttribute <> "" AndAlso Not sortAscending Then items.Reverse()
            Return items
        End Function

        Public Function getPlaylistByQuery(ByVal query As IWMPQuery, ByVal mediaType As String, ByVal sortAttribute As String, ByVal sortAscending As Boolean) As IWMPPlaylist
            Return New Playlist("", Found(query, mediaType, sortAttribute, sortAscending))
        End Function

        Public Function getStringCollectionByQuery(ByVal attribute As String, ByVal query As IWMPQuery, ByVal mediaType As String, ByVal sortAttribute As String, ByVal sortAscending As Boolean) As IWMPStringCollection
            Return New StringCollection(Found(query, mediaType, sortAttribute, sortAscending).Select(Function(m) m.getItemInfo(attribute)).Distinct)
        End Function
    End Class

    Public Class PlaylistCollection
        Implements IWMPPlaylistCollection

        Friend ReadOnly Lists As New List(Of IWMPPlaylist)

        Public Function newPlaylist(ByVal name As String) As IWMPPlaylist Implements IWMPPlaylistCollection.newPlaylist
            Dim list As New Playlist(name, New IWMPMedia() {})
            Lists.Add(list)
            Return list
        End Function

        Public Function getAll() As IWMPPlaylistArray Implements IWMPPlaylistCollection.getAll
            Return New PlaylistArray(Lists)
        End Function

        Public Function getByName(ByVal name As String) As IWMPPlaylistArray Implements IWMPPlaylistCollection.getByName
            Return New PlaylistArray(Lists.Where(Function(l) l.name = name))
        End Function

        Public Sub remove(ByVal playlist As IWMPPlaylist) Implements IWMPPlaylistCollection.remove
            Lists.Remove(playlist)
        End Sub

        ''' <summary>
        ''' setDeleted with False does nothing in this stub. In Windows Media Player, setDeleted
        ''' with False restores a playlist that was marked deleted.
        ''' </summary>
        Public Sub setDeleted(ByVal playlist As IWMPPlaylist, ByVal deleted As Boolean) Implements IWMPPlaylistCollection.setDeleted
            If deleted Then Lists.Remove(playlist)
        End Sub
    End Class

    Public Class Settings
        Private PlayerVolume As Integer = 50
        Private ReadOnly Modes As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        Public mute As Boolean

        ''' <summary>
        ''' 0 to 100.
        ''' </summary>
        Public Property volume() As Integer
            Get
                Return PlayerVolume
            End Get
            Set(ByVal value As Integer)
                PlayerVolume = Math.Max(0, Math.Min(100, value))
            End Set
        End Property

        Public Function getMode(ByVal mode As String) As Boolean
            Return Modes.ContainsKey(mode) AndAlso Modes(mode)
        End Function

        Public Sub setMode(ByVal mode As String, ByVal value As Boolean)
            Modes(mode) = value
        End Sub
    End Class

    Public Class Controls
        Private ReadOnly Player As AxWMPLib.AxWindowsMediaPlayer
        ''' <summary>
        ''' This is a plain field that stays where it was last set. Only stop and playItem reset it
        ''' to 0. In Windows Media Player, currentPosition advances while media plays.
        ''' </summary>
        Public currentPosition As Double

        Friend Sub New(ByVal player As AxWMPLib.AxWindowsMediaPlayer)
            Me.Player = player
        End Sub

        ''' <summary>
        ''' Plays the current media item, or with none the current playlist's first item.
        ''' </summary>
        Public Sub play()
            If Player.currentMedia IsNot Nothing Then
                Player.SetState(WMPPlayState.wmppsPlaying)
            ElseIf Player.currentPlaylist IsNot Nothing AndAlso Player.currentPlaylist.count > 0 Then
                playItem(Player.currentPlaylist(0))
            End If
        End Sub

        Public Sub [stop]()
            currentPosition = 0
            If Player.playState <> WMPPlayState.wmppsUndefined Then Player.SetState(WMPPlayState.wmppsStopped)
        End Sub

        Public Sub pause()
            If Player.playState = WMPPlayState.wmppsPlaying Then Player.SetState(WMPPlayState.wmppsPaused)
        End Sub

        Public Sub playItem(ByVal media As IWMPMedia)
            Player.currentMedia = media
            currentPosition = 0
            ' The stub raises PlayStateChange once, straight to wmppsPlaying. Windows Media Player
            ' passes through states such as wmppsTransitioning first. The stub also never reaches
            ' wmppsMediaEnded or moves on to the next item, which the real player does when an
            ' item finishes.
            Player.SetState(WMPPlayState.wmppsPlaying)
        End Sub

        ''' <summary>
        ''' The next item of the current playlist (a random one with shuffle on), wrapping round.
        ''' </summary>
        Public Sub [next]()
            [Step](If(Player.settings.getMode("shuffle"), New Random().Next(1, Math.Max(1, Player.currentPlaylist.count)), 1))
        End Sub

        Public Sub previous()
            [Step](-1)
        End Sub

        Private Sub [Step](ByVal by As Integer)
            Dim list As IWMPPlaylist = Player.currentPlaylist
            If list Is Nothing OrElse list.count = 0 Then Exit Sub
            Dim index As Integer = CType(list, Playlist).Items.IndexOf(Player.currentMedia)
            playItem(list((Math.Max(index, 0) + by + list.count) Mod list.count))
        End Sub
    End Class

End Namespace

Namespace AxWMPLib

    Public Class _WMPOCXEvents_PlayStateChangeEvent
        Public newState As Integer

        Public Sub New(ByVal newState As Integer)
            Me.newState = newState
        End Sub
    End Class

    ''' <summary>
    ''' The player control (a Control, not an AxHost, which cannot be shown under Mono).
    ''' </summary>
    Public Class AxWindowsMediaPlayer
        Inherits Control
        Implements ISupportInitialize

        Public OcxState As AxHost.State
        ''' <summary>
        ''' This is a fixed version string. Windows Media Player reports the version of the player
        ''' that is installed.
        ''' </summary>
        Public ReadOnly versionInfo As String = "12.0.7601.0"
        Public ReadOnly settings As New WMPLib.Settings
        Public ReadOnly Ctlcontrols As WMPLib.Controls
        Public ReadOnly mediaCollection As WMPLib.MediaCollection
        Public ReadOnly playlistCollection As New WMPLib.PlaylistCollection
        Public currentMedia As WMPLib.IWMPMedia
        Private Playlist As WMPLib.IWMPPlaylist
        Private State As WMPLib.WMPPlayState = WMPLib.WMPPlayState.wmppsUndefined
        Private LibraryFile As String
        Private LibraryTime As Date
        Private Media As New List(Of WMPLib.IWMPMedia)

        Public Event PlayStateChange(ByVal sender As Object, ByVal e As _WMPOCXEvents_PlayStateChangeEvent)

        Public Sub New()
            Ctlcontrols = New WMPLib.Controls(Me)
            mediaCollection = New WMPLib.MediaCollection(Me)
            Dim dir As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config")
            LibraryFile = IO.Path.Combine(dir, "mediaplayer library.txt")
            If IO.File.Exists(IO.Path.Combine(dir, "settings.ini")) Then
                For Each line As String In IO.File.ReadAllLines(IO.Path.Combine(dir, "settings.ini"))
                    If line.StartsWith("MediaPlayerLibrary=", StringComparison.OrdinalIgnoreCase) Then LibraryFile = IO.Path.Combine(dir, line.Substring(19).Trim)
                Next
            End If
            currentPlaylist = newPlaylist("", "")
        End Sub

        ''' <summary>
        ''' A playlist made current brings its first item as the current media.
        ''' </summary>
        Public Property currentPlaylist() As WMPLib.IWMPPlaylist
            Get
                Return Playlist
            End Get
            Set(ByVal value As WMPLib.IWMPPlaylist)
                Playlist = value
                currentMedia = If(value IsNot Nothing AndAlso value.count > 0, value(0), Nothing)
            End Set
        End Property

        Public ReadOnly Property playState() As WMPLib.WMPPlayState
            Get
                Return State
            End Get
        End Property

        Friend Sub SetState(ByVal value As WMPLib.WMPPlayState)
            State = value
            RaiseEvent PlayStateChange(Me, New _WMPOCXEvents_PlayStateChangeEvent(value))
        End Sub

        ''' <summary>
        ''' Opens a media item (from the library when one has that source) as a playlist of its own.
        ''' </summary>
        Public Property URL() As String
            Get
                Return If(currentMedia Is Nothing, "", currentMedia.sourceURL)
            End Get
            Set(ByVal value As String)
                Dim item As WMPLib.IWMPMedia = Library.FirstOrDefault(Function(m) m.sourceURL = value)
                If item Is Nothing Then
                    item = New WMPLib.Media
                    item.setItemInfo("SourceURL", value)
                    item.setItemInfo("Title", IO.Path.GetFileNameWithoutExtension(New Uri(New Uri("file:///"), value).LocalPath))
                End If
                ' The URL setter only makes the item current; it does not change the play state.
                ' Windows Media Player, with its default autoStart setting, starts playing as soon
                ' as URL is set.
                currentPlaylist = New WMPLib.Playlist("", New WMPLib.IWMPMedia() {item})
            End Set
        End Property

        ''' <summary>
        ''' The url argument is ignored here, so the playlist always starts empty. Windows Media
        ''' Player loads the playlist's items from the given URL.
        ''' </summary>
        Public Function newPlaylist(ByVal name As String, ByVal url As String) As WMPLib.IWMPPlaylist
            Return New WMPLib.Playlist(name, New WMPLib.IWMPMedia() {})
        End Function

        ''' <summary>
        ''' The media of the library file, read again when the file has changed; its playlists are
        ''' added to the playlist collection when it is first read.
        ''' </summary>
        Friend ReadOnly Property Library() As List(Of WMPLib.IWMPMedia)
            Get
                If IO.File.Exists(LibraryFile) AndAlso IO.File.GetLastWriteTime(LibraryFile) <> LibraryTime Then
                    Dim first As Boolean = LibraryTime = Nothing
                    LibraryTime = IO.File.GetLastWriteTime(LibraryFile)
                    Media = New List(Of WMPLib.IWMPMedia)
                    Dim lines() As String = IO.File.ReadAllLines(LibraryFile)
                    Dim names() As String = lines(0).Split(vbTab(0))
                    Dim list As WMPLib.IWMPPlaylist = Nothing, inPlaylists As Boolean = False
                    For Each line As String In lines.Skip(1).Where(Function(l) l.Trim <> "")
                        Dim fields() As String = line.Split(vbTab(0))
                        If fields(0) = "Playlist" Then
                            inPlaylists = True
                            list = If(first, playlistCollection.newPlaylist(fields(1)), Nothing)
                        ElseIf inPlaylists Then
                            Dim item As WMPLib.IWMPMedia = Media.FirstOrDefault(Function(m) m.name = line)
                            If list IsNot Nothing AndAlso item IsNot Nothing Then list.appendItem(item)
                        Else
                            Dim item As New WMPLib.Media
                            For i As Integer = 0 To Math.Min(names.Length, fields.Length) - 1
                                item.setItemInfo(names(i), fields(i))
                            Next
                            Media.Add(item)
                        End If
                    Next
                End If
                Return Media
            End Get
        End Property

        ''' <summary>
        ''' BeginInit and EndInit are empty, so an OcxState assigned by designer code is stored but
        ''' never read. The ActiveX host restores the control's saved properties from that state.
        ''' </summary>
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
