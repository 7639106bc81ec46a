' Frames outgoing protocol commands and keeps per-connection state for them: a rolling sequence
' number stamped into every frame, and the highest revision the device has accepted for each
' command. SendRevisedCommand builds a frame and sends it through the supplied
' IProtocolOperationMethods. On a revision error it steps down one revision at a time, recording
' the revision that succeeds and raising CommandRevisionChanged when that maximum grows. Later
' calls start from the recorded maximum instead of retrying higher revisions. Shared helpers slice
' payloads out of responses and read trailing strings for the operation classes.
Imports System.Diagnostics.CodeAnalysis
Imports ZenroRo.Reactive
Imports ZenroRo.Reactive.Communication
Imports ZenroRo.Extensions.TaskExtensions

Namespace RCP

    Public Class RcpDeviceContext

#Region "Fields"

        ''' <summary>
        ''' Only ever incremented through Interlocked; its low byte becomes the frame's sequence
        ''' number.
        ''' </summary>
        Private _sequenceNumber As Int32
        ''' <summary>
        ''' Maps a command byte to the highest revision that succeeded; entries are added or raised,
        ''' never lowered or removed.
        ''' </summary>
        Private ReadOnly _commandRevisions As Dictionary(Of Byte, Byte)

#End Region

#Region "Methods"

        Private Function GetNextSequenceNumber() As Byte
            ' Interlocked.Increment wraps from Int32.MaxValue to MinValue, and masking with &HFF
            ' keeps the result in 0-255 either way. The first frame gets 1 and the 256th gets 0.
            Return CByte(Threading.Interlocked.Increment(_sequenceNumber) And &HFF)
        End Function

#End Region

#Region "Constructors"

        Public Sub New()
            _commandRevisions = New Dictionary(Of Byte, Byte)
        End Sub

#End Region

#Region "Command Building"

        ''' <summary>
        ''' Overloads without a revision use revision 1, and overloads without data send an empty
        ''' payload.
        ''' </summary>
        Public Function BuildCommand(command As RcpCommand) As Byte()
            Return BuildCommand(command, 1, Nothing)
        End Function

        Public Function BuildCommand(command As RcpCommand, revision As Byte) As Byte()
            Return BuildCommand(command, revision, Nothing)
        End Function

        Public Function BuildCommand(command As RcpCommand, data As Byte()) As Byte()
            Return BuildCommand(command, 1, data)
        End Function

        Public Function BuildCommand(command As RcpCommand, revision As Byte, data As Byte()) As Byte()
            If data Is Nothing Then data = New Byte(-1) {}
            ' The frame is five header bytes, the payload and one trailing byte; for example, 4
            ' data bytes give a 10-byte buffer.
            Dim buffer(6 + data.Length - 1) As Byte

            buffer(0) = &HA1
            ' The length byte counts the whole frame, including the header and the trailing byte.
            buffer(1) = CByte(buffer.Length)
            buffer(2) = GetNextSequenceNumber()
            buffer(3) = CByte(command)
            buffer(4) = revision
            Array.Copy(data, 0, buffer, 5, data.Length)
            ' Runs last so it sees every byte already written.
            ZenroRo.ChecksumHelper.FillChecksum(buffer)
            Return buffer
        End Function

#End Region

#Region "Data Handling"

        ''' <summary>
        ''' The payload starts at index 8 and excludes the final byte, so its length is
        ''' response.Length - 9. A 20-byte response yields 11 bytes, indices 8 to 18, and responses
        ''' shorter than 9 bytes throw.
        ''' </summary>
        Friend Shared Function ExtractCommandData(response As Byte()) As Byte()
            Dim data(response.Length - 10) As Byte
            Array.Copy(response, 8, data, 0, data.Length)
            Return data
        End Function

        ''' <summary>
        ''' Reads a string at the end of a payload, clipped to whatever bytes remain. With 40 bytes,
        ''' start 34 and maxLength 25, only bytes 34-39 are read.
        ''' </summary>
        Friend Shared Function ReadFinalString(data As Byte(), startIndex As Integer, maxLength As Integer) As String

            ' Validate arguments
            If data Is Nothing Then Throw New ArgumentNullException(NameOf(data))
            If startIndex < 0 Then Throw New ArgumentOutOfRangeException(NameOf(startIndex), "Start index cannot be negative.")
            If maxLength < 0 Then Throw New ArgumentOutOfRangeException(NameOf(maxLength), "Max length cannot be negative.")

            ' If the start index is at or beyond the end of the array, return an empty
            ' string
            If data.Length <= startIndex Then Return String.Empty

            ' Read the string
            Return BitConverter2.ReadString(data, startIndex, Math.Min(maxLength, data.Length - startIndex))
        End Function

#End Region

#Region "Max Revision Handling"

        ''' <summary>
        ''' Returns Nothing until some revision of the command has succeeded.
        ''' </summary>
        Public Function GetMaxRevision(command As Byte) As Byte?
            Dim revision As Byte

            If Not _commandRevisions.TryGetValue(command, revision) Then
                Return Nothing
            Else
                Return New Byte?(revision)
            End If
        End Function

        ''' <summary>
        ''' Only raises the stored value, so a later success at a lower revision leaves the maximum
        ''' unchanged. The event fires on the first entry and on each increase.
        ''' </summary>
        Private Sub UpdateMaxCommandRevision(command As Byte, revision As Byte)
            Dim currentRevision As Byte

            If Not _commandRevisions.TryGetValue(command, currentRevision) Then
                _commandRevisions.Add(command, revision)
                OnCommandRevisionChanged(command, revision)
            ElseIf currentRevision < revision Then
                _commandRevisions(command) = revision
                OnCommandRevisionChanged(command, revision)
            End If
        End Sub

#End Region

#Region "Events"

        Private Sub OnCommandRevisionChanged(command As Byte, revision As Byte)
            RaiseEvent CommandRevisionChanged(Me, New RcpCommandRevisionEventArgs(command, revision))
        End Sub

        Public Event CommandRevisionChanged As EventHandler(Of RcpCommandRevisionEventArgs)

#End Region

#Region "Revision-Aware Command Sending"

        ''' <summary>
        ''' Sends the command with no payload at desiredRevision, or at the stored maximum if that
        ''' is lower, and returns the response of the first revision the device accepts. For
        ''' example, with desired 3 and a device that knows 2, revision 3 fails with code 2.
        ''' Revision 2 is then sent and succeeds, 2 is stored, and the next call sends 2 directly.
        ''' </summary>
        Public Function SendRevisedCommand(methods As IProtocolOperationMethods,
                                           cancellationToken As Threading.CancellationToken,
                                           command As RcpCommand,
                                           desiredRevision As Byte) _
            As Threading.Tasks.Task(Of Byte())

            If methods Is Nothing Then Throw New ArgumentNullException(NameOf(methods))
            If desiredRevision < 1 Then Throw New ArgumentOutOfRangeException(NameOf(desiredRevision), "Desired revision cannot be 0.")

            ' Limit the desired revision to the known maximum revision
            Dim maxRevision = GetMaxRevision(CByte(command))
            If maxRevision.HasValue AndAlso maxRevision.Value < desiredRevision Then desiredRevision = maxRevision.Value

            ' Declared before assignment so the lambda can pass itself to ContinueWith for the
            ' retry, forming a chain of one send per revision tried.
            Dim sendingFunction As Func(Of Threading.Tasks.Task(Of Byte()), Threading.Tasks.Task(Of Byte()))

            sendingFunction =
                Function(t As Threading.Tasks.Task(Of Byte())) As Threading.Tasks.Task(Of Byte())

                    ' desiredRevision is captured, so after a step-down it names the revision that
                    ' just succeeded.
                    If t.Status = Threading.Tasks.TaskStatus.RanToCompletion Then
                        ' If the command is successful, set the maximum revision.
                        UpdateMaxCommandRevision(command, desiredRevision)
                        Return t
                    ElseIf desiredRevision = 1 Then
                        ' If the last revision failed, give up
                        Return t
                    Else
                        ' Only the first inner exception is inspected; a cancelled task has no
                        ' exception and is returned as is.
                        Dim commandFailed As RcpCommandFailedException =
                            If(t.Exception Is Nothing, Nothing, TryCast(t.Exception.InnerException, RcpCommandFailedException))

                        If commandFailed Is Nothing OrElse commandFailed.Code <> &H2 Then
                            Return t
                        Else
                            ' If the last revision failed with a revision error,
                            ' try again with the previous revision.
                            desiredRevision -= 1
                            Return methods.SendCommand(BuildCommand(command, desiredRevision), cancellationToken _
                               ).ContinueWith(sendingFunction).Unwrap()
                        End If
                    End If
                End Function

            ' Unwrap turns the nested task into one that completes with the final attempt's
            ' outcome.
            Return methods.SendCommand(BuildCommand(command, desiredRevision), cancellationToken _
               ).ContinueWith(sendingFunction).Unwrap()
        End Function

        ''' <summary>
        ''' Uses the same stepping as the other overload, but each revision has its own payload.
        ''' dataProducers(i) builds the data for revision i + 1, so the list length is the starting
        ''' revision. A producer is called only when its revision is actually sent.
        ''' </summary>
        Public Function SendRevisedCommand(methods As IProtocolOperationMethods,
                                           cancellationToken As Threading.CancellationToken,
                                           command As RcpCommand,
                                           dataProducers As IList(Of Func(Of Byte()))) _
            As Threading.Tasks.Task(Of Byte())

            If methods Is Nothing Then Throw New ArgumentNullException(NameOf(methods))
            If dataProducers Is Nothing Then Throw New ArgumentNullException(NameOf(dataProducers))
            If dataProducers.Count = 0 Then Throw New ArgumentException("At least one data producer must be provided.", NameOf(dataProducers))

            Dim desiredRevision = CByte(dataProducers.Count)
            ' Limit the desired revision to the known maximum revision
            Dim maxRevision = GetMaxRevision(CByte(command))
            If maxRevision.HasValue AndAlso maxRevision.Value < desiredRevision Then desiredRevision = maxRevision.Value

            Dim sendingFunction As Func(Of Threading.Tasks.Task(Of Byte()), Threading.Tasks.Task(Of Byte()))

            sendingFunction =
                Function(t As Threading.Tasks.Task(Of Byte())) As Threading.Tasks.Task(Of Byte())
                    If t.Status = Threading.Tasks.TaskStatus.RanToCompletion Then
                        ' If the command is successful, set the maximum revision.
                        UpdateMaxCommandRevision(command, desiredRevision)
                        Return t
                    ElseIf desiredRevision = 1 Then
                        ' If the last revision failed, give up
                        Return t
                    Else
                        Dim commandFailed As RcpCommandFailedException =
                            If(t.Exception Is Nothing, Nothing, TryCast(t.Exception.InnerException, RcpCommandFailedException))

                        If commandFailed Is Nothing OrElse commandFailed.Code <> &H2 Then
                            Return t
                        Else
                            ' If the last revision failed with a revision error,
                            ' try again with the previous revision.
                            desiredRevision -= 1
                            ' After the decrement, desiredRevision - 1 is the index of the
                            ' producer for the revision now being sent.
                            Return methods.SendCommand(BuildCommand(command, desiredRevision, dataProducers(desiredRevision - 1)()), cancellationToken _
                               ).ContinueWith(sendingFunction).Unwrap()
                        End If
                    End If
                End Function

            Return methods.SendCommand(BuildCommand(command, desiredRevision, dataProducers(desiredRevision - 1)()), cancellationToken _
               ).ContinueWith(sendingFunction).Unwrap()
        End Function

#End Region

    End Class

End Namespace
