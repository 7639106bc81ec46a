' Reads the stored tightening records from the device one index at a time and reports them through
' the progress callback. A nested range operation first yields the lowest and highest index. The
' record count is then reported as a Left value, and each record parsed from a Tightening response
' is reported as a Right value. Execute's lambdas share min, max, nextIndex and failedIndex, so a
' faulted read can restart at the right index. ParseTightening decodes a fixed binary layout that
' grows with each revision the device answers with.
Imports System.Threading
Imports System.Threading.Tasks
Imports ZenroRo
Imports ZenroRo.Reactive.Communication
Imports WELVANEX.Configurator.Model
Imports ZenroRo.Extensions

Namespace RCP
    Friend NotInheritable Class OldTighteningOperation
        Inherits RcpOperation(Of Either(Of Long, Tightening))

        Public Sub New(context As RcpDeviceContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' An error response to the Tightening command that comes back with revision byte 1 is
        ''' accepted as a valid response rather than thrown. ReadTighteningRange then sees its
        ''' nonzero code at byte 7 and drops that index without reporting it. Any other error raises
        ''' RcpCommandFailedException, which Execute's continuation handles by moving on one index.
        ''' </summary>
        Protected Overrides Function ProcessRcpError(command As RcpCommand, revision As Byte, code As Byte, data() As Byte) As ErrorHandling
            If command = RcpCommand.Tightening AndAlso revision = 1 Then
                Return ErrorHandling.Accept
            Else
                Return ErrorHandling.Throw
            End If
        End Function

        Protected Overrides Function Execute(methods As IProtocolOperationMethods, cancellationToken As CancellationToken, progress As Action(Of Either(Of Long, Tightening))) As Task
            Dim min As UInt32
            Dim max As UInt32
            Dim nextIndex As UInt32
            ' Index at which a fault other than RcpCommandFailedException was last retried; it
            ' stays Nothing until the first such fault.
            Dim failedIndex As UInt32? = Nothing
            ' The nested range operation reports the bounds as a tuple, and they are copied into
            ' min and max before the Then continuation reads them.
            Return methods.ExecuteNestedOperation(New OldTighteningRangeOperation(Context)).ToTaskWithProgress(cancellationToken,
                Sub(range)
                    min = range.Item1
                    max = range.Item2
                End Sub).Then(Function()
                                  ' An empty range, where max is below min, reports a count of
                                  ' zero and ends the operation as canceled instead of completed.
                                  If max < min Then
                                      progress(Either(Of Long, Tightening).Left(0L))
                                      Return ZenroRo.Extensions.TaskExtensions.Canceled(Of Either(Of Long, Tightening))()
                                  Else
                                      ' The count is computed in Long so that the difference plus
                                      ' one cannot overflow UInt32; for min 5 and max 9 this
                                      ' reports 5.
                                      progress(Either(Of Long, Tightening).Left(CLng(max - min) + 1L))
                                      nextIndex = min
                                      Dim onTightening = Sub(index As UInt32, t As Tightening)
                                                             ' nextIndex stays one past the last index that
                                                             ' yielded a tightening, so a restart never reports
                                                             ' that record twice.
                                                             nextIndex = index + 1UI
                                                             progress(Either(Of Long, Tightening).Right(t))
                                                         End Sub
                                      Dim continuation As Func(Of Task, Task) = Nothing
                                      ' On a fault, reading restarts after the last index that
                                      ' produced a tightening. The new read gets this same
                                      ' continuation, so each further fault restarts the read the
                                      ' same way, unless another kind of fault repeats at the same
                                      ' index.
                                      continuation = Function(t As Task)
                                                         If t.Status = TaskStatus.RanToCompletion Then
                                                             Return t
                                                         ElseIf t.Status = TaskStatus.Canceled Then
                                                             Return t
                                                         Else
                                                             ' When the device reports a command failure, the
                                                             ' index after the last reported one is skipped. For
                                                             ' example, with index 7 last reported, nextIndex is
                                                             ' 8, becomes 9, and reading restarts at 9.
                                                             If TypeOf t.Exception?.Flatten().InnerException Is RcpCommandFailedException Then
                                                                 nextIndex += 1UI
                                                             ElseIf failedIndex.HasValue AndAlso failedIndex.Value = nextIndex Then
                                                                 Return t
                                                             Else
                                                                 failedIndex = nextIndex
                                                             End If
                                                             Return ReadTighteningRange(methods, cancellationToken, onTightening, nextIndex, max).ContinueWith(continuation).Unwrap()
                                                         End If
                                                     End Function
                                      Return ReadTighteningRange(methods, cancellationToken, onTightening, min, max).ContinueWith(continuation).Unwrap()
                                  End If
                              End Function)
        End Function

        Private Function ReadTighteningRange(methods As IProtocolOperationMethods, cancellationToken As CancellationToken, progress As Action(Of UInt32, Tightening), min As UInt32, ByVal max As UInt32) As Task
            ' Sends one Tightening command per index, from min up to max in turn. Each of the
            ' seven revision builders carries the same 4-byte index from BitConverter.GetBytes.
            Return TaskHelper.TaskFor(min, Function(index) index <= max, Function(index) index + 1UI, Function(index)
                                                                                                           Return Context.SendRevisedCommand(methods, cancellationToken, RcpCommand.Tightening, {
                                                                                                                                                Function() BitConverter.GetBytes(index),
                                                                                                                                                Function() BitConverter.GetBytes(index),
                                                                                                                                                Function() BitConverter.GetBytes(index),
                                                                                                                                                Function() BitConverter.GetBytes(index),
                                                                                                                                                Function() BitConverter.GetBytes(index),
                                                                                                                                                Function() BitConverter.GetBytes(index),
                                                                                                                                                Function() BitConverter.GetBytes(index)}).Do(Sub(response)
                                                                                                                                                                                                 ' Byte 7 of the response is the error code and byte
                                                                                                                                                                                                 ' 6 the revision it was answered with. Error
                                                                                                                                                                                                 ' responses accepted by ProcessRcpError are dropped
                                                                                                                                                                                                 ' here, so only successful reads reach progress and
                                                                                                                                                                                                 ' advance nextIndex.
                                                                                                                                                                                                 If response(7) = 0 Then progress(index, ParseTightening(RcpDeviceContext.ExtractCommandData(response), response(6)))
                                                                                                                                                                                             End Sub)

                                                                                                       End Function)
        End Function

        ''' <summary>
        ''' Decodes a tightening from the command data at fixed offsets. Multi-byte numbers use
        ''' BitConverter, while dates and strings go through BitConverter2 with the byte lengths
        ''' given, such as 25 for the parameter name and 14 for the tool serial number.
        ''' </summary>
        Private Shared Function ParseTightening(data() As Byte, revision As Integer) As Tightening
            Dim t As New Tightening()
            t.TighteningId = BitConverter.ToUInt32(data, 0)
            t.JobSequenceNumber = BitConverter.ToUInt16(data, 4)
            t.Timestamp = BitConverter2.ReadDate(data, 6)
            ' A set high bit in byte 13 moves the job number into the range from 300: byte 0x85
            ' gives 5 + 300 = 305, while 0x05 gives 5.
            If (data(13) And &H80) <> 0 Then
                t.JobNumber = (data(13) And &H7F) + 300
            Else
                t.JobNumber = data(13)
            End If

            t.ParameterNumber = data(14)
            t.ParameterName = BitConverter2.ReadString(data, 15, 25)
            t.LastParameterWriteTime = BitConverter2.ReadDate(data, 40)
            t.ToolSerialNumber = BitConverter2.ReadString(data, 47, 14)
            t.Ok = (data(61) <> 0)
            t.TorqueStatus = data(62)
            t.AngleStatus = data(63)
            t.Count = data(64)
            t.Batch = data(65)
            t.BatchStatus = data(66)
            t.TorqueUnit = data(67)
            ' Torque values arrive as hundredths, so a raw 1250 becomes 12.50; angle values stay
            ' as raw integers.
            t.TorqueMin = CDec(BitConverter.ToUInt32(data, 68)) / 100D
            t.TorqueMax = CDec(BitConverter.ToUInt32(data, 72)) / 100D
            t.Torque = CDec(BitConverter.ToUInt32(data, 76)) / 100D
            t.AngleMin = BitConverter.ToUInt32(data, 80)
            t.AngleMax = BitConverter.ToUInt32(data, 84)
            t.Angle = BitConverter.ToUInt32(data, 88)
            t.TorqueDirection = data(92)
            t.TorqueMode = data(93)
            t.ToolNumber = data(94)
            ' offset tracks where the trailing VIN string starts, which moves as each revision
            ' adds fields: 95 for revision 1, 108 for 2, 122 for 3, 123 for 4, 127 for 5, 139 for
            ' 6 and 141 from 7 on.
            Dim offset As Integer = 95
            If revision >= 2 Then
                offset = 108
            End If

            If revision >= 3 Then
                t.ErrorCodeExtended = BitConverter.ToUInt32(data, 116)
                ' Byte 120 holds tenths of a second, so a value of 25 gives 2.5 seconds.
                t.RunDuration = TimeSpan.FromSeconds(data(120) / 10.0)
                offset = 122
            End If

            If revision >= 4 Then
                t.HasGraph = (data(122) <> 0)
                offset = 123
            End If

            If revision >= 5 Then
                offset = 127
            End If

            If revision >= 6 Then
                t.RundownAngleMin = BitConverter.ToUInt32(data, 127)
                t.RundownAngleMax = BitConverter.ToUInt32(data, 131)
                t.RundownAngle = BitConverter.ToUInt32(data, 135)
                offset = 139
            End If

            If revision >= 7 Then
                t.NumberOfPulses = BitConverter.ToUInt16(data, 139)
                offset = 141
            End If

            ' The VIN is read last because its start depends on the revision; 100 is passed to
            ' ReadFinalString as its size.
            t.VIN = RcpDeviceContext.ReadFinalString(data, offset, 100)
            Return t
        End Function
    End Class
End Namespace
