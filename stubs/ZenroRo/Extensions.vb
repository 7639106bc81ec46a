' Stands in for the vendor library ZenroRo (alias CeElectronics): namespace ZenroRo.Extensions.
Imports System.Reactive.Linq
Imports System.Runtime.CompilerServices
Imports System.Threading

Namespace ZenroRo.Extensions

    Public Module TaskExtensions

        ''' <summary>Runs f only after first succeeded; a fault or cancellation of first passes through.</summary>
        <Extension>
        Public Function [Then](Of T, TResult)(first As Task(Of T), f As Func(Of T, Task(Of TResult))) As Task(Of TResult)
            Return ThenResult(first, Function() f(first.Result))
        End Function

        <Extension>
        Public Function [Then](Of T)(first As Task(Of T), f As Func(Of T, Task)) As Task
            Return ThenCore(first, Function() f(first.Result))
        End Function

        <Extension>
        Public Function [Then](Of TResult)(first As Task, f As Func(Of Task(Of TResult))) As Task(Of TResult)
            Return ThenResult(first, f)
        End Function

        Private Function ThenResult(Of TResult)(first As Task, f As Func(Of Task(Of TResult))) As Task(Of TResult)
            Return first.ContinueWith(Function(a)
                                      If a.Status = TaskStatus.RanToCompletion Then Return f()
                                      If a.IsCanceled Then Return Canceled(Of TResult)()
                                      Dim tcs As New TaskCompletionSource(Of TResult)()
                                      tcs.SetException(a.Exception.InnerExceptions)
                                      Return tcs.Task
                                  End Function, CancellationToken.None, TaskContinuationOptions.ExecuteSynchronously, TaskScheduler.Default).Unwrap()
        End Function

        <Extension>
        Public Function [Then](first As Task, f As Func(Of Task)) As Task
            Return ThenCore(first, f)
        End Function

        Private Function ThenCore(first As Task, f As Func(Of Task)) As Task
            Return first.ContinueWith(Function(a) If(a.Status = TaskStatus.RanToCompletion, f(), a),
                                  CancellationToken.None, TaskContinuationOptions.ExecuteSynchronously, TaskScheduler.Default).Unwrap()
        End Function

        <Extension>
        Public Function [Return](Of T)(value As T) As Task(Of T)
            Return Task.FromResult(value)
        End Function

        <Extension>
        Public Function [Do](Of T)(first As Task(Of T), action As Action(Of T)) As Task
            Return ThenCore(first, Function()
                                   action(first.Result)
                                   Return Task.CompletedTask
                               End Function)
        End Function

        Public Function Faulted(Of T)(ex As Exception) As Task(Of T)
            Return Task.FromException(Of T)(ex)
        End Function

        Public Function Canceled(Of T)() As Task(Of T)
            Return Task.FromCanceled(Of T)(New CancellationToken(True))
        End Function

        ''' <summary>With no antecedent f runs now, otherwise after the antecedent succeeded.</summary>
        Public Function NowOrThen(Of TResult)(antecedent As Task, f As Func(Of Task(Of TResult))) As Task(Of TResult)
            Return ThenResult(If(antecedent, Task.CompletedTask), f)
        End Function

        <Extension>
        Public Function ToHexString(bytes As Byte()) As String
            Return Convert.ToHexString(bytes)
        End Function
    End Module

    Public Module ObservableExtensions

        ''' <summary>
        ''' Subscribes; each value goes to progress, completion succeeds the task, an error faults
        ''' it, and ct unsubscribes and cancels it.
        ''' </summary>
        <Extension>
        Public Function ToTaskWithProgress(Of T)(source As IObservable(Of T), ct As CancellationToken, progress As Action(Of T)) As Task
            Dim tcs As New TaskCompletionSource(Of Object)()
            Dim subscription = source.Subscribe(Sub(v) progress(v), Sub(ex) tcs.TrySetException(ex), Sub() tcs.TrySetResult(Nothing))
            ct.Register(Sub()
                            subscription.Dispose()
                            tcs.TrySetCanceled(ct)
                        End Sub)
            Return tcs.Task
        End Function

        <Extension>
        Public Function Left(Of L, R)(source As IObservable(Of Either(Of L, R))) As IObservable(Of L)
            Return source.Where(Function(e) e.IsLeft).Select(Function(e) e.LeftValue)
        End Function

        <Extension>
        Public Function Right(Of L, R)(source As IObservable(Of Either(Of L, R))) As IObservable(Of R)
            Return source.Where(Function(e) Not e.IsLeft).Select(Function(e) e.RightValue)
        End Function
    End Module

End Namespace
