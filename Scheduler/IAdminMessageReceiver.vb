''' <summary>
''' What the core calls on a console that connected to it through remoting (service mode).
''' </summary>
Public Interface IAdminMessageReceiver
    Sub LogMessage(ByVal msg As String)
    Sub AddPluginMenu(ByVal pi_name As String, ByVal mName As String)
    Sub AddPluginMenuEx(ByVal pi_name As String, ByVal mName As String, ByVal disp_string As String)
    Sub ClearLog()
    Sub ConfigChanged()
    Sub ConfigFileChanged()
    Sub RemoveAllPluginMenus(ByVal pi_name As String)
End Interface
