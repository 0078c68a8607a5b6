Imports System.Windows.Forms

''' -------------------------------------------------------------------------------------------------
''' <summary>   General utility functions. </summary>
''' -------------------------------------------------------------------------------------------------

Module util
    ''' <summary>
    ''' Used as the not-found result by the lookups here, and compared with the result of
    ''' hs.DeviceExistsRef in FindFreeDevCode.
    ''' </summary>
    Public Const NULL_DEVICEREF As Integer = -1 '<summary>Default constant for returning a null device ref from function calls</summary>

    '<summary>Defines for the cAdapterRef field in the DeviceClass</summary>
    Public Const CA_X10 As Integer = 1
    ''' <summary>
    ''' Like CA_X10, each CA_ value is a distinct power of two, so values can be combined with Or
    ''' and tested with And.
    ''' </summary>
    Public Const CA_IR As Integer = 2
    Public Const CA_IO As Integer = 4
    Public Const CA_SEC As Integer = 8

    ''' <summary>
    ''' Each BITn equals 2 to the n. LO_NIBBLE is BIT0 to BIT3 together (15), and HI_NIBBLE is BIT4
    ''' to BIT7 together (240).
    ''' </summary>
    Public Const BIT0 As Byte = 1
    Public Const BIT1 As Byte = 2
    Public Const BIT2 As Byte = 4
    Public Const BIT3 As Byte = 8
    Public Const BIT4 As Byte = 16
    Public Const BIT5 As Byte = 32
    Public Const BIT6 As Byte = 64
    Public Const BIT7 As Byte = 128
    Public Const NOBITS As Byte = 0
    Public Const LO_NIBBLE As Byte = 15
    Public Const HI_NIBBLE As Byte = 240

    Public Const MAX_IO_CODES As Integer = 16 '<summary>Maximum 4 digit IO address, includes 0 so max + 1</summary>
    Public Const MAX_DEVICE_CODES As Integer = 99 '<summary>Maximum device codes per house code range</summary>
    Public Const MAX_HOUSE_CODES As Integer = 28 '<summary>Maximum range of house codes (from A - Z) so max = Asc("Z") + 1</summary>

    ''' <summary>
    ''' Command codes 0 to 19 are plain sequential numbers, not bit flags, and must not be combined.
    ''' </summary>
    Public Const ALL_UNITS_OFF As Integer = 0
    Public Const ALL_LIGHTS_ON As Integer = 1
    Public Const UON As Integer = 2
    Public Const UOFF As Integer = 3
    Public Const UDIM As Integer = 4
    Public Const UBRIGHT As Integer = 5
    Public Const ALL_LIGHTS_OFF As Integer = 6
    Public Const EXTENDED_CODE As Integer = 7
    Public Const HAIL_REQUEST As Integer = 8
    Public Const HAIL_ACK As Integer = 9
    Public Const PRESET_DIM_1 As Integer = 10
    Public Const PRESET_DIM_2 As Integer = 11
    Public Const X_DATA_XFER As Integer = 12
    Public Const STATUS_ON As Integer = 13
    Public Const STATUS_OFF As Integer = 14
    Public Const STATUS_REQUEST As Integer = 15
    Public Const DIM_TO_OFF As Integer = 16 'used by x10procnl
    Public Const NO_X10 As Integer = 17
    Public Const X10_ANY As Integer = 18
    Public Const VALUE_SET As Integer = 19
    'Event Types
    Public Const EV_TYPE_X10 As Integer = &H1 'X10 commands was either sent or received
    ''' <summary>
    ''' Like EV_TYPE_X10, each event type is its own bit, so several types can share one value.
    ''' </summary>
    Public Const EV_TYPE_LOG As Integer = &H2 'A log event of some sort
    Public Const EV_TYPE_STATUS_CHANGE As Integer = &H4 'A device status was changed
    Public Const EV_TYPE_AUDIO As Integer = &H8 'Computer is speaking text
    Public Const EV_TYPE_X10_TRANSMIT As Integer = &H10 'X10 was transmitted (even if no commands were involved)
    Public Const EV_TYPE_CONFIG_CHANGE As Integer = &H20 'A device was updated or removed.  Used to do a refresh of option lists
    Public Const EV_TYPE_STRING_CHANGE As Integer = &H40 'A device update to a string value occured

    ''' <summary>
    ''' MISC_ flags take one bit each, from bit 0 up to &amp;H8000, so they combine with Or and are
    ''' tested with And.
    ''' </summary>
    Public Const MISC_PRESET_DIM As Integer = &H1
    Public Const MISC_EXT_DIM As Integer = &H2
    Public Const MISC_SMART_LINC As Integer = &H4
    Public Const MISC_NO_LOG As Integer = &H8
    Public Const MISC_STATUS_ONLY As Integer = &H10
    Public Const MISC_HIDDEN As Integer = &H20
    Public Const MISC_THERM As Integer = &H40
    Public Const MISC_INCLUDE_PF As Integer = &H80
    Public Const MISC_SHOW_VALUES As Integer = &H100
    Public Const MISC_AUTO_VC As Integer = &H200
    Public Const MISC_VC_CONFIRM As Integer = &H400
    Public Const MISC_COMPOSE As Integer = &H800
    Public Const MISC_ZWAVE As Integer = &H1000 'Any and all IO items using this class are actually Z-wave devices
    Public Const MISC_DIRECT_DIM As Integer = &H2000 'the ext dim data is encoded into bright/dim value when speaking
    Public Const MISC_SETSTATUS_NOTIFY As Integer = &H4000 'this device is a camera or something that likes a set status command for notification
    Public Const MISC_SETVALUE_NOTIFY As Integer = &H8000 'this device likes to have a set value of 1 called if their numeric value is needed

    ''' <summary>
    ''' IOTYPE values are exclusive choices, not flags.
    ''' </summary>
    Public Const IOTYPE_INPUT As Integer = 0 'read only
    Public Const IOTYPE_OUTPUT As Integer = 1 'read / write
    Public Const IOTYPE_ANALOG_INPUT As Integer = 2 'read only
    Public Const IOTYPE_VARIABLE As Integer = 3 'read / write
    Public Const IOTYPE_CONTROL As Integer = 4 'push button

    Public Const ERR_NONE As Integer = 0
    Public Const ERR_SEND As Integer = 1
    Public Const ERR_INIT As Integer = 2

    'Control types for Config Options
    Public Const UI_DROP_LIST = 1
    Public Const UI_TEXT_BOX = 2
    Public Const UI_CHECK_BOX = 3
    Public Const UI_BUTTON = 4
    Public Const UI_LABEL = 5
    Public Const CATTR_NO_EDIT = 1
    Public Const CATTR_ALLOW_TEXT_ENTRY = 2 'Indicates that the user can add their own values instead of only being able to select existing entries


    'ir capture
    Public Const IRC_SERIAL = 1
    Public Const IRC_LPT = 2
    Public Const IRC_OTHER = 3

    ''' <summary>
    ''' Declared As Object, so every member call made through it is late-bound. A missing member
    ''' raises an exception only when that line runs.
    ''' </summary>
    Public hs As Object
    Public callback As Object = Nothing

    ''' <summary>
    ''' Must be assigned before any helper here runs, because they call it without a Nothing check,
    ''' including from inside catch blocks.
    ''' </summary>
    Public gLogManager As LogManager
    Public gInterfaceStatus As Integer = -1
    Public gLastVersionRun As String = ""

    'Logging Constants
    Public Const MANDITORY_LOGGING As Integer = 0
    Public Const NORMAL_LOGGING As Integer = 1
    Public Const DEBUG_LOGGING As Integer = 2
    Public Const DEBUG_DETAILED_LOGGING As Integer = 3
    Public Const DEBUG_REPORT_LOGGING As Integer = 4

    ''' <summary>
    ''' The other names the files give the log levels above, as they pass them to
    ''' LogManager.OutputHSLog.
    ''' </summary>
    Public Enum LogType
        LOG_TYPE_WARNING = MANDITORY_LOGGING
        WARNING_MESSAGE = MANDITORY_LOGGING
        LOG_TYPE_INFO = NORMAL_LOGGING
        DIAGNOSTIC = DEBUG_DETAILED_LOGGING
    End Enum

    Public Enum LogErrorType
        Fatal = MANDITORY_LOGGING
        [Error] = MANDITORY_LOGGING
        Info = NORMAL_LOGGING
        Verbose = DEBUG_DETAILED_LOGGING
    End Enum

    Public Enum enumLogLvls
        Log_Lvl_Warn = MANDITORY_LOGGING
        Log_Lvl_Info = NORMAL_LOGGING
        Log_Lvl_Debug = DEBUG_LOGGING
        Log_Lvl_AllData = DEBUG_DETAILED_LOGGING
    End Enum

    Public Enum LogItemLevel
        INFO2 = NORMAL_LOGGING
        DEBUG = DEBUG_LOGGING
    End Enum

    ''' <summary>
    ''' HouseCodeManager uses this constant. With MAX_HOUSE_CODE_ALLOCATION of 10, a class gets at
    ''' most 10 × 99 = 990 device numbers.
    ''' </summary>
    Public Const MAX_DEVICE_CODE As Integer = 99
    Public Const MAX_HOUSE_CODE_ALLOCATION As Integer = 10 '<summary>No class can allocate more than 10 house codes, or 990 device codes per class</summary>

    ''' <summary>
    ''' A sentinel date. SaveDateSetting passes it as the read-back default.
    ''' </summary>
    Public Const NULL_TIME As Date = #1/1/1001#

    ''' <summary>
    ''' Filled by GetHSVersion from the dot-separated parts of hs.Version, in order.
    ''' </summary>
    Public Structure HSVersionType
        Dim Major As Integer
        Dim Minor As Integer
        Dim Build As Integer
        Dim Misc As Integer
    End Structure

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets .exe or .dll version string.  Pass complete path to file if not in same directory as
    ''' executable, else just pass exe/dll name WITH extension (.exe .dll etc.)
    ''' </summary>
    ''' <param name="PluginDLLName">    . </param>
    ''' <returns>
    ''' if the file is present and has a version resource, the version string is returned,
    ''' otherwise the string "N/A" is returned
    ''' </returns>
    ''' -------------------------------------------------------------------------------------------------
    Public Function GetPluginVersionInfo(PluginDLLName As String) As String
        Dim f As String
        Dim ret As String = "N/A"
        Dim vi As System.Diagnostics.FileVersionInfo

        ' Any exception, such as FileNotFoundException for a missing file, leaves the result as
        ' "N/A".
        Try
            ' The name is always joined to the hs.GetAppPath folder, so it must be given relative
            ' to that folder.
            f = hs.GetAppPath & "\" & PluginDLLName
            vi = System.Diagnostics.FileVersionInfo.GetVersionInfo(f)
            ' Four parts, major.minor.build.private, e.g. 1.2.3.4.
            ret = vi.FileMajorPart.ToString & "." & vi.FileMinorPart.ToString & "." & vi.FileBuildPart.ToString & "." & vi.FilePrivatePart.ToString
        Catch e As Exception
        End Try

        Return ret

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>   Gets HomeSeer version. </summary>
    ''' <returns>   HSVersionType. </returns>
    ''' -------------------------------------------------------------------------------------------------

    Public Function GetHSVersion() As HSVersionType
        Dim strArray() As String

        Dim sRet As String = hs.Version
        ' At least three dot-separated parts are needed. Fewer throw IndexOutOfRangeException to
        ' the caller, because nothing here catches it.
        strArray = Split(sRet, ".", -1)
        GetHSVersion.Major = CInt(Val(strArray(0)))
        GetHSVersion.Minor = CInt(Val(strArray(1)))
        GetHSVersion.Build = CInt(Val(strArray(2)))
        ' The fourth part is optional; without it Misc is 0.
        If UBound(strArray) > 2 Then
            GetHSVersion.Misc = CInt(Val(strArray(3)))
        Else
            GetHSVersion.Misc = 0
        End If
    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>   Gets location for plugin specific images (icons and device status images). </summary>
    ''' <returns>   relative path to images directory specific to this plugin (has trailing backslash). </returns>
    ''' -------------------------------------------------------------------------------------------------

    Public Function GetImagePath() As String
        Return ("\Images\" & Defines.HSPINAME & "\")
    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Checks the HomeSeer version number passed in to determine if HomeSeer is running this at
    ''' least this version or higher.  Notes: more than one call can be used to check the version
    ''' like this:  If util.HSVersionIsAtLeast(2, 2, 31) OrElse util.HSVersionIsAtLeast(2, 3, 3) Then
    '''             The first call will check for version 2.2.31 - if this check passes all is well.
    '''             If it fails however then the second call will check to see if HS is version xx.23.3 or later - this allows
    '''             multiple code branches for different version differences.
    ''' </summary>
    ''' <param name="Major">    version major number as an integer (for x.0.0). </param>
    ''' <param name="Minor">    version minor number as an integer (for x.x.0). </param>
    ''' <param name="BuildNum"> version build number as an integer (x.x.x).</param>
    ''' <returns>   True if the HomeSeer version is (greater than or equal to) the version passed in. </returns>
    ''' -------------------------------------------------------------------------------------------------

    Public Function HSVersionIsAtLeast(ByVal Major As Integer, Optional ByVal Minor As Integer = -1, Optional ByVal BuildNum As Integer = -1) As Boolean
        Dim results As HSVersionType

        results = GetHSVersion()
        If results.Major < Major Then Return False
        ' A Minor of -1 means only the major is compared. Misc is never compared.
        If Minor > -1 Then
            If results.Major = Major And results.Minor < Minor Then Return False
            If BuildNum >= -1 Then
                If results.Major = Major And results.Minor = Minor And results.Build < BuildNum Then Return False
            End If
        End If
        Return True

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Converts a byte into a 2 digit hexadecimal string - 11 returns "0B".  Note that a string
    ''' value is returned that contains the hex value of the byte - ie it is the value YOU want to
    ''' have, not the literal numbers HEX or DEC or BIN that represent that value.
    ''' </summary>
    ''' <param name="HexVal">   hex value to be converted to digits. </param>
    ''' <returns>   TWO HEX DIGITS as a string  (WITHOUT THE "h" FOR HEX appendage!!). </returns>
    ''' -------------------------------------------------------------------------------------------------

    Public Function HexDigits2(ByVal HexVal As Byte) As String
        ' Hex adds no leading zero, so values below 16 get one: 11 gives "0B" and 255 gives "FF".
        If HexVal < 16 Then
            HexDigits2 = "0" & Hex(HexVal)
        Else
            HexDigits2 = Hex(HexVal)
        End If
    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Converts a string of hex digits to a decimal number.  Note that the string value is
    ''' different from the numeric value a string can not contain the numeric value (above a few
    ''' digits) in it - it can only contain display characters, not values.  So string
    ''' representations of values as hex,dec,bin,ect are not values and it is these strings that are used here.  
    ''' This method accepts a string that USUALLY represents a positive number and returns the numeric 
    ''' value that it represents.  NOTE that StrIn is passed BY REFERENCE for speed and MUST ONLY 
    ''' contain pure hex digits - no spaces or other characters.
    ''' </summary>
    ''' <param name="StrIn">    hex digits in a string  (WITHOUT THE "h" FOR HEX appendage!!). </param>
    ''' <returns>   integer, or -1 if the string is not a legal hex string. </returns>
    ''' -------------------------------------------------------------------------------------------------

    Function HexToDec(ByRef StrIn As String) As Integer
        Try
            ' Base 16 accepts upper or lower case and an optional 0x prefix. The result is a
            ' signed 32-bit number, so "FFFFFFFF" gives -1, the same as the error value. More than
            ' 8 digits overflows and also gives -1.
            HexToDec = Convert.ToInt32(StrIn, 16)
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' tests a string to see of it contains all valid hexadecimal digit characters (0-9 and A-F
    ''' (upper case only)).  Returns false if any invalid digit is found, else returns true.
    ''' </summary>
    ''' <param name="Digits">   string to test (WITHOUT THE "h" FOR HEX appendage!!). </param>
    ''' <returns>   true if valid hex digits, false otherwise. </returns>
    ''' -------------------------------------------------------------------------------------------------

    Public Function AreHexDigits(ByVal Digits As String) As Boolean
        Dim i As Integer
        Dim bin As Byte
        For i = 0 To Len(Digits) - 1
            ' Only 0 to 9 (48 to 57) and A to F (65 to 70) are accepted, so lower case fails. An
            ' empty string passes, because the loop never runs.
            bin = CByte(Asc(Digits.Substring(i, 1)))
            If (bin < 48 Or bin > 57) And (bin < 65 Or bin > 70) Then Return False
        Next
        Return True
    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>   Returns binary digits for display. </summary>
    ''' <param name="Num">  byte. </param>
    ''' <returns>   8 digits as string - always logically from left to right, from MSB to LSB... </returns>
    ''' -------------------------------------------------------------------------------------------------

    Public Function GetBitStr(ByRef Num As Byte) As String
        Dim mask As Byte
        Dim tb As Integer
        Dim ret As String = ""
        ' MISC_INCLUDE_PF is &H80, the top bit, so the string runs from the most significant bit
        ' down. For example, 5 gives "00000101".
        mask = MISC_INCLUDE_PF
        For tb = 1 To 8
            If (Num And mask) = mask Then
                ret = ret & "1"
            Else
                ret = ret & "0"
            End If
            ' Halving walks the mask through 128, 64 and on down to 1. After the last bit,
            ' CByte(0.5) rounds to 0, a value that is never used.
            mask = CByte(mask / 2)
        Next
        Return ret
    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>   Returns the smallest of the two values passed in. </summary>
    ''' <param name="InA">  byte a. </param>
    ''' <param name="InB">  byte b. </param>
    ''' <returns>   smallest at is less than or equal to the other one. </returns>
    ''' -------------------------------------------------------------------------------------------------

    Public Function MinByte(ByVal InA As Byte, ByVal InB As Byte) As Byte
        ' On a tie InB is returned, which equals InA.
        If InA < InB Then
            Return InA
        Else
            Return InB
        End If
    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>   Returns the largest of the two values passed in. </summary>
    ''' <param name="InA">  byte a. </param>
    ''' <param name="InB">  byte b. </param>
    ''' <returns>   largest at is greater than or equal to the other one. </returns>
    ''' -------------------------------------------------------------------------------------------------

    Public Function MaxByte(ByVal InA As Byte, ByVal InB As Byte) As Byte
        If InA > InB Then
            Return InA
        Else
            Return InB
        End If
    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Returns specified integer value limited to the specified range, the returned value is
    ''' guaranteed to be between LowLimit and HiLimit inclusive.
    ''' </summary>
    ''' <param name="InVal">    integer value to limit. </param>
    ''' <param name="LowLimit"> minimum allowable value. </param>
    ''' <param name="HiLimit">  maximum allowable value. </param>
    ''' <returns>   InVal if within range, LowLimit if smaller, HiLimit if larger. </returns>
    ''' -------------------------------------------------------------------------------------------------

    Public Function IntLimit(ByVal InVal As Integer, ByVal LowLimit As Integer, ByVal HiLimit As Integer) As Integer
        ' LowLimit is tested first, so if LowLimit exceeds HiLimit, every value below LowLimit
        ' comes back as LowLimit.
        If InVal < LowLimit Then Return LowLimit
        If InVal > HiLimit Then Return HiLimit
        Return InVal
    End Function
    'use above version - or a boolean... leave this one alone for legacy.
    Public Function LongLimit(ByVal InVal As Integer, ByVal LowLimit As Integer, ByVal HiLimit As Integer) As Integer
        ' Same rule as IntLimit; despite its name, this works on Integer.
        If InVal < LowLimit Then Return LowLimit
        If InVal > HiLimit Then Return HiLimit
        Return InVal
    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Pauses script execution but does not halt the entire system.  Specify number of seconds.
    ''' </summary>
    ''' <param name="secs"> number of seconds to pause script execution</param>
    ''' -------------------------------------------------------------------------------------------------

    Public Sub wait(ByRef secs As Double)
        Dim until As Integer
        Dim start_time As Date
        Dim elapsed_time As TimeSpan
        Dim elapsed_millisec As Integer

        start_time = Now
        ' secs is only read. For example, 1.5 gives 1500 ms. Time is checked about every 100 ms
        ' and the body always runs once, so even 0 pauses about 100 ms.
        until = CInt(secs * 1000)
        'Safe wait
        Do
            ' DoEvents keeps the message pump running, so other event handlers can run on this
            ' thread during the pause. Any state they change may differ when the call returns.
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(100)
            elapsed_time = Now.Subtract(start_time)
            elapsed_millisec = CInt(elapsed_time.TotalMilliseconds)

        Loop While elapsed_millisec < until

    End Sub

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' The in param DevRef can be the current device ref or -1 for Null device ref.
    ''' The out param DevRef is the device reference of the device found
    ''' It should always be the same since the point is to find the extant device.
    ''' If no device was found or the in RefDev was -1 the return is nothing
    ''' </summary>
    ''' <param name="DevRef">   in param DevRef can be the current device ref or -1 for Null device ref.
    ''' 						The out param DevRef is the device reference of the device found
    ''' 						It should always be the same since the point is to find the extant device.
    ''' 						If no device was found or the in RefDev was -1 the return is nothing. </param>
    ''' <returns>   The device object or nothing. </returns>
    ''' -------------------------------------------------------------------------------------------------

    Public Function LocateDeviceByRef(ByRef DevRef As Integer) As Object
        Dim ReturnDevice As Object = Nothing
        Dim ReturnVal As Object

        Try
            ReturnVal = Nothing
            ReturnDevice = Nothing
            ' NULL_DEVICEREF returns before hs is called. DevRef is never written, even though it
            ' is ByRef.
            If DevRef = NULL_DEVICEREF Then Return Nothing

            ReturnDevice = hs.GetDeviceByRef(DevRef)

            If ReturnDevice IsNot Nothing Then
                ' IsReference drops any value-type result, so only an object is ever returned.
                If IsReference(ReturnDevice) Then
                    ReturnVal = ReturnDevice
                    Return ReturnVal
                Else
                    Return Nothing
                End If
            End If

        Catch ex As Exception
            ' Exceptions are logged and result in Nothing.
            gLogManager.ReportError("LocateDeviceByRef", ex)
        End Try
        Return Nothing
    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>   Gets an X10 code from a device reference. </summary>
    ''' <param name="DevRef">   If DevRef //is// an X10 device, sets param with the 
    ''' 						specified device ref by IORef. </param>
    ''' <returns>   returns the X10 housecode and unit code as a string in the from "H99" otherwise
    ''' 			empty string. </returns>
    ''' -------------------------------------------------------------------------------------------------

    Public Function GetX10CodeFromDeviceRef(ByVal DevRef As Long) As String
        Dim dv As Object = Nothing

        GetX10CodeFromDeviceRef = ""

        ' Any ref above -1 is looked up, including 0.
        If DevRef > NULL_DEVICEREF Then
            dv = LocateDeviceByRef(DevRef)
            If dv IsNot Nothing Then
                Return MakeX10Code(dv.hc, dv.dc)
            End If
        End If
        Return ""
    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>   Constructs the address string (no separator) from the housecode and unit code. </summary>
    ''' <param name="HCode">    HC as a string - single alpha character from A to P. </param>
    ''' <param name="UCode">    UC as a string - numeric 1 to 16. </param>
    ''' <returns>   string version of the address. </returns>
    ''' -------------------------------------------------------------------------------------------------

    Function MakeX10Code(ByVal HCode As String, ByVal UCode As String) As String
        ' HCode must trim to exactly one character and UCode to one or two. The characters
        ' themselves are not checked. For example, "A" and " 7" give "A7".
        If Len(Trim$(HCode)) <> 1 Or Len(Trim$(UCode)) < 1 Or Len(Trim$(UCode)) > 2 Then
            gLogManager.OutputHSLog("Bad house and unit code passed into MakeX10Code - HC:'" & HCode & "' UC:'" & UCode, DEBUG_LOGGING)
            Return ""
        End If
        Return Trim$(HCode) & Trim$(UCode)
    End Function

    '
    ' Misc semi-wrappers for settings queries
    '

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Returns a specific Item from the ini file for the given string Section.
    ''' </summary>
    ''' <param name="Section">     Section of the .INI file for the associated value. Should be one of 
    ''' 					the many defined Sections (see ''' HS Plugin Sections {3D2D8341-498F-4abd-B319-AD89F3577DC0}). </param>
    ''' <param name="QueryValue">  Value to look up in the .INI file. If found returns the value 
    ''' 					associated to this value. </param>
    ''' <param name="DefaultVal">  The String value to return if no appropriate value is found. </param>
    ''' <returns>   If the specified value is found, the associated String is returned. </returns>
    ''' -------------------------------------------------------------------------------------------------

    Public Function GetStringSetting(ByVal Section As String, ByVal QueryValue As String, ByVal DefaultVal As String) As String
        ' Every settings wrapper in this module reads and writes the same file named in its call.
        ' Defaults are passed in as strings.
        Return hs.GetINISetting(Section, QueryValue, DefaultVal, "Insteon.ini")
    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Get a "Short" value from a String to numeric in the INI file. A short is a 16.bit (2 byte 
    ''' wide) whose default value is zero (0). The maximum value that can be contained in this value is 32,767.
    ''' </summary>
    ''' <param name="Section">     Section of the .INI file for the associated value. Should be one of 
    ''' 					the many defined Sections (see ''' HS Plugin Sections {3D2D8341-498F-4abd-B319-AD89F3577DC0}). </param>
    ''' <param name="QueryValue">  Value to look up in the .INI file. If found returns the value 
    ''' 					associated to this value. </param>
    ''' <param name="DefaultVal">  The integer value to return if no appropriate value is found. </param>
    ''' <returns>   If the specified value is found, the associated integer is returned, -1 on error. </returns>
    ''' -------------------------------------------------------------------------------------------------

    Public Function GetShortSetting(ByVal Section As String, ByVal QueryValue As String, ByVal DefaultVal As Integer) As Integer
        Dim returnvalue As Short
        Try
            ' The value is assigned to a Short, so a stored number outside -32768 to 32767, or
            ' text that is not a number, throws and gives -1. That result cannot be told apart
            ' from a stored -1.
            returnvalue = hs.GetINISetting(Section, QueryValue, CStr(DefaultVal), "Insteon.ini")
            Return returnvalue
        Catch ex As Exception
            gLogManager.ReportError("GetShortSetting reported an " & ex.Message & " exception trying to get " _
                  & Section & ", " & QueryValue)
            Return -1
        End Try

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Get an Integer value from a string to numeric in the INI file. An Integer is 32.bit (4 byte 
    ''' wide) whose default value is zero (0). The maximum value that can be contained in this value is 2,147,483,647.
    ''' </summary>
    ''' <param name="Section">     Section of the .INI file for the associated value. Should be one of 
    ''' 					the many defined Sections (see ''' HS Plugin Sections {3D2D8341-498F-4abd-B319-AD89F3577DC0}). </param>
    ''' <param name="QueryValue">  Value to look up in the .INI file. If found returns the value 
    ''' 					associated to this value. </param>
    ''' <param name="DefaultVal">  The integer value to return if no appropriate value is found. </param>
    ''' <returns>   If the specified value is found, the associated integer is returned, -1 on error. </returns>
    ''' -------------------------------------------------------------------------------------------------

    Public Function GetIntSetting(ByVal Section As String, ByVal QueryValue As String, ByVal DefaultVal As Integer) As Integer
        Dim returnvalue As Integer
        Try
            ' The same conversion happens through Integer, and a failure gives -1.
            returnvalue = hs.GetINISetting(Section, QueryValue, CStr(DefaultVal), "Insteon.ini")
            Return returnvalue
        Catch ex As Exception
            gLogManager.ReportError("GetIntSetting reported an " & ex.Message & " exception trying to get " _
                  & Section & ", " & QueryValue)
            Return -1
        End Try

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets a Long value from a string to numeric in the INI file. A Long is 64.bit (8 byte wide) 
    ''' whose default value is zero (0). The maximum value that can be contained in this value is 9,223,372,036,854,775,807. 
    ''' </summary>
    ''' <param name="Section">     Section of the .INI file for the associated value. Should be one of 
    ''' 					the many defined Sections (see ''' HS Plugin Sections {3D2D8341-498F-4abd-B319-AD89F3577DC0}). </param>
    ''' <param name="QueryValue">  Value to look up in the .INI file. If found returns the value 
    ''' 					associated to this value. </param>
    ''' <param name="DefaultVal">  The long value to return if no appropriate value is found. </param>
    ''' <returns>   If the specified value is found, the associated long is returned, -1 on error. </returns>
    ''' -------------------------------------------------------------------------------------------------

    Public Function GetLongSetting(ByVal Section As String, ByVal QueryValue As String, ByVal DefaultVal As Long) As Long
        Dim returnvalue As Long
        Try
            returnvalue = hs.GetINISetting(Section, QueryValue, CStr(DefaultVal), "Insteon.ini")
            Return returnvalue
        Catch ex As Exception
            gLogManager.ReportError("GetLongSetting reported an " & ex.Message & " exception trying to get " _
                  & Section & ", " & QueryValue)
            Return -1
        End Try

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Get a boolean value from a string to numeric in the INI file. An boolean can have one of 
    ''' two values: FALSE (which mathematically is equal to 0) or TRUE (or any other number than 0). The default value
    ''' is FALSE. Since strictness is required in your code the Trim$ and UCase$ functions will have been applied
    ''' before returning the result: a boolean is either TRUE or it is FALSE, nothing else.
    ''' </summary>
    ''' <param name="Section">     Section of the .INI file for the associated value. Should be one of 
    ''' 					the many defined Sections (see ''' HS Plugin Sections {3D2D8341-498F-4abd-B319-AD89F3577DC0}). </param>
    ''' <param name="QueryValue">  Value to look up in the .INI file. If found returns the value 
    ''' 					associated to this value. </param>
    ''' <param name="DefaultVal">  The boolean value to return if no appropriate value is found. </param>
    ''' <returns>   If the specified value is found, the associated boolean is returned. </returns>
    ''' -------------------------------------------------------------------------------------------------

    Public Function GetBoolSetting(ByVal Section As String, ByVal QueryValue As String, ByVal DefaultVal As Boolean) As Boolean
        Dim returnvalue As String = ""

        returnvalue = hs.GetINISetting(Section, QueryValue, CStr(DefaultVal), "Insteon.ini")
        returnvalue = Trim(returnvalue).ToUpper

        ' After trimming and upper-casing, only "FALSE", "0" and "F" give False; any other text
        ' gives True. SaveBoolSetting writes "1" or "0", and both read back correctly.
        If returnvalue = CStr(False).ToUpper Or returnvalue = "0" Or returnvalue = "FALSE" Or returnvalue = "F" Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Get a double value E-308 up to E+308. A double is 64.bit (8 byte wide) whose default value 
    ''' is zero (0).
    ''' </summary>
    ''' <param name="Section">     Section of the .INI file for the associated value. Should be one of 
    ''' 					the many defined Sections (see ''' HS Plugin Sections {3D2D8341-498F-4abd-B319-AD89F3577DC0}). </param>
    ''' <param name="QueryValue">  Value to look up in the .INI file. If found returns the value 
    ''' 					associated to this value. </param>
    ''' <param name="DefaultVal">  The double value to return if no appropriate value is found. </param>
    ''' <returns>   If the specified value is found, the associated double is returned, -1 on error. </returns>
    ''' -------------------------------------------------------------------------------------------------

    Public Function GetDoubleSetting(ByVal Section As String, ByVal QueryValue As String, ByVal DefaultVal As Double) As Double
        Dim returnvalue As Double

        Try
            returnvalue = hs.GetINISetting(Section, QueryValue, CStr(DefaultVal), "Insteon.ini")
            Return returnvalue
        Catch ex As Exception
            gLogManager.ReportError("GetDoubleSetting reported an " & ex.Message & " exception trying to get " _
                  & Section & ", " & QueryValue)
            Return -1
        End Try

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>   Gets a date value from the INI file. </summary>
    ''' <param name="Section">     Section of the .INI file for the associated value. Should be one of 
    ''' 					the many defined Sections (see ''' HS Plugin Sections {3D2D8341-498F-4abd-B319-AD89F3577DC0}). </param>
    ''' <param name="QueryValue">  Value to look up in the .INI file. If found returns the value 
    ''' 					associated to this value. </param>
    ''' <param name="DefaultVal"> The default (Date) value to return if no appropriate value is found.</param>
    ''' <returns>   DefaultVal if not found, or else the (date) value from the ini file converted.. </returns>
    ''' -------------------------------------------------------------------------------------------------

    Public Function GetDateSetting(ByVal Section As String, ByVal QueryValue As String, ByVal DefaultVal As Date) As Date

        Dim strSetting As String = ""
        Dim returnvalue As Date = DefaultVal

        Try
            strSetting = hs.GetINISetting(Section, QueryValue, CStr(DefaultVal), "Insteon.ini")
            ' CDate reads the text using the current regional settings, the same ones CStr used
            ' when saving. A value written under other settings may not parse; in that case the
            ' error is reported and DefaultVal is returned.
            returnvalue = CDate(strSetting)
            Return returnvalue
        Catch ex As Exception
            gLogManager.ReportError("GetDateSetting reported an " & ex.Message & " exception trying to get " _
                  & Section & ", " & QueryValue & ". The INI value was " & strSetting & " and we will return the default of " & CStr(DefaultVal))
            Return DefaultVal
        End Try

    End Function

    '
    ' Misc semi-wrappers for settings saving
    '

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Writes a Section-Name-Value combination to the .INI file. One final note: converting the numeric
    ''' value to String, rounding it, may change the value stored in the .INI file.
    ''' </summary>
    ''' <param name="Section">     Section of the .INI file for the associated value. Should be one of 
    ''' 					the many defined Sections (see ''' HS Plugin Sections {3D2D8341-498F-4abd-B319-AD89F3577DC0}). </param>
    ''' <param name="QueryValue">  Name Value to be written.. </param>
    ''' <param name="SetVal">      The combination of Name Value (String) that needs to be written. </param>
    ''' -------------------------------------------------------------------------------------------------

    Public Sub SaveStringSetting(ByVal Section As String, ByVal QueryValue As String, ByVal SetVal As String)
        hs.SaveINISetting(Section, QueryValue, SetVal, "Insteon.ini")
    End Sub

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Writes a Section-Name-Value combination to the .INI file. One final note: converting the numeric
    ''' value to String, rounding it, may change the value stored in the .INI file.
    ''' </summary>
    ''' <param name="Section">     Section of the .INI file for the associated value. Should be one of 
    ''' 					the many defined Sections (see ''' HS Plugin Sections {3D2D8341-498F-4abd-B319-AD89F3577DC0}). </param>
    ''' <param name="QueryValue">  Name Value to be written.. </param>
    ''' <param name="SetVal">      The combination of Name Value (Short) that needs to be written. </param>
    ''' -------------------------------------------------------------------------------------------------

    Public Sub SaveShortSetting(ByVal Section As String, ByVal QueryValue As String, ByVal SetVal As Integer)
        ' Takes an Integer and writes it unchanged. Nothing here limits it to the Short range that
        ' GetShortSetting accepts.
        hs.SaveINISetting(Section, QueryValue, CStr(SetVal), "Insteon.ini")
    End Sub

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Writes a Section-Name-Value combination to the .INI file. One final note: converting the numeric
    ''' value to String, rounding it, may change the value stored in the .INI file.
    ''' </summary>
    ''' <param name="Section">     Section of the .INI file for the associated value. Should be one of 
    ''' 					the many defined Sections (see ''' HS Plugin Sections {3D2D8341-498F-4abd-B319-AD89F3577DC0}). </param>
    ''' <param name="QueryValue">  Name Value to be written.. </param>
    ''' <param name="SetVal">      The combination of Name Value (Integer) that needs to be written. </param>
    ''' -------------------------------------------------------------------------------------------------

    Public Sub SaveIntSetting(ByVal Section As String, ByVal QueryValue As String, ByVal SetVal As Integer)
        hs.SaveINISetting(Section, QueryValue, CStr(SetVal), "Insteon.ini")
    End Sub

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Writes a Section-Name-Value combination to the .INI file. One final note: converting the numeric
    ''' value to String, rounding it, may change the value stored in the .INI file.
    ''' </summary>
    ''' <param name="Section">     Section of the .INI file for the associated value. Should be one of 
    ''' 					the many defined Sections (see ''' HS Plugin Sections {3D2D8341-498F-4abd-B319-AD89F3577DC0}). </param>
    ''' <param name="QueryValue">  Name Value to be written.. </param>
    ''' <param name="SetVal">      The combination of Name Value (Long) that needs to be written. </param>
    ''' -------------------------------------------------------------------------------------------------

    Public Sub SaveLongSetting(ByVal Section As String, ByVal QueryValue As String, ByVal SetVal As Long)
        hs.SaveINISetting(Section, QueryValue, CStr(SetVal), "Insteon.ini")
    End Sub

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Writes a Section-Name-Value combination to the .INI file. One final note: converting the numeric
    ''' value to String, rounding it, may change the value stored in the .INI file.
    ''' </summary>
    ''' <param name="Section">     Section of the .INI file for the associated value. Should be one of 
    ''' 					the many defined Sections (see ''' HS Plugin Sections {3D2D8341-498F-4abd-B319-AD89F3577DC0}). </param>
    ''' <param name="QueryValue">  Name Value to be written.. </param>
    ''' <param name="SetVal">      The combination of Name Value (Double) that needs to be written. </param>
    ''' -------------------------------------------------------------------------------------------------

    Public Sub SaveDoubleSetting(ByVal Section As String, ByVal QueryValue As String, ByVal SetVal As Double)
        hs.SaveINISetting(Section, QueryValue, CStr(SetVal), "Insteon.ini")
    End Sub

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Writes a Section-Name-Value combination to the .INI file. The Boolean is converted to a
    ''' String value before it is written. The True value that is written is "1", while False is
    ''' written as "0".
    ''' </summary>
    ''' <param name="Section">     Section of the .INI file for the associated value. Should be one of 
    ''' 					the many defined Sections (see ''' HS Plugin Sections {3D2D8341-498F-4abd-B319-AD89F3577DC0}). </param>
    ''' <param name="QueryValue">  Name Value to be written. </param>
    ''' <param name="SetVal">      The combination of Name Value (Boolean) that needs to be written. </param>
    ''' -------------------------------------------------------------------------------------------------

    Public Sub SaveBoolSetting(ByVal Section As String, ByVal QueryValue As String, ByVal SetVal As Boolean)
        ' Written as "1" or "0", which GetBoolSetting reads back as True and False.
        If SetVal Then
            hs.SaveINISetting(Section, QueryValue, "1", "Insteon.ini")
        Else
            hs.SaveINISetting(Section, QueryValue, "0", "Insteon.ini")
        End If
    End Sub

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>   Writes a Section-Name-Value combination to the .INI file. The Date (Date) is 
    ''' 			converted to a String value before it is written. </summary>
    ''' <param name="Section">     Section of the .INI file for the associated value. Should be one of 
    ''' 					the many defined Sections (see ''' HS Plugin Sections {3D2D8341-498F-4abd-B319-AD89F3577DC0}). </param>
    ''' <param name="QueryValue">  Name Value to be written.. </param>
    ''' <param name="SetVal">  	   (Date) Value to be written. </param>
    ''' -------------------------------------------------------------------------------------------------

    Public Sub SaveDateSetting(ByVal Section As String, ByVal QueryValue As String, ByVal SetVal As Date)
        Dim strSetting As String = ""
        Dim returnvalue As Date = NULL_TIME
        Dim lApproved As Long

        ' Writes first, then reads the value back to confirm it was stored.
        hs.SaveINISetting(Section, QueryValue, CStr(SetVal), "Insteon.ini")
        Try
            'now check to see if the value was really stored.
            strSetting = hs.GetINISetting(Section, QueryValue, NULL_TIME, "Insteon.ini")
            ' NULL_TIME is the read-back default, so a value that was never stored shows up as a
            ' mismatch.
            returnvalue = CDate(strSetting)
            ' CStr writes no fractions of a second, so the check compares whole seconds only.
            lApproved = DateDiff(DateInterval.Second, returnvalue, SetVal)
            If lApproved <> 0 Then
                gLogManager.ReportError("SaveDateSetting failed to save a recoverable date on " _
                             & Section & ", " & QueryValue & ". The INI value was " & strSetting & " and the save value was " & CStr(SetVal))
            End If
        Catch ex As Exception
            gLogManager.ReportError("SaveDateSetting reported an " & ex.Message & " exception trying to verify the save on " _
                         & Section & ", " & QueryValue & ". The INI value was " & strSetting & " and the save value was " & CStr(SetVal))
        End Try

    End Sub

    '*****************************************************************************************************
    '  Resource Manager Object
    '  
    '  This object is designed to prevent collisions caused by multiple processes accessing the same
    '  resource.  This resource can be anything from physical interface ports, to commands that could
    '  otherwise be issued simultaneously (status request messages, for example).
    '
    '  Calling methods MUST remember to call ReleaseExclusive or ReleaseLock after the request.  You
    '  can sort of compare this to a memory allocator.  If the call returns True (success) then this 
    '  method MUST be followed up with a ReleaseAllocate or ReleaseLock.  There are assertion logs
    '  that will report when discrepencies are found.
    '
    '  It functions on the basis of a special lock that typical code just does not check for.  So if 
    '  you call RequestExclusive for resource 1, then by being the only caller of RequestExclusive 
    '  for resource 1 you can be assured that no other thread or event in your plugin can execute 
    '  logic in your plugin for that same resource... 
    '        UNLESS the other thread first calls RequestLock or RequestExclusive, or the other thread
    '
    Public Class ResourceManager
        ''' <summary>
        ''' Resource numbers run from 0 to MAX_RESOURCES. The arrays are declared with upper bound
        ''' MAX_RESOURCES, so each holds 101 slots. A number outside that range throws
        ''' IndexOutOfRangeException from every method of this class.
        ''' </summary>
        Const MAX_RESOURCES As Integer = 100
        Const DEFAULT_RESOURCE_WAIT As Double = 5

        ''' <summary>
        ''' ResourceLock counts the locks held on each resource, and LockExclusive marks an
        ''' exclusive holder. An exclusive grant sets the count to exactly 1 with the flag set. Any
        ''' count without the flag means that many shared locks.
        ''' </summary>
        Private ResourceLock(MAX_RESOURCES) As Integer
        Private LockExclusive(MAX_RESOURCES) As Boolean
        Private ReadOnly LockSync As New Object()

        Public Sub New()
            Dim i As Integer
            For i = 0 To MAX_RESOURCES - 1
                ResourceLock(i) = 0
                LockExclusive(i) = False
            Next
        End Sub

        ''' <summary>
        ''' Waits up to WaitTime seconds for the count to reach zero, then takes the resource
        ''' exclusively. If locks remain when time runs out, it returns False and leaves the state
        ''' as it was. A True result must be matched by exactly one ReleaseExclusive.
        ''' </summary>
        Public Function RequestExclusive(ByVal ResourceNum As Integer, Optional ByVal WaitTime As Double = DEFAULT_RESOURCE_WAIT) As Boolean
            Dim until As Integer
            Dim start_time As Date
            Dim elapsed_time As TimeSpan
            Dim elapsed_millisec As Integer

            start_time = Now
            gLogManager.OutputHSLog("ResourceMananger::RequestExclusive for Resource " & ResourceNum.ToString, DEBUG_REPORT_LOGGING)

            ' With the default of 5 seconds this gives 5000 ms. The count is rechecked about every
            ' 100 ms, so there are up to about 50 checks.
            until = CInt(WaitTime * 1000) ' seconds to milliseconds
            'Safe wait
            If ResourceLock(ResourceNum) > 0 Then
                ' While this request waits, AddLock still succeeds for other callers, because
                ' AddLock looks only at LockExclusive. New shared locks can therefore keep this
                ' request waiting until it times out.
                gLogManager.OutputHSLog("ResourceMananger::RequestExclusive Forced to wait for exclusive lock on resource " & ResourceNum.ToString, DEBUG_REPORT_LOGGING)
                ' DoEvents keeps the message pump running during the wait. Other event handlers,
                ' including ones that release this resource, can run on this thread before the
                ' loop rechecks. The body always runs once, so even a WaitTime of 0 sleeps about
                ' 100 ms when the resource is held.
                Do
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(100)
                    elapsed_time = Now.Subtract(start_time)
                    ' Whole seconds of the elapsed span plus its milliseconds, e.g. 2.35 s gives
                    ' 2350.
                    elapsed_millisec = elapsed_time.Seconds * 1000 + elapsed_time.Milliseconds
                Loop While (elapsed_millisec < until And ResourceLock(ResourceNum) <> 0)
            End If

            SyncLock LockSync
                If ResourceLock(ResourceNum) > 0 Then
                    gLogManager.OutputHSLog("ResourceMananger::RequestExclusive exception: Could not get exclusive lock.  Resource " & ResourceNum.ToString & " has " _
                                         & ResourceLock(ResourceNum).ToString & " locks .", DEBUG_DETAILED_LOGGING)
                    Return False
                End If

                ResourceLock(ResourceNum) = 1
                LockExclusive(ResourceNum) = True
                Return True
            End SyncLock
        End Function

        Sub ReleaseExclusive(ByVal ResourceNum As Integer)
            gLogManager.OutputHSLog("ResourceMananger::ReleaseExclusive for Resource " & ResourceNum.ToString, DEBUG_REPORT_LOGGING)
            ' A count other than 1 is only logged here. The release still goes ahead if the
            ' exclusive flag is set.
            If ResourceLock(ResourceNum) <> 1 Then
                gLogManager.OutputHSLog("ResourceMananger::ReleaseExclusive exception: There were " & ResourceLock(ResourceNum).ToString _
                                        & " locks on resource " & ResourceNum.ToString & " when called.", DEBUG_DETAILED_LOGGING)
            End If
            ' Without the exclusive flag nothing changes, so a stray ReleaseExclusive never takes
            ' away a shared lock.
            If Not LockExclusive(ResourceNum) Then
                gLogManager.OutputHSLog("ResourceMananger::ReleaseExclusive exception: There were no exclusive locks on resource " & ResourceNum.ToString & " when called.", DEBUG_DETAILED_LOGGING)
                Exit Sub
            End If

            ' With the usual count of 1, this decrement returns the resource to free.
            ResourceLock(ResourceNum) -= 1
            LockExclusive(ResourceNum) = False
        End Sub

        ''' <summary>
        ''' Takes a shared lock. It waits up to WaitTime seconds only while an exclusive holder
        ''' exists, then increments the count. Any number of shared locks can be held at once. A
        ''' True result must be matched by one ReleaseLock.
        ''' </summary>
        Public Function AddLock(ByVal ResourceNum As Integer, Optional ByVal WaitTime As Double = DEFAULT_RESOURCE_WAIT) As Boolean
            Dim until As Integer
            Dim start_time As Date
            Dim elapsed_time As TimeSpan
            Dim elapsed_millisec As Integer

            start_time = Now
            gLogManager.OutputHSLog("ResourceMananger::AddLock for Resource " & ResourceNum.ToString, DEBUG_REPORT_LOGGING)

            until = CInt(WaitTime * 1000) ' seconds to milliseconds
            'Safe wait
            If LockExclusive(ResourceNum) = True Then
                gLogManager.OutputHSLog("ResourceMananger::AddLock Forced to wait for exclusive lock on resource " & ResourceNum.ToString, DEBUG_REPORT_LOGGING)
                Do
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(100)
                    elapsed_time = Now.Subtract(start_time)
                    elapsed_millisec = elapsed_time.Seconds * 1000 + elapsed_time.Milliseconds
                Loop While (elapsed_millisec < until And LockExclusive(ResourceNum) = True)
            End If

            If LockExclusive(ResourceNum) = True Then
                gLogManager.OutputHSLog("ResourceMananger::AddLockCnt exception: Could not increment lock count due to exclusive lock on resource " & ResourceNum.ToString, DEBUG_DETAILED_LOGGING)
                Return False
            End If

            ResourceLock(ResourceNum) += 1
            Return True
        End Function

        Sub ReleaseLock(ByVal ResourceNum As Integer)
            gLogManager.OutputHSLog("ResourceMananger::ReleaseLock for Resource " & ResourceNum.ToString, DEBUG_REPORT_LOGGING)
            ' A shared release is refused while an exclusive holder exists, so ReleaseLock can
            ' never consume the exclusive count of 1.
            If LockExclusive(ResourceNum) Then
                gLogManager.OutputHSLog("ResourceMananger::ReleaseLock exception: There was an exclusive lock on resource " & ResourceNum.ToString & " when called.", DEBUG_DETAILED_LOGGING)
                Exit Sub
            End If
            ' This keeps the count from ever going below zero.
            If ResourceLock(ResourceNum) = 0 Then
                gLogManager.OutputHSLog("ResourceMananger::ReleaseLock exception: There were no locks on resource " & ResourceNum.ToString & " when called.", DEBUG_DETAILED_LOGGING)
                Exit Sub
            End If
            ResourceLock(ResourceNum) -= 1
        End Sub

        ''' <summary>
        ''' Reads the count without waiting, so the value is only a snapshot.
        ''' </summary>
        Function GetLockCount(ByVal ResourceNum As Integer) As Integer
            gLogManager.OutputHSLog("ResourceMananger::GetLockCount for Resource " & ResourceNum.ToString & " returns " & ResourceLock(ResourceNum).ToString, DEBUG_REPORT_LOGGING)
            Return ResourceLock(ResourceNum)
        End Function

    End Class

    '*****************************************************************************************************
    'HouseCodeManager
    '  
    ' This class can be used by an interface to track and allocate device codes.  It keeps an internal set
    ' of house codes allocated by the interface.  An interface could have any number of different 
    ' classes of devices.  For example you could have one class for lights, another for internet cams, and
    ' another for thermostats.  In the constructor, the unique ini section that identifies that class
    ' of device that this class will manage and what the INI value should be to store the base house code should be
    ' passed in.  Normally the base house code is the first house code that is allocated and stored.  However, when the
    ' system starts up, if a device is read that has a house code different from the base code, then that house code is 
    ' configured to be treated as the base code.
    ' For example, lets assume that the Insteon Plugin scans for devices and that this first found device is a light
    ' device.  The plugin will create a class of HouseCodeManager for all Insteon Insteon lights.  
    ' When a new light device is scanned for or initially added by the user it will ask the house code manager
    ' to find the next free device code.  The house code manager will search all allocated house codes first to 
    ' see if a device code is free to use.  If not, then HCM will call the interface back, requesting another base code
    ' be given to the manager.  Once passed in, HCM will store it so that thereafter when a device code is needed it
    ' will search for a free device on all of the stored device codes.
    Public Class HouseCodeManager
        ''' <summary>
        ''' Slots 1 to MAX_HOUSE_CODE_ALLOCATION are used and slot 0 never is. Slots 1 to
        ''' NumHouseCodesAllocated are always the live list. Slot 1 is the base code, the only one
        ''' saved under INIValue.
        ''' </summary>
        Private HouseCodes(MAX_HOUSE_CODE_ALLOCATION) As String 'Max of 10 housecodes allocated - which is 990 devices codes
        Private NumHouseCodesAllocated As Integer
        Private INISection As String
        Private INIValue As String
        Private MinAllowedBaseCode As Integer = 1

        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Constructor - pass in the section of the INI that relates to this class of devices, and
        ''' the INI key ('INIValue') that will represent the allocated house codes in the plugin INI.
        ''' Also pass in any base allowable device code
        ''' </summary>
        ''' <param name="lINISection">  name to store class in the INI file. </param>
        ''' <param name="lINIValue">    INI key that stores the base house code for this class. </param>
        ''' <param name="MinBaseCode">  min allowable device code. </param>
        ''' -------------------------------------------------------------------------------------------------

        Sub New(lINISection As String, lINIValue As String, Optional ByVal MinBaseCode As Integer = 1)
            Dim mydevice As Object, next_dev As Object
            Dim device_exists As Boolean
            Dim base_hc As String

            Try
                INISection = lINISection
                INIValue = lINIValue
                MinAllowedBaseCode = MinBaseCode
                NumHouseCodesAllocated = 0 'will get incremented by AddHouseCodeReference()

                device_exists = False
                ' An empty stored value means no base code was ever saved for this class.
                base_hc = hs.GetINISetting(INISection, INIValue, "", "Insteon.ini")

                If base_hc.Length > 0 Then
                    'since there is a base code save, then see if there are any Insteon Insteon IO devices already created in HS.
                    'The Plugin Device Manager will handle things again if they do exist
                    next_dev = hs.GetDeviceEnumerator
                    ' If there is no enumerator, the manager is left with nothing allocated.
                    If next_dev Is Nothing Then Exit Sub
                    ' The whole device list is walked. A single device with this interface name
                    ' whose hc member equals the stored value is enough to keep the code.
                    Do While Not next_dev.Finished
                        mydevice = next_dev.GetNext()
                        If mydevice IsNot Nothing Then
                            If (mydevice.interface = "Insteon") AndAlso (mydevice.hc = base_hc) Then
                                device_exists = True
                            End If
                        End If
                    Loop

                    ' Only a code still in use is adopted. The stored INI value is not cleared
                    ' here; it is overwritten the next time a first code is registered or
                    ' allocated.
                    If Not device_exists Then
                        gLogManager.OutputHSLog("[HCM] There are no existing '" & INIValue & "' class devices using the previously allocated base house code of '" & base_hc & "', so it will be released.", DEBUG_DETAILED_LOGGING)
                    Else
                        HouseCodes(1) = base_hc
                        NumHouseCodesAllocated = 1 'we will be using this housecode, so we will not want to reallocate it
                        gLogManager.OutputHSLog("[HCM] There are existing '" & INIValue & "' class HomeSeer devices currently using the previously allocated base house code of: '" & base_hc & "'.", DEBUG_DETAILED_LOGGING)
                    End If
                Else
                    gLogManager.OutputHSLog("[HCM] There is no base house code stored for the '" & INIValue & "' class devices. A new base house code code will be allocated.", DEBUG_DETAILED_LOGGING)
                End If
            Catch ex As Exception
                gLogManager.ReportError("[HCM] Error in constructor: " & ex.ToString)
            End Try
        End Sub
        'creates the unique key for iomisc field each device
        Public Function GetUniqueIndex(ByVal HC As String, ByVal DC As String) As Integer
            Dim i As Integer
            Try
                For i = 1 To NumHouseCodesAllocated
                    If HouseCodes(i) = HC Then
                        ' Each slot owns its own block of MAX_DEVICE_CODE numbers: DC plus 99
                        ' times (slot index minus 1). For example, DC "5" in slot 2 gives 5 + 99 =
                        ' 104, while slot 1 covers 1 to 99. The result is -1 when HC is not in the
                        ' list, and Val turns a non-numeric DC into 0.
                        Return CInt(Val(DC) + ((i - 1) * MAX_DEVICE_CODE))
                    End If
                Next
            Catch ex As Exception
                gLogManager.ReportError("[HCM] Error in GetUniqueIndex: " & ex.ToString)
            End Try
            Return -1
        End Function

        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Gets the base house code that is currently allocated.  This method is called to retreive 
        ''' the set of existing devices in HomeSeer and there should be no Insteon Insteon devices
        ''' calling to this class to allocate a new housecode until HS is fully loaded (Plugin Interface
        ''' Status is OK (1))
        ''' </summary>
        ''' <returns>   base HC otherwise returns an empty string if no house codes have been allocated
        ''' 			(this would only happen when there is no current Insteon Insteon IO device created). </returns>
        ''' -------------------------------------------------------------------------------------------------

        Public Function GetInitialHouseCode() As String
            If NumHouseCodesAllocated = 0 Then Return ""
            Return HouseCodes(1)
        End Function

        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>   Query if 'Hc' is one of my house codes. </summary>
        ''' <param name="Hc">   The Insteon Insteon House Code to test. </param>
        ''' <returns>   true if this is one of my house codes, false if not found. </returns>
        ''' -------------------------------------------------------------------------------------------------

        Public Function IsThisOneOfMyHouseCodes(ByVal Hc As String) As Boolean
            Dim i As Integer
            Try
                For i = 1 To NumHouseCodesAllocated
                    If HouseCodes(i) = Hc Then
                        Return True
                    End If
                Next
            Catch ex As Exception
                gLogManager.ReportError("[HCM] Error in IsThisOneOfMyHouseCodes: " & ex.ToString)
            End Try
            Return False
        End Function

        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>   Gets the next availablle device code for this class of devices. </summary>
        ''' <param name="House_Code">   The next available house code. </param>
        ''' <returns>   -1 if a free house code (for the range available) could not be found,
        ''' 			initial (base) device number for the range specified, otherwise next free
        ''' 			device code.. </returns>
        ''' -------------------------------------------------------------------------------------------------

        Public Function FindFreeDevCode(ByRef House_Code As String) As Integer
            Dim Code As Integer
            Dim new_hc As String
            Dim hc_counter As Integer
            Dim minCode As Integer
            Try
                ' Slots are searched in order, so lower slots fill up before higher ones.
                For hc_counter = 1 To NumHouseCodesAllocated
                    'if this is the first house code, then make sure the Min device code is respected.  This is the reserved
                    'base range of scene controllers.  It could also be used for three way switches
                    If hc_counter = 1 Then
                        ' Only slot 1 starts at MinAllowedBaseCode, which keeps the numbers below
                        ' it out of automatic allocation.
                        minCode = MinAllowedBaseCode
                    Else
                        minCode = 1
                    End If
                    For Code = minCode To MAX_DEVICE_CODE
                        ' The address is the slot's code with the number appended, e.g. "C" and 7
                        ' give "C7". A NULL_DEVICEREF result from hs.DeviceExistsRef is taken to
                        ' mean the address is free.
                        Dim ref As Long = hs.DeviceExistsRef(HouseCodes(hc_counter) & Code)
                        If ref = NULL_DEVICEREF Then
                            House_Code = HouseCodes(hc_counter)
                            Return Code
                        End If
                    Next Code
                Next
                'Allocates a new house code if we are in need of more devices
                new_hc = AllocateNewHouseCode()
                ' A new code is requested only after every allocated slot has been searched and
                ' found full.
                If new_hc = "" Then
                    gLogManager.OutputHSLog("[HCM] Critical: A free device code could not be generated for device class " & INIValue, DEBUG_DETAILED_LOGGING)
                    ' House_Code is left as it was passed in whenever -1 is returned.
                    Return -1 ' NO DEVICE CODES AVAILABLE - ERROR
                End If
                House_Code = new_hc ' sets string to newly allocated house code
                ' The first number of the new code is returned without a lookup.
                Return 1 ' first free code is the first code in the new house code
            Catch ex As Exception
                gLogManager.ReportError("[HCM] Error in FindFreeDevCode: " & ex.ToString)
                Return -1
            End Try
        End Function

        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Find an existing HS device based on its ID using the house code manager variables housecode
        ''' (unique device code across the Insteon Insteon network)
        ''' </summary>
        ''' <param name="DeviceID"> The unique device ID fields being used on the Insteon Insteon
        ''' 			network. </param>
        ''' <param name="InRef">    Device reference number. </param>
        ''' <returns>   The HS device object, or Nothing if it was not found. </returns>
        ''' -------------------------------------------------------------------------------------------------

        Public Function LocateHSDeviceByRefOrID(ByVal DeviceID As String, ByVal InRef As Long) As Object
            Dim ReturnVal As Object = Nothing
            Dim dv As Object
            Dim dResult As Long = NULL_DEVICEREF
            Try

                ' Looks up by reference first, then by ID. Both paths register the found device's
                ' hc in the list as a side effect.
                dv = LocateHSDeviceByRef(InRef)
                ReturnVal = dv

                If ReturnVal Is Nothing Then
                    dResult = LocateHSDeviceByID(DeviceID)
                    If dResult > NULL_DEVICEREF Then
                        ' Fetched through the module-level LocateDeviceByRef, which does not
                        ' register again. LocateHSDeviceByID has already done that.
                        dv = LocateDeviceByRef(dResult)
                        Return dv
                    End If

                    Return Nothing 'Not found at all
                Else
                    Return ReturnVal
                End If
            Catch ex As Exception
                gLogManager.ReportError("[HCM]LocateHSDeviceByRefOrID", ex)
            End Try
            Return Nothing
        End Function

        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Locates the hs device by reference (i.e. the current device ref or -1 for Null device ref).
        ''' The house code of a device found is added to the list of known house codes.
        ''' </summary>
        ''' <param name="DevRef">   in param DevRef can be the current device ref or -1 for Null device ref.
        ''' 						The out param DevRef is the device reference of the device found
        ''' 						It should always be the same since the point is to find the extant device.
        ''' 						If no device was found or the in RefDev was -1 the return is nothing. </param>
        ''' <returns>   The device object or nothing. </returns>
        ''' -------------------------------------------------------------------------------------------------

        Public Function LocateHSDeviceByRef(ByRef DevRef As Integer) As Object
            Dim ReturnVal As Object
            Dim ReturnDevice As Object

            Try
                ReturnDevice = Nothing

                ' NULL_DEVICEREF returns Nothing without calling hs.GetDeviceByRef.
                If DevRef = NULL_DEVICEREF Then Return Nothing

                ReturnDevice = hs.GetDeviceByRef(DevRef)

                If ReturnDevice IsNot Nothing And IsReference(ReturnDevice) Then
                    ' A lookup can grow the list, and if the list was empty, it saves the code as
                    ' the base in the INI.
                    AddHouseCodeReference(ReturnDevice.hc)
                    ReturnVal = ReturnDevice
                    Return ReturnVal
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                gLogManager.ReportError("[HCM]LocateDeviceByRef", ex)
            End Try
            Return Nothing
        End Function

        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>   Locate the hs device by iomisc field value (unique header identifier). </summary>
        ''' <param name="DeviceID"> The unique iomisc value (e.g. Insteon's 6 digit hex value
        ''' 			separated by '~'). </param>
        ''' <returns>   If found the ref number for the relevant device is returned, otherwise -1 is returned. </returns>
        ''' -------------------------------------------------------------------------------------------------

        Public Function LocateHSDeviceByID(ByVal DeviceID As String) As Long
            Dim next_dev As Object
            Dim mydevice As Object
            Dim dResult As Long = NULL_DEVICEREF

            Try
                next_dev = hs.GetDeviceEnumerator
                If next_dev Is Nothing Then Return dResult
                Do While Not next_dev.Finished
                    mydevice = next_dev.GetNext()
                    If mydevice IsNot Nothing Then
                        ' The first match wins, so when iomisc values are duplicated, the device
                        ' enumerated first is returned.
                        If (mydevice.interface = "Insteon") AndAlso (mydevice.iomisc = DeviceID) Then
                            AddHouseCodeReference(mydevice.hc)
                            dResult = mydevice.ref
                            Return dResult
                        End If
                    End If
                Loop
            Catch ex As Exception
                gLogManager.ReportError("[HCM]LocateHSDeviceByID", ex)
            End Try
            Return NULL_DEVICEREF ' device not found
        End Function

        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>   Locates the hs device by iomisc field value or creates a new device if not extant. </summary>
        ''' <param name="DeviceID">     The Insteon Insteon device ID value for this device being located or
        ''' 							created. </param>
        ''' <param name="DeviceName">   The friendly name for the new device (if being created). </param>
        ''' <param name="dv">           device object that can be looked up or (for return parameter) new
        ''' 							device object. </param>
        ''' <returns>   true if device is new (was created). </returns>
        ''' -------------------------------------------------------------------------------------------------

        Public Function LocateOrCreateHSDeviceByID(ByVal DeviceID As String, ByVal DeviceName As String, ByRef dv As Object) As Boolean
            Dim base_hc As String = ""
            Dim new_dc As String = ""
            Dim NewRef As Long
            Try
                ' True means creation was attempted, but dv can still be Nothing if
                ' CreateNewHSDevice failed. On an exception, False is returned and dv keeps
                ' whatever it held before.
                NewRef = LocateHSDeviceByID(DeviceID)
                If NewRef = NULL_DEVICEREF Then ' device does not exist - so we need to create it & get device reference
                    dv = CreateNewHSDevice(DeviceName, DeviceID, -1)
                    Return True
                Else
                    dv = hs.GetDeviceByRef(NewRef)
                    Return False
                End If
            Catch ex As Exception
                gLogManager.ReportError("CreateNewHSDevice", ex)
            End Try
            Return False
        End Function

        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Create a new HS device of this class that uses this house code manager. DeviceID should
        ''' be unique header section - ie <UIN>~<SUB-ADD><ENDPOINT>
        ''' </summary>
        ''' <param name="DeviceName">   friendly label for device. </param>
        ''' <param name="DeviceID">     device unique identifier (iomisc parameter typically). </param>
        ''' <param name="ForceDC">      (optional) defaults to -1 but if zero or greater it is used as the
        ''' 							specific X10 unit code / DeviceCode in the base house code. </param>
        ''' <returns>   HS Device object.. </returns>
        ''' -------------------------------------------------------------------------------------------------
        Public Function CreateNewHSDevice(ByVal DeviceName As String, ByVal DeviceID As String, Optional ByVal ForceDC As Integer = -1) As Object
            Dim sError As String = ""
            Dim dvError As String = ""
            Dim NewRef As Long
            Dim new_dv As Object
            Try
                ' A code is allocated first when none exists, so the ForceDC branch has a base
                ' code. If that allocation fails, GetInitialHouseCode returns an empty string.
                If NumHouseCodesAllocated = 0 Then dvError = AllocateNewHouseCode()

                ' The device is created before any number is found, so it exists even when no
                ' number can be given to it.
                NewRef = hs.NewDeviceRef(DeviceName)
                new_dv = hs.GetDeviceByRef(NewRef)
                ' ForceDC puts the device in the base code at that number without checking whether
                ' the number is already taken.
                If ForceDC > -1 Then
                    new_dv.hc = GetInitialHouseCode()
                    new_dv.dc = ForceDC
                Else
                    ' When no number is free, dc becomes -1 and hc keeps the empty string sError
                    ' started with. The device is still returned.
                    new_dv.dc = FindFreeDevCode(sError)
                    new_dv.hc = sError
                End If
                new_dv.iomisc = DeviceID
                new_dv.Interface = "Insteon"
                gLogManager.OutputHSLog("[HCM] Creating new HomeSeer device: " & DeviceName & " (" & DeviceID & ") XCode '" & new_dv.hc & new_dv.dc & "'", DEBUG_DETAILED_LOGGING)
                Return new_dv
            Catch ex As Exception
                gLogManager.ReportError("[HCM]CreateNewHSDevice", ex)
            End Try
            Return Nothing
        End Function

        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Make sure the house code put into the settings file the last time it was run is based on
        ''' current devices.  This method starts out assuming that at least one Insteon Insteon
        ''' IO device is not set up, and finds the first one that is (therefore any house codes before that
        ''' must not be in use).  For the others, since it should have been the range that is in use,
        ''' the house codes are checked against those in use.  If some device codes are not in use,
        ''' they are reused until a valid one is found.  This is done rather than losing any device codes.
        ''' </summary>
        ''' <returns>   true if it device counts changed (devices not found or no HCs allocated (could happen
        ''' 			after a reset or something)). </returns>
        ''' -------------------------------------------------------------------------------------------------
        Public Function UpdateDeviceCounts() As Boolean
            Dim base_found As Boolean
            Dim mydevice As Object
            Dim next_dev As Object = New Object()
            Dim hccntr As Integer
            Dim j As Integer
            Dim bChangeWasApplied As Boolean = False
            mydevice = New Object()
            Try
                UpdateDeviceCounts = False

                ' With nothing allocated there is nothing to release, so the call returns False.
                If NumHouseCodesAllocated = 0 Then
                    gLogManager.OutputHSLog("[HCM] UpdateDeviceCounts: There are no house codes allocated to the " & INIValue & " class devices.", DEBUG_DETAILED_LOGGING)
                    Return False
                End If

                For hccntr = 1 To NumHouseCodesAllocated
                    If hccntr > NumHouseCodesAllocated Then Exit For
                    ' Each slot costs one full walk of the device list.
                    base_found = False 'forces the recursive code to find and set highest free house code first
                    'Goes through all devices with HouseCode to check if that HouseCode is really used.
                    'if a device housecode was found, skips this section
                    next_dev = hs.GetDeviceEnumerator
                    ' If there is no enumerator, the call ends and returns False.
                    If next_dev Is Nothing Then Exit Function ' no devices at all
                    Do While Not next_dev.Finished
                        mydevice = next_dev.GetNext()
                        If mydevice IsNot Nothing Then
                            If (mydevice.interface = "Insteon") AndAlso (mydevice.hc = HouseCodes(hccntr)) Then ' Current house code used by current device
                                base_found = True ' device found with current house code
                            End If
                        End If
                    Loop

                    'if the current housecode is not used by a device, then remove it from the store
                    ' range is from the found base to the highest number currently stored
                    If Not base_found Then ' no devices found with current hc
                        ' A released code is removed from the in-memory list only; the INI value
                        ' is not changed here.
                        gLogManager.OutputHSLog("[HCM] UpdateDeviceCounts: There are no '" & INIValue & "' class devices using the previously allocated house code of '" & HouseCodes(hccntr) & "', so it will be released.", DEBUG_DETAILED_LOGGING)

                        If NumHouseCodesAllocated > 1 Then
                            'Shifts all Housecodes to fill the gap created by the free house code that no device has
                            For j = hccntr To NumHouseCodesAllocated - 1
                                ' Later slots move down one so that slots 1 to
                                ' NumHouseCodesAllocated stay contiguous. Releasing slot 1 makes
                                ' the old slot 2 the new base in memory.
                                HouseCodes(j) = HouseCodes(j + 1)
                            Next j
                        End If
                        'removes last house code since it was shifted.
                        NumHouseCodesAllocated -= 1
                        hccntr -= 1
                        bChangeWasApplied = True
                    End If

                Next hccntr
            Catch ex As Exception
                gLogManager.ReportError("[HCM]UpdateDeviceCounts", ex)
            End Try
            Return bChangeWasApplied
        End Function

        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Registers a house code as one that was found in a currently existing HS device record (and
        ''' therefore was allocated already to our use).  Adds the house code to our list of allocated
        ''' house codes.
        ''' </summary>
        ''' <param name="HC">   New housecode to be added to the list of allocated house codes. </param>
        ''' -------------------------------------------------------------------------------------------------

        Private Sub AddHouseCodeReference(ByVal HC As String)
            Dim HCCnt As Integer
            Try
                ' A code already in the list is ignored, so registering it again changes nothing.
                For HCCnt = 1 To NumHouseCodesAllocated
                    If HC = HouseCodes(HCCnt) Then
                        Exit Sub
                    End If
                Next
                ' Once the cap of 10 codes (990 device numbers) is reached, the code is not added
                ' and only a log line records it.
                If NumHouseCodesAllocated = MAX_HOUSE_CODE_ALLOCATION Then
                    ' This is a serious problem.  If this class has more housecodes allocated than we have resources to use them.  
                    gLogManager.OutputHSLog("[HCM] Warning: The maximum number of house codes per device class has already been reached.  The house code '" _
                                            & HC & "' can not be added as a registered code.", DEBUG_DETAILED_LOGGING)
                    Exit Sub
                Else
                    NumHouseCodesAllocated += 1
                    HouseCodes(NumHouseCodesAllocated) = HC
                End If

                ' Only the first code is written to the INI, as the base. Later codes are kept in
                ' memory only.
                If NumHouseCodesAllocated = 1 Then
                    'no house codes were being used by this class, so this is the base:
                    gLogManager.OutputHSLog("[HCM] Registered house code '" & HC & _
                        "' as the base code for device class '" & INIValue & _
                        "' because an existing HomeSeer device was found using it.", DEBUG_DETAILED_LOGGING)
                    'we have a base house code, so save that to the settings file
                    hs.SaveINISetting(INISection, INIValue, HouseCodes(NumHouseCodesAllocated), "Insteon.ini")
                Else
                    gLogManager.OutputHSLog("[HCM] Registered house code '" & HC & _
                       "' as a new code for device class '" & INIValue & _
                        "' because an existing HomeSeer device was found using it.", DEBUG_DETAILED_LOGGING)
                End If
            Catch ex As Exception
                gLogManager.ReportError("[HCM] Error in AddHouseCodeReference: " & ex.ToString)
            End Try

        End Sub

        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' If there is not currently more than 1 housecode used, then this method can be called to
        ''' dump allocated housecodes from this class and allocate a new one that is not yet
        ''' allocated in case no free devices can be detected in the current housecode used by this class.
        ''' </summary>
        ''' -------------------------------------------------------------------------------------------------

        Public Sub ForceNewBaseHouseCode()

            ' This acts only when exactly one code is allocated; with more than one, the list is
            ' left unchanged.
            If NumHouseCodesAllocated = 0 Then Exit Sub 'Nothing was allocated at all yet
            If NumHouseCodesAllocated > 1 Then Exit Sub
            ' Resetting the count makes the new code land in slot 1, so it replaces the old base
            ' both in memory and in the INI.
            NumHouseCodesAllocated = 0
            AllocateNewHouseCode() 'this will auto-save it
        End Sub

        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Allocates a new house code.  This is only called when there are no free device codes
        ''' avalable in the existing device codes or if the base house code is being changed.  You can 
        ''' only allocate as many house codes as the number of rooms you will have for this device class.
        ''' If you go beyond this you are increasing the weight on your PLC which is really noing for 
        ''' your network - if any room sends a common (all device) X10 command then all other house codes 
        ''' will see it and pass it to the decoder which will check its device status table.
        ''' </summary>
        ''' <returns>   New house code, empty string or "" on Error. </returns>
        ''' -------------------------------------------------------------------------------------------------

        Private Function AllocateNewHouseCode() As String
            Dim new_hc As String = ""
            Try
                ' The returned string must convert with CInt. NULL_DEVICEREF means none are left,
                ' and any other number is a character code. A non-numeric value, or callback still
                ' being Nothing, throws and ends in the catch with an empty result.
                new_hc = callback.GetNextFreeIOCode()
                If CInt(new_hc) = NULL_DEVICEREF Then
                    gLogManager.OutputHSLog("[HCM] All house codes are used, unable to create any devices!", MANDITORY_LOGGING)
                    Return ""
                End If
                If NumHouseCodesAllocated = MAX_HOUSE_CODE_ALLOCATION Then
                    ' This is a serious problem.  If this class has more housecodes allocated than we have resources to use them.  
                    gLogManager.OutputHSLog("[HCM] Warning: The maximum number of house codes per device class has already been reached.  Another house code could not be allocated.", DEBUG_DETAILED_LOGGING)
                    Return ""
                End If

                NumHouseCodesAllocated += 1
                ' The code is stored as the character for that number, e.g. 65 gives "A".
                HouseCodes(NumHouseCodesAllocated) = Chr(CInt(new_hc))

                If NumHouseCodesAllocated = 1 Then
                    gLogManager.OutputHSLog("[HCM] Allocated house code '" & HouseCodes(NumHouseCodesAllocated) & _
                        "' as a the new base code for device class '" & INIValue & _
                        "' .", DEBUG_DETAILED_LOGGING)
                    'we have a base house code, so save that to the settings file
                    hs.SaveINISetting(INISection, INIValue, HouseCodes(NumHouseCodesAllocated), "Insteon.ini")
                Else
                    gLogManager.OutputHSLog("[HCM] Allocated the house code '" & HouseCodes(NumHouseCodesAllocated) & _
                        "' as a new code for device class '" & INIValue & _
                        "' because there were no free device codes within the already allocated house codes.", DEBUG_DETAILED_LOGGING)
                End If
                Return HouseCodes(NumHouseCodesAllocated)
            Catch ex As Exception
                gLogManager.ReportError("[HCM] Error in AllocateNewHouseCode: " & ex.ToString)
            End Try
            Return ""
        End Function

    End Class

    '*****************************************************************************************************

    '*****************************************************************************************************
    '  Log Manager Object
    '
    '  This class manages the logging of Error Logs, Initialization Logs, Running Logs, and 
    '  Development Logs (when in debug mode)
    '
    '*****************************************************************************************************
    Public Class LogManager
        Public Enum HSLogType
            E_LOG_INFO = NORMAL_LOGGING
            E_LOG_DEBUG = DEBUG_LOGGING
        End Enum

        Const ErrorLogRBMaxSize As Integer = 5000
        Const ErrorInitLogMaxSize As Integer = 500
        Private ErrorLogRB(ErrorLogRBMaxSize) As String
        Private ErrorInitLog(ErrorInitLogMaxSize) As String
        Private ErrorExtraFile As String = "" 'Must be set by calling constructor
        Private ErrorLogStartPos As Integer
        Private ErrorLogEndPos As Integer
        Private ErrorInitLogSize As Integer

        Private bInitializationComplete As Boolean
        Private LogLevel As Integer

        Private INISection As String = ""
        Private INIValue As String = ""
        Private logFName As String = ""

        Public Sub New(Optional ByVal lINISection As String = "", Optional ByVal lINIValue As String = "", Optional ByVal lErrorExtraFile As String = "")
            Try
                ' In both buffers slot 1 is the first one written, and slot 0 is never used.
                ErrorLogStartPos = 1
                ErrorLogEndPos = 1
                ErrorInitLogSize = 1

                If lINISection = "" Then
                    INISection = "Startup"
                Else
                    INISection = lINISection
                End If

                If lINIValue = "" Then
                    INIValue = "LogLevel"
                Else
                    INIValue = lINIValue
                End If

                ' Starts in the startup phase, so lines go to the startup buffer until
                ' InitializationComplete is called.
                InitializationRestarted()
                ResetLogLevel()

                ' The report file is deleted each time a LogManager is built, so every instance
                ' starts with an empty report.
                logFName = hs.GetAppPath & "\config\" & "Insteon" & " Error Report.Log"

                Dim log As New System.IO.FileInfo(logFName)
                If log.Exists Then
                    log.Delete()
                End If

                If lErrorExtraFile.Length > 0 Then
                    ErrorExtraFile = lErrorExtraFile
                Else
                    ErrorExtraFile = ""
                End If
            Catch ex As Exception
                hs.WriteLog("Insteon", "LogManager: Error in constructor: " & ex.ToString)
            End Try
        End Sub

        Public Sub InitializationComplete()
            bInitializationComplete = True
        End Sub

        Public Sub InitializationRestarted()
            bInitializationComplete = False
        End Sub

        Public Sub ResetLogLevel()
            Try
                ' A missing key gives 1, which is NORMAL_LOGGING. A stored value that cannot
                ' convert to Integer throws and also falls back to NORMAL_LOGGING.
                LogLevel = hs.GetINISetting(INISection, INIValue, 1, "Insteon.ini")
            Catch ex As Exception
                LogLevel = NORMAL_LOGGING
            End Try
        End Sub

        Public Function ReportError(ByVal FunctionName As String, ex As Exception) As String
            Dim sErr As String
            ' Both the short message and the full exception text, with its stack, go into the
            ' report line.
            sErr = "Error in " & FunctionName & ": " & ex.Message & " -- Details " & ex.ToString
            Return ReportError(sErr)
        End Function
        Public Function ReportError(ByVal Msg As String) As String
            Dim LogFile As System.IO.StreamWriter = Nothing
            Dim LogFileInExt As System.IO.StreamReader = Nothing
            Dim composeLine As String = ""
            Dim i As Integer
            Dim NewFileFlag As Boolean = True
            Try
                Dim fleInfo As New System.IO.FileInfo(logFName)
                If fleInfo.Exists Then
                    If fleInfo.Length > 5 * 1024 * 1024 Then 'no more than 5M
                        NewFileFlag = False
                    End If
                Else
                    NewFileFlag = False
                End If

                LogFile = New System.IO.StreamWriter(logFName, NewFileFlag)

                ' The message is buffered before the dump below, so when gLogManager is this
                ' instance it also shows up as the newest line of the pre-error section. Using
                ' DEBUG_REPORT_LOGGING keeps it out of hs.WriteLog; the three lines that follow
                ' are what goes there.
                gLogManager.OutputHSLog("***:" & Msg, DEBUG_REPORT_LOGGING)
                hs.WriteLog("Insteon", "** An error occurred in this plug-in.  The details have been written to the log file - " & logFName)
                hs.WriteLog("Insteon", "**  To request help with this problem please email the log file along with a detailed description of what")
                hs.WriteLog("Insteon", "**  lead to this problem to technical support.")


                LogFile.WriteLine("Insteon Plug-in Error Log Generated " & Now.ToString)
                LogFile.WriteLine("-----------*Error Message*----------------")
                LogFile.WriteLine("Error: " & Msg & " -- " & Now().ToString)

                LogFile.WriteLine("--------*Initialization Log*--------------")
                For i = 1 To ErrorInitLogSize
                    LogFile.WriteLine(ErrorInitLog(i))
                Next

                LogFile.WriteLine("-----------*Pre-Error Log*----------------")

                ' Walks from the oldest line to the newest, wrapping from ErrorLogRBMaxSize back
                ' to 1. It stops on ErrorLogEndPos, the slot not yet written.
                i = ErrorLogStartPos
                While (i <> ErrorLogEndPos)
                    LogFile.WriteLine(ErrorLogRB(i))
                    i = i + 1
                    If i > ErrorLogRBMaxSize Then
                        i = 1
                    End If
                End While

                LogFile.WriteLine("--------*End Pre-Error Log*--------------")

                If ErrorExtraFile.Length > 0 Then
                    LogFile.WriteLine("--------*Start " & ErrorExtraFile & "*--------------")
                    LogFileInExt = New System.IO.StreamReader(ErrorExtraFile)
                    ' ReadLine returns Nothing at the end of the file, and that last Nothing is
                    ' still written, adding one blank line. If the extra file is missing or
                    ' unreadable, it throws to the catch below after the earlier sections have
                    ' already been written.
                    Do
                        composeLine = LogFileInExt.ReadLine()
                        LogFile.WriteLine(composeLine)
                    Loop While (composeLine IsNot Nothing)
                    LogFileInExt.Close()
                    LogFile.WriteLine("--------*End " & ErrorExtraFile & "*--------------")
                End If

                LogFile.WriteLine("")
                LogFile.WriteLine("")
                LogFile.WriteLine("")
                LogFile.WriteLine("")

            Catch ex1 As Exception
                Try
                    hs.WriteLog("Insteon", "Error, an error log file could not be written: " & ex1.ToString)
                Catch ex2 As Exception
                End Try
            Finally
                ' Both streams are closed here, so a failure in any section above never leaves the
                ' report file or the extra file open.
                Try
                    'Make sure nothing died without releasing file handles
                    If LogFile IsNot Nothing Then
                        LogFile.Close()
                    End If
                    If LogFileInExt IsNot Nothing Then
                        LogFileInExt.Close()
                    End If
                Catch ex3 As Exception
                    ' We are already in an error report - do not bother with this exception
                End Try
            End Try
            ' The path is returned whether or not the write succeeded.
            Return logFName
        End Function

        Public Sub OutputHSLog(ByVal Msg As String, Optional ByVal Level As Integer = DEBUG_DETAILED_LOGGING)
            Dim TellHomeSeer = False
            Dim HeaderText As String = ""
            HeaderText = Now().ToString & " - "
            ' All errors are swallowed here, so this can be called from any catch block without
            ' raising a second exception.
            Try
                TellHomeSeer = False
                'See if we are logging this event
                If ErrorInitLogSize < ErrorInitLogMaxSize And Not bInitializationComplete Then
                    ' Until InitializationComplete is called, lines go to the startup buffer. That
                    ' buffer fills slots 1 to 499, because ErrorInitLogSize starts at 1 and must
                    ' stay below 500. Once it is full, or startup is marked complete, lines go to
                    ' the ring buffer instead. Every line is buffered whatever its Level; Level
                    ' only decides below whether it is also written by hs.WriteLog.
                    ErrorInitLog(ErrorInitLogSize) = HeaderText & Msg
                    ErrorInitLogSize += 1
                Else
                    ' This is a ring buffer over slots 1 to ErrorLogRBMaxSize; slot 0 is never
                    ' used. ErrorLogEndPos is the next slot to write, and equal start and end
                    ' positions mean empty. When a write wraps the end onto the start, the start
                    ' moves up one and the oldest line is dropped, so at most 4999 lines are kept.
                    ' For example, after 5000 writes from empty the end wraps to 1, the start
                    ' moves to 2, and slots 2 to 5000 remain.
                    ErrorLogRB(ErrorLogEndPos) = HeaderText & Msg
                    ErrorLogEndPos = ErrorLogEndPos + 1
                    If ErrorLogEndPos > ErrorLogRBMaxSize Then
                        ErrorLogEndPos = 1
                    End If
                    If ErrorLogStartPos = ErrorLogEndPos Then
                        ErrorLogStartPos = ErrorLogEndPos + 1
                        If ErrorLogStartPos > ErrorLogRBMaxSize Then
                            ErrorLogStartPos = 1
                        End If
                    End If

                End If

                ' A message is passed to hs.WriteLog when LogLevel is above the level just beneath
                ' its own. MANDITORY_LOGGING always goes. With the default LogLevel of 1,
                ' NORMAL_LOGGING goes and DEBUG_LOGGING does not. DEBUG_REPORT_LOGGING, and any
                ' value not listed here, is only ever buffered.
                If Level = MANDITORY_LOGGING Then
                    TellHomeSeer = True
                ElseIf Level = NORMAL_LOGGING Then
                    If LogLevel > MANDITORY_LOGGING Then
                        TellHomeSeer = True
                    End If
                ElseIf Level = DEBUG_LOGGING Then
                    If LogLevel > NORMAL_LOGGING Then
                        TellHomeSeer = True
                    End If
                ElseIf Level = DEBUG_DETAILED_LOGGING Then
                    If LogLevel > DEBUG_LOGGING Then
                        TellHomeSeer = True
                    End If
                End If

                If TellHomeSeer Then
                    hs.WriteLog("Insteon", Msg)
                End If
            Catch ex As Exception
            End Try
        End Sub
    End Class

    '*****************************************************************************************************
    '
    Public Class DeviceUpdateManager
        ''' <summary>
        ''' A plain set of description strings with no counts. One DoneUpdatingDevice clears a
        ''' description no matter how many times AmUpdatingDevice was called for it.
        ''' </summary>
        Dim DeviceList As ArrayList

        Public Sub New()
            DeviceList = New ArrayList()
            DeviceList.Clear()
        End Sub

        Public Sub ClearAllDevices()
            DeviceList.Clear()
        End Sub

        Public Sub AmUpdatingDevice(ByVal DeviceDescrip As String)
            ' Duplicates are never stored.
            If Not SearchForDevice(DeviceDescrip) Then
                DeviceList.Add(DeviceDescrip)
            End If
        End Sub

        Public Sub DoneUpdatingDevice(ByVal DeviceDescrip As String)
            If SearchForDevice(DeviceDescrip) Then
                DeviceList.Remove(DeviceDescrip)
            End If
        End Sub

        Public Function IsDeviceBeingUpdated(ByVal DeviceDescrip As String) As Boolean
            Dim bFound As Boolean
            bFound = SearchForDevice(DeviceDescrip)
            Return bFound
        End Function

        ''' <summary>
        ''' A linear scan, so its cost grows with the number of descriptions being tracked.
        ''' </summary>
        Private Function SearchForDevice(ByVal DeviceDescrip As String) As Boolean
            Dim walker As System.Collections.IEnumerator
            walker = DeviceList.GetEnumerator

            While walker.MoveNext
                If walker.Current() = DeviceDescrip Then
                    Return True
                End If
            End While
            Return False
        End Function

    End Class
End Module
