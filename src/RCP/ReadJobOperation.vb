' Reads one job by number and maps its reply onto a Model.Job, following the same pattern as the
' group read: code 0x81 on revision 1 of the job command is accepted and yields an empty job. A
' normal payload holds the echoed number, a flag byte, a step count, three bytes per step and the
' name. Step items are resolved to groups or parameters from the supplied IJobItemSource.
Imports ZenroRo.Reactive

Namespace RCP
    Friend NotInheritable Class ReadJobOperation
        Inherits RcpOperation(Of Model.Job)

        Private ReadOnly _number As Integer
        Private ReadOnly _items As Model.IJobItemSource

        Public Sub New(context As RcpDeviceContext, number As Integer, items As Model.IJobItemSource)
            MyBase.New(context)
            If items Is Nothing Then Throw New ArgumentNullException(NameOf(items))
            _number = number
            _items = items
        End Sub

        Protected Overrides Function ProcessRcpError(command As RcpCommand, revision As Byte, code As Byte, data() As Byte) As ErrorHandling
            Dim result As ErrorHandling

            If command = RcpCommand.R_Job AndAlso
                revision = 1 AndAlso
                code = &H81 Then
                result = ErrorHandling.Accept
            Else
                result = ErrorHandling.Throw
            End If

            Return result
        End Function

        Protected Overrides Function Execute(methods As Communication.IProtocolOperationMethods,
                                             cancellationToken As Threading.CancellationToken,
                                             progress As Action(Of Model.Job)) As Threading.Tasks.Task
            Return (methods.SendCommand(Context.BuildCommand(RcpCommand.R_Job, {CByte(_number)}), cancellationToken) _
                  .ContinueWith(
                      Sub(t As Threading.Tasks.Task(Of Byte()))
                          ' A fault is rethrown so the returned task faults; cancellation never
                          ' reaches this continuation.
                          If t.IsFaulted Then Throw t.Exception
                          If IsErrorResponse(t.Result) Then
                              progress(New Model.Job(_number))
                              Return
                          End If
                          Dim data = RcpDeviceContext.ExtractCommandData(t.Result)

                          If data(0) <> _number Then
                              Throw New RcpCommandFailedException(RcpCommand.R_Job, 1, &H80)
                          End If

                          Dim job As New Model.Job(_number)
                          job.LockOnDone = (data(1) And 1) = 0
                          job.BatchOnParameter = (data(1) And 2) <> 0
                          ' Uses the same flag bits as a group, except that bit 2 is not read.
                          job.Noks = CType((data(1) >> 3) And 3, NokHandling)
                          job.HasSubItemChanges = (data(1) And &H80) <> 0
                          Dim numSteps = data(2)
                          ' Steps beyond MaxNumberOfSteps are not read.
                          If numSteps > Model.Job.MaxNumberOfSteps Then numSteps = Model.Job.MaxNumberOfSteps
                          Dim pos = 3
                          For i = 0 To numSteps - 1
                              Dim jobStep As New Model.JobStep()
                              ' Each step is an item, a batch and flags, and item 0 is skipped.
                              ' Otherwise the item is a 1-based index into groups when flag bit 0
                              ' is set and the source has groups, or into parameters in every
                              ' other case.
                              Dim stepItem = data(pos)
                              jobStep.Batch = data(pos + 1)
                              Dim flags = data(pos + 2)
                              pos += 3
                              If stepItem <> 0 Then
                                  If (flags And 1) <> 0 AndAlso _items.HasGroups Then
                                      jobStep.Item = _items.Groups(stepItem - 1)
                                  Else
                                      jobStep.Item = _items.Parameters(stepItem - 1)
                                  End If
                                  job.Steps.Add(jobStep)
                              End If
                          Next

                          ' The name offset follows the reported step count rather than the capped
                          ' one. For example, 4 steps put it at 3 + 4 * 3 = 15, and up to 25 bytes
                          ' are read.
                          job.Name = RcpDeviceContext.ReadFinalString(data, 3 + data(2) * 3, 25)

                          progress(job)
                      End Sub,
                      Threading.Tasks.TaskContinuationOptions.NotOnCanceled))
        End Function

    End Class
End Namespace
