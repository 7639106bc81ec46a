' Writes a job to a device over RCP, optionally first writing each parameter and group its steps
' reference. Execute builds a lazy chain of nested write operations, one per distinct item number,
' with parameters before groups. Once that chain completes, it packs the job header and steps into
' a byte buffer and sends it as a WriteJob command.
Imports System.Threading
Imports ZenroRo.Collections
Imports ZenroRo.Extensions
Imports ZenroRo.Reactive.Communication
Imports WELVANEX.Configurator.Model
Imports System.Reactive
Imports System.Reactive.Linq

Namespace RCP
Friend NotInheritable Class WriteJobOperation
    Inherits RcpWriteOperation

    Private ReadOnly _job As Job
    Private ReadOnly _includeSubItems As Boolean

    Public Sub New(context As RcpDeviceContext, job As Job, includeSubItems As Boolean)
        MyBase.New(context)

        If job Is Nothing Then
            Throw New ArgumentNullException(NameOf(job))
        End If

        _job = job
        _includeSubItems = includeSubItems
    End Sub

    Protected Overrides Function Execute(methods As IProtocolOperationMethods, cancellationToken As CancellationToken,
                                          progress As Action(Of Unit)) As Task
        Dim sendParams As IObservable(Of Unit) = Observable.Empty(Of Unit)()

        ' Without sub-items, sendParams stays empty, so the job command goes out straight away.
        If _includeSubItems Then
            ' Steps sharing an item number produce a single write, because Distinct compares items
            ' by Number.
            Dim parameterWrites = _job.Steps.Where(Function(js) Not js.IsGroup).Select(Function(js) DirectCast(js.Item, Parameter)) _
                .Distinct(New NumberEqualityComparer()) _
                .Select(Function(p) methods.ExecuteNestedOperation(New WriteParameterOperation(Context, p)))
            Dim groupWrites = _job.Steps.Where(Function(js) js.IsGroup).Select(Function(js) DirectCast(js.Item, [Group])) _
                .Distinct(New NumberEqualityComparer()) _
                .Select(Function(g) methods.ExecuteNestedOperation(New WriteGroupOperation(Context, g)))
            ' The outer Concat subscribes to each nested write only after the previous one
            ' completes, so the writes run one at a time.
            sendParams = parameterWrites.Concat(groupWrites).Concat()
        End If

        ' A three-byte header is followed by three bytes per step; for example, 4 steps give 3 +
        ' 12 = 15 bytes before the name.
        Dim stepBytes = 3 * _job.NumberOfSteps
        Dim buffer = CreateBufferWithFinalString(3 + stepBytes, _job.Name, 25)
        ' CByte throws an OverflowException outside 0 to 255, so job numbers, step counts and item
        ' numbers must each fit in one byte.
        buffer(0) = CByte(_job.Number)
        buffer(1) = WriteItemOptions(Not _job.LockOnDone, _job.BatchOnParameter, False, _job.Noks, _job.HasSubItemChanges)
        buffer(2) = CByte(_job.NumberOfSteps)

        Dim i = 3

        For n = 0 To _job.NumberOfSteps - 1
            buffer(i) = CByte(NamedModelBase.NumberIfNotNull(_job.Steps(n).Item))
            buffer(i + 1) = _job.Steps(n).Batch
            ' Marks the step as a group with 1 or as a parameter with 0.
            buffer(i + 2) = CByte(If(_job.Steps(n).IsGroup, 1, 0))
            i += 3
        Next n

        ' Progress from the nested writes is ignored, and the job command is sent only after all
        ' of them finish.
        Return sendParams.ToTaskWithProgress(cancellationToken, Sub(ignore) Return).
            Then(Function() methods.SendCommand(Context.BuildCommand(RcpCommand.WriteJob, buffer), cancellationToken))
    End Function

    ''' <summary>
    '''   Compares items based on the value of their <see cref="Number" /> property.
    ''' </summary>
    Private Class NumberEqualityComparer
        Implements IEqualityComparer(Of NamedModelBase)

        Public Function Equals(x As NamedModelBase, y As NamedModelBase) As Boolean Implements IEqualityComparer(Of NamedModelBase).Equals
            If x Is Nothing Then
                Return y Is Nothing
            End If

            If y Is Nothing Then
                Return False
            End If

            Return x.Number = y.Number
        End Function

        Public Function GetHashCode(obj As NamedModelBase) As Integer Implements IEqualityComparer(Of NamedModelBase).GetHashCode
            If obj Is Nothing Then
                Return 0
            End If

            ' Returning Number keeps hashes consistent with Equals.
            Return obj.Number
        End Function
    End Class
End Class
End Namespace
