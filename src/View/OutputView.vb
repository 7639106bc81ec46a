' Lays out the output positions of the selected board on the grid grdIo and lets the user assign,
' replace or clear outputs there. Sixteen placeholder buttons fill rows 1 to 16 of column 1. Each
' output view-model on the board gets a real button placed over them, and the placeholders it
' covers are collapsed. Clicking any button stores it in _currentSender and opens a popup; picking
' a field type builds an OutputField at that button's position, removes overlapping outputs on the
' same board from the device, then adds it. Reading and writing the whole I/O configuration run as
' application operations that report failures in message boxes.
Imports System.ComponentModel
Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.Model.Flash.IO
Imports WELVANEX.Configurator.Model.IO
Imports WELVANEX.Configurator.RCP
Imports WELVANEX.Configurator.ViewModel
Imports ZenroRo

Namespace View
Friend NotInheritable Class OutputView
    Inherits UserControl

    'Depend on named xaml resources
    Private ReadOnly _app As Application = DirectCast(System.Windows.Application.Current, Application)
    Private _vm As BoardViewModel
    ''' <summary>
    ''' Placeholder i stands for output position i + 1; all sixteen are created together by
    ''' EnsureNoneButtonsCreated.
    ''' </summary>
    Private ReadOnly _noneOutputs(15) As Button 'Buttons that display "none", disabled to indicate which positions are available
    Private ReadOnly _realButtons As New List(Of Button) 'The real IOs, i.e. not the "none" buttons
    ''' <summary>
    ''' Maps every button on the grid, placeholder or real, to its 1-based output position;
    ''' AddOutput and BinaryOutput look up the clicked button here, so any clickable button must be
    ''' registered.
    ''' </summary>
    Private ReadOnly _buttonIndexes As New Dictionary(Of Button, Integer)

    Private _currentSender As Button 'Which output button was clicked last, this output is selected if clicked button is deemed ok by user

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The device is wrapped in a new OutputViewModel for dpMain; any other data context clears
    ''' dpMain so no stale boards remain.
    ''' </summary>
    Private Sub OutputView_DataContextChanged(ByVal sender As System.Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged 'Pass in the device view-model as data context
        Dim device = TryCast(DataContext, DeviceViewModel)
        If device Is Nothing Then
            dpMain.DataContext = Nothing
            Return
        End If
        dpMain.DataContext = New OutputViewModel(device) 'View-model form device which houses a list of the boards (only FLASHv1 has an internal board but this is not represented here)
    End Sub

    Private Sub grdIo_DataContextChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles grdIo.DataContextChanged
        'grdIo's DataContext is set to the current BoardViewModel

        EnsureNoneButtonsCreated() 'Need these to size the grid before loading

        ' The handler must move from the old board's Items to the new one, or edits to a board no
        ' longer shown would still add and remove buttons here.
        Dim oldBoard = TryCast(e.OldValue, BoardViewModel) 'Detach list changed to prevent memory leak
        If oldBoard IsNot Nothing Then
            RemoveHandler oldBoard.Items.CollectionChanged, AddressOf BoardItemsChanged
        End If

        Dim board = TryCast(e.NewValue, BoardViewModel)
        _vm = board
        If board IsNot Nothing Then
            AddHandler board.Items.CollectionChanged, AddressOf BoardItemsChanged
        End If

        ' Real buttons belong to the old board and are discarded; the placeholders stay on the
        ' grid and are re-registered below because the index map was cleared.
        For Each btn In _realButtons
            grdIo.Children.Remove(btn)
        Next
        _realButtons.Clear()
        _buttonIndexes.Clear()

        ' For example _noneOutputs(0) maps to position 1 and _noneOutputs(15) to position 16.
        For i = 0 To _noneOutputs.Length - 1
            _buttonIndexes.Add(_noneOutputs(i), i + 1)
        Next

        'Update visibility of none buttons affected by previous internal I/O
        Dim conv = TryCast(FindResource("InternalVisConv"), InternalIoVisibilityConverter)

        ' Each placeholder is reset to visible before the converter decides, so one collapsed by
        ' the previous board's outputs reappears; placeholders are enabled only while a board is
        ' shown.
        For Each btn In _noneOutputs
            If Not grdIo.Children.Contains(btn) Then
                grdIo.Children.Add(btn)
            End If
            btn.Visibility = Visibility.Visible
            btn.IsEnabled = _vm IsNot Nothing
            btn.Visibility = conv.CalculateVisibility(board, btn)
        Next

        ' Real buttons are added after the placeholder reset so that AddIo's collapsing of covered
        ' placeholders is not undone.
        If board IsNot Nothing Then
            AddIo(board.Items)
        End If

        ' The visibility bindings are refreshed by hand once the new board and buttons are in
        ' place, since nothing else retriggers them here.
        For Each child In grdIo.Children
            'No trigger based binding for this non FrameworkElement control, this is to prevent default visibility from retringering on windows resize
            Dim expression = BindingOperations.GetBindingExpressionBase(CType(child, DependencyObject), VisibilityProperty)
            expression?.UpdateTarget()

        Next
    End Sub

    Private Sub IoView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        EnsureNoneButtonsCreated() 'If the I/O view is not initialised, the none buttons will not have been created 
    End Sub

    Private Sub EnsureNoneButtonsCreated()
        ' The first slot serves as a flag because all sixteen are filled in one pass.
        If _noneOutputs(0) Is Nothing Then
            For i = 0 To 15
                Dim btn = CreateIoSelectorButton(Nothing)
                btn.IsEnabled = False
                'Fine-tune: the visibility trigger seems to break the grid placement
                Grid.SetRow(btn, i + 1)
                Grid.SetColumn(btn, 1)
                grdIo.Children.Add(btn)
                _noneOutputs(i) = btn
            Next
        End If
    End Sub

    Private Sub BoardItemsChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
                AddIo(e.NewItems.Cast(Of IoViewModel))
            Case NotifyCollectionChangedAction.Remove
                RemoveIo(e.OldItems.Cast(Of IoViewModel))
            Case NotifyCollectionChangedAction.Replace
                RemoveIo(e.OldItems.Cast(Of IoViewModel))
                AddIo(e.NewItems.Cast(Of IoViewModel))
            Case NotifyCollectionChangedAction.Reset
                ' On Reset the removed items are not in the event args, so they are recovered from
                ' the real buttons' data contexts; ToList takes a copy because RemoveIo changes
                ' _realButtons.
                RemoveIo(_realButtons.Select(Function(b) DirectCast(b.DataContext, IoViewModel)).ToList)
        End Select
    End Sub

    Private Sub AddIo(items As IEnumerable(Of IoViewModel))
        ' A button sits on the row equal to its 1-based Position and hides the placeholders it
        ' spans: Position 3 with Size 4 collapses _noneOutputs(2) to _noneOutputs(5), i.e.
        ' positions 3 to 6.
        For Each io As IoViewModel In items.Where(Function(vm) vm.Type = IoType.Output)
            Dim btn = CreateIoSelectorButton(io)
            Grid.SetRow(btn, io.Position)
            If io.Type = IoType.Output Then
                Grid.SetColumn(btn, 1)
                For i = io.Position To io.Position + io.Size - 1
                    _noneOutputs(i - 1).Visibility = Visibility.Collapsed
                Next
            End If
            grdIo.Children.Add(btn)
            _realButtons.Add(btn)
            _buttonIndexes.Add(btn, io.Position)
        Next
    End Sub

    Private Function CreateIoSelectorButton(context As Object) As Button
        Dim btn = New Button With {.DataContext = context}
        btn.Style = CType(FindResource("IoSelector"), Style)
        'Handler differentiates between none buttons and existing buttons on the grid
        AddHandler btn.Click, AddressOf SelectOutput

        ' Visibility comes from InternalVisConv given the grid's current board and the button
        ' itself, the same converter grdIo_DataContextChanged calls directly for placeholders.
        Dim mb = New MultiBinding()
        mb.Converter = DirectCast(FindResource("InternalVisConv"), InternalIoVisibilityConverter)
        mb.Bindings.Add(New Binding("DataContext") With {.ElementName = "grdIo"})
        mb.Bindings.Add(New Binding() With {.Source = btn})

        BindingOperations.SetBinding(btn, VisibilityProperty, mb)

        Return btn
    End Function

    Private Sub RemoveIo(items As IEnumerable(Of IoViewModel))
        For Each io As IoViewModel In items.Where(Function(vm) vm.Type = IoType.Output)
            ' Removing from _realButtons inside this loop only works because Exit For leaves right
            ' after the removal.
            For Each btn In _realButtons
                If btn.DataContext Is io Then
                    grdIo.Children.Remove(btn)
                    _realButtons.Remove(btn)
                    _buttonIndexes.Remove(btn)
                    Exit For
                End If
            Next
            ' Every position the removed output spanned gets its placeholder back, so the slots
            ' can be chosen again.
            If io.Type = IoType.Output Then
                For i = io.Position To io.Position + io.Size - 1
                    _noneOutputs(i - 1).Visibility = Visibility.Visible
                Next
            End If
        Next
    End Sub

    Private Function GetCurrentDevice() As Device
        Return CType(_app.CurrentDevice, Device)
    End Function

    Private Sub SelectNone(sender As Object, e As RoutedEventArgs)
        If _currentSender Is Nothing OrElse _vm Is Nothing Then
            CloseOutputPopup()
            Return
        End If
        ' The clicked button's row equals its position for placeholders (i + 1) and real buttons
        ' (Position) alike.
        Dim index = Grid.GetRow(_currentSender)

        For Each vm In _vm.Items
            If vm.Type = IoType.Output AndAlso vm.Position = index Then
                ' Removing the view-model raises BoardItemsChanged, which removes its button; Exit
                ' For avoids enumerating the changed collection.
                _vm.Items.Remove(vm)
                Exit For
            End If
        Next
        CloseOutputPopup()
    End Sub

    Private Sub SelectBinary(sender As Object, e As RoutedEventArgs)
        ' The binary popup opens where the output popup was, and _currentSender is kept because
        ' CloseOutputPopup is not called.
        popOutputs.IsOpen = False
        popBinary.PlacementTarget = popOutputs.PlacementTarget
        popBinary.Placement = popOutputs.Placement
        popBinary.IsOpen = True
    End Sub

    Private Sub CloseOutputPopup()
        _currentSender = Nothing
        popOutputs.IsOpen = False
        popBinary.IsOpen = False
    End Sub

    Private Sub AddOutput(output As OutputField)
        If _currentSender Is Nothing OrElse _vm Is Nothing Then
            CloseOutputPopup()
            Return
        End If

        Dim device = GetCurrentDevice()
        output.Board = _vm.Number
        ' The position comes from the index map, not the grid row; the indexer throws if the
        ' clicked button was never registered.
        output.Position = _buttonIndexes(_currentSender)

        ' ToList copies the matches before removal from device.Outputs. Example: an existing
        ' output at 3 with size 4 and a new one at 5 with size 2 on the same board overlap, so the
        ' old one is dropped.
        For Each existing In device.Outputs.Where(Function(i) IoOverlaps(i, output)).ToList
            device.Outputs.Remove(existing)
        Next

        device.Outputs.Add(output)

        CloseOutputPopup()

    End Sub

    Private Sub SelectOutput(sender As Object, e As RoutedEventArgs)
        If _vm Is Nothing Then
            Return
        End If
        ' Closing first matters because CloseOutputPopup clears _currentSender, which is set only
        ' afterwards.
        CloseOutputPopup()
        _currentSender = DirectCast(sender, Button)
        popOutputs.PlacementTarget = DirectCast(sender, UIElement)
        popOutputs.Placement = Primitives.PlacementMode.Center
        popOutputs.IsOpen = True
    End Sub

    Private Sub IndexOutput(sender As Object, e As RoutedEventArgs)
        ' The button's Tag carries the OutputFieldType; the indexed field is always built with 1.
        AddOutput(New IndexedOutputField(CType(DirectCast(sender, Button).Tag, OutputFieldType), 1))
    End Sub

    Private Sub OutputSelected(sender As Object, e As RoutedEventArgs)
        AddOutput(New OutputField(CType(DirectCast(sender, Button).Tag, OutputFieldType)))
    End Sub

    Private Sub BinaryOutput(sender As Object, e As RoutedEventArgs)
        Dim btn = DirectCast(sender, Button)
        ' The size is parsed from the button's text and clipped so the field ends at the board's
        ' last position, 12 on board 0 and 16 otherwise. Example: board 0, position 10, size 8
        ' gives 18 > 12, so size becomes 12 - 10 + 1 = 3, covering 10 to 12.
        Dim size = Int32.Parse(btn.Content.ToString)
        Dim max = If(_vm.Number = 0, 12, 16)
        Dim pos = _buttonIndexes(_currentSender)
        If pos + size > max Then
            size = max - pos + 1
        End If
        AddOutput(New BinaryOutputField(CType(btn.Tag, OutputFieldType), size))
    End Sub

    ''' <summary>
    ''' Two fields overlap when they are on the same board and their closed position ranges
    ''' intersect; two Nothing values count as overlapping, one Nothing alone does not.
    ''' </summary>
    Private Shared Function IoOverlaps(left As IoFieldBase, right As IoFieldBase) As Boolean
        If left Is Nothing Then
            Return right Is Nothing 'Both objects must be something (can't get a collision with null), they're equal if both are nulll
        End If

        If right Is Nothing Then
            Return False
        End If

        If Not (left.Board = right.Board) Then
            Return False
        End If

        ' Example: left at 1 with size 2 spans 1 to 2, right at 3 spans from 3; 2 >= 3 fails, so
        ' no overlap.
        Return left.Position + left.Size - 1 >= right.Position AndAlso right.Position + right.Size - 1 >= left.Position

    End Function

    Private Sub AddInternalBoard(sender As Object, e As RoutedEventArgs)
        Dim device = TryCast(DataContext, DeviceViewModel)
        If device Is Nothing Then
            Return
        End If

        ' Board creation is left to the device view-model; no board context is needed.
        device.AddInternalBoard()
    End Sub

    Private Sub AddBoard(sender As Object, e As RoutedEventArgs)
        Dim device = TryCast(DataContext, DeviceViewModel)
        If device Is Nothing Then
            Return
        End If

        device.AddBoard()
    End Sub

    Private Sub DeleteBoard(sender As Object, e As RoutedEventArgs)
        Dim device = TryCast(DataContext, DeviceViewModel)
        If device Is Nothing OrElse _vm Is Nothing Then
            Return
        End If

        ' Deletion is written straight to the device rather than waiting for an explicit write.
        device.DeleteBoard(_vm)
        WriteIo(sender, e) 'FW1 clears all I/O that uses the deleted board in onchange function, so persist this change to flash
    End Sub

    Private Sub ReadIo(sender As Object, e As RoutedEventArgs)
        ' A successful read replaces the device's inputs and outputs with those in the read file;
        ' errors, including a current device of the wrong type, only show a message.
        _app.PerformOperation(Of IoFile)(1, New ReadIoOperation(_app.CurrentDeviceContext)).Subscribe(
            Sub(io)
                Dim device = TryCast(_app.CurrentDevice, Device)
                If device Is Nothing Then
                    MessageBox.Show("Could not read I/O configuration because the wrong device type was selected.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If
                device.UpdateIo(io.Inputs, io.Outputs)
            End Sub,
            Sub(ex) MessageBox.Show($"Could not read I/O configuration:{Environment.NewLine}{ex.Message}", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error))
    End Sub

    Private Sub WriteIo(sender As Object, e As RoutedEventArgs)
        Dim device = TryCast(_app.CurrentDevice, Device)
        If device Is Nothing Then
            MessageBox.Show("Could not write I/O configuration because the wrong device type was selected.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        ' The device's current inputs and outputs are packed into an IoFile; each value pushed is
        ' ignored, an error shows its message, and completion shows the restart prompt.
        _app.PerformOperation(Of System.Reactive.Unit)(1, New WriteIoOperation(_app.CurrentDeviceContext, New IoFile(device.Inputs, device.Outputs))).Subscribe(
            Sub(u)
            End Sub,
            Sub(ex) MessageBox.Show($"Could not write I/O configuration:{Environment.NewLine}{ex.Message}", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error),
            Sub() MessageBox.Show(String.Format(My.Resources.RestartPrompt, "I/O configuration written."), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information))
    End Sub
End Class
End Namespace
