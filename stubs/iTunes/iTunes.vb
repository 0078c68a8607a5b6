' Stand-in for iTunes and its COM library iTunesLib, a host program these machines lack. It keeps a
' library of tracks and playlists in memory, loaded from the iTunes library XML file that the
' setting iTunesLibraryXML in config\settings.ini names (default config\iTunes Music Library.xml),
' and plays nothing: the player state, current track and playlist change as the calls ask.
Imports System.Xml

Namespace iTunesLib

    Public Enum ITPlayerState
        ITPlayerStateStopped = 0
        ITPlayerStatePlaying = 1
        ITPlayerStateFastForward = 2
        ITPlayerStateRewind = 3
    End Enum

    Public Enum ITPlaylistRepeatMode
        ITPlaylistRepeatModeOff = 0
        ITPlaylistRepeatModeOne = 1
        ITPlaylistRepeatModeAll = 2
    End Enum

    Public Enum ITArtworkFormat
        ITArtworkFormatUnknown = 0
        ITArtworkFormatJPEG = 1
        ITArtworkFormatPNG = 2
        ITArtworkFormatBMP = 3
    End Enum

    Public Enum ITTrackKind
        ITTrackKindUnknown = 0
        ITTrackKindFile = 1
        ITTrackKindCD = 2
        ITTrackKindURL = 3
    End Enum

    Public Enum ITVisualSize
        ITVisualSizeSmall = 0
        ITVisualSizeMedium = 1
        ITVisualSizeLarge = 2
    End Enum

    Public Class IITArtwork
        Public Format As ITArtworkFormat = ITArtworkFormat.ITArtworkFormatJPEG
        Friend Data As Byte()

        Public Sub SaveArtworkToFile(ByVal fileName As String)
            IO.File.WriteAllBytes(fileName, Data)
        End Sub
    End Class

    ''' <summary>
    ''' 1-based, as the COM collections are.
    ''' </summary>
    Public Class IITArtworkCollection
        Inherits List(Of IITArtwork)
    End Class

    Public Class IITTrack
        Friend App As iTunesApp
        Public ID As Integer
        Public Name As String = ""
        Public Artist As String = ""
        Public Album As String = ""
        Public Genre As String = ""
        Public Composer As String = ""
        Public Comment As String = ""
        Public Location As String = ""
        ''' <summary>
        ''' Every track here starts with the kind text "MPEG audio file" and Kind File, and Load
        ''' keeps both for each track it reads, while iTunes reports each track's own kind, such as
        ''' an AAC file or an Internet stream.
        ''' </summary>
        Public KindAsString As String = "MPEG audio file"
        Public Kind As ITTrackKind = ITTrackKind.ITTrackKindFile
        Public Year As Integer
        Public Rating As Integer
        Public PlayedCount As Integer
        Public PlayedDate As Date
        Public Size As Integer
        Public BitRate As Integer
        Public SampleRate As Integer
        Public Lyrics As String = ""
        ''' <summary>
        ''' Load never fills Artwork, Comment, Lyrics or PlayedDate, so tracks from the library file
        ''' keep these empty defaults, whereas iTunes gives each track its own artwork, comment,
        ''' lyrics and last play date.
        ''' </summary>
        Public Artwork As New IITArtworkCollection
        Friend Seconds As Integer
        Friend PersistentID As String = ""
        ''' <summary>
        ''' The playlist whose tracks this was last taken from (Nothing: the library).
        ''' </summary>
        Friend From As IITPlaylist

        ''' <summary>
        ''' Length in whole seconds.
        ''' </summary>
        Public ReadOnly Property Duration() As Integer
            Get
                Return Seconds
            End Get
        End Property

        ''' <summary>
        ''' Plays the track in the playlist it was taken from.
        ''' </summary>
        Public Sub Play()
            App.PlayTrack(Me, From)
        End Sub

        ''' <summary>
        ''' A track of the library leaves every playlist; one taken from a user playlist leaves that.
        ''' </summary>
        Public Sub Delete()
            If From IsNot Nothing AndAlso From IsNot App.LibraryPlaylist Then
                From.TrackList.Remove(Me)
                Exit Sub
            End If
            For Each pl As IITPlaylist In App.AllPlaylists
                pl.TrackList.Remove(Me)
            Next
        End Sub
    End Class

    Public Class IITTrackCollection
        Friend List As List(Of IITTrack)
        Private Owner As IITPlaylist

        Friend Sub New(ByVal pl As IITPlaylist)
            Owner = pl
            List = pl.TrackList
        End Sub

        Private Function Taken(ByVal t As IITTrack) As IITTrack
            If t IsNot Nothing Then t.From = Owner
            Return t
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public ReadOnly Property Item(ByVal index As Integer) As IITTrack
            Get
                If index < 1 OrElse index > List.Count Then Return Nothing
                Return Taken(List(index - 1))
            End Get
        End Property

        Public Function ItemByName(ByVal name As String) As IITTrack
            Return Taken(List.FirstOrDefault(Function(t) String.Compare(t.Name, name, True) = 0))
        End Function

        Public Function ItemByPersistentID(ByVal high As Integer, ByVal low As Integer) As IITTrack
            Dim id As String = high.ToString("X8") & low.ToString("X8")
            Return Taken(List.FirstOrDefault(Function(t) String.Compare(t.PersistentID, id, True) = 0))
        End Function

        Public Function GetEnumerator() As IEnumerator
            Return List.Select(Function(t) Taken(t)).ToList.GetEnumerator
        End Function
    End Class

    Public Class IITPlaylist
        Friend App As iTunesApp
        Public Name As String = ""
        Public Shuffle As Boolean
        Public SongRepeat As ITPlaylistRepeatMode
        Friend TrackList As New List(Of IITTrack)

        Public ReadOnly Property Tracks() As IITTrackCollection
            Get
                Return New IITTrackCollection(Me)
            End Get
        End Property

        Public Sub PlayFirstTrack()
            If TrackList.Count > 0 Then App.PlayTrack(TrackList(0), Me)
        End Sub

        ''' <summary>
        ''' This returns nothing and adds the very object passed, on any playlist including the
        ''' library, unlike iTunes, where AddTrack belongs to user playlists and returns the track
        ''' as added to that playlist.
        ''' </summary>
        Public Sub AddTrack(ByVal track As Object)
            TrackList.Add(CType(track, IITTrack))
        End Sub

        Public Sub Delete()
            App.AllPlaylists.Remove(Me)
            If App.Playlist Is Me Then App.Playlist = Nothing
        End Sub
    End Class

    Public Class IITPlaylistCollection
        Private app As iTunesApp

        Friend Sub New(ByVal a As iTunesApp)
            app = a
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return app.AllPlaylists.Count
            End Get
        End Property

        Public Function ItemByName(ByVal name As String) As IITPlaylist
            Return app.AllPlaylists.FirstOrDefault(Function(p) String.Compare(p.Name, name, True) = 0)
        End Function

        Public Function GetEnumerator() As IEnumerator
            Return app.AllPlaylists.ToList.GetEnumerator
        End Function
    End Class

    Public Class IITSource
        Private app As iTunesApp

        Friend Sub New(ByVal a As iTunesApp)
            app = a
        End Sub

        Public Function Playlists() As IITPlaylistCollection
            Return New IITPlaylistCollection(app)
        End Function
    End Class

    Public Class IITSourceCollection
        Private app As iTunesApp

        Friend Sub New(ByVal a As iTunesApp)
            app = a
        End Sub

        Public ReadOnly Property Item(ByVal index As Integer) As IITSource
            Get
                ' The index is ignored, and every index gives a new source over the same
                ' playlists, unlike iTunes, whose sources collection holds the library and one
                ' source for each connected device, disc or shared library.
                Return New IITSource(app)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The player. Volume, mute, position and visuals are kept as set.
    ''' </summary>
    Public Class iTunesApp
        Public ReadOnly LibraryXMLPath As String
        Public ReadOnly LibraryPlaylist As New IITPlaylist With {.Name = "Library"}
        Friend ReadOnly AllPlaylists As New List(Of IITPlaylist)
        Friend Playlist As IITPlaylist
        Friend Track As IITTrack
        Public PlayerState As ITPlayerState = ITPlayerState.ITPlayerStateStopped
        Public Mute As Boolean
        Public SoundVolume As Integer = 50
        Public PlayerPosition As Integer
        Public VisualsEnabled As Boolean
        Public FullScreenVisuals As Boolean
        Public VisualSize As ITVisualSize

        ''' <summary>
        ''' Nothing until something plays, and after the current playlist is deleted.
        ''' </summary>
        Public ReadOnly Property CurrentPlaylist() As IITPlaylist
            Get
                Return Playlist
            End Get
        End Property

        Public ReadOnly Property CurrentTrack() As IITTrack
            Get
                Return Track
            End Get
        End Property

        Public Sub New()
            Dim dir As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config")
            LibraryXMLPath = IO.Path.Combine(dir, "iTunes Music Library.xml")
            If IO.File.Exists(IO.Path.Combine(dir, "settings.ini")) Then
                For Each line As String In IO.File.ReadAllLines(IO.Path.Combine(dir, "settings.ini"))
                    If line.StartsWith("iTunesLibraryXML=", StringComparison.OrdinalIgnoreCase) Then LibraryXMLPath = IO.Path.Combine(dir, line.Substring(17).Trim)
                Next
            End If
            LibraryPlaylist.App = Me
            AllPlaylists.Add(LibraryPlaylist)
            If IO.File.Exists(LibraryXMLPath) Then Load(XDocumentOf(LibraryXMLPath))
        End Sub

        Private Shared Function XDocumentOf(ByVal file As String) As XmlDocument
            Dim doc As New XmlDocument With {.XmlResolver = Nothing}
            Using r As XmlReader = XmlReader.Create(file, New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore})
                doc.Load(r)
            End Using
            Return doc
        End Function

        ''' <summary>
        ''' The key/value pairs of a plist dict.
        ''' </summary>
        Private Shared Function Dict(ByVal node As XmlNode) As Dictionary(Of String, XmlNode)
            Dim d As New Dictionary(Of String, XmlNode)
            For i As Integer = 0 To node.ChildNodes.Count - 2
                If node.ChildNodes(i).Name = "key" Then d(node.ChildNodes(i).InnerText) = node.ChildNodes(i + 1)
            Next
            Return d
        End Function

        Private Sub Load(ByVal doc As XmlDocument)
            Dim top As Dictionary(Of String, XmlNode) = Dict(doc.SelectSingleNode("/plist/dict"))
            Dim byID As New Dictionary(Of String, IITTrack)

            If top.ContainsKey("Tracks") Then
                For Each entry As XmlNode In Dict(top("Tracks")).Values
                    Dim f As Dictionary(Of String, XmlNode) = Dict(entry)
                    Dim v As Func(Of String, String) = Function(k) If(f.ContainsKey(k), f(k).InnerText, "")
                    Dim t As New IITTrack With {.App = Me, .ID = CInt(Val(v("Track ID"))), .Name = v("Name"), .Artist = v("Artist"), .Album = v("Album"), .Genre = v("Genre"),
                        .Composer = v("Composer"), .Location = v("Location"), .Year = CInt(Val(v("Year"))), .Rating = CInt(Val(v("Rating"))), .PlayedCount = CInt(Val(v("Play Count"))),
                        .Size = CInt(Val(v("Size"))), .BitRate = CInt(Val(v("Bit Rate"))), .SampleRate = CInt(Val(v("Sample Rate"))), .Seconds = CInt(Val(v("Total Time")) / 1000), .PersistentID = v("Persistent ID")}
                    byID(v("Track ID")) = t
                    LibraryPlaylist.TrackList.Add(t)
                Next
            End If
            If top.ContainsKey("Playlists") Then
                For Each entry As XmlNode In top("Playlists").ChildNodes
                    Dim f As Dictionary(Of String, XmlNode) = Dict(entry)
                    If Not f.ContainsKey("Name") OrElse f.ContainsKey("Master") Then Continue For
                    Dim pl As IITPlaylist = CreatePlaylist(f("Name").InnerText)
                    If f.ContainsKey("Playlist Items") Then
                        For Each item As XmlNode In f("Playlist Items").ChildNodes
                            Dim id As String = Dict(item)("Track ID").InnerText
                            If byID.ContainsKey(id) Then pl.TrackList.Add(byID(id))
                        Next
                    End If
                Next
            End If
        End Sub

        Public ReadOnly Property Sources() As IITSourceCollection
            Get
                Return New IITSourceCollection(Me)
            End Get
        End Property

        Public ReadOnly Property LibrarySource() As IITSource
            Get
                Return New IITSource(Me)
            End Get
        End Property

        Public Function CreatePlaylist(ByVal name As String) As IITPlaylist
            Dim pl As New IITPlaylist With {.App = Me, .Name = name}
            AllPlaylists.Add(pl)
            Return pl
        End Function

        Friend Sub PlayTrack(ByVal t As IITTrack, ByVal pl As IITPlaylist)
            If pl IsNot Nothing Then
                Playlist = pl
            ElseIf Playlist Is Nothing OrElse Not Playlist.TrackList.Contains(t) Then
                Playlist = LibraryPlaylist
            End If
            Track = t
            PlayerPosition = 0
            PlayerState = ITPlayerState.ITPlayerStatePlaying
        End Sub

        Public Sub Play()
            If CurrentTrack Is Nothing Then
                Call If(CurrentPlaylist, LibraryPlaylist).PlayFirstTrack()
            Else
                PlayerState = ITPlayerState.ITPlayerStatePlaying
            End If
        End Sub

        Public Sub Pause()
            PlayerState = ITPlayerState.ITPlayerStateStopped
        End Sub

        Public Sub [Stop]()
            PlayerState = ITPlayerState.ITPlayerStateStopped
            PlayerPosition = 0
        End Sub

        ''' <summary>
        ''' The next (or previous) track of the current playlist, wrapping round.
        ''' </summary>
        Public Sub NextTrack()
            Skip(1)
        End Sub

        Public Sub PreviousTrack()
            Skip(-1)
        End Sub

        Private Sub Skip(ByVal by As Integer)
            If CurrentPlaylist Is Nothing OrElse CurrentPlaylist.TrackList.Count = 0 Then Exit Sub
            Dim list As List(Of IITTrack) = CurrentPlaylist.TrackList
            Dim i As Integer = (list.IndexOf(CurrentTrack) + by + list.Count) Mod list.Count
            PlayTrack(list(i), CurrentPlaylist)
        End Sub

        ''' <summary>
        ''' Plays a file or URL: the library's track at that location, or a new track of the library.
        ''' </summary>
        Public Sub PlayFile(ByVal file As String)
            Dim t As IITTrack = LibraryPlaylist.TrackList.FirstOrDefault(Function(x) x.Location = file)
            If t Is Nothing Then
                ' A new track gets Kind URL, no duration and no tags even for a local path, while
                ' iTunes reads a local file's tags and length and counts it as a file track.
                t = New IITTrack With {.App = Me, .Name = IO.Path.GetFileNameWithoutExtension(file), .Location = file, .Kind = ITTrackKind.ITTrackKindURL}
                LibraryPlaylist.TrackList.Add(t)
            End If
            PlayTrack(t, LibraryPlaylist)
        End Sub
    End Class

End Namespace
