' Task continuations that let a chain of RCP commands carry on past a command that failed with
' RcpCommandFailedException code 1. Any other fault is rethrown and faults the returned task. On
' success, the reply's command data goes to the parser before the chain continues. A canceled
' antecedent is neither parsed nor rethrown.
Namespace RCP
    Friend Module RcpTaskExtensions


        <System.Runtime.CompilerServices.Extension>
        Public Function ParseAndNextEvenIfUnsupported(
            this As Task(Of Byte()),
            parser As Action(Of Byte()),
            sendNext As Func(Of Task(Of Byte()))
        ) As Task(Of Byte())
            ' Unwrap makes the returned task follow the task from sendNext, so the next command's
            ' outcome becomes the chain's outcome.
            Return this.ContinueWith(
                Function(antecedent)
                    If antecedent.Status = TaskStatus.RanToCompletion Then
                        parser(RcpDeviceContext.ExtractCommandData(antecedent.Result))
                    Else
                        IgnoreUnsupportedFault(antecedent)
                    End If
                    Return sendNext()
                End Function
            ).Unwrap()
        End Function

        <System.Runtime.CompilerServices.Extension>
        Public Function ParseAndCompleteEvenIfUnsupported(
            this As Task(Of Byte()),
            parser As Action(Of Byte()),
            onComplete As Action
        ) As Task
            Return this.ContinueWith(
                Sub(antecedent)
                    If antecedent.Status = TaskStatus.RanToCompletion Then
                        parser(RcpDeviceContext.ExtractCommandData(antecedent.Result))
                    Else
                        IgnoreUnsupportedFault(antecedent)
                    End If
                    onComplete()
                End Sub
            )
        End Function

        <System.Runtime.CompilerServices.Extension>
        Public Function IgnoreUnsupported(this As Task) As Task
            Return this.ContinueWith(Sub(antecedent)
                                         IgnoreUnsupportedFault(antecedent)
                                     End Sub)
        End Function

        Private Sub IgnoreUnsupportedFault(antecedent As Task)
            If antecedent.IsFaulted Then
                ' Only the first inner exception of the flattened aggregate is checked. Rethrowing
                ' the whole AggregateException inside the continuation faults the continuation's
                ' task.
                Dim cmdErr = TryCast(antecedent.Exception.Flatten().InnerException, RcpCommandFailedException)
                If cmdErr Is Nothing OrElse cmdErr.Code <> 1 Then
                    Throw antecedent.Exception
                End If
            End If
        End Sub
    End Module
End Namespace
