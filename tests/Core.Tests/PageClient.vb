Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' A browser-like client of the program's web server: keeps cookies, and posts a page back with the
''' hidden fields of the last page it got.
''' </summary>
Public Class PageClient
    Private ReadOnly Cookies As New CookieContainer
    Public Page As String = ""
    Private Url As String = ""

    Public Function [Get](ByVal path As String) As String
        Url = "http://127.0.0.1:" & CoreHost.Port & path
        Return Send(Url, Nothing)
    End Function

    ''' <summary>
    ''' What the page's __doPostBack(target, argument) sends; fields are the other form values.
    ''' </summary>
    Public Function PostBack(ByVal target As String, ByVal argument As String, ByVal ParamArray fields() As String) As String
        Dim form As New List(Of String)
        For Each m As Match In Regex.Matches(Page, "<input type=""hidden"" name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            If m.Groups(1).Value <> "__EVENTTARGET" AndAlso m.Groups(1).Value <> "__EVENTARGUMENT" Then form.Add(m.Groups(1).Value & "=" & Uri.EscapeDataString(m.Groups(2).Value))
        Next
        form.Add("__EVENTTARGET=" & Uri.EscapeDataString(target))
        form.Add("__EVENTARGUMENT=" & Uri.EscapeDataString(argument))
        form.AddRange(fields)
        Return Post(String.Join("&", form))
    End Function

    Public Function Post(ByVal body As String) As String
        Return Send(Url, body)
    End Function

    Private Function Send(ByVal target As String, ByVal body As String) As String
        Dim r As HttpWebRequest = CType(WebRequest.Create(target), HttpWebRequest)
        r.CookieContainer = Cookies
        r.Timeout = 60000
        If body IsNot Nothing Then
            r.Method = "POST"
            r.ContentType = "application/x-www-form-urlencoded"
            Dim data() As Byte = Text.Encoding.UTF8.GetBytes(body)
            r.GetRequestStream.Write(data, 0, data.Length)
        End If
        Using answer As WebResponse = r.GetResponse, reader As New IO.StreamReader(answer.GetResponseStream)
            Page = reader.ReadToEnd
        End Using
        Return Page
    End Function
End Class
