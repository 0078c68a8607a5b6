Imports System.Threading
Imports System.Windows.Forms
Imports Scheduler

''' <summary>
''' Starts the core in the program's folder with the plug-ins that config\settings.ini lists, prints
''' the core's log, and reads lines:
'''   PLUGIN MEMBER ARG...   calls MEMBER of the plug-in loaded from PLUGIN.dll and prints its answer
'''                          (an argument in double quotes may hold spaces; nothing passes Nothing)
'''   plc A1 on              the CM15A driver receives "A1 on" from the power line
'''   quit                   shuts the core down
''' </summary>
Module DeviceControl
    Sub Main()
        Dim core As New SC_main
        Dim ready As New ManualResetEvent(False)
        Dim ui As New Thread(Sub()
                                 AddHandler core.LogEntry, Sub(entry) Console.WriteLine(entry.Replace("~!~", " | "))
                                 core.SetPath(IO.Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory))
                                 core.Init()
                                 ready.Set()
                                 Application.Run()
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ready.WaitOne()

        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing AndAlso line.Trim.ToLower <> "quit"
            Dim w() As String = Text.RegularExpressions.Regex.Matches(line, """([^""]*)""|\S+").Cast(Of Text.RegularExpressions.Match).Select(Function(m) If(m.Groups(1).Success, m.Groups(1).Value, m.Value)).ToArray
            Try
                If w.Length > 1 AndAlso w(0).ToLower = "plc" Then
                    core.RunOnUI(Function()
                                     ActiveHomeScriptLib.ActiveHome.Receive(String.Join(" ", w, 1, w.Length - 1))
                                     Return Nothing
                                 End Function)
                ElseIf w.Length > 1 Then
                    Dim args() As Object = w.Skip(2).Select(Function(a) If(a.ToLower = "nothing", Nothing, CObj(a))).ToArray
                    Console.WriteLine("= " & CStr(core.CallPlugin(w(0), w(1), args)))
                End If
            Catch ex As Exception
                Console.WriteLine("! " & ex.Message)
            End Try
            line = Console.ReadLine()
        Loop

        core.RunOnUI(Function()
                         core.ShutDown()
                         Return Nothing
                     End Function)
        ' As the console does: the process ends here, with any thread a plug-in left running.
        End
    End Sub
End Module
