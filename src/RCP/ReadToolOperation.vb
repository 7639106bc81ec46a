' Reads one tool's record from the controller and reports it as a Tool. Execute sends R_Tool with
' a one-byte tool number built by BuildData, checks that the reply refers to the same tool, and
' decodes the fields by offsets that move with the reply's revision. ProcessRcpError lets one
' specific R_Tool error code through instead of failing. When the reply is an error that was not
' thrown, a Tool carrying only its number and group is reported.
Imports System.Threading
Imports WELVANEX.Configurator.Model
Imports ZenroRo.Common.Interfaces.Communication
Imports ZenroRo.Reactive.Communication
Imports ZenroRo.Common.Extensions
Imports ZenroRo.Reactive.Extensions
Imports System.Threading.Tasks
Imports WELVANEX.Configurator.Model.Flash

Namespace RCP
    Friend NotInheritable Class ReadToolOperation
        Inherits RcpOperation(Of Tool)

        ''' <summary>
        ''' These hold the tool's number and group as given. The number sent and checked on the wire
        ''' is always Tool.AdjustNumber of the two.
        ''' </summary>
        ReadOnly _number As Integer
        ReadOnly _group As ToolGroup

        Public Sub New(context As RcpDeviceContext, number As Integer, group As ToolGroup)
            MyBase.New(context)
            _number = number
            _group = group
        End Sub

        Protected Overrides Function ProcessRcpError(command As RcpCommand,
                                                 revision As Byte, code As Byte,
                                                 data As Byte()) As ErrorHandling
            ' Returning Accept for a &H81 reply to R_Tool keeps that reply from failing the
            ' operation. Every other error, on any command, is thrown.
            If command = RcpCommand.R_Tool AndAlso code = &H81 Then
                Return ErrorHandling.Accept
            Else
                Return ErrorHandling.Throw
            End If
        End Function

        Protected Overrides Function Execute(methods As IProtocolOperationMethods,
                                      cancellationToken As CancellationToken,
                                      progress As Action(Of Tool)) As Task
            ' The array holds six identical builders, matching the six revisions the parser below
            ' tells apart. Every one sends the same single-byte request.
            Return Context.SendRevisedCommand(methods, cancellationToken, RcpCommand.R_Tool,
                                                  {AddressOf BuildData, AddressOf BuildData, AddressOf BuildData, AddressOf BuildData, AddressOf BuildData, AddressOf BuildData}).ContinueWith(
                Sub(t)
                    ' A fault is rethrown so the returned task faults too. Because of
                    ' NotOnCanceled, a canceled send cancels this continuation instead of running
                    ' it.
                    If t.IsFaulted Then
                        Throw t.Exception
                    ElseIf Not IsErrorResponse(t.Result) Then
                        Dim rev As Byte = t.Result(6)
                        Dim data = RcpDeviceContext.ExtractCommandData(t.Result)
                        ' The first data byte echoes the tool number. If it differs from the one
                        ' requested, the reply is rejected with code &H80 instead of being decoded
                        ' as the wrong tool.
                        If data(0) <> Tool.AdjustNumber(_number, _group) Then _
                            Throw New RcpCommandFailedException(RcpCommand.R_Tool, 2, &H80)

                        Dim newTool As Tool = New Tool(_number, _group)
                        Dim nextOffset As Integer
                        ' From revision 5 the address is 64 bits at bytes 1 to 8, and before that
                        ' 16 bits at bytes 1 and 2. Every later field is read relative to
                        ' nextOffset, so Type sits at byte 9 or byte 3.
                        If rev >= 5 Then
                            newTool.Address = BitConverter.ToUInt64(data, 1)
                            nextOffset = 9
                        Else
                            newTool.Address = BitConverter.ToUInt16(data, 1)
                            nextOffset = 3
                        End If
                        newTool.Type = CType(data(nextOffset), ToolType)
                        newTool.MaintenanceInterval = data(nextOffset + 1)
                        newTool.Version = New Version(data(nextOffset + 2), data(nextOffset + 3))
                        newTool.MaintenanceOptions = CType(data(nextOffset + 4), ToolMaintenance)
                        newTool.CycleCount = BitConverter.ToUInt32(data, nextOffset + 5)
                        newTool.LastPmCycleCount = BitConverter.ToUInt32(data, nextOffset + 9)
                        newTool.CyclesBetweenPm = BitConverter.ToUInt32(data, nextOffset + 13)
                        ' Each date takes 7 bytes (offsets +17 and +24). A decode failure is
                        ' turned into an InvalidOperationException naming the adjusted tool
                        ' number, and the inner exception is dropped.
                        Try
                            newTool.LastCalibrationDate = BitConverter2.ReadDate(data, nextOffset + 17)
                        Catch ex As Exception
                            Throw New InvalidOperationException(String.Format("Invalid last calibration date for tool {0}.", Tool.AdjustNumber(_number, _group)))
                        End Try
                        Try
                            newTool.NextCalibrationDate = BitConverter2.ReadDate(data, nextOffset + 24)
                        Catch ex As Exception
                            Throw New InvalidOperationException(String.Format("Invalid next calibration date for tool {0}.", Tool.AdjustNumber(_number, _group)))
                        End Try
                        ' The serial number fills offsets +31 to +44, so the revision-dependent
                        ' part starts at +45.
                        newTool.SerialNumber = BitConverter2.ReadString(data, nextOffset + 31, 14)
                        Dim nextItr As Integer = nextOffset + 45
                        If rev >= 2 Then
                            newTool.Operator = data(nextOffset + 45)
                            nextItr = nextOffset + 46
                        End If
                        If rev >= 3 Then
                            ' Revision 3 skips byte +46, reads a count at +47 and skips count
                            ' records of 13 bytes. With nextOffset 9 and a count of 2, nextItr
                            ' becomes 9 + 48 + 26 = 83.
                            Dim count As Byte = data(nextOffset + 47)
                            nextItr = nextOffset + 48 + count * 13
                        End If
                        If rev >= 4 Then
                            nextItr += 4
                        End If
                        If rev >= 5 Then
                            ' Only 4 characters of the model are read, but 12 bytes are skipped,
                            ' and revisions 4 and 6 add 4 and 1 unparsed bytes. Every one of these
                            ' steps must stay in place for the name offset to stay correct.
                            newTool.Model = BitConverter2.ReadString(data, nextItr, 4)
                            nextItr += 12
                        End If
                        If rev >= 6 Then
                            nextItr += 1
                        End If
                        newTool.Name = RcpDeviceContext.ReadFinalString(data, nextItr, 25)
                        progress.Invoke(newTool)
                    Else
                        ' This branch is reached for an error reply that was not thrown, such as
                        ' the accepted &H81. Only the number and group are filled in.
                        progress(New Tool(_number, _group))
                    End If
                End Sub, TaskContinuationOptions.NotOnCanceled)
        End Function

        Private Function BuildData() As Byte()
            ' CByte throws OverflowException if the adjusted number is above 255, so only numbers
            ' that fit one byte can be requested.
            Return {CByte(Tool.AdjustNumber(_number, _group))}
        End Function

    End Class
End Namespace
