''' <summary>
''' The program's music page, which the player plug-ins' control pages open (itunes/MusicPage.aspx,
''' mediaplayer/MusicPage.aspx): the current track, artist, album and state of the player plug-in
''' (one with GetMusicAPI) that "plugin" names (its name, in any case), and its play, pause, stop,
''' next and previous buttons, through the plug-in's GetMusicAPI(1).
''' </summary>
Friend Class MusicPage
    Private Shared ReadOnly States() As String = {"", "playing", "stopped", "paused", "forwarding", "rewinding"}
    ''' <summary>
    ''' Each button and the member of the music API it calls.
    ''' </summary>
    Private Shared ReadOnly Buttons As New Dictionary(Of String, String) From {{"Play", "Play"}, {"Pause", "Pause"}, {"Stop", "StopPlay"}, {"Next", "TrackNext"}, {"Previous", "TrackPrev"}}

    ''' <summary>
    ''' The page for query; a posted form (body) presses its button first.
    ''' </summary>
    Public Shared Function Render(ByVal core As SC_main, ByVal query As String, ByVal body As String) As String
        Dim name As String = Web.HttpUtility.ParseQueryString(query)("plugin")
        Dim pi As Object = core.Plugins.Values.FirstOrDefault(Function(p) String.Compare(CStr(p.name), name, True) = 0 AndAlso p.GetType.GetMember("GetMusicAPI", Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance).Length > 0)
        Dim page As New Text.StringBuilder(core.hs.GetPageHeader("Music", "", "", True, False, False, False, False))

        If pi Is Nothing Then
            page.Append("<p>No music plug-in named " & Web.HttpUtility.HtmlEncode(name) & " is loaded.</p>")
        Else
            Dim api As Object = core.RunOnUI(Function() pi.GetMusicAPI(1))
            Dim button As String = Web.HttpUtility.ParseQueryString(body)("button")
            If button IsNot Nothing AndAlso Buttons.ContainsKey(button) Then CallByName(api, Buttons(button), CallType.Method)
            Dim state As Integer = CInt(api.PlayerState)
            page.Append("<h3>" & Web.HttpUtility.HtmlEncode(pi.name) & "</h3>" & vbCrLf)
            page.Append("<p>Track: " & Web.HttpUtility.HtmlEncode(api.CurrentTrack) & "<br>" & vbCrLf)
            page.Append("Artist: " & Web.HttpUtility.HtmlEncode(api.CurrentArtist) & "<br>" & vbCrLf)
            page.Append("Album: " & Web.HttpUtility.HtmlEncode(api.CurrentAlbum) & "<br>" & vbCrLf)
            page.Append("State: " & If(state > 0 AndAlso state < States.Length, States(state), "unknown") & "</p>" & vbCrLf)
            page.Append("<form method=""post"">")
            For Each b As String In Buttons.Keys
                page.Append("<input type=""submit"" name=""button"" value=""" & b & """> ")
            Next
            page.Append("</form>")
        End If
        Return page.ToString & core.hs.GetPageFooter(False)
    End Function
End Class
