' Connects a music player to the home-automation host and drives one HSMusicAPI instance on the
' host's behalf. The host calls the public members to start up, deliver events, run actions and
' triggers, test conditions and serve a configuration page. RegisterCallback stores the host
' object and util.hs. InitIO then creates the API, loads INI settings, builds a fixed set of
' status devices under one base code and starts a 3-second timer whose ticks may reload the
' library and then call UpdatePlayerStatus to push player state into those devices as HTML text.
' Commands arrive as button names, voice phrases or Chr(2)-separated action strings, and each one
' ends in MusicApi calls. Player events from the API are passed back to the host through the
' stored callback. Shared state lives in the util module (host interface, base code, settings
' flags) and in per-device caches of the last text written.
Imports System.IO
Imports System.Collections
Imports System.Collections.Generic
Imports System.Xml.XPath
Imports System.Text
Imports System.Threading
Imports System.Net.Sockets

''' <summary>
''' Deriving from MarshalByRefObject lets a caller in another application domain hold a proxy to
''' this one instance. The timers, display caches and MusicApi field therefore live in a single
''' object rather than in copies.
''' </summary>
<Serializable()> Public Class HSPI
    Inherits MarshalByRefObject

    ''' <summary>
    ''' The host object, typed as Object so that RaiseGenericEventCB, GetNextFreeIOCode,
    ''' CheckTrigger and GetHSIface are resolved late at run time. It stays Nothing until
    ''' RegisterCallback runs.
    ''' </summary>
    Private callback As Object

    ''' <summary>
    ''' The only player API. WithEvents wires up the PlayChangeNotify, TrackPlay and DeviceTrigger
    ''' handlers below. InitIO assigns it, so every member that touches it depends on InitIO having
    ''' run first.
    ''' </summary>
    Public WithEvents MusicApi As HSMusicAPI

    ''' <summary>
    ''' Polling timer: InitIO sets it to 3000 ms and enables it, and ShutdownIO disables it. Being a
    ''' Windows Forms timer, its Tick is raised on the thread that runs the message loop.
    ''' </summary>
    Private WithEvents TmrStatus As New System.Windows.Forms.Timer
    Private WithEvents TmrAudio As New System.Windows.Forms.Timer

    ''' <summary>
    ''' Set to True by TrackStartPlay when the API raises TrackPlay.
    ''' </summary>
    Public TrackChange As Boolean = False
    ''' <summary>
    ''' While this is True, TmrStatus_Tick skips both the library-change check and the status
    ''' refresh.
    ''' </summary>
    Public gLoading As Boolean

    Public gFirstUpdate As Boolean = True

    Private gAppPath As String

    ''' <summary>
    ''' The host reads these after RegisterConfigLink(Me, ...) in InitIO. link holds the same value
    ''' that BuildPage posts back in its ref_page hidden field.
    ''' </summary>
    Public link, linktext, page_title As String
    ''' <summary>
    ''' Each field holds the last text written to one device: status (1), album (3), mute/volume
    ''' (2), shuffle (5), repeat (4) and extended (6). UpdatePlayerStatus writes a device only when
    ''' the new text differs from its cache. ButtonPress empties every cache except the extended one
    ''' to force a rewrite.
    ''' </summary>
    Private gLastStatusDisplay, gLastAlbumDisplay, gMutedDisplay, gShuffleDisplay, gRepeatDisplay, gLastExtendedDisplay As String

    Private Const PLAYLIST_PREFIX As String = "!~!"

    ''' <summary>
    ''' Passes API notifications to the host as generic events. The layout of the data array depends
    ''' on ChangeType. Status and playlist changes send 3 items: instance, API name and state text.
    ''' Song changes send 7 items: instance, name, title, artist, album, genre and IndexC. Any other
    ''' change type sends data as Nothing.
    ''' </summary>
    Private Sub PlayChangeNotify_Handler(ByVal ChangeType As player_status_change, ByRef Sender As HSMusicAPI) Handles MusicApi.PlayChangeNotify
        Dim data As Object() = Nothing
        Dim PlayerState As String = "unknown"
        Try

            Select Case ChangeType
                Case player_status_change.PlayStatusChanged, player_status_change.PlayList
                    PlayerState = MusicApi.PlayerState.ToString
                    If PlayerState Is Nothing Then PlayerState = "unknown"

                    ' ReDim(2) gives three slots, indexes 0 to 2.
                    ReDim data(2)
                    data(0) = Sender.APIInstance.ToString
                    data(1) = Sender.APIName
                    data(2) = PlayerState
                Case player_status_change.SongChanged
                    PlayerState = MusicApi.CurrentTrack
                    If PlayerState Is Nothing Then PlayerState = ""

                    ' Falls back to the stream title when the track name is blank. The null check
                    ' that follows covers the case where no stream title is set either.
                    If PlayerState.Trim = "" Then PlayerState = MusicApi.CurrentStreamTitle
                    If PlayerState Is Nothing Then PlayerState = ""

                    ReDim data(6)
                    data(0) = Sender.APIInstance.ToString
                    data(1) = Sender.APIName
                    data(2) = PlayerState
                    ' Each text slot is replaced with "" when the API returns Nothing, so the host
                    ' always receives a string in these positions.
                    data(3) = MusicApi.CurrentArtist
                    If data(3) Is Nothing Then data(3) = ""
                    data(4) = MusicApi.CurrentAlbum
                    If data(4) Is Nothing Then data(4) = ""
                    data(5) = MusicApi.CTGenre
                    If data(5) Is Nothing Then data(5) = ""
                    data(6) = MusicApi.IndexC
                    If data(6) Is Nothing Then data(6) = ""
            End Select

        Catch ex As Exception
        End Try
        ' Errors raised while reading the player are swallowed above, so this call still runs,
        ' possibly with a partly filled array or with data still Nothing. A failure in the host
        ' call is swallowed as well.
        Try
            ' pass these general state changes back directly
            callback.RaiseGenericEventCB(ChangeType.ToString, data, Me)
        Catch ex As Exception
        End Try
    End Sub

    '*******************************************
    '' Define the HomeSeer API control interface
    '   required to support multi-zone audio 
    Public Function GetMultiZoneApi() As HSMultiZoneAPI
        ' No multi-zone object is provided; the single player is reached only through GetMusicAPI.
        Return Nothing
    End Function

    '*******************************************
    '' Define the HomeSeer API interface 
    '   required to support standard player controls
    '*******************************************
    Public ReadOnly Property RaisesGenericCallbacks() As Boolean
        Get
            ' True because PlayChangeNotify_Handler pushes events through
            ' callback.RaiseGenericEventCB.
            Return True
        End Get
    End Property


    ''' <summary>
    ''' Both overloads ignore instance and return the one API, which matches NumInstances = 1 and
    ''' the fixed instance name. Before InitIO runs, the result is Nothing.
    ''' </summary>
    Public Function GetMusicAPI(ByVal instance As Integer) As HSMusicAPI
        Return MusicApi
    End Function
    Public Function GetMusicAPI(ByVal instance As String) As HSMusicAPI
        Return MusicApi
    End Function

    ''' <summary>
    ''' The same name is returned for any instance number.
    ''' </summary>
    Public Function GetInstanceName(ByVal instance As Integer) As String
        Return "iTunes"
    End Function

    Public Function NumInstances() As Integer
        Return 1
    End Function
    Private Sub TrackStartPlay() Handles MusicApi.TrackPlay

        TrackChange = True

    End Sub

    Public Function name() As String
        Dim s As String
        s = "iTunes"
        name = s
    End Function

    Public Function Capabilities() As Integer
        Dim s As Integer
        s = 36
        Capabilities = s
    End Function

    ''' <summary>
    ''' Must run before InitIO, because InitIO, GetSettings and CreateDevices all use util.hs and
    ''' callback. If GetAppPath fails, gAppPath stays Nothing and registration still completes.
    ''' </summary>
    Public Sub RegisterCallback(ByRef frm As Object)
        callback = frm
        util.hs = frm.GetHSIface
        Try
            gAppPath = util.hs.GetAppPath
        Catch ex As Exception
        End Try
        ' Only TmrStatus is started later, in InitIO; this timer stays off.
        TmrAudio.Enabled = False
    End Sub


    Public Function AccessLevel() As Integer
        Dim s As Integer
        s = 2
        AccessLevel = s
    End Function

    Public Function SupportsHS2() As Boolean
        Return True
    End Function

    Public Function InterfaceStatus() As Integer
        ' Reports util.gInterfaceStatus as it stands; this class does not assign it.
        InterfaceStatus = util.gInterfaceStatus
    End Function

    ''' <summary>
    ''' Loads settings from iTunes.ini, and the screen width from settings.ini. The third argument
    ''' of each read is the default used when the key is absent. Flags come back as the text "True"
    ''' or "False" and are used as Booleans elsewhere, so the text must convert. Within one Try
    ''' block, a failure skips only the rest of that block. MusicApi must already exist, because the
    ''' load_message values and bNoPLDupes are pushed into it.
    ''' </summary>
    Private Sub GetSettings()
        Dim ev As Object

        Try

            ' These six reads share one Try block. A failure in an early read leaves the later
            ' ones in this block at their previous values.
            util.artistvr = util.hs.GetINISetting("Settings", "artistvr", "Play Artist", "iTunes.ini")
            util.albumvr = util.hs.GetINISetting("Settings", "albumvr", "Play Album", "iTunes.ini")
            util.genrevr = util.hs.GetINISetting("Settings", "genrevr", "Play Genre", "iTunes.ini")
            util.playlistvr = util.hs.GetINISetting("Settings", "playlistvr", "Play Playlist", "iTunes.ini")
            util.playercontrolsvr = util.hs.GetINISetting("Settings", "playercontrolsvr", "Player", "iTunes.ini")
            util.screenwidth = util.hs.GetINISetting("Display", "screenwidth", "1024", "settings.ini")

        Catch ex As Exception
            ev = ex.Message
        End Try

        util.bNoPLDupes = Trim(util.hs.GetINISetting("Settings", "NoPLDupes", "True", "iTunes.ini"))
        Try
            MusicApi.load_message_interval = util.hs.GetINISetting("Settings", "load_message_interval", "500", "iTunes.ini")
            MusicApi.load_message = util.hs.GetINISetting("Settings", "load_message", "True", "iTunes.ini")
        Catch ex As Exception
            ev = ex.Message
        End Try

        Try
            ' bNoPLDupes is copied into the API so the API's own playlist handling follows the
            ' same duplicate rule that PagePut later updates.
            If Not (MusicApi Is Nothing) Then MusicApi.bNoPLDupes = util.bNoPLDupes
        Catch ex As Exception
            ev = ex.Message
        End Try

        Try
            util.bExtendedStatus = Trim(util.hs.GetINISetting("Settings", "ExtendedStatus", "False", "iTunes.ini"))
        Catch ex As Exception
            ev = ex.Message
        End Try

        Try
            util.gPauseAudio = Trim(util.hs.GetINISetting("Settings", "gPauseAudio", "True", "iTunes.ini"))
        Catch ex As Exception
            ev = ex.Message
        End Try
        Try
            util.gEnableVRCommands = Trim(util.hs.GetINISetting("Settings", "gEnableVRCommands", "True", "iTunes.ini"))
        Catch ex As Exception
            ev = ex.Message
        End Try
        Try
            util.gDetectDatabaseChanges = Trim(util.hs.GetINISetting("Settings", "gDetectDatabaseChanges", "True", "iTunes.ini"))
        Catch ex As Exception
            ev = ex.Message
        End Try

    End Sub


    ''' <summary>
    ''' Once util.gIOEnabled is set, later calls return "" straight away. The result is "" on
    ''' success. If creating or initialising the API throws, log is still empty, so the result is "
    ''' Exception:" followed by the message; gIOEnabled stays False and the next call tries again.
    ''' </summary>
    Public Function InitIO(ByVal port As Long) As String
        If util.gIOEnabled Then
            Return ""
        End If

        Dim log As String = ""
        Dim foo As String = ""

        Try
            ' Makes sure the plugin's html subfolder exists. A creation failure is logged, and
            ' start-up carries on.
            If Not Directory.Exists(util.hs.GetAppPath & "\html\" & "iTunes") Then
                Try
                    Directory.CreateDirectory(util.hs.GetAppPath & "\html\" & "iTunes")
                Catch ex As Exception
                    util.hs.WriteLog("iTunes", "Error, unable to create iTunes directory: " & ex.Message)
                End Try
            End If
        Catch ex As Exception
        End Try


        Try
            ' Instance number 1 and the fixed name here are what PlayChangeNotify_Handler later
            ' reports as APIInstance and APIName.
            MusicApi = New HSMusicAPI(1, "iTunes")
            log = MusicApi.Init()
        Catch ex As Exception
            foo = log & " Exception:" & ex.Message
            Return foo
        End Try

        ' The order matters. GetSettings needs the new MusicApi. CreateDevices needs
        ' bExtendedStatus from GetSettings to know whether 5 or 6 devices are expected.
        GetSettings()
        CreateDevices()

        Try
            ' Subscribes to host event type 8, the only type HSEvent acts on, to pause and resume
            ' playback around speech.
            util.hs.RegisterEventCB(8, Me)
        Catch ex As Exception
        End Try

        link = "iTunes_config"
        linktext = "iTunes"
        page_title = "iTunes Configuration"
        Try
            ' Registers this instance as the configuration page; the host then calls GenPage and
            ' PagePut with the link fields set just above.
            util.hs.RegisterConfigLink(Me, "iTunes")
        Catch ex As Exception
        End Try
        Try
            util.hs.RegisterHelpLink("iTunes/help/help.htm", "Help File", "iTunes")
            util.hs.RegisterHelpLink("http://board.homeseer.com/forumdisplay.php?f=795", "iTunes Plug-in Message Board Forum", "iTunes", 1)
        Catch ex As Exception
        End Try

        ' The status page object gets a reference back to this instance before it is registered as
        ' a link, so it can reach MusicApi and the other members.
        util.gstatus.link = "itunes_control"
        util.gstatus.linktext = "iTunes"
        util.gstatus.page_title = "iTunes"
        util.gstatus.ghspi = Me
        Try
            util.hs.RegisterLinkEx(util.gstatus, "iTunes")
        Catch ex As Exception
        End Try

        ' Polling starts only after the devices exist, because the first tick writes to them.
        TmrStatus.Interval = 3000
        TmrStatus.Enabled = True

        ' Set last, so HSEvent (which exits while this is False) and a repeated InitIO both see a
        ' fully initialised instance.
        util.gIOEnabled = True

        Return foo
    End Function


    Public Sub ShutdownIO()
        ' Stops the timer first so that no tick overwrites the shutdown texts written next.
        ' gIOEnabled is cleared before the API shuts down, so HSEvent ignores events from then on
        ' and UpdatePlayerStatus stops logging errors.
        TmrStatus.Enabled = False
        Call ShutDownPlayerStatus()
        util.gIOEnabled = False

        MusicApi.Shutdown()

    End Sub

    ''' <summary>
    ''' parms(0) is the host event type, and only type 8 is acted on. parms(1) is true when the
    ''' event starts and false when it ends. Types 4 and 64 are accepted and ignored.
    ''' </summary>
    Public Sub HSEvent(ByVal parms As Object)
        Dim ev As Integer = 0
        If util.gIOEnabled = False Then Exit Sub

        ev = parms(0)

        Select Case ev
            Case 4
            Case 8

                ' With gPauseAudio off, nothing happens at all, including the counting. Switching
                ' the setting mid-event can therefore leave PauseCount unbalanced until the next
                ' end event, which clamps it.
                If util.gPauseAudio Then
                    If parms(1) Then
                        ' Pauses only a player that is actually producing sound.
                        ' AudioEventPausedUs is set only in that case, so a player the user had
                        ' already paused or stopped is not resumed later.
                        If (MusicApi.PlayerState = player_state_values.playing) Or (MusicApi.PlayerState = player_state_values.forwarding) Or (MusicApi.PlayerState = player_state_values.rewinding) Then
                            MusicApi.PlayerControl(player_control_values.player_pause)
                            util.AudioEventPausedUs = True
                        End If
                        ' PauseCount nests overlapping events. Two starts followed by two ends go
                        ' 1, 2, 1, 0, and playback resumes only when the count reaches 0.
                        util.PauseCount = util.PauseCount + 1
                    Else
                        util.PauseCount = util.PauseCount - 1
                        ' Clamped to 0 so that an end event without a matching start cannot drive
                        ' the count negative and hold back a later resume.
                        If util.PauseCount <= 0 Then
                            util.PauseCount = 0
                            If util.AudioEventPausedUs Then
                                util.AudioEventPausedUs = False
                                MusicApi.PlayerControl(player_control_values.player_unpause)
                            End If
                        End If
                    End If
                End If
            Case 64
        End Select

    End Sub

    ''' <summary>
    ''' Control entry point for devices "1" and "2" (devicecode is trimmed before the test). Any
    ''' other device code only triggers the status refresh at the end. Command 19 carries a device
    ''' value and command 13 carries a voice phrase; every call finishes with UpdatePlayerStatus.
    ''' </summary>
    Public Sub SetIOEx(ByVal dv As Object, ByVal housecode As String, ByVal devicecode As String, ByVal command As Integer, _
            ByVal value As Integer, ByVal data1 As Integer, ByVal data2 As Integer, ByVal voice_command As String, ByVal host As String)
        Dim s As New StringBuilder

        ' housecode is the zone code used in X10, pass the audio control code as first param in upper case alpha.
        ' this code letter was stored in the device set when we created the devices

        ' devicecode is the device code that triggered this call
        ' pass "1" when status or any other 'type' change should be controlled
        ' pass "2" when a volume command (up/down) is pressed


        Select Case devicecode.Trim
            Case "1", "2" 'status/control and volume

                Dim Volume As Integer

                ' Volume device values are stored 200 above the percentage, matching the list
                ' CreateDevices builds, so value 245 sets volume 45.
                If command = 19 Then
                    'this could be a volume setting...

                    Volume = value - 200
                    MusicApi.Volume = Volume

                ElseIf command = 13 Then

                    Dim I As Int32
                    ' A prefix must sit at the very start of the phrase (InStr = 1). The prefixes
                    ' are tried in the order artist, album, genre, playlist, and the first match
                    ' wins.
                    I = InStr(voice_command, util.artistvr)

                    If I = 1 Then
                        ' Replace with count -1 removes every occurrence of the prefix, then Trim
                        ' cleans the ends. For example, prefix "Play Artist" and phrase "Play
                        ' Artist Jazz Trio" leave "Jazz Trio". That text is the key into
                        ' AllArtistsVR, which supplies the name passed to PlayMusicEx in its
                        ' artist position (the 4th argument).
                        voice_command = Trim(Replace(voice_command, util.artistvr, "", 1, -1))
                        MusicApi.PlayMusicEx(player_selections.Artist, "", "", util.AllArtistsVR.Item(voice_command), "", "", False, False, "", "", "")
                    Else
                        I = InStr(voice_command, util.albumvr)
                        If I = 1 Then
                            voice_command = Trim(Replace(voice_command, util.albumvr, "", 1, -1))
                            ' In PlayMusicEx the album goes in the 3rd argument; playlist is the
                            ' 5th and genre the 6th, as in the two branches below.
                            MusicApi.PlayMusicEx(player_selections.Album, "", util.AllAlbumsVR.Item(voice_command), "", "", "", False, False, "", "", "")
                        Else
                            I = InStr(voice_command, util.genrevr)
                            If I = 1 Then
                                voice_command = Trim(Replace(voice_command, util.genrevr, "", 1, -1))
                                MusicApi.PlayMusicEx(player_selections.Genre, "", "", "", "", util.AllGenresVR.Item(voice_command), False, False, "", "", "")
                            Else
                                I = InStr(voice_command, util.playlistvr)
                                If I = 1 Then
                                    voice_command = Trim(Replace(voice_command, util.playlistvr, "", 1, -1))
                                    MusicApi.PlayMusicEx(player_selections.Playlist, "", "", "", util.AllPlaylistsVR.Item(voice_command), "", False, False, "", "", "")
                                Else
                                    ' For any other phrase, only the first occurrence of the
                                    ' player-controls prefix is removed, wherever it appears, and
                                    ' the rest is treated as a button name. For example, "Player
                                    ' Next" becomes "Next". A name ButtonPress does not know falls
                                    ' through its Select and only refreshes status.
                                    voice_command = Trim(Replace(voice_command, util.playercontrolsvr, "", 1, 1))
                                    ButtonPress(voice_command)

                                End If
                            End If
                        End If
                    End If
                End If

        End Select

        ' Runs for every device code, so even an ignored command refreshes the devices.
        UpdatePlayerStatus()

    End Sub

    ' Give the item name, i.e. artist, album which appears in the voice command phrase
    '   and the device object whose values contain the command strings
    '   this function will search for the item name to find out which position (index) it is in the command list
    '   this gives us a value to pass back, a device does not pass back strings, but instead passes back the index (value field) associated
    '   with the command string, basically the index into the command list
    '
    '  we pass these as a pair, a value and the text to display in the device, i.e. "1" and "No Change" 
    '
    Private Function GetIndexForItem(ByVal dv As Object, ByVal item_name As String) As Integer
        ' dv.values holds entries separated by Chr(1), each written as name, Chr(2), value; this
        ' is the layout CreateDevices builds for the volume list. For example, in "No
        ' Volume"+Chr(2)+"200"+Chr(1)+"5%"+Chr(2)+"205", the item "5%" returns 205. If no entry
        ' matches, the result is 0.
        Dim itemValue As Integer
        Dim v As String = dv.values

        Dim vals As String() = Split(v, Chr(1))
        For i As Integer = 0 To UBound(vals)
            ' An entry without Chr(2) has no vals2(1). The resulting index error is caught, and
            ' the loop moves on to the next entry.
            Dim vals2 As String() = Split(vals(i), Chr(2))
            Try
                If vals2(0) = item_name Then
                    ' Val reads only the leading number, and CInt converts it, so a value such as
                    ' "205 " still gives 205.
                    itemValue = CInt(Val(vals2(1)))
                    Exit For ' leave the for loop so we dont search for parameter 3, 4, etc
                End If
            Catch ex As Exception
                ' do not need to log this exception
            End Try

        Next i
        Return itemValue
    End Function

    ''' <summary>
    ''' Field positions inside the Chr(2)-separated action string, shared by ActionUI,
    ''' TriggerAction, ActionUIFormat and ValidateActionUI. Positions 0 and 1 are not named here.
    ''' TriggerAction requires at least 12 fields so that index 12 exists.
    ''' </summary>
    Public Enum part As Integer
        player_control = 2
        volume_set = 3
        shuffle_set = 4
        repeat_set = 5
        play_url = 6
        genre = 7
        artist = 8
        album = 9
        playlist = 10
        track = 11
        trackmatch = 12
    End Enum


    ''' <summary>
    ''' Maps a button or voice name to a player call, and several aliases lead to the same action.
    ''' Afterwards it stamps the status device, clears the display caches and refreshes, so every
    ''' device is rewritten even if nothing changed. Any exception, including one from an
    ''' unreachable player, is logged and ends the call before the refresh.
    ''' </summary>
    Public Sub ButtonPress(ByVal button_name As String)
        Dim dv As Object


        Try

            Select Case button_name
                Case "Play", "Restart"
                    ' "Play" and "Restart" both start playback through StartPlay. Along with
                    ' "Resume", they also fire the Player Start Playing trigger so that host
                    ' events can react.
                    MusicApi.StartPlay()

                    DeviceTrigger("Player Start Playing")

                Case "Pause"
                    MusicApi.PlayerControl(player_control_values.player_pause)
                Case "Stop"
                    MusicApi.PlayerControl(player_control_values.player_stop)
                Case "Resume"
                    MusicApi.PlayerControl(player_control_values.player_unpause)
                    DeviceTrigger("Player Start Playing")

                Case "Next"
                    MusicApi.PlayerControl(player_control_values.player_next)
                Case "Previous"
                    MusicApi.PlayerControl(player_control_values.player_prev)

                Case "Mute"
                    MusicApi.PlayerControl(player_control_values.player_mute)

                Case "UnMute"
                    MusicApi.PlayerControl(player_control_values.player_unmute)
                Case "Volume Up", "Volume +"
                    MusicApi.PlayerControl(player_control_values.player_volume_up)
                Case "Volume Down", "Volume -"
                    MusicApi.PlayerControl(player_control_values.player_volume_down)


                Case "Repeat Off"
                    ' Each repeat choice is saved to iTunes.ini at once. CStr of the enum stores
                    ' its numeric value, not the name. A failed save is ignored, and the mode set
                    ' on the player stands.
                    MusicApi.Repeat = repeat_modes.repeat_off
                    Try
                        util.hs.SaveINISetting("Settings", "gRepeatMode", CStr(MusicApi.Repeat), "iTunes.ini")
                    Catch ex As Exception
                    End Try
                Case "Repeat One", "Repeat One Song"
                    MusicApi.Repeat = repeat_modes.repeat_one
                    Try
                        util.hs.SaveINISetting("Settings", "gRepeatMode", CStr(MusicApi.Repeat), "iTunes.ini")
                    Catch ex As Exception
                    End Try
                Case "Repeat All", "Repeat All Songs"
                    MusicApi.Repeat = repeat_modes.repeat_all
                    Try
                        util.hs.SaveINISetting("Settings", "gRepeatMode", CStr(MusicApi.Repeat), "iTunes.ini")
                    Catch ex As Exception
                    End Try

                Case "Shuffle", "Shuffled"
                    ' Shuffle uses 1 for shuffled and 2 for in order throughout this class:
                    ' TriggerAction sets the same numbers and UpdatePlayerStatus reads them back.
                    MusicApi.Shuffle = 1
                    Try
                        util.hs.SaveINISetting("Settings", "gShuffle", MusicApi.Shuffle.ToString, "iTunes.ini")
                    Catch ex As Exception
                    End Try
                Case "Order", "In Order"
                    MusicApi.Shuffle = 2
                    Try
                        util.hs.SaveINISetting("Settings", "gShuffle", MusicApi.Shuffle.ToString, "iTunes.ini")
                    Catch ex As Exception
                    End Try

                Case "Raise Rating"
                    ' Rating changes are not cached here; with extended status on, the star line
                    ' on device 6 picks up the new rating on the next refresh.
                    MusicApi.RatingIncrease()
                Case "Lower Rating"
                    MusicApi.RatingDecrease()


            End Select
            ' Device 1 is stamped whichever button was pressed, recording the moment of the last
            ' user action.
            dv = util.GetOurDevice(util.gBaseCode, "1")

            Try
                util.hs.SetDeviceLastChange(dv.hc & dv.dc, Now)
            Catch ex As Exception
            End Try

            ' Clearing these makes UpdatePlayerStatus write status, album, mute/volume, shuffle
            ' and repeat unconditionally. gLastExtendedDisplay is left alone, so device 6 changes
            ' only when its text does.
            gLastStatusDisplay = ""
            gLastAlbumDisplay = ""
            gMutedDisplay = ""
            gShuffleDisplay = ""
            gRepeatDisplay = ""
            UpdatePlayerStatus()
        Catch ex As Exception
            util.hs.WriteLog("iTunes", "Error, unable to access iTunes controls: " + ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Finds or rebuilds the plugin's device set. Existing devices are recognised by their
    ''' interface name. If their count matches the expected set they are kept; any other count
    ''' deletes them all and creates a fresh set under a newly allocated base code.
    ''' </summary>
    Public Sub CreateDevices()
        Dim Count As Integer
        Dim I As Integer
        Dim dv As Object
        Dim vList As System.Text.StringBuilder
        Dim Code As String = ""
        vList = New System.Text.StringBuilder

        Try

            Dim OurDevices As Integer = util.hs.DeviceCount

            ' get the base code for our devices
            ' find our device base code
            Dim dE As Object
            dE = util.hs.GetDeviceEnumerator

            ' Walks every host device. gBaseCode ends up as the house code of the last matching
            ' device enumerated, which is the same for all of them when they belong to one set.
            Do While Not dE.Finished
                dv = dE.GetNext
                If Not (dv Is Nothing) Then

                    If dv.interface = "iTunes" Then
                        util.gBaseCode = dv.hc
                        Count = Count + 1
                    End If

                End If
            Loop

            ' if we have our devices then exit since we are done
            If (util.bExtendedStatus = False And Count = 5) Or (util.bExtendedStatus And Count = 6) Then
                dv = util.GetOurDevice(util.gBaseCode, "2")
                If Not (dv Is Nothing) Then
                    ' Builds 21 entries for I = 0, 5, ..., 100: "No Volume" = 200, "5%" = 205
                    ' through "95%" = 295, and "Max Volume" = 300. Name and value are joined by
                    ' Chr(2), and entries by Chr(1), with none after the last entry. The 200
                    ' offset is what SetIOEx subtracts and UpdatePlayerStatus adds.
                    For I = 0 To 100 Step 5
                        If I = 0 Then
                            vList.Append("No Volume" & Chr(2) & (200) & Chr(1))
                        ElseIf I = 100 Then
                            vList.Append("Max Volume" & Chr(2) & (300))
                        Else
                            vList.Append((I) & "%" & Chr(2) & (200 + I).ToString & Chr(1))
                        End If
                    Next I

                    util.hs.DeviceValuesAdd(dv.hc & dv.dc, vList.ToString, True)
                End If
                ' The volume list is re-added every start-up; nothing else about a kept set is
                ' touched.
                Exit Sub ' Dont need to do anything else now, so exit.
            End If

            ' Removes a partial or outdated set before the new one is created.
            util.hs.DeleteIODevices("iTunes")

            Try
                ' Code is held as text. The comparison with -1 and Chr(Code) both convert it to a
                ' number, and -1 means no code is free.
                Code = callback.GetNextFreeIOCode
            Catch ex As Exception
            End Try
            If Code = -1 Then
                util.hs.WriteLog("iTunes", "ERROR, sorry, all device codes used")
                Exit Sub
            End If
            ' The numeric code becomes the base letter, for example 68 gives "D", so the devices
            ' become D1 to D6.
            util.gBaseCode = Chr(Code)

            ' Device codes: 1 is status with transport buttons, 3 shows album/track text, 2 is
            ' volume and mute, 4 is repeat, 5 is shuffle and 6 is extended info.
            ' UpdatePlayerStatus and ShutDownPlayerStatus address the devices by these codes.
            Try
                ' Add the devices we need for our interface
                dv = util.InitDevice("Status", "1", 16)
                ' change Status value to "Stopped" to clear the UI control
                util.hs.SetDeviceString((util.gBaseCode & "1"), "Stopped")

                ' add control buttons to the status device - when it is a control status is not used any other way anyhow, 
                util.hs.DeviceButtonAdd(util.gBaseCode & "1", "iTunes", "Play")
                ' Button labels are the names that come back through ButtonPress, so each label
                ' here must match one of its Case strings to do more than refresh.
                util.hs.DeviceButtonAdd(util.gBaseCode & "1", "iTunes", "Pause")
                util.hs.DeviceButtonAdd(util.gBaseCode & "1", "iTunes", "Resume")
                util.hs.DeviceButtonAdd(util.gBaseCode & "1", "iTunes", "Stop")
                util.hs.DeviceButtonAdd(util.gBaseCode & "1", "iTunes", "Previous")
                util.hs.DeviceButtonAdd(util.gBaseCode & "1", "iTunes", "Next")

                ' add the track name device (formerly album name, but shows track name)
                dv = util.InitDevice("Album", "3", 16)
                dv = util.InitDevice("Volume", "2", 16)
                util.hs.DeviceButtonAdd(util.gBaseCode & "2", "iTunes", "Mute")
                util.hs.DeviceButtonAdd(util.gBaseCode & "2", "iTunes", "UnMute")
                util.hs.DeviceButtonAdd(util.gBaseCode & "2", "iTunes", "Volume +")
                util.hs.DeviceButtonAdd(util.gBaseCode & "2", "iTunes", "Volume -")

                ' vList is still empty at this point, because the keep-existing branch exits
                ' before it is reached; device 2 gets the same 21-entry list.
                If Not (dv Is Nothing) Then
                    For I = 0 To 100 Step 5
                        If I = 0 Then
                            vList.Append("No Volume" & Chr(2) & (200) & Chr(1))
                        ElseIf I = 100 Then
                            vList.Append("Max Volume" & Chr(2) & (300))
                        Else
                            vList.Append((I) & "%" & Chr(2) & (200 + I).ToString & Chr(1))
                        End If
                    Next I

                    util.hs.DeviceValuesAdd(dv.hc & dv.dc, vList.ToString, True)
                End If


                dv = util.InitDevice("Repeat", "4", 16)
                util.hs.DeviceButtonAdd(util.gBaseCode & "4", "iTunes", "Repeat Off")
                util.hs.DeviceButtonAdd(util.gBaseCode & "4", "iTunes", "Repeat One")
                util.hs.DeviceButtonAdd(util.gBaseCode & "4", "iTunes", "Repeat All")


                dv = util.InitDevice("Shuffle", "5", 16)
                util.hs.DeviceButtonAdd(util.gBaseCode & "5", "iTunes", "Shuffle")
                util.hs.DeviceButtonAdd(util.gBaseCode & "5", "iTunes", "Order")
                util.hs.DeviceButtonAdd(util.gBaseCode & "5", "iTunes", "Sort")

                ' Device 6 is created only when extended status is on. The writers of device 6
                ' check for Nothing before using it.
                If util.bExtendedStatus Then
                    ' show extended track info status
                    dv = util.InitDevice("Extended Status", "6", 16)
                    util.hs.DeviceButtonAdd(util.gBaseCode & "6", "iTunes", "Raise Rating")
                    util.hs.DeviceButtonAdd(util.gBaseCode & "6", "iTunes", "Lower Rating")

                End If


            Catch ex As Exception
                util.hs.WriteLog("iTunes", "Error creating devices: " & ex.Message)
            End Try

            util.hs.WriteLog("iTunes", "Devices created.")

        Catch ex As Exception
            util.hs.WriteLog("iTunes", "Error createing devices-2: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Percent-encodes every character whose code falls outside 47–58, 65–90 and 97–122, writing %
    ''' followed by Hex of the code. For example, "a b" gives "a%20b", while "/" (47) and ":" (58)
    ''' pass through unchanged. The input is trimmed first, and on an error the part built so far is
    ''' returned.
    ''' </summary>
    Private Function URLEncode(ByRef strData As String) As String
        Dim I As Integer
        Dim sHexValue As Integer
        Dim sInChar As String
        Dim sOutStr As String
        Dim sConv As String

        sConv = ""
        sInChar = ""
        sOutStr = ""

        Try
            sConv = Trim(strData)
            '***** For loop through entire length of characters in string...
            For I = 1 To Len(sConv)

                sInChar = Mid(sConv, I, 1)
                sHexValue = Asc(sInChar)
                '***** Start substitution here...  check hex value ...
                If (sHexValue >= 47 And sHexValue <= 58) Or (sHexValue >= 97 And sHexValue <= 122) Or (sHexValue >= 65 And sHexValue <= 90) Then

                    '***** Bypass Range for hex values [0-9], [A-Z], and [a-z]...
                    sOutStr = sOutStr + sInChar
                Else

                    '***** All values not within the above hex ranges are converted to %HexHEX.
                    sOutStr = sOutStr + "%" + Hex(sHexValue)

                End If

            Next I '***** Continue For loop encoding full length of string...

            Return sOutStr

        Catch ex As Exception

            util.hs.WriteLog("iTunes", "Error in URLEncode: " & ex.Message)

            Return sOutStr

        End Try
    End Function

    ' -- if album changes, display the matching album cover if one exists
    ' checking order
    ' in plugin html\iTunes\images\ the first of:  cover.jpg, cover.png, cover.bmp
    ' that exists
    Private Function CheckCover() As String
        Dim sPath As String
        Try

            sPath = Nothing

            If sPath <> "" Then
                If System.IO.File.Exists(sPath) Then

                    sPath = Replace(sPath.Trim.ToLower, CStr(util.hs.GetAppPath).Trim.ToLower & "\html", "")

                Else

                    If System.IO.File.Exists(util.hs.GetAppPath & "\html\iTunes\images\cover.jpg") Then
                        sPath = "/iTunes/images/cover.jpg"
                    ElseIf System.IO.File.Exists(util.hs.GetAppPath & "\html\iTunes\images\cover.png") Then
                        sPath = "/iTunes/images/cover.png"
                    ElseIf System.IO.File.Exists(util.hs.GetAppPath & "\html\iTunes\images\cover.bmp") Then
                        sPath = "/iTunes/images/cover.bmp"
                    Else ' no image exists
                        sPath = ""
                    End If
                End If
            Else
                sPath = ""
            End If

        Catch ex As Exception
            util.hs.WriteLog("iTunes", "Error in CheckCover: " & ex.Message)
            Return ""
        End Try
        Return sPath
    End Function


    ''' <summary>
    ''' Returns "" for Nothing; otherwise the text is HTML-encoded and bolded. For example, "Rock
    ''' &amp; Roll" gives "&lt;b&gt;Rock &amp;amp; Roll&lt;/b&gt;", so library names cannot break
    ''' the device HTML.
    ''' </summary>
    Private Function WB(ByVal sIn As String) As String
        If sIn Is Nothing Then Return ""
        Return "<b>" & System.Net.WebUtility.HtmlEncode(sIn) & "</b>"
    End Function
    ''' <summary>
    ''' Renders player state into the device strings, writing each device only when its text differs
    ''' from the cached copy, so a 3-second poll does not flood the host with identical updates.
    ''' Playing, paused, forwarding and rewinding fill status, album and, with extended status on,
    ''' device 6. Stopped writes fixed texts. The mute, shuffle and repeat devices are refreshed in
    ''' every state.
    ''' </summary>
    Private Sub UpdatePlayerStatus()
        Dim dv As Object
        Dim sStatus As String = ""
        Dim sPath As String = ""
        ' Spacer image placed at the start of most lines; the stopped branch also uses it alone as
        ' the album text.
        Dim sBlank As String = "<img border=" & Chr(34) & "0" & Chr(34) & " src=" & Chr(34) & "/iTunes/images/blank.gif" & Chr(34) & ">"
        Dim sStar As String = "<img border=" & Chr(34) & "0" & Chr(34) & " src=" & Chr(34) & "/iTunes/images/star.gif" & Chr(34) & ">"
        Dim rtime As Date
        Dim sMute As String = ""

        Try

            Select Case MusicApi.PlayerState
                Case player_state_values.playing, player_state_values.paused, player_state_values.forwarding, player_state_values.rewinding

                    ' A non-empty stream title takes this branch: the album device is refreshed,
                    ' and the status line uses track and artist. With an empty stream title, the
                    ' else branch builds the line from the stream title and leaves the album
                    ' device as it was.
                    If MusicApi.CurrentStreamTitle <> "" Then 'status page show different info when stream is active
                        ' An empty result selects the spacer-plus-name layout below; a path
                        ' selects a table with a 75x75 image beside the album name.
                        sPath = CheckCover()
                        If sPath <> "" Then

                            sStatus = "<table><tr>" & _
                                "<td><img align=" & Chr(34) & "absmiddle" & Chr(34) & " width=" & Chr(34) & "75" & Chr(34) & " height=" & Chr(34) & "75" & Chr(34) & " border=" & Chr(34) & "0" & Chr(34) & " src=" & Chr(34) & _
                                sPath & Chr(34) & ">" & "</td>" & "<td>" & _
                                WB(MusicApi.CurrentAlbum) & "</td></tr></table>"
                        Else
                            sStatus = sBlank + WB(MusicApi.CurrentAlbum)

                        End If


                        ' The album cache is compared before writing, so an unchanged album costs
                        ' no host call.
                        If sStatus <> gLastAlbumDisplay Then
                            gLastAlbumDisplay = sStatus

                            dv = util.GetOurDevice(util.gBaseCode, "3")
                            util.hs.SetDeviceString((dv.hc & dv.dc), sStatus, True)
                            util.hs.SetDeviceLastChange((dv.hc & dv.dc), Now)

                        End If
                        Select Case MusicApi.PlayerState
                            Case player_state_values.forwarding
                                sStatus = sBlank + "Fast Forwarding " + WB(MusicApi.CurrentTrack) + "<br>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;By " + WB(MusicApi.CurrentArtist)
                            Case player_state_values.paused
                                ' In the paused line the artist is encoded but not wrapped in
                                ' bold, unlike the other states.
                                sStatus = sBlank + "Paused on " + WB(MusicApi.CurrentTrack) + "<br>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;By " + System.Net.WebUtility.HtmlEncode(MusicApi.CurrentArtist)
                            Case player_state_values.playing
                                sStatus = sBlank + "Playing " + WB(MusicApi.CurrentTrack) + "<br>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;By " + WB(MusicApi.CurrentArtist)
                            Case player_state_values.rewinding
                                sStatus = sBlank + "Rewinding " + WB(MusicApi.CurrentTrack) + "<br>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;By " + WB(MusicApi.CurrentArtist)
                            Case player_state_values.stopped

                        End Select
                    Else 'stream not active
                        Select Case MusicApi.PlayerState
                            Case player_state_values.forwarding
                                sStatus = sBlank + "Fast Forwarding " + WB(MusicApi.CurrentStreamTitle)
                            Case player_state_values.rewinding
                                sStatus = sBlank + "Rewinding " + WB(MusicApi.CurrentStreamTitle)
                            Case player_state_values.paused
                                sStatus = sBlank + "Paused on " + WB(MusicApi.CurrentStreamTitle) + "<br>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;By " + System.Net.WebUtility.HtmlEncode(MusicApi.CurrentArtist)
                            Case player_state_values.playing
                                sStatus = sBlank + "Playing " + WB(MusicApi.CurrentStreamTitle) + "<br>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;By " + WB(MusicApi.CurrentArtist)

                        End Select
                    End If
                    ' When the status text changes, device 3's change time is stamped too, even
                    ' though its text was not rewritten, so both devices show the same moment.
                    If sStatus <> gLastStatusDisplay Then
                        gLastStatusDisplay = sStatus
                        dv = util.GetOurDevice(util.gBaseCode, "1")
                        If Not (dv Is Nothing) Then
                            util.hs.SetDeviceString((dv.hc & dv.dc), sStatus, True)
                            util.hs.SetDeviceLastChange((dv.hc & dv.dc), Now)

                        End If

                        dv = util.GetOurDevice(util.gBaseCode, "3")
                        util.hs.SetDeviceLastChange((dv.hc & dv.dc), Now)

                    End If


                    ' Rebuilt from scratch on each refresh as lines joined with <br>. A separator
                    ' is added only when text already exists, so missing fields leave no blank
                    ' lines.
                    If util.bExtendedStatus Then ' show extended info area
                        Dim PCount As Integer
                        Dim tduration As String = ""

                        sStatus = ""
                        tduration = MusicApi.CTTime
                        If tduration <> "" Then

                            sStatus = sStatus + sBlank + "Track duration is " + tduration.Trim
                        End If
                        PCount = MusicApi.CTPlayedCount
                        tduration = ""
                        ' Played-count wording. A count of 1 with a date gives "It was played once
                        ' on <date>". A count of 3 with no date gives "It has been played 3
                        ' times." CTPlayedDate counts as absent when it equals Nothing, which for
                        ' a Date is its default value.
                        If PCount > 0 Then
                            rtime = MusicApi.CTPlayedDate
                            If rtime <> Nothing Then
                                tduration = rtime.ToString
                            End If

                            If PCount = 1 Then
                                If tduration = "" Then
                                    tduration = "It has been played once."
                                Else
                                    tduration = "It was played once on " + tduration

                                End If
                            Else
                                If tduration = "" Then
                                    tduration = "It has been played " + PCount.ToString + " times."
                                Else
                                    tduration = "It has been played " + PCount.ToString + " times, last time was " + tduration
                                End If
                            End If
                            If Len(sStatus) > 0 Then
                                sStatus = sStatus + "<br>"
                            End If
                            sStatus = sStatus + tduration
                            tduration = ""
                        End If

                        tduration = System.Net.WebUtility.HtmlEncode(MusicApi.CTKind)

                        If tduration <> "" Then
                            If Len(sStatus) > 0 Then
                                sStatus = sStatus + "<br>"
                            End If
                            ' A trailing comma in the format divides by 1000, so a CTSize of
                            ' 4,500,000 shows "4,500 Kbytes". Sizes below 1 leave the size out and
                            ' show only the type.
                            PCount = MusicApi.CTSize
                            If PCount < 1 Then
                                sStatus = sStatus + "The file is type: " + tduration

                            Else
                                sStatus = sStatus + "The file is type: " + tduration + " and is " + Format(PCount, "###,##0,") + " Kbytes."

                            End If

                            tduration = ""
                        End If


                        PCount = MusicApi.CTYear
                        If PCount > 0 Then
                            If Len(sStatus) > 0 Then
                                sStatus = sStatus + "<br>"
                            End If
                            sStatus = sStatus + "The track is from the year " + PCount.ToString

                        End If

                        Dim qcScore As Integer
                        ' The sum only tests whether any of the three values is set. Each value is
                        ' then shown only if positive, and the parts are joined with ", ".
                        qcScore = MusicApi.CTSampleRate + MusicApi.CTBitRate + MusicApi.CTBPM
                        If qcScore > 0 Then
                            If (Len(sStatus) > 0) Then
                                sStatus = sStatus + "<br>"
                            End If
                            PCount = MusicApi.CTSampleRate
                            tduration = ""

                            If PCount > 0 Then
                                ' The trailing comma scales by 1000 here as well, so a sample rate
                                ' of 44100 reads "44KHz"; the bitrate is shown unscaled, for
                                ' example "256Kbps".
                                tduration = "The sample rate is " + Format(PCount, "#,##0,") + "KHz"
                            End If

                            PCount = MusicApi.CTBitRate
                            If PCount > 0 Then
                                If tduration <> "" Then
                                    tduration = tduration + ", "
                                End If
                                tduration = tduration + "The bitrate is " + Format(PCount, "#,##0") + "Kbps"
                            End If
                            PCount = MusicApi.CTBPM
                            If PCount > 0 Then
                                If tduration <> "" Then
                                    tduration = tduration + ", "
                                End If
                                tduration = tduration + "The tempo is " + PCount.ToString + " BPM"
                            End If
                            sStatus = sStatus + tduration
                            tduration = ""
                        End If

                        tduration = System.Net.WebUtility.HtmlEncode(MusicApi.CTEQ)
                        If tduration <> "" Then
                            If Len(sStatus) > 0 Then
                                sStatus = sStatus + "<br>"
                            End If
                            sStatus = sStatus + "It uses equalizer setting: " + tduration
                            tduration = ""
                        End If

                        ' rating
                        PCount = MusicApi.CTRating
                        ' The separator is added before the rating test, so when the rating is 0
                        ' the block ends with "<br>" and no rating text.
                        If Len(sStatus) > 0 Then
                            sStatus = sStatus + "<br>"
                        End If

                        ' A negative CTRating means unrated. A positive rating is divided by 20
                        ' and rounded, with one star per unit. For example, 60 gives 3 stars,
                        ' while 50 gives 2.5, which Math.Round rounds to the even 2.
                        If PCount < 0 Then

                            sStatus = sStatus + "You have not rated this track."

                        ElseIf PCount > 0 Then
                            PCount = Math.Round(PCount / 20, 0)
                            sStatus = sStatus + "You have rated this: "
                            For iCount As Integer = 1 To PCount

                                sStatus = sStatus + sStar
                            Next
                        End If


                        ' Written only when changed. The Nothing check covers sets created without
                        ' device 6.
                        If sStatus <> gLastExtendedDisplay Then
                            gLastExtendedDisplay = sStatus
                            dv = util.GetOurDevice(util.gBaseCode, "6")
                            If Not (dv Is Nothing) Then
                                util.hs.SetDeviceString((dv.hc & dv.dc), sStatus, True)
                                util.hs.SetDeviceLastChange((dv.hc & dv.dc), Now)

                            End If
                        End If

                    End If

                ' Three fixed texts, each behind its own cache, so repeated ticks while stopped
                ' write nothing. Device 6 receives "Player is Stopped" whenever it exists,
                ' whatever the extended setting.
                Case player_state_values.stopped

                    sStatus = "Stopped"
                    If sStatus <> gLastStatusDisplay Then
                        gLastStatusDisplay = sStatus
                        dv = util.GetOurDevice(util.gBaseCode, "1")
                        If Not (dv Is Nothing) Then
                            util.hs.SetDeviceString((dv.hc & dv.dc), sStatus, True)
                            util.hs.SetDeviceLastChange((dv.hc & dv.dc), Now)

                        End If

                    End If
                    sStatus = sBlank
                    If sStatus <> gLastAlbumDisplay Then
                        gLastAlbumDisplay = sStatus
                        dv = util.GetOurDevice(util.gBaseCode, "3")
                        util.hs.SetDeviceString((dv.hc & dv.dc), sStatus, True)
                        util.hs.SetDeviceLastChange((dv.hc & dv.dc), Now)

                    End If
                    sStatus = sBlank + "Player is Stopped"
                    If sStatus <> gLastExtendedDisplay Then
                        gLastExtendedDisplay = sStatus
                        dv = util.GetOurDevice(util.gBaseCode, "6")
                        If Not (dv Is Nothing) Then
                            util.hs.SetDeviceString((dv.hc & dv.dc), sStatus, True)
                            util.hs.SetDeviceLastChange((dv.hc & dv.dc), Now)

                        End If
                    End If

            End Select

            If MusicApi.PlayerMute Then
                sMute = "Muted"

            Else
                sMute = "Not Muted"

            End If

            ' The mute text is the cache key for device 2. The volume value is re-synced only when
            ' that text changes or ButtonPress clears gMutedDisplay, so a volume change made
            ' elsewhere with mute unchanged is not shown until then.
            If sMute <> gMutedDisplay Then
                dv = util.GetOurDevice(util.gBaseCode, "2")
                If Not (dv Is Nothing) Then
                    Dim nVal As Integer, ival As Integer
                    ival = MusicApi.Volume
                    ' round to 5% blocks for the volume control
                    ival = Math.Round(ival / 5, 0) * 5
                    nVal = 200 + ival

                    Dim iVal48 As Int32
                    iVal48 = util.hs.DeviceValue(dv.hc & dv.dc)

                    ' The device value is set only when it differs, avoiding a needless host
                    ' update; the mute text and change time are written in either case.
                    If (nVal <> iVal48) Then
                        util.hs.SetDeviceValue((dv.hc & dv.dc), nVal)
                    End If
                    util.hs.SetDeviceString((dv.hc & dv.dc), sMute, True)
                    util.hs.SetDeviceLastChange((dv.hc & dv.dc), Now)
                    gMutedDisplay = sMute
                End If
            End If


            If MusicApi.Shuffle = 1 Then
                sMute = "Shuffled"
            ElseIf MusicApi.Shuffle = 2 Then
                sMute = "Ordered"
            End If
            ' As with the other devices, the host is written only when the text differs from
            ' gShuffleDisplay.
            If gShuffleDisplay <> sMute Then
                dv = util.GetOurDevice(util.gBaseCode, "5")
                If Not (dv Is Nothing) Then

                    util.hs.SetDeviceString((dv.hc & dv.dc), sMute, True)
                    util.hs.SetDeviceLastChange((dv.hc & dv.dc), Now)

                    gShuffleDisplay = sMute
                End If
            End If

            ' Maps the three repeat modes to the same labels the repeat buttons and TriggerUI use.
            Select Case MusicApi.Repeat
                Case repeat_modes.repeat_all
                    sMute = "Repeat All"
                Case repeat_modes.repeat_off
                    sMute = "Repeat Off"
                Case repeat_modes.repeat_one
                    sMute = "Repeat One"
            End Select

            If gRepeatDisplay <> sMute Then
                dv = util.GetOurDevice(util.gBaseCode, "4")
                If Not (dv Is Nothing) Then
                    util.hs.SetDeviceString((dv.hc & dv.dc), sMute, True)
                    util.hs.SetDeviceLastChange((dv.hc & dv.dc), Now)
                    gRepeatDisplay = sMute
                End If
            End If

        Catch ex As Exception
            ' Errors are logged only while the instance is enabled, so shutdown races stay quiet.
            ' Messages about the application being busy are dropped too, because the next tick
            ' retries anyway.
            If (util.gIOEnabled = True) AndAlso Not (ex.Message.Contains("that the application is busy.")) Then
                util.hs.WriteLog("iTunes", "Error updating status (" + Err.Number.ToString + "): " + ex.Message + "||" + ex.GetBaseException.Message)
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Overwrites each device with a fixed shutdown text so the host shows the plugin as down.
    ''' sBlank is "" here, unlike the spacer image used in UpdatePlayerStatus. Any error is
    ''' swallowed so that ShutdownIO always continues.
    ''' </summary>
    Private Sub ShutDownPlayerStatus()
        Dim sBlank As String = ""
        Dim dv As Object
        Dim sStatus As String

        Try
            sStatus = sBlank + "Playing " + WB("System Shutdown") + "<br>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;By " + WB("HomeSeer Technologies, LLC")
            dv = util.GetOurDevice(util.gBaseCode, "1") ' status
            If Not (dv Is Nothing) Then
                util.hs.SetDeviceString((dv.hc & dv.dc), sStatus, True)
            End If

            sStatus = sBlank + ""
            dv = util.GetOurDevice(util.gBaseCode, "3") 'album
            util.hs.SetDeviceString((dv.hc & dv.dc), sStatus, True)

            sStatus = sBlank + "Temporarily Muted"
            dv = util.GetOurDevice(util.gBaseCode, "2") 'volume
            If Not (dv Is Nothing) Then
                util.hs.SetDeviceString((dv.hc & dv.dc), sStatus, True)

            End If

            sStatus = sBlank + ""
            dv = util.GetOurDevice(util.gBaseCode, "5") 'shuffle
            If Not (dv Is Nothing) Then
                util.hs.SetDeviceString((dv.hc & dv.dc), sStatus, True)

            End If

            sStatus = sBlank + "Disabled"
            dv = util.GetOurDevice(util.gBaseCode, "4") 'repeat
            If Not (dv Is Nothing) Then
                util.hs.SetDeviceString((dv.hc & dv.dc), sStatus, True)

            End If

            sStatus = sBlank + "Plug-In Shutdown-Restart"
            ' Only device 6 gets a new change time here; the others keep the time of their last
            ' real update.
            dv = util.GetOurDevice(util.gBaseCode, "6") 'rating
            If Not (dv Is Nothing) Then
                util.hs.SetDeviceString((dv.hc & dv.dc), sStatus, True)
                util.hs.SetDeviceLastChange((dv.hc & dv.dc), Now)
            End If

        Catch ex As Exception

        End Try

    End Sub

#Region "ActionsTriggersConditions"

    Public Function SupportsActionUI() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Only labels which selection narrows the lists. The ranking comes from the order of the If
    ''' tests in ActionUI, not from these numbers.
    ''' </summary>
    Private Enum ActionUI_Priority As Integer
        playlist = 1
        genre = 2
        album = 3
        artist = 4
    End Enum


    ''' <summary>
    ''' Builds the action editor description: rows are separated by Chr(13) and fields by tab. Rows
    ''' that offer choices put "No Action" first, followed by the items, which are also tab-joined
    ''' (Chr(9) is vbTab). When a saved action string is given, the album and track lists are
    ''' narrowed to the chosen artist, album, genre or playlist.
    ''' </summary>
    Public Function ActionUI(ByVal action_str As String) As String
        Dim arr() As String
        Dim artists As String = ""
        Dim album As String = ""
        Dim tracks As String = ""
        Dim playlist As String = ""
        Dim genre As String = ""
        Dim allTracks() As String

        Dim entry As DictionaryEntry
        Dim count As Integer
        Dim gSel As String = ""

        Dim aP As ActionUI_Priority
        Dim selectedArtist As String
        Dim selectedAlbum As String
        Dim selectedTrack As String
        Dim g_ui As String

        selectedArtist = ""
        selectedAlbum = ""
        selectedTrack = ""
        aP = 0

        g_ui = ""
        gSel = "0"

        ' A Nothing argument is treated as "" so the string comparisons below do not fail.
        If action_str Is Nothing Then action_str = ""

        Try

            ' Library lists are read from the API's collections. Entries containing "*Refresh" are
            ' left out so they never appear as choices.
            For Each entry In MusicApi.AllArtists

                selectedArtist = entry.Value
                If InStr(selectedArtist, "*Refresh") = 0 Then
                    If artists = "" Then
                        artists = selectedArtist
                    Else
                        artists = artists + Chr(9) + selectedArtist
                    End If
                End If
            Next
            ' Row layout: an empty first field, an empty field, the number 1, the selection field,
            ' the label, then "No Action" and the choices. The same shape is used for album, genre
            ' and playlist below.
            artists = "" & vbTab & vbTab & 1 & vbTab & gSel & vbTab & "Play Artist:" & vbTab & "No Action" & vbTab & artists

            For Each entry In MusicApi.AllAlbums

                selectedAlbum = entry.Value
                If InStr(selectedAlbum, "*Refresh") = 0 Then
                    If album = "" Then
                        album = selectedAlbum
                    Else
                        album = album + Chr(9) + selectedAlbum
                    End If
                End If
            Next
            album = "" & vbTab & vbTab & 1 & vbTab & gSel & vbTab & "Play Album:" & vbTab & "No Action" & vbTab & album

            For Each entry In MusicApi.AllGenres
                selectedArtist = entry.Value
                If InStr(selectedArtist, "*Refresh") = 0 Then
                    If genre = "" Then
                        genre = selectedArtist
                    Else
                        genre = genre + Chr(9) + selectedArtist
                    End If
                End If
            Next
            genre = "" & vbTab & vbTab & 1 & vbTab & gSel & vbTab & "Play Genre:" & vbTab & "No Action" & vbTab & genre


            For Each entry In MusicApi.AllPlaylists
                selectedArtist = entry.Value
                If InStr(selectedArtist, "*Refresh") = 0 Then
                    If playlist = "" Then
                        playlist = selectedArtist
                    Else
                        playlist = playlist + Chr(9) + selectedArtist
                    End If
                End If
            Next
            playlist = "" & vbTab & vbTab & 1 & vbTab & gSel & vbTab & "Play Playlist:" & vbTab & "No Action" & vbTab & playlist

            ' Before any selection, both track rows carry \V=False in the selection field and have
            ' no track list.
            tracks = "" & vbTab & vbTab & 1 & vbTab & gSel & "\V=False" & vbTab & "Play Track:" & vbTab & "No Action"

            selectedTrack = "" & vbTab & vbTab & 2 & vbTab & gSel & "\V=False" & vbTab & "or Track Contains:" & vbTab & "No Action"


            If action_str <> "" Then
                arr = Split(action_str, Chr(2))
                ' At least 11 fields are needed, because the highest index read in this block is
                ' part.playlist (10). Shorter strings keep the full, unnarrowed lists.
                If UBound(arr) >= 10 Then

                    ' Later tests override earlier ones, so precedence runs playlist, then genre,
                    ' then album, then artist. For example, choosing both an artist and an album
                    ' narrows by album.
                    If util.Valid(arr(part.artist)) Then
                        aP = ActionUI_Priority.artist
                    End If
                    If util.Valid(arr(part.album)) Then
                        aP = ActionUI_Priority.album
                    End If
                    If util.Valid(arr(part.genre)) Then
                        aP = ActionUI_Priority.genre
                    End If
                    If util.Valid(arr(part.playlist)) Then
                        aP = ActionUI_Priority.playlist
                    End If

                    ' Cleared so that the album case queries tracks by album alone and tracks
                    ' collects only narrowed results.
                    selectedArtist = ""
                    selectedAlbum = ""
                    tracks = ""

                    Select Case aP
                        Case ActionUI_Priority.artist
                            ' tracks are just the ones from the selected artist
                            allTracks = MusicApi.LibGetAlbums(arr(part.artist), "")
                            album = ""
                            For count = 0 To UBound(allTracks)
                                If allTracks(count) IsNot Nothing AndAlso allTracks(count).Trim <> "" Then
                                    If album = "" Then
                                        album = allTracks(count)
                                    Else
                                        album = album + Chr(9) + allTracks(count)
                                    End If
                                End If

                            Next
                            album = "" & vbTab & vbTab & 1 & vbTab & gSel & vbTab & "Play Album:" & vbTab & "No Action" & vbTab & album

                            allTracks = MusicApi.LibGetTracks(arr(part.artist), "", "")

                            For count = 0 To UBound(allTracks)
                                If allTracks(count) IsNot Nothing AndAlso allTracks(count).Trim <> "" Then
                                    If tracks = "" Then
                                        tracks = allTracks(count)
                                    Else
                                        tracks = tracks + Chr(9) + allTracks(count)
                                    End If
                                End If

                            Next
                        Case ActionUI_Priority.album
                            ' tracks are just the ones from the selected album
                            allTracks = MusicApi.LibGetTracks(selectedArtist, arr(part.album), "")
                            For count = 0 To UBound(allTracks)
                                If allTracks(count) IsNot Nothing AndAlso allTracks(count).Trim <> "" Then
                                    If tracks = "" Then
                                        tracks = allTracks(count)
                                    Else
                                        tracks = tracks + Chr(9) + allTracks(count)
                                    End If
                                End If

                            Next
                            If util.Valid(arr(part.artist)) Then

                                allTracks = MusicApi.LibGetAlbums(arr(part.artist), "")
                                album = ""

                                For count = 0 To UBound(allTracks)
                                    If allTracks(count) IsNot Nothing AndAlso allTracks(count).Trim <> "" Then
                                        If album = "" Then
                                            album = allTracks(count)
                                        Else
                                            album = album + Chr(9) + allTracks(count)
                                        End If
                                    End If

                                Next
                                album = "" & vbTab & vbTab & 1 & vbTab & gSel & vbTab & "Play Album:" & vbTab & "No Action" & vbTab & album

                            End If

                        Case ActionUI_Priority.genre
                            If util.Valid(arr(part.artist)) Then
                                selectedArtist = arr(part.artist)
                            End If
                            If util.Valid(arr(part.album)) Then
                                selectedAlbum = arr(part.album)
                            End If
                            ' Genre narrowing also applies any artist and album that were chosen,
                            ' so tracks must match all of them.
                            allTracks = MusicApi.LibGetTracks(selectedArtist, selectedAlbum, arr(part.genre))

                            For count = 0 To UBound(allTracks)
                                If allTracks(count) IsNot Nothing AndAlso allTracks(count).Trim <> "" Then
                                    If tracks = "" Then
                                        tracks = allTracks(count)
                                    Else
                                        tracks = tracks + Chr(9) + allTracks(count)
                                    End If
                                End If

                            Next

                            If util.Valid(arr(part.artist)) Then

                                allTracks = MusicApi.LibGetAlbums(arr(part.artist), "")
                                album = ""
                                For count = 0 To UBound(allTracks)
                                    If allTracks(count) IsNot Nothing AndAlso allTracks(count).Trim <> "" Then
                                        If album = "" Then
                                            album = allTracks(count)
                                        Else
                                            album = album + Chr(9) + allTracks(count)
                                        End If
                                    End If

                                Next
                                album = "" & vbTab & vbTab & 1 & vbTab & gSel & vbTab & "Play Album:" & vbTab & "No Action" & vbTab & album

                            End If

                        Case ActionUI_Priority.playlist
                            ' LibGetPlaylistTracks may return Nothing. tracks then stays empty,
                            ' and both track rows fall back to the \V=False form below.
                            allTracks = MusicApi.LibGetPlaylistTracks(arr(part.playlist))
                            If Not (allTracks Is Nothing) Then
                                For count = 0 To UBound(allTracks)
                                    If allTracks(count) IsNot Nothing AndAlso allTracks(count).Trim <> "" Then
                                        If tracks = "" Then
                                            tracks = allTracks(count)
                                        Else
                                            tracks = tracks + Chr(9) + allTracks(count)
                                        End If
                                    End If

                                Next
                            End If

                    End Select

                    ' With no narrowed tracks, both track rows return to the \V=False form.
                    ' Otherwise the track row gets the list, and the contains row gets \W=20 and
                    ' no choices.
                    If tracks = "" Then
                        tracks = "" & vbTab & vbTab & 1 & vbTab & gSel & "\V=False" & vbTab & "Play Track:" & vbTab & "No Action"
                        selectedTrack = "" & vbTab & vbTab & 2 & vbTab & gSel & "\V=False" & vbTab & "or Track Contains:" & vbTab & "No Action"
                    Else
                        tracks = "" & vbTab & vbTab & 1 & vbTab & gSel & vbTab & "Play Track:" & vbTab & "No Action" & vbTab & tracks

                        selectedTrack = "" & vbTab & vbTab & 2 & vbTab & gSel & "\W=20" & vbTab & "or Track Contains:" & vbTab


                    End If
                End If
            End If

            ' The fixed rows are appended in the order the part enum numbers the fields: player
            ' action, volume, shuffle, repeat and URL. Then come an instruction row and the
            ' library rows, genre, artist, album and playlist, followed by track and
            ' track-contains.
            gSel = "0\N=True"
            g_ui = "iTunes Actions" & vbTab & 1 & vbTab & gSel & vbTab & "Player Actions:" & vbTab & "No Action" & vbTab & "Pause if Playing" & vbTab & _
            "Resume if Paused" & vbTab & "Stop Playing" & vbTab & "Next Track" & vbTab & "Previous Track" & vbTab & "Play All Tracks" & Chr(13)

            gSel = "0\N=True"
            g_ui = g_ui & vbTab & vbTab & 2 & vbTab & gSel & "\W=2" & vbTab & "Set Volume (0-100):" & vbTab & Chr(13)

            g_ui = g_ui & vbTab & vbTab & 1 & vbTab & gSel & vbTab & "Set Shuffle:" & vbTab & "No Action" & vbTab & "Shuffled" & vbTab & "Ordered" & Chr(13)

            gSel = "0"
            g_ui = g_ui & vbTab & vbTab & 1 & vbTab & gSel & vbTab & "Set Repeat:" & vbTab & "No Action" & vbTab & "Repeat Off" & vbTab & "Repeat One" & vbTab & "Repeat All" & Chr(13)
            gSel = "0"
            g_ui = g_ui & vbTab & vbTab & 2 & vbTab & gSel & "\W=150" & vbTab & "Play URL:" & vbTab & Chr(13)

            ' row 4
            gSel = "0"
            g_ui = g_ui & vbTab & vbTab & 5 & vbTab & gSel & vbTab & "<b>Select Artist, Album, Genre, or Playlist, then click Check Changes to update the list of tracks.</b>" & vbTab & Chr(13)

            ' Genre is placed before artist to keep this field order, even though artists are
            ' listed first when the text is built.
            g_ui = g_ui + genre & Chr(13)
            g_ui = g_ui + artists & Chr(13)
            g_ui = g_ui + album & Chr(13)
            g_ui = g_ui + playlist & Chr(13)
            g_ui = g_ui + tracks & Chr(13)
            g_ui = g_ui + selectedTrack
        Catch ex As Exception
            util.hs.WriteLog("iTunes", "Error building action (" & Erl().ToString & "): " & ex.Message)
        End Try
        Return g_ui
    End Function

    ''' <summary>
    ''' Runs a saved action. First the optional player command in field 2, then volume, shuffle and
    ''' repeat, and last at most one play request chosen by precedence. A string that contains
    ''' Chr(2) but has fewer than 12 fields is logged and rejected.
    ''' </summary>
    Public Sub TriggerAction(ByVal actionstr As String)
        Dim yn As String
        Dim value As Integer


        Try

            Dim arr() As String
            arr = Split(actionstr, Chr(2))

            ' A string with no Chr(2) passes this test but splits into one element, so reading
            ' arr(2) raises and the catch logs the error.
            If InStr(actionstr, Chr(2)) > 0 And UBound(arr) < 11 Then
                util.hs.WriteLog("iTunes Error", "Cannot run iTunes actions in this event - actions are invalid.")
                Exit Sub
            End If
            Select Case arr(2)

                Case "Enable Visualizations"
                    MusicApi.PlayerControl(player_control_values.player_enable_visuals)
                Case "Disable Visualizations"
                    MusicApi.PlayerControl(player_control_values.player_hide_video)
                Case "Pause if Playing"
                    ' Pauses only a player that is neither stopped nor paused, that is playing,
                    ' forwarding or rewinding.
                    If (MusicApi.PlayerState <> player_state_values.stopped) And (MusicApi.PlayerState <> player_state_values.paused) Then
                        ButtonPress("Pause")
                    End If

                Case "Resume if Paused"
                    ButtonPress("Resume")

                Case "Stop Playing"
                    ButtonPress("Stop")

                Case "Next Track"
                    ButtonPress("Next")

                Case "Previous Track"
                    ButtonPress("Previous")

                Case "Play All Tracks"
                    MusicApi.PlayMusicEx(player_selections.All_Tracks, "", "", "", "", "", False, False, "", "", "")

            End Select


            ' set the volume
            If (arr(part.volume_set) IsNot Nothing) Then
                If Len(arr(part.volume_set).Trim) > 0 Then
                    ' Val reads leading digits, so "50%" gives 50 and plain text gives 0. The
                    ' range is not checked here (ValidateActionUI does that when the user checks
                    ' changes), and an API error while setting the volume is ignored.
                    value = Val(arr(part.volume_set).Trim)
                    Try
                        MusicApi.Volume = value
                    Catch ex As Exception
                    End Try

                End If
            End If


            If (arr(part.shuffle_set) IsNot Nothing) Then
                If Len(arr(part.shuffle_set).Trim) > 0 Then
                    ' Compared after trimming and upper-casing, so case does not matter. "No
                    ' Action" and unknown text change nothing.
                    If arr(part.shuffle_set) <> "No Action" Then
                        yn = arr(part.shuffle_set).Trim.ToUpper
                        If yn = "SHUFFLED" Then
                            MusicApi.Shuffle = 1
                        ElseIf yn = "ORDERED" Then
                            MusicApi.Shuffle = 2
                        End If

                    End If
                End If
            End If

            If (arr(part.repeat_set) IsNot Nothing) Then
                If Len(arr(part.repeat_set).Trim) > 0 Then

                    If arr(part.repeat_set) <> "No Action" Then
                        yn = arr(part.repeat_set).Trim.ToUpper
                        If yn = "REPEAT OFF" Then
                            MusicApi.Repeat = repeat_modes.repeat_off
                        ElseIf yn = "REPEAT ONE" Then
                            MusicApi.Repeat = repeat_modes.repeat_one
                        ElseIf yn = "REPEAT ALL" Then
                            MusicApi.Repeat = repeat_modes.repeat_all
                        End If

                    End If
                End If
            End If

            ' A URL plays and the method returns at once. Otherwise a track or track-contains
            ' value is played within the first container found: playlist, then artist plus album,
            ' then artist, then album. With no container, nothing plays.
            If util.Valid(arr(part.play_url)) Then ' Play URL
                MusicApi.PlayMusic("", "", "", "", "", arr(6), "", "")
                Exit Sub
            ElseIf util.Valid(arr(part.track)) Or util.Valid(arr(part.trackmatch)) Then
                If util.Valid(arr(part.playlist)) Then
                    ' Track-contains wins over an exact track name and is passed with the 8th
                    ' argument True; exact names pass False.
                    If util.Valid(arr(part.trackmatch)) Then
                        MusicApi.PlayMusicEx(player_selections.Playlist_Track, arr(part.trackmatch), "", "", arr(part.playlist), "", False, True, "", "", "")
                    Else
                        MusicApi.PlayMusicEx(player_selections.Playlist_Track, arr(part.track), "", "", arr(part.playlist), "", False, False, "", "", "")
                    End If

                ElseIf util.Valid(arr(part.artist)) And util.Valid(arr(part.album)) Then
                    If util.Valid(arr(part.trackmatch)) Then
                        MusicApi.PlayMusicEx(player_selections.Artist_Album_Track, arr(part.trackmatch), arr(part.album), arr(part.artist), "", "", False, True, "", "", "")
                    Else
                        MusicApi.PlayMusicEx(player_selections.Artist_Album_Track, arr(part.track), arr(part.album), arr(part.artist), "", "", False, False, "", "", "")
                    End If

                ElseIf util.Valid(arr(part.artist)) Then
                    If util.Valid(arr(part.trackmatch)) Then
                        MusicApi.PlayMusicEx(player_selections.Artist_Track, arr(part.trackmatch), "", arr(part.artist), "", "", False, True, "", "", "")
                    Else
                        MusicApi.PlayMusicEx(player_selections.Artist_Track, arr(part.track), "", arr(part.artist), "", "", False, False, "", "", "")
                    End If

                ElseIf util.Valid(arr(part.album)) Then
                    If util.Valid(arr(part.trackmatch)) Then
                        MusicApi.PlayMusicEx(player_selections.Album_Track, arr(part.trackmatch), arr(part.album), "", "", "", False, True, "", "", "")
                    Else
                        MusicApi.PlayMusicEx(player_selections.Album_Track, arr(part.track), arr(part.album), "", "", "", False, False, "", "", "")
                    End If

                End If
            ElseIf util.Valid(arr(part.playlist)) Then
                MusicApi.PlayMusicEx(player_selections.Playlist, "", "", "", arr(part.playlist), "", False, False, "", "", "")
            ElseIf util.Valid(arr(part.album)) And util.Valid(arr(part.artist)) Then
                MusicApi.PlayMusicEx(player_selections.Artist_Album, "", arr(part.album), arr(part.artist), "", "", False, False, "", "", "")
            ElseIf util.Valid(arr(part.album)) Then
                MusicApi.PlayMusicEx(player_selections.Album, "", arr(part.album), "", "", "", False, False, "", "", "")
            ElseIf util.Valid(arr(part.artist)) Then
                MusicApi.PlayMusicEx(player_selections.Artist, "", "", arr(part.artist), "", "", False, False, "", "", "")
            ElseIf util.Valid(arr(part.genre)) Then

                MusicApi.PlayMusicEx(player_selections.Genre, "", "", "", "", arr(part.genre), False, False, "", "", "")
            End If

        Catch ex As Exception
            util.hs.WriteLog("iTunes", "Error executing action: " + ex.Message)
        End Try
        ' if you add more parts to the UI you will want to add more parts to the format processor.

    End Sub

    ''' <summary>
    ''' Builds the HTML summary of a saved action shown in the event list, with lines joined by
    ''' &lt;br&gt;. An out-of-range volume is shown flagged rather than rejected. On an error the
    ''' summary built so far is returned after logging.
    ''' </summary>
    Public Function ActionUIFormat(ByVal action As String) As String
        Dim IVal As Integer

        Try

            ActionUIFormat = ""
            Dim arr() As String

            arr = Split(action, Chr(2))

            ' Field 2 is shown unless it is empty or "No Action".
            If (arr(2) <> "") And (arr(2) <> "No Action") Then
                ActionUIFormat = "Player Action: " + arr(2)
            End If

            If (arr(part.volume_set) IsNot Nothing) Then

                If Len(arr(part.volume_set).Trim) > 0 Then
                    IVal = Val(arr(part.volume_set).Trim)
                    If ActionUIFormat <> "" Then ActionUIFormat = ActionUIFormat & "<br>"

                    If IVal >= 0 And IVal <= 100 Then
                        ActionUIFormat = ActionUIFormat + "Set volume to " + IVal.ToString
                    Else
                        ActionUIFormat = ActionUIFormat + "(Invalid Volume Setting: " + arr(part.volume_set) + ")"
                    End If

                End If
            End If

            If (arr(part.shuffle_set) IsNot Nothing) Then
                If Len(arr(part.shuffle_set).Trim) > 0 Then
                    If arr(4) <> "No Action" Then
                        If ActionUIFormat <> "" Then ActionUIFormat = ActionUIFormat & "<br>"
                        ActionUIFormat = ActionUIFormat + "Set shuffle to " + arr(part.shuffle_set)
                    End If
                End If
            End If
            If (arr(part.repeat_set) IsNot Nothing) Then
                If Len(arr(part.repeat_set).Trim) > 0 Then
                    If arr(part.repeat_set) <> "No Action" Then
                        If ActionUIFormat <> "" Then ActionUIFormat = ActionUIFormat & "<br>"
                        ActionUIFormat = ActionUIFormat + "Set repeat to " + arr(part.repeat_set)
                    End If
                End If
            End If

            ' The URL test is a plain non-empty check, unlike the util.Valid tests used for the
            ' library fields.
            If arr(part.play_url) <> "" Then 'First case: Play URL
                If ActionUIFormat <> "" Then ActionUIFormat = ActionUIFormat & "<br>"
                ActionUIFormat = ActionUIFormat + "Play URL: " + arr(part.play_url)
            ElseIf util.Valid(arr(part.track)) Or util.Valid(arr(part.trackmatch)) Then
                If ActionUIFormat <> "" Then ActionUIFormat = ActionUIFormat & "<br>"

                If util.Valid(arr(part.track)) Then
                    ActionUIFormat = ActionUIFormat & "Play Track " + arr(part.track)
                Else
                    ActionUIFormat = ActionUIFormat & "Play Tracks Containing " + arr(part.trackmatch)
                End If

                ' A track line names one container, preferring playlist, then album, then artist.
                ' For example, track "Intro" with album X and artist Y gives "Play Track
                ' Intro<br>from the album X".
                If (arr(part.playlist) <> "") And (arr(part.playlist) <> "No Action") Then
                    ActionUIFormat = ActionUIFormat + "<br>of playlist " + arr(part.playlist)
                ElseIf (arr(part.album) <> "") And (arr(part.album) <> "No Action") Then
                    ActionUIFormat = ActionUIFormat + "<br>from the album " + arr(part.album)
                ElseIf (arr(part.artist) <> "") And (arr(part.artist) <> "No Action") Then
                    ActionUIFormat = ActionUIFormat + "<br>by " + arr(part.artist)
                End If

            Else
                ' playing tracks based on playlist, genre, artists, album, etc...
                Dim indent As String = "Play "

                ' get all the selected items, if any have names then we must play these
                If util.Valid(arr(part.genre)) Then ' Genre Only

                    If ActionUIFormat <> "" Then ActionUIFormat = ActionUIFormat & "<br>"
                    ActionUIFormat = ActionUIFormat + "Play Genre " + arr(part.genre)
                    indent = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"
                End If
                If util.Valid(arr(part.artist)) Then
                    If ActionUIFormat <> "" Then ActionUIFormat = ActionUIFormat & "<br>"
                    ActionUIFormat = ActionUIFormat + indent + "Artist " + arr(part.artist)
                    indent = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"
                End If
                If util.Valid(arr(part.album)) Then
                    If ActionUIFormat <> "" Then ActionUIFormat = ActionUIFormat & "<br>"
                    ActionUIFormat = ActionUIFormat + indent + "Album " + arr(part.album)
                    indent = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"
                End If
                If util.Valid(arr(part.playlist)) Then
                    If ActionUIFormat <> "" Then ActionUIFormat = ActionUIFormat & "<br>"
                    ActionUIFormat = ActionUIFormat + indent + "Playlist " + arr(part.playlist)
                    indent = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"
                End If
            End If

        Catch ex As Exception
            util.hs.WriteLog("iTunes", "Error in ActionUIFormat: " + ex.Message)


        End Try
    End Function

    ''' <summary>
    ''' Returns "" to accept. Any other text is the message given back to reject the action. Nothing
    ''' or a string without Chr(2) is accepted unchecked.
    ''' </summary>
    Public Function ValidateActionUI(ByVal actionstr As String) As String
        Try

            If (actionstr Is Nothing) Then Return ""
            If Not actionstr.Contains(Chr(2)) Then Return ""

            ' Perform advanced error/event action checks here... 
            ' This function is only called when the user clicks on the 
            ' "Check Advanced Changes" before committing changes.

            Dim arr() As String = Split(actionstr, Chr(2))
            ' Fewer than 4 fields means there is no volume field to test. With 4 to 11 fields,
            ' reading part.track raises, and the catch accepts the string.
            If UBound(arr) < 3 Then Return ""

            ' Here is how you can perform a basic check to make sure
            ' you have acceptable volume values for device actions:
            Dim lVolume As Integer

            If (arr(part.volume_set) IsNot Nothing) Then
                If Len(arr(part.volume_set).Trim) > 0 Then
                    lVolume = Val(arr(part.volume_set).Trim)
                    ' Accepts the range 0 to 100 after Val, so "50%" passes as 50, the same value
                    ' TriggerAction will use.
                    If lVolume < 0 Or lVolume > 100 Then
                        Return "Invalid Volume Setting: " + arr(part.volume_set)
                    End If
                End If
            End If

            ' Rejects having both an exact track and track-contains set, because TriggerAction
            ' would use only the track-contains value.
            If util.Valid(arr(part.track)) And util.Valid(arr(part.trackmatch)) Then
                Return "You cannot specify a track and a track contains value.  Please choose only one."
            End If

            Return ""   'Return blank for whole string accepted
        Catch ex As Exception
            util.hs.WriteLog("iTunes", "Error in ValidateActionUI: " + ex.Message)

        End Try
        Return ""
    End Function


    Public Function SupportsTriggerUI() As Boolean
        Return True
    End Function

    Public Function TriggerUI(ByVal trig_str As String) As String
        Dim s As String
        Dim gSel As String = "0"
        ' One dropdown of trigger names. The chosen name comes back as field 2 of the trigger
        ' string, which TriggerUIFormat shows as it is.
        s = "iTunes Trigger" & vbTab & 1 & vbTab & gSel & vbTab & "Select iTunes Trigger:" & vbTab _
            & "Track Change" & vbTab _
            & "Player Stop" & vbTab _
            & "Playlist Change" & vbTab _
            & "Player Paused" & vbTab _
            & "Player Start Playing"

        Return s
    End Function
    Public Function TriggerUIFormat(ByVal trig As String) As String
        Try
            Dim arr() As String
            arr = Split(trig, Chr(2))
            ' Field 2 holds the trigger name, the same position DeviceTrigger fills; a shorter
            ' string raises, is logged, and returns "".
            TriggerUIFormat = arr(2)
        Catch ex As Exception
            util.hs.WriteLog("iTunes", "Error in TriggerUIFormat: " + ex.Message)
            Return ""
        End Try
    End Function

    Private Sub DeviceTrigger(ByVal trig_name As String)
        Dim success As Boolean
        Dim Trig As String

        Try

            ' Builds the trigger string as plugin name, "iTunes Trigger" and trigger name joined
            ' by Chr(2), the same layout TriggerUIFormat reads. The names used (Player Start
            ' Playing from ButtonPress, others from the API's DeviceTrigger event) line up with
            ' TriggerUI's list.
            Trig = "iTunes" + Chr(2) + "iTunes Trigger" + Chr(2) + trig_name
            success = callback.CheckTrigger(Trig)
        Catch ex As Exception
            util.hs.WriteLog("iTunes", "Error in DeviceTrigger: " + ex.Message)
        End Try

    End Sub
#End Region

#Region "WebPageGeneration"
    Public Function GenPage(ByVal lnk As String) As String
        Return BuildPage()
    End Function

    ''' <summary>
    ''' Renders the configuration form. With On Error Resume Next, a failing helper just leaves its
    ''' piece out of the page. Field names here must match the names PagePut looks for.
    ''' </summary>
    Private Function BuildPage() As String
        On Error Resume Next
        Dim stb As New StringBuilder
        ' The Yes/No dropdowns list Yes = True and No = False, so a posted value is the text True
        ' or False that PagePut passes to CBool.
        Dim propPairs(1) As util.pair
        propPairs(0).name = "Yes"
        propPairs(0).value = "True"
        propPairs(1).name = "No"
        propPairs(1).value = "False"

        stb.Append("<form method=" & Chr(34) & "post" & Chr(34) & ">" & vbCrLf)
        stb.Append("<p><h3>")
        stb.Append("iTunes Configuration")
        stb.Append("<hr noshade>")
        stb.Append("</p>" & vbCrLf & "</h3>")

        stb.Append(util.AddHidden("ref_page", "iTunes_config"))
        stb.Append(util.FormTextBox("<br>Voice Command pre-pend for Play Artist voice command:", "artistvr", util.artistvr, 40))
        stb.Append(util.FormTextBox("<br>Voice Command pre-pend for Play Album voice command:", "albumvr", util.albumvr, 40))
        stb.Append(util.FormTextBox("<br>Voice Command pre-pend for Play Genre voice command:", "genrevr", util.genrevr, 40))
        stb.Append(util.FormTextBox("<br>Voice Command pre-pend for Play Playlist voice command:", "playlistvr", util.playlistvr, 40))
        stb.Append(util.FormTextBox("<br>Voice Command pre-pend for Player controls:", "playercontrolsvr", util.playercontrolsvr, 40))


        stb.Append(util.FormTextBox("<br>Width of screen used for viewing media page:", "screenwidth", util.screenwidth, 40))

        stb.Append("<br>" + "<br>")
        stb.Append("Detect database changes and re-load library as needed? ")

        ' Selected index 0 (Yes) when the flag is on and 1 (No) when it is off; IIf returns
        ' Object, hence the CShort.
        stb.Append(util.FormDropDown("", "DetectDatabaseChanges", propPairs, 2, CShort(IIf(util.gDetectDatabaseChanges, 0, 1)), False))

        stb.Append("<br>")
        stb.Append("Enable VR commands? ")

        stb.Append(util.FormDropDown("", "EnableVRCommands", propPairs, 2, CShort(IIf(util.gEnableVRCommands, 0, 1)), False))

        stb.Append("<br>")
        stb.Append("When sorting the playlist, eliminate duplicate track names? ")

        stb.Append(util.FormDropDown("", "PLDupes", propPairs, 2, CShort(IIf(util.bNoPLDupes, 0, 1)), False))

        stb.Append("<br>")
        stb.Append("Use additional status devices to display extended status information? ")

        stb.Append(util.FormDropDown("", "ExtendedStatus", propPairs, 2, CShort(IIf(util.bExtendedStatus, 0, 1)), False))

        stb.Append("<br>")
        stb.Append("Pause the audio when HomeSeer speaks an announcement? ")

        stb.Append(util.FormDropDown("", "PauseAudio", propPairs, 2, CShort(IIf(util.gPauseAudio, 0, 1)), False))

        stb.Append("<br><br>")

        ' The button's name and value are what PagePut requires ("button" = "Save") before it
        ' applies any field.
        stb.Append(util.FormButton("button", "Save", ""))

        stb.Append("<br><br><a href=" & Chr(34) & "iTunes/help/help.htm" & Chr(34) & " target=" & Chr(34) & "_blank" & Chr(34) & ">Help</a>")
        stb.Append("</form>" & vbCrLf)
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Handles the form post. util.GetFormData fills util.tPair and util.lPairs. Nothing is saved
    ''' unless a pair named button has the value Save; then every pair is scanned again, and
    ''' matching names update the util fields, the API and the INI files. On an error it logs and
    ''' returns "", and settings already applied stay applied.
    ''' </summary>
    Public Function PagePut(ByVal data As String) As String
        Try
            util.GetFormData(data)
            Dim iPair As Integer
            Dim jPair As Integer
            Dim pName As String
            Dim pValue As String
            For iPair = 0 To util.lPairs - 1
                pName = util.tPair(iPair).name
                Select Case pName
                    Case "button"
                        pValue = util.tPair(iPair).value
                        Select Case pValue
                            Case "Save"
                                For jPair = 0 To util.lPairs - 1
                                    If util.tPair(jPair).name = "artistvr" Then
                                        ' Text fields are URL-decoded before use, so a prefix such
                                        ' as "Play Artist" posted as "Play+Artist" or
                                        ' "Play%20Artist" is stored with its space.
                                        Dim value As String = util.UrlDecode(util.tPair(jPair).value)
                                        util.artistvr = value
                                        util.hs.SaveINISetting("Settings", "artistvr", value, "iTunes.ini")
                                    End If
                                    If util.tPair(jPair).name = "albumvr" Then
                                        Dim value As String = util.UrlDecode(util.tPair(jPair).value)
                                        util.albumvr = value
                                        util.hs.SaveINISetting("Settings", "albumvr", value, "iTunes.ini")
                                    End If
                                    If util.tPair(jPair).name = "genrevr" Then
                                        Dim value As String = util.UrlDecode(util.tPair(jPair).value)
                                        util.genrevr = value
                                        util.hs.SaveINISetting("Settings", "genrevr", value, "iTunes.ini")
                                    End If
                                    If util.tPair(jPair).name = "playlistvr" Then
                                        Dim value As String = util.UrlDecode(util.tPair(jPair).value)
                                        util.playlistvr = value
                                        util.hs.SaveINISetting("Settings", "playlistvr", value, "iTunes.ini")
                                    End If

                                    If util.tPair(jPair).name = "playercontrolsvr" Then
                                        Dim value As String = util.UrlDecode(util.tPair(jPair).value)
                                        util.playercontrolsvr = value
                                        util.hs.SaveINISetting("Settings", "playercontrolsvr", value, "iTunes.ini")
                                    End If


                                    If util.tPair(jPair).name = "screenwidth" Then
                                        Dim value As String = util.UrlDecode(util.tPair(jPair).value)
                                        util.screenwidth = value
                                        util.hs.SaveINISetting("Display", "screenwidth", value, "settings.ini")
                                    End If
                                    ' PLDupes and ExtendedStatus are matched case-insensitively;
                                    ' the other names must match exactly.
                                    If util.tPair(jPair).name.Trim.ToUpper = "PLDUPES" Then
                                        util.bNoPLDupes = CBool(util.tPair(jPair).value.Trim)
                                        util.hs.SaveINISetting("Settings", "NoPLDupes", util.bNoPLDupes.ToString, "iTunes.ini")
                                        If Not (MusicApi Is Nothing) Then MusicApi.bNoPLDupes = util.bNoPLDupes
                                    End If

                                    If util.tPair(jPair).name = "DetectDatabaseChanges" Then
                                        util.gDetectDatabaseChanges = CBool(util.tPair(jPair).value.Trim)
                                        util.hs.SaveINISetting("Settings", "gDetectDatabaseChanges", util.gDetectDatabaseChanges.ToString, "iTunes.ini")
                                    End If

                                    If util.tPair(jPair).name = "EnableVRCommands" Then
                                        util.gEnableVRCommands = CBool(util.tPair(jPair).value.Trim)
                                        util.hs.SaveINISetting("Settings", "gEnableVRCommands", util.gEnableVRCommands.ToString, "iTunes.ini")
                                    End If
                                    If util.tPair(jPair).name.Trim.ToUpper = "EXTENDEDSTATUS" Then
                                        ' Changing extended status here does not add or remove
                                        ' device 6. CreateDevices runs only from InitIO, where the
                                        ' 5-versus-6 count check then rebuilds the set.
                                        util.bExtendedStatus = CBool(util.tPair(jPair).value.Trim)
                                        util.hs.SaveINISetting("Settings", "ExtendedStatus", util.bExtendedStatus.ToString, "iTunes.ini")

                                    End If

                                    If util.tPair(jPair).name = "PauseAudio" Then
                                        util.gPauseAudio = CBool(util.tPair(jPair).value.Trim)
                                        util.hs.SaveINISetting("Settings", "gPauseAudio", util.gPauseAudio.ToString, "iTunes.ini")
                                    End If

                                    ' The load_message fields are applied only if the post carries
                                    ' them; BuildPage does not render them.
                                    If util.tPair(jPair).name = "load_message" Then
                                        MusicApi.load_message = CBool(util.tPair(jPair).value.Trim)
                                        util.hs.SaveINISetting("Settings", "load_message", MusicApi.load_message.ToString, "iTunes.ini")
                                    End If

                                    If util.tPair(jPair).name = "load_message_interval" Then
                                        Dim value As String = util.UrlDecode(util.tPair(jPair).value)
                                        MusicApi.load_message_interval = CInt(value)
                                        util.hs.SaveINISetting("Settings", "load_message_interval", value.ToString, "iTunes.ini")
                                    End If

                                Next
                        End Select
                End Select
            Next
            ' Runs after every post that reaches this point, even one without Save.
            MusicApi.UpdateEvents()
            PagePut = "<br><b>Configuration Saved</b><br>"
        Catch ex As Exception
            util.hs.WriteLog("iTunes", "Error in PagePut: " + ex.Message)
            Return ""
        End Try
    End Function
#End Region

    Private Sub MusicApi_DeviceTrigger(ByVal trigger_name As String) Handles MusicApi.DeviceTrigger

        Try
            DeviceTrigger(trigger_name)
        Catch ex As Exception
            util.hs.WriteLog("iTunes", "Error in MusicApi_DeviceTrigger: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The timer is disabled during the work and re-enabled afterwards, even after an error. The
    ''' 3000 ms interval therefore counts from the end of a possibly long library reload instead of
    ''' queuing ticks behind it.
    ''' </summary>
    Private Sub TmrStatus_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrStatus.Tick
        TmrStatus.Enabled = False
        Try
            If gLoading = False Then
                If util.gDetectDatabaseChanges = True Then
                    ' The library-change check runs only when enabled in settings and not loading;
                    ' the status refresh follows whether or not a reload happened.
                    If MusicApi.CheckLibChange Then
                        util.hs.WriteLog("iTunes", "A change to the main library has been detected, re-loading...")
                        MusicApi.ReloadLibrary()

                    End If
                End If


                UpdatePlayerStatus()
            End If
        Catch ex As Exception
            util.hs.WriteLog("iTunes", "Error in TmrStatus Tick: " + ex.Message)
        End Try
        TmrStatus.Enabled = True

    End Sub

#Region "Conditions"
    ''' <summary>
    ''' Only condition 1 is described: a Status dropdown with Playing, Paused and Stopped. Any other
    ''' number returns "".
    ''' </summary>
    Public Function ConditionUI(ByRef cond_num As Short) As String
        Dim gSel As String = "0"
        Dim sb As New StringBuilder
        Select Case cond_num
            Case 1 ' status of a zone
                sb.Append("Status")
                sb.Append(vbTab & 1 & vbTab & gSel & vbTab)
                sb.Append("iTunes Status")
                sb.Append(vbTab & "Playing" & vbTab & "Paused" & vbTab & "Stopped")
                Return sb.ToString
        End Select
        Return ""
    End Function
    Public Function ConditionUIFormat(ByRef cond_str As String) As String
        ' Condition strings are Chr(2)-separated, with field 1 the condition name and field 2 the
        ' chosen value.
        If (cond_str Is Nothing) Then Return "Error, bad condition string passed to ConditionUIFormat"
        If InStr(cond_str, Chr(2)) = 0 Then Return "Error, bad condition string passed to ConditionUIFormat"
        Dim arr() As String
        arr = Split(cond_str, Chr(2))
        Dim cond As String = arr(1)
        Select Case cond
            Case "Status"
                Return "Status for iTunes is " & arr(2)
            Case Else
                Return "Invalid/Unknown condition string passed to ConditionUIFormat."
        End Select

    End Function

    ''' <summary>
    ''' Returns True only on an exact state match. Forwarding and rewinding match none of the three
    ''' choices, and unknown names or values return False.
    ''' </summary>
    Public Function ConditionCheck(ByRef cond_str As String) As Boolean
        Dim success As Boolean = False

        If (cond_str Is Nothing) Then Return False
        If InStr(cond_str, Chr(2)) = 0 Then Return False

        Dim arr() As String
        arr = Split(cond_str, Chr(2))
        Dim cond As String = arr(1)
        Select Case cond
            Case "Status"
                Dim ZC As String

                ZC = arr(2)
                Select Case ZC
                    Case "Playing"
                        ' Compares against the live player state at the time the host evaluates
                        ' the condition, not against the cached device text.
                        If (MusicApi.PlayerState = player_state_values.playing) Then
                            Return True
                        End If

                    Case "Paused"
                        If (MusicApi.PlayerState = player_state_values.paused) Then
                            Return True
                        End If

                    Case "Stopped"
                        If (MusicApi.PlayerState = player_state_values.stopped) Then
                            Return True
                        End If
                End Select
            Case Else

        End Select
        Return success
    End Function

    Public ReadOnly Property SupportsConditionUI() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

End Class
