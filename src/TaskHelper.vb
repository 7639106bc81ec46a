' Runs an asynchronous for-loop over tasks. The predicate is tested on a value, then the iteration
' task runs, and only after it finishes is the step applied and the predicate tested again, so
' iterations never overlap. The second overload passes each iteration's result into the step and
' produces a final value from a callback once the loop stops.
Imports ZenroRo.Extensions

Friend Module TaskHelper

#Region "Task Loop with Result"
    Public Function TaskFor(Of T)(seed As T, predicate As Func(Of T, Boolean), [step] As Func(Of T, T), iteration As Func(Of T, Task)) As Task
        If predicate Is Nothing Then Throw New ArgumentNullException(NameOf(predicate))
        If [step] Is Nothing Then Throw New ArgumentNullException(NameOf([step]))
        If iteration Is Nothing Then Throw New ArgumentNullException(NameOf(iteration))
        ' If the predicate rejects the seed, the result is the same Return task used when a
        ' loop ends normally.
        If Not predicate(seed) Then Return ZenroRo.Extensions.TaskExtensions.[Return](Of Object)(Nothing)

        ' The variable is declared before it is assigned so the lambda can call itself, and each
        ' call chains the next iteration as a continuation instead of blocking. For seed 0,
        ' predicate i < 3 and step i + 1, the iteration runs for 0, 1 and 2; then 3 fails the
        ' predicate and the chain ends.
        Dim loopTask As Func(Of T, Task) = Nothing
        loopTask = Function(current) iteration(current).Then(Function()
                                                                 Dim [next] = [step](current)
                                                                 If predicate([next]) Then Return loopTask([next])
                                                                 Return ZenroRo.Extensions.TaskExtensions.[Return](Of Object)(Nothing)
                                                             End Function)

        Return loopTask(seed)
    End Function

    Public Function TaskFor(Of T, TIteration, TResult)(seed As T, predicate As Func(Of T, Boolean), [step] As Func(Of T, TIteration, T), iteration As Func(Of T, Task(Of TIteration)), result As Func(Of TResult)) As Task(Of TResult)
        If predicate Is Nothing Then Throw New ArgumentNullException(NameOf(predicate))
        If [step] Is Nothing Then Throw New ArgumentNullException(NameOf([step]))
        If iteration Is Nothing Then Throw New ArgumentNullException(NameOf(iteration))
        If result Is Nothing Then Throw New ArgumentNullException(NameOf(result))
        If Not predicate(seed) Then Return ZenroRo.Extensions.TaskExtensions.[Return](result())

        Dim loopTask As Func(Of T, Task) = Nothing
        loopTask = Function(current) iteration(current).Then(Function(iterResult)
                                                                 Dim [next] = [step](current, iterResult)
                                                                 If predicate([next]) Then Return loopTask([next])
                                                                 Return ZenroRo.Extensions.TaskExtensions.[Return](Of Object)(Nothing)
                                                             End Function)

        ' result is called only after the whole chain completes, so it can read state that the
        ' iterations changed; when the seed fails the predicate, it is called at once instead.
        Return loopTask(seed).Then(Function() ZenroRo.Extensions.TaskExtensions.[Return](result()))
    End Function
#End Region

End Module
