' Stands in for the vendor library ZenroRo (alias CeElectronics): namespaces ZenroRo.Reactive and
' ZenroRo.Reactive.Communication (packet framing, protocol operations, TCP transceiver).
Imports System.Net
Imports System.Net.Sockets
Imports System.Reactive.Disposables
Imports System.Reactive.Linq
Imports System.Reactive.Subjects
Imports System.Threading

Namespace ZenroRo.Reactive

    Public Enum WindowState
        Pending
        Erratic
        Complete
        InProgress = Pending
        [Error] = Erratic
        Completed = Complete
    End Enum

End Namespace

Namespace ZenroRo.Reactive.Communication

    ''' <summary>Frames a byte stream into packets.</summary>
    Public Interface IPacketizer
        Function IsPacketStart(value As Byte) As Boolean
        Function PacketState(buffer As IList(Of Byte)) As ZenroRo.Reactive.WindowState
    End Interface

    Public NotInheritable Class Packetizer
        Friend ReadOnly Framer As IPacketizer

        Private Sub New(framer As IPacketizer)
            Me.Framer = framer
        End Sub

        Public Shared Function FromList(p As IPacketizer) As Packetizer
            Return New Packetizer(p)
        End Function
    End Class

    Public Interface IProtocolOperation(Of T)
        ReadOnly Property Packetizer As Packetizer
        ReadOnly Property MaxTries As Integer
        ReadOnly Property Timeout As TimeSpan
        Function Execute(methods As IProtocolOperationMethods) As IObservable(Of T)
        Function CheckResponse(command As Byte(), response As Byte()) As Boolean
    End Interface

    Public Interface IProtocolOperationMethods
        ''' <summary>Sends the frame; resolves with the first packet the operation's CheckResponse accepts.</summary>
        Function SendCommand(command As Byte(), ct As CancellationToken) As Task(Of Byte())
        ''' <summary>Sends without waiting for a reply.</summary>
        Sub WriteData(data As Byte())
        ''' <summary>Packets no pending command accepted.</summary>
        ReadOnly Property UnsolicitedPackets As IObservable(Of Byte())
        Function ExecuteNestedOperation(Of T)(op As IProtocolOperation(Of T)) As IObservable(Of T)
    End Interface

    Public MustInherit Class ProtocolOperationBase(Of T)
        Implements IProtocolOperation(Of T)

        Public MustOverride ReadOnly Property Packetizer As Packetizer Implements IProtocolOperation(Of T).Packetizer

        Public Property MaxTries As Integer = 3 Implements IProtocolOperation(Of T).MaxTries

        Public Property Timeout As TimeSpan = TimeSpan.FromSeconds(3) Implements IProtocolOperation(Of T).Timeout

        Public Overridable Function CheckResponse(command() As Byte, response() As Byte) As Boolean Implements IProtocolOperation(Of T).CheckResponse
            Return True
        End Function

        Protected MustOverride Function Execute(methods As IProtocolOperationMethods, cancellationToken As CancellationToken, progress As Action(Of T)) As Task

        ''' <summary>
        ''' Cold: each subscription runs Execute with a token cancelled on unsubscribe. Success or
        ''' cancellation completes; a fault ends with the unwrapped exception.
        ''' </summary>
        Private Function ExecuteObservable(methods As IProtocolOperationMethods) As IObservable(Of T) Implements IProtocolOperation(Of T).Execute
            Return Observable.Create(Of T)(Function(obs)
                                               Dim cts As New CancellationTokenSource()
                                               Dim running As Task
                                               Try
                                                   running = Execute(methods, cts.Token, AddressOf obs.OnNext)
                                               Catch ex As Exception
                                                   running = Task.FromException(ex)
                                               End Try
                                               running.ContinueWith(
                                                   Sub(task)
                                                       If task.IsFaulted Then obs.OnError(Unwrap(task.Exception)) Else obs.OnCompleted()
                                                   End Sub, TaskContinuationOptions.ExecuteSynchronously)
                                               Return Disposable.Create(AddressOf cts.Cancel)
                                           End Function)
        End Function

        Private Shared Function Unwrap(ex As AggregateException) As Exception
            Dim flat = ex.Flatten()
            Return If(flat.InnerExceptions.Count = 1, flat.InnerExceptions(0), flat)
        End Function
    End Class

    ''' <summary>TCP endpoint; connects lazily and again after a failure.</summary>
    Public NotInheritable Class SocketIO
        Private ReadOnly _socketFactory As Func(Of Socket)
        Private ReadOnly _endPoint As IPEndPoint
        Private ReadOnly _connectGate As New SemaphoreSlim(1, 1)
        Private ReadOnly _sendGate As New SemaphoreSlim(1, 1)
        Private _socket As Socket
        Private _closed As Boolean
        Friend Receiver As Action(Of Byte(), Integer)

        Public Sub New(socketFactory As Func(Of Socket), endPoint As IPEndPoint)
            _socketFactory = socketFactory
            _endPoint = endPoint
        End Sub

        Friend Async Function ConnectAsync() As Task(Of Socket)
            Await _connectGate.WaitAsync().ConfigureAwait(False)
            Try
                If _closed Then Throw New ObjectDisposedException(NameOf(SocketIO))
                If _socket Is Nothing Then
                    Dim s = _socketFactory()
                    Try
                        Await s.ConnectAsync(_endPoint).ConfigureAwait(False)
                    Catch
                        s.Dispose()
                        Throw
                    End Try
                    _socket = s
                    Dim receiving = ReceiveAsync(s)
                End If
                Return _socket
            Finally
                _connectGate.Release()
            End Try
        End Function

        Friend Async Function SendAsync(data As Byte()) As Task
            Dim s = Await ConnectAsync().ConfigureAwait(False)
            Await _sendGate.WaitAsync().ConfigureAwait(False)
            Try
                Await s.SendAsync(New ArraySegment(Of Byte)(data), SocketFlags.None).ConfigureAwait(False)
            Catch
                Drop(s)
                Throw
            Finally
                _sendGate.Release()
            End Try
        End Function

        Private Async Function ReceiveAsync(s As Socket) As Task
            Dim buffer(4095) As Byte
            Try
                Do
                    Dim count = Await s.ReceiveAsync(New ArraySegment(Of Byte)(buffer), SocketFlags.None).ConfigureAwait(False)
                    If count = 0 Then Exit Do
                    Receiver?.Invoke(buffer, count)
                Loop
            Catch ex As Exception
            End Try
            Drop(s)
        End Function

        Private Sub Drop(s As Socket)
            Interlocked.CompareExchange(_socket, Nothing, s)
            s.Dispose()
        End Sub

        Friend Sub Close()
            _closed = True
            Dim s = Interlocked.Exchange(_socket, Nothing)
            If s IsNot Nothing Then s.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Runs protocol operations over one SocketIO, one at a time. Received bytes are framed with
    ''' the packetizer of the innermost running operation and offered to the pending commands,
    ''' innermost operation first; packets nobody accepts go to UnsolicitedPackets.
    ''' </summary>
    Public NotInheritable Class ProtocolTransceiver
        Implements IDisposable

        Private ReadOnly _io As SocketIO
        Private ReadOnly _gate As New SemaphoreSlim(1, 1)
        Private ReadOnly _sync As New Object()
        Private ReadOnly _running As New List(Of Methods)()
        Private ReadOnly _window As New List(Of Byte)()
        Private _windowFramer As IPacketizer
        Private ReadOnly _unsolicited As New Subject(Of Byte())()

        Public Sub New(io As SocketIO)
            _io = io
            io.Receiver = AddressOf OnReceived
        End Sub

        Public Function PerformOperationAsync(Of T)(op As IProtocolOperation(Of T)) As IObservable(Of T)
            Return Observable.Create(Of T)(Function(obs)
                                               Dim cts As New CancellationTokenSource()
                                               Dim running As New SingleAssignmentDisposable()
                                               Dim started = StartAsync(op, obs, cts.Token, running)
                                               Return New CompositeDisposable(Disposable.Create(AddressOf cts.Cancel), running)
                                           End Function)
        End Function

        Private Async Function StartAsync(Of T)(op As IProtocolOperation(Of T), obs As IObserver(Of T), ct As CancellationToken, running As SingleAssignmentDisposable) As Task
            Try
                Await _gate.WaitAsync(ct).ConfigureAwait(False)
            Catch ex As OperationCanceledException
                Return
            End Try
            Dim release = Disposable.Create(Sub() _gate.Release())
            Try
                Await _io.ConnectAsync().ConfigureAwait(False)
            Catch ex As Exception
                release.Dispose()
                obs.OnError(ex)
                Return
            End Try
            If ct.IsCancellationRequested Then
                release.Dispose()
            Else
                running.Disposable = Observable.Using(Function() release, Function(r) Run(op)).Subscribe(obs)
            End If
        End Function

        Private Function Run(Of T)(op As IProtocolOperation(Of T)) As IObservable(Of T)
            Return Observable.Using(Function() New Methods(Me, op.Packetizer.Framer, AddressOf op.CheckResponse, op.Timeout, op.MaxTries),
                                    Function(m) op.Execute(m))
        End Function

        Private Sub OnReceived(data As Byte(), count As Integer)
            SyncLock _sync
                Dim packets As New List(Of Byte())
                Dim current = _running.LastOrDefault()
                If current Is Nothing Then Return
                Dim framer = current.Framer
                If framer IsNot _windowFramer Then
                    _window.Clear()
                    _windowFramer = framer
                End If
                For i = 0 To count - 1
                    If _window.Count = 0 AndAlso Not framer.IsPacketStart(data(i)) Then Continue For
                    _window.Add(data(i))
                    If _window.Count < 2 Then Continue For
                    Dim state As ZenroRo.Reactive.WindowState
                    Try
                        state = framer.PacketState(_window)
                    Catch ex As Exception
                        state = ZenroRo.Reactive.WindowState.Erratic
                    End Try
                    If state = ZenroRo.Reactive.WindowState.Complete Then packets.Add(_window.ToArray())
                    If state <> ZenroRo.Reactive.WindowState.Pending Then _window.Clear()
                Next
                For Each packet In packets
                    If Not _running.ToArray().Reverse().Any(Function(m) m.Offer(packet)) Then _unsolicited.OnNext(packet)
                Next
            End SyncLock
        End Sub

        Private Async Function SendCommandAsync(m As Methods, command As Byte(), ct As CancellationToken) As Task(Of Byte())
            ct.ThrowIfCancellationRequested()
            Dim reply As New TaskCompletionSource(Of Byte())(command, TaskCreationOptions.RunContinuationsAsynchronously)
            SyncLock _sync
                m.Pending.Add(reply)
            End SyncLock
            Try
                Using ct.Register(Sub() reply.TrySetCanceled(ct))
                    For attempt = 1 To Math.Max(1, m.MaxTries)
                        Await _io.SendAsync(command).ConfigureAwait(False)
                        If Await Task.WhenAny(reply.Task, Task.Delay(m.Timeout)).ConfigureAwait(False) Is reply.Task Then
                            Return Await reply.Task.ConfigureAwait(False)
                        End If
                    Next
                End Using
            Finally
                SyncLock _sync
                    m.Pending.Remove(reply)
                End SyncLock
            End Try
            Throw New TimeoutException("The device did not respond.")
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _io.Close()
        End Sub

        ''' <summary>One running (possibly nested) operation: its framing, matching and pending commands.</summary>
        Private NotInheritable Class Methods
            Implements IProtocolOperationMethods, IDisposable

            Private ReadOnly _owner As ProtocolTransceiver
            Friend ReadOnly Framer As IPacketizer
            Friend ReadOnly Check As Func(Of Byte(), Byte(), Boolean)
            Friend ReadOnly Timeout As TimeSpan
            Friend ReadOnly MaxTries As Integer
            Friend ReadOnly Pending As New List(Of TaskCompletionSource(Of Byte()))()

            Public Sub New(owner As ProtocolTransceiver, framer As IPacketizer, check As Func(Of Byte(), Byte(), Boolean), timeout As TimeSpan, maxTries As Integer)
                _owner = owner
                Me.Framer = framer
                Me.Check = check
                Me.Timeout = timeout
                Me.MaxTries = maxTries
                SyncLock owner._sync
                    owner._running.Add(Me)
                End SyncLock
            End Sub

            ''' <summary>Completes the first pending command whose check accepts the packet (or throws).</summary>
            Friend Function Offer(packet As Byte()) As Boolean
                For Each reply In Pending.ToArray()
                    Try
                        If Check(DirectCast(reply.Task.AsyncState, Byte()), packet) AndAlso reply.TrySetResult(packet) Then Return True
                    Catch ex As Exception
                        If reply.TrySetException(ex) Then Return True
                    End Try
                Next
                Return False
            End Function

            Public Function SendCommand(command As Byte(), ct As CancellationToken) As Task(Of Byte()) Implements IProtocolOperationMethods.SendCommand
                Return _owner.SendCommandAsync(Me, command, ct)
            End Function

            Public Sub WriteData(data As Byte()) Implements IProtocolOperationMethods.WriteData
                Dim sending = _owner._io.SendAsync(data)
            End Sub

            Public ReadOnly Property UnsolicitedPackets As IObservable(Of Byte()) Implements IProtocolOperationMethods.UnsolicitedPackets
                Get
                    Return _owner._unsolicited.AsObservable()
                End Get
            End Property

            Public Function ExecuteNestedOperation(Of T)(op As IProtocolOperation(Of T)) As IObservable(Of T) Implements IProtocolOperationMethods.ExecuteNestedOperation
                Return _owner.Run(op)
            End Function

            Public Sub Dispose() Implements IDisposable.Dispose
                SyncLock _owner._sync
                    _owner._running.Remove(Me)
                End SyncLock
            End Sub
        End Class
    End Class

End Namespace
