' Stand-in for the X10 ActiveHome driver (COM class "X10.ActiveHome"), a device driver these
' machines lack. It sends nothing: each power-line command it is asked to send is written to the
' console, and Receive raises a power-line command as the CM15A would report it.
Imports System.Runtime.InteropServices

Namespace ActiveHomeScriptLib

    <ProgId("X10.ActiveHome")> Public Class ActiveHome
        Private Shared ReadOnly Live As New List(Of ActiveHome)

        ''' <summary>
        ''' A command received from the power line: action "recvplc", address, function, level.
        ''' </summary>
        Public Event RecvAction(ByVal bszAction As Object, ByVal bszParm1 As Object, ByVal bszParm2 As Object, ByVal bszParm3 As Object, ByVal bszParm4 As Object, ByVal bszParm5 As Object, ByVal bszReserved As Object)

        Public Sub New()
            SyncLock Live
                Live.Add(Me)
            End SyncLock
        End Sub

        ''' <summary>
        ''' action "sendplc" with p1 "A1 on" sends that command to the power line.
        ''' </summary>
        Public Function SendAction(ByVal action As Object, Optional ByVal p1 As Object = Nothing, Optional ByVal p2 As Object = Nothing, Optional ByVal p3 As Object = Nothing) As Object
            Console.WriteLine("ActiveHome " & CStr(action) & ": " & CStr(p1))
            Return 0
        End Function

        ''' <summary>
        ''' Raises line ("A1 dim 20") as received from the power line on every driver created.
        ''' </summary>
        Public Shared Sub Receive(ByVal line As String)
            Dim w() As String = Split(line.Trim & "  ", " ")
            For Each ah As ActiveHome In Live.ToArray
                ah.Raise(w)
            Next
        End Sub

        Private Sub Raise(ByVal w() As String)
            RaiseEvent RecvAction("recvplc", w(0), w(1), w(2), "", "", "")
        End Sub
    End Class

End Namespace
