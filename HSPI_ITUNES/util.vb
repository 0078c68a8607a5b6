' Shared state and helpers of the iTunes plug-in. hs holds the core's object, called late-bound;
' InitDevice creates the plug-in's devices through it and GetOurDevice finds them again, so hs and
' gBaseCode must be set before either is used. The HTML helpers build form fields for the
' plug-in's pages. GetFormData parses a posted body into tPair and lPairs for the page code to
' read. The Players region keeps the settings and player state the rest of the plug-in shares.
Imports System.Text

Module util

#Region "Constants"
    Public Const IFACE_NAME As String = "iTunes"
    Public Const IOTYPE_CONTROL As Integer = 4

#End Region

#Region "Interface Globals"

    Public hs As Object
    Public gInterfaceStatus As Integer
    Public gIOEnabled As Boolean
    Public gBaseCode As String

    Public Structure pair
        Dim name As String
        Dim value As String
    End Structure
    ''' <summary>
    ''' Filled by GetFormData with one pair per field; only the first lPairs entries are valid,
    ''' because the array has one spare slot.
    ''' </summary>
    Public tPair() As pair

    ''' <summary>
    ''' Stamps the new device as a control device of this interface, at house code gBaseCode and
    ''' unit dc, with flags kept in misc; an exception while doing so is logged and gives Nothing.
    ''' </summary>
    Function InitDevice(ByVal device_name As String, ByVal dc As Integer, ByVal flags As Integer) As Object
        Dim p As Object = Nothing
        Try

            p = hs.NewDeviceEx(device_name)

            p.location = IFACE_NAME
            p.hc = gBaseCode
            p.dc = dc
            p.interface = IFACE_NAME
            p.misc = flags
            p.dev_type_string = IFACE_NAME

            p.iotype = IOTYPE_CONTROL

            Return p
        Catch ex As Exception
            hs.WriteLog(IFACE_NAME, "Error initializing device: " & ex.Message)

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The address is the base code followed by the unit number, so basecode "Q" with devid 3 looks
    ''' up "Q3"; any exception from the core gives Nothing.
    ''' </summary>
    Public Function GetOurDevice(ByVal basecode As String, ByVal devid As Integer) As Object

        Try

            Dim dvref As Integer
            dvref = hs.GetDeviceRef(basecode & CInt(devid))
            Return hs.GetDeviceByRef(dvref)

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

#End Region

#Region "Helpers"

    Function AddHidden(ByVal name As String, ByVal Value As String) As String
        Dim s As String
        s = ""
        On Error Resume Next
        s = "<input type=""hidden"" name=""" & name & """ value=""" & Value & """>"
        Return s
    End Function

    Function FormButton(ByVal name As String, ByVal Value As String, Optional ByVal style As String = "") As String
        Dim s As String
        s = ""
        On Error Resume Next
        s = s & "<input " & style & " class=""formbutton"" type=""submit"" name=""" & name & """ value=""" & Value & """>" & vbCrLf
        Return s
    End Function

    ''' <summary>
    ''' A Nothing value gives an empty value attribute, and a non-empty label always sits on its own
    ''' line above the box.
    ''' </summary>
    Function FormTextBox(ByRef label As String, ByRef Name As String, ByRef Value As String, ByRef fieldsize As Integer) As String

        Dim s As New StringBuilder
        Dim newline As String = ""
        Dim sVal As String = ""
        On Error Resume Next
        If Value Is Nothing Then
            sVal = ""
        Else
            sVal = Value
        End If
        If label <> "" Then newline = "<br>"

        s.Append(label)
        s.Append(newline)
        s.Append("<input class=""formtext"" type=""text"" size=""" & fieldsize.ToString & """ name=""")
        s.Append(Name)
        s.Append(""" value=""")
        s.Append(sVal)
        s.Append(""">" & vbCrLf)

        Return s.ToString

    End Function

    ''' <summary>
    ''' selected is a zero-based index into options, and OnChange makes choosing an option submit
    ''' the form.
    ''' </summary>
    Function FormDropDown(ByRef label As String, ByRef Name_Renamed As String, ByRef options() As pair, ByRef option_count As Short, ByRef selected As Short, Optional ByRef OnChange As Boolean = False) As String

        Dim s As New StringBuilder
        Dim i As Short
        Dim sel As String = ""
        Dim newline As String = ""
        On Error Resume Next
        If label <> "" Then newline = "<br>"

        s.Append(label & newline)
        If OnChange Then
            s.Append("<select class=""formdropdown"" name=""" & Name_Renamed & """ size=""1"" onchange=""submit();"">" & vbCrLf)
        Else
            s.Append("<select class=""formdropdown"" name=""" & Name_Renamed & """ size=""1"">" & vbCrLf)
        End If

        For i = 0 To option_count - 1
            If i = selected Then
                sel = "selected "
            Else
                sel = ""
            End If

            s.Append("<option " & sel & "value=""" & options(i).value & """>" & options(i).name & "</option>" & vbCrLf)

        Next
        s.Append("</select>" & vbCrLf)
        Return s.ToString

    End Function

    Public lPairs As Integer

    ''' <summary>
    ''' The first pass counts "=" signs to size tPair. The second pass reads each name up to "=" and
    ''' its value up to the next "&amp;". For "a=1&amp;b=2" the count is 2; the first name is "a",
    ''' the "&amp;" at 4 ends value "1", and s moves to 5. Then "b" is read, and with no further
    ''' "&amp;" the end falls at 8, giving "2".
    ''' </summary>
    Public Sub GetFormData(ByVal sFormData As String)
        On Error Resume Next
        Dim x, s, e, i As Integer

        s = 1
        lPairs = 0
        Do
            x = InStr(s, sFormData, "=")
            If x = 0 Then Exit Do
            s = x + 1
            lPairs = lPairs + 1
        Loop

        ReDim tPair(lPairs)

        s = 1
        For i = 0 To lPairs - 1
            x = InStr(s, sFormData, "=")
            If x = 0 Then Exit For
            tPair(i).name = util.UrlDecode(Mid(sFormData, s, x - s))
            e = InStr(x, sFormData, "&")
            If e = 0 Then e = Len(sFormData) + 1
            tPair(i).value = util.UrlDecode(Mid(sFormData, x + 1, e - x - 1))
            s = e + 1
        Next

    End Sub

    ''' <summary>
    ''' "+" becomes a space, then each "%xx" becomes the character with that hex code and its two
    ''' digits are cut. For "a%20b", position 2 becomes a space and the rest resumes at "b", giving
    ''' "a b". Being ByRef, a variable passed in is rewritten too.
    ''' </summary>
    Public Function UrlDecode(ByRef sEncoded As String) As String
        On Error Resume Next
        Dim l As Integer
        Dim sDecoded As String = sEncoded
        If sEncoded = "" Then Return sDecoded
        l = 1
        Do
            l = InStr(l, sEncoded, "+")
            If l = 0 Then Exit Do
            Mid(sEncoded, l, 1) = " "
            l = l + 1
        Loop

        l = 1
        Do
            l = InStr(l, sEncoded, "%")
            If l = 0 Then Exit Do
            Mid(sEncoded, l, 1) = Chr("&H" & Mid(sEncoded, l + 1, 2))
            sEncoded = Left(sEncoded, l) & Mid(sEncoded, l + 3)
            l = l + 1
        Loop

        sDecoded = sEncoded
        Return sDecoded

    End Function

    ''' <summary>
    ''' Keeps only what IsAlpha accepts, so "Rock &amp; Roll!" becomes "Rock  Roll".
    ''' </summary>
    Function RemoveNonAlpha(ByVal st As String) As String
        Dim s As String
        Dim x As Integer
        Dim oldstring As New StringBuilder
        For x = 1 To Len(st)
            s = Mid(st, x, 1)
            If IsAlpha(s) Then
                oldstring.Append(s)
            End If

        Next
        Return oldstring.ToString

    End Function

    ''' <summary>
    ''' "No Action" counts as no choice, just like Nothing or "".
    ''' </summary>
    Function Valid(ByVal sIn As String) As Boolean
        If sIn Is Nothing Then Return False
        If sIn <> "" And sIn <> "No Action" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Only ASCII letters, digits and the space pass, so accented letters are rejected.
    ''' </summary>
    Function IsAlpha(ByVal ch As String) As Boolean
        Dim n As Integer

        n = Asc(ch)
        If (n >= Asc("A") And n <= Asc("Z")) Or (n >= Asc("a") And n <= Asc("z")) Or (n >= Asc("0") And n <= Asc("9")) Or n = 32 Then
            Return True
        Else
            Return False
        End If

    End Function

#End Region

#Region "Players"

    Public gstatus As New status
    Public bNoPLDupes As Boolean = True ' Stop the playlist version of the plugin putting the same music in the playlist more than once
    Public bExtendedStatus As Boolean = False ' show the extended status page
    Public gEnableVRCommands As Boolean = True ' enable or disable the VR interface for media control
    Public gDetectDatabaseChanges As Boolean = True ' detect database changes
    Public gPauseAudio As Boolean = True ' pause the music while the core speaks or listens

    Public AllAlbumsVR As SortedList
    Public AllArtistsVR As SortedList
    Public AllGenresVR As SortedList
    Public AllPlaylistsVR As SortedList

    Public artistvr As String
    Public albumvr As String
    Public genrevr As String
    Public playlistvr As String
    Public playercontrolsvr As String

    Public screenwidth As String

    Public AudioEventPausedUs As Boolean
    Public PauseCount As Integer

#End Region

End Module

