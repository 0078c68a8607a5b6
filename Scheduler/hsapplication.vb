''' <summary>
''' The application object ("hs") that plug-ins and web pages call. The core creates one in Init.
''' </summary>
Public Class hsapplication
    Inherits MarshalByRefObject

    Private core As SC_main

    Friend Sub New(ByVal sc As SC_main)
        core = sc
    End Sub

    ''' <summary>
    ''' Adds a line to the program's log, shown by the console as date, type and message.
    ''' </summary>
    Public Sub WriteLog(ByVal mtype As String, ByVal message As String)
        core.Log(Now.ToString & "~!~" & mtype & "~!~" & message)
    End Sub

    ''' <summary>
    ''' The program's folder, the one that holds config\ and html\.
    ''' </summary>
    Public Function GetAppPath() As String
        Return core.AppPath
    End Function

    ''' <summary>
    ''' Reads config\settings.ini, or config\FileName; "" counts as missing and gives default_val.
    ''' </summary>
    Public Function GetINISetting(ByVal section As String, ByVal key As String, ByVal default_val As String, Optional ByVal FileName As String = "") As String
        Dim value As String = IniFile(FileName).GetFile(section, key)

        If value = "" Then Return default_val
        Return value
    End Function

    ''' <summary>
    ''' The device at address ("A1"), or Nothing.
    ''' </summary>
    Private Function Device(ByVal address As String) As DeviceClass
        Return core.Config.Devices.FirstOrDefault(Function(d) String.Compare(d.hc & d.dc, address.Trim, True) = 0)
    End Function

    Public Sub SetDeviceStatus(ByVal address As String, ByVal status As Integer)
        Dim dv As DeviceClass = Device(address)

        If dv Is Nothing Then Exit Sub
        dv.status = status
        dv.last_change = Now
    End Sub

    Public Function DeviceValue(ByVal address As String) As Integer
        Dim dv As DeviceClass = Device(address)

        If dv Is Nothing Then Return 0
        Return dv.value
    End Function

    Public Sub SetDeviceValue(ByVal address As String, ByVal value As Integer)
        Dim dv As DeviceClass = Device(address)

        If dv Is Nothing Then Exit Sub
        dv.value = value
        dv.last_change = Now
    End Sub

    Friend Function IniFile(ByVal FileName As String) As CiniFile
        Dim ini As New CiniFile

        If FileName = "" Then FileName = "settings.ini"
        ini.INIFile = core.AppPath & "\config\" & FileName
        Return ini
    End Function
End Class
