' Connects to a device by sending the Connect command through the shared device context. The reply
' is combined with the stored endpoint into a DeviceInfo, and that single result is handed to
' progress.
Imports System.Net
Imports System.Threading
Imports ZenroRo.Reactive.Communication
Imports ZenroRo.Extensions.TaskExtensions
Namespace RCP
    Friend NotInheritable Class ConnectOperation : Inherits RcpOperation(Of DeviceInfo)
        Public Sub New(context As RcpDeviceContext, address As IPEndPoint)
            MyBase.New(context)

            _address = address
        End Sub

        Protected Overrides Function Execute(
                methods As IProtocolOperationMethods,
                cancellationToken As CancellationToken,
                progress As Action(Of DeviceInfo)
        ) As Task
            Return Context.SendRevisedCommand(methods, cancellationToken, RcpCommand.Connect, 4) _
                .Then(Function(response As Byte())
                          Return DeviceInfo.FromRcpResponse(_address, response).Return()
                      End Function) _
                .Do(progress)
        End Function


        ''' <summary>
        ''' Endpoint given at construction; it is used only to label the DeviceInfo built from the
        ''' reply.
        ''' </summary>
        Private ReadOnly _address As IPEndPoint
    End Class
End Namespace
