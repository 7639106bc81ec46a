Imports System.Reactive
Imports System.Threading
Imports ZenroRo.Reactive.Communication

Namespace RCP
    ''' <summary>
    ''' Writes one group. The payload is the R_Group reply: number, options, 16 × (parameter
    ''' number or 0, batch), then the name.
    ''' </summary>
    Friend NotInheritable Class WriteGroupOperation
        Inherits RcpWriteOperation

        Private ReadOnly _group As Model.Group

        Public Sub New(context As RcpDeviceContext, group As Model.Group)
            MyBase.New(context)
            If group Is Nothing Then Throw New ArgumentNullException(NameOf(group))
            _group = group
        End Sub

        Protected Overrides Function Execute(methods As IProtocolOperationMethods, cancellationToken As CancellationToken, progress As Action(Of Unit)) As Task
            ' The fixed part is 34 bytes: number, options and 16 two-byte pairs (2 + 32). The name
            ' follows it, with 25 given as the last argument.
            Dim buffer = CreateBufferWithFinalString(34, _group.Name, 25)
            ' CByte throws an OverflowException for a number outside 0..255.
            buffer(0) = CByte(_group.Number)
            ' LockOnDone is stored inverted, so a group that locks on done writes False in this
            ' position.
            buffer(1) = WriteItemOptions(Not _group.LockOnDone, _group.BatchOnParameter, _group.Free, _group.Noks, _group.HasSubItemChanges)
            ' Pair i uses bytes 2+2i and 3+2i, so the 16 pairs the layout has room for end at byte
            ' 33.
            For i = 0 To _group.Parameters.Count - 1
                buffer(2 + i * 2) = CByte(Model.NamedModelBase.NumberIfNotNull(_group.Parameters(i).Parameter))
                buffer(3 + i * 2) = _group.Parameters(i).Batch
            Next
            Return methods.SendCommand(Context.BuildCommand(RcpCommand.WriteGroup, buffer), cancellationToken)
        End Function
    End Class
End Namespace
