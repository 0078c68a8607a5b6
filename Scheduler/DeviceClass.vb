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
    ''' <summary>
    ''' The plug-in (interface) that owns the device, and what it keeps about it.
    ''' </summary>
    Public [interface] As String = ""
    Public dev_type_string As String = ""
    Public misc As Integer
    Public iotype As Integer
    Public iomisc As String = ""
    Public can_dim As Boolean
    Public status_support As Boolean
    ''' <summary>
    ''' The text shown for the device, its control buttons, and its value list ("label" Chr(2)
    ''' value, joined by Chr(1)).
    ''' </summary>
    Public dev_string As String = ""
    Public buttons As New List(Of String)
    Public values As String = ""
End Class

''' <summary>
''' Walks the device store: GetNext until Finished.
''' </summary>
Public Class DeviceEnumerator
    Private ReadOnly list As List(Of DeviceClass)
    Private i As Integer

    Friend Sub New(ByVal devices As List(Of DeviceClass))
        list = devices.ToList
    End Sub

    Public ReadOnly Property Finished() As Boolean
        Get
            Return i >= list.Count
        End Get
    End Property

    Public Function GetNext() As DeviceClass
        i += 1
        Return list(i - 1)
    End Function
End Class

''' <summary>
''' An event of the core's event store.
''' </summary>
<Serializable()> Public Class EventClass
    Public evref As Integer
    Public name As String = ""
    Public group As String = ""
    ''' <summary>
    ''' What fires the event: a plug-in trigger string, or the voice command vcmd.
    ''' </summary>
    Public trigger As String = ""
    Public vcmd As String = ""
    Public misc As Integer
    Public misc2 As Integer
    Public ev_abs_time As Integer
    ''' <summary>
    ''' Actions as "type,device,command".
    ''' </summary>
    Public actions As New List(Of String)
End Class

''' <summary>
''' What the configuration file holds: the devices and events, saved as XML.
''' </summary>
Public Class ConfigData
    Public Devices As New List(Of DeviceClass)
    Public Events As New List(Of EventClass)

    ''' <summary>
    ''' Device values and strings hold the plug-ins' Chr(1)/Chr(2) separators, which XML 1.0
    ''' allows only as written character references: the reader takes them as they were saved.
    ''' </summary>
    Public Shared Function Load(ByVal FileName As String) As ConfigData
        Using f As Xml.XmlReader = Xml.XmlReader.Create(FileName, New Xml.XmlReaderSettings With {.CheckCharacters = False})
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
