' Connects one HSMusicAPI player to the object passed to RegisterCallback and to the hs object
' that callback supplies. RegisterCallback must run first. InitIO then creates and initializes
' MusicApi, loads settings from mediaplayer.ini, keeps or rebuilds a fixed set of status devices
' under gBaseCode, registers the web pages and starts a 3-second timer that reloads a changed
' library and refreshes the device strings. Commands arrive through SetIOEx (device values and
' voice text), ButtonPress, TriggerAction (event actions) and HSEvent (microphone use), and all
' end as calls on MusicApi. Player events go back out through PlayChangeNotify_Handler and
' DeviceTrigger to the callback object. Action, trigger and condition strings are Chr(2)-separated
' fields read by position, and cached display strings limit device writes to real changes.
Imports System.IO
Imports System.Net
Imports System.Text

<Serializable()> Public Class HSPI
    Inherits MarshalByRefObject

	''' <summary>
	''' Set by RegisterCallback and used late-bound to raise generic events, check triggers and get
	''' a free device code, so RegisterCallback must run before any of those paths.
	''' </summary>
	Private callback As Object
    ''' <summary>
    ''' Created in InitIO, not here, so the event handlers and every member that touches it only
    ''' work after InitIO succeeds; ShutdownIO shuts it down but keeps the reference.
    ''' </summary>
    Public WithEvents MusicApi As HSMusicAPI

	'####################################################
	' VERY IMPORTANT ADDITION TO SPEED/PERCEIVED SPEED OF THE MEDIA PAGE
	'####################################################
	Private WithEvents TmrStatus As New System.Windows.Forms.Timer
	Private WithEvents TmrAudio As New System.Windows.Forms.Timer
	''' <summary>
	''' Set to True by TrackStartPlay whenever the player raises TrackPlay.
	''' </summary>
	Public TrackChange As Boolean = False
	''' <summary>
	''' While True, TmrStatus_Tick skips both the library-change check and the status refresh.
	''' </summary>
	Public gLoading As Boolean
	Public gFirstUpdate As Boolean = True
	''' <summary>
	''' Filled from hs.GetAppPath in RegisterCallback; the path-building code elsewhere in this
	''' class calls hs.GetAppPath directly instead.
	''' </summary>
	Private gAppPath As String
	''' <summary>
	''' link, linktext and page_title are set in InitIO just before this object is handed to
	''' RegisterConfigLink.
	''' </summary>
	Public link As String
	Public linktext As String
	Public page_title As String

	''' <summary>
	''' Last texts written to the status, album, volume, shuffle, repeat and extended devices;
	''' UpdatePlayerStatus writes a device only when its new text differs, and ButtonPress blanks
	''' every cache except the extended one to force a rewrite.
	''' </summary>
	Private gLastStatusDisplay As String
	Private gLastAlbumDisplay As String
	Private gMutedDisplay As String
	Private gShuffleDisplay As String
	Private gRepeatDisplay As String
	Private gLastExtendedDisplay As String
	Private Const PLAYLIST_PREFIX As String = "!~!"


	'####################################################
	' CRITICAL TO FORWARD EVENTS FROM API TO HS SYSTEM
	'####################################################
	Private Sub PlayChangeNotify_Handler(ByVal ChangeType As player_status_change, ByRef Sender As HSMusicAPI) _
	 Handles MusicApi.PlayChangeNotify
		' params stays Nothing for any change type not handled below, and the event is still
		' raised with it.
		Dim params() As Object = Nothing
		Dim status As String = "unknown"

		Try
			Select Case ChangeType
				Case player_status_change.PlayStatusChanged, player_status_change.PlayList
					' PlayStatusChanged and PlayList both send a three-element array: instance,
					' API name and the name of the player state.
					status = MusicApi.PlayerState.ToString()
					If (status Is Nothing) Then status = "unknown"
					ReDim params(2)
					params(0) = Sender.APIInstance.ToString()
					params(1) = Sender.APIName
					params(2) = status
				Case player_status_change.SongChanged
					status = MusicApi.CurrentTrack
					If (status Is Nothing) Then status = ""
					' A blank track title falls back to the stream title, so streamed audio still
					' reports a title; a null from either source becomes an empty string.
					If (status.Trim() = "") Then
						status = MusicApi.CurrentStreamTitle
					End If
					If (status Is Nothing) Then status = ""
					' Seven elements: instance, API name, title, artist, album, playlist and
					' IndexC, with each null replaced by an empty string.
					ReDim params(6)
					params(0) = Sender.APIInstance.ToString()
					params(1) = Sender.APIName
					params(2) = status
					params(3) = MusicApi.CurrentArtist
					If (params(3) Is Nothing) Then params(3) = ""
					params(4) = MusicApi.CurrentAlbum
					If (params(4) Is Nothing) Then params(4) = ""
					params(5) = MusicApi.Playlist
					If (params(5) Is Nothing) Then params(5) = ""
					params(6) = MusicApi.IndexC
					If (params(6) Is Nothing) Then params(6) = ""
					' Also fires this plug-in's own Track Change trigger, the same name TriggerUI
					' offers.
					DeviceTrigger("Track Change")
			End Select

		Catch ex As Exception

		End Try

		' Kept in a separate Try so an exception while collecting track details still lets the
		' event go out, carrying params as far as they were filled.
		Try
			Me.callback.RaiseGenericEventCB(ChangeType.ToString(), params, Me)
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Only the single-zone music API is exposed; no multi-zone object is returned.
	''' </summary>
	Public Function GetMultiZoneApi() As HSMultiZoneAPI
		Return Nothing
	End Function

	Public ReadOnly Property RaisesGenericCallbacks() As Boolean
		Get
			Return True
		End Get
	End Property

	''' <summary>
	''' There is only one player, so both overloads return the same MusicApi whatever instance is
	''' passed, matching NumInstances returning 1.
	''' </summary>
	Public Function GetMusicAPI(instance As Integer) As HSMusicAPI
		Return Me.MusicApi
	End Function

	Public Function GetMusicAPI(instance As String) As HSMusicAPI
		Return Me.MusicApi
	End Function

	Public Function GetInstanceName(instance As Integer) As String
		Return "Media Player"
	End Function

	Public Function NumInstances() As Integer
		Return 1
	End Function

	Private Sub TrackStartPlay() Handles MusicApi.TrackPlay
		TrackChange = True
	End Sub

	Public Function name() As String
		Dim nm As String
		nm = "Media Player"
		Return nm
	End Function

	Public Function Capabilities() As Integer
		Dim caps As Integer
		caps = 36	'can accept GenericPluginThing() , accept MCE audio commands
		Return caps
	End Function

	''' <summary>
	''' Must precede InitIO because it sets hs, which InitIO, GetSettings and CreateDevices all call
	''' through.
	''' </summary>
	Public Sub RegisterCallback(ByRef frm As Object)
		callback = frm
		hs = frm.GetHSIface()

		Try
			gAppPath = hs.GetAppPath
		Catch ex As Exception
		End Try
		TmrAudio.Enabled = False
	End Sub

	Public Function AccessLevel() As Integer
		Dim a As Integer
		a = 2
		Return a
	End Function

	Public Function SupportsHS2() As Boolean
		Return True
	End Function

	Public Function InterfaceStatus() As Integer
		Return util.gInterfaceStatus
	End Function

	'####################################################
	' GET VR and other settings
	'####################################################
	Private Sub GetSettings()
		' The voice prefixes and screen width share one Try, so a failure on any read leaves the
		' later ones in this block unread; each read passes a default, such as "Play Artist" for
		' artistvr.
		Try
			'here we will GET PAGE FOR changing any of the config
			artistvr = hs.GetINISetting("Settings", "artistvr", "Play Artist", "mediaplayer.ini")
			albumvr = hs.GetINISetting("Settings", "albumvr", "Play Album", "mediaplayer.ini")
			genrevr = hs.GetINISetting("Settings", "genrevr", "Play Genre", "mediaplayer.ini")
			playlistvr = hs.GetINISetting("Settings", "playlistvr", "Play Playlist", "mediaplayer.ini")
			playercontrolsvr = hs.GetINISetting("Settings", "playercontrolsvr", "Player", "mediaplayer.ini")
			screenwidth = hs.GetINISetting("Display", "screenwidth", "1024", "settings.ini")
		Catch ex As Exception
		End Try

		' The string read here is converted into bNoPLDupes and then copied onto MusicApi below,
		' so the player and the configuration page use one value.
		bNoPLDupes = Trim(hs.GetINISetting("Settings", "NoPLDupes", "True", "mediaplayer.ini"))
		Try	'Non critical settings go in their own try block
			' Given its own Try so a failure here does not stop the flags after it from loading.
			MusicApi.load_message_interval = hs.GetINISetting("Settings", "load_message_interval", "500", "mediaplayer.ini")
			MusicApi.load_message = hs.GetINISetting("Settings", "load_message", "True", "mediaplayer.ini")
		Catch ex As Exception
			' appears not already added, so not a problem
		End Try

		Try
			If Not MusicApi Is Nothing Then
				MusicApi.bNoPLDupes = bNoPLDupes
			End If
		Catch ex As Exception
		End Try

		' New as of 8/12/08
		Try
			' Each remaining flag has its own Try, so one bad value affects only that flag.
			bExtendedStatus = Trim(hs.GetINISetting("Settings", "ExtendedStatus", "False", "mediaplayer.ini"))
		Catch ex As Exception
		End Try

		Try
			gEnableVRCommands = Trim(hs.GetINISetting("Settings", "gEnableVRCommands", "True", "mediaplayer.ini"))
		Catch ex As Exception
		End Try

		Try
			gDetectDatabaseChanges = Trim(hs.GetINISetting("Settings", "gDetectDatabaseChanges", "True", "mediaplayer.ini"))
		Catch ex As Exception
		End Try

	End Sub

	'####################################################
	' INIT THE INTERFACE
	'####################################################
	Public Function InitIO(ByVal port As Long) As String
		If gIOEnabled Then
			Return ""	'important line, added to avoid multiple instances of this from running...which appears to happen on rare occasions.
		End If

		Dim s, sError As String
		s = ""
		sError = ""

		Try
			' Creates html\MediaPlayer under the application path when it is absent; a failure is
			' logged and initialization continues.
			If Not Directory.Exists(hs.GetAppPath & "\html\MediaPlayer") Then
				Try
					Directory.CreateDirectory(hs.GetAppPath & "\html\MediaPlayer")
				Catch ex As Exception
					hs.WriteLog("Media Player", "Error, unable to create Media Player directory: " & ex.Message)
				End Try
			End If
		Catch ex As Exception
		End Try

		Try
			' The player is built before settings and devices because GetSettings writes into
			' MusicApi; if construction or Init throws, the error text is returned at once and
			' nothing is registered and no timer starts.
			MusicApi = New HSMusicAPI(1, "Media Player")
			s = MusicApi.Init
		Catch ex As Exception
			sError = s & " Exception:" & ex.Message
			Return sError
		End Try

		' Moved to new function - GetSettings
		GetSettings()

		' Runs after GetSettings because it compares the existing device count against
		' bExtendedStatus to decide whether to rebuild.
		CreateDevices()

		Try
			' Subscribes to event type 8, which HSEvent treats as the microphone exclusive-use
			' notice.
			hs.RegisterEventCB(8, Me)
		Catch ex As Exception
		End Try
		link = "Media_Player_config"
		linktext = "Media Player"
		page_title = "Media Player Configuration"
		Try
			hs.RegisterConfigLink(Me, "Media Player")
		Catch ex As Exception
		End Try

		' Added help page links to config page - changed 8/19/08 to be more generic
		Try
			hs.RegisterHelpLink("MediaPlayer/help/help.htm", "Help File", "Media Player")
			hs.RegisterHelpLink("http://board.example/forumdisplay.php?f=659", "Media Player Plug-in Message Board Forum", "Media Player", 1)
		Catch ex As Exception
		End Try

		' gstatus receives the control page's link data and a back reference to this object before
		' it is registered.
		gstatus.link = "Media_Player_control"
		gstatus.linktext = "Media Player"
		gstatus.page_title = "Media Player"
		gstatus.ghspi = Me

		Try
			hs.RegisterLinkEx(gstatus, "Media Player")
		Catch ex As Exception
		End Try

		' Polling starts only after everything above is in place, and gIOEnabled is set last, so
		' the guard at the top blocks repeat calls only after a full run; sError is still empty
		' here, so success returns "".
		TmrStatus.Interval = 3000
		TmrStatus.Enabled = True
		gIOEnabled = True
		Return sError
	End Function


	'####################################################
	' SHUTDOWN INTERFACE
	'####################################################
	Public Sub ShutdownIO()
		' The timer is stopped first so a tick cannot overwrite the shutdown texts written next;
		' clearing gIOEnabled makes HSEvent ignore events and silences error logging in
		' UpdatePlayerStatus.
		TmrStatus.Enabled = False
		ShutDownPlayerStatus()
		gIOEnabled = False
		MusicApi.Shutdown()
		'NOTE: Do not set MusicApi to Nothing, it will result in Application restart.
	End Sub

	Public Sub HSEvent(ByVal parms As Object)
		If gIOEnabled = False Then
			Exit Sub
		End If
		' Event types 4 and 64 are accepted but do nothing.
		Select Case CInt(parms(0))
			Case 4
			Case 8  'parms(1) tells whether the microphone is in exclusive use
				' PauseCount tracks outstanding exclusive-use notices, and AudioEventPausedUs
				' records whether this code did the pausing, so playback resumes only after the
				' last release and only if it had been running. Example: two True events give a
				' count of 2; the first False leaves 1 and the player stays paused; the second
				' reaches 0 and unpauses.
				If parms(1) Then
					If ((MusicApi.PlayerState = player_state_values.playing) Or (MusicApi.PlayerState = player_state_values.forwarding) Or (MusicApi.PlayerState = player_state_values.rewinding)) Then
						MusicApi.PlayerControl(player_control_values.player_pause)
						AudioEventPausedUs = True
					End If
					PauseCount = PauseCount + 1
				Else
					' Extra releases are clamped to 0, so an unmatched False cannot push the count
					' negative.
					PauseCount = PauseCount - 1
					If (PauseCount <= 0) Then
						PauseCount = 0
						If (AudioEventPausedUs) Then
							AudioEventPausedUs = False
							MusicApi.PlayerControl(player_control_values.player_unpause)
						End If
					End If
				End If
			Case 64
		End Select
	End Sub

	'###################################################################################
	' Process Device Commands from HS System
	'###################################################################################
	Public Sub SetIOEx(ByVal dv As Object, ByVal housecode As String, ByVal devicecode As String, ByVal command As Integer, ByVal value As Integer, ByVal data1 As Integer, ByVal data2 As Integer, ByVal voice_command As String, ByVal host As String)
		Dim sB As New StringBuilder

		' Only device codes 1 and 2 act; any other code goes straight to the status refresh at the
		' end.
		Select Case devicecode.Trim
			Case "1", "2"	' The playback device or volume device
				If command = 19 Then
					' Device values carry a 200 offset (see CreateDevices), so value 275 sets
					' volume 75 and value 200 sets 0.
					Dim vol_amt As Integer = value - 200
					MusicApi.Volume = vol_amt
				ElseIf (command = 13) Then
					' For command 13 the voice text is matched by prefix, and each configured
					' prefix must start at position 1. Artist, album, genre and playlist are tried
					' in that order, and the remaining text is looked up in the matching VR table
					' to get the name passed to PlayMusicEx.
					Dim x As Integer = InStr(voice_command, util.artistvr)
					If (x = 1) Then
						' Replace removes every occurrence of the prefix and Trim drops the
						' separating space, so "Play Artist Foo" becomes "Foo".
						voice_command = Trim(Replace(voice_command, util.artistvr, ""))
						MusicApi.PlayMusicEx(player_selections.Artist, "", "", AllArtistsVR.Item(voice_command), "", "", False, False, "", "", "")
					Else
						x = InStr(voice_command, util.albumvr)
						If (x = 1) Then
							voice_command = Trim(Replace(voice_command, util.albumvr, ""))
							MusicApi.PlayMusicEx(player_selections.Album, "", AllAlbumsVR.Item(voice_command), "", "", "", False, False, "", "", "")
						Else
							x = InStr(voice_command, util.genrevr)
							If (x = 1) Then
								voice_command = Trim(Replace(voice_command, util.genrevr, ""))
								MusicApi.PlayMusicEx(player_selections.Genre, "", "", "", "", AllGenresVR.Item(voice_command), False, False, "", "", "")
							Else
								x = InStr(voice_command, util.playlistvr)
								If (x = 1) Then
									voice_command = Trim(Replace(voice_command, util.playlistvr, ""))
									MusicApi.PlayMusicEx(player_selections.Playlist, "", "", "", AllPlaylistsVR.Item(voice_command), "", False, False, "", "", "")
								Else
									' Any other text is treated as a player control. Only the
									' first occurrence of the controls prefix is removed, and the
									' rest must be a ButtonPress name; "Player Pause" becomes
									' "Pause".
									voice_command = Trim(Replace(voice_command, util.playercontrolsvr, "", 1, 1))  'remove only the first instance
									ButtonPress(voice_command)
								End If
							End If
						End If
					End If
				End If
		End Select
		' Runs on every call, including those with unhandled device codes.
		UpdatePlayerStatus()
	End Sub

	''' <summary>
	''' dv.values is read as Chr(1)-separated entries, each a label and a value joined by Chr(2),
	''' and the first entry whose label equals item_name gives Val of its value. Example: "No
	''' Volume"+Chr(2)+"200"+Chr(1)+"5%"+Chr(2)+"205" looked up with "5%" returns 205. No match
	''' returns 0, and an entry without Chr(2) raises inside the Try and is skipped.
	''' </summary>
	Private Function GetIndexForItem(ByVal dv As Object, ByVal item_name As String) As Integer
		Dim sValues() As String
		Dim i As Integer
		Dim s() As String
		Dim res As Integer
		Dim values As String
		values = dv.values

		sValues = Split(values, Chr(1))
		For i = 0 To UBound(sValues)
			s = Split(sValues(i), Chr(2))
			Try
				If s(0) = item_name Then
					res = Val(s(1))
					Exit For
				End If
			Catch ex As Exception
			End Try
		Next
		Return res
	End Function

	'#################################################################################
	' Process the Pushbutton commands from the Status Device
	' this should use the API as a gateway to use the Player control, using its preferences
	'#################################################################################
	Public Sub ButtonPress(ByVal button_name As String)
		Dim dv
		Try
			' Names are the button labels created in CreateDevices plus aliases such as "Volume +"
			' and "Repeat One Song"; an unknown name does nothing but still triggers the refresh
			' below.
			Select Case button_name

				Case "Play", "Restart"
					MusicApi.StartPlay()
					' Play, Restart and Resume also fire the Player Start Playing trigger; the
					' other buttons fire no trigger here.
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
					MusicApi.Repeat = repeat_modes.repeat_off
					Try
						' Repeat and shuffle choices are saved to mediaplayer.ini, repeat as the
						' enum's integer and shuffle as 1 or 2, and a failed save is ignored.
						hs.SaveINISetting("Settings", "gRepeatMode", CStr(CInt(MusicApi.Repeat)), "mediaplayer.ini")
					Catch ex As Exception
					End Try
				Case "Repeat One", "Repeat One Song"
					MusicApi.Repeat = repeat_modes.repeat_one
					Try
						hs.SaveINISetting("Settings", "gRepeatMode", CStr(CInt(MusicApi.Repeat)), "mediaplayer.ini")
					Catch ex As Exception
					End Try
				Case "Repeat All", "Repeat All Songs"
					MusicApi.Repeat = repeat_modes.repeat_all
					Try
						hs.SaveINISetting("Settings", "gRepeatMode", CStr(CInt(MusicApi.Repeat)), "mediaplayer.ini")
					Catch ex As Exception
					End Try

				Case "Shuffle", "Shuffled"
					' Shuffle uses 1 for shuffled and 2 for in order, the same codes
					' UpdatePlayerStatus and TriggerAction use.
					MusicApi.Shuffle = 1
					Try
						hs.SaveINISetting("Settings", "gShuffle", MusicApi.Shuffle.ToString, "mediaplayer.ini")
					Catch ex As Exception
					End Try
				Case "Order", "In Order"
					MusicApi.Shuffle = 2
					Try
						hs.SaveINISetting("Settings", "gShuffle", MusicApi.Shuffle.ToString, "mediaplayer.ini")
					Catch ex As Exception
					End Try
				Case "Raise Rating"
					MusicApi.RatingIncrease()
				Case "Lower Rating"
					MusicApi.RatingDecrease()
				Case Else
			End Select

			' Afterwards the status device is stamped as changed and the cached texts are blanked,
			' so the UpdatePlayerStatus call rewrites those devices even when their text is
			' unchanged.
			dv = util.GetOurDevice(gBaseCode, "1")
			Try
				hs.SetDeviceLastChange(dv.hc & dv.dc, Now)
			Catch ex As Exception
			End Try
			gLastStatusDisplay = ""
			gLastAlbumDisplay = ""
			gMutedDisplay = ""
			gShuffleDisplay = ""
			gRepeatDisplay = ""
			UpdatePlayerStatus()
		Catch ex As Exception
			' Any failure, including the lookup of device 1, skips the refresh and is logged.
			hs.WriteLog("Media Player", "Error, unable to access Media Player controls: " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Either keeps the existing device set or deletes and rebuilds it; the set is kept only when
	''' the number of devices with interface "Media Player" is 5, or 6 with extended status on.
	''' </summary>
	Public Sub CreateDevices()
		Dim value As Integer
		Dim dv As Object
		Dim s As String = ""
		Dim sVal As New StringBuilder
		Dim altcnt As Integer = 0

		Try
			Dim dCount As Integer = hs.DeviceCount()

			Dim dE As Object = hs.GetDeviceEnumerator
			While Not dE.Finished
				dv = dE.GetNext
				' gBaseCode ends up as the code of the last matching device found.
				If Not dv Is Nothing AndAlso dv.interface = "Media Player" Then
					gBaseCode = dv.hc
					altcnt += 1
				End If
			End While

			' Example: extended status was just switched on but only 5 devices exist, so neither
			' test passes and the set is rebuilt with device 6. On the keep path only the volume
			' value list on device 2 is re-added.
			If ((bExtendedStatus = False And altcnt = 5) Or (bExtendedStatus = True And altcnt = 6)) Then
				dv = util.GetOurDevice(gBaseCode, "2")
				If Not dv Is Nothing Then
					' Builds 21 label/value pairs from 0 to 100 in steps of 5: "No Volume"=200,
					' "5%"=205 … "95%"=295, "Max Volume"=300. Chr(2) separates label and value and
					' Chr(1) separates pairs, with none after the last; SetIOEx subtracts the 200
					' again.
					For value = 0 To 100 Step 5
						If value = 0 Then
							sVal.Append("No Volume" & Chr(2) & "200" & Chr(1))
						ElseIf value = 100 Then
							sVal.Append("Max Volume" & Chr(2) & "300")
						Else
							sVal.Append(value.ToString & "%" & Chr(2) & (200 + value).ToString & Chr(1))
						End If
					Next
					hs.DeviceValuesAdd(dv.hc & dv.dc, sVal.ToString, True)
				End If
				Exit Sub
			End If

			' Rebuild path: all of this plug-in's devices are removed first, then a new code is
			' taken from the callback.
			hs.DeleteIODevices("Media Player")
			Try
				s = callback.GetNextFreeIOCode()
			Catch ex As Exception

			End Try
			' -1 means no free code is left and nothing is created; otherwise the number becomes a
			' character through Chr and serves as gBaseCode.
			If s = -1 Then
				hs.WriteLog("Media Player", "ERROR, sorry, all device codes used")
				Exit Sub
			End If
			gBaseCode = Chr(s)

			' Unit numbers are fixed: 1 status, 2 volume, 3 album, 4 repeat, 5 shuffle, 6 extended
			' status. UpdatePlayerStatus, ButtonPress and ShutDownPlayerStatus look devices up by
			' these same numbers.
			Try

				' BUILD: Status 1
				dv = InitDevice("Status", "1", 16)
				hs.SetDeviceString(gBaseCode & "1", "Stopped")

				' Button labels must match the Case names in ButtonPress exactly.
				hs.DeviceButtonAdd(gBaseCode & "1", "Media Player", "Play")
				hs.DeviceButtonAdd(gBaseCode & "1", "Media Player", "Pause")
				hs.DeviceButtonAdd(gBaseCode & "1", "Media Player", "Resume")
				hs.DeviceButtonAdd(gBaseCode & "1", "Media Player", "Stop")
				hs.DeviceButtonAdd(gBaseCode & "1", "Media Player", "Previous")
				hs.DeviceButtonAdd(gBaseCode & "1", "Media Player", "Next")

				' BUILD: Album 3
				dv = InitDevice("Album", "3", 16)

				' BUILD: Volume
				dv = InitDevice("Volume", "2", 16)
				hs.DeviceButtonAdd(gBaseCode & "2", "Media Player", "Mute")
				hs.DeviceButtonAdd(gBaseCode & "2", "Media Player", "UnMute")
				hs.DeviceButtonAdd(gBaseCode & "2", "Media Player", "Volume +")
				hs.DeviceButtonAdd(gBaseCode & "2", "Media Player", "Volume -")
				' Same 21-entry volume list as on the keep path above.
				If Not dv Is Nothing Then
					For value = 0 To 100 Step 5
						If value = 0 Then
							sVal.Append("No Volume" & Chr(2) & "200" & Chr(1))
						ElseIf value = 100 Then
							sVal.Append("Max Volume" & Chr(2) & "300")
						Else
							sVal.Append(value.ToString & "%" & Chr(2) & (200 + value).ToString & Chr(1))
						End If
					Next
					hs.DeviceValuesAdd(dv.hc & dv.dc, sVal.ToString, True)
				End If

				' BUILD: Repeat
				dv = InitDevice("Repeat", "4", 16)
				hs.DeviceButtonAdd(gBaseCode & "4", "Media Player", "Repeat Off")
				hs.DeviceButtonAdd(gBaseCode & "4", "Media Player", "Repeat One")
				hs.DeviceButtonAdd(gBaseCode & "4", "Media Player", "Repeat All")

				' BUILD: Shuffle
				dv = InitDevice("Shuffle", "5", 16)
				hs.DeviceButtonAdd(gBaseCode & "5", "Media Player", "Shuffle")
				hs.DeviceButtonAdd(gBaseCode & "5", "Media Player", "Order")
				hs.DeviceButtonAdd(gBaseCode & "5", "Media Player", "Sort")

				' BUILD: Extended Status
				If bExtendedStatus Then
					' Device 6 exists only if extended status was on at build time, and the later
					' lookups of unit 6 test for Nothing.
					dv = InitDevice("Extended Status", "6", 16)
					hs.DeviceButtonAdd(gBaseCode & "6", "Media Player", "Raise Rating")
					hs.DeviceButtonAdd(gBaseCode & "6", "Media Player", "Lower Rating")
				End If

			Catch ex As Exception
				' A failure part way leaves the devices built so far in place, and "Devices
				' created." is still logged afterwards.
				hs.WriteLog("Media Player", "Error creating devices: " & ex.Message)
			End Try
			hs.WriteLog("Media Player", "Devices created.")

		Catch ex As Exception
			hs.WriteLog("Media Player", "Error createing devices-2: " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Trims the input, then keeps codes 47 through 58 ("/", the digits and ":") and ASCII letters;
	''' every other character becomes "%" plus its code in hex, so "a b" gives "a%20b". On error the
	''' part encoded so far is returned.
	''' </summary>
	Private Function URLEncode(ByRef strData As String) As String
		Dim intLoop As Integer
		Dim lngCode As Integer
		Dim strTempData As String = ""
		Dim strTemp As String = ""
		Dim strReturn As String = ""

		Try
			strTempData = Trim(strData)
			For intLoop = 1 To Len(strTempData)
				strTemp = Mid(strTempData, intLoop, 1)
				lngCode = Asc(strTemp)
				' NOTE: 47=/, 48-58=(09), 65-90=(AZ), 97-122=(az)
				If (lngCode >= 47 And lngCode <= 58) Or (lngCode >= 97 And lngCode <= 122) Or (lngCode >= 65 And lngCode <= 90) Then
					strReturn = strReturn & strTemp
				Else
					strReturn = strReturn & "%" & Hex(lngCode)
				End If
			Next
			URLEncode = strReturn
		Catch ex As Exception
			hs.WriteLog("Media Player", "Error in URLEncode: " & ex.Message)
			Return strReturn
		End Try

	End Function

	Private Function CheckCover() As String
		Dim coverFile As String
		Try
			coverFile = Nothing
			If coverFile <> "" Then
				If File.Exists(coverFile) Then
					coverFile = Replace(coverFile.Trim.ToLower, CStr(hs.GetAppPath()).Trim.ToLower & "\html", "")
				ElseIf File.Exists(hs.GetAppPath & "\html\MediaPlayer\images\cover.jpg") Then
					coverFile = "/MediaPlayer/images/cover.jpg"
				ElseIf File.Exists(hs.GetAppPath & "\html\MediaPlayer\images\cover.png") Then
					coverFile = "/MediaPlayer/images/cover.png"
				ElseIf File.Exists(hs.GetAppPath & "\html\MediaPlayer\images\cover.bmp") Then
					coverFile = "/MediaPlayer/images/cover.bmp"
				Else
					coverFile = ""
				End If
			Else
				coverFile = ""
			End If
		Catch ex As Exception
			hs.WriteLog("Media Player", "Error in CheckCover: " & ex.Message)
			Return ""
		End Try
		Return coverFile
	End Function

	''' <summary>
	''' HTML-encodes before bolding, so titles containing &lt; or &amp; display as text; a null
	''' input yields an empty string with no tags.
	''' </summary>
	Private Function WB(ByVal sIn As String) As String
		If sIn Is Nothing Then Return ""

		Return "<b>" & WebUtility.HtmlEncode(sIn) & "</b>"
	End Function


	'####################################################
	' UPDATE THE DEVICE STATUS
	'####################################################
	Private Sub UpdatePlayerStatus()
		Dim s As String = ""
		Dim coverFile As String = ""
		Dim spacer As String = "<img border=""0"" src=""/MediaPlayer/images/blank.gif"">"
		Dim star As String = "<img border=""0"" src=""/MediaPlayer/images/star.gif"">"
		Dim IntVal, dlen, DevVal, VolVal As Integer
		Dim dv As Object
		Dim sVal As String
		Dim PlayedDate As DateTime

		Try
			' Paused, playing, forwarding and rewinding share one branch and stopped has its own;
			' in any other state no track text changes, but mute, shuffle and repeat below are
			' still refreshed.
			Select Case MusicApi.PlayerState
				Case player_state_values.paused, player_state_values.playing, player_state_values.forwarding, player_state_values.rewinding
					' With a stream title present, the album device gets the album (with a cover
					' image when CheckCover returns a path) and the status line names
					' CurrentTrack. Without one, the album device is left alone and the status
					' line names CurrentStreamTitle.
					If MusicApi.CurrentStreamTitle <> "" Then	' Playlist May not be empy, current file is in a stream
						coverFile = CheckCover()
						If (coverFile <> "") Then
							s = "<table><tr>"
							s = s & "<td><img align=""absmiddle"" width=""75"" height=""75"" border=""0"" src=""" & coverFile & """></td>"
							s = s & "<td>" & WB(MusicApi.CurrentAlbum) & "</td></tr></table>"
						Else
							s = spacer & WB(MusicApi.CurrentAlbum)
						End If
						' The album device is written only when this HTML differs from the last
						' one sent.
						If s <> gLastAlbumDisplay Then
							gLastAlbumDisplay = s
							dv = util.GetOurDevice(gBaseCode, "3")
							hs.SetDeviceString(dv.hc & dv.dc, s, True)
							hs.SetDeviceLastChange(dv.hc & dv.dc, Now)
						End If
						Select Case MusicApi.PlayerState
							Case player_state_values.playing
								s = spacer & "Playing " & WB(MusicApi.CurrentTrack) & "<br>" & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & "By " & WB(MusicApi.CurrentArtist)
							Case player_state_values.paused
								s = spacer & "Paused on " & WB(MusicApi.CurrentTrack) & "<br>" & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & "By " & WebUtility.HtmlEncode(MusicApi.CurrentArtist)
							Case player_state_values.forwarding
								s = spacer & "Fast Forwarding " & WB(MusicApi.CurrentTrack) & "<br>" & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & "By " & WB(MusicApi.CurrentArtist)
							Case player_state_values.rewinding
								s = spacer & "Rewinding " & WB(MusicApi.CurrentTrack) & "<br>" & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & "By " & WB(MusicApi.CurrentArtist)
							Case player_state_values.stopped
						End Select
					Else	' This Else is part of the $CurrentStreamTitle
						Select Case MusicApi.PlayerState
							Case player_state_values.playing
								s = spacer & "Playing " & WB(MusicApi.CurrentStreamTitle) & "<br>" & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & "By " & WB(MusicApi.CurrentArtist)
							Case player_state_values.paused
								s = spacer & "Paused on " & WB(MusicApi.CurrentStreamTitle) & "<br>" & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & "By " & WebUtility.HtmlEncode(MusicApi.CurrentArtist)
							Case player_state_values.forwarding
								s = spacer & "Fast Forwarding " & WB(MusicApi.CurrentStreamTitle)
							Case player_state_values.rewinding
								s = spacer & "Rewinding " & WB(MusicApi.CurrentStreamTitle)
						End Select
					End If ' This Endif is for the $CurrentStreamTitle

					' When the status text changes, the album device is stamped as changed as
					' well, so both show the same change time.
					If s <> gLastStatusDisplay Then
						gLastStatusDisplay = s
						dv = util.GetOurDevice(gBaseCode, "1")
						If (Not dv Is Nothing) Then
							hs.SetDeviceString(dv.hc & dv.dc, s, True)
							hs.SetDeviceLastChange(dv.hc & dv.dc, Now)
						End If
						dv = util.GetOurDevice(gBaseCode, "3")
						hs.SetDeviceLastChange(dv.hc & dv.dc, Now)
					End If

					If bExtendedStatus Then
						sVal = ""
						s = ""
						' Extended text is built from whichever details are present, each on its
						' own <br> line; empty or zero fields are left out.
						sVal = WebUtility.HtmlEncode(MusicApi.CTTime)
						If sVal <> "" Then
							s = s & spacer & "Track duration is " & sVal.Trim
						End If

						IntVal = MusicApi.CTPlayedCount
						sVal = ""
						' Play-count wording: 1 with a date gives "It was played once on <date>",
						' and 3 with no date gives "It has been played 3 times."
						If IntVal > 0 Then
							PlayedDate = MusicApi.CTPlayedDate
							If PlayedDate <> Nothing Then
								sVal = PlayedDate.ToString
							End If
							If IntVal = 1 Then
								If sVal = "" Then
									sVal = "It has been played once."
								Else
									sVal = "It was played once on " & sVal
								End If
							Else
								If sVal = "" Then
									sVal = "It has been played " & IntVal.ToString & " times."
								Else
									sVal = "It has been played " & IntVal.ToString & " times, last time was " & sVal
								End If
							End If
							If Len(s) > 0 Then
								s &= "<br>"
							End If
							s &= sVal
							sVal = ""
						End If

						sVal = WebUtility.HtmlEncode(MusicApi.CTKind)
						If sVal <> "" Then
							If Len(s) > 0 Then
								s &= "<br>"
							End If
							IntVal = MusicApi.CTSize
							If IntVal < 1 Then
								s = s & "The file is type: " & sVal
								sVal = ""
							Else
								' The trailing comma in the format divides by 1000, so a CTSize of
								' 4,523,000 shows as "4,523 Kbytes".
								s = s & "The file is type: " & sVal & " and is " & Format(IntVal, "###,##0,") & " Kbytes."
								sVal = ""
							End If
						End If

						IntVal = MusicApi.CTYear
						If IntVal > 0 Then
							If Len(s) > 0 Then
								s &= "<br>"
							End If
							s = s & "The track is from the year " & IntVal.ToString
						End If

						' The sum is tested so the line is added when any of the three values is
						' positive; the parts that are present are joined with ", ".
						If (MusicApi.CTSampleRate + MusicApi.CTBitRate + MusicApi.CTBPM) > 0 Then
							If Len(s) > 0 Then
								s &= "<br>"
							End If
							IntVal = MusicApi.CTSampleRate
							sVal = ""
							If IntVal > 0 Then
								' Same scaling by 1000: 44100 prints as "44KHz".
								sVal = "The sample rate is " & Format(IntVal, "#,##0,") & "KHz"
							End If
							IntVal = MusicApi.CTBitRate
							If IntVal > 0 Then
								If sVal <> "" Then
									sVal &= ", "
								End If
								sVal = sVal & "The bitrate is " & Format(IntVal, "#,##0") & "Kbps"
							End If
							IntVal = MusicApi.CTBPM
							If IntVal > 0 Then
								If sVal <> "" Then
									sVal &= ", "
								End If
								sVal = sVal & "The tempo is " & IntVal.ToString & " BPM"
							End If
							s = s & sVal
							sVal = ""
						End If

						sVal = WebUtility.HtmlEncode(MusicApi.CTEQ)
						If sVal <> "" Then
							If Len(s) > 0 Then
								s &= "<br>"
							End If
							s = s & "It uses equalizer setting: " & sVal
							sVal = ""
						End If

						' If the track has been rated.....
						IntVal = MusicApi.CTRating
						If Len(s) > 0 Then
							s &= "<br>"
						End If
						' Negative means unrated, 0 adds nothing after the line break, and a
						' positive 0–100 value becomes Math.Round(x/20) stars, which rounds halves
						' to even: 60 gives 3 stars, 50 gives 2 and 70 gives 4.
						If IntVal < 0 Then
							s = s & "You have not rated this track."
						ElseIf IntVal > 0 Then
							IntVal = Math.Round(IntVal / 20, 0) 'convert 0-100 to 0-5 stars
							s = s & "You have rated this: "
							For dlen = 1 To IntVal
								s = s & star
							Next
						End If

						If s <> gLastExtendedDisplay Then
							gLastExtendedDisplay = s
							dv = util.GetOurDevice(gBaseCode, "6")
							If Not dv Is Nothing Then
								hs.SetDeviceString(dv.hc & dv.dc, s, True)
								hs.SetDeviceLastChange(dv.hc & dv.dc, Now)
							End If
						End If

					End If

				' Stopped writes fixed texts to the status, album and extended devices, again only
				' when they differ from the caches.
				Case player_state_values.stopped

					Dim dvDevice As Object
					s = "Stopped"
					If s <> gLastStatusDisplay Then
						gLastStatusDisplay = s
						dv = util.GetOurDevice(gBaseCode, "1")
						If Not dv Is Nothing Then
							hs.SetDeviceString(dv.hc & dv.dc, s, True)
							hs.SetDeviceLastChange(dv.hc & dv.dc, Now)
						End If
					End If

					s = spacer
					If s <> gLastAlbumDisplay Then
						gLastAlbumDisplay = s
						dvDevice = util.GetOurDevice(gBaseCode, "3")
						hs.SetDeviceString(dvDevice.hc & dvDevice.dc, s, True)
						hs.SetDeviceLastChange(dvDevice.hc & dvDevice.dc, Now)
					End If
					s = spacer & "Player is Stopped"
					If s <> gLastExtendedDisplay Then
						gLastExtendedDisplay = s
						dv = util.GetOurDevice(gBaseCode, "6")
						If Not dv Is Nothing Then
							hs.SetDeviceString(dv.hc & dv.dc, s, True)
							hs.SetDeviceLastChange(dv.hc & dv.dc, Now)
						End If
					End If
			End Select

			' From Old Update Routine, we update the mute, shuffle and repeat devices

			If MusicApi.PlayerMute Then
				s = "Muted"
			Else
				s = "Not Muted"
			End If
			' The volume device's value is only resynced when the mute text changes, or after
			' ButtonPress blanks gMutedDisplay. Volume is snapped to a multiple of 5 and offset by
			' 200 to match the list from CreateDevices: 73/5 is 14.6, which rounds to 15, times 5
			' gives 75, plus 200 gives 275.
			If s <> gMutedDisplay Then
				dv = util.GetOurDevice(gBaseCode, "2")
				If Not dv Is Nothing Then
					VolVal = MusicApi.Volume 'the actual volume between 0 to 100
					VolVal = Math.Round(VolVal / 5, 0)
					VolVal = VolVal * 5  'now it's a multiple of five
					VolVal = VolVal + 200	 'add in the signal offset
					DevVal = hs.DeviceValue(dv.hc & dv.dc)
					If VolVal <> DevVal Then
						hs.SetDeviceValue(dv.hc & dv.dc, VolVal)
					End If
					hs.SetDeviceString(dv.hc & dv.dc, s, True)
					hs.SetDeviceLastChange(dv.hc & dv.dc, Now)
					gMutedDisplay = s
				End If
			End If

			If MusicApi.Shuffle = 1 Then
				s = "Shuffled"
			ElseIf MusicApi.Shuffle = 2 Then
				s = "Ordered"
			End If

			If gShuffleDisplay <> s Then
				dv = util.GetOurDevice(gBaseCode, "5")
				If Not dv Is Nothing Then
					hs.SetDeviceString(dv.hc & dv.dc, s, True)
					hs.SetDeviceLastChange(dv.hc & dv.dc, Now)
					gShuffleDisplay = s
				End If
			End If

			Select Case MusicApi.Repeat
				Case repeat_modes.repeat_all
					s = "Repeat All"
				Case repeat_modes.repeat_off
					s = "Repeat Off"
				Case repeat_modes.repeat_one
					s = "Repeat One"
			End Select

			If gRepeatDisplay <> s Then
				dv = util.GetOurDevice(gBaseCode, "4")
				If Not dv Is Nothing Then
					hs.SetDeviceString(dv.hc & dv.dc, s, True)
					hs.SetDeviceLastChange(dv.hc & dv.dc, Now)
					gRepeatDisplay = s
				End If
			End If

		Catch ex As Exception
			' Errors are logged only while the interface is enabled, and messages containing "that
			' the application is busy." are never logged.
			If gIOEnabled Then
				If Not ex.Message.Contains("that the application is busy.") Then
					hs.WriteLog("Media Player", "Error updating status (" & Err.Number.ToString & "): " & ex.Message & "||" & ex.GetBaseException.Message)
				End If
			End If
		End Try


    End Sub

	'####################################################
	' SHUTDOWN THE DEVICE STATUS
	'####################################################
	Private Sub ShutDownPlayerStatus()
		' Writes fixed shutdown texts to all six devices by unit number; s stays empty, so each
		' sOut is just its literal, and only device 6 gets a new change time.
		Dim s As String = ""
		Dim dv As Object
		Dim sOut As String

		Try

			' Change 7/19/08, removed script needed to output this information as the updating did not
			' work until the library is rebuilt the first time.
			sOut = s & "Playing " & WB("System Shutdown") & "<br>" & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & "By " & WB("BravoBex Technologies, LLC")

			' Model after UpdatePlayerStatus
			dv = util.GetOurDevice(gBaseCode, "1")
			If Not dv Is Nothing Then
				hs.SetDeviceString(dv.hc & dv.dc, sOut, True)
			End If

			sOut = s & ""
			dv = util.GetOurDevice(gBaseCode, "3")
			hs.SetDeviceString(dv.hc & dv.dc, sOut, True)

			sOut = s & "Temporarily Muted"
			dv = util.GetOurDevice(gBaseCode, "2")
			If Not dv Is Nothing Then
				hs.SetDeviceString(dv.hc & dv.dc, sOut, True)
			End If

			sOut = s & ""
			dv = util.GetOurDevice(gBaseCode, "5")
			If Not dv Is Nothing Then
				hs.SetDeviceString(dv.hc & dv.dc, sOut, True)
			End If

			sOut = s & "Disabled"
			dv = util.GetOurDevice(gBaseCode, "4")
			If Not dv Is Nothing Then
				hs.SetDeviceString(dv.hc & dv.dc, sOut, True)
			End If

			sOut = s & "Plug-In Shutdown-Restart"
			dv = util.GetOurDevice(gBaseCode, "6")
			If Not dv Is Nothing Then
				hs.SetDeviceString(dv.hc & dv.dc, sOut, True)
				hs.SetDeviceLastChange(dv.hc & dv.dc, Now)
			End If
		Catch ex As Exception
		End Try
	End Sub

	Public Function SupportsActionUI() As Boolean
		Return True
	End Function

	''' <summary>
	''' Builds the action editor as rows separated by vbCr and fields separated by vbTab. Each row
	''' holds a type code, a default value with optional backslash settings, a caption and, for
	''' lists, the choices starting with "No Action". A previously chosen action in action_str
	''' narrows the album and track lists.
	''' </summary>
	Public Function ActionUI(ByVal action_str As String) As String
		Dim ownerstring As String = ""
		Dim AlbumOwner As String = ""
		Dim GenreOwner As String = ""
		Dim PlaylistOwner As String = ""
		Dim ConstValue As String = ""
		Dim name As String = ""
		Dim values() As String
		Dim items() As String
		Dim i As Integer
		Dim strArray As IDictionaryEnumerator
		Dim currentItem As DictionaryEntry
		Dim TrackOwner As String = ""
		Dim OwnerTrk As String = ""
		Dim ArtFilt As String = ""
		Dim AlbFilt As String = ""
		Dim PLtoChange As ActionUI_Priority

		PLtoChange = 0 ' - initialize

		ActionUI = ""
		ConstValue = "0"
		If action_str Is Nothing Then action_str = ""

		Try

			' The full artist, album, genre and playlist lists come from MusicApi's dictionaries,
			' skipping any value that contains "*Refresh".
			strArray = MusicApi.AllArtists.GetEnumerator()
			While (strArray.MoveNext())
				currentItem = CType(strArray.Current, DictionaryEntry)
				name = currentItem.Value
				If InStr(name, "*Refresh") = 0 Then
					If ownerstring = "" Then
						ownerstring = name
					Else
						ownerstring = ownerstring & vbTab & name
					End If
				End If
			End While

			ownerstring = vbTab & vbTab & CInt(1) & vbTab & ConstValue & vbTab & "Play Artist:" & vbTab & "No Action" & vbTab & ownerstring

			strArray = MusicApi.AllAlbums.GetEnumerator()
			While (strArray.MoveNext())
				currentItem = CType(strArray.Current, DictionaryEntry)
				name = currentItem.Value
				If InStr(name, "*Refresh") = 0 Then
					If AlbumOwner = "" Then
						AlbumOwner = name
					Else
						AlbumOwner = AlbumOwner & vbTab & name
					End If
				End If
			End While

			AlbumOwner = vbTab & vbTab & CInt(1) & vbTab & ConstValue & vbTab & "Play Album:" & vbTab & "No Action" & vbTab & AlbumOwner

			strArray = MusicApi.AllGenres.GetEnumerator()
			While (strArray.MoveNext())
				currentItem = CType(strArray.Current, DictionaryEntry)
				name = currentItem.Value
				If InStr(name, "*Refresh") = 0 Then
					If GenreOwner = "" Then
						GenreOwner = name
					Else
						GenreOwner = GenreOwner & vbTab & name
					End If
				End If
			End While

			GenreOwner = vbTab & vbTab & CInt(1) & vbTab & ConstValue & vbTab & "Play Genre:" & vbTab & "No Action" & vbTab & GenreOwner

			strArray = MusicApi.AllPlaylists.GetEnumerator()
			While (strArray.MoveNext())
				currentItem = CType(strArray.Current, DictionaryEntry)
				name = currentItem.Value
				If InStr(name, "*Refresh") = 0 Then
					If PlaylistOwner = "" Then
						PlaylistOwner = name
					Else
						PlaylistOwner = PlaylistOwner & vbTab & name
					End If
				End If
			End While
			PlaylistOwner = vbTab & vbTab & CInt(1) & vbTab & ConstValue & vbTab & "Play Playlist:" & vbTab & "No Action" & vbTab & PlaylistOwner

			' The track and track-contains rows start with the "\V=False" setting and no choices;
			' they change below only when action_str names a selection.
			TrackOwner = vbTab & vbTab & CInt(1) & vbTab & ConstValue & "\V=False" & vbTab & "Play Track:" & vbTab & "No Action"
			OwnerTrk = vbTab & vbTab & CInt(2) & vbTab & ConstValue & "\V=False" & vbTab & "or Track Contains:" & vbTab & "No Action"

			If action_str <> "" Then
				values = Split(action_str, Chr(2))
				' Needs at least 11 fields; indices 7 to 10 hold genre, artist, album and
				' playlist, matching the part enum.
				If UBound(values) >= 10 Then
					' Later tests overwrite earlier ones, so playlist wins over genre, genre over
					' album and album over artist. Example: with artist and album both chosen,
					' album is used; adding a playlist switches to playlist.
					If util.Valid(values(8)) Then 'Artist
						PLtoChange = ActionUI_Priority.artist
					End If
					If util.Valid(values(9)) Then 'Album
						PLtoChange = ActionUI_Priority.album
					End If
					If util.Valid(values(7)) Then 'Genre
						PLtoChange = ActionUI_Priority.genre
					End If
					If util.Valid(values(10)) Then 'Playlist
						PLtoChange = ActionUI_Priority.playlist
					End If

					' TrackOwner is emptied so that, when the chosen branch finds no tracks, the
					' test after the Select restores the empty track rows.
					ArtFilt = ""
					AlbFilt = ""
					TrackOwner = ""

					Select Case PLtoChange

						Case ActionUI_Priority.artist
							' Artist: the album list narrows to that artist's albums, and the
							' tracks are all of that artist's tracks.
							items = MusicApi.LibGetAlbums(values(8), "")
							AlbumOwner = ""
							For i = 0 To UBound(items)
								If Not (items(i) Is Nothing) AndAlso items(i).Trim <> "" Then
									If (AlbumOwner = "") Then
										AlbumOwner = items(i)
									Else
										AlbumOwner = AlbumOwner & vbTab & items(i)
									End If
								End If
							Next
							AlbumOwner = vbTab & vbTab & CInt(1) & vbTab & ConstValue & vbTab & "Play Album:" & vbTab & "No Action" & vbTab & AlbumOwner

							items = MusicApi.LibGetTracks(values(8), "", "")
							For i = 0 To UBound(items)
								If Not (items(i) Is Nothing) AndAlso items(i).Trim <> "" Then
									If (TrackOwner = "") Then
										TrackOwner = items(i)
									Else
										TrackOwner = TrackOwner & vbTab & items(i)
									End If
								End If
							Next

						Case ActionUI_Priority.album
							' Album: tracks come from the album alone because ArtFilt is still
							' empty; the album list narrows to the artist only when one is also
							' chosen.
							items = MusicApi.LibGetTracks(ArtFilt, values(9), "")
							For i = 0 To UBound(items)
								If Not (items(i) Is Nothing) AndAlso items(i).Trim <> "" Then
									If (TrackOwner = "") Then
										TrackOwner = items(i)
									Else
										TrackOwner = TrackOwner & vbTab & items(i)
									End If
								End If
							Next

							If (util.Valid(values(8))) Then
								items = MusicApi.LibGetAlbums(values(8), "")
								AlbumOwner = ""
								For i = 0 To UBound(items)
									If Not (items(i) Is Nothing) AndAlso items(i).Trim <> "" Then
										If (AlbumOwner = "") Then
											AlbumOwner = items(i)
										Else
											AlbumOwner = AlbumOwner & vbTab & items(i)
										End If
									End If
								Next
								AlbumOwner = vbTab & vbTab & CInt(1) & vbTab & ConstValue & vbTab & "Play Album:" & vbTab & "No Action" & vbTab & AlbumOwner
							End If

						Case ActionUI_Priority.genre
							If util.Valid(values(8)) Then
								ArtFilt = values(8)
							End If
							If util.Valid(values(9)) Then
								AlbFilt = values(9)
							End If

							' Genre: tracks are filtered by the genre together with any artist and
							' album that are also chosen.
							items = MusicApi.LibGetTracks(ArtFilt, AlbFilt, values(7))
							For i = 0 To UBound(items)
								If Not (items(i) Is Nothing) AndAlso items(i).Trim <> "" Then
									If (TrackOwner = "") Then
										TrackOwner = items(i)
									Else
										TrackOwner = TrackOwner & vbTab & items(i)
									End If
								End If
							Next

							If (util.Valid(values(8))) Then
								'Only go back and get users albums if an artist name was given
								items = MusicApi.LibGetAlbums(values(8), "")
								AlbumOwner = ""
								For i = 0 To UBound(items)
									If Not (items(i) Is Nothing) AndAlso items(i).Trim <> "" Then
										If (AlbumOwner = "") Then
											AlbumOwner = items(i)
										Else
											AlbumOwner = AlbumOwner & vbTab & items(i)
										End If
									End If
								Next
								AlbumOwner = vbTab & vbTab & CInt(1) & vbTab & ConstValue & vbTab & "Play Album:" & vbTab & "No Action" & vbTab & AlbumOwner
							End If

						Case ActionUI_Priority.playlist
							' Playlist: the tracks are the playlist's own, and a Nothing result
							' leaves the track rows empty.
							items = MusicApi.LibGetPlaylistTracks(values(10))

							If Not (items Is Nothing) Then
								For i = 0 To UBound(items)
									If Not (items(i) Is Nothing) AndAlso items(i).Trim <> "" Then
										If (TrackOwner = "") Then
											TrackOwner = items(i)
										Else
											TrackOwner = TrackOwner & vbTab & items(i)
										End If
									End If
								Next
							End If

					End Select

					' With no tracks the rows return to their initial form; otherwise the tracks
					' become the choices, and the contains row swaps "\V=False" for "\W=20" and
					' ends in a tab instead of "No Action".
					If (TrackOwner = "") Then
						TrackOwner = vbTab & vbTab & CInt(1) & vbTab & ConstValue & "\V=False" & vbTab & "Play Track:" & vbTab & "No Action"
						OwnerTrk = vbTab & vbTab & CInt(2) & vbTab & ConstValue & "\V=False" & vbTab & "or Track Contains:" & vbTab & "No Action"
					Else
						TrackOwner = vbTab & vbTab & CInt(1) & vbTab & ConstValue & vbTab & "Play Track:" & vbTab & "No Action" & vbTab & TrackOwner
						OwnerTrk = vbTab & vbTab & CInt(2) & vbTab & ConstValue & "\W=20" & vbTab & "or Track Contains:" & vbTab
					End If
				End If
			End If

			' Fixed rows come first in this order: player actions, volume, shuffle, repeat, URL
			' and an instruction line; after them come genre, artist, album, playlist, track and
			' track-contains.
			ConstValue = "0\N=True"
			ActionUI = "Media Player Actions" & vbTab & CInt(1) & vbTab & ConstValue & vbTab & "Player Actions:" & vbTab & "No Action" & vbTab & "Pause if Playing" & vbTab & "Resume if Paused" & vbTab & "Stop Playing" & vbTab & "Next Track" & vbTab & "Previous Track" & vbTab & "Play All Tracks" & vbCr

			ConstValue = "0\N=True"
			ActionUI = ActionUI & vbTab & vbTab & CInt(2) & vbTab & ConstValue & "\W=2" & vbTab & "Set Volume (0-100):" & vbTab & vbCr

			ActionUI = ActionUI & vbTab & vbTab & CInt(1) & vbTab & ConstValue & vbTab & "Set Shuffle:" & vbTab & "No Action" & vbTab & "Shuffled" & vbTab & "Ordered" & vbCr

			ConstValue = "0"
			ActionUI = ActionUI & vbTab & vbTab & CInt(1) & vbTab & ConstValue & vbTab & "Set Repeat:" & vbTab & "No Action" & vbTab & "Repeat Off" & vbTab & "Repeat One" & vbTab & "Repeat All" & vbCr

			ConstValue = "0"
			ActionUI = ActionUI & vbTab & vbTab & CInt(2) & vbTab & ConstValue & "\W=150" & vbTab & "Play URL:" & vbTab & vbCr

			'------------------------------- doing the control line -------------------------------------
			ConstValue = "0"
			ActionUI = ActionUI & vbTab & vbTab & CInt(5) & vbTab & ConstValue & vbTab & "<b>Select Artist, Album, Genre, or Playlist, then click Check Changes to update the list of tracks.</b>" & vbTab & vbCr


			ActionUI = ActionUI & GenreOwner & vbCr
			ActionUI = ActionUI & ownerstring & vbCr
			ActionUI = ActionUI & AlbumOwner & vbCr
			ActionUI = ActionUI & PlaylistOwner & vbCr
			ActionUI = ActionUI & TrackOwner & vbCr
			ActionUI = ActionUI & OwnerTrk

			' rev 4.0.0 - logic added above to fix bug that would occur if a genre/album/artist entity that is already
			' selected were selected again, not allowing the user to 'deselect' the selection because the current
			' selections would not be active and the future selection(s) would take over when control refreshed.

			' rev 3.0.9 - changes made above to allow for playlist entries in the playlist category to be displayed

		Catch ex As Exception
			hs.WriteLog("Media Player", "Error building action (" & Erl().ToString & "): " & ex.Message)
		End Try

	End Function

	''' <summary>
	''' Field positions in the Chr(2)-split action string, read by TriggerAction, ActionUIFormat and
	''' ValidateActionUI; ActionUI reads positions 7 to 10 by literal index.
	''' </summary>
	Public Enum part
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
	''' Picks which selection narrows the lists in ActionUI; PLtoChange starts at 0, which matches
	''' no member, so when nothing is chosen no branch runs.
	''' </summary>
	Private Enum ActionUI_Priority As Integer
		playlist = 1
		genre = 2
		album = 3
		artist = 4
	End Enum

	Public Sub TriggerAction(ByVal actionstr As String)
		Dim values() As String
		Dim vol As Integer

		Try
			values = Split(actionstr, Chr(2))
			' A delimited string with fewer than 12 fields is rejected with a log entry.
			If InStr(actionstr, Chr(2)) > 0 Then
				If UBound(values) < 11 Then
					hs.WriteLog("Media Player Error", "Cannot run Media Player actions in this event - actions are invalid.")
					Exit Sub
				End If
			End If

			' Steps run in sequence: one player control, then volume, shuffle and repeat, which
			' can be combined freely, then at most one play request below.
			Select Case values(CInt(part.player_control))
				Case "Enable Visualizations"
					MusicApi.PlayerControl(player_control_values.player_enable_visuals)
				Case "Disable Visualizations"
					MusicApi.PlayerControl(player_control_values.player_hide_video)
				Case "Pause if Playing"
					' Pause is sent only while the player is running (not stopped or paused) and
					' resume only from paused, so repeating either action has no further effect.
					If MusicApi.PlayerState <> player_state_values.stopped And MusicApi.PlayerState <> player_state_values.paused Then
						ButtonPress("Pause")
					End If
				Case "Resume if Paused"
					If MusicApi.PlayerState = player_state_values.paused Then
						ButtonPress("Resume")
					End If
				Case "Stop Playing"
					ButtonPress("Stop")
				Case "Next Track"
					ButtonPress("Next")
				Case "Previous Track"
					ButtonPress("Previous")
				Case "Play All Tracks"
					MusicApi.PlayMusicEx(player_selections.All_Tracks, "", "", "", "", "", False, False, "", "", "")
			End Select

			If Not values(CInt(part.volume_set)) Is Nothing AndAlso Len(values(CInt(part.volume_set)).Trim) > 0 Then	' Set volume
				' Val reads the leading number, so "75" sets 75 and non-numeric text sets 0; the
				' 0–100 range is checked in ValidateActionUI, not here, and errors from the setter
				' are ignored.
				vol = Val(values(CInt(part.volume_set)).Trim)
				Try
					MusicApi.Volume = vol
				Catch ex As Exception
				End Try
			End If

			If Not values(CInt(part.shuffle_set)) Is Nothing AndAlso Len(values(CInt(part.shuffle_set)).Trim) > 0 AndAlso values(CInt(part.shuffle_set)) <> "No Action" Then
				Select Case values(CInt(part.shuffle_set)).Trim.ToUpper
					Case "SHUFFLED"
						' Unlike ButtonPress, shuffle and repeat set here are not saved to
						' mediaplayer.ini.
						MusicApi.Shuffle = 1
					Case "ORDERED"
						MusicApi.Shuffle = 2
				End Select
			End If

			If Not values(CInt(part.repeat_set)) Is Nothing AndAlso Len(values(CInt(part.repeat_set)).Trim) > 0 AndAlso values(CInt(part.repeat_set)) <> "No Action" Then
				Select Case values(CInt(part.repeat_set)).Trim.ToUpper
					Case "REPEAT OFF"
						MusicApi.Repeat = repeat_modes.repeat_off
					Case "REPEAT ONE"
						MusicApi.Repeat = repeat_modes.repeat_one
					Case "REPEAT ALL"
						MusicApi.Repeat = repeat_modes.repeat_all
				End Select
			End If



			'simple stream play
			If util.Valid(values(CInt(part.play_url))) Then
				' A URL takes priority over every library selection and ends the action.
				MusicApi.PlayMusic("", "", "", "", "", values(CInt(part.play_url)), "", "")
				Exit Sub
			End If

			' 4.0.0 - Updated for track matching function

			If util.Valid(values(CInt(part.track))) Or util.Valid(values(CInt(part.trackmatch))) Then

				If util.Valid(values(CInt(part.playlist))) Then
					If util.Valid(values(CInt(part.trackmatch))) Then
						' Contains and exact matching use the same selections: the contains form
						' passes the match text with True as the eighth argument, the exact form
						' the track name with False. Source order is playlist, artist with album,
						' artist, then album; with only a genre no call is made.
						MusicApi.PlayMusicEx(player_selections.Playlist_Track, values(CInt(part.trackmatch)), "", "", values(CInt(part.playlist)), "", False, True, "", "", "")
					Else
						MusicApi.PlayMusicEx(player_selections.Playlist_Track, values(CInt(part.track)), "", "", values(CInt(part.playlist)), "", False, False, "", "", "")
					End If
				ElseIf util.Valid(values(CInt(part.artist))) And util.Valid(values(CInt(part.album))) Then
					If util.Valid(values(CInt(part.trackmatch))) Then
						MusicApi.PlayMusicEx(player_selections.Artist_Album_Track, values(CInt(part.trackmatch)), values(CInt(part.album)), values(CInt(part.artist)), "", "", False, True, "", "", "")
					Else
						MusicApi.PlayMusicEx(player_selections.Artist_Album_Track, values(CInt(part.track)), values(CInt(part.album)), values(CInt(part.artist)), "", "", False, False, "", "", "")
					End If
				ElseIf util.Valid(values(CInt(part.artist))) Then
					If util.Valid(values(CInt(part.trackmatch))) Then
						MusicApi.PlayMusicEx(player_selections.Artist_Track, values(CInt(part.trackmatch)), "", values(CInt(part.artist)), "", "", False, True, "", "", "")
					Else
						MusicApi.PlayMusicEx(player_selections.Artist_Track, values(CInt(part.track)), "", values(CInt(part.artist)), "", "", False, False, "", "", "")
					End If
				ElseIf util.Valid(values(CInt(part.album))) Then
					If util.Valid(values(CInt(part.trackmatch))) Then
						MusicApi.PlayMusicEx(player_selections.Album_Track, values(CInt(part.trackmatch)), values(CInt(part.album)), "", "", "", False, True, "", "", "")
					Else
						MusicApi.PlayMusicEx(player_selections.Album_Track, values(CInt(part.track)), values(CInt(part.album)), "", "", "", False, False, "", "", "")
					End If
				End If



				' The action ends here even when none of the branches above played anything.
				Exit Sub
			End If

			'playlist
			If util.Valid(values(CInt(part.playlist))) Then
				' Without a track, the first selection that is set is played, in this order:
				' playlist, artist with album, album alone, artist alone, genre.
				MusicApi.PlayMusicEx(player_selections.Playlist, "", "", "", values(CInt(part.playlist)), "", False, False, "", "", "")
				Exit Sub
			End If

			'album
			If util.Valid(values(CInt(part.album))) And util.Valid(values(CInt(part.artist))) Then
				MusicApi.PlayMusicEx(player_selections.Artist_Album, "", values(CInt(part.album)), values(CInt(part.artist)), "", "", False, False, "", "", "")
				Exit Sub
			Else
				If util.Valid(values(CInt(part.album))) Then
					MusicApi.PlayMusicEx(player_selections.Album, "", values(CInt(part.album)), "", "", "", False, False, "", "", "")
					Exit Sub
				End If

				'artist
				If util.Valid(values(CInt(part.artist))) Then
					MusicApi.PlayMusicEx(player_selections.Artist, "", "", values(CInt(part.artist)), "", "", False, False, "", "", "")
					Exit Sub
				End If
			End If

			'genre
			If util.Valid(values(CInt(part.genre))) Then
				MusicApi.PlayMusicEx(player_selections.Genre, "", "", "", "", values(CInt(part.genre)), False, False, "", "", "")
				Exit Sub
			End If

		Catch ex As Exception
			hs.WriteLog("Media Player", "Error executing action: " & ex.Message)
		End Try
	End Sub

	Public Function ActionUIFormat(ByVal action As String) As String
		Dim s As String = ""
		Try
			s = ""
			' Builds an HTML summary of a saved action from the same field positions TriggerAction
			' uses, joining lines with <br>.
			Dim deviceData() As String = Split(action, Chr(2))
			If (deviceData(2) <> "") And (deviceData(2) <> "No Action") Then
				s = "Player Action: " & deviceData(2)
			End If

			' Code put in place to validate the value entered by the user prior to commencing.
			If Not deviceData(3) Is Nothing AndAlso Len(deviceData(3).Trim) > 0 Then	' Set volume
				Dim vol As Integer = Val(deviceData(3).Trim)
				If s <> "" Then s &= "<br>"
				' An out-of-range volume is still shown, marked invalid, instead of being dropped.
				If (vol >= 0 And vol <= 100) Then
					s = s & "Set volume to " & vol.ToString
				Else
					s = s & "(Invalid Volume Setting: " & deviceData(3) & ")"
				End If
			End If

			If Not deviceData(4) Is Nothing AndAlso Len(deviceData(4).Trim) > 0 AndAlso deviceData(4) <> "No Action" Then
				If s <> "" Then s &= "<br>"
				s = s & "Set shuffle to " & deviceData(4)
			End If
			If Not deviceData(5) Is Nothing AndAlso Len(deviceData(5).Trim) > 0 AndAlso deviceData(5) <> "No Action" Then
				If s <> "" Then s &= "<br>"
				s = s & "Set repeat to " & deviceData(5)
			End If

			' A URL suppresses the library description, matching TriggerAction, which plays only
			' the URL.
			If (deviceData(6) = "") = False Then
				If s <> "" Then s &= "<br>"
				s = s & "Play URL: " & deviceData(6)
			Else
				If util.Valid(deviceData(CInt(part.track))) Or util.Valid(deviceData(CInt(part.trackmatch))) Then
					If s <> "" Then s &= "<br>"
					If util.Valid(deviceData(CInt(part.track))) Then
						s = s & "Play Track " & deviceData(CInt(part.track))
					Else
						s = s & "Play Tracks Containing " & deviceData(CInt(part.trackmatch))
					End If
					' Only one source is named, tested in the order playlist, album, artist.
					If deviceData(CInt(part.playlist)) <> "" And deviceData(CInt(part.playlist)) <> "No Action" Then
						s = s & "<br>of playlist " & deviceData(CInt(part.playlist))
					ElseIf deviceData(CInt(part.album)) <> "" And deviceData(CInt(part.album)) <> "No Action" Then
						s = s & "<br>from the album " & deviceData(CInt(part.album))
					ElseIf deviceData(CInt(part.artist)) <> "" And deviceData(CInt(part.artist)) <> "No Action" Then
						s = s & "<br>by " & deviceData(CInt(part.artist))
					End If
				Else
					' The first library line begins with "Play " and later lines are indented by
					' seven non-breaking spaces to sit under it, while a genre line always reads
					' "Play Genre". Example: artist A with album B gives "Play Artist A", then an
					' indented "Album B".
					Dim ind As String = "Play "
					If util.Valid(deviceData(CInt(part.genre))) Then
						If s <> "" Then s &= "<br>"
						s = s & "Play Genre " & deviceData(CInt(part.genre))
						ind = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"
					End If
					If util.Valid(deviceData(CInt(part.artist))) Then
						If s <> "" Then s &= "<br>"
						s = s & ind & "Artist " & deviceData(CInt(part.artist))
						ind = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"
					End If
					If util.Valid(deviceData(CInt(part.album))) Then
						If s <> "" Then s &= "<br>"
						s = s & ind & "Album " & deviceData(CInt(part.album))
						ind = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"
					End If
					If util.Valid(deviceData(CInt(part.playlist))) Then
						If s <> "" Then s &= "<br>"
						s = s & ind & "Playlist " & deviceData(CInt(part.playlist))
						ind = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"
					End If
				End If
			End If

		Catch ex As Exception
			hs.WriteLog("Media Player", "Error in ActionUIFormat: " & ex.Message)
		End Try

		Return s
	End Function

	Public Function ValidateActionUI(ByVal actionstr As String) As String

		Try
			' Returns an empty string for an acceptable action and an error message otherwise;
			' input that is null, has no Chr(2) or has fewer than four fields passes unchecked.
			If actionstr Is Nothing Then Return ""

			If actionstr.Contains(Chr(2)) = False Then Return ""

			Dim values() As String = Split(actionstr, Chr(2))

			If UBound(values) < 3 Then Return ""

			If Not values(3) Is Nothing AndAlso Len(values(3).Trim) > 0 Then	' Set volume
				' Same Val parsing as TriggerAction: "150" returns the invalid-volume message,
				' while "abc" reads as 0 and passes.
				Dim vol As Integer = Val(values(3).Trim)
				If (vol >= 0 And vol <= 100) = False Then
					Return "Invalid Volume Setting: " & values(3)
				End If
			End If

			' Refuses a track and a track-contains value together, because TriggerAction would act
			' on the contains value alone.
			If util.Valid(values(CInt(part.track))) = True And util.Valid(values(CInt(part.trackmatch))) = True Then
				Return "You cannot specify a track and a track contains value.  Please choose only one."
			End If

			Return ""


		Catch ex As Exception
			hs.WriteLog("Media Player", "Error in ValidateActionUI: " & ex.Message)
		End Try

		Return ""

	End Function

	Public Function SupportsTriggerUI() As Boolean
		Return True
	End Function

	Public Function TriggerUI(ByVal trig_str As String) As String
		Dim constValue As String = "0"
		' Offers five trigger names; the chosen one comes back as field 2 of the trigger string,
		' which TriggerUIFormat displays and DeviceTrigger builds for CheckTrigger.
		TriggerUI = "Media Player Trigger" & vbTab & CInt(1) & vbTab & constValue & vbTab & "Select Media Player Trigger:" & vbTab & "Track Change" & vbTab & "Player Stop" & vbTab & "Playlist Change" & vbTab & "Player Paused" & vbTab & "Player Start Playing"
	End Function

	Public Function TriggerUIFormat(ByVal trig As String) As String
		Dim s As String
		Try
			Dim deviceData() As String = Split(trig, Chr(2))
			s = deviceData(2)
		Catch ex As Exception
			hs.WriteLog("Media Player", "Error in TriggerUIFormat: " & ex.Message)
			Return ""
		End Try
		Return s
	End Function

	'############################################################################
	' Raise a media player trigger (i/e when a track is played)
	'############################################################################
	Private Sub DeviceTrigger(ByVal trig_name As String)
		Dim ok As Boolean
		Dim str As String

		Try
			'"Media Player", "Media Player Trigger", "Track Change"
			str = "Media Player" & Chr(2) & "Media Player Trigger" & Chr(2) & trig_name
			' The string mirrors a stored trigger, with the plug-in name, trigger type and trigger
			' name in field 2; the result of CheckTrigger is not used, and failures are only
			' logged.
			ok = callback.CheckTrigger(str)
		Catch ex As Exception
			hs.WriteLog("Media Player", "Error in DeviceTrigger: " & ex.Message)
		End Try
		Return
	End Sub

    Public Function GenPage(ByVal lnk As String) As String
        Dim s As String
        ' The same configuration page is returned whatever link is passed.
        s = BuildPage()
        Return s
    End Function

    Private Function BuildPage() As String
        Dim s As New StringBuilder
        ' Yes/True sits at index 0 and No/False at index 1, so each dropdown selects 0 when its
        ' flag is True.
        Dim pagepair(1) As util.pair
        pagepair(0).name = "Yes"
		pagepair(0).value = "True"
        pagepair(1).name = "No"
		pagepair(1).value = "False"

        ' when a web page fails to load, this thing goes sort of crazy - better handling required here
        On Error Resume Next

        ' With On Error Resume Next in force, a failing append is skipped and the rest of the page
        ' is still returned.
        s.Append("<form method=""post"">" & vbCrLf)
        s.Append("<p><h3>")
        s.Append("Media Player Configuration")
        s.Append("<hr noshade>")
        s.Append("</p>" & vbCrLf & "</h3>")
		s.Append(util.AddHidden("ref_page", "Media_Player_config"))  ' So I know the page to return to

		' These field names are the keys PagePut looks for, so renaming one needs the matching
		' change there.
		s.Append(util.FormTextBox("<br>Voice Command pre-pend for Play Artist voice command:", "artistvr", artistvr, 40))
		s.Append(util.FormTextBox("<br>Voice Command pre-pend for Play Album voice command:", "albumvr", albumvr, 40))
		s.Append(util.FormTextBox("<br>Voice Command pre-pend for Play Genre voice command:", "genrevr", genrevr, 40))
		s.Append(util.FormTextBox("<br>Voice Command pre-pend for Play Playlist voice command:", "playlistvr", playlistvr, 40))
		s.Append(util.FormTextBox("<br>Voice Command pre-pend for Player controls:", "playercontrolsvr", playercontrolsvr, 40))
		s.Append(util.FormTextBox("<br>Width of screen used for viewing media page:", "screenwidth", screenwidth, 40))
		s.Append("<br><br>")
		s.Append("Detect database changes and re-load library as needed? ")
		' The posted names DetectDatabaseChanges and EnableVRCommands must match PagePut exactly,
		' while PLDupes and ExtendedStatus are compared there without regard to case.
		s.Append(util.FormDropDown("", "DetectDatabaseChanges", pagepair, 2, CShort(IIf(gDetectDatabaseChanges = True, 0, 1)), False))
		s.Append("<br>")
		s.Append("Enable VR commands? ")
		s.Append(util.FormDropDown("", "EnableVRCommands", pagepair, 2, CShort(IIf(gEnableVRCommands = True, 0, 1)), False))
		s.Append("<br>")
		s.Append("When sorting the playlist, eliminate duplicate track names? ")
		s.Append(util.FormDropDown("", "PLDupes", pagepair, 2, CShort(IIf(bNoPLDupes = True, 0, 1)), False))
		s.Append("<br>")
		s.Append("Use additional status devices to display extended status information? ")
		s.Append(util.FormDropDown("", "ExtendedStatus", pagepair, 2, CShort(IIf(bExtendedStatus = True, 0, 1)), False))
		s.Append("<br><br>")
		s.Append(util.FormButton("button", "Save", "")) 'When the user clicks this button, the value of the button is passed as the 1st thing into the pageput sub
		s.Append("<br><br><a href=""mediaplayer/help/help.htm"" target=""_blank"">Help</a>")
        s.Append("</form>" & vbCrLf)
        Return s.ToString
    End Function

	Public Function PagePut(ByVal data As String) As String
		Dim s As String
		Dim value As String
		Dim name As String
		Dim i As Integer
		Dim j As Integer

		Try
			' GetFormData fills the shared tPair array and lPairs count. Nothing is saved unless
			' the posted pairs include button=Save, and then every pair is scanned again and
			' stored.
			GetFormData(data)
			For i = 0 To lPairs - 1
				name = tPair(i).name
				Select Case name
					Case "button"
						value = tPair(i).value
						Select Case value
							Case "Save"
								' This is where your code goes to save the values on the Configuration page
								For j = 0 To lPairs - 1
									If tPair(j).name = "artistvr" Then
										' Text fields are URL-decoded before being kept in memory
										' and written to the INI file.
										s = UrlDecode(tPair(j).value)
										artistvr = s
										hs.SaveINISetting("Settings", "artistvr", s, "mediaplayer.ini")
									End If
									If tPair(j).name = "albumvr" Then
										s = UrlDecode(tPair(j).value)
										albumvr = s
										hs.SaveINISetting("Settings", "albumvr", s, "mediaplayer.ini")
									End If
									If tPair(j).name = "genrevr" Then
										s = UrlDecode(tPair(j).value)
										genrevr = s
										hs.SaveINISetting("Settings", "genrevr", s, "mediaplayer.ini")
									End If
									If tPair(j).name = "playlistvr" Then
										s = UrlDecode(tPair(j).value)
										playlistvr = s
										hs.SaveINISetting("Settings", "playlistvr", s, "mediaplayer.ini")
									End If
									If tPair(j).name = "playercontrolsvr" Then
										s = UrlDecode(tPair(j).value)
										playercontrolsvr = s
										hs.SaveINISetting("Settings", "playercontrolsvr", s, "mediaplayer.ini")
									End If
									If tPair(j).name = "screenwidth" Then
										s = UrlDecode(tPair(j).value)
										screenwidth = s
										hs.SaveINISetting("Display", "screenwidth", s, "settings.ini")
									End If

									' The "True"/"False" text from the dropdown is converted to
									' the Boolean flag on assignment and is also pushed into
									' MusicApi.
									If tPair(j).name.Trim.ToUpper() = "PLDUPES" Then
										bNoPLDupes = tPair(j).value.Trim
										hs.SaveINISetting("Settings", "NoPLDupes", bNoPLDupes.ToString, "mediaplayer.ini")

										If Not MusicApi Is Nothing Then
											MusicApi.bNoPLDupes = bNoPLDupes
										End If
									End If

									If tPair(j).name = "DetectDatabaseChanges" Then
										gDetectDatabaseChanges = tPair(j).value.Trim
										hs.SaveINISetting("Settings", "gDetectDatabaseChanges", gDetectDatabaseChanges.ToString, "mediaplayer.ini")
									End If

									If tPair(j).name = "EnableVRCommands" Then
										gEnableVRCommands = tPair(j).value.Trim
										hs.SaveINISetting("Settings", "gEnableVRCommands", gEnableVRCommands.ToString, "mediaplayer.ini")
									End If

									' Switching ExtendedStatus does not add or remove device 6
									' here; at the next InitIO, CreateDevices finds a count that
									' no longer matches and rebuilds the set.
									If tPair(j).name.Trim.ToUpper() = "EXTENDEDSTATUS" Then
										bExtendedStatus = tPair(j).value.Trim
										hs.SaveINISetting("Settings", "ExtendedStatus", bExtendedStatus.ToString, "mediaplayer.ini")
									End If

									If tPair(j).name = "load_message" Then
										MusicApi.load_message = tPair(j).value.Trim
										hs.SaveINISetting("Settings", "load_message", MusicApi.load_message.ToString, "mediaplayer.ini")
									End If

									If tPair(j).name = "load_message_interval" Then
										s = UrlDecode(tPair(j).value)
										' CInt of non-numeric text throws, which ends the save
										' with an empty result, leaving later pairs unsaved and
										' UpdateEvents uncalled.
										MusicApi.load_message_interval = CInt(s)
										hs.SaveINISetting("Settings", "load_message_interval", s.ToString, "mediaplayer.ini")
									End If

								Next
						End Select
				End Select
			Next

			MusicApi.UpdateEvents()

			' Returned only when the whole loop and UpdateEvents succeed.
			s = "<br><b>Configuration Saved</b><br>"

		Catch ex As Exception
			hs.WriteLog("Media Player", "Error in PagePut: " & ex.Message)
			Return ""
		End Try

		Return s
	End Function

	Private Sub MusicApi_DeviceTrigger(ByVal trigger_name As String) Handles MusicApi.DeviceTrigger
		Try
			DeviceTrigger(trigger_name)
		Catch ex As Exception
			hs.WriteLog("Media Player", "Error in MusicApi_DeviceTrigger: " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Disabled during the work so a slow library reload cannot overlap the next tick, and
	''' re-enabled after the Try so an error does not stop polling; while gLoading is set, nothing
	''' is checked or refreshed.
	''' </summary>
	Private Sub TmrStatus_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TmrStatus.Tick
		TmrStatus.Enabled = False
		Try
			If gLoading = False Then
				If (gDetectDatabaseChanges = True) Then
					If (MusicApi.CheckLibChange() = True) Then
						hs.WriteLog("Media Player", "A change to the main library has been detected, re-loading...")
						MusicApi.ReloadLibrary()
					End If
				End If
				UpdatePlayerStatus()
			End If
		Catch ex As Exception
			hs.WriteLog("Media Player", "Error in TmrStatus Tick: " & ex.Message)
		End Try
		TmrStatus.Enabled = True
	End Sub

	Public Function ConditionUI(ByRef cond_num As Short) As String
		Dim constValue As String = "0"
		Dim s As New StringBuilder

		' Only condition 1 exists, a status list of Playing, Paused and Stopped; any other number
		' returns an empty string.
		Select Case cond_num
			Case 1
				s.Append("Status")
				s.Append(vbTab & CInt(1) & vbTab & constValue & vbTab)
				s.Append("Media Player Status")
				s.Append(vbTab & "Playing" & vbTab & "Paused" & vbTab & "Stopped")
				Return s.ToString
		End Select
		Return ""
	End Function

	Public Function ConditionUIFormat(ByRef cond_str As String) As String
		Dim s() As String

		If cond_str Is Nothing Then Return "Error, bad condition string passed to ConditionUIFormat"
		If InStr(cond_str, Chr(2)) = 0 Then Return "Error, bad condition string passed to ConditionUIFormat"
		s = Split(cond_str, Chr(2))

		' Field 1 names the condition and field 2 holds the chosen state.
		Select Case s(1)
			Case "Status"
				Return "Status for Media Player is " & s(2)
		End Select
		Return "Invalid/Unknown condition string passed to ConditionUIFormat."
	End Function

	Public Function ConditionCheck(ByRef cond_str As String) As Boolean
		' Return True if the condition is met for cond as a string with delimiters. Return False if the
		' condition isn't met, or this is an unknown or invalid condition.

		Dim cond() As String
		Dim stat As Boolean = False

		If cond_str Is Nothing Then Return stat		' bad condition string
		If InStr(cond_str, Chr(2)) = 0 Then Return stat		' bad condition string

		cond = Split(cond_str, Chr(2))

		' Playing matches only the playing state, so forwarding or rewinding make every choice
		' return False, as do unknown fields.
		Select Case cond(1)
			Case "Status"
				Select Case cond(2)
					Case "Playing"
						If MusicApi.PlayerState = player_state_values.playing Then Return True
					Case "Paused"
						If MusicApi.PlayerState = player_state_values.paused Then Return True
					Case "Stopped"
						If MusicApi.PlayerState = player_state_values.stopped Then Return True
				End Select
		End Select

		Return stat
	End Function

	Public ReadOnly Property SupportsConditionUI() As Boolean
		'indicates whether this plug-in supports a condition user interface for creating custom conditions
		' if your plug-in returns True,  three functions will be called to support the condition ui (ConditionUI,
		'ConditionUIFormat and ConditionCheck)
		' if your plug-in returns false, these three functions will not be called for you.
		Get
			Return True
		End Get
	End Property

End Class
