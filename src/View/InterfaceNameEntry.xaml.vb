' A control that shows a string collection starting at a chosen position, through a live read-only
' window rather than a copy. Setting Names or Start rebuilds NamesView as a new
' OffsetObservableCollection over Names, and changing Start first pushes the value into the
' OffsetConverter resource. The window reads and writes through to the base list. It listens to
' the base through the weak CollectionChangedEventManager and raises its own CollectionChanged
' with indexes shifted into window terms, so bound lists update without a rebuild.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Linq
Imports System.Windows

Namespace View

Friend Partial Class InterfaceNameEntry

    ''' <summary>
    ''' Assigning a different collection runs RefreshView and replaces NamesView. Adding to or
    ''' removing from the same collection is not a property change, so it reaches the view only
    ''' through the window's CollectionChanged.
    ''' </summary>
    Public Shared ReadOnly NamesProperty As DependencyProperty = DependencyProperty.Register("Names", GetType(ObservableCollection(Of String)), GetType(InterfaceNameEntry), New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf RefreshView)))

    ''' <summary>
    ''' Defaults to 0, so the window first shows every name. Each change runs UpdateStart.
    ''' </summary>
    Public Shared ReadOnly StartProperty As DependencyProperty = DependencyProperty.Register("Start", GetType(Integer), GetType(InterfaceNameEntry), New PropertyMetadata(0, New PropertyChangedCallback(AddressOf UpdateStart)))

    ''' <summary>
    ''' The key stays private so only this class can set NamesView. Outside code gets the read-only
    ''' NamesViewProperty below.
    ''' </summary>
    Private Shared ReadOnly NamesViewPropertyKey As DependencyPropertyKey = DependencyProperty.RegisterReadOnly("NamesView", GetType(IList(Of String)), GetType(InterfaceNameEntry), New PropertyMetadata(Nothing))

    Public Shared ReadOnly NamesViewProperty As DependencyProperty = NamesViewPropertyKey.DependencyProperty

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Public Property Names As ObservableCollection(Of String)
        Get
            Return CType(GetValue(NamesProperty), ObservableCollection(Of String))
        End Get
        Set(value As ObservableCollection(Of String))
            SetValue(NamesProperty, value)
        End Set
    End Property

    Public Property Start As Integer
        Get
            Return CInt(GetValue(StartProperty))
        End Get
        Set(value As Integer)
            SetValue(StartProperty, value)
        End Set
    End Property

    Public ReadOnly Property NamesView As IList(Of String)
        Get
            Return CType(GetValue(NamesViewProperty), IList(Of String))
        End Get
    End Property

    ''' <summary>
    ''' Serves changes to both Names and Start. It ignores e and reads both current values from the
    ''' control.
    ''' </summary>
    Private Shared Sub RefreshView(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim c = DirectCast(d, InterfaceNameEntry)
        ' A fresh view is built each time. Start must be from 0 to Names.Count, or the
        ' constructor throws.
        Dim v = If(c.Names Is Nothing, Nothing, New OffsetObservableCollection(Of String)(c.Names, c.Start))
        Call c.SetValue(NamesViewPropertyKey, v)
    End Sub

    Private Shared Sub UpdateStart(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The converter is updated before RefreshView so that it already holds the new Start when
        ' the rebuilt view is bound.
        TryCast(DirectCast(d, InterfaceNameEntry).TryFindResource("OffsetConv"), OffsetConverter).Start = CInt(e.NewValue)
        RefreshView(d, e)
    End Sub

    ''' <summary>
    ''' A fixed-offset view over an ObservableCollection: window index i is base index i + offset.
    ''' Only the indexer setter can change content.
    ''' </summary>
    Private NotInheritable Class OffsetObservableCollection(Of T)
        Implements IList(Of T)
        Implements INotifyCollectionChanged

        Public Sub New(base As ObservableCollection(Of T), offset As Integer)
            If base Is Nothing Then
                Throw New ArgumentNullException("base")
            End If
            ' An offset equal to Count is accepted, so the window may be empty when it is created.
            If offset < 0 OrElse offset > base.Count Then
                Throw New ArgumentOutOfRangeException("offset", "Offset must be non-negative and not greater than the length of the base.")
            End If

            _base = base
            _offset = offset

            ' The weak event manager keeps the base collection from holding each discarded window
            ' alive, since RefreshView creates a new one every time.
            CollectionChangedEventManager.AddHandler(base, AddressOf OnBaseCollectionChanged)
        End Sub

        Public ReadOnly Property Count As Integer Implements ICollection(Of T).Count
            Get
                ' Computed live from the base, so a base of 5 items with offset 2 gives 3.
                Return _base.Count - _offset
            End Get
        End Property

        Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of T).IsReadOnly
            Get
                Return _base.IsReadOnly
            End Get
        End Property

        Default Public Property Item(index As Integer) As T Implements IList(Of T).Item
            Get
                ' Window index 0 with offset 2 reads base index 2. Bounds are checked only by the
                ' base list.
                Return _base(index + _offset)
            End Get
            Set(value As T)
                ' The write lands in the base, whose Replace notification comes back through
                ' OnBaseCollectionChanged as a window Replace.
                _base(index + _offset) = value
            End Set
        End Property

        Public Sub Add(item As T) Implements ICollection(Of T).Add
            ' Changes to the window's size are refused. Size changes only when the base changes.
            Throw New NotSupportedException("Cannot add items to an offset collection.")
        End Sub

        Public Sub Clear() Implements ICollection(Of T).Clear
            Throw New NotSupportedException("Offset collection cannot be cleared.")
        End Sub

        Public Sub CopyTo(array() As T, arrayIndex As Integer) Implements ICollection(Of T).CopyTo
            ' Copies the window from its index 0, so arrayIndex + Count must fit in array.
            For i = 0 To Count - 1
                array(arrayIndex + i) = Me(i)
            Next
        End Sub

        Public Sub Insert(index As Integer, item As T) Implements IList(Of T).Insert
            Throw New NotSupportedException("Cannot insert items into an offset collection.")
        End Sub

        Public Sub RemoveAt(index As Integer) Implements IList(Of T).RemoveAt
            Throw New NotSupportedException("Cannot remove items from an offset collection.")
        End Sub

        Public Function Contains(item As T) As Boolean Implements ICollection(Of T).Contains
            ' IndexOf searches only the window, so any copy inside the window reports True.
            Return IndexOf(item) >= 0
        End Function

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            ' Skip enumerates the base lazily, so items added past the offset during enumeration
            ' can appear.
            Return _base.Skip(_offset).GetEnumerator
        End Function

        Public Function IndexOf(item As T) As Integer Implements IList(Of T).IndexOf
            ' With offset 2, base index 4 gives 2. A value that is not in the window gives -1.
            For i = _offset To _base.Count - 1
                If EqualityComparer(Of T).Default.Equals(_base(i), item) Then Return i - _offset
            Next
            Return -1
        End Function

        Public Function Remove(item As T) As Boolean Implements ICollection(Of T).Remove
            Throw New NotSupportedException("Cannot remove items from an offset collection.")
        End Function

        Private Function GetEnumerator2() As IEnumerator Implements IEnumerable.GetEnumerator
            ' The non-generic enumerator returns the same one as the generic method.
            Return GetEnumerator()
        End Function

        Private Sub OnBaseCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            ' Only Reset events and events whose starting index is at or past the offset are
            ' passed on. Their index is shifted into window terms, so with offset 2, old index 5
            ' becomes 3.
            Select Case e.Action
                Case NotifyCollectionChangedAction.Reset
                    RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
                Case NotifyCollectionChangedAction.Add
                    ' Base index 4 with offset 2 is raised as an Add at window index 2.
                    If e.NewStartingIndex >= _offset Then RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(e.Action, e.NewItems, e.NewStartingIndex - _offset))
                Case NotifyCollectionChangedAction.Remove
                    If e.OldStartingIndex >= _offset Then RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(e.Action, e.OldItems, e.OldStartingIndex - _offset))
                Case NotifyCollectionChangedAction.Replace
                    ' Replace keeps one position for old and new items, taken from
                    ' OldStartingIndex.
                    If e.OldStartingIndex >= _offset Then RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(e.Action, e.NewItems, e.OldItems, e.OldStartingIndex - _offset))
                Case NotifyCollectionChangedAction.Move
                    If e.OldStartingIndex >= _offset AndAlso e.NewStartingIndex >= _offset Then
                        ' The constructor takes the new index before the old. With offset 2, a
                        ' move from base 5 to 3 becomes window 3 to 1.
                        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(e.Action, e.OldItems, e.NewStartingIndex - _offset, e.OldStartingIndex - _offset))
                    ElseIf e.OldStartingIndex >= _offset OrElse e.NewStartingIndex >= _offset Then
                        ' When only one end lies inside the window, an item enters or leaves at
                        ' the boundary. A single Move can't describe that, so listeners get a
                        ' Reset.
                        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
                    End If
            End Select
        End Sub

        Public Event CollectionChanged As NotifyCollectionChangedEventHandler Implements INotifyCollectionChanged.CollectionChanged

        ''' <summary>
        ''' Held as IList for indexing. Notifications come from the ObservableCollection passed to
        ''' the constructor.
        ''' </summary>
        Private ReadOnly _base As IList(Of T)
        Private ReadOnly _offset As Integer
    End Class
End Class

End Namespace
