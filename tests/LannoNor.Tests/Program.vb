Imports LannoNor

''' <summary>
''' Started by a test as a process of its own: opens the console window like the program's Main
''' and, once the core has started, chooses File > Exit, which ends this process; with "connect",
''' it connects to the service instead, says whether it could, and stays until it is killed.
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        Dim f As New HS_main1
        AddHandler f.Shown, Sub()
                                Dim t As New Timer With {.Interval = 500, .Enabled = True}
                                AddHandler t.Tick, Sub()
                                                       If f.MenuFile.Enabled Then
                                                           t.Enabled = False
                                                           If args.Contains("connect") Then Console.WriteLine(f.ConnectToService()) Else f.SubMenuExit.PerformClick()
                                                       End If
                                                   End Sub
                            End Sub
        Application.Run(f)
    End Sub
End Module
