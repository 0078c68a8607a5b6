#Region "Imports"
Imports System
Imports System.IO
Imports System.Text
Imports System.Diagnostics
Imports System.Threading
Imports System.Text.RegularExpressions

#End Region

Partial Public Class HSPI

    ''' <summary>
    ''' OldAddress must pass ValidateInsteonAddress. NumTried and NumFailed are reset to zero on
    ''' entry. Returns an empty string when every device was rewritten, otherwise a message.
    ''' </summary>
    Public Function SwapPLCForNew(ByVal OldAddress As String, ByRef NumTried As Integer, ByRef NumFailed As Integer) As String
        '*****************************************************************************************************
        'This function is called as a result of a failed interface. No attempt will be made to contact the old
        ' interface, instead, all other devices will be updated to reflect the new interface address and any
        ' devices that failed to update will be reported or saved for future retry.
        '*****************************************************************************************************

        Dim Ctr As Integer
        Dim GoodProg As Boolean
        Dim Index As Integer
        Dim ErrMsg As String = ""
        Dim MemAddr As Integer
        ' Bytes(0) to Bytes(7) form one 8-byte link record: flags, group number, three address
        ' bytes, then three data bytes. Bytes(8) is never set.
        Dim Bytes(8) As Byte
        Dim ResultCode As Integer
        Dim ResultMsg As String = ""
        Dim Ctr2 As Integer
        Dim FoundGoodLink As Boolean

        Try
            NumTried = 0
            NumFailed = 0
            ErrMsg = ""
            gLogManager.OutputHSLog("SwapPLCForNew - Attempting to update all remote devices...", 1)

            'Make sure the destination address that was passed is valid
            If ValidateInsteonAddress(OldAddress) = False Then
                ErrMsg = "Invalid destination Insteon ID passed to SwapPLCForNEW of '" & OldAddress & "'"
                gLogManager.OutputHSLog(ErrMsg, 3)
                SwapPLCForNew = ErrMsg
                Exit Function
            End If

            'Save this mapping so that after reboot we are not stuck with the previous address from INI
            SaveStringSetting("Config", "LastInterfaceAddress", gInterfaceInsteonID)

            'First, try to reprogram each device individually
            For Ctr = 1 To gNumDevices
                ' Add this device and ensure it's included in the network
                Interface_AddRecord(gDevice(Ctr).InsteonAddress, 1, True)
                ' This pause runs once per device, so the total time grows with gNumDevices.
                wait(0.5)
                NumTried = NumTried + 1
                FoundGoodLink = False

                For Ctr2 = 1 To gDevice(Ctr).NumLinks

                    'Convert each link to the physical interface
                    If gDevice(Ctr).Links(Ctr2).DeviceID = OldAddress And FoundGoodLink = False Then

                        gLogManager.OutputHSLog("SwapInterface - Reprogramming " & gDevice(Ctr).InsteonAddress & " Link #" & gDevice(Ctr).Links(Ctr2).InternalIndex.ToString & "...", 3)
                        GoodProg = False
                        Bytes(0) = gDevice(Ctr).Links(Ctr2).Flags
                        Bytes(1) = gDevice(Ctr).Links(Ctr2).GroupNum
                        ' gInterfaceInsteonID must be in "XX.XX.XX" form. The pairs at positions
                        ' 0, 3 and 6 are parsed as hex, so "1A.2B.3C" gives 1A, 2B and 3C. Any
                        ' other layout throws and ends in the Catch.
                        Bytes(2) = Convert.ToByte(gInterfaceInsteonID.Substring(0, 2), 16)
                        Bytes(3) = Convert.ToByte(gInterfaceInsteonID.Substring(3, 2), 16)
                        Bytes(4) = Convert.ToByte(gInterfaceInsteonID.Substring(6, 2), 16)
                        Bytes(5) = gDevice(Ctr).Links(Ctr2).Data1
                        Bytes(6) = gDevice(Ctr).Links(Ctr2).Data2
                        Bytes(7) = gDevice(Ctr).Links(Ctr2).Data3

                        'Compute the memory address for this link
                        MemAddr = &H1000 - ((gDevice(Ctr).Links(Ctr2).InternalIndex * 8))
                        ResultCode = -1

                        'Poke this link, one byte at a time since the DeviceID could be tainted.
                        For Index = 2 To 4
                            'Increment and set memory of the link record
                            If OptimizedPokeRemoteMemory(gDevice(Ctr).InsteonAddress, MemAddr + Index, Bytes(Index), ResultCode) = False Then
                                GoodProg = True
                            End If
                        Next

                        If GoodProg = False Then
                            Dim URL As String

                            'If successful, store the record now  
                            URL = "Device " & Trim(Str(Ctr))
                            'Store the EE value in the INI file in case of error
                            SaveStringSetting(URL, "Link" & Str(Ctr2), HexDigits2(Bytes(0)) & " " & HexDigits2(Bytes(1)) & " " & HexDigits2(Bytes(2)) & " " & HexDigits2(Bytes(3)) & " " & HexDigits2(Bytes(4)) & " " & HexDigits2(Bytes(5)) & " " & HexDigits2(Bytes(6)) & " " & HexDigits2(Bytes(7)) & " " & Trim(Str(gDevice(Ctr).Links(Ctr2).InternalIndex)))

                            'Store the byte values for future refernce
                            gDevice(Ctr).Links(Ctr2).DeviceID = HexDigits2(Bytes(2)) & "." & HexDigits2(Bytes(3)) & "." & HexDigits2(Bytes(4))

                            'Store the change in the database and then recompute the delta for this unit
                            GetDatabaseDeltaValue(gDevice(Ctr).InsteonAddress, True)
                        Else
                            'Add this device that needs further programming, to the error list
                            ResultMsg = "Reprogramming of " & gDevice(Ctr).InsteonAddress & " failed. You will need to manually reprogram this device."
                            ' Failures build a list of HTML lines. An empty ErrMsg at the end
                            ' means no device failed.
                            ErrMsg = ErrMsg & ResultMsg & "<br>" & vbCrLf
                            gLogManager.OutputHSLog("SwapInterface - " & ResultMsg, 1)
                            NumFailed = NumFailed + 1
                            ' FoundGoodLink is set only after a failed rewrite. Once it is set,
                            ' the remaining links of this device that point at OldAddress are
                            ' skipped, so NumFailed counts each device at most once and those
                            ' skipped links keep the old address.
                            FoundGoodLink = True
                        End If
                    End If
                Next Ctr2
            Next Ctr

        Catch ex As Exception
            ' NumTried and NumFailed are ByRef, so they keep the counts reached before the error.
            gLogManager.ReportError("Error In ReprogramPLC: " & ex.ToString)
            SwapPLCForNew = "An error occurred while attempting to reprogram the devices. Please check the log for details."
            Exit Function
        End Try

        Return (ErrMsg)

    End Function

    ''' <summary>
    ''' SrcID must already be a known device and DestID must pass ValidateInsteonAddress. Returns an
    ''' empty string on success, otherwise an error message.
    ''' </summary>
    Public Function ProgramAndReplaceDevice(ByVal SrcID As String, ByVal DestID As String) As String
        '*****************************************************************************************************
        'This function works very similar to the manual link process. The original device is read and each
        ' link in the database is programmed into a device that has not yet been added to the system and does
        ' not have it's link database filled in.
        'After the new device is programmed with, EEPROM values, then all other devices have the old
        ' address removed/substituted with the new address.
        'Finally, any groups in the system are passed over to replace the old address with the new.
        'ProgramAndReplaceDevice - It is assumed that the device is already broadcasting and that we already
        ' have the firmware version available. The address of the original (source) device is passed
        ' along with the new address to be applied.
        '*****************************************************************************************************

        Dim AddrOffset As Integer
        Dim Ctr As Integer
        Dim Ctr2 As Integer
        Dim ResultMsg As String = ""
        Dim SrcInsteonID As String
        Dim Bytes(8) As Byte
        Dim Tmp As String = ""
        Dim SrcIndex As Integer
        Dim ResultCode As Integer
        Dim GoodProg As Boolean
        Dim Ctr3 As Integer
        Dim OtherDeviceAddr As String

        Dim ErrMsg As String = ""

        Dim url As String

        Try

            'If we have already detected fault with interface, no sense in even trying to reprogram any devices
            If gInterfaceIsGood = False Then
                ' When the interface is already marked bad, this returns before any device is
                ' contacted. The Boolean is converted to the function's String result.
                ProgramAndReplaceDevice = False
                Exit Function
            End If

            'Find the index for the source address
            SrcIndex = FindDeviceIndexFromInsteonID(SrcID)
            If SrcIndex = -1 Then
                ErrMsg = "Invalid source Insteon ID passed to ProgramAndReplaceDevice of '" & SrcID & "'"
                gLogManager.OutputHSLog(ErrMsg, 3)
                ProgramAndReplaceDevice = ErrMsg
                Exit Function
            End If

            'Make sure the destination address that was passed is valid
            If ValidateInsteonAddress(DestID) = False Then
                ErrMsg = "Invalid destination Insteon ID passed to ProgramAndReplaceDevice of '" & DestID & "'"
                gLogManager.OutputHSLog(ErrMsg, 3)
                ProgramAndReplaceDevice = ErrMsg
                Exit Function
            End If

            'Add link to system before anything else (ensures communications breach and active node maintained)
            Interface_AddRecord(DestID, 1, False)

            'Scan the destination device and ensure that that unit type coincides with the source device
            If PingAndWaitForInsteonIDBroadcast(DestID, SrcInsteonID, ResultMsg) = False Then
                ErrMsg = "The destination device indicated for ProgramAndReplaceDevice of '" & SrcID & "," & DestID & "' could not be reached, aborting."
                gLogManager.OutputHSLog(ErrMsg, 3)
                ProgramAndReplaceDevice = ErrMsg
                Exit Function
            End If
            ' After the ping, SrcInsteonID holds the type reported by the destination. It must
            ' equal the source's Type string exactly, or nothing is written.
            If SrcInsteonID <> gDevice(SrcIndex).Type Then
                ErrMsg = "The source and destination device type for ProgramAndReplaceDevice are not the same (" & gDevice(SrcIndex).Type & "&" & SrcInsteonID & "), aborting."
                gLogManager.OutputHSLog(ErrMsg, 3)
                ProgramAndReplaceDevice = ErrMsg
                Exit Function
            End If

            'Begin copying links over to the new device by reading the links of the existing device
            ResultCode = -1
            gLogManager.OutputHSLog("ProgramAndReplaceDevice - Process starting... (" & SrcID & "->" & DestID & ")...", 1)
            For Ctr = 1 To gDevice(SrcIndex).NumLinks

                'Copy all links directly
                AddrOffset = &H1000 - (Ctr * 8)
                If Ctr < (gDevice(SrcIndex).NumLinks + 1) Then
                    Bytes(0) = gDevice(SrcIndex).Links(Ctr).Flags
                    Bytes(1) = gDevice(SrcIndex).Links(Ctr).GroupNum
                    Bytes(2) = Convert.ToByte(gDevice(SrcIndex).Links(Ctr).DeviceID.Substring(0, 2), 16)
                    Bytes(3) = Convert.ToByte(gDevice(SrcIndex).Links(Ctr).DeviceID.Substring(3, 2), 16)
                    Bytes(4) = Convert.ToByte(gDevice(SrcIndex).Links(Ctr).DeviceID.Substring(6, 2), 16)
                    Bytes(5) = gDevice(SrcIndex).Links(Ctr).Data1
                    Bytes(6) = gDevice(SrcIndex).Links(Ctr).Data2
                    Bytes(7) = gDevice(SrcIndex).Links(Ctr).Data3
                Else
                    Bytes(0) = 0
                    Bytes(1) = 0
                    Bytes(2) = 0
                    Bytes(3) = 0
                    Bytes(4) = 0
                    Bytes(5) = 0
                    Bytes(5) = 0
                    Bytes(5) = 0
                End If
                ' All eight bytes of each record are written. The first failed write returns
                ' before the INI, the in-memory records, other devices or groups are changed,
                ' though the destination may already hold some of the copied records.
                For Ctr3 = 0 To 7
                    If OptimizedPokeRemoteMemory(DestID, AddrOffset + Ctr3, Bytes(Ctr3), ResultCode) = False Then
                        ErrMsg = "Replace and Reprogram - The destination device could not be programmed, function aborted before system/device changes were made."
                        gLogManager.OutputHSLog(ErrMsg, 3)
                        ProgramAndReplaceDevice = ErrMsg
                        Exit Function
                    End If
                Next
            Next Ctr

            'Recompute the database delta for the source device
            GetDatabaseDeltaValue(gDevice(SrcIndex).InsteonAddress, True)
            gLogManager.OutputHSLog("ProgramAndReplaceDevice - Links copied, Starting EE Values...", 1)

            'Determine which EE or Special values should be copied over (dim levels, FP/KPL button configs and hues)
            If GetInsteonDeviceIsDimmable(gDevice(SrcIndex).Type) Then
                Tmp = QueryDeviceSpecialValue(SrcIndex, "DefaultOnLevel", "")
                ' An empty special value skips that write. The result of each of these writes is
                ' not checked, so a failed write does not stop the replace.
                If Len(Tmp) > 0 Then OptimizedPokeRemoteMemory(DestID, &H32, Val(Tmp), ResultCode)
                Tmp = QueryDeviceSpecialValue(SrcIndex, "ResumeDim", "")
                If Len(Tmp) > 0 Then OptimizedPokeRemoteMemory(DestID, &H22, Val(Tmp), ResultCode)
            End If

            ' Only these three type codes get the button and LED settings copied.
            If gDevice(SrcIndex).Type = "0109" Or gDevice(SrcIndex).Type = "010A" Or gDevice(SrcIndex).Type = "020F" Then
                Tmp = QueryDeviceSpecialValue(SrcIndex, "FPType", "")
                If Len(Tmp) > 0 Then OptimizedPokeRemoteMemory(DestID, &H23, Val(Tmp), ResultCode)
                Tmp = QueryDeviceSpecialValue(SrcIndex, "OnLEDMask1", "")
                ' On-LED masks go to &H241 through &H248 and off-LED masks go to &H24A through
                ' &H251. NonToggleButtons sits between them at &H249.
                If Len(Tmp) > 0 Then OptimizedPokeRemoteMemory(DestID, &H241, Val(Tmp), ResultCode)
                Tmp = QueryDeviceSpecialValue(SrcIndex, "OnLEDMask2", "")
                If Len(Tmp) > 0 Then OptimizedPokeRemoteMemory(DestID, &H242, Val(Tmp), ResultCode)
                Tmp = QueryDeviceSpecialValue(SrcIndex, "OnLEDMask3", "")
                If Len(Tmp) > 0 Then OptimizedPokeRemoteMemory(DestID, &H243, Val(Tmp), ResultCode)
                Tmp = QueryDeviceSpecialValue(SrcIndex, "OnLEDMask4", "")
                If Len(Tmp) > 0 Then OptimizedPokeRemoteMemory(DestID, &H244, Val(Tmp), ResultCode)
                Tmp = QueryDeviceSpecialValue(SrcIndex, "OnLEDMask5", "")
                If Len(Tmp) > 0 Then OptimizedPokeRemoteMemory(DestID, &H245, Val(Tmp), ResultCode)
                Tmp = QueryDeviceSpecialValue(SrcIndex, "OnLEDMask6", "")
                If Len(Tmp) > 0 Then OptimizedPokeRemoteMemory(DestID, &H246, Val(Tmp), ResultCode)
                Tmp = QueryDeviceSpecialValue(SrcIndex, "OnLEDMask7", "")
                If Len(Tmp) > 0 Then OptimizedPokeRemoteMemory(DestID, &H247, Val(Tmp), ResultCode)
                Tmp = QueryDeviceSpecialValue(SrcIndex, "OnLEDMask8", "")
                If Len(Tmp) > 0 Then OptimizedPokeRemoteMemory(DestID, &H248, Val(Tmp), ResultCode)
                Tmp = QueryDeviceSpecialValue(SrcIndex, "OffLEDMask1", "")
                If Len(Tmp) > 0 Then OptimizedPokeRemoteMemory(DestID, &H24A, Val(Tmp), ResultCode)
                Tmp = QueryDeviceSpecialValue(SrcIndex, "OffLEDMask2", "")
                If Len(Tmp) > 0 Then OptimizedPokeRemoteMemory(DestID, &H24B, Val(Tmp), ResultCode)
                Tmp = QueryDeviceSpecialValue(SrcIndex, "OffLEDMask3", "")
                If Len(Tmp) > 0 Then OptimizedPokeRemoteMemory(DestID, &H24C, Val(Tmp), ResultCode)
                Tmp = QueryDeviceSpecialValue(SrcIndex, "OffLEDMask4", "")
                If Len(Tmp) > 0 Then OptimizedPokeRemoteMemory(DestID, &H24D, Val(Tmp), ResultCode)
                Tmp = QueryDeviceSpecialValue(SrcIndex, "OffLEDMask5", "")
                If Len(Tmp) > 0 Then OptimizedPokeRemoteMemory(DestID, &H24E, Val(Tmp), ResultCode)
                Tmp = QueryDeviceSpecialValue(SrcIndex, "OffLEDMask6", "")
                If Len(Tmp) > 0 Then OptimizedPokeRemoteMemory(DestID, &H24F, Val(Tmp), ResultCode)
                Tmp = QueryDeviceSpecialValue(SrcIndex, "OffLEDMask7", "")
                If Len(Tmp) > 0 Then OptimizedPokeRemoteMemory(DestID, &H250, Val(Tmp), ResultCode)
                Tmp = QueryDeviceSpecialValue(SrcIndex, "OffLEDMask8", "")
                If Len(Tmp) > 0 Then OptimizedPokeRemoteMemory(DestID, &H251, Val(Tmp), ResultCode)
                Tmp = QueryDeviceSpecialValue(SrcIndex, "NonToggleButtons", "")
                If Len(Tmp) > 0 Then OptimizedPokeRemoteMemory(DestID, &H249, Val(Tmp), ResultCode)
            End If

            'Change the device information in the INI file
            url = "Device " & Trim(Str(SrcIndex))
            ' The source record is pointed at DestID under the same index, so its links, type and
            ' settings now describe the new device. This happens only after every link was copied.
            SaveStringSetting(url, "DeviceID", DestID)
            gDevice(SrcIndex).InsteonAddress = DestID.ToUpper

            'Now, do the same for any other links. Find any other devices that have a link to the old DeviceID
            gLogManager.OutputHSLog("ProgramAndReplaceDevice - Starting linked remote devices...", 1)
            For Ctr = 1 To gNumDevices
                If Ctr <> SrcIndex Then
                    For Ctr2 = 1 To gDevice(Ctr).NumLinks
                        ' SrcID is matched exactly as passed. IDs stored by this function are
                        ' upper-cased, so a lower-case SrcID will not match those records.
                        If gDevice(Ctr).Links(Ctr2).DeviceID = SrcID Then

                            gLogManager.OutputHSLog("ProgramAndReplaceDevice - Reprogramming " & gDevice(Ctr).InsteonAddress & " Link #" & gDevice(Ctr).Links(Ctr2).InternalIndex.ToString & "...", 3)
                            GoodProg = False
                            'Assumption: Linked device is correct.  Only need to change the InsteonID.
                            Bytes(0) = gDevice(Ctr).Links(Ctr2).Flags
                            Bytes(1) = gDevice(Ctr).Links(Ctr2).GroupNum
                            Bytes(2) = Convert.ToByte(DestID.Substring(0, 2), 16)
                            Bytes(3) = Convert.ToByte(DestID.Substring(3, 2), 16)
                            Bytes(4) = Convert.ToByte(DestID.Substring(6, 2), 16)
                            Bytes(5) = gDevice(Ctr).Links(Ctr2).Data1
                            Bytes(6) = gDevice(Ctr).Links(Ctr2).Data2
                            Bytes(7) = gDevice(Ctr).Links(Ctr2).Data3

                            'Compute the memory address for this link
                            AddrOffset = &H1000 - ((gDevice(Ctr).Links(Ctr2).InternalIndex * 8))

                            'Poke this link, one byte at a time since the DeviceID could be tainted.
                            For Ctr3 = 2 To 4
                                'Increment and set memory of the link record
                                If OptimizedPokeRemoteMemory(gDevice(Ctr).InsteonAddress, AddrOffset + Ctr3, Bytes(Ctr3), ResultCode) = False Then
                                    GoodProg = True
                                End If
                            Next

                            ' A failed rewrite here leaves the record and the INI unchanged and
                            ' adds nothing to ErrMsg, so the function still returns an empty
                            ' string.
                            If GoodProg = False Then
                                'If successful, store the record now  
                                url = "Device " & Trim(Str(Ctr))
                                'Store the EE value in the INI file in case of error
                                SaveStringSetting(url, "Link" & Str(Ctr2), HexDigits2(Bytes(0)) & " " & HexDigits2(Bytes(1)) & " " & HexDigits2(Bytes(2)) & " " & HexDigits2(Bytes(3)) & " " & HexDigits2(Bytes(4)) & " " & HexDigits2(Bytes(5)) & " " & HexDigits2(Bytes(6)) & " " & HexDigits2(Bytes(7)) & " " & Trim(Str(gDevice(Ctr).Links(Ctr2).InternalIndex)))

                                'Store the byte values for future refernce
                                gDevice(Ctr).Links(Ctr2).DeviceID = DestID.ToUpper

                                'Store the change in the database and then recompute the delta for this unit
                                GetDatabaseDeltaValue(gDevice(Ctr).InsteonAddress, True)
                            End If
                        End If
                    Next Ctr2
                End If
            Next Ctr

            'Go through the groups and replace the old address with the new address
            gLogManager.OutputHSLog("ProgramAndReplaceDevice - Linked devices done, rewriting groups...", 1)
            For Ctr = 1 To gNumGroups - 1

                'Look for the device address to be replaced in the participant's list
                gGroup(Ctr).Participants = gGroup(Ctr).Participants.Replace(SrcID, DestID)
                url = "Group " & Trim(Str(Ctr))
                OtherDeviceAddr = GetStringSetting(url, "Participants", "")
                ' Replace works on the whole list text, so every occurrence of SrcID in it is
                ' changed.
                OtherDeviceAddr = OtherDeviceAddr.Replace(SrcID, DestID)
                SaveStringSetting(url, "Participants", OtherDeviceAddr)
            Next Ctr

            'Send the proper commands to start querying for new links/delta's
            Call Interface_AddIdsToInterface(DestID, False)
            gLogManager.OutputHSLog("ProgramAndReplaceDevice - Process complete.", 1)

        Catch ex As Exception
            ErrMsg = "Error In ProgramAndReplaceDevice: " & ex.ToString
            gLogManager.OutputHSLog(ErrMsg, 3)
            ProgramAndReplaceDevice = ErrMsg
            Exit Function
        End Try

        ' An empty result means the copy finished. Every other outcome returns a message.
        Return ("")

    End Function
#Region "Device Interaction"

    ''' <summary>
    ''' This structure will eventually replace UnitClass.
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure InsteonDeviceClass
        Public DeviceTypeNum As String 'Along with Firmware version, should encompass our current UnitClass
        Public DeviceDescription As String
        Public GroupName() As String
        Public GroupButtonNumber() As Integer 'Button number representing each device group.
        Public NumGroups As Integer
        Public GroupLinkAddresses() As Integer
        Public CanControl As Boolean
        Public CanDim As Boolean
        Public HasLocalControl As Boolean 'almost all devices except Hidden Door Sensor and Motion Sensor
        Public IsKeypadLincType As Boolean
        Public Sub Initialize()
            ' ReDim with 16 gives indices 0 to 16, so the group arrays can be used from index 1
            ' for up to 16 groups.
            ReDim Me.GroupName(16)
            ReDim Me.GroupLinkAddresses(16)
            ReDim Me.GroupButtonNumber(16)
            Me.DeviceTypeNum = ""
            Me.DeviceDescription = ""
            Me.NumGroups = 0
            Me.CanControl = False
            Me.CanDim = False
            Me.HasLocalControl = False
            Me.IsKeypadLincType = False
        End Sub
    End Structure

    'Primary data structure for storing information about device specific properties
    Private Structure DeviceRecordType
        Dim Links() As DeviceLinkType       'Array containing links in the device
        Dim InsteonAddress As String        'Insteon ID used to communicate with the device
        Dim Type As String                  'Device type/firmware version (Hex String) 
        Dim DevClass As InsteonDeviceClass  'New concept to replace the current Unit() Array
        Dim FirmwareVer As String           'Used to sort devices by group command availability (100+ can use group commanding)	
        Dim UnitCode() As Integer           'X-10 address (integer value 1-16)
        Dim HouseCode() As String           'ASCII character for the X-10 house code 
        Dim PollingInterval As Integer      'Polling interval used for devices that cannot send updates (mainly tap devices) 
        Dim LastHeard As Date               'DateTime stamp of the last communication with the device
        Dim NumLinks As Integer             'Number of links currently read for the device 
        Dim NeedsPoll As Boolean            'Set if this device has not been polled since it was not on	
        Dim DatabaseDelta As Integer        'Delta (count) used to determined if device Link DB is known.
        Dim TotalInteractions As Integer    'Total attempted "pings" so we can establish % successful	
        Dim FailedInteractions As Integer   'Failed attempts for determining %

        Sub Initialize()
            ' Links(512) gives indices 0 to 512. Link loops run from 1 to NumLinks, so at most 512
            ' links fit.
            ReDim Links(512)
            ReDim UnitCode(16)
            ReDim HouseCode(16)
            NeedsPoll = False
            ' -1 is the starting value before any delta is read.
            DatabaseDelta = -1
            TotalInteractions = 0
            FailedInteractions = 0
            NumLinks = 0
            ' A new record starts out as heard now, not as never heard.
            LastHeard = Now
            PollingInterval = 0
            ' FirmwareVer is a String, so this stores the text "-1".
            FirmwareVer = -1
            Type = ""
            InsteonAddress = ""
            DevClass.Initialize()
        End Sub
    End Structure

#End Region

#Region "Background Processing"
    'Lets give these different job threads enumerators to easily reference different job types
    Partial Friend Class BackgroundUpdate
        'Define enumators for different job types
        Public Const JOB_NOJOBTODO = 0
        Public Const JOB_PROGRAMDEVICE = 1
        Public Const JOB_DOWNLOADLINKS = 2
        Public Const JOB_PROGRAMGROUP = 3
        Public Const JOB_UPDATEGROUP = 4
        Public Const JOB_REPROGRAMGROUP = 5
        Public Const JOB_REPROGRAMALL = 6
        Public Const JOB_DELETELNKS = 7
        Public Const JOB_ADDTAPDEVICE = 8
        Public Const JOB_TESTCOMM = 9
        Public Const JOB_REPLACEDEVICE = 10
        Public Const JOB_REPLACEPLC = 11
        Public Const JOB_HARDRESET = 12
        Public Const JOB_ADDIDS = 13
        'Define class variables
        Private JobType As Integer 'Job Type based on singleton integers above
        Private JobRunning As Boolean 'Boolean flag indicating whether the thread is currently active
        Private StatusMsg As String 'Initial job status message
        Private OldStatusMsg As String 'Maintain old status for comparison before updates
        Private PrimaryProgressMsg As String
        Private OldPrimaryProgressMsg As String
        Private Root As HSPI
        'Parameters for the Program Device tasks
        Private TargetDevice As String
        Private TargetDeviceIndex As Integer
        'Parameters for the Program Group tasks
        Private NumPartic As Integer
        Private Partic As String
        Private EditIndex As Integer
        Private Name As String
        Private Location As String
        'Parameters for the Add Tap Device task
        Private Type As String
        Private Ver As String
        'For passing the replace device
        Private ReplaceSrc As String
        Private ReplaceDst As String
        'Parameters for the Manage Links task
        Private LinkManageList() As Boolean
        'Boolean flags that indicate if the data has been set for the background processing task
        Private HaveDeviceJobData As Boolean = False
        Private HaveGroupJobData As Boolean = False
        Private HaveLinkManageJobData As Boolean = False
        Private HaveTapAddJobData As Boolean = False
        Private HaveReplaceDeviceJobData As Boolean = False
        Private HaveReplacePLCJobData As Boolean = False
        'System Devices
        Private JobThread As System.Threading.Thread

        Public Sub New(ByRef lRoot As HSPI)
            Root = lRoot
            JobRunning = False
            JobType = JOB_NOJOBTODO
            HaveDeviceJobData = False
            HaveGroupJobData = False
            HaveLinkManageJobData = False
            HaveTapAddJobData = False
            HaveReplaceDeviceJobData = False
            HaveReplacePLCJobData = False
        End Sub

        ''' <summary>
        ''' This function is called to determine whether the job is currently active
        ''' </summary>
        ''' <returns>True if the background process is active, false otherwise</returns>
        ''' <remarks></remarks>
        Public Function IsJobRunning() As Boolean
            ' Both a job type and the running flag are required. Either one alone reports idle.
            If (JobType = JOB_NOJOBTODO) Or (JobRunning = False) Then
                Return False
            Else
                Return True
            End If
        End Function


        ''' <summary>
        ''' This function returns the latest status message of the background job.
        ''' </summary>
        ''' <returns>Latest status string </returns>
        ''' <remarks></remarks>
        Public Function GetStatusMsg() As String
            Return (StatusMsg)
        End Function
        Public Sub SetPrimaryProgressMsg(ByRef Msg As String)
            PrimaryProgressMsg = Msg
        End Sub
        Public Function GetProgressMsg() As String
            Return (PrimaryProgressMsg)
        End Function

        ''' <summary>
        ''' This function is called to set the data for a background group programming task
        ''' </summary>
        ''' <param name="lNumPartic">Number of device participants in the group</param>
        ''' <param name="lPartic">List of participants connected with | marks</param>
        ''' <param name="lName">Name of the group</param>
        ''' <param name="lLocation">Location designation of group</param>
        ''' <param name="lEditIndex">Group ID of the group (0 if creating a new group)</param>
        ''' <remarks></remarks>
        Public Sub SetGroupJobData(ByVal lNumPartic As Integer, ByVal lPartic As String, ByVal lName As String, ByVal lLocation As String, ByVal lEditIndex As Integer)
            ' Job data can only be set while no job runs. A refused call is only logged.
            If (JobRunning = True) Then
                gLogManager.OutputHSLog("Error: Attempting to set group job data when a job is currently running.", 2)
            Else
                gLogManager.OutputHSLog("Set group job data :" & lPartic & " Num:" & Str(lNumPartic), 2)
                HaveGroupJobData = True
                NumPartic = lNumPartic
                Partic = lPartic
                Name = lName
                Location = lLocation
                EditIndex = lEditIndex
            End If
        End Sub

        ''' <summary>
        ''' This function is called to setup the device type data for the Tap ADD procedure.
        ''' </summary>
        ''' <param name="DeviceID">Device ID that the background process will look for, once found the scan will stop.</param>
        ''' <param name="DeviceName"> Device name that the background process will assign to the new tap device</param>
        ''' <param name="DevType">Tap device type (hex digits from TAP maintenance or traffic)</param>
        ''' <param name="FirmwareVer">Tap device firmware version digits</param>
        ''' <remarks></remarks>
        Public Sub SetTapAddJobData(ByVal DeviceID As String, ByVal DeviceName As String, ByVal DevType As String, ByVal FirmwareVer As String)
            If (JobRunning = True) Then
                gLogManager.OutputHSLog("Error: Attempting to set group job data when a job is currently running.", 2)
            Else
                gLogManager.OutputHSLog("Set tap add job data :" & DeviceID & " Name:" & DeviceName & " Type:" & DevType & " Firmware:" & FirmwareVer, 2)
                ' TargetDevice and Name are shared with the device and group jobs, so setting tap
                ' data overwrites them.
                HaveTapAddJobData = True
                TargetDevice = DeviceID
                Name = DeviceName
                Type = DevType
                Ver = FirmwareVer
            End If
        End Sub

        Public Sub SetDeviceJobData(ByVal DeviceID As String)
            If (JobRunning = True) Then
                gLogManager.OutputHSLog("Error: Attempting to set device job data when a job is currently running.", 2)
            Else
                'Just need to pass the target device string before launching a link program or update request
                HaveDeviceJobData = True
                TargetDevice = DeviceID
            End If
        End Sub
        Public Sub SetLinkManageJobData(ByVal DeviceIndex As Integer, ByRef LinkIndex() As Boolean)
            If (JobRunning = True) Then
                gLogManager.OutputHSLog("Error: Attempting to set link manage job data when a job is currently running.", 2)
            Else
                'This function sends an array containing which links for a selected device should be deleted.
                ' The array should be the same number of links as the unit has, e.g if the unit has 25 links, then
                ' the array should have the same UBound value as NumLinks-1 (or 24) with true/false values set for each
                ' link index that should be deleted.
                HaveLinkManageJobData = True
                TargetDeviceIndex = DeviceIndex
                ' Arrays are reference types, so this keeps the caller's array, and later changes
                ' by the caller are seen by the job.
                LinkManageList = LinkIndex
            End If
        End Sub

        Public Sub SetReplaceDeviceJobData(ByVal SrcDevice As String, ByVal DestDevice As String)
            If (JobRunning = True) Then
                gLogManager.OutputHSLog("Error: Attempting to set Replace Device job data when a job is currently running.", 2)
            Else
                'Just need to pass the tartget device string before launching a link program or update request
                HaveReplaceDeviceJobData = True
                ReplaceSrc = SrcDevice
                ReplaceDst = DestDevice
            End If
        End Sub

        Public Sub SetReplacePLCJobData(ByVal OldAddress As String)
            If (JobRunning = True) Then
                gLogManager.OutputHSLog("Error: Attempting to set Replace PLC job data when a job is currently running.", 2)
            Else
                'Just need to pass the tartget device string before launching a link program or update request
                HaveReplacePLCJobData = True
                ' ReplaceSrc is shared with the replace-device job, so whichever setter runs last
                ' wins.
                ReplaceSrc = OldAddress
            End If
        End Sub

        ''' <summary>
        ''' This function is used to launch all background task types listed under public constants at the
        ''' beginning of the class. Assign the specific job data before calling this function so that it can
        ''' launch a new thread using the proper type and be able to find any associated job data.
        ''' </summary>
        ''' <param name="lJobType">Type of job to initiate the update thread on</param>
        ''' <remarks></remarks>
        Public Sub StartJob(ByVal lJobType As Integer)
            'Assign the job type
            JobType = lJobType

            'Ensure the type of job is valid and the job specific data has been setup
            Select Case JobType
                ' Job types not listed below, such as JOB_REPROGRAMGROUP, JOB_TESTCOMM,
                ' JOB_HARDRESET and JOB_ADDIDS, start without any data check.
                Case JOB_PROGRAMDEVICE, JOB_DOWNLOADLINKS
                    If HaveDeviceJobData = False Then
                        gLogManager.OutputHSLog("Error: Job data was not setup for the background link programming task.  The job could not be started.", 3)
                        Exit Sub
                    End If
                Case JOB_PROGRAMGROUP, JOB_UPDATEGROUP
                    If HaveGroupJobData = False Then
                        gLogManager.OutputHSLog("Error: Job data was not setup for the background group program task.  The job could not be started.", 3)
                        Exit Sub
                    End If
                Case JOB_REPROGRAMALL
                    'Do not need to setup for this one, the EE values are set from the local database
                Case JOB_DELETELNKS
                    If HaveLinkManageJobData = False Then
                        gLogManager.OutputHSLog("Error: Job data was not setup for the background link manage task.  The job could not be started.", 3)
                        Exit Sub
                    End If
                Case JOB_ADDTAPDEVICE
                    If HaveTapAddJobData = False Then
                        gLogManager.OutputHSLog("Error: Job data was not setup for the background tap-add device task.  The job could not be started.", 3)
                        Exit Sub
                    End If
                Case JOB_REPLACEDEVICE
                    If HaveReplaceDeviceJobData = False Then
                        gLogManager.OutputHSLog("Error: Job data was not setup for the background replace device task.  The job could not be started.", 3)
                        Exit Sub
                    End If
                Case JOB_REPLACEPLC
                    If HaveReplacePLCJobData = False Then
                        gLogManager.OutputHSLog("Error: Job data was not setup for the background replace PLC task.  The job could not be started.", 3)
                        Exit Sub
                    End If
            End Select

            'The background task has been setup for the specific job type, so we can launch the thread
            'Initialize primary progress status message
            PrimaryProgressMsg = ""
            gLogManager.OutputHSLog("Launching new BackgroundUpdate Thread with job type" & Str(JobType) & "...", 3)
            ' Each call starts a new thread. Nothing here checks whether a job is already running.
            JobThread = New System.Threading.Thread(AddressOf DoJob)
            JobThread.Start()
            'Wait until the background thread has set its status
            While (StatusMsg = "")
                System.Threading.Thread.Sleep(50)
            End While
        End Sub

    End Class


#End Region

End Class
