Imports System.Globalization
Imports System.Text
Imports System.Reactive
Imports System.Reactive.Disposables
Imports System.Reactive.Linq
Imports System.Threading
Imports System.Threading.Tasks
Imports ZenroRo.Extensions

Namespace RCP
    ''' <summary>
    ''' A generic subscription-based Open Protocol operation.
    ''' </summary>
    ''' <typeparam name="T">The type of message reported by the operation.</typeparam>
    Public MustInherit Class Acop2GenericSubscriptionOperation(Of T)
        Inherits AcopOperation(Of T)

        ''' <summary>
        ''' Begin the operation.
        ''' </summary>
        ''' <param name="methods">Methods provided by the negotiation. Retain a reference to these methods only for
        ''' the duration of the operation.</param>
        ''' <returns>
        ''' An <see cref="IObservable(Of T)"/> that produces results. This observable should be subscribed to
        ''' immediately.
        ''' </returns>
        Public Overrides Function Execute(methods As ZenroRo.Reactive.Communication.IProtocolOperationMethods) _
                           As IObservable(Of T)
            ' Each subscription starts its own command exchange and packet subscriptions. The
            ' sequence produces parsed values but never completes on its own; it only ends through
            ' an error or disposal. While AcknowledgeValues is set, every matching value message
            ' is acknowledged with MID 9997 before parsing. The acknowledgement echoes sequence 0
            ' unchanged and otherwise sends the received sequence plus one, 99 wrapping to 1.
            Return Observable _
                .Create(Of T) _
                (Function(obs)
                     ' Start communication, then send a generic subscription command and wait for the
                     ' acknowledgement.
                     Dim tokenSource = New CancellationDisposable()
                     ' Both sends use tokenSource's token, so disposing the returned object
                     ' cancels whichever send is still pending.
                     ZenroRo.Extensions.TaskExtensions _
                         .Then(methods.SendCommand(AcopCommand.FromCommand(1, 6), tokenSource.Token),
                               Function(response)
                                   ' Build the subscription data: value MID, revision and additional data.
                                   Dim additional = AdditionalSubscribeData
                                   ' Subscribe data layout: 4-digit MID, 3-digit revision, 2-digit
                                   ' length of the additional data, then the additional data
                                   ' itself. Example: MID 61, revision 1 and no extra data give
                                   ' "006100100".
                                   Dim data As New StringBuilder()
                                   data.Append(ValueMid.ToString("0000", CultureInfo.InvariantCulture))
                                   data.Append(Revision.ToString("000", CultureInfo.InvariantCulture))
                                   ' A null AdditionalSubscribeData counts as length 0. The length
                                   ' field stays two digits only for up to 99 characters.
                                   data.Append((If(additional Is Nothing, 0, additional.Length)) _
                                                   .ToString("00", CultureInfo.InvariantCulture))
                                   data.Append(additional)
                                   ' Sequence 0 leaves the header's sequence field blank.
                                   Dim command = AcopCommand.FromData(8, 1, data.ToString())
                                   Return methods.SendCommand(command, tokenSource.Token)
                               End Function) _
                         .ContinueWith(Sub(t)
                                           ' Only completion and fault are handled; a cancelled
                                           ' send reports neither an error nor completion to the
                                           ' observer.
                                           Select Case t.Status
                                               Case TaskStatus.RanToCompletion
                                                   ' Subscribed; mark the subscription established.
                                                   _subscriptionEstablished = True
                                               Case TaskStatus.Faulted
                                                   ' Operation failed.
                                                   obs.OnError(t.Exception)
                                           End Select
                                       End Sub)

                     ' Create a subscription to relevant Open Protocol messages.
                     Dim sub1 = methods.UnsolicitedPackets _
                         .Select(Function(b) New AcopCommandOverlay(b)) _
                         .Where(Function(c) c.Mid = ValueMid AndAlso c.Revision = Revision) _
                         .Do(Sub(c)
                                 If AcknowledgeValues Then methods.WriteData(AcopCommand.FromCommand(9997, 1, _
                                                                              If(c.SequenceNumber = 0, 0, _
                                                                                 c.SequenceNumber Mod 99 + 1)))
                             End Sub) _
                         .Select(AddressOf ParseCommand) _
                         .Subscribe(obs)

                     ' Begin sending keep-alive commands.
                     Dim sub2 = KeepAlive(methods.UnsolicitedPackets, TimeSpan.FromSeconds(10)) _
                         .Subscribe(Sub(tick) methods.WriteData(AcopCommand.FromCommand(9999, 1)))

                     ' Disposing the returned object shuts down the operation.
                     Return New CompositeDisposable(tokenSource, sub1, sub2)
                 End Function)
        End Function

        ''' <summary>
        ''' Cleanly shuts down the operation.
        ''' </summary>
        ''' <param name="send">A <see cref="Func(Of Byte(), CancellationToken, Task(Of Byte()))"/> function that
        ''' sends a command to the server and returns the server's response. This is only valid for the duration of
        ''' the operation. The function will accept an Open Protocol command in raw byte form and a cancellation token,
        ''' and returns a task that should be awaited for the server response, also in raw byte form.</param>
        ''' <returns>An <see cref="IObservable" /> that is modified to accomodate the shutdown operation.</returns>
        ''' <remarks>
        ''' <para>In addition to returning a modified message stream, the modified stream may also produce an error
        ''' if the operation cannot be shut down.</para>
        ''' <para>This observable should be subscribed to immediately.</para>
        ''' </remarks>
        Public Overrides Function Shutdown(send As Func(Of Byte(), CancellationToken, Task(Of Byte()))) _
                           As IObservable(Of T)
            ' Shutdown sends MID 3 revision 1. It completes when that send finishes and errors
            ' only if the send faults.
            Return Observable.Create(Of T)(Function(obs)
                                               ' Start by sending a communication stop command.
                                               Dim cancel = New CancellationDisposable()
                                               ZenroRo.Extensions.TaskExtensions _
                                                   .NowOrThen(Nothing, _
                                                              Function() send(AcopCommand.FromCommand(3, 1), _
                                                                              cancel.Token)) _
                                                          .ContinueWith(Sub(finished)
                                                                            ' A cancelled send is not faulted, so cancellation
                                                                            ' ends the sequence with OnCompleted rather than an
                                                                            ' error.
                                                                            If finished.IsFaulted Then
                                                                                obs.OnError(finished.Exception)
                                                                            Else
                                                                                obs.OnCompleted()
                                                                            End If
                                                                        End Sub)

                                               ' Only the token source is returned, so disposing
                                               ' the subscription cancels the pending stop command.
                                               Return cancel
                                           End Function)
        End Function

        ''' <summary>
        ''' Gets the Open Protocol revision number associated with value messages produced by this operation.
        ''' </summary>
        ''' <remarks>
        ''' Defaults to 1.
        ''' </remarks>
        Protected Overridable ReadOnly Property Revision As Integer
            Get
                ' Value messages are matched on both MID and this revision. A message with another
                ' revision is ignored and is not acknowledged.
                Return 1
            End Get
        End Property

        ''' <summary>
        ''' Gets whether value messages produced by this operation require acknowledgement.
        ''' </summary>
        ''' <remarks>
        ''' Defaults to <c>True</c>.
        ''' </remarks>
        Protected Overridable ReadOnly Property AcknowledgeValues As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Gets a <see cref="String"/> value of additional data that must be given with the subscribe message.
        ''' </summary>
        ''' <remarks>
        ''' Defaults to an empty string.
        ''' </remarks>
        Protected Overridable ReadOnly Property AdditionalSubscribeData As String
            Get
                ' An empty value produces the length field "00" and no extra characters.
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Gets the expected MID of messages received as part of this subscription.
        ''' </summary>
        Protected MustOverride ReadOnly Property ValueMid As Integer

        ''' <summary>
        ''' Parses a command into the subscription's value type.
        ''' </summary>
        ''' <param name="command">The command to parse.</param>
        ''' <returns>The subscription value represented by <paramref name="command"/>.</returns>
        Protected MustOverride Function ParseCommand(command As AcopCommandOverlay) As T

#Region "KeepAlive Support"

        ''' <summary>
        ''' Creates an <see cref="IObservable(Of T)" /> that produces virtual keep-alive packets at a specified
        ''' interval.
        ''' </summary>
        ''' <typeparam name="K">The type of the elements in the source sequence.</typeparam>
        ''' <param name="source">The source sequence.</param>
        ''' <param name="interval">The interval between keep-alive packets.</param>
        ''' <returns>An <see cref="IObservable(Of T)" /> that produces regular keep-alive packets.</returns>
        Private Function KeepAlive(Of K)(source As IObservable(Of K), interval As TimeSpan) As IObservable(Of Unit)
            ' The keep-alive stream restarts its timer on every packet from the source. A
            ' keep-alive is therefore sent only after a full interval passes with no packets.
            If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
            ' The seeded default element starts the first timer at once, before any packet
            ' arrives. Switch drops the previous timer each time a packet arrives. Example: with a
            ' 10 s interval and a packet every 4 s, no keep-alive is ever sent.
            Return source.StartWith(CType(Nothing, K)) _
                         .Select(Function(i)
                                     ' Interval fires first after one whole interval and then
                                     ' repeats every interval until replaced.
                                     Return Observable.Interval(interval) _
                                                      .Select(Function(tick) Unit.Default)
                                 End Function) _
                         .Switch()
        End Function

#End Region

        ''' <summary>
        ''' Has the subscription been successfully established?
        ''' </summary>
        Private _subscriptionEstablished As Boolean

    End Class

    ''' <summary>
    ''' Builds outgoing frames: a 20-character ASCII header, optional data, then a NUL terminator.
    ''' </summary>
    Public Module AcopCommand
        Public Function FromCommand(mid As Integer, revision As Integer) As Byte()
            Return FromData(mid, revision, Nothing)
        End Function

        Public Function FromCommand(mid As Integer, revision As Integer, sequence As Integer) As Byte()
            Return FromData(mid, revision, sequence, Nothing)
        End Function

        Public Function FromData(mid As Integer, revision As Integer, data As String) As Byte()
            ' Sequence 0 is encoded as a blank sequence field.
            Return FromData(mid, revision, 0, data)
        End Function

        Public Function FromData(mid As Integer, revision As Integer, sequence As Integer, data As String) As Byte()
            Dim sb As New StringBuilder()
            ' The length counts the 20 header characters plus the data, but not the trailing NUL.
            ' Example: 9 data characters give "0029". The field stays four digits only up to 9999.
            sb.Append((If(data Is Nothing, 0, data.Length) + 20).ToString("0000", CultureInfo.InvariantCulture))
            ' Example: MID 1 is written as "0001"; MIDs above 9999 widen the field and shift every
            ' later position.
            sb.Append(mid.ToString("0000", CultureInfo.InvariantCulture))
            sb.Append(revision.ToString("000", CultureInfo.InvariantCulture))
            ' Positions 11 to 15 are blank. AcopCommandOverlay reads position 11 as the
            ' acknowledge flag, and there a blank means acknowledgement is required.
            sb.Append(" "c, 5)
            ' Positions 16 and 17 hold the sequence; the overlay reads two spaces back as 0. This
            ' ToString call has no culture argument, unlike the other fields.
            sb.Append(If(sequence = 0, "  ", sequence.ToString("00")))
            ' Positions 18 and 19 are blank, so the header totals 4 + 4 + 3 + 5 + 2 + 2 = 20
            ' characters.
            sb.Append(" "c, 2)
            If Not String.IsNullOrEmpty(data) Then sb.Append(data)
            ' The NUL terminator is not included in the length field.
            sb.Append(Convert.ToChar(0))
            ' ASCII encoding turns any non-ASCII character in the data into "?".
            Return Encoding.ASCII.GetBytes(sb.ToString())
        End Function
    End Module
End Namespace
