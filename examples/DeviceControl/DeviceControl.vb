Imports System.Threading
Imports System.Windows.Forms
Imports Scheduler

''' <summary>
''' Starts the core in the program's folder with the plug-ins that config\settings.ini lists, prints
''' the core's log, and reads lines:
'''   PLUGIN MEMBER ARG...   calls MEMBER of the plug-in loaded from PLUGIN.dll and prints its answer
'''                          (an argument in double quotes may hold spaces; nothing passes Nothing;
'''                          0x and hex digits pass those bytes, as a Byte(); # and digits pass an
'''                          Integer); an answer that is an array prints its items (an object's
'''                          fields on its line), one that is an object is kept for api; an error
'''                          prints the message of the exception the member threw
'''   api MEMBER ARG...      calls MEMBER of the object last answered (a player's music API)
'''   plc A1 on              the CM15A driver receives "A1 on" from the power line
'''   rename A1 "NAME" "LOCATION"   the device UI renames a device: the core raises the change
'''   announce start|end     the speech engine starts or ends an announcement: the core raises it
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

        Dim api As Object = Nothing
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing AndAlso line.Trim.ToLower <> "quit"
            Dim w() As String = Text.RegularExpressions.Regex.Matches(line, """([^""]*)""|\S+").Cast(Of Text.RegularExpressions.Match).Select(Function(m) If(m.Groups(1).Success, m.Groups(1).Value, m.Value)).ToArray
            Try
                If w.Length > 1 AndAlso w(0).ToLower = "plc" Then
                    core.RunOnUI(Function()
                                     ActiveHomeScriptLib.ActiveHome.Receive(String.Join(" ", w, 1, w.Length - 1))
                                     Return Nothing
                                 End Function)
                ElseIf w.Length = 4 AndAlso w(0).ToLower = "rename" Then
                    Dim dv As DeviceClass = core.hs.GetDeviceByRef(core.hs.GetDeviceRef(w(1)))
                    dv.name = w(2)
                    dv.location = w(3)
                    core.RaiseHSEvent(32, 0, 0, dv.ref)
                ElseIf w.Length = 2 AndAlso w(0).ToLower = "announce" Then
                    core.RaiseHSEvent(8, w(1).ToLower = "start")
                ElseIf w.Length > 1 Then
                    Dim args() As Object = w.Skip(2).Select(Function(a) If(a.ToLower = "nothing", Nothing, If(a.StartsWith("0x"), CObj(Enumerable.Range(1, a.Length \ 2 - 1).Select(Function(i) Convert.ToByte(a.Substring(2 * i, 2), 16)).ToArray), If(a.StartsWith("#"), CObj(CInt(a.Substring(1))), a)))).ToArray
                    Dim answer As Object
                    If w(0).ToLower = "api" Then
                        answer = CallByName(api, w(1), CallType.Method, args)
                    Else
                        answer = core.CallPlugin(w(0), w(1), args)
                    End If
                    If TypeOf answer Is Array Then
                        For Each item As Object In CType(answer, Array)
                            Console.WriteLine("= " & If(Convert.GetTypeCode(item) = TypeCode.Object, String.Join(" | ", item.GetType.GetFields.Select(Function(f) f.GetValue(item))), CStr(item)))
                        Next
                    ElseIf answer IsNot Nothing AndAlso Convert.GetTypeCode(answer) = TypeCode.Object Then
                        api = answer
                        Console.WriteLine("= " & TypeName(answer) & " (kept for api)")
                    Else
                        Console.WriteLine("= " & CStr(answer))
                    End If
                End If
            Catch ex As Exception
                Do While TypeOf ex Is Reflection.TargetInvocationException AndAlso ex.InnerException IsNot Nothing
                    ex = ex.InnerException
                Loop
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
