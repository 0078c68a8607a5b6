' Runs one long Insteon maintenance job and reports its progress through StatusMsg and the primary
' progress message, while JobRunning tells other code whether a job is active. DoJob picks the
' work by the numeric JobType and takes its inputs from fields set on BackgroundUpdate before the
' call, such as the target device, group participants, edit index and the replacement source and
' destination. Most jobs first re-download the link tables of devices that look stale. They then
' call programming routines on the outer HSPI instance through Root. The file also declares
' private record structures for link entries, external device hooks, queued X10 and Insteon
' transmissions and groups, plus a small user record.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.IO.Ports
Imports HomeSeerAPI
Imports HSPI_INSTEON.Scheduler
Imports System.Net.Sockets


Partial Public Class HSPI
    Partial Friend Class BackgroundUpdate

        ''' <summary>
        ''' All the work sits inside one Try, so any exception ends the job with its text in
        ''' StatusMsg instead of escaping. The Finally block clears the progress line, resets
        ''' JobRunning and, for job 12, turns polling back on. A JobType that matches no Case skips
        ''' the Select Case body, so the call only sets and clears JobRunning and writes its log
        ''' lines.
        ''' </summary>
        Private Sub DoJob()
            Try
                ' JobRunning stays True from here until the Finally block, including when a step
                ' throws.
                JobRunning = True
                gLogManager.OutputHSLog("In BackgroundUpdate Thread...", 3)
                Select Case JobType
                    Case 12
                        ' Polling is switched off before the hard reset and is switched back on
                        ' after the link database reload returns, or in Finally if either step
                        ' throws. Both steps therefore run with polling off.
                        Root.gPollingEnabled = False
                        Root.ScheduledPollTimer.Enabled = False
                        StatusMsg = "Now resetting your interface.  This will take some time..."
                        Root.Interface_HardReset()

                        'We also need to re-add the devices to the interface.
                        'We do ALL the devices here (so pass in "" for the target device)
                        StatusMsg = "Now Reprogramming the interface link database..."
                        Root.Interface_AddIdsToInterface("", False)

                        'And now, re-enable polling.
                        Root.ScheduledPollTimer.Enabled = True
                        Root.gPollingEnabled = True

                        StatusMsg = "Reset Complete."

                    ' Job 13 is job 12 without the hard reset, so polling is left as it is while
                    ' the interface link database is reloaded.
                    Case 13
                        StatusMsg = "Now Reprogramming the interface link database..."
                        Root.Interface_AddIdsToInterface("", False)
                        StatusMsg = "Download Complete."

                    Case 2
                        StatusMsg = "Now retrieving the link tables and settings for your device..."
                        ' Job 2 reads one device, addressed by TargetDevice, and nothing is
                        ' programmed. The True or False result only selects the final message.
                        If Root.GetLinkTableForDevice(TargetDevice, True) = True Then
                            StatusMsg = "The link tables and device settings were sucessfully retrieved for your device."
                        Else
                            StatusMsg = "The link tables and device settings could not be retrieved for your device."
                        End If

                    Case 6
                        ' Slots 1 to NumFailed hold the addresses whose download failed, and slot
                        ' 0 is unused. At most 255 failures fit; one more would raise an index
                        ' exception, which the Catch below reports.
                        Dim FailedDevices(255) As String
                        Dim GetDeviceInfo, TargetDeviceOK As Boolean
                        Dim TargetDeviceNum, NumSuccess, NumFailed, J As Integer
                        Dim ProgramResult As String

                        StatusMsg = "Now updating and programming all devices that are new or have changed since the last time they were scanned..."
                        NumFailed = 0
                        NumSuccess = 0

                        ' Devices are numbered 1 to gNumDevices, and their settings are stored
                        ' under the section name "Device N". A device is re-read when its
                        ' LinksDownloaded flag is False, or when it was downloaded but
                        ' GetDatabaseDeltaValue returns False for its address. Otherwise it goes
                        ' straight to programming.
                        For TargetDeviceNum = 1 To Root.gNumDevices
                            TargetDeviceOK = False
                            GetDeviceInfo = False
                            If GetBoolSetting("Device " & TargetDeviceNum.ToString, "LinksDownloaded", False) = False Then
                                GetDeviceInfo = True
                            ElseIf Root.GetDatabaseDeltaValue(Root.gDevice(TargetDeviceNum).InsteonAddress, False) = False Then
                                GetDeviceInfo = True
                            End If
                            If GetDeviceInfo = True Then
                                If Root.GetLinkTableForDevice(Root.gDevice(TargetDeviceNum).InsteonAddress, True) = False Then
                                    NumFailed = NumFailed + 1
                                    ' TargetDeviceOK becomes True only when the download failed. A
                                    ' True value skips programming for this device, so
                                    ' ProgramRemoteLinksForDevice never runs against a link table
                                    ' that could not be read.
                                    TargetDeviceOK = True
                                    FailedDevices(NumFailed) = Root.gDevice(TargetDeviceNum).InsteonAddress
                                Else
                                    NumSuccess = NumSuccess + 1
                                End If
                            End If

                            'Update the link tables for the target device, then perform any necessary programming.
                            If TargetDeviceOK = False Then
                                StatusMsg = "Now checking/updating the link tables (programming) for device " & Root.gDevice(TargetDeviceNum).InsteonAddress & "..."
                                ' An empty string from ProgramRemoteLinksForDevice means success;
                                ' any other text becomes the status. Each device's message is
                                ' overwritten by the next device's, and finally by the summary
                                ' below.
                                ProgramResult = Root.ProgramRemoteLinksForDevice(Root.gDevice(TargetDeviceNum).InsteonAddress, True)
                                If ProgramResult = "" Then
                                    StatusMsg = "Your device has been updated and programmed."
                                Else
                                    StatusMsg = ProgramResult
                                End If
                            End If
                        Next TargetDeviceNum

                        'Finished with looping through devices...
                        If NumFailed = 0 And NumSuccess = 0 Then
                            StatusMsg = "No devices needed updating."
                        ElseIf NumFailed = 0 Then
                            StatusMsg = "The link tables and device settings were sucessfully retrieved for" & Str(NumSuccess) & " devices."
                        Else
                            StatusMsg = "The link tables and device settings for device(s):<br>" & vbCrLf

                            For J = 1 To NumFailed
                                StatusMsg = StatusMsg & FailedDevices(J) & "<br>" & vbCrLf
                            Next J

                            StatusMsg = StatusMsg & "Could not be downloaded." & Str(NumSuccess) & " devices were updated."
                        End If

                    Case 1
                        Dim GetDeviceInfo, TargetDeviceOK As Boolean
                        Dim ProgramResult As String

                        StatusMsg = "Now attempting to program your device for use with HomeSeer..."
                        ' TargetDevice holds an Insteon address. Its index is stored in the
                        ' TargetDeviceIndex field and used to build the "Device N" settings
                        ' section name.
                        TargetDeviceIndex = Root.FindDeviceIndexFromInsteonID(TargetDevice)

                        GetDeviceInfo = False
                        TargetDeviceOK = False
                        ' This is the same staleness test as job 6, applied to one device. A
                        ' failed download stops the job before any programming is attempted.
                        If GetBoolSetting("Device " & TargetDeviceIndex.ToString, "LinksDownloaded", False) = False Then
                            GetDeviceInfo = True
                        ElseIf Root.GetDatabaseDeltaValue(TargetDevice, False) = False Then
                            GetDeviceInfo = True
                        End If
                        If GetDeviceInfo = True Then
                            If Root.GetLinkTableForDevice(TargetDevice, True) = False Then
                                TargetDeviceOK = True
                            End If
                        End If

                        'Check to see if we had a problem
                        If TargetDeviceOK = True Then
                            StatusMsg = "This device needs to have its existing links read before programming.  The link table *could not* be read.  Programming failed."
                        Else 'No problem, all is well.  Now call the update code and program the device...
                            StatusMsg = "Now updating the link tables for your device..."
                            ProgramResult = Root.ProgramRemoteLinksForDevice(TargetDevice, True)
                            If ProgramResult = "" Then
                                StatusMsg = "Your Insteon device has been programmed."
                            Else
                                StatusMsg = ProgramResult
                            End If
                        End If

                    Case 3
                        Dim NewGroupNum As Integer

                        StatusMsg = "Now programming the group participants with the necessary links..."
                        ' AddNewRemoteGroup returns -1 when no free group address exists. Any
                        ' other value is the new group's number, which is then programmed into the
                        ' participants.
                        NewGroupNum = Root.AddNewRemoteGroup(NumPartic, Partic, Name, Location)

                        If NewGroupNum = -1 Then
                            StatusMsg = "The group could *NOT* be created because there were no free group addresses to assign."
                        Else
                            If Root.ProgramRemoteGroup(NewGroupNum) Then
                                StatusMsg = "The new group has been created and all the associated devices have been programmed."
                            Else
                                StatusMsg = "Programming could not be completed on some or all of your group participants."
                            End If
                        End If

                    Case 5
                        StatusMsg = "Now reprogramming the group participants with the necessary links..."
                        ' Job 5 reprograms the existing group at EditIndex without changing its
                        ' membership, name or location.
                        If Root.ProgramRemoteGroup(EditIndex) Then
                            StatusMsg = "All the associated devices have been reprogrammed."
                        Else
                            StatusMsg = "Reprogramming could not be completed on some or all of your group participants."
                        End If

                    Case 4
                        StatusMsg = "Now (re)programming the group participants with the necessary links..."
                        ' Job 4 replaces the group's participants, name and location. A NumPartic
                        ' of zero is reported as deleting the group, so one call covers both
                        ' editing and deleting.
                        If Root.UpdateRemoteGroupProgramming(EditIndex, NumPartic, Partic, Name, Location) Then
                            If NumPartic > 0 Then
                                StatusMsg = "The group has been updated and all the associated devices have been programmed."
                            Else
                                StatusMsg = "The group has been deleted and all the associated devices have been reprogrammed."
                            End If
                        Else
                            If NumPartic > 0 Then
                                StatusMsg = "The group was updated but programming could not be completed on some or all of your group participants."
                            Else
                                StatusMsg = "The group was deleted but programming could not be completed on some or all of your group participants."
                            End If
                        End If

                    Case 7
                        Dim ErrMsg As String
                        Dim ProgressMsg As String
                        Dim SomethingDeleted As Boolean

                        StatusMsg = "Now deleting the selected links from the device..."
                        SomethingDeleted = False
                        ' The loop walks the selection flags from the highest index down to 1 and
                        ' deletes each flagged link of the device at TargetDeviceIndex; index 0 is
                        ' never examined. SomethingDeleted turns True once any deletion reports
                        ' success, so the final message does not say how many deletions failed.
                        For i As Integer = UBound(LinkManageList) To 1 Step -1
                            If LinkManageList(i) = True Then
                                ProgressMsg = "Deleting link #" & Str(i) & " from insteon device " & Root.gDevice(TargetDeviceIndex).InsteonAddress
                                SetPrimaryProgressMsg(ProgressMsg)
                                ErrMsg = Root.DeleteLink(Root.gDevice(TargetDeviceIndex).InsteonAddress, i)
                                If ErrMsg = True Then SomethingDeleted = True
                            End If
                        Next

                        If SomethingDeleted = True Then
                            StatusMsg = "Links were deleted."
                        Else
                            StatusMsg = "None of the links could be deleted."
                        End If

                    Case 8
                        'This needs to get the device health info (just like it autoscanned it)  
                        'We need to treat it like it was a new device add because we know this one is not talking to us.
                        OldStatusMsg = StatusMsg
                        OldPrimaryProgressMsg = PrimaryProgressMsg

                        ' The two messages saved above are restored after the add, so tap-add
                        ' mode's own prompts reappear once this device has been handled.
                        StatusMsg = "Now reading the basic programing for your tap-added device..."
                        Dim NewDeviceType As String = Root.GetInsteonDeviceName(Type)
                        ' An empty string from AddNewRemoteDevice means the device was added. The
                        ' counter then numbers the successful tap-adds for the summary line, and
                        ' the log quotes gNumDevices as the new device's number.
                        Dim ErrorMessage As String = Root.AddNewRemoteDevice(TargetDevice, Name, "Unknown", 0, False, Type, Ver)
                        If ErrorMessage = "" Then
                            Root.gTapAddModeDevices += 1
                            Root.gTapAddLastDeviceType = "Registered Tap-Added device " & NewDeviceType & Str(Root.gTapAddModeDevices) & " into the system."
                            gLogManager.OutputHSLog("Tap-add mode added a new Insteon device, #" & Str(Root.gNumDevices) & " at Address " & TargetDevice & "(" & NewDeviceType & ")", 1)
                        Else
                            Root.gTapAddLastDeviceType = "Tap-add of " & NewDeviceType & " failed: " & ErrorMessage
                            gLogManager.OutputHSLog("Tap-add mode failed to add the device at address " & TargetDevice & " because: " & ErrorMessage, 1)
                        End If


                        StatusMsg = OldStatusMsg
                        PrimaryProgressMsg = OldPrimaryProgressMsg
                        ' Tap-add mode resumes whether the add succeeded or failed. If an
                        ' exception is thrown before this line, the Catch runs instead, and the
                        ' saved messages are neither restored nor is tap-add mode resumed.
                        Root.ContinueTapAddMode()

                        'All done 

                    Case 11
                        ' Job 11 replaces the interface whose old address is ReplaceSrc, in three
                        ' passes. The swap in pass 3 runs only if every stale device downloaded in
                        ' pass 2.
                        Dim ErrorMessage As String

                        Dim NumSuccess, NumFailed As Integer
                        Dim NumSwapped, NumSwapFailed As Integer

                        'First try to update the link database for every device
                        '(so when we call the program/replace function it has everything it needs)
                        'Note: This is probably not required for this mode.
                        StatusMsg = "Pass 1, Programming the new interface with remote addresses..."
                        NumFailed = 0
                        NumSuccess = 0
                        ' Pass 1 loads every device address into the interface. Its result is not
                        ' checked, so pass 2 always follows.
                        Root.Interface_AddIdsToInterface("", False)


                        StatusMsg = "Pass 2, updating devices that appear to have stale link tables..."
                        Dim FailedDevices(255) As String
                        Dim GetDeviceInfo As Boolean
                        Dim TargetDeviceNum As Integer

                        NumFailed = 0
                        NumSuccess = 0

                        For TargetDeviceNum = 1 To Root.gNumDevices
                            ' This wait runs once for every device, whether or not that device
                            ' needs a download.
                            wait(0.5)
                            GetDeviceInfo = False
                            If GetBoolSetting("Device " & TargetDeviceNum.ToString, "LinksDownloaded", False) = False Then
                                GetDeviceInfo = True
                            ElseIf Root.GetDatabaseDeltaValue(Root.gDevice(TargetDeviceNum).InsteonAddress, False) = False Then
                                GetDeviceInfo = True
                            End If
                            If GetDeviceInfo Then
                                Me.SetPrimaryProgressMsg("Device " & Root.gDevice(TargetDeviceNum).InsteonAddress & " needs updating...")
                                If Root.GetLinkTableForDevice(Root.gDevice(TargetDeviceNum).InsteonAddress, True) = False Then
                                    NumFailed = NumFailed + 1
                                    FailedDevices(NumFailed) = Root.gDevice(TargetDeviceNum).InsteonAddress
                                Else
                                    NumSuccess = NumSuccess + 1
                                End If
                            End If
                        Next TargetDeviceNum

                        ' A single failed download blocks the swap entirely. Unlike job 6, the
                        ' failed addresses gathered above are not listed in the status.
                        If NumFailed = 0 Then
                            'No failures
                            StatusMsg = "Pass 3, Now attempting to reprogram your system for the replacement PLC..."

                            Me.SetPrimaryProgressMsg("This will likely take a while")
                            ' NumSwapped and NumSwapFailed are read after the call. An empty error
                            ' string means full success whatever the counts. With an error,
                            ' NumSwapped 0 is reported as a total failure; otherwise the count of
                            ' reprogrammed devices precedes the error text.
                            ErrorMessage = Root.SwapPLCForNew(ReplaceSrc, NumSwapped, NumSwapFailed)
                            If ErrorMessage = "" Then
                                StatusMsg = "Your system was reprogrammed."
                            Else
                                If NumSwapped = 0 Then
                                    'We failed entirely
                                    StatusMsg = "Your system could not be reprogrammed. " & ErrorMessage
                                Else
                                    StatusMsg = NumSwapped.ToString + " devices were reprogrammed.<hr noshade>" & ErrorMessage
                                End If
                            End If
                        Else 'sorry, there were failures while trying to download devices 
                            StatusMsg = "There was at least one download failure while attempting to update the link tables on all your associated insteon devices.  Replacement programming can not continue."

                        End If

                    ' Job 10 moves the role of device ReplaceSrc to device ReplaceDst. The device
                    ' being replaced is left out of the download pass, so its own stale tables
                    ' cannot block the job. Every other stale device must download, or the
                    ' replacement is refused.
                    Case 10
                        StatusMsg = "Pass 1, updating devices that appear to have stale link tables..."

                        Dim FailedDevices(255) As String
                        Dim GetDeviceInfo As Boolean
                        Dim TargetDeviceNum As Integer
                        Dim ErrorMessage As String

                        Dim NumSuccess, NumFailed As Integer
                        NumFailed = 0
                        NumSuccess = 0

                        For TargetDeviceNum = 1 To Root.gNumDevices
                            GetDeviceInfo = False
                            If GetBoolSetting("Device " & TargetDeviceNum.ToString, "LinksDownloaded", False) = False Then
                                GetDeviceInfo = True
                            ElseIf Root.GetDatabaseDeltaValue(Root.gDevice(TargetDeviceNum).InsteonAddress, False) = False Then
                                GetDeviceInfo = True
                            End If
                            If GetDeviceInfo = True And Not (Root.gDevice(TargetDeviceNum).InsteonAddress = ReplaceSrc) Then
                                Me.SetPrimaryProgressMsg("Device " & Root.gDevice(TargetDeviceNum).InsteonAddress & " needs updating...")
                                If Root.GetLinkTableForDevice(Root.gDevice(TargetDeviceNum).InsteonAddress, True) = False Then
                                    NumFailed = NumFailed + 1
                                    FailedDevices(NumFailed) = Root.gDevice(TargetDeviceNum).InsteonAddress
                                Else
                                    NumSuccess = NumSuccess + 1
                                End If
                            End If
                        Next TargetDeviceNum

                        If NumFailed = 0 Then
                            'No failures
                            StatusMsg = "Pass 2, Now attempting to reprogram your system for the replacement device..."

                            Me.SetPrimaryProgressMsg("This will likely take a while")
                            ' An empty string from ProgramAndReplaceDevice means success. Any text
                            ' is appended after a horizontal rule so the failure reason shows
                            ' below the headline.
                            ErrorMessage = Root.ProgramAndReplaceDevice(ReplaceSrc, ReplaceDst)
                            If ErrorMessage = "" Then
                                StatusMsg = "Your system has been reprogrammed to support the replacement device.  You will need to power down the device and restart it for some of the settings to take effect (Do NOT factory reset)."
                            Else
                                StatusMsg = "Your system could not be reprogrammed.<hr noshade>" & ErrorMessage
                            End If
                        Else 'sorry, there were failures while trying to download devices 
                            StatusMsg = "There was at least one failure while attempting to update the link tables on all your associated insteon devices.  Replacement programming can not continue."
                        End If
                End Select
            Catch Ex As Exception
                ' Any exception aborts the current job. The full exception text, which includes
                ' the stack trace, is both reported and placed in the status message.
                gLogManager.ReportError("Error in Background Update (DoJob): " & Ex.ToString)
                StatusMsg = "Error in Background Update (DoJob): " & Ex.ToString
            Finally
                ' Clearing the progress line here means no per-device message survives the end of
                ' the job, whatever path it took.
                Me.SetPrimaryProgressMsg("")
                If JobType = 12 Then
                    Root.ScheduledPollTimer.Enabled = True
                    Root.gPollingEnabled = True
                End If
                ' JobRunning is cleared last, after polling is restored, so it turns False only
                ' once all cleanup is done.
                JobRunning = False
                gLogManager.OutputHSLog("BackgroundUpdate Thread Complete...", 3)
            End Try
        End Sub
    End Class

    ' Data types for Insteon Locating database
    Private Structure DeviceLinkType
        ''' <summary>
        ''' Flags and the three data bytes are kept as raw bytes, while the partner address is held
        ''' as a string rather than bytes.
        ''' </summary>
        Dim Flags As Byte
        Dim GroupNum As Byte    'group number for responder.  For controller this is the atribute (data1)
        Dim DeviceID As String  'address of partner device
        Dim Data1 As Byte
        Dim Data2 As Byte
        Dim Data3 As Byte
        Dim InternalIndex As Integer
    End Structure

    ' Data types for group equivs
    Private Structure ExternalDeviceSupport
        ''' <summary>
        ''' This ties a unique name to an Insteon address, together with the script and the method
        ''' inside it to call.
        ''' </summary>
        Dim UniqueName As String
        Dim InsteonAddress As String
        Dim CallbackScript As String
        Dim CallbackMethod As String
    End Structure
    '--------------------------------------------------------

    '\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/
    'The SendQ is the fundamental way that we send messages.
    'All X10 and Insteon messages decay into a common format, and are passed
    'TOWARDS the transmitter by adding them to the SendQ.
    '/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/\/
    Private Structure TransmitMsgType
        Dim MsgType As Integer 'one for x10 or two for insteon
        ''' <summary>
        ''' MsgType tells which of the two payload members, X10Msg or InstMsg, applies to this
        ''' queued message.
        ''' </summary>
        Dim X10Msg As X10XmitMsgType
        Dim InstMsg As InsteonXmitMsgType
    End Structure

    Private Structure X10XmitMsgType
        Dim cmd As Short 'only first half of longword is used as seen from pc (first char of string only)
        Dim hc As String 'one char housecode
        Dim dc As String 'one char devicecode
        ''' <summary>
        ''' pcnt selects how the rest of this record is read, so cmd and the data fields depend on
        ''' it.
        ''' </summary>
        Dim pcnt As Short 'config word, determines type of x10msg
        Dim data1 As Short 'optional data, depending upon cmd (specifically for dim/bright) (first char of string only)
        Dim data2 As Short 'not implemented here (first char of string only)
    End Structure

    Private Structure InsteonXmitMsgType
        ''' <summary>
        ''' The record holds an Insteon address alongside a housecode and devicecode pair, plus two
        ''' command values and a flag byte.
        ''' </summary>
        Dim Address As String
        Dim Cmd As Integer
        Dim hc As String
        Dim dc As String
        Dim Bright As Integer
        Dim Command2 As Integer
        Dim FlagByte As Integer
    End Structure

    Private Structure GroupRecordType
        ''' <summary>
        ''' A group pairs its group number with an X10-style housecode and unit code.
        ''' </summary>
        Dim GroupNum As Integer
        Dim UnitCode As Integer
        Dim HouseCode As String
        Dim NumParticipants As Integer
        ''' <summary>
        ''' Participants is one string for the whole list, and NumParticipants is a separate count,
        ''' so the two must be changed together.
        ''' </summary>
        Dim Participants As String
    End Structure

End Class
'-------------------------------------
'User record structure
'The actual list of users is held by HomeSeer for us
'-------------------------------------
Public Class HSUser
    ''' <summary>
    ''' A HomeSeer user name paired with that user's rights value.
    ''' </summary>
    Public UserName As String
    Public Rights As UserRight
End Class
