' Reads one group by number and maps its reply onto a Model.Group. ProcessRcpError lets code 0x81
' on revision 1 of the group command through as a response, which Execute turns into an empty
' group with only the number set. Otherwise the payload is decoded as an echoed number, a flag
' byte, fixed parameter slots resolved against the device's parameter list, and a name at a fixed
' offset.
Imports ZenroRo.Reactive

Namespace RCP

    Friend NotInheritable Class ReadGroupOperation
        Inherits RcpOperation(Of Model.Group)

        Private ReadOnly _number As Integer
        Private ReadOnly _device As Model.Device

        Public Sub New(context As RcpDeviceContext, number As Integer, device As Model.Device)
            MyBase.New(context)
            If device Is Nothing Then Throw New ArgumentNullException(NameOf(device))
            _number = number
            _device = device
        End Sub

        ''' <summary>
        ''' Any other error code, command or revision still throws.
        ''' </summary>
        Protected Overrides Function ProcessRcpError(command As RcpCommand, revision As Byte, code As Byte, data() As Byte) As ErrorHandling
            Dim result As ErrorHandling

            If command = RcpCommand.R_Group AndAlso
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
                                             progress As Action(Of Model.Group)) As Threading.Tasks.Task
            ' NotOnCanceled skips decoding for a cancelled send, which leaves the returned task
            ' cancelled.
            Return (methods.SendCommand(Context.BuildCommand(RcpCommand.R_Group, {CByte(_number)}), cancellationToken) _
                  .ContinueWith(
                      Sub(t As Threading.Tasks.Task(Of Byte()))
                          If t.IsFaulted Then Throw t.Exception
                          If IsErrorResponse(t.Result) Then
                              progress(New Model.Group(_number))
                              Return
                          End If
                          Dim data = RcpDeviceContext.ExtractCommandData(t.Result)

                          ' A reply for another group number is reported as a failure with code
                          ' 0x80.
                          If data(0) <> _number Then
                              Throw New RcpCommandFailedException(RcpCommand.R_Group, 1, &H80)
                          End If

                          Dim group As New Model.Group(_number)
                          ' As an example, flag byte &H0A gives LockOnDone True (bit 0 clear),
                          ' BatchOnParameter True (bit 1), Free False (bit 2), Noks 1 from bits
                          ' 3-4, and HasSubItemChanges False (bit 7).
                          group.LockOnDone = (data(1) And 1) = 0
                          group.BatchOnParameter = (data(1) And 2) <> 0
                          group.Free = (data(1) And 4) <> 0
                          group.Noks = CType((data(1) >> 3) And 3, NokHandling)
                          group.HasSubItemChanges = (data(1) And &H80) <> 0
                          Dim pos = 2
                          group.Parameters.Clear()

                          ' Each slot is two bytes, a 1-based parameter index and its batch; index
                          ' 0 marks an empty slot and adds nothing.
                          For i = 0 To Model.Group.MaxNumberOfParameters - 1
                              Dim parameterIndex = data(pos)
                              Dim batch = data(pos + 1)
                              pos += 2
                              If parameterIndex <> 0 Then
                                  group.Parameters.Add(New Model.GroupParameter() With {
                                       .Parameter = _device.Parameters(parameterIndex - 1),
                                       .Batch = batch
                                  })
                              End If
                          Next

                          ' The name always starts at payload offset 34 and is at most 25 bytes
                          ' long.
                          group.Name = RcpDeviceContext.ReadFinalString(data, 2 + 32, 25)

                          progress(group)
                      End Sub,
                      Threading.Tasks.TaskContinuationOptions.NotOnCanceled))
        End Function

    End Class
End Namespace
