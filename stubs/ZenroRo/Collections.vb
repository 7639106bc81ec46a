' Stands in for the vendor library ZenroRo (alias CeElectronics): namespace ZenroRo.Collections.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel

Namespace ZenroRo.Collections

    Public Class ItemPropertyChangedEventArgs
        Inherits PropertyChangedEventArgs

        Public Sub New(propertyName As String)
            MyBase.New(propertyName)
        End Sub
    End Class

    ''' <summary>Forwards PropertyChanged of contained items as ItemPropertyChanged (sender = the item).</summary>
    Friend NotInheritable Class ItemWatcher
        Private ReadOnly _raise As Action(Of Object, ItemPropertyChangedEventArgs)

        Public Sub New(raise As Action(Of Object, ItemPropertyChangedEventArgs))
            _raise = raise
        End Sub

        Public Sub Watch(item As Object, watching As Boolean)
            Dim n = TryCast(item, INotifyPropertyChanged)
            If n Is Nothing Then Return
            If watching Then AddHandler n.PropertyChanged, AddressOf OnItemChanged Else RemoveHandler n.PropertyChanged, AddressOf OnItemChanged
        End Sub

        Private Sub OnItemChanged(sender As Object, e As PropertyChangedEventArgs)
            _raise(sender, New ItemPropertyChangedEventArgs(e.PropertyName))
        End Sub
    End Class

    ''' <summary>Observable collection that also reports property changes of its items.</summary>
    Public Class NotifyObservableCollection(Of T)
        Inherits ObservableCollection(Of T)

        Private ReadOnly _watcher As New ItemWatcher(Sub(s, e) RaiseEvent ItemPropertyChanged(s, e))

        Public Event ItemPropertyChanged As EventHandler(Of ItemPropertyChangedEventArgs)

        Protected Overrides Sub InsertItem(index As Integer, item As T)
            _watcher.Watch(item, True)
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As T)
            _watcher.Watch(Me(index), False)
            _watcher.Watch(item, True)
            MyBase.SetItem(index, item)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            _watcher.Watch(Me(index), False)
            MyBase.RemoveItem(index)
        End Sub

        Protected Overrides Sub ClearItems()
            For Each entry In Me
                _watcher.Watch(entry, False)
            Next
            MyBase.ClearItems()
        End Sub
    End Class

    ''' <summary>Fixed read-only list (IList and IList(Of T)) that reports property changes of its items.</summary>
    Public Class FixedNotifyCollection(Of T)
        Inherits ReadOnlyCollection(Of T)

        Public Event ItemPropertyChanged As EventHandler(Of ItemPropertyChangedEventArgs)

        Public Sub New(source As IEnumerable(Of T))
            MyBase.New(source.ToList())
            Dim watcher As New ItemWatcher(Sub(s, e) RaiseEvent ItemPropertyChanged(s, e))
            For Each entry In Me
                watcher.Watch(entry, True)
            Next
        End Sub
    End Class

    Public Class FixedNotifyReadOnlyCollection(Of T)
        Inherits FixedNotifyCollection(Of T)

        Public Sub New(source As IEnumerable(Of T))
            MyBase.New(source)
        End Sub
    End Class

    Public NotInheritable Class FixedNotifyReadOnlyCollection
        ''' <summary>Creates count items with factory(0) .. factory(count - 1).</summary>
        Public Shared Function Create(Of T)(count As Integer, factory As Func(Of Integer, T)) As FixedNotifyReadOnlyCollection(Of T)
            Return New FixedNotifyReadOnlyCollection(Of T)(Enumerable.Range(0, count).Select(factory))
        End Function
    End Class

    ''' <summary>Observable collection whose size is fixed by the array it is created from; items may be replaced.</summary>
    Public Class FixedObservableCollection(Of T)
        Inherits ObservableCollection(Of T)

        Public Sub New(items As T())
            MyBase.New(items)
        End Sub

        ''' <summary>Copies source element by element into the existing slots.</summary>
        Public Sub CopyFrom(source As IEnumerable(Of T))
            Dim i = 0
            For Each entry In source.ToList()
                If i >= Count Then Exit For
                Me(i) = entry
                i += 1
            Next
        End Sub
    End Class

    ''' <summary>Keeps selector(item) for every item of an observable source, position by position.</summary>
    Public Class MirrorObservableCollection(Of TSrc, TDst)
        Inherits ObservableCollection(Of TDst)

        Private ReadOnly _source As IEnumerable(Of TSrc)
        Private ReadOnly _selector As Func(Of TSrc, TDst)

        Friend Sub New(source As IEnumerable(Of TSrc), selector As Func(Of TSrc, TDst))
            MyBase.New(source.Select(selector))
            _source = source
            _selector = selector
            AddHandler DirectCast(source, INotifyCollectionChanged).CollectionChanged, AddressOf OnSourceChanged
        End Sub

        Private Sub OnSourceChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            If e.Action = NotifyCollectionChangedAction.Move Then
                MoveItem(e.OldStartingIndex, e.NewStartingIndex)
            ElseIf e.Action = NotifyCollectionChangedAction.Reset OrElse (e.OldItems IsNot Nothing AndAlso e.OldStartingIndex < 0) OrElse (e.NewItems IsNot Nothing AndAlso e.NewStartingIndex < 0) Then
                ClearItems()
                For Each entry In _source
                    Add(_selector(entry))
                Next
            Else
                If e.OldItems IsNot Nothing Then
                    For i = 1 To e.OldItems.Count
                        RemoveItem(e.OldStartingIndex)
                    Next
                End If
                If e.NewItems IsNot Nothing Then
                    For i = 0 To e.NewItems.Count - 1
                        InsertItem(e.NewStartingIndex + i, _selector(DirectCast(e.NewItems(i), TSrc)))
                    Next
                End If
            End If
        End Sub
    End Class

    Public NotInheritable Class MirrorObservableCollection
        Public Shared Function Create(Of TSrc, TDst, TColl As {IEnumerable(Of TSrc), INotifyCollectionChanged})(source As TColl, selector As Func(Of TSrc, TDst)) As MirrorObservableCollection(Of TSrc, TDst)
            Return New MirrorObservableCollection(Of TSrc, TDst)(source, selector)
        End Function
    End Class

End Namespace
