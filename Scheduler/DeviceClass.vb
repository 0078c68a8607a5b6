''' <summary>
''' A device of the core's device store, addressed by house code and unit ("A1").
''' </summary>
<Serializable()> Public Class DeviceClass
    Public ref As Integer
    Public hc As String = ""
    Public dc As String = ""
    Public name As String = ""
    Public location As String = ""
    ''' <summary>
    ''' 2 on, 3 off, 4 dimmed, 17 unknown.
    ''' </summary>
    Public status As Integer = 17
    Public value As Integer
    Public last_change As Date
End Class

''' <summary>
''' An event of the core's event store.
''' </summary>
<Serializable()> Public Class EventClass
    Public ref As Integer
    Public name As String = ""
    Public group As String = ""
End Class

''' <summary>
''' What the configuration file holds: the devices and events, saved as XML.
''' </summary>
Public Class ConfigData
    Public Devices As New List(Of DeviceClass)
    Public Events As New List(Of EventClass)

    Public Shared Function Load(ByVal FileName As String) As ConfigData
        Using f As IO.Stream = IO.File.OpenRead(FileName)
            Return CType(New Xml.Serialization.XmlSerializer(GetType(ConfigData)).Deserialize(f), ConfigData)
        End Using
    End Function

    Public Sub Save(ByVal FileName As String)
        Using f As IO.Stream = IO.File.Create(FileName)
            Dim x As New Xml.Serialization.XmlSerializer(GetType(ConfigData))
            x.Serialize(f, Me)
        End Using
    End Sub
End Class
