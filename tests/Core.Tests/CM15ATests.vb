Imports ActiveHomeScriptLib

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The X10 CM15A plug-in loaded by the core, against the ActiveHome driver stand-in.
''' </summary>
Public Class CM15ATests
    Private Shared ReadOnly Plugin() As String = {"HSPI_CM15AUSB.dll=X10,1"}

    <Fact>
    Public Sub StartLoadsThePluginAndCreatesTheDriver()
        Using h As New CoreHost(Plugin)
            Assert.True(h.Logged("CM15A~!~Initialization Successful."))
            Assert.True(h.Logged("Plug-in X10 CM15AUSB started"))
            Assert.Equal(0S, h.Call("HSPI_CM15AUSB", "InterfaceStatus"))
        End Using
    End Sub

    <Fact>
    Public Sub AMissingPluginIsLoggedAsAStartFailure()
        Using h As New CoreHost(New String() {"HSPI_NONE.dll=X10,1"})
            Assert.True(h.Logged("Error~!~Plug-in HSPI_NONE.dll failed to start"))
            Assert.False(h.Core.Plugins.ContainsKey("HSPI_NONE"))
        End Using
    End Sub

    <Fact>
    Public Sub SendWritesEachCommandToThePowerLine()
        Using h As New CoreHost(Plugin)
            ' Commands map to ActiveHome words: 2 on, 3 off, 4 dim, 5 bright, 7 extcode. The dim
            ' of 150 comes out as 100. The extended code prints 49 in hex (31) before 3. Command 9
            ' writes nothing, since the expected text ends after extcode.
            h.Call("HSPI_CM15AUSB", "ExecWait", Nothing, "A", "1", 2, 0, 0, 0)
            h.Call("HSPI_CM15AUSB", "ExecWait", Nothing, "A", "1", 3, 0, 0, 0)
            ' The lowercase method name and Short arguments are accepted here as well.
            h.Call("HSPI_CM15AUSB", "exec", Nothing, "A", "1", 4S, 150S, 0S, 0S)
            h.Call("HSPI_CM15AUSB", "ExecWait", Nothing, "A", "1", 5, 20, 0, 0)
            h.Call("HSPI_CM15AUSB", "ExecWait", Nothing, "B", "7", 7, 0, 3, 49)
            h.Call("HSPI_CM15AUSB", "ExecWait", Nothing, "A", "1", 9, 0, 0, 0)
            ' CR is dropped and each LF becomes |, so every command must end its own line.
            Assert.Equal("ActiveHome sendplc: A1 on|ActiveHome sendplc: A1 off|ActiveHome sendplc: A1 dim 100|ActiveHome sendplc: A1 bright 20|ActiveHome sendplc: B7 extcode 31 3|",
                         h.Written.Replace(vbCr, "").Replace(vbLf, "|"))
        End Using
    End Sub

    Private Shared Sub Receive(ByVal h As CoreHost, ByVal line As String)
        h.Core.RunOnUI(Function()
                           ActiveHome.Receive(line)
                           Return Nothing
                       End Function)
    End Sub

    <Fact>
    Public Sub ReceivedCommandsSetTheDeviceAndReachX10Event()
        Using h As New CoreHost(Plugin, "A1", "A3")
            Receive(h, "A1 on")
            Assert.Equal(2, h.Device("A1").status)
            Assert.True(h.Logged("Received A1 (house A) command 2"))

            ' Dim and bright move value by the amount given: 50 dim 20 gives 30, and 30 bright 10
            ' gives 40, with status 4 after the dim.
            h.Device("A3").value = 50
            Receive(h, "A3 dim 20")
            Assert.Equal(30, h.Device("A3").value)
            Assert.Equal(4, h.Device("A3").status)
            Receive(h, "A3 bright 10")
            Assert.Equal(40, h.Device("A3").value)
            Assert.True(h.Logged("Received A3 (house A) command 5"))

            Receive(h, "A1 off")
            Assert.Equal(3, h.Device("A1").status)
            ' allunitsoff sets status 0 and alllightson sets status 1, while on and off give 2 and
            ' 3.
            Receive(h, "A1 allunitsoff")
            Assert.Equal(0, h.Device("A1").status)
            Assert.True(h.Logged("Received A1 (house A) command 0"))
            Receive(h, "A1 alllightson")
            Assert.Equal(1, h.Device("A1").status)
        End Using
    End Sub

    <Fact>
    Public Sub DimBelowZeroAndBrightAboveHundredClampWithoutAnEvent()
        Using h As New CoreHost(Plugin, "A3")
            h.Device("A3").value = 10
            ' Results out of range are clamped: 10 - 30 gives 0 and 90 + 30 gives 100, and neither
            ' change is logged as a received command.
            Receive(h, "A3 dim 30")
            Assert.Equal(0, h.Device("A3").value)
            h.Device("A3").value = 90
            Receive(h, "A3 bright 30")
            Assert.Equal(100, h.Device("A3").value)
            Assert.False(h.Logged("Received A3"))
        End Using
    End Sub
End Class
