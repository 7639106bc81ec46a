' Reads the device's tightening limits through an exchange that succeeds by failing. The command
' goes out with four zero data bytes. The limits are taken from the error data of an
' RcpCommandFailedException with code 0x80 and reported once through progress as (lower, upper).
Imports ZenroRo

Namespace RCP

    Friend NotInheritable Class OldTighteningRangeOperation
        Inherits RcpOperation(Of Tuple(Of UInt32, UInt32))

        Public Sub New(context As RcpDeviceContext)
            MyBase.New(context)
        End Sub

        Protected Overrides Function Execute(methods As Reactive.Communication.IProtocolOperationMethods,
                                             cancellationToken As Threading.CancellationToken,
                                             progress As Action(Of Tuple(Of UInteger, UInteger))) As Threading.Tasks.Task

            Return methods.SendCommand(Context.BuildCommand(RcpCommand.R_HeuristicTighteningRange, New Byte(3) {}), cancellationToken) _
                  .ContinueWith(Sub(sendTask As Threading.Tasks.Task)
                                    'the device answers with error code 0x80, which carries the limits
                                    If sendTask.IsCanceled Then Throw New OperationCanceledException(cancellationToken)
                                    ' A normal reply carries no limits, so it counts as failure.
                                    If sendTask.Exception Is Nothing Then Throw New InvalidOperationException("The device did not return the tightening range in an error response.")
                                    Dim failure = TryCast(sendTask.Exception.Flatten().InnerException, RcpCommandFailedException)
                                    ' Any other failure is rethrown as the whole
                                    ' AggregateException, which faults the returned task.
                                    If failure Is Nothing OrElse failure.Code <> &H80 Then Throw sendTask.Exception

                                    Dim data = failure.ErrorData
                                    ' Error data bytes 0-3 and 4-7 hold lower and upper in the
                                    ' machine's byte order.
                                    Dim lower = BitConverter.ToUInt32(data, 0)
                                    Dim upper = BitConverter.ToUInt32(data, 4)

                                    progress(Tuple.Create(lower, upper))
                                End Sub)
        End Function

    End Class
End Namespace
