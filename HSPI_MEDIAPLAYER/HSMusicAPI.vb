Imports System.Collections.Generic
Imports System.Linq
Imports System.Diagnostics

<Serializable()>
Partial Public Class HSMusicAPI
  Inherits MarshalByRefObject

  'Main api class.
  Private WithEvents mpapp As AxWMPLib.AxWindowsMediaPlayer


  '/////////////////////////////////////////////////////
  'Implement notify functions for when the state of the 
  'player changes.
  Public Event TrackPlay As TrackPlayEventHandler
  Public Event PlayChangeNotify As PlayChangeNotifyEventHandler
  Public Event DeviceTrigger As DeviceTriggerEventHandler

  'Found on MSDN site for searching windows media player collection
  Private gPlayerPaused As Boolean ' track player paused status for updating play mode image

  Private PauseCheckThread As Threading.Thread

  Public LastPlay As LastMusic
  Private CurrentTrackIndex As Integer
  Private HSPlaying As Boolean

  Private gLoading As Boolean

  Private gLibSize As Integer
  Private gRepeatMode As repeat_modes
  Private gShuffle As Integer

  Dim MPAPPQ As Queue  ' the synchronized real queue object
  Dim MPAPPThread As Threading.Thread


  Private InitDone As Boolean

  Private gCurrentStreamTitle As String
  Private gCurrentTrack As String
  Private gPlayerMute As Boolean
  Private gCurrentAlbum As String
  Private gCurrentArtist As String
  Private gCurrentMediaSourceURL As String
  Private gCurrentMediaCollectionID As String

  Private mvarAPIInstance As Integer

  Private mpform As MPForm

  Friend Function Init() As String
    Try
      MPAPPThread = New Threading.Thread(AddressOf MPAppThreadProc)
      MPAPPThread.Name = "Media Player Access"
      ' The ActiveX player control must be created and used on an STA thread, so every player call
      ' goes through this one thread.
      MPAPPThread.SetApartmentState(Threading.ApartmentState.STA)
      MPAPPThread.Start()
    Catch ex As Exception
      hs.WriteLog("Media Player", "Error creating Media Player thread: " & ex.Message)
    End Try


    ' This always returns an empty string. A thread start failure is only logged.
    Return ""
  End Function

  Public ReadOnly Property APIInstance() As Integer

    Get
      Return mvarAPIInstance
    End Get
  End Property

  Public ReadOnly Property APIName() As String

    Get
      Return mvarAPIName
    End Get
  End Property

  Public Property CurrentAlbumArtPath() As String

    Get

      Return Me.Item(hs.GetAppPath & "\html\MediaPlayer\images\")
    End Get
    Set(ByVal Value As String)

    End Set
  End Property



  Private Sub PlayChangeNotifyCallback(ByVal ChangeType As player_status_change)
    ' Exceptions from subscribers are swallowed so a failing handler cannot break the status
    ' update or the player loop.
    Try
      RaiseEvent PlayChangeNotify(ChangeType, Me)
    Catch

    End Try
  End Sub


  '///////////////////////////////////////////
  ' Add a item to the active queue for sending to MP.
  ' This function does not wait for completion.  It 
  ' will fire up the queue if necessary

  Private Function QueueItem(ByRef mp_item As MPAPPQItem) As Boolean

    ' check to see if the environment is coherent

    If Me.MPAPPQ Is Nothing Then
      ' Before the player thread creates the queue, the item is dropped and False is returned,
      ' so a waiting caller does not wait for it.
      hs.WriteLog("Media Player", "Warning, command not queued because the player is not ready: " & mp_item.command.ToString)
      Return False
    End If

    Me.MPAPPQ.Enqueue(mp_item)
    Return True

  End Function

  '///////////////////////////////////////////////
  ' Enqueue a single command to MP and wait for the
  ' queue.
  Private Sub QueueAndWaitForMPQueue(ByRef mp_item As MPAPPQItem)
    ' check to see if we are re-entrant, if so disposition it now

    If Threading.Thread.CurrentThread.Name = Me.MPAPPThread.Name Then
      Me.HandleQueueItem(mp_item)
      Return
    End If

    ' otherwise go ahead and enqueue the item and wait

    Dim Ws As New Stopwatch
    If Not Me.QueueItem(mp_item) Then Return
    Ws.Start()
    Do
      Threading.Thread.Sleep(10)
      ' The caller's own message pump keeps running while it waits for the player thread to set
      ' done.
      Application.DoEvents()
      ' After 20000 ms the caller stops waiting, but the command stays queued and may still run
      ' later.
      If Ws.ElapsedMilliseconds > 20000 Then ' timeout after 20 seconds
        hs.writelog("Media Player", "Warning, queued command did not complete due to timeout: " & mp_item.command.ToString)
        Exit Do
      End If

    Loop Until mp_item.done

  End Sub

  Private Sub MPAppThreadProc()
    '/////////////////////////////////////////////////////
    ' This procedure is the main tread that launched
    ' and  then solely manipulates the mpapp object, other threads 
    ' must require that this thread either launch a procedure or 
    ' an event on the external thread

    mpform = New MPForm
    hs.WriteLog("Media Player", "MPAppThreadProc start")

    Try
     
      mpapp = mpform.AxWindowsMediaPlayer1

      ' Must have WMP version 11 or latter installed
      Dim wmp_version As New Version(Me.mpapp.versionInfo)
      If wmp_version.Major < 11 Then
        hs.Writelog("Media Player", "This plug-in requires Windows Media Player 11 or later, cannot continue loading the plug-in.")
        ' InitDone is set even on failure. The thread then ends without creating the queue, so
        ' later commands are never run.
        InitDone = True
        Return
      End If
    Catch ex As Exception
      hs.WriteLog("Media Player", "Error initializing Media Player, either Windows Media Player is not installed or the Windows Media Player application is not running.")
      InitDone = True
      Return
    End Try

    Me.ReloadLib()

    '''''''''''''''''''''''''''''''''Last Songs Played''''''''''''''''''''''''''''''''''''
    Try

      Me.LastPlay.Album = hs.GetINISetting("Last Play", "Album", "", "mediaplayer.ini")
      Me.LastPlay.Artist = hs.GetINISetting("Last Play", "Artist", "", "mediaplayer.ini")
      Me.LastPlay.Genre = hs.GetINISetting("Last Play", "Genre", "", "mediaplayer.ini")
      Me.LastPlay.Playlist = hs.GetINISetting("Last Play", "Playlist", "", "mediaplayer.ini")
      Me.LastPlay.Track = hs.GetINISetting("Last Play", "Track", "", "mediaplayer.ini")
      Me.LastPlay.iMode = Trim(hs.GetINISetting("Last Play", "Mode", "-1", "mediaplayer.ini"))
      Me.LastFP = Trim(hs.GetINISetting("Last Play", "LastFP", "0", "mediaplayer.ini"))

    Catch ex As Exception

      ' A failed settings read still marks init done and carries on with whatever LastPlay fields
      ' were already read.
      Me.InitDone = True

    End Try

    Try

      If Me.mpapp.playState = WMPLib.WMPPlayState.wmppsPlaying Then
        Me.CurrentAlbumArtPath = Me.Item(hs.GetAppPath & "\html\MediaPlayer\images\")
      End If

    Catch ex As Exception
      Me.InitDone = True
    End Try

    ' gRepeatMode is seeded from the player's own loop setting, then replaced by the saved value,
    ' which defaults to 0.
    If mpapp.settings.getMode("loop") Then
      gRepeatMode = repeat_modes.repeat_all
    Else
      gRepeatMode = repeat_modes.repeat_off
    End If
    Try
      Me.Repeat = Val(hs.GetINISetting("Settings", "gRepeatMode", "0", "mediaplayer.ini"))
    Catch ex As Exception
    End Try

    Try
      ' The shuffle setting defaults to "1" when none is saved.
      Me.Shuffle = Trim(hs.GetINISetting("Settings", "gShuffle", "1", "mediaplayer.ini"))
    Catch ex As Exception
    End Try
    ' InitDone is set before the queue exists. Commands queued between this point and the queue's
    ' creation are dropped.
    Me.InitDone = True

    ' lanuch the queue
    Me.MPAPPQ = Queue.Synchronized(Me.MPAPPQ_Real)


    ' launch and manage the player
    Dim MPAPPQCmd As MPAPPQItem
    Dim bMPAPPQHasItems As Boolean
    Dim player_status As Integer
    Dim sw As New Stopwatch
    sw.Start()
    ' This loop never exits. Exceptions are swallowed so that one failing command or status read
    ' does not stop the player thread.
    While (1)
      Try
        'this loops as fast as possible with a delay, the idea is to prevent too much dedicated looping but try to
        'maintain as close to a 10ms interval (of actual context switching time in OS) as possible so that sending http commands
        'to mediaplayer is as close to 'realtime' as possible (you can only get 60fps on a screen so it doesn't need to be that fast
        'but as quick as we can is definitely a better experience.
        Threading.Thread.Sleep(10)
        ' Pumping messages here lets the ActiveX control raise PlayStateChange and process queued
        ' work on this thread.
        Application.DoEvents()
        If MPAPPQ.Count > 0 Then
          ' The whole queue is drained each pass, in enqueue order.
          Do
            MPAPPQCmd = MPAPPQ.Dequeue
            Me.HandleQueueItem(MPAPPQCmd)
          Loop While (MPAPPQ.Count > 0)
          bMPAPPQHasItems = True
        Else
          bMPAPPQHasItems = False
        End If

        'all we want to do with this is when we get a message from mediaplayer tell HS that something playing has changed
        'this allows the GUI (web gui in my mediaplayer) to be updated in a timely manner (like not 4 seconds or whatever like its set to now)

        If sw.ElapsedMilliseconds >= 2000 Or bMPAPPQHasItems Or CInt(mpapp.playState) <> player_status Then
          player_status = CInt(mpapp.playState)
          UpdatePlayerStatus()
          sw.Reset()
          sw.Start()
        End If
      Catch ex As Exception
      End Try

    End While

  End Sub

  Private Sub UpdatePlayerStatus()
    Dim songChanged As Boolean

    Try

      If Not mpapp.currentMedia Is Nothing Then
        gCurrentMediaCollectionID = mpapp.currentMedia.getItemInfo("WM/WMCollectionID")
      End If

    Catch
    End Try

    '///////////////////////////////////////////
    ' property: currentMediaSourceURL


    Try

      If Not mpapp.currentMedia Is Nothing Then
        gCurrentMediaSourceURL = mpapp.currentMedia.sourceURL
      End If

    Catch
    End Try

    '///////////////////////////////////////////
    ' Property currentTrackTitle

    Try

      If Not mpapp.currentMedia Is Nothing Then

        ' The compare must run before gCurrentStreamTitle is overwritten below. A song change is
        ' only reported while playing and when the media name differs from the last one seen, and
        ' at the end, once the track, album and artist are current.
        songChanged = mpapp.playState = WMPLib.WMPPlayState.wmppsPlaying And gCurrentStreamTitle <> mpapp.currentMedia.name
        gCurrentStreamTitle = mpapp.currentMedia.name
      Else
        gCurrentStreamTitle = ""
      End If

    Catch
    End Try

    Try

      If Not mpapp.currentMedia Is Nothing Then
        gCurrentTrack = mpapp.currentMedia.name
      Else
        gCurrentTrack = ""
      End If

    Catch ex As Exception
    End Try
    '///////////////////////////////////////////
    ' Property settings.mute

    Try
      gPlayerMute = mpapp.settings.mute
    Catch
    End Try

    '///////////////////////////////////////////
    ' Property currentMediaAlbum


    Try

      If Not mpapp.currentMedia Is Nothing Then
        gCurrentAlbum = mpapp.currentMedia.getItemInfo("Album")
      Else
        gCurrentAlbum = ""
      End If

    Catch
    End Try

    '///////////////////////////////////////////
    ' Property currentMediaArtist


    Try

      If Not mpapp.currentMedia Is Nothing Then
        gCurrentArtist = mpapp.currentMedia.getItemInfo("Artist")
        ' When the Artist tag is empty, the Author tag is used instead.
        If gCurrentArtist = "" Then
          gCurrentArtist = mpapp.currentMedia.getItemInfo("Author")
        End If

      Else
        gCurrentArtist = ""
      End If

    Catch
    End Try

    If songChanged Then
      PlayChangeNotifyCallback(player_status_change.SongChanged)
      RaiseEvent DeviceTrigger("track change")
    End If
  End Sub

  Private Sub PlayerStateChanged(ByVal sender As Object, ByVal something As AxWMPLib._WMPOCXEvents_PlayStateChangeEvent) Handles mpapp.PlayStateChange
    Select Case something.newState
      ' Media end reports a status change but, unlike stop and play, raises no DeviceTrigger.
      Case WMPLib.WMPPlayState.wmppsMediaEnded
        'should actually check what its previous state was 
        PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)
      Case WMPLib.WMPPlayState.wmppsStopped
        PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)
        RaiseEvent DeviceTrigger("Player Stop")
      Case WMPLib.WMPPlayState.wmppsPaused
        PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)
      Case WMPLib.WMPPlayState.wmppsPlaying
        PlayChangeNotifyCallback(player_status_change.PlayStatusChanged)
        RaiseEvent DeviceTrigger("Player Start Playing")
    End Select
  End Sub
End Class
