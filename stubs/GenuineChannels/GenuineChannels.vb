' Stand-in for the Belikov.GenuineChannels remoting library, which no package registry serves.
' Only the members the console, the service and the core use; the channel's work is handed on to
' .NET remoting's TcpChannel.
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

    ''' <summary>
    ''' The address of a channel that calls carry in their call context, so that the side they reach
    ''' can call back.
    ''' </summary>
    <Serializable()> Friend Class CallerUri
        Implements ILogicalThreadAffinative

        Friend Const Slot As String = "GenuineChannels.CallerUri"
        Public Uri As String
    End Class

    Public Class GenuineUtility
        ''' <summary>
        ''' The address of the channel that made the call being served ("gtcp://host:port").
        ''' </summary>
        Public Shared ReadOnly Property CurrentRemoteUri() As String
            Get
                Return CType(CallContext.GetData(CallerUri.Slot), CallerUri).Uri
            End Get
        End Property
    End Class

End Namespace

Namespace Belikov.GenuineChannels.GenuineTcp

    ''' <summary>
    ''' A TcpChannel that also answers "gtcp://" URLs, reaching them as "tcp://". It listens on the
    ''' properties' "port", or on a free port, where the side it calls calls it back: its address
    ''' goes with each call it sends (GenuineUtility.CurrentRemoteUri), and not back with the answer.
    ''' </summary>
    Public Class GenuineTcpChannel
        Inherits TcpChannel
        Implements IChannelSender

        Public Sub New(ByVal properties As IDictionary, ByVal clientSinkProvider As IClientChannelSinkProvider, ByVal serverSinkProvider As IServerChannelSinkProvider)
            MyBase.New(Listening(properties), clientSinkProvider, serverSinkProvider)
        End Sub

        Private Shared Function Listening(ByVal properties As IDictionary) As IDictionary
            Dim copy As New Hashtable(properties)

            If Not copy.Contains("port") Then copy("port") = 0
            Return copy
        End Function

        Public Overloads Function CreateMessageSink(ByVal url As String, ByVal remoteChannelData As Object, ByRef objectURI As String) As IMessageSink Implements IChannelSender.CreateMessageSink
            If url IsNot Nothing AndAlso url.StartsWith("gtcp://", StringComparison.OrdinalIgnoreCase) Then
                url = "tcp://" & url.Substring(7)
            End If
            Dim sink As IMessageSink = MyBase.CreateMessageSink(url, remoteChannelData, objectURI)
            If sink IsNot Nothing Then
                GenuineGlobalEventProvider.Fire(Me, New GenuineEventArgs(GenuineEventType.GeneralConnectionEstablished, url))
                sink = New TcpUriSink With {.Inner = sink, .Caller = New CallerUri With {.Uri = "g" & CType(ChannelData, ChannelDataStore).ChannelUris(0)}}
            End If
            Return sink
        End Function

        ''' <summary>
        ''' Sends each call to its object's "tcp://" URL, which the other side's TcpChannel reads, with
        ''' the caller's address in its call context.
        ''' </summary>
        Private Class TcpUriSink
            Implements IMessageSink

            Public Inner As IMessageSink
            Public Caller As CallerUri

            Private Function TcpUri(ByVal msg As IMessage) As IMessage
                Dim uri As String = CStr(msg.Properties("__Uri"))
                If uri IsNot Nothing AndAlso uri.StartsWith("gtcp://", StringComparison.OrdinalIgnoreCase) Then msg.Properties("__Uri") = uri.Substring(1)
                CType(msg, IMethodMessage).LogicalCallContext.SetData(CallerUri.Slot, Caller)
                Return msg
            End Function

            Public Function SyncProcessMessage(ByVal msg As IMessage) As IMessage Implements IMessageSink.SyncProcessMessage
                Dim answer As IMessage = Inner.SyncProcessMessage(TcpUri(msg))
                Dim returned As IMethodMessage = TryCast(answer, IMethodMessage)
                If returned IsNot Nothing AndAlso returned.LogicalCallContext IsNot Nothing Then returned.LogicalCallContext.FreeNamedDataSlot(CallerUri.Slot)
                Return answer
            End Function

            Public Function AsyncProcessMessage(ByVal msg As IMessage, ByVal replySink As IMessageSink) As IMessageCtrl Implements IMessageSink.AsyncProcessMessage
                Return Inner.AsyncProcessMessage(TcpUri(msg), replySink)
            End Function

            Public ReadOnly Property NextSink() As IMessageSink Implements IMessageSink.NextSink
                Get
                    Return Inner
                End Get
            End Property
        End Class
    End Class

End Namespace
