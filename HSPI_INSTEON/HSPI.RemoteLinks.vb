Option Explicit On

Partial Public Class HSPI
    Private Const MAX_LINKS_SUPPORTED As Integer = 512                      ' The max links that can be downloaded per device, careful with this number, too many devices and too many links could run our of memory

    '**********************************************************************************************************************************************
    '
    '  Interface constants and vars
    '
    '**********************************************************************************************************************************************

    '*************************************************************************************************
    '
    '* Routine: OptimizedPeekRemoteMemory
    '
    '  This function will peek a remote memory address and remember the last address that was read
    '  Writing to address 9 (MSB) only needs to happen if the MSB is different
    '  Writing to address 8 (LSB) must happen every time
    '*************************************************************************************************
    Public Function OptimizedPeekRemoteMemory(ByVal InsteonID As String, ByVal MemAddress As Integer, ByRef Value As Byte, ByRef LastMemAddress As Integer) As Boolean
        ' LastMemAddress is in and out: pass -1 when unknown, then keep passing the same variable
        ' for a run of reads so the MSB command is skipped while addresses stay in one 256-byte
        ' page.
        Dim TargetID As String
        Dim Cmd As String
        Dim Ack As String
        Dim Cmds() As String
        Dim Response As String
        Dim DeviceIndex As Integer
        Dim tMemAddress As String
        Dim LastMemAddress_ As String
        Dim LastMemAddress_MSB As String
        Dim LastMemAddress_LSB As String
        Dim MemAddress_MSB As String
        Dim MemAddress_LSB As String

        Try
            Dim Target(2) As String
            Dim Flags As String
            Dim Data As String = ""
            Dim Index As Integer
            Dim DataByte As Integer
            Dim tDataByte As Integer
            Dim LastDataByte As Integer
            Dim TimeoutOverride As Double
            Dim IM As String
            Dim IS1 As String
            Dim IS2 As String
            Dim IsExtended As Boolean

            If gInterfaceIsGood = False Then
                Return False
            End If

            'Get exclusive access to the insteon interface
            If gResourceMgr.RequestExclusive(RESOURCE_INTERFACE, 5) = False Then
                Return False
            End If

            ' A result of -1 only skips the statistics; the peek still runs. From here on every
            ' return releases the exclusive lock, including the error path.
            DeviceIndex = FindDeviceIndexFromInsteonID(InsteonID)

            ' MemAddress must be 0 to &HFFFF. It is padded to four hex digits and split into two
            ' bytes, e.g. &HFF8 gives "0FF8", MSB "0F", LSB "F8". A negative or larger value gives
            ' more digits and the split takes the wrong bytes.
            tMemAddress = Hex(MemAddress)
            'Set to equivalent lengths
            Select Case Len(tMemAddress)
                Case 1
                    tMemAddress = "000" & tMemAddress
                Case 2
                    tMemAddress = "00" & tMemAddress
                Case 3
                    tMemAddress = "0" & tMemAddress
            End Select

            MemAddress_MSB = tMemAddress.Substring(0, 2)
            MemAddress_LSB = tMemAddress.Substring(2, 2)

            ' If LastAddress was unknown, LastMemAddress would be -1
            If LastMemAddress = -1 Then
                ' "XX" never equals a two-digit hex pair, so an unknown last address always forces
                ' the MSB command.
                LastMemAddress_MSB = "XX"
                LastMemAddress_LSB = "XX"
                LastMemAddress_ = ""
            Else
                ' create a string for last memory address.
                LastMemAddress_ = Hex(LastMemAddress)
                'Set to equivalent lengths
                Select Case Len(LastMemAddress_)
                    Case 1
                        LastMemAddress_ = "000" & LastMemAddress_
                    Case 2
                        LastMemAddress_ = "00" & LastMemAddress_
                    Case 3
                        LastMemAddress_ = "0" & LastMemAddress_
                End Select

                ' Get the Most Significant and Less Sig bytes for MemAlloc addr
                LastMemAddress_MSB = LastMemAddress_.Substring(0, 2)
                LastMemAddress_LSB = LastMemAddress_.Substring(2, 2)
            End If

            util.gLogManager.OutputHSLog("Optimized Peek Remote Memory " & InsteonID & ":" & tMemAddress, util.LogType.DIAGNOSTIC)

            'Remove the dashes
            Target(0) = InsteonID.Substring(0, 2)
            Target(1) = InsteonID.Substring(3, 2)
            Target(2) = InsteonID.Substring(6, 2)

            ' from ID
            IM = gInterfaceInsteonID.Substring(0, 2)
            IS1 = gInterfaceInsteonID.Substring(3, 2)
            IS2 = gInterfaceInsteonID.Substring(6, 2)

            Index = 1
            ' Before we read the LSB address, if the MSB is different,
            ' Then change that first =============================================================
            If LastMemAddress_MSB <> MemAddress_MSB Then
                util.gLogManager.OutputHSLog("Optimized Peek Remote Memory reset MSB for " & InsteonID & ": " & MemAddress_MSB, util.LogType.DIAGNOSTIC)

                IsExtended = False

                ' Now here is where the peek actually happens. Which is really, a poke to the Address you want to peek at, then to send a cmd to read that address
                Do Until Index > gLLRetries + 1 Or IsExtended = True

                    Cmd = "00 00" & " 00 "

                    Cmd = Cmd & Target(0) & " " & Target(1) & " " & Target(2)

                    ' HOPSNIBBLE(gHops) completes the byte after the literal 0, so it has to be a
                    ' single hex digit and gHops a valid index into it.
                    Cmd = Cmd & " 0" & HOPSNIBBLE(gHops) & " 28 " & MemAddress_MSB

                    ' Log the transmit event
                    If DeviceIndex > -1 Then gDevice(DeviceIndex).TotalInteractions += 1

                    If Transmit_Insteon_RAW(Cmd) = False Then
                        gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
                        Return False
                    End If

                    ' "02" message
                    Ack = "04 " & Target(0) & " " & Target(1) & " " & Target(2)

                    Ack = Ack & " " & IM & " " & IS1 & " " & IS2

                    Ack = Ack & " ** 28 " & MemAddress_MSB

                    ' "22" message
                    Response = "01 " & Target(0) & " " & Target(1) & " " & Target(2)

                    Response = Response & " " & IM & " " & IS1 & " " & IS2

                    Response = Response & " ** 28 " & MemAddress_MSB

                    If WaitForInsteonRawMulti(Ack, Response, gWaitTimeout, DataByte) = "" Then
                        util.gLogManager.OutputHSLog("No ACK for set MSB on remote peek to " & InsteonID & " (Try #" & Trim$(Str$(Index)) & " FAILED)", util.LogType.DIAGNOSTIC)
                        If DeviceIndex > -1 Then gDevice(DeviceIndex).FailedInteractions += 1
                    Else
                        IsExtended = True
                    End If

                    Index += 1
                Loop

                ' This means we failed on all retries
                If IsExtended = False Then
                    util.gLogManager.OutputHSLog("Could not get data from remote device, no ACK for set MSB on remote peek to " & InsteonID, util.LogType.DIAGNOSTIC)
                    gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
                    Return False
                End If
                ' ================================================================================
            End If


            ' Now we need to read the value from the LSB.
            ' Now here is where the peek actually happens. Which is really, a poke to the Address you want to peek at, then to send a cmd to read that address
            Index = 1
            IsExtended = False
            Do Until Index > gLLRetries + 1 Or IsExtended = True

                Cmd = "00 00" & " 00 "

                Cmd = Cmd & Target(0) & " " & Target(1) & " " & Target(2)

                Cmd = Cmd & " 0" & HOPSNIBBLE(gHops) & " 2B " & MemAddress_LSB 'This memory address poke will specify to the Target device what memory address we want to peek at, and the returning cmd will have the value

                ' Log the transmit event
                If DeviceIndex > -1 Then gDevice(DeviceIndex).TotalInteractions += 1
                If Transmit_Insteon_RAW(Cmd) = False Then
                    gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
                    Return False
                End If

                ' Now Read the value T
                ' were look for an ack = A4 to the set memory address command/poke
                ' "02" message
                Ack = "04 " & Target(0) & " " & Target(1) & " " & Target(2)     ' from Addr (Target)

                Ack = Ack & " " & IM & " " & IS1 & " " & IS2                    ' to ID

                ' Unlike the MSB step, the LSB is not part of the match pattern, because the byte
                ' at that position of the reply is the value parsed below.
                Ack = Ack & " ** 2B"               ' command

                ' Now Read the value 
                ' if we get an act to the set address, we will then wait for a read reply and parse the data 
                ' "22" message
                Response = "01 " & Target(0) & " " & Target(1) & " " & Target(2) ' from Addr 
                Response = Response & " " & IM & " " & IS1 & " " & IS2           ' to ID

                Response = Response & " ** 2B"

                'Wait for response for gWaitTimeout/1000 seconds
                Data = WaitForInsteonRawMulti(Ack, Response, gWaitTimeout, DataByte)
                If Data = "" Then
                    util.gLogManager.OutputHSLog("No ACK for remote peek to " & InsteonID & " (Try #" & Trim$(Str$(Index)) & " FAILED)", util.LogType.DIAGNOSTIC)
                    If DeviceIndex > -1 Then gDevice(DeviceIndex).FailedInteractions += 1
                Else
                    IsExtended = True
                End If

                Index += 1
            Loop

            'This means we failed on all retries
            If IsExtended = False Then
                util.gLogManager.OutputHSLog("Could not get data from remote device, no ACK for peek to " & InsteonID, util.LogType.DIAGNOSTIC)
                gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
                Return False
            End If

            ' Done with the read, so parse the data, the value is at index 9 of the string split
            ' Build 988 ================================================================================
            Cmds = Split(Data, " ")
            ' In both match patterns 2B is token 8, so token 9 is the byte that follows it in the
            ' matched message, which is the value read.
            Value = CByte(Convert.ToInt32(Cmds(9), 16))
            ' For saving the Last Read Address
            LastMemAddress = MemAddress
            ' ================================================================================

            gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
            Return True

        Catch ex As Exception
            util.gLogManager.ReportError("Error In OptimizedPeekRemoteMemory: " & ex.ToString)
            gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
            Return False
        End Try
    End Function

    '*************************************************************************************************
    '
    '* Routine: OptimizedPokeRemoteMemory
    '
    '  This function will peek the address first and only write the value if it is different
    '*************************************************************************************************
    Public Function OptimizedPokeRemoteMemory(ByVal InsteonID As String, ByVal Address As Integer, ByVal Value As Byte, ByRef LastAddress As Integer) As Boolean
        ' Peek and poke are two separate lock sessions; the poke writes to whatever address the
        ' peek left set on the device. LastAddress is shared with the peek for the same MSB
        ' saving.
        Dim CurrentValue As Byte
        Try
            If OptimizedPeekRemoteMemory(InsteonID, Address, CurrentValue, LastAddress) = False Then
                Return False
            End If

            ' When the value already matches, no write is sent and True is returned.
            If Value <> CurrentValue Then
                'Replace the value
                If PokeRemoteMemoryAfterPeek(InsteonID, Value) = False Then
                    Return False
                End If
            End If

        Catch ex As Exception
            util.gLogManager.ReportError("Error In PokeRemoteMemory: " & ex.ToString)
            Return False
        End Try

        Return True
    End Function

    '*************************************************************************************************
    '
    '* Routine: PokeRemoteMemoryAfterPeek
    '
    '  This function will write to a previously read address by poking the 29 command which
    '  will use the last address peeked in 2B for 29 command
    '*************************************************************************************************
    Public Function PokeRemoteMemoryAfterPeek(ByVal InsteonID As String, ByVal Value As Byte) As Boolean
        ' Writes to the address set by the last 28 and 2B commands sent to this device, so it only
        ' belongs right after a successful peek of the same device. The value is part of both
        ' match patterns.
        Dim TargetID As String
        Dim Cmd As String
        Dim Ack As String
        Dim Response As String
        Dim DeviceIndex As Integer
        Try
            Dim Target(0 To 2) As String
            Dim Flags As String
            Dim Index As Integer
            Dim DataByte As Integer
            Dim IM As String
            Dim IS1 As String
            Dim IS2 As String
            Dim IsExtended As Boolean

            If gInterfaceIsGood = False Then
                Return False
            End If

            ' Get exclusive access to the insteon interface
            If gResourceMgr.RequestExclusive(RESOURCE_INTERFACE, 5) = False Then
                Return False
            End If

            util.gLogManager.OutputHSLog("Poke Remote Memory to previously peeked address on " & InsteonID & " to " & util.HexDigits2(Value), util.LogType.DIAGNOSTIC)
            DeviceIndex = FindDeviceIndexFromInsteonID(InsteonID)

            ' Remove the dashes
            Target(0) = InsteonID.Substring(0, 2)
            Target(1) = InsteonID.Substring(3, 2)
            Target(2) = InsteonID.Substring(6, 2)

            IM = gInterfaceInsteonID.Substring(0, 2)
            IS1 = gInterfaceInsteonID.Substring(3, 2)
            IS2 = gInterfaceInsteonID.Substring(6, 2)

            Index = 1
            IsExtended = False

            Do Until Index > gLLRetries + 1 Or IsExtended = True
                Cmd = "00 00" & " 00 "
                ' to ID
                Cmd = Cmd & Target(0) & " " & Target(1) & " " & Target(2)
                ' Max hops
                Cmd = Cmd & " 0" & HOPSNIBBLE(gHops) & " 29 " & util.HexDigits2(Value)

                If DeviceIndex > -1 Then gDevice(DeviceIndex).TotalInteractions += 1
                'Send poke value command
                If Transmit_Insteon_RAW(Cmd) = False Then
                    gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
                    Return False
                End If

                ' Wait For the ack from the previous set memory command
                ' "02" message
                Ack = "04 " & Target(0) & " " & Target(1) & " " & Target(2)
                Ack = Ack & " " & IM & " " & IS1 & " " & IS2
                Ack = Ack & " ** 29 " & util.HexDigits2(Value)
                ' "22" message
                Response = "01 " & Target(0) & " " & Target(1) & " " & Target(2)
                Response = Response & " " & IM & " " & IS1 & " " & IS2
                Response = Response & " ** 29 " & util.HexDigits2(Value)

                If WaitForInsteonRawMulti(Ack, Response, gWaitTimeout, DataByte) = "" Then
                    If DeviceIndex > -1 Then gDevice(DeviceIndex).FailedInteractions += 1
                    util.gLogManager.OutputHSLog("No ACK for remote poke to " & InsteonID & " (Try #" & Trim$(Str$(Index)) & " FAILED)", util.LogType.DIAGNOSTIC)
                Else
                    IsExtended = True
                End If

                Index += 1
            Loop

            If IsExtended = False Then
                util.gLogManager.OutputHSLog("Could not set data to remote device, no ACK for remote poke to " & InsteonID, util.LogType.DIAGNOSTIC)
                gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
                Return False
            End If

            gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
            Return True
        Catch ex As Exception
            util.gLogManager.ReportError("Error In PokeRemoteMemoryAfterPeek: " & ex.ToString)
            gResourceMgr.ReleaseExclusive(RESOURCE_INTERFACE)
            Return False
        End Try
    End Function

    '*************************************************************************************************
    '
    '* Routine: PeekRemoteAndSaveAsSpecialValue
    '
    '   This function accepts params to peek a remote device and save the value as a new special var list
    '
    '*************************************************************************************************
    Public Function PeekRemoteAndSaveAsSpecialValue(ByVal InsteonID As String, ByVal PeekAddr As Integer, ByRef LastAddressRead As Integer, ByRef SPVN() As String, ByRef SPVV() As String, ByRef SPVCnt As Integer, ByVal ValName As String) As Boolean
        Dim Value As Byte

        If OptimizedPeekRemoteMemory(InsteonID, PeekAddr, Value, LastAddressRead) = False Then
            util.gLogManager.OutputHSLog("Could not retrieve remote special value " & ValName & " from Insteon device " & InsteonID & " location 0x" & Hex(PeekAddr), util.LogType.DIAGNOSTIC)
            Return False
        End If

        ' SPVN and SPVV must have room at SPVCnt. The count advances only on success, so a failed
        ' read adds no entry. The byte is stored as a decimal string, e.g. &HFF as "255".
        SPVN(SPVCnt) = ValName
        SPVV(SPVCnt) = Value.ToString
        SPVCnt += 1

        Return True
    End Function

    '**********************************************************************************************************************************************
    '
    '  Methods that read and modify the link table of each device
    '
    '**********************************************************************************************************************************************
    Function ProgramRemoteLink(ByVal RemAddr As String, ByVal SrcAddr As String, ByVal GrpNum As Integer, ByVal OnLevel As Integer, ByVal RampRate As Integer, _
                                      ByVal SrcIsController As Boolean, Optional ByVal GrpByte As Integer = -1) As Boolean
        ' OnLevel and RampRate are percentages. Returns True without writing when an identical
        ' link already exists; rewrites the matching record in place when only level or rate
        ' changed; otherwise writes a new record at a free index.
        Dim MemLoc As Integer
        Dim MemVal As Byte
        Const RECORD_LENGTH As Integer = 8
        Dim RECORD(RECORD_LENGTH - 1) As Byte
        Dim LinkFlags As Byte
        Dim Index As Integer
        Dim LastAddress As Integer
        Dim LinkIndex As Integer
        Dim MaxIndex As Integer

        Dim DeviceIndex As Integer
        Dim SaveSetupName As String

        Dim ExactLinkExists As Boolean
        Dim IsDuplicateLink As Boolean
        Dim ReUseLinkIndex As Integer
        Dim ReUseLinkCounter As Integer
        Dim IDParts() As String

        Dim LinkTableArray() As Boolean
        Dim Level As Integer
        Dim Rate As Integer
        Dim OriginalPollingSetting As Boolean

        LastAddress = -1

        ' Indexes 0 to MAX_LINKS_SUPPORTED, 513 slots; an InternalIndex outside that range throws
        ' when marked below and the call returns False.
        ReDim LinkTableArray(MAX_LINKS_SUPPORTED)

        'Make sure the value is not out of bounds (max = 254)
        Level = CInt(Math.Min(254, OnLevel * 254 / 100))
        Rate = CInt(Math.Min(31, RampRate * 31 / 100))


        Try
            If gInterfaceIsGood = False Then
                Return False
            End If

            DeviceIndex = FindDeviceIndexFromInsteonID(RemAddr)
            If DeviceIndex = -1 Then
                util.gLogManager.OutputHSLog("Invalid Insteon ID passed to GetLinkTableForDevice of '" & RemAddr & "'", util.LogType.DIAGNOSTIC)
                Return False
            End If

            ' Settings are keyed by array index, e.g. "Device 3"; Trim removes the leading space
            ' Str adds.
            SaveSetupName = "Device " & Trim(Str(DeviceIndex))

            ' if the device links aren't downloaded, get them now
            If util.GetBoolSetting(SaveSetupName, "LinksDownloaded", False) = False Then
                util.gLogManager.OutputHSLog("ProgramRemoteLink was called but the link table for device " & RemAddr & " was not yet downloaded.  Download required.", util.LogType.DIAGNOSTIC)
                If GetLinkTableForDevice(RemAddr, True) = False Then
                    Return False
                End If
            End If

            'Stop polling so packets go through instantly and there is no packet collision
            OriginalPollingSetting = gPollingEnabled
            ' Every later return, including the error path, puts the saved polling value back.
            gPollingEnabled = False

            ' Worked values: SrcIsController False gives &HE2, True gives &HA2.
            LinkFlags = &H0
            LinkFlags = CByte(LinkFlags + &H80)     'bit 7 = record in use
            'If the source is not the controller, this device is the controller: set bit 6
            If SrcIsController = False Then
                LinkFlags = CByte(LinkFlags + &H40)   'bit 6 = Is Controller
            End If
            LinkFlags = CByte(LinkFlags + &H20)     'bit 5 on
            LinkFlags = CByte(LinkFlags + &H2)      'bit 1 always on

            ' Record layout: flags, group, the three source ID bytes, level, rate, then GrpByte or
            ' 0 when none was given.
            RECORD(0) = LinkFlags
            RECORD(1) = CByte(GrpNum)

            RECORD(2) = Convert.ToByte(SrcAddr.Substring(0, 2), 16)      'Converts to a hex value at the byte level
            RECORD(3) = Convert.ToByte(SrcAddr.Substring(3, 2), 16)      'Converts to a hex value at the byte level
            RECORD(4) = Convert.ToByte(SrcAddr.Substring(6, 2), 16)      'Converts to a hex value at the byte level

            RECORD(5) = CByte(Level)
            RECORD(6) = CByte(Rate)

            If GrpByte > -1 Then RECORD(7) = CByte(GrpByte) Else RECORD(7) = &H0

            ' Does the link entry already exist ?
            ExactLinkExists = False
            ' Is this a duplicate of a group link with a new group number?
            IsDuplicateLink = False
            
            ' A match needs the same source ID, group and flags byte; level and rate are not part
            ' of the match, so a controller entry with new values is reused in place instead of
            ' added.
            For LinkIndex = 1 To gDevice(DeviceIndex).NumLinks
                If ((gDevice(DeviceIndex).Links(LinkIndex).DeviceID = SrcAddr) And (gDevice(DeviceIndex).Links(LinkIndex).GroupNum = GrpNum) And (gDevice(DeviceIndex).Links(LinkIndex).Flags = RECORD(0))) Then
                    'Need to check Data3 first otherwise responder links will cause false positive for IsDuplicateLink because different groups will have the same data3
                    'Although Data3 (off/on button) should not be used anymore it will be used just here just in case that's all the user has
                    'It will check to see if the off or on button has been checked, and if so, if the updated values are different
                    'so that the link can be updated when the checkbox changed
                    If (gDevice(DeviceIndex).Links(LinkIndex).Flags & &H40) = 0 Then
                        'Responder Device
                        If gDevice(DeviceIndex).Links(LinkIndex).Data3 = RECORD(7) Then
                            ExactLinkExists = True
                        End If
                    Else
                        'Controller device
                        If gDevice(DeviceIndex).Links(LinkIndex).Data3 = RECORD(7) Then
                            ExactLinkExists = True
                            If gDevice(DeviceIndex).Links(LinkIndex).Data1 <> Level Or gDevice(DeviceIndex).Links(LinkIndex).Data2 <> Rate Then
                                IsDuplicateLink = True
                                ReUseLinkIndex = gDevice(DeviceIndex).Links(LinkIndex).InternalIndex
                                ReUseLinkCounter = LinkIndex
                            End If
                        End If
                    End If
                End If

                ' Stops at the first exact match, so only the first of several matching entries is
                ' considered.
                If ExactLinkExists = True Then
                    Exit For
                End If
            Next

            ' If there is already a link for this entry let's just quit for now, will possibly add smarter code later to handle duplicate code
            If ExactLinkExists = True And IsDuplicateLink = False Then

                util.gLogManager.OutputHSLog("ProgramRemoteRecord not needed of " & RemAddr & " to " & util.HexDigits2(RECORD(0).ToString) & _
                                                   util.HexDigits2(RECORD(1).ToString) & util.HexDigits2(RECORD(2).ToString) & util.HexDigits2(RECORD(3).ToString) & util.HexDigits2(RECORD(4).ToString) & _
                                                    util.HexDigits2(RECORD(5).ToString) & util.HexDigits2(RECORD(6).ToString) & util.HexDigits2(RECORD(7).ToString), util.LogType.DIAGNOSTIC)

                ' Restore polling status to original state
                gPollingEnabled = OriginalPollingSetting

                'This is no error, we return True
                Return True
            End If

            ' A reused record keeps its physical index and list position; only new records get a
            ' free index and a new list entry.
            If IsDuplicateLink = False Then

                ' Zero out the array to mark used Links
                For MaxIndex = 0 To MAX_LINKS_SUPPORTED
                    LinkTableArray(MaxIndex) = False
                Next

                ' Marked the used index
                For LinkIndex = 1 To gDevice(DeviceIndex).NumLinks
                    LinkTableArray(gDevice(DeviceIndex).Links(LinkIndex).InternalIndex) = True
                Next

                ' Skip index zero because index zero is reserved for links that are
                ' controllers of this device. This really only applies to RF devices
                ' but just ignore it.
                Index = 1
                ReUseLinkIndex = -1
                ' The search stops before MAX_LINKS_SUPPORTED, so physical indexes 1 to 511 can be
                ' handed out and 512 is never chosen.
                Do While Index < MAX_LINKS_SUPPORTED And ReUseLinkIndex = -1
                    ' See if we found a free entry
                    If LinkTableArray(Index) = False Then
                        ReUseLinkIndex = Index
                    End If
                    Index += 1
                Loop

                If ReUseLinkIndex = -1 Then
                    util.gLogManager.OutputHSLog("Warning - No free link table entries for device " & gDevice(DeviceIndex).InsteonAddress & " Can not program new link!", util.LogType.WARNING_MESSAGE)
                    ' Restore polling status to original state
                    gPollingEnabled = OriginalPollingSetting
                    Return False
                End If

                util.gLogManager.OutputHSLog("ProgramRemoteRecord of " & RemAddr & " - Index:" & ReUseLinkIndex & " to " & util.HexDigits2(RECORD(0).ToString) & _
                                               util.HexDigits2(RECORD(1).ToString) & util.HexDigits2(RECORD(2).ToString) & util.HexDigits2(RECORD(3).ToString) & util.HexDigits2(RECORD(4).ToString) & _
                                                util.HexDigits2(RECORD(5).ToString) & util.HexDigits2(RECORD(6).ToString) & util.HexDigits2(RECORD(7).ToString), util.LogType.DIAGNOSTIC)

            Else
                ' Otherwise it is a link we should reuse the old index
                util.gLogManager.OutputHSLog("REProgramRemoteRecord of " & RemAddr & " - Index:" & ReUseLinkIndex & " to " & util.HexDigits2(RECORD(0).ToString) & _
                                               util.HexDigits2(RECORD(1).ToString) & util.HexDigits2(RECORD(2).ToString) & util.HexDigits2(RECORD(3).ToString) & util.HexDigits2(RECORD(4).ToString) & _
                                                util.HexDigits2(RECORD(5).ToString) & util.HexDigits2(RECORD(6).ToString) & util.HexDigits2(RECORD(7).ToString), util.LogType.DIAGNOSTIC)
            End If

            ' Records grow downward from &H1000, eight bytes each: index 1 starts at &HFF8, index
            ' 2 at &HFF0, index 511 at &H008. Every start is a multiple of 8, so a record never
            ' crosses a 256-byte page and the MSB is sent at most once per record.
            MemLoc = &H1000 - (ReUseLinkIndex * RECORD_LENGTH)
            ' Now we should have space in the link table to handle it
            For Index = 0 To RECORD_LENGTH - 1
                If OptimizedPeekRemoteMemory(RemAddr, (MemLoc + Index), MemVal, LastAddress) = False Then
                    ' Restore polling status to original state
                    gPollingEnabled = OriginalPollingSetting
                    Return False
                End If

                'Replace the value
                If MemVal <> RECORD(Index) Then
                    If PokeRemoteMemoryAfterPeek(RemAddr, RECORD(Index)) = False Then
                        ' Restore polling status to original state
                        gPollingEnabled = OriginalPollingSetting
                        Return False
                    End If
                End If
            Next

            ' New entries go at NumLinks + 1, so Links must have room for one more than the
            ' current count.
            If IsDuplicateLink = False Then
                ' Update link count
                ReUseLinkCounter = gDevice(DeviceIndex).NumLinks + 1
                gDevice(DeviceIndex).NumLinks = ReUseLinkCounter
                util.SaveIntSetting(SaveSetupName, "NumLinks", ReUseLinkCounter)
            End If

            ' Add to internal link table
            gDevice(DeviceIndex).Links(ReUseLinkCounter).DeviceID = SrcAddr
            gDevice(DeviceIndex).Links(ReUseLinkCounter).GroupNum = CByte(GrpNum)
            gDevice(DeviceIndex).Links(ReUseLinkCounter).Flags = RECORD(0)
            gDevice(DeviceIndex).Links(ReUseLinkCounter).Data1 = RECORD(5)
            gDevice(DeviceIndex).Links(ReUseLinkCounter).Data2 = RECORD(6)
            gDevice(DeviceIndex).Links(ReUseLinkCounter).Data3 = RECORD(7)

            gDevice(DeviceIndex).Links(ReUseLinkCounter).InternalIndex = ReUseLinkIndex
            ' Str on a positive number adds a leading space, so the key reads "Link 5", the same
            ' form DeleteLink writes with "Link " and ToString. The value is the eight record
            ' bytes in hex followed by the decimal physical index.
            util.SaveStringSetting(SaveSetupName, "Link" & Str(ReUseLinkCounter), util.HexDigits2(RECORD(0)) & " " & util.HexDigits2(RECORD(1)) & " " & util.HexDigits2(RECORD(2)) & " " & util.HexDigits2(RECORD(3)) & " " & _
                                                                                      util.HexDigits2(RECORD(4)) & " " & util.HexDigits2(RECORD(5)) & " " & util.HexDigits2(RECORD(6)) & " " & util.HexDigits2(RECORD(7)) & " " & Trim$(Str$(ReUseLinkIndex)))

            'Update the delta value so polling knows at least something changed
            GetDatabaseDeltaValue(RemAddr, True)

            ' Restore polling status to original state
            gPollingEnabled = OriginalPollingSetting

            Return True
        Catch ex As Exception
            util.gLogManager.ReportError("Error In NewProgramRemoteLink: " & ex.ToString)

            ' Restore polling status to original state
            gPollingEnabled = OriginalPollingSetting

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes entries with flags bit 6 clear that point at this interface for the given group and
    ''' channel.
    ''' </summary>
    Public Function DeleteLinkByGroup(ByVal DeviceID As String, ByVal Grp As Integer, ByVal Channel As Integer) As Boolean
        Dim CurDeviceIndex As Integer
        Dim idx As Integer
        CurDeviceIndex = FindDeviceIndexFromInsteonID(DeviceID)
        If CurDeviceIndex = -1 Then
            Return False
        End If
        DeleteLinkByGroup = True

        ' Walks downward because DeleteLink shifts later entries down one; going from the top
        ' keeps the indexes still to visit pointing at the same links.
        For idx = gDevice(CurDeviceIndex).NumLinks To 1 Step -1
            'Only delete links from my own device not controllers, used when changing groups changed to add and delete
            'Needs to check that link Data3 = on/off button for compatibility with older version
            If gDevice(CurDeviceIndex).Links(idx).GroupNum = Grp And gDevice(CurDeviceIndex).Links(idx).DeviceID = gInterfaceInsteonID And gDevice(CurDeviceIndex).Links(idx).Data3 = Channel _
                AndAlso ((gDevice(CurDeviceIndex).Links(idx).Flags And &H40) = 0) Then
                If DeleteLink(DeviceID, idx) = False Then
                    DeleteLinkByGroup = False
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Only the flags byte on the device is rewritten; the other seven record bytes stay in place.
    ''' </summary>
    Public Function DeleteLink(ByVal DeviceID As String, ByVal LinkIdx As Integer) As Boolean
        ' Device ID = InsteonID of Slave
        ' Link Idx = Insteon Link # (not memory address in ALDB)
        Dim PhysicalLinkIdx As Integer
        Dim ResolveDeviceIndex As Integer
        Dim Value As Byte
        Dim LastAddress As Integer
        Dim Index As Integer
        Dim CurrentNum As String
        Dim CurrentLinkTableIdx As Integer
        Dim AdjustedLinkIdx As Integer
        Dim MemLoc As Integer
        Dim SetupName As String
        Dim CurrentValue As Byte
        Try
            '1 - Determine Physical Device ID
            ResolveDeviceIndex = FindDeviceIndexFromInsteonID(DeviceID)

            If ResolveDeviceIndex = -1 Then
                util.gLogManager.OutputHSLog("Deletelink Error: The address " & DeviceID & " could not be located in the internal Insteon device database.", util.LogType.DIAGNOSTIC)
                Return False
            End If

            SetupName = "Device " & Trim(Str(ResolveDeviceIndex))

            '2 - Determine physical link index of link to delete
            PhysicalLinkIdx = gDevice(ResolveDeviceIndex).Links(LinkIdx).InternalIndex
            If PhysicalLinkIdx = -1 Then
                util.gLogManager.OutputHSLog("No physical device database index was present for the requested link in the internal database, please re-read the link table", util.LogType.WARNING_MESSAGE)
                Return False
            End If

            ' Physical addresses count down from &H1000, so the highest physical index is the
            ' record at the lowest address.
            CurrentLinkTableIdx = 0
            'Scan the list and find the highest physical link index used on the KPL
            For Index = 1 To gDevice(ResolveDeviceIndex).NumLinks
                If gDevice(ResolveDeviceIndex).Links(Index).InternalIndex > CurrentLinkTableIdx Then
                    CurrentLinkTableIdx = gDevice(ResolveDeviceIndex).Links(Index).InternalIndex
                End If

            Next

            'Determine the physical memory address of the link in the link table
            MemLoc = &H1000 - (PhysicalLinkIdx * 8)

            util.gLogManager.OutputHSLog("Delete link - Database index:" & LinkIdx & ", Remote index:" & PhysicalLinkIdx & ", Memory Address: " & Hex(MemLoc), util.LogType.DIAGNOSTIC)

            'This will be updated with the actual positon that the last location was stored
            LastAddress = -1
            ' LastAddress -1 forces the MSB command, so the poke below lands on MemLoc.
            If OptimizedPeekRemoteMemory(DeviceID, MemLoc, Value, LastAddress) = False Then
                Return False
            End If
            ' Save the old value
            CurrentValue = Value
            'Clear the flags to delete the link
            '11000010 = inUse, isRead, responder
            'Mask out bit 7, which is inUse, then bit 1
            Value = CByte(Value And Not &H80)
            If CurrentLinkTableIdx = PhysicalLinkIdx Then

                'We are deleting the first link, so reset the in use bit
                Value = CByte(Value And Not &H2)

            End If


            'Poke the new value in memory
            If PokeRemoteMemoryAfterPeek(DeviceID, Value) = False Then
                Return False
            End If
            util.gLogManager.OutputHSLog(" Flag Byte was " & Hex(CurrentValue) & " and is now set to " & Hex(Value), util.LogType.DIAGNOSTIC)
            'Need to get the real physical current index in the link table memory
            For AdjustedLinkIdx = LinkIdx To gDevice(ResolveDeviceIndex).NumLinks - 1
                gDevice(ResolveDeviceIndex).Links(AdjustedLinkIdx) = gDevice(ResolveDeviceIndex).Links(AdjustedLinkIdx + 1)
                'Next fix the physical link table
                CurrentNum = util.GetStringSetting(SetupName, "Link" & Str(AdjustedLinkIdx + 1), "")
                util.SaveStringSetting(SetupName, "Link" & Str(AdjustedLinkIdx), CurrentNum)
            Next AdjustedLinkIdx
            util.SaveStringSetting(SetupName, "Link " & gDevice(ResolveDeviceIndex).NumLinks.ToString(), "EOL")
            gDevice(ResolveDeviceIndex).NumLinks = gDevice(ResolveDeviceIndex).NumLinks - 1
            ' rewrite the number of links in ini file
            util.SaveIntSetting(SetupName, "NumLinks", gDevice(ResolveDeviceIndex).NumLinks)

            'Save the new delta value so polling doesn't ask for the link table again
            GetDatabaseDeltaValue(DeviceID, True)
            Return True
        Catch ex As Exception
            util.gLogManager.ReportError("Error In DeleteLink: " & ex.ToString)
            Return False
        End Try

    End Function

End Class
