''' <summary>
''' The X10 CM11A plug-in loaded by the core, against the interface stand-in on a pseudo-terminal
''' pair.
''' </summary>
Public Class CM11ATests

    ''' <summary>
    ''' The pseudo-terminal pair on port 3 and, unless silent, the CM11A stand-in on it.
    ''' </summary>
    Private Class Interface11
        Inherits PtyDevice

        Public Sub New(Optional ByVal silent As Boolean = False)
            MyBase.New(3)
            If Not silent Then Start("CM11A.exe", "", "CM11A ready")
        End Sub

        Public ReadOnly Property Plugin() As String()
            Get
                Return New String() {"HSPI_CM11A.dll=X10,3"}.Concat(Ports).ToArray
            End Get
        End Property
    End Class

    <Fact>
    Public Sub StartSetsTheClockAndSendNowReachesTheInterface()
        Using i As New Interface11, h As New CoreHost(i.Plugin)
            Assert.True(h.Logged("Plug-in X10 CM11A/CM12U started"))
            Assert.Equal(0, h.Call("HSPI_CM11A", "InterfaceStatus"))
            CoreHost.WaitFor(Function() i.Printed("CLOCK " & Now.Hour & ":"))
            Threading.Thread.Sleep(300)

            ' After Nothing, the arguments are the house, the units and the command. Command 2 on
            ' units 1+3+10 prints one ADDRESS line per unit, then one ON line. Command 4 with 50
            ' gives DIM 50, and 10 gives PRESET DIM. Command 7 gives EXTENDED CODE with no ADDRESS
            ' line. Command -1 only addresses A4, and empty units with 0 give C ALL UNITS OFF.
            Assert.Equal(0S, h.Call("HSPI_CM11A", "ExecWait", Nothing, "A", "1+3+10", 2, 0, 0, 0))
            h.Call("HSPI_CM11A", "ExecWait", Nothing, "A", "1", 4, 50, 0, 0)
            h.Call("HSPI_CM11A", "ExecWait", Nothing, "B", "2", 10, 20, 0, 0)
            h.Call("HSPI_CM11A", "ExecWait", Nothing, "C", "5", 7, 0, 49, 3)
            h.Call("HSPI_CM11A", "ExecWait", Nothing, "A", "4", -1, 0, 0, 0)
            h.Call("HSPI_CM11A", "ExecWait", Nothing, "C", "", 0, 0, 0, 0)
            CoreHost.WaitFor(Function() i.Printed("C ALL UNITS OFF"))
            ' Skip(2) leaves out the first two printed lines, so the comparison starts at the
            ' ADDRESS lines of the first command.
            Assert.Equal({"ADDRESS A1", "ADDRESS A3", "ADDRESS A10", "A1+A3+A10 ON", "ADDRESS A1", "A1 DIM 50", "ADDRESS B2", "B2 PRESET DIM 2 20", "C5 EXTENDED CODE 49 3", "ADDRESS A4", "C ALL UNITS OFF"}, i.Lines.Skip(2).ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub QueuedCommandsGoInOrderAndCommand16ClearsTheMemory()
        Using i As New Interface11, h As New CoreHost(i.Plugin)
            CoreHost.WaitFor(Function() i.Printed("CLOCK"))
            Threading.Thread.Sleep(300)
            h.Call("HSPI_CM11A", "Exec", Nothing, "D", "1", 3, 0, 0, 0)
            h.Call("HSPI_CM11A", "Exec", Nothing, "D", "2", 2, 0, 0, 0)
            ' The assertions below check that the queued commands reached the interface in the
            ' order given, with the memory clear (command 16) last.
            h.Call("HSPI_CM11A", "Exec", Nothing, "D", "", 16, 0, 0, 0)
            CoreHost.WaitFor(Function() i.Count("EEPROM") = 65)
            Assert.True(i.Lines.IndexOf("D1 OFF") < i.Lines.IndexOf("D2 ON"))
            Assert.True(i.Lines.IndexOf("D2 ON") < i.Lines.FindIndex(Function(l) l.StartsWith("EEPROM 000")))

            ' The bytes run 0 to 250 and then restart. The dump line at 3F0 (1008) starts with
            ' 1008 mod 251 = 4 and ends with 1023 mod 251 = 19, hex 13. The 64 further EEPROM
            ' lines (129 - 65) are the 1024 bytes at 16 per line.
            h.Call("HSPI_CM11A", "DownloadMacroData", Enumerable.Range(0, 1024).Select(Function(n) CByte(n Mod 251)).ToArray, False)
            CoreHost.WaitFor(Function() i.Count("EEPROM") = 129)
            Assert.True(i.Printed("EEPROM 3F0 04 05 06 07 08 09 0A 0B 0C 0D 0E 0F 10 11 12 13"))
        End Using
    End Sub

    <Fact>
    Public Sub PowerLineEventsReachX10EventAndClockRequestsAreAnswered()
        Using i As New Interface11, h As New CoreHost(i.Plugin, "A1", "A3", "B5")
            i.Type("A1+A3 ON")
            CoreHost.WaitFor(Function() h.Logged("Received A1+A3 (house A) command 2"))
            ' ON is command 2, so A3, addressed with A1, takes status 2, and DIM 40 below gives B5
            ' status 4.
            Assert.Equal(2, h.Device("A3").status)
            i.Type("B5 DIM 40")
            CoreHost.WaitFor(Function() h.Logged("Received B5 (house B) command 4  40"))
            Assert.Equal(4, h.Device("B5").status)

            i.Type("clock")
            ' One CLOCK line is printed at start, so a count of 2 means the typed clock request
            ' was answered, and 3 means SetInterface set the clock again.
            CoreHost.WaitFor(Function() i.Count("CLOCK") = 2)
            h.Call("HSPI_CM11A", "SetInterface", Date.MinValue, False, False, False)
            CoreHost.WaitFor(Function() i.Count("CLOCK") = 3)
        End Using
    End Sub

    <Fact>
    Public Sub AnInterfaceThatNeverAnswersOrAPortThatCannotOpenFailsTheStart()
        Using i As New Interface11(True), h As New CoreHost(i.Plugin)
            Assert.True(h.Logged("Plug-in X10 CM11A/CM12U failed to start: Unable to communicate with CM11A, no response to status request"))
            Assert.Equal(2, h.Call("HSPI_CM11A", "InterfaceStatus"))
        End Using
        ' The [Ports] section maps COM9 to a path that does not exist, so the port cannot be
        ' opened.
        Using h As New CoreHost(New String() {"HSPI_CM11A.dll=X10,9", "[Ports]", "COM9=/nonexistent/COM9"})
            Assert.True(h.Logged("Plug-in X10 CM11A/CM12U failed to start: Unable to open port /nonexistent/COM9"))
        End Using
    End Sub
End Class
