' The condition is constant False, so neither class below is compiled into this assembly.
#If False Then ' track_desc and LastMusic are built from MediaCommon
<Serializable> _
Public Class track_desc
    Public name As String
    Public artist As String
    Public album As String
    Public length As String
End Class
<Serializable> _
Public Class LastMusic
    Public Album As String
    Public Artist As String
    Public Track As String
    Public Genre As String
    Public Playlist As String
    Public iMode As Integer
    Public WasPlaying As Boolean
End Class
#End If
Public Class playlist_item

    ''' <summary>
    ''' Dim fields in a class are Private, so only code inside playlist_item can read URL and
    ''' played.
    ''' </summary>
    Dim URL As String
    Dim played As Boolean
End Class

<Serializable()> _
Public Class HSMultiZoneAPI

End Class
