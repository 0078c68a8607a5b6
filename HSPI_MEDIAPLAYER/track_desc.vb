''' <summary>
''' Serializable record holding one track's name, artist, album and length, all as strings.
''' </summary>
<Serializable()>
Public Class track_desc
    Public name As String
    Public artist As String
    Public album As String
    Public length As String

    <DebuggerNonUserCode()>
    Public Sub New()
    End Sub

End Class
