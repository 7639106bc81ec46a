' Navigates the current item of the CollectionView in DataContext. A text box shows the current
' position plus Offset and is refreshed on each CurrentChanged of that view, and typing a valid
' number moves the view. The first, previous, next and last commands move the view found in the
' DataContext of the element that raised them.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace View
Partial Friend Class RecordSlider
    Inherits UserControl

    Public Shared ReadOnly OffsetProperty As DependencyProperty _
        = DependencyProperty.Register("Offset", GetType(Integer), GetType(RecordSlider), _
                                      New PropertyMetadata(1))

    Public Sub New()
        InitializeComponent()
    End Sub
    
    Public Property Offset As Integer
        Get
            Return GetValue(OffsetProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(OffsetProperty, value)
        End Set
    End Property

    Private Sub RecordSlider_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

        Dim oldValue As CollectionView = TryCast(e.OldValue, CollectionView)

        ' Detaching from the old view keeps it from updating the text once the control shows
        ' another view. The new view is shown at once instead of on its next change.
        If Not oldValue Is Nothing Then
            RemoveHandler oldValue.CurrentChanged, AddressOf CurrentItemChanged
        End If

        Dim newValue As CollectionView = TryCast(e.NewValue, CollectionView)

        If Not newValue Is Nothing Then
            AddHandler newValue.CurrentChanged, AddressOf CurrentItemChanged
            CurrentItemChanged(Me, Nothing)
        End If

    End Sub

    Private Sub CurrentItemChanged(sender As Object, e As EventArgs)

        Dim view As CollectionView = TryCast(Me.DataContext, CollectionView)

        If Not view Is Nothing Then
            ' For example, position 2 with Offset 1 shows 3. Setting the text also raises
            ' txtPosition_TextChanged.
            txtPosition.Text = (view.CurrentPosition + Offset).ToString()
        End If

    End Sub

    Private Sub txtPosition_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtPosition.TextChanged

        Dim view As CollectionView = TryCast(Me.DataContext, CollectionView)

        Dim pos As Integer

        If (Not view Is Nothing) AndAlso Integer.TryParse(txtPosition.Text, pos) Then
            ' Converts the text back to a zero-based position and ignores values outside the view.
            ' For example, with Offset 1 and 5 items, only 1 to 5 move the view, and text that is
            ' not a number is ignored.
            pos -= Offset
            If pos >= 0 AndAlso pos < view.Count Then view.MoveCurrentToPosition(pos)
        End If

    End Sub

    Private Sub CanGoToPreviousTool(sender As Object, e As Input.CanExecuteRoutedEventArgs)

        ' DirectCast requires the source to be a FrameworkElement whose DataContext is a
        ' CollectionView or Nothing.
        Dim view As CollectionView = DirectCast(DirectCast(e.OriginalSource, FrameworkElement).DataContext, CollectionView)
        e.CanExecute = (Not view Is Nothing) AndAlso (view.CurrentPosition > 0)

    End Sub

    Private Sub CanGoToNextTool(sender As Object, e As Input.CanExecuteRoutedEventArgs)

        Dim view As CollectionView = DirectCast(DirectCast(e.OriginalSource, FrameworkElement).DataContext, CollectionView)
        ' Disabled on the last item. For example, with 5 items, position 4 fails the test 4 < 4.
        e.CanExecute = (Not view Is Nothing) AndAlso (view.CurrentPosition < view.Count - 1)

    End Sub

    Private Sub GoToFirstTool(sender As Object, e As Input.ExecutedRoutedEventArgs)

        Dim view As CollectionView = DirectCast(DirectCast(e.OriginalSource, FrameworkElement).DataContext, CollectionView)

        If Not view Is Nothing Then view.MoveCurrentToFirst()

    End Sub

    Private Sub GoToNextTool(sender As Object, e As Input.ExecutedRoutedEventArgs)

        Dim view As CollectionView = DirectCast(DirectCast(e.OriginalSource, FrameworkElement).DataContext, CollectionView)

        If Not view Is Nothing Then view.MoveCurrentToNext()

    End Sub

    Private Sub GoToPreviousTool(sender As Object, e As Input.ExecutedRoutedEventArgs)

        Dim view As CollectionView = DirectCast(DirectCast(e.OriginalSource, FrameworkElement).DataContext, CollectionView)

        If Not view Is Nothing Then view.MoveCurrentToPrevious()

    End Sub

    Private Sub GoToLastTool(sender As Object, e As Input.ExecutedRoutedEventArgs)

        Dim view As CollectionView = DirectCast(DirectCast(e.OriginalSource, FrameworkElement).DataContext, CollectionView)

        If Not view Is Nothing Then view.MoveCurrentToLast()

    End Sub

End Class
End Namespace
