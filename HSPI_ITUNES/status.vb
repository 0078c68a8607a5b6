' GenPage builds a complete raw HTTP response whose page at once redirects the browser to the
' program's music page for the iTunes plug-in, and the lnk argument is not used.
Imports System.Text

''' <summary>
''' The control page the plug-in registers at its link ("itunes_control").
''' </summary>
<Serializable()> Public Class status
    Public link As String
    Public linktext As String
    Public page_title As String
    Public ghspi As HSPI
    Public gSize As Integer

    Public Function GenPage(ByVal lnk As String) As String
        Dim data As New StringBuilder
        Dim strSB As New StringBuilder

        strSB.Append("<HEAD>" & vbCrLf)
        strSB.Append("<meta http-equiv=""refresh"" content=""0;url=itunes/MusicPage.aspx?plugin=itunes"">" & vbCrLf)
        strSB.Append("</HEAD>" & vbCrLf)
        ' A library with more than 2000 entries also gets a short notice in the body, which shows
        ' while the music page loads.
        If gSize > 2000 Then
            strSB.Append("<body>" & vbCrLf)
            strSB.Append("<B><BR><BR>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;The library is quite large, please be patient...</B>")
            strSB.Append("</Body>")
        End If

        ' The Expires date has already passed so the browser does not cache the page, and
        ' Content-Length counts the characters of the ASCII page.
        data.Append("HTTP/1.0 200 OK" & vbCrLf)
        data.Append("Server: BravoBex" & vbCrLf)
        data.Append("Expires: Sun, 22 Mar 1993 16:18:35 GMT" & vbCrLf)
        data.Append("Content-Type: text/html" & vbCrLf)
        data.Append("Accept-Ranges: bytes" & vbCrLf)
        data.Append("Content-Length: " & strSB.Length & vbCrLf & vbCrLf)
        data.Append(strSB.ToString())

        Return data.ToString()
    End Function
End Class
