Imports System.Net
Imports System.Net.Sockets
Imports System.Reactive.Linq
Imports System.Threading
Imports WELVANEX.Configurator.Model

Namespace RCP
    ''' <summary>
    ''' Finds devices: sends one RCP Connect request as a UDP datagram to Target and reports each
    ''' valid reply, for a few seconds, as a DeviceInfo addressed by the reply's sender. It does not
    ''' run through a transceiver; disposing the subscription ends the search.
    ''' </summary>
    Friend NotInheritable Class SearchOperation

        Private Shared ReadOnly ReplyTime As TimeSpan = TimeSpan.FromSeconds(3)
        Private Shared ReadOnly Framing As New RcpPacketizer()
        Private ReadOnly _context As RcpDeviceContext

        Public Sub New(context As RcpDeviceContext)
            If context Is Nothing Then Throw New ArgumentNullException(NameOf(context))
            _context = context
        End Sub

        ''' <summary>
        ''' Where the request is sent. Default: broadcast, port 4545.
        ''' </summary>
        Public Property Target As New IPEndPoint(IPAddress.Broadcast, 4545)

        Public Function Execute() As IObservable(Of DeviceInfo)
            Return Observable.Create(Of DeviceInfo)(
                Async Function(observer As IObserver(Of DeviceInfo), cancellationToken As CancellationToken) As Task
                    Using client As New UdpClient(0), timeout = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken)
                        client.EnableBroadcast = True
                        Dim request = _context.BuildCommand(RcpCommand.Connect, 4)
                        Await client.SendAsync(request, request.Length, Target)
                        timeout.CancelAfter(ReplyTime)
                        Try
                            Do
                                Dim result = Await client.ReceiveAsync(timeout.Token)
                                Dim info = ParseReply(result.RemoteEndPoint, result.Buffer)
                                If info IsNot Nothing Then observer.OnNext(info)
                            Loop
                        Catch ex As OperationCanceledException
                        End Try
                    End Using
                End Function)
        End Function

        ''' <summary>
        ''' Nothing for anything but a well-formed, successful Connect reply.
        ''' </summary>
        Private Shared Function ParseReply(sender As IPEndPoint, reply As Byte()) As DeviceInfo
            If reply.Length < 9 OrElse Not Framing.IsPacketStart(reply(0)) OrElse Framing.PacketState(reply) <> ZenroRo.Reactive.WindowState.Complete OrElse
               reply(5) <> RcpCommand.Connect OrElse reply(7) <> 0 Then Return Nothing
            Try
                Return DeviceInfo.FromRcpResponse(sender, reply)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Device codes 0..3 follow the DeviceKind numbering; anything else is Unknown.
        ''' </summary>
        Friend Shared Function DeviceCodeToDeviceKind(code As Byte) As DeviceKind
            If code <= 3 Then Return CType(code, DeviceKind)
            Return DeviceKind.Unknown
        End Function

    End Class
End Namespace
