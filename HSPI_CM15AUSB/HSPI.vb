Imports ActiveHomeScriptLib


''' <summary>
''' `callback` and `hs` are set only by RegisterCallback, so it must run before any other method
''' that logs or reports device changes.
''' </summary>
Public Class HSPI
    Dim callback As Object
    Dim WithEvents ActiveHomeObj As ActiveHome
    Dim hs As Object
    Dim InitError As String = ""

    Dim gPort As Integer
    Dim InitDone As Boolean

    ''' <summary>
    ''' Returns the fixed display name of the plug-in.
    ''' </summary>
    Function name() As String

        Dim s As String = "X10 CM15AUSB"

        Return s

    End Function

    ''' <summary>
    ''' The Try around the constant assignment cannot fail here, so the result is always 1.
    ''' </summary>
    Function Capabilities() As Integer

        Dim i As Integer
        Try

            i = 1

        Catch ex As Exception
            hs.WriteLog("CM15A", "error in capabilities")

        End Try
        Return i

    End Function

    ''' <summary>
    ''' Stores the caller as the event target and asks it for the interface used for logging and
    ''' device status; the function sets no return value, so it returns Nothing.
    ''' </summary>
    Function RegisterCallback(ByVal frm) As Object
        Try
            callback = frm
            hs = frm.GetHSIface

        Catch ex As Exception
            hs.WriteLog("CM15A", "error in registercallback")


        End Try

    End Function

    Function AccessLevel() As Integer

        Dim i As Integer

        i = 1
        Return i

    End Function

    ''' <summary>
    ''' Always returns False.
    ''' </summary>
    Function HSCOMPort() As Boolean
        Dim i As Boolean
        Try

            i = False


        Catch ex As Exception
            hs.WriteLog("CM15A", "error in hscomport")


        End Try
        Return i

    End Function

    Sub ConfigX10()
        MsgBox("There is no configuration for this plug-in.", MsgBoxStyle.Information, "CM15A Plugin")

    End Sub

    ''' <summary>
    ''' The port argument is ignored. Assigning the created COM object to the WithEvents field
    ''' connects its RecvAction event to dvchanged. Success returns an empty string, and failure
    ''' returns the error text.
    ''' </summary>
    Function InitX10(ByVal port As Long) As String
        Try

            ActiveHomeObj = CreateObject("X10.ActiveHome")

            hs.WriteLog("CM15A", "Initialization Successful.")
            Return ""

        Catch ex As Exception
            hs.WriteLog("CM15A", "initx10 failed")
            Return "initx10 failed: " & ex.Message

        End Try
    End Function

    ''' <summary>
    ''' `dv` is not used. On success the function returns Nothing; on failure it returns text
    ''' beginning "error in exec".
    ''' </summary>
    Function exec(ByVal dv As Object, ByVal housecode As String, ByVal devicecode As String, ByVal command As Short, ByVal brightness As Short, ByVal data1 As Short, ByVal data2 As Short) As String
        Try


            SendCommand(housecode, devicecode, command, brightness, data1, data2)
        Catch ex As Exception
            hs.WriteLog("CM15A", "error in exec")
            Return "error in exec: " & ex.Message


        End Try

    End Function
    ''' <summary>
    ''' The Integer arguments are narrowed to Short for exec. Any exception is swallowed, and exec's
    ''' returned error text is discarded.
    ''' </summary>
    Sub ExecWait(ByVal dv As Object, ByVal housecode As String, ByVal devicecode As String, ByVal command As Integer, ByVal brightness As Integer, ByVal data1 As Integer, ByVal data2 As Integer)
        Try
            exec(dv, housecode, devicecode, command, brightness, data1, data2)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' `command` is matched as text: 2 on, 3 off, 4 dim, 5 bright, 7 extended code; other values
    ''' send nothing. `data1` and `data2` are converted to Byte on the call, so values outside 0 to
    ''' 255 raise an overflow that exec catches.
    ''' </summary>
    Private Function SendCommand(ByRef houseCode As String, ByRef deviceCode As String, ByRef command As Short, ByRef dimpercent As Short, ByRef data1 As Byte, ByRef data2 As Byte) As Short
        ' Errors from SendAction reach exec, which logs them and returns an error text.
        Select Case command.ToString

            Case "2"
                ActiveHomeObj.SendAction("sendplc", houseCode.ToString & deviceCode.ToString & " on", 0, 0)

            Case "3"
                ActiveHomeObj.SendAction("sendplc", houseCode.ToString & deviceCode.ToString & " off", 0, 0)

            ' The level is clamped to 0 to 100. For example, house "A", device "1", level 150
            ' sends "A1 dim 100".
            Case "4"
                If dimpercent > 100 Then
                    dimpercent = 100
                End If
                If dimpercent < 0 Then
                    dimpercent = 0
                End If
                ActiveHomeObj.SendAction("sendplc", houseCode.ToString & deviceCode.ToString & " dim " & dimpercent.ToString, 0, 0)
            Case "5"
                If dimpercent > 100 Then
                    dimpercent = 100
                End If

                If dimpercent < 0 Then
                    dimpercent = 0
                End If
                ActiveHomeObj.SendAction("sendplc", houseCode.ToString & deviceCode.ToString & " bright " & dimpercent.ToString, 0, 0)


            ' `data2` is written before `data1`, in unpadded hex. For example, data1 10 and data2
            ' 49 send "A1 extcode 31 A".
            Case "7"
                ActiveHomeObj.SendAction("sendplc", houseCode.ToString & deviceCode.ToString & " extcode " & Hex$(data2) & " " & Hex$(data1), 0, 0)

        End Select

        ' Nothing converts to 0 for Short, so the result is always 0.
        Return Nothing
    End Function

    ''' <summary>
    ''' `tp` is ignored.
    ''' </summary>
    Private Sub WriteMon(ByVal tp As String, ByVal info As String)
        hs.WriteLog("CM15A", info)

    End Sub

    Private Sub WriteLog(ByVal info As String)
        hs.WriteLog("CM15A", info)


    End Sub
    ''' <summary>
    ''' `part2` is the address, such as "A1", and `part3` is the command word. Remove(1) keeps only
    ''' the first character as the house code. An empty `part2` throws, and the error is logged
    ''' below.
    ''' </summary>
    Private Sub dvchanged(ByVal info, ByVal part2, ByVal part3, ByVal part4, ByVal part5, ByVal part6, ByVal part7) Handles ActiveHomeObj.RecvAction
        Try

            Select Case part3.ToString.Trim.ToLower
                Case "on"
                    hs.SetDeviceStatus(part2.ToString, 2)
                    callback.x10event(part2.ToString.ToUpper, part2.ToString.Trim.Remove(1).ToUpper, 2, "", "")
                Case "off"

                    hs.SetDeviceStatus(part2.ToString, 3)
                    callback.x10event(part2.ToString.ToUpper, part2.ToString.Trim.Remove(1).ToUpper, 3, "", "")
                ' The device value drops by `part4`. For example, 60 minus 20 gives 40 and raises
                ' event 4, but 15 minus 20 sets 0 without raising an event.
                Case "dim"

                    hs.SetDeviceStatus(part2.ToString, 4)
                    If (hs.DeviceValue(part2.ToString) - CInt(part4)) > 0 Then
                        hs.SetDeviceValue(part2.ToString, hs.DeviceValue(part2.ToString) - CInt(part4))

                        callback.x10event(part2.ToString.ToUpper, part2.ToString.Trim.Remove(1).ToUpper, 4, "", "")
                    Else
                        hs.SetDeviceValue(part2.ToString, 0)
                    End If

                ' For example, 60 plus 20 gives 80 and raises event 5, while 90 plus 20 is capped
                ' at 100 with no event. Both dim and bright set status 4.
                Case "bright"

                    hs.SetDeviceStatus(part2.ToString, 4)
                    If (hs.DeviceValue(part2.ToString) + CInt(part4)) < 100 Then
                        hs.SetDeviceValue(part2.ToString, hs.DeviceValue(part2.ToString) + CInt(part4))
                        callback.x10event(part2.ToString.ToUpper, part2.ToString.Trim.Remove(1).ToUpper, 5, "", "")

                    Else
                        hs.SetDeviceValue(part2.ToString, 100)
                    End If

                ' The address status is set to 1 for all lights on and to 0 for all units off;
                ' other command words are ignored.
                Case "alllightson"

                    hs.SetDeviceStatus(part2.ToString, 1)

                    callback.x10event(part2.ToString.ToUpper, part2.ToString.Trim.Remove(1).ToUpper, 1, "", "")

                Case "allunitsoff"

                    hs.SetDeviceStatus(part2.ToString, 0)

                    callback.x10event(part2.ToString.ToUpper, part2.ToString.Trim.Remove(1).ToUpper, 0, "", "")


            End Select

        Catch ex As Exception
            hs.WriteLog("CM15A", "error in dvchanged: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Always reports status 0.
    ''' </summary>
    Function InterfaceStatus() As Short

        Return 0

    End Function


    Function SupportsHS2() As Boolean

        Return True

    End Function

End Class
