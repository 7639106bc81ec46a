' Code-behind for editing device groups, where the DataContext is a collection view of groups and
' its current item is the group being edited. Reading or writing a single group is passed to the
' Application as a group operation. A command pair adds or removes group parameters. Each Can
' handler repeats the guards of its Execute handler, and the Execute handlers check them again
' before changing the group's parameter list.
Imports System.Windows
Imports System.Windows.Controls.Primitives

Namespace View
''' <summary>
''' Interaction logic for GroupEditView.xaml
''' </summary>
Friend NotInheritable Class GroupEditView
    Private ReadOnly _app As Application = Application.Current

    Private Sub ReadGroup(sender As Object, e As RoutedEventArgs)
        Dim lcv As System.Windows.Data.CollectionView = TryCast(DataContext, System.Windows.Data.CollectionView)
        Dim device As Model.Device = TryCast(_app.CurrentDevice, Model.Device)
        If lcv IsNot Nothing AndAlso device IsNot Nothing Then
            ' The operation gets a one-based group number while the device's list is indexed from
            ' zero, so the item at position 1 is read as group 2 into device.Groups(1).
            _app.ReadSingleItem(1, New RCP.ReadGroupOperation(_app.CurrentDeviceContext, lcv.CurrentPosition + 1, device), device.Groups(lcv.CurrentPosition), lcv.CurrentPosition)
        End If
    End Sub

    Private Sub WriteGroup(sender As Object, e As RoutedEventArgs)
        Dim lcv As System.Windows.Data.CollectionView = TryCast(DataContext, System.Windows.Data.CollectionView)
        If lcv IsNot Nothing Then
            Dim group As Model.Group = TryCast(lcv.CurrentItem, Model.Group)
            If group IsNot Nothing Then
                ' Only the current group is sent, not the whole device.
                _app.WriteSingleItem(1, "Group", New RCP.WriteGroupOperation(_app.CurrentDeviceContext, group))
            End If
        End If
    End Sub

    Private Sub OnAddParameter(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim lcv As System.Windows.Data.CollectionView = TryCast(DataContext, System.Windows.Data.CollectionView)
        If lcv IsNot Nothing Then
            Dim group As Model.Group = TryCast(lcv.CurrentItem, Model.Group)
            ' When the group is already at its maximum, the add is ignored, matching
            ' CanAddParameter.
            If group Is Nothing OrElse group.Parameters.Count = Model.Group.MaxNumberOfParameters Then Exit Sub
            Dim param As Model.Parameter = TryCast(e.Parameter, Model.Parameter)
            If param IsNot Nothing Then
                ' Wraps the parameter in a new GroupParameter, taking its Batch value as the
                ' initial batch for this group.
                group.Parameters.Add(New Model.GroupParameter() With {.Parameter = param, .Batch = param.Batch})
            End If
        End If
    End Sub

    Private Sub OnCanAddParameter(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = CanAddParameter(e.Parameter)
    End Sub

    Private Function CanAddParameter(parameter As Object) As Boolean
        Dim lcv As System.Windows.Data.CollectionView = TryCast(DataContext, System.Windows.Data.CollectionView)
        If lcv Is Nothing Then
            Return False
        Else
            Dim group As Model.Group = TryCast(lcv.CurrentItem, Model.Group)
            If group Is Nothing OrElse group.Parameters.Count = Model.Group.MaxNumberOfParameters Then Return False
            ' Only a Parameter can be added, while removal expects the GroupParameter wrapper
            ' created on add.
            Return TypeOf parameter Is Model.Parameter
        End If
    End Function

    Private Sub OnRemoveParameter(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim lcv As System.Windows.Data.CollectionView = TryCast(DataContext, System.Windows.Data.CollectionView)
        If lcv IsNot Nothing Then
            Dim group As Model.Group = TryCast(lcv.CurrentItem, Model.Group)
            If group Is Nothing OrElse group.Parameters.Count = 0 Then Exit Sub
            Dim param As Model.GroupParameter = TryCast(e.Parameter, Model.GroupParameter)
            If param IsNot Nothing Then
                ' The command parameter must be the GroupParameter entry taken from this group's
                ' list.
                group.Parameters.Remove(param)
            End If
        End If
    End Sub

    Private Sub OnCanRemoveParameter(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = CanRemoveParameter(e.Parameter)
    End Sub

    Private Function CanRemoveParameter(parameter As Object) As Boolean
        Dim lcv As System.Windows.Data.CollectionView = TryCast(DataContext, System.Windows.Data.CollectionView)
        If lcv Is Nothing Then
            Return False
        Else
            Dim group As Model.Group = TryCast(lcv.CurrentItem, Model.Group)
            If group Is Nothing OrElse group.Parameters.Count = 0 Then Return False
            Return TypeOf parameter Is Model.GroupParameter
        End If
    End Function

End Class
End Namespace
