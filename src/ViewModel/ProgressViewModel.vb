Imports System.Windows
Imports System.Windows.Threading
Imports WELVANEX.Configurator.RCP

Namespace ViewModel
    ''' <summary>
    ''' Follows a stream of (item index, message) pairs; Nothing values are skipped. Close is
    ''' raised through the dispatcher, so other subscribers of a shared source see the completion
    ''' before the window closes and disposes this model.
    ''' </summary>
    Friend NotInheritable Class ProgressViewModel
        Inherits ViewModelBase
        Implements IDisposable

        ''' <summary>
        ''' Captured on the thread that constructs the model. Close is raised on this dispatcher
        ''' later.
        ''' </summary>
        Private ReadOnly _dispatcher As Dispatcher = Dispatcher.CurrentDispatcher
        Private ReadOnly _subscription As IDisposable
        Private _progress As Integer
        Private _message As String

        Public Event Close As EventHandler

        Public Sub New(progress As IObservable(Of Tuple(Of Integer, String)))
            If progress Is Nothing Then Throw New ArgumentNullException("progress")
            ' Subscribing in the constructor means a source that emits at once calls OnProgress
            ' before the caller can set Title, MinProgress, MaxProgress or Operation, or attach
            ' Close. OnProgress and OnError run on whatever thread the source uses; only Close is
            ' moved to the dispatcher.
            _subscription = progress.Subscribe(AddressOf OnProgress, AddressOf OnError, AddressOf OnCompleted)
        End Sub

        Public Property Title As String
        Public Property MinProgress As Integer
        Public Property MaxProgress As Integer
        Public Property IsCancelable As Boolean = True

        ''' <summary>
        ''' Disposed together with this model.
        ''' </summary>
        Public Property Operation As IDisposable

        Public ReadOnly Property Progress As Integer
            Get
                Return _progress
            End Get
        End Property

        Public ReadOnly Property Message As String
            Get
                Return _message
            End Get
        End Property

        ''' <summary>
        ''' For (3, "Writing jobs"), Progress becomes 3 and Message becomes "Writing jobs". Both
        ''' names are raised every time, even when nothing changed.
        ''' </summary>
        Private Sub OnProgress(value As Tuple(Of Integer, String))
            If value Is Nothing Then Return
            _progress = value.Item1
            _message = value.Item2
            OnPropertyChanged("Progress")
            OnPropertyChanged("Message")
        End Sub

        Private Sub OnError(ex As Exception)
            Dim failed = TryCast(ex, RcpOperationFailedException)
            Dim text = ex.Message
            ' For an RcpOperationFailedException, each inner message is added on its own line
            ' below the main message. Any other exception shows only its own Message.
            If failed IsNot Nothing Then
                text &= Environment.NewLine & String.Join(Environment.NewLine, failed.InnerExceptions.Select(Function(i) i.Message))
            End If
            ' MessageBox.Show blocks until the user closes it, so Close is queued only after that.
            MessageBox.Show(text, ZenroRo.PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            OnCompleted()
        End Sub

        Private Sub OnCompleted()
            ' BeginInvoke queues the event and returns at once. The handler runs later on the
            ' captured dispatcher, after the current OnCompleted or OnError call has returned.
            _dispatcher.BeginInvoke(New Action(Sub() RaiseEvent Close(Me, EventArgs.Empty)))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Unsubscribing comes first, so no more progress arrives before Operation, if one was
            ' set, is disposed.
            _subscription.Dispose()
            If Operation IsNot Nothing Then Operation.Dispose()
        End Sub
    End Class
End Namespace
