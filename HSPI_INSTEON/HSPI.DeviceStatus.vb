' Pushes device levels and status codes into HomeSeer, converts between X10 address bytes and
' house/unit strings, checks Insteon address text, and builds the plug-in's configuration web
' page. The two device setters wrap their HomeSeer writes between
' gDeviceUpdateManager.AmUpdatingDevice and DoneUpdatingDevice, using the same Hc & Dc key each
' time. HCDCToByte and X10ByteToHCDC share one house-letter string and one unit table, indexed by
' the high and low nibble of the byte. GenPage reads and resets the shared gHTMLSetupPage before
' calling BuildPage.
Imports System.IO.Ports
Imports System.Text

Partial Public Class HSPI


    ''' <summary>
    ''' Level -1 means unknown: the value is set to 0 and the status to 17, each written only if it
    ''' differs. Any other level is clamped to 0..100. At 100 or above the status is 2, at 0 or
    ''' below it is 3, and in between it is 4. For example, Level 150 gives status 2 and value 100.
    ''' </summary>
    Sub SetHSDeviceStatusAndValue(ByVal Hc As String, ByVal Dc As String, ByVal Level As Integer, Optional ByVal IsAPollUpdate As Boolean = False)
        Dim CurDevLevel As Long
        Dim CurDevStatus As Integer
        Dim NewDevStatus As Integer

        gDeviceUpdateManager.AmUpdatingDevice(Hc & Dc)

        CurDevLevel = hs.DeviceValue(Hc & Dc)
        CurDevStatus = hs.DeviceStatus(Hc & Dc)

        If Level = -1 Then
            'unknown value
            gLogManager.OutputHSLog("Setting status and value for device " & Hc & Dc & ". Old status:" & CurDevStatus.ToString & " Old Value:" & CurDevLevel & ", New Status:17 New Value: 0", 3)

            If CurDevLevel <> 0 Then
                hs.SetDeviceValueEX(Hc & Dc, 0, True)
            End If
            If CurDevStatus <> 17 Then
                hs.SetDeviceStatus(Hc & Dc, 17)
            End If
        Else
            'known value
            If Level >= 100 Then
                NewDevStatus = 2
                Level = 100
            ElseIf Level <= 0 Then
                NewDevStatus = 3
                Level = 0
            Else
                NewDevStatus = 4
            End If

            gLogManager.OutputHSLog("Setting status and value for device " & Hc & Dc & ". Old status:" & CurDevStatus.ToString & " Old Value:" & CurDevLevel & ", New Status:" & NewDevStatus.ToString & " New Value:" & Level.ToString, 3)

            'Set devce status if different or if its not because of a poll update
            If IsAPollUpdate = False Or (Not NewDevStatus = CurDevStatus) Then
                hs.SetDeviceStatus(Hc & Dc, NewDevStatus)
            End If
            ' The value is read again after the status write and compared with the clamped Level.
            CurDevLevel = hs.DeviceValue(Hc & Dc)
            'set device value if different
            If CurDevLevel <> Level Then hs.SetDeviceValueEX(Hc & Dc, Level, True)
        End If
        gDeviceUpdateManager.DoneUpdatingDevice(Hc & Dc)
    End Sub

    ''' <summary>
    ''' With NoTriggers set, SetDeviceValueEX is called with False instead of calling
    ''' SetDeviceValue.
    ''' </summary>
    Sub SetHSDeviceValue(ByVal Hc As String, ByVal Dc As String, ByVal Val As Integer, Optional ByVal NoTriggers As Boolean = False)
        Dim CurDevLevel As Long

        gLogManager.OutputHSLog("Setting value for " & Hc & Dc, 3)

        gDeviceUpdateManager.AmUpdatingDevice(Hc & Dc)

        If Not NoTriggers Then
            hs.SetDeviceValue(Hc & Dc, Val)
        Else
            hs.SetDeviceValueEX(Hc & Dc, Val, False)
        End If

        gDeviceUpdateManager.DoneUpdatingDevice(Hc & Dc)
    End Sub

    ''' <summary>
    ''' The high nibble picks the house letter and the low nibble indexes the unit table, reversing
    ''' HCDCToByte. For example, &amp;H0B gives index 0, "M", and index 11, "12", so the result is
    ''' "M12".
    ''' </summary>
    Function X10ByteToHCDC(ByVal Addr As Byte) As String
        Dim i, l As Integer
        Dim s, h As String
        Dim d() As String = {"13", "5", "3", "11", "15", "7", "1", "9", "14", "6", "4", "12", "16", "8", "2", "10"}

        h = "MECKOGAINFDLPHBJ"

        l = (Addr And &HF0) >> 4
        s = h.Substring(l, 1)

        l = Addr And &HF
        s = s & d(l)
        X10ByteToHCDC = s
    End Function

    Function X10ByteToCmd(ByVal Cmd As Byte) As String
        Dim i, l As Integer
        Dim s, h As String
        Dim d() As String = {"Manual On", "Manual Off", "Bright", "Dim", "All Lights On", "All Lights Off", "All Units On", "All Units Off"}

        h = "MECKOGAINFDLPHBJ"

        ' The low nibble is appended as a decimal number, and Trim strips the leading space that
        ' Str adds. For example, &H23 gives "C3".
        l = (Cmd And &HF0) >> 4
        s = h.Substring(l, 1)

        s = s & Trim(Str(Cmd And &HF))
        X10ByteToCmd = s
    End Function

    Function HCDCToByte(ByVal HCDC As String) As Byte 'When you give me "M12" I'll give you the byte for that X10 address
        Dim i, l As Integer
        Dim s, h As String
        Dim r As Byte
        Dim d() As String = {"13", "5", "3", "11", "15", "7", "1", "9", "14", "6", "4", "12", "16", "8", "2", "10"}

        HCDC = Trim(UCase(HCDC))

        ' Input shorter than 1 or longer than 3 characters after trimming returns 0.
        If HCDC.Length < 1 Or HCDC.Length > 3 Then
            HCDCToByte = 0
            Exit Function
        End If

        h = "MECKOGAINFDLPHBJ"

        s = HCDC.Substring(0, 1)

        ' An unrecognised letter leaves r at 0.
        If s = "M" Then r = 0
        If s = "E" Then r = 1
        If s = "C" Then r = 2
        If s = "K" Then r = 3
        If s = "O" Then r = 4
        If s = "G" Then r = 5
        If s = "A" Then r = 6
        If s = "I" Then r = 7
        If s = "N" Then r = 8
        If s = "F" Then r = 9
        If s = "D" Then r = 10
        If s = "L" Then r = 11
        If s = "P" Then r = 12
        If s = "H" Then r = 13
        If s = "B" Then r = 14
        If s = "J" Then r = 15

        r = r << 4

        ' A lone house letter returns a byte whose low nibble is 0.
        If HCDC.Length = 1 Then
            HCDCToByte = r
            Exit Function
        End If

        s = HCDC.Substring(1)

        ' Val reads the leading digits of the rest of the string, and a unit not listed adds
        ' nothing. For example, "M12" gives 0 shifted, plus 11, which is &H0B.
        Select Case Val(s)
            Case 13 : r = r + 0
            Case 5 : r = r + 1
            Case 3 : r = r + 2
            Case 11 : r = r + 3
            Case 15 : r = r + 4
            Case 7 : r = r + 5
            Case 1 : r = r + 6
            Case 9 : r = r + 7
            Case 14 : r = r + 8
            Case 6 : r = r + 9
            Case 4 : r = r + 10
            Case 12 : r = r + 11
            Case 16 : r = r + 12
            Case 8 : r = r + 13
            Case 2 : r = r + 14
            Case 10 : r = r + 15
        End Select

        HCDCToByte = r
    End Function

    ''' <summary>
    ''' Accepts only the form XX.XX.XX: length 8, dots at positions 2 and 5, and each pair passed to
    ''' AreHexDigits.
    ''' </summary>
    Function ValidateInsteonAddress(ByVal Addr As String) As Boolean
        If Len(Addr) <> 8 Then Return False
        Addr = UCase(Addr)
        If Not (Addr.Substring(2, 1) = ".") Then Return False
        If Not (Addr.Substring(5, 1) = ".") Then Return False
        If Not (AreHexDigits(Addr.Substring(0, 2)) And AreHexDigits(Addr.Substring(3, 2)) And AreHexDigits(Addr.Substring(6, 2))) Then Return False
        Return True
    End Function

    Function GenPage(ByRef lnk As String) As String
        Dim stb As New StringBuilder
        Dim k As Boolean
        Dim s, Body, Foot, hdr As String
        Dim devs As String
        Dim l, j As Integer
        Dim PageID As Integer

        PageID = 0

        Try

            ' A pending page request is used once and then reset to -1.
            If gHTMLSetupPage > -1.0# Then
                PageID = gHTMLSetupPage
                gHTMLSetupPage = -1
            End If

            ' While a background job runs in tap-add mode, this call keeps its PageID and only
            ' queues PAGE_TAPADD_PROGRESS for the next call. Otherwise this call shows
            ' PAGE_PROGRESS.
            If gBkUpdate IsNot Nothing AndAlso gBkUpdate.IsJobRunning Then
                If gGlobalTapAddMode Then
                    gHTMLSetupPage = PAGE_TAPADD_PROGRESS
                Else
                    PageID = PAGE_PROGRESS
                End If
            End If

            'takes care of constructing the HTML page
            Body = BuildPage(PageID)

            ' Progress pages get a full HTTP response with a meta refresh every 3 seconds to
            ' /insteon_config. Every other page returns just the body.
            If PageID = PAGE_PROGRESS Or PageID = PAGE_TAPADD_PROGRESS Then
                stb.Append("HTTP/1.0 200 OK" & vbCrLf)
                stb.Append("Server: HomeSeer" & vbCrLf)
                stb.Append("Expires: Sun, 22 Mar 1993 16:18:35 GMT" & vbCrLf)
                stb.Append("Content-Type: text/html" & vbCrLf)
                stb.Append("Accep-Ranges: bytes" & vbCrLf)

                hdr = hs.GetPageHeader("Insteon Plug-in Configuration", "<meta http-equiv=""refresh"" content=""3;url=/insteon_config"">", "", False, False, False, False, False)
                Foot = hs.GetPageFooter(False)
                ' Content-Length is the body length plus the trimmed header and footer lengths,
                ' matching exactly what is appended after the blank line.
                stb.Append("Content-Length: " & Trim(Str(Len(Body) + Len(Trim(hdr)) + Len(Trim(Foot))))) ' length
                stb.Append(vbCrLf & vbCrLf)
                stb.Append(Trim(hdr))
                stb.Append(Body)
                stb.Append(Trim(Foot))
            Else
                'no headers/footers. special page
                stb.Append(Body)
            End If

        Catch ex As Exception
            ' After an error, whatever was built so far is returned, which may be empty.
            gLogManager.ReportError("GenPage", ex)
        End Try
        Return stb.ToString
    End Function

End Class
