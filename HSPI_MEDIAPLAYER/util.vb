' Shared constants, global state and helpers for an interface whose host object is held in hs.
' InitDevice and GetOurDevice create and find devices through late-bound calls on hs, keyed by a
' base code plus a numeric id. The HTML functions return markup strings that callers join into
' form pages. GetFormData parses posted name=value&... text into the shared tPair array and lPairs
' count, decoding each part with UrlDecode, so tPair is only meaningful after that call. The
' remaining globals, structures and enums hold player settings, voice lists, pause and mute state,
' and the codes for player commands, states and selections.
Imports System.Text

Module util

#Region "Constants"
    Public Const IFACE_NAME As String = "Media Player"

    ' Device capability flags
    Public Const CA_X10 As Integer = 1
    Public Const CA_IR As Integer = 2
    Public Const CA_IO As Integer = 4
    Public Const CA_SEC As Integer = 8
    Public Const CA_MUSIC As Integer = 32
    Public Const NO_X10 As Integer = 17

    Public Const STATUS_ON As Integer = 13

    ' Error status values
    Public Const ERR_NONE As Integer = 0
    Public Const ERR_SEND As Integer = 1
    Public Const ERR_INIT As Integer = 2

    ' IR client types
    Public Const IRC_SERIAL As Integer = 1
    Public Const IRC_LPT As Integer = 2
    Public Const IRC_OTHER As Integer = 3

    ' IO types
    Public Const IOTYPE_INPUT As Integer = 0
    Public Const IOTYPE_OUTPUT As Integer = 1
    Public Const IOTYPE_ANALOG_INPUT As Integer = 2
    Public Const IOTYPE_VARIABLE As Integer = 3
    Public Const IOTYPE_CONTROL As Integer = 4


    Public Const UI_DROP_LIST As Integer = 1
    Public Const UI_TEXT_BOX As Integer = 2
    Public Const UI_CHECK_BOX As Integer = 3
    Public Const UI_BUTTON As Integer = 4
    Public Const UI_LABEL As Integer = 5

    Public Const CATTR_NO_EDIT As Integer = 1
    Public Const CATTR_ALLOW_TEXT_ENTRY As Integer = 2

    ''' <summary>
    ''' Each event type is a distinct power of two, so several kinds can be carried in one mask and
    ''' tested with And.
    ''' </summary>
    Public Const EV_TYPE_X10 As Integer = 1
    Public Const EV_TYPE_LOG As Integer = 2
    Public Const EV_TYPE_STATUS_CHANGE As Integer = 4
    Public Const EV_TYPE_AUDIO As Integer = 8
    Public Const EV_TYPE_X10_TRANSMIT As Integer = 16
    Public Const EV_TYPE_CONFIG_CHANGE As Integer = 32
    Public Const EV_TYPE_STRING_CHANGE As Integer = 64


    Public Const ID_STATUS As String = "1"
    Public Const ID_MUTE As String = "2"
    Public Const ID_ALBUM As String = "3"
    Public Const ID_REPEAT As String = "4"
    Public Const ID_SHUFFLE As String = "5"
    Public Const ID_EXTENDED As String = "6"

#End Region

#Region "Interface Globals"


    ''' <summary>
    ''' hs is typed Object, so every call on it is late-bound and resolved at run time, and it must
    ''' be assigned before any device helper here runs.
    ''' </summary>
    Public hs As Object
    Public gInterfaceStatus As Integer
    Public gIOEnabled As Boolean
    ''' <summary>
    ''' InitDevice copies this value into the hc of each device it creates.
    ''' </summary>
    Public gBaseCode As String

    Public Const MAX_DEVICES As Integer = 5

    ''' <summary>
    ''' Used both for decoded form fields in tPair and as the name/value entries that FormDropDown
    ''' turns into options.
    ''' </summary>
    Public Structure pair
        Dim name As String
        Dim value As String
    End Structure
    ''' <summary>
    ''' GetFormData reallocates this array on each call with upper bound lPairs, so it has one slot
    ''' more than the pairs it fills.
    ''' </summary>
    Public tPair() As pair

    ''' <summary>
    ''' The device is created through hs.NewDeviceEx, then stamped with IFACE_NAME as location,
    ''' interface and type string, gBaseCode as hc, the given dc, the flags in misc, and the control
    ''' I/O type. On any exception it logs through hs and returns Nothing.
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
    ''' The lookup key is the base code followed by the id as text, so base code "Q" with id 3 gives
    ''' "Q3". That ref is then resolved to a device object, and any exception yields Nothing without
    ''' logging.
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

#Region "HTML Generation Functions"
    ''' <summary>
    ''' Block-level tags end with vbCrLf so the generated source breaks into lines, while inline
    ''' tags such as bold and cells do not.
    ''' </summary>
    Public Const HTML_StartHead As String = "<head>" + vbCrLf
    Public Const HTML_EndHead As String = "</head>" + vbCrLf
    Public Const HTML_StartPage As String = "<html>" + vbCrLf
    Public Const HTML_EndPage As String = "</html>" + vbCrLf
    Public Const HTML_StartBody As String = "<body>" + vbCrLf
    Public Const HTML_EndBody As String = "</body>" + vbCrLf
    Public Const HTML_StartForm As String = "<form method=""post"">" + vbCrLf
    Public Const HTML_EndForm As String = "</form>" + vbCrLf
    Public Const HTML_NewLine As String = "<br>" + vbCrLf
    Public Const HTML_StartPara As String = "<p>"
    Public Const HTML_EndPara As String = "</p>" + vbCrLf
    Public Const HTML_Line As String = "<hr noshade>"
    Public Const HTML_EndTable As String = "</table>" + vbCrLf
    Public Const HTML_StartRow As String = "<tr>"
    Public Const HTML_EndRow As String = "</tr>" + vbCrLf
    Public Const HTML_EndCell As String = "</td>"

    Public Const ALIGN_RIGHT As Integer = 1
    Public Const ALIGN_LEFT As Integer = 2
    Public Const ALIGN_CENTER As Integer = 3
    Public Const HTML_StartBold As String = "<b>"
    Public Const HTML_EndBold As String = "</b>"
    Public Const HTML_StartItalic As String = "<i>"
    Public Const HTML_EndItalic As String = "</i>"
    Public Const HTML_StartHead2 As String = "<h2>"
    Public Const HTML_EndHead2 As String = "</h2>"
    Public Const HTML_StartHead3 As String = "<h3>"
    Public Const HTML_EndHead3 As String = "</h3>"
    Public Const HTML_StartTitle As String = "<title>"
    Public Const HTML_EndTitle As String = "</title>" + vbCrLf
    Public Const HTML_EndFont As String = "</font>"
    Public Const COLOR_WHITE As String = "#FFFFFF"
    Public Const COLOR_RED As String = "#FF0000"
    Public Const COLOR_BLACK As String = "#000000"
    Public Const COLOR_LT_BLUE As String = "#D9F2FF"
    Public Const COLOR_LT_GRAY As String = "#E1E1E1"

    ''' <summary>
    ''' Without an image this returns a plain anchor; with one, the label is followed by an img tag
    ''' inside the anchor. Str gives non-negative numbers a leading space, so a width of 16 renders
    ''' as width=" 16".
    ''' </summary>
    Function AddLink(ByVal ref As String, ByVal label As String, Optional ByVal image As String = "", Optional ByVal w As Integer = 0, Optional ByVal h As Integer = 0) As String
        Dim s As String
        s = ""
        On Error Resume Next
        If image = "" Then
            s = "<a href=""" & ref & """>" & label & "</a>" & vbCrLf
        Else
            s = "<a href=""" & ref & """>" & label & "<img src=""" & image & """ width=""" & Str(w) & """ height=""" & Str(h) & """ border=""0""></a>" & vbCrLf
        End If
        Return s
    End Function

    ''' <summary>
    ''' An align of 0, or any value other than the three ALIGN constants, adds no align attribute.
    ''' Trim(Str()) strips Str's leading space, and a class is added only for a non-empty SClass.
    ''' For example, ("x", 2, ALIGN_RIGHT, True) gives &lt;td nowrap align="right" colspan="2"
    ''' class="x"&gt;.
    ''' </summary>
    Function HTML_StartCell(ByVal SClass As String, ByVal colspan As Integer, Optional ByVal align As Integer = 0, Optional ByVal nowrap As Boolean = False) As String
        Dim s As String
        Dim sAlign, sWrap As String
        s = ""
        sAlign = ""
        sWrap = ""
        On Error Resume Next
        If nowrap Then
            sWrap = " nowrap"
        Else
            sWrap = ""
        End If
        If align = 0 Then
            sAlign = ""
        ElseIf align = ALIGN_RIGHT Then
            sAlign = " align=""right"""
        ElseIf align = ALIGN_LEFT Then
            sAlign = " align=""left"""
        ElseIf align = ALIGN_CENTER Then
            sAlign = " align=""center"""
        End If
        If SClass = "" Then
            s = "<td" & sWrap & sAlign & " colspan=""" & Trim(Str(colspan)) & """>"
        Else
            s = "<td" & sWrap & sAlign & " colspan=""" & Trim(Str(colspan)) & """ class=""" & SClass & """>"
        End If
        Return s
    End Function

    ''' <summary>
    ''' Returns only the opening tag, to be closed with HTML_EndTable. cellpadding is always 0,
    ''' spacing 0 gives cellspacing="0", and the width attribute appears only for a non-empty string
    ''' such as "100%".
    ''' </summary>
    Function HTML_StartTable(ByVal border As Integer, Optional ByVal spacing As Integer = 0, Optional ByVal width As String = "") As String
        Dim s, ws As String
        s = ""
        On Error Resume Next
        If width = "" Then
            ws = ""
        Else
            ws = "width=""" & width & """"
        End If
        If spacing = 0 Then
            s = "<table border=""" & Trim(Str(border)) & """ cellpadding=""0"" cellspacing=""0"" " & ws & ">" & vbCrLf
        Else
            s = "<table border=""" & Trim(Str(border)) & """ cellpadding=""0"" cellspacing=""" & Trim(Str(spacing)) & """ " & ws & "> " & vbCrLf
        End If
        Return s
    End Function
#End Region

#Region "Helpers"

    ''' <summary>
    ''' Produces a single hidden input with no trailing line break, so several can be concatenated
    ''' inline.
    ''' </summary>
    Function AddHidden(ByVal name As String, ByVal Value As String) As String
        Dim s As String
        s = ""
        On Error Resume Next
        s = "<input type=""hidden"" name=""" & name & """ value=""" & Value & """>"
        Return s
    End Function

    ''' <summary>
    ''' The style text is inserted raw at the start of the tag, so it can carry any extra
    ''' attributes.
    ''' </summary>
    Function FormButton(ByVal name As String, ByVal Value As String, Optional ByVal style As String = "") As String
        Dim s As String
        s = ""
        On Error Resume Next
        s = s & "<input " & style & " class=""formbutton"" type=""submit"" name=""" & name & """ value=""" & Value & """>" & vbCrLf
        Return s
    End Function

    ''' <summary>
    ''' The label is placed directly before the textarea with no line break. The ByRef parameters
    ''' are only read.
    ''' </summary>
    Function FormTextArea(ByRef label As String, ByRef name As String, ByRef value As String, ByRef rows As Integer, ByRef cols As Integer) As String
        Dim s As String = ""

        s = label & "<textarea rows=""" & rows.ToString & """ cols=""" & cols.ToString & """ name=""" & name & """>" & value & "</textarea>" & vbCrLf

        Return s
    End Function

    ''' <summary>
    ''' A Nothing value becomes an empty value attribute. A non-empty label is followed by
    ''' &lt;br&gt;, so the field sits on its own line under it.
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
    ''' Writes entries 0 to option_count-1 of options and marks the one whose index equals selected.
    ''' A selected of -1, or one at or beyond the count, marks none, and an option_count of 0 gives
    ''' an empty list. OnChange makes the browser submit the form as soon as the choice changes.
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

    ''' <summary>
    ''' Set by GetFormData to the number of "=" characters in the last parsed input.
    ''' </summary>
    Public lPairs As Integer

    ''' <summary>
    ''' The first pass counts "=" signs to size tPair. The second pass takes each name from the
    ''' current start up to "=", and each value from "=" up to the next "&amp;" or the end. For
    ''' example, "a=1&amp;b=x+y" gives lPairs 2, tPair(0) = ("a","1") and tPair(1) = ("b","x y").
    ''' </summary>
    Public Sub GetFormData(ByVal sFormData As String)
        On Error Resume Next
        Dim x, s, e, i As Integer

        s = 1
        lPairs = 0
        Do
            ' Every "=" is counted, including those inside values. For "a=b=c", lPairs is 2,
            ' tPair(0) gets name "a" and value "b=c", and the loop then exits with tPair(1) left
            ' empty.
            x = InStr(s, sFormData, "=")
            If x = 0 Then Exit Do
            s = x + 1
            lPairs = lPairs + 1
        Loop

        ' ReDim without Preserve discards whatever the previous call stored.
        ReDim tPair(lPairs)

        s = 1
        For i = 0 To lPairs - 1
            x = InStr(s, sFormData, "=")
            If x = 0 Then Exit For
            tPair(i).name = util.UrlDecode(Mid(sFormData, s, x - s))
            e = InStr(x, sFormData, "&")
            ' With no further "&", the value runs to the end of the string.
            If e = 0 Then e = Len(sFormData) + 1
            tPair(i).value = util.UrlDecode(Mid(sFormData, x + 1, e - x - 1))
            s = e + 1
        Next

    End Sub

    ''' <summary>
    ''' sEncoded is ByRef and is rewritten in place, so a variable passed in is changed too. "+"
    ''' becomes a space first, then each %XY is replaced by the character with hex code XY. For
    ''' "a%20b", the "%" becomes a space, giving "a 20b", and dropping the two digits gives "a b".
    ''' Because "+" is handled first, %2B still yields a literal "+".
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
            ' The search resumes after the inserted character, so a decoded "%" is not read again
            ' as an escape.
            l = l + 1
        Loop

        sDecoded = sEncoded
        Return sDecoded

    End Function

    ''' <summary>
    ''' Keeps only the characters that IsAlpha accepts, so "Rock &amp; Roll!" becomes "Rock  Roll"
    ''' with two spaces.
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
    ''' Returns False for Nothing, for an empty string and for exactly "No Action". The Nothing
    ''' check must come first because And evaluates both comparisons.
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
    ''' Tests only the code of the first character, and accepts ASCII digits and the space (32) as
    ''' well as letters.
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

    ''' <summary>
    ''' These lists are declared without New, so they stay Nothing until something assigns them.
    ''' </summary>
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

    Public AudioEventWasMuted As Boolean
    Public AudioEventPausedUs As Boolean
    Public PauseCount As Integer

#End Region

End Module

    ''' <summary>
    ''' Serializable, so a formatter can persist the last selection together with its mode and
    ''' whether it was playing.
    ''' </summary>
    <Serializable()> _
    Public Structure LastMusic
        Public Album As String
        Public Artist As String
        Public Track As String
        Public Genre As String
        Public Playlist As String
        Public iMode As Integer
        Public WasPlaying As Boolean
    End Structure

    ''' <summary>
    ''' Commands are numbered from 1, so the default 0 matches no command.
    ''' </summary>
    <Serializable()> _
    Public Enum player_control_values As Integer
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

    ''' <summary>
    ''' Unknown_Nothing is 0, which is also the default of an unset variable of this enum.
    ''' </summary>
    <Serializable()> _
    Public Enum player_selections As Integer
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
        Unknown_Nothing = 0
    End Enum

    ''' <summary>
    ''' States start at 1, so an unset value of 0 matches no named state.
    ''' </summary>
    <Serializable()> _
    Public Enum player_state_values As Integer
        playing = 1
        stopped = 2
        paused = 3
        forwarding = 4
        rewinding = 5
    End Enum

    <Serializable()> _
    Public Enum player_status_change As Integer
        SongChanged = 1
        PlayStatusChanged = 2
        PlayList = 3
        Library = 4
    End Enum

    ''' <summary>
    ''' Pairs a URL with a flag recording whether it has been played.
    ''' </summary>
    Public Structure playlist_item
        Public URL As String
        Public played As Boolean
    End Structure

    ''' <summary>
    ''' repeat_off is 0, so a new variable of this type starts with repeat off.
    ''' </summary>
    Public Enum repeat_modes As Integer
        repeat_off = 0
        repeat_one = 1
        repeat_all = 2
    End Enum
