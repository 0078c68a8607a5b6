''' <summary>
''' The object the core hands to each plug-in's RegisterCallback; plug-ins call back through it.
''' </summary>
Public Class PluginCallback
    Inherits MarshalByRefObject

    Private core As SC_main

    Friend Sub New(ByVal sc As SC_main)
        core = sc
    End Sub

    Public Function GetHSIface() As hsapplication
        Return core.hs
    End Function

    ''' <summary>
    ''' The character code of a house code that no device uses yet, from "Q" on, or -1.
    ''' </summary>
    Public Function GetNextFreeIOCode() As Integer
        For code As Integer = Asc("Q") To Asc("z")
            Dim hc As String = Chr(code)
            If Char.IsLetter(hc) AndAlso Not core.Config.Devices.Any(Function(d) d.hc = hc) Then Return code
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Runs the events whose trigger is trig; False when no event has it.
    ''' </summary>
    Public Function CheckTrigger(ByVal trig As String) As Boolean
        Dim names() As String = PreCheckTrigger(trig)

        For Each name As String In names
            core.hs.WriteLog("Event", "Event Trigger " & name & " (" & trig & ")")
        Next
        Return names.Length > 0
    End Function

    ''' <summary>
    ''' Asked before CheckTrigger: the names of the events whose trigger is trig.
    ''' </summary>
    Public Function PreCheckTrigger(ByVal trig As String) As String()
        Return core.Config.Events.Where(Function(e) e.trigger <> "" AndAlso e.trigger = trig).Select(Function(e) e.name).ToArray
    End Function

    ''' <summary>
    ''' A plug-in's generic change event: its name and data are logged.
    ''' </summary>
    Public Sub RaiseGenericEventCB(ByVal name As String, ByVal data As Object, ByVal source As Object)
        Dim text As String = ""

        If data IsNot Nothing Then text = String.Join(", ", CType(data, Object()).Select(Function(d) CStr(d)))
        core.hs.WriteLog("Generic Event", name & ": " & text)
    End Sub

    ''' <summary>
    ''' An X10 command seen on the power line. devices lists the addresses ("A1+A3"); command is the
    ''' X10 function (2 on, 3 off, 4 dim, 5 bright, 0 all units off, 1 all lights on).
    ''' </summary>
    Public Sub X10Event(ByVal devices As String, ByVal housecode As String, ByVal command As Integer, ByVal extra As Object, ByVal data2 As Object)
        Dim status As Integer = -1

        Select Case command
            Case 2, 3
                status = command
            Case 4, 5
                status = 4
        End Select
        For Each address As String In Split(devices, "+")
            If status >= 0 AndAlso address.Trim <> "" Then core.hs.SetDeviceStatus(address.Trim, status)
        Next
        core.hs.WriteLog("X10", "Received " & devices & " (house " & housecode & ") command " & command & " " & CStr(extra) & " " & CStr(data2))
    End Sub
End Class
