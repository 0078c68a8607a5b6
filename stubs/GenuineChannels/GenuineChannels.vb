' Stand-in for the Belikov.GenuineChannels remoting library, which no package registry serves.
' Only the members the console uses; the channel's work is handed on to .NET remoting's TcpChannel.
Imports System.Collections
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Remoting.Messaging

Namespace Belikov.GenuineChannels

    Public Enum GenuineEventType
        GeneralConnectionEstablished
        GeneralConnectionReestablishing
    End Enum

    Public Class GenuineEventArgs
        Inherits EventArgs

        Public ReadOnly EventType As GenuineEventType
        Public ReadOnly HostInformation As Object

        Public Sub New(ByVal eventType As GenuineEventType, ByVal hostInformation As Object)
            Me.EventType = eventType
            Me.HostInformation = hostInformation
        End Sub
    End Class

    ''' <summary>
    ''' Raises one event for every connection change of every Genuine channel.
    ''' </summary>
    Public Class GenuineGlobalEventProvider
        Public Shared Event GenuineChannelsGlobalEvent(ByVal sender As Object, ByVal e As GenuineEventArgs)

        Friend Shared Sub Fire(ByVal sender As Object, ByVal e As GenuineEventArgs)
            RaiseEvent GenuineChannelsGlobalEvent(sender, e)
        End Sub
    End Class

End Namespace

Namespace Belikov.GenuineChannels.GenuineTcp

    ''' <summary>
    ''' A TcpChannel that also answers "gtcp://" URLs, reaching them as "tcp://".
    ''' </summary>
    Public Class GenuineTcpChannel
        Inherits TcpChannel
        Implements IChannelSender

        Public Sub New(ByVal properties As IDictionary, ByVal clientSinkProvider As IClientChannelSinkProvider, ByVal serverSinkProvider As IServerChannelSinkProvider)
            MyBase.New(properties, clientSinkProvider, serverSinkProvider)
        End Sub

        Public Overloads Function CreateMessageSink(ByVal url As String, ByVal remoteChannelData As Object, ByRef objectURI As String) As IMessageSink Implements IChannelSender.CreateMessageSink
            If url IsNot Nothing AndAlso url.StartsWith("gtcp://", StringComparison.OrdinalIgnoreCase) Then
                url = "tcp://" & url.Substring(7)
            End If
            Dim sink As IMessageSink = MyBase.CreateMessageSink(url, remoteChannelData, objectURI)
            If sink IsNot Nothing Then
                GenuineGlobalEventProvider.Fire(Me, New GenuineEventArgs(GenuineEventType.GeneralConnectionEstablished, url))
            End If
            Return sink
        End Function
    End Class

End Namespace
