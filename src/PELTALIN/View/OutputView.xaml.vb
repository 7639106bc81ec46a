' Shows one board's outputs as a grid of selector buttons and lets the user assign, replace or
' clear an output at each position, then read or write the whole I/O configuration on the device.
' Sixteen placeholder buttons fill rows 1–16 of column 1. A real button is overlaid for each
' output item on the board, and it collapses the placeholders its range covers. When the board
' view model changes, or its Items collection changes, the buttons are rebuilt or patched.
' Clicking any button opens a popup, and the popup's handlers change the device's output list
' through AddOutput, or remove the item for that row.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports WELVANEX.Configurator.PELTALIN.ViewModel
Imports WELVANEX.Configurator.Model.Flash.IO
Imports WELVANEX.Configurator.Model.IO
Imports WELVANEX.Configurator.RCP
Imports WELVANEX.Configurator.ViewModel
Imports System.Reactive.Linq

Namespace PELTALIN.View
    Partial Class OutputView
        ''' <summary>
        ''' Used for CurrentDevice, CurrentDeviceContext and PerformOperation; ReadIo, WriteIo and
        ''' AddOutput all go through this object.
        ''' </summary>
        Private ReadOnly _app As Application = System.Windows.Application.Current
        ''' <summary>
        ''' The board currently bound to grdIo. Nothing disables the placeholders and makes the
        ''' popup handlers do nothing.
        ''' </summary>
        Private _vm As BoardViewModel
        ''' <summary>
        ''' Sixteen placeholder buttons, index i sitting in grid row i+1; created once and reused
        ''' across boards.
        ''' </summary>
        Private ReadOnly _noneOutputs(15) As Button
        Private ReadOnly _realButtons As New List(Of Button)
        ''' <summary>
        ''' Maps each button to its 1-based position: placeholder i maps to i+1, and a real button
        ''' maps to its item's Position. AddOutput and BinaryOutput read the output position from
        ''' here.
        ''' </summary>
        Private ReadOnly _buttonIndexes As New Dictionary(Of Button, Integer)
        ''' <summary>
        ''' The button whose popup is open; CloseOutputPopup resets it to Nothing.
        ''' </summary>
        Private _currentSender As Button
        ''' <summary>
        ''' Operator number stamped onto every output added by AddOutput; changed by SelectOperator.
        ''' </summary>
        Private _operator As Integer = 1

        ''' <summary>
        ''' Wraps any IBoardListViewModel in a new OutputViewModel for dpMain; any other data
        ''' context clears dpMain.
        ''' </summary>
        Private Sub OutputView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
            Dim vm = TryCast(Me.DataContext, IBoardListViewModel)
            If vm Is Nothing Then
                Me.dpMain.DataContext = Nothing
            Else
                Me.dpMain.DataContext = New OutputViewModel(vm)
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the grid for a new board. The handler subscription moves from the old Items
        ''' collection to the new one, so changes to a board no longer shown are ignored.
        ''' Placeholders are made visible again before the converter and AddIo run, so collapsed
        ''' states from the previous board do not carry over.
        ''' </summary>
        Private Sub grdIo_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles grdIo.DataContextChanged
            ' The data context can change before Loaded fires, so the placeholders must exist
            ' before they are indexed below.
            EnsureNoneButtonsCreated()
            Dim oldVm = TryCast(e.OldValue, BoardViewModel)
            If oldVm IsNot Nothing Then
                RemoveHandler oldVm.Items.CollectionChanged, AddressOf BoardItemsChanged
            End If
            Dim vm = TryCast(e.NewValue, BoardViewModel)
            _vm = vm
            If vm IsNot Nothing Then
                AddHandler vm.Items.CollectionChanged, AddressOf BoardItemsChanged
            End If

            'remove all selector buttons that aren't unbound
            For Each btn In _realButtons
                grdIo.Children.Remove(btn)
            Next

            _realButtons.Clear()
            _buttonIndexes.Clear()


            ' The map was just cleared, so the placeholders are re-added first, and AddIo then
            ' adds the new real buttons.
            For i As Integer = 0 To _noneOutputs.Length - 1
                _buttonIndexes.Add(_noneOutputs(i), i + 1)
            Next


            Dim vConv As InternalIoVisibilityConverter = TryCast(Me.FindResource("InternalVisConv"), InternalIoVisibilityConverter)
            For Each output In _noneOutputs
                If Not grdIo.Children.Contains(output) Then
                    grdIo.Children.Add(output)
                End If
                output.Visibility = Visibility.Visible
                output.IsEnabled = _vm IsNot Nothing
                output.Visibility = vConv.CalculateVisibility(vm, output)
            Next

            If vm IsNot Nothing Then
                AddIo(vm.Items)
            End If

            ' The Visibility bindings read grdIo's DataContext, so they are refreshed by hand
            ' after the board swap.
            Dim expression As BindingExpressionBase
            For Each child In grdIo.Children
                expression = BindingOperations.GetBindingExpressionBase(child, VisibilityProperty)
                If expression IsNot Nothing Then
                    expression.UpdateTarget()
                End If
            Next
        End Sub

        Private Sub IoView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            EnsureNoneButtonsCreated()
        End Sub

        Private Sub EnsureNoneButtonsCreated()
            ' A filled first slot means all sixteen were created earlier, which makes repeated
            ' calls from Loaded and DataContextChanged harmless.
            If _noneOutputs(0) IsNot Nothing Then Return

            For i As Integer = 0 To 15
                ' Placeholders carry no data context and stay disabled until a board is bound.
                Dim btn As Button = CreateIoSelectorButton(Nothing)
                btn.IsEnabled = False
                Grid.SetRow(btn, i + 1)
                Grid.SetColumn(btn, 1)
                grdIo.Children.Add(btn)
                _noneOutputs(i) = btn
            Next
        End Sub

        ''' <summary>
        ''' Keeps the grid in step with the board's Items. Replace removes before adding, so the
        ''' placeholders freed by the old item are collapsed again by the new one if the ranges
        ''' overlap. Reset cannot use OldItems, so it removes every real button by its data context.
        ''' Move changes no positions, so nothing is done.
        ''' </summary>
        Private Sub BoardItemsChanged(sender As Object, e As Collections.Specialized.NotifyCollectionChangedEventArgs)
            Select Case e.Action
                Case Specialized.NotifyCollectionChangedAction.Add
                    Me.AddIo(e.NewItems.Cast(Of IoViewModel))
                Case Specialized.NotifyCollectionChangedAction.Remove
                    Me.RemoveIo(e.OldItems.Cast(Of IoViewModel))
                Case Specialized.NotifyCollectionChangedAction.Replace
                    Me.RemoveIo(e.OldItems.Cast(Of IoViewModel))
                    Me.AddIo(e.NewItems.Cast(Of IoViewModel))
                Case Specialized.NotifyCollectionChangedAction.Reset
                    ' ToList takes a snapshot first, because RemoveIo removes entries from
                    ' _realButtons while this sequence is being read.
                    Me.RemoveIo(_realButtons.Select(Function(b) DirectCast(b.DataContext, IoViewModel)).ToList())
                Case Specialized.NotifyCollectionChangedAction.Move
                    Return
            End Select
        End Sub
        ''' <summary>
        ''' Only Output items get a button. Each one covers Size rows starting at Position: for
        ''' Position 3 and Size 4, placeholders at indices 2–5 (rows 3–6) are collapsed under it.
        ''' </summary>
        Private Sub AddIo(items As IEnumerable(Of IoViewModel))
            For Each item In items.Where(Function(vm) vm.Type = IoType.Output)
                Dim button As Button = CreateIoSelectorButton(item)
                Grid.SetRow(button, item.Position)
                If item.Type = IoType.Output Then
                    Grid.SetColumn(button, 1)
                    For p As Integer = item.Position To item.Position + item.Size - 1
                        _noneOutputs(p - 1).Visibility = Visibility.Collapsed
                    Next
                End If
                grdIo.Children.Add(button)
                _realButtons.Add(button)
                _buttonIndexes.Add(button, item.Position)
            Next
        End Sub

        ''' <summary>
        ''' Every selector button gets the same style and click handler. Its Visibility is bound
        ''' through InternalVisConv to both grdIo's DataContext and the button itself, so the
        ''' converter can judge each button against the current board.
        ''' </summary>
        Private Function CreateIoSelectorButton(dataContext As Object) As Button
            Dim btn As New Button()
            btn.DataContext = dataContext
            btn.Style = Me.FindResource("OperatorIoSelector")
            AddHandler btn.Click, AddressOf Me.SelectOutput


            Dim binding As New MultiBinding()
            binding.Converter = DirectCast(Me.FindResource("InternalVisConv"), InternalIoVisibilityConverter)
            binding.Bindings.Add(New Binding("DataContext") With {.ElementName = "grdIo"})
            binding.Bindings.Add(New Binding() With {.Source = btn})
            BindingOperations.SetBinding(btn, UIElement.VisibilityProperty, binding)

            Return btn
        End Function

        ''' <summary>
        ''' Reverses AddIo: the real button whose DataContext is the item is removed from the grid
        ''' and from both lookups, and the placeholders over its range become visible again. Exit
        ''' For stops the loop right after _realButtons is modified, so the enumeration is never
        ''' advanced on a changed list.
        ''' </summary>
        Private Sub RemoveIo(items As IEnumerable(Of IoViewModel))
            For Each item In items.Where(Function(vm) vm.Type = IoType.Output)
                'find associated button
                For Each btn In _realButtons
                    If btn.DataContext Is item Then
                        grdIo.Children.Remove(btn)
                        _realButtons.Remove(btn)
                        _buttonIndexes.Remove(btn)
                        Exit For
                    End If
                Next

                If item.Type = IoType.Output Then
                    For p As Integer = item.Position To item.Position + item.Size - 1
                        _noneOutputs(p - 1).Visibility = Visibility.Visible
                    Next
                End If
            Next
        End Sub

        Private Function GetCurrentDevice() As PELTALIN.Model.MPDevice
            Return _app.CurrentDevice
        End Function

        ''' <summary>
        ''' The radio button's content must be an integer string, or Integer.Parse throws.
        ''' </summary>
        Private Sub SelectOperator(sender As Object, e As RoutedEventArgs)
            _operator = Integer.Parse(DirectCast(sender, RadioButton).Content.ToString())
        End Sub

        ''' <summary>
        ''' Clears the output at the clicked row by removing the matching item from the board. The
        ''' Items change then runs RemoveIo, which restores the placeholders.
        ''' </summary>
        Private Sub SelectNone(sender As Object, e As RoutedEventArgs)
            If _currentSender Is Nothing OrElse _vm Is Nothing Then
                CloseOutputPopup()
                Return
            End If

            ' Rows equal positions for both button kinds, so the grid row identifies the output.
            Dim selectedRow = Grid.GetRow(_currentSender)
            For Each item In _vm.Items
                If item.Type = IoType.Output AndAlso item.Position = selectedRow Then
                    _vm.Items.Remove(item)
                    Exit For
                End If
            Next
            CloseOutputPopup()
        End Sub

        Private Sub SelectBinary(sender As Object, e As RoutedEventArgs)
            Me.grdSingle.Visibility = Visibility.Collapsed
            Me.grdBinary.Visibility = Visibility.Visible
        End Sub

        ''' <summary>
        ''' Clearing the sender here means any later popup handler with no open popup hits the
        ''' early-exit checks in SelectNone and AddOutput.
        ''' </summary>
        Private Sub CloseOutputPopup()
            Me._currentSender = Nothing
            Me.popOutputs.IsOpen = False
        End Sub

        ''' <summary>
        ''' The output gets the current board number, the clicked button's position and the selected
        ''' operator. Any existing output on the same board whose range overlaps it is removed
        ''' first, so outputs on one board never overlap after an add.
        ''' </summary>
        Private Sub AddOutput(output As OutputField)
            If _currentSender Is Nothing OrElse _vm Is Nothing Then
                CloseOutputPopup()
                Return
            End If
            Dim device = GetCurrentDevice()
            output.Board = _vm.Number
            output.Position = _buttonIndexes(_currentSender)
            output.[Operator] = _operator
            ' ToList copies the matches before removing them from device.Outputs, which is being
            ' enumerated.
            For Each o In device.Outputs.Where(Function(i) IoOverlaps(i, output)).ToList()
                device.Outputs.Remove(o)
            Next
            device.Outputs.Add(output)
            CloseOutputPopup()
        End Sub

        ''' <summary>
        ''' Closing first drops any previous sender before the new one is recorded; the popup always
        ''' opens on the single-output panel.
        ''' </summary>
        Private Sub SelectOutput(sender As Object, e As RoutedEventArgs)
            If _vm Is Nothing Then Return
            CloseOutputPopup()
            _currentSender = DirectCast(sender, Button)
            popOutputs.PlacementTarget = sender
            popOutputs.Placement = Controls.Primitives.PlacementMode.Center
            popOutputs.IsOpen = True
            Me.grdSingle.Visibility = Visibility.Visible
            Me.grdBinary.Visibility = Visibility.Collapsed
        End Sub

        Private Sub IndexOutput(sender As Object, e As RoutedEventArgs)
            ' Each popup button's Tag holds the OutputFieldType to create.
            AddOutput(New IndexedOutputField(CType(DirectCast(sender, Button).Tag, OutputFieldType), 1))
        End Sub

        Private Sub OutputSelected(sender As Object, e As RoutedEventArgs)
            AddOutput(New OutputField(CType(DirectCast(sender, Button).Tag, OutputFieldType)))
        End Sub

        ''' <summary>
        ''' The button content gives the requested size, which is shrunk so the field ends at the
        ''' board's last position: 12 for board 0, otherwise 16. Example on board 0: position 10
        ''' with size 4 gives 14 &gt; 12, so size becomes 12 − 10 + 1 = 3, covering 10–12.
        ''' </summary>
        Private Sub BinaryOutput(sender As Object, e As RoutedEventArgs)
            Dim senderButton = DirectCast(sender, Button)
            Dim size As Integer = Integer.Parse(senderButton.Content.ToString)
            Dim maxPosition As Integer = If(_vm.Number = 0, 12, 16)
            Dim currentPosition As Integer = _buttonIndexes(_currentSender)
            If (currentPosition + size) > maxPosition Then size = maxPosition - currentPosition + 1

            AddOutput(New BinaryOutputField(CType(senderButton.Tag, OutputFieldType), size))
        End Sub

        ''' <summary>
        ''' Inclusive range test on the same board. Left at 3 with size 2 covers 3–4, right at 4
        ''' with size 3 covers 4–6; 4 ≥ 4 and 6 ≥ 3, so they overlap. Two Nothing values count as
        ''' overlapping, and a single Nothing does not.
        ''' </summary>
        Private Shared Function IoOverlaps(left As IoFieldBase, right As IoFieldBase) As Boolean
            If left Is Nothing Then Return right Is Nothing
            If right Is Nothing Then Return False

            If left.Board <> right.Board Then Return False
            Return left.Position + left.Size - 1 >= right.Position AndAlso
                   right.Position + right.Size - 1 >= left.Position
        End Function

        Private Sub AddInternalBoard(sender As Object, e As RoutedEventArgs)
            Dim vm = TryCast(Me.DataContext, MPDeviceViewModel)
            If vm IsNot Nothing Then
                vm.AddInternalBoard()
            End If
        End Sub

        Private Sub AddBoard(sender As Object, e As RoutedEventArgs)
            Dim vm = TryCast(Me.DataContext, MPDeviceViewModel)
            If vm IsNot Nothing Then
                vm.AddBoard()
            End If
        End Sub

        ''' <summary>
        ''' After a board is deleted, the resulting configuration is written to the device right
        ''' away.
        ''' </summary>
        Private Sub DeleteBoard(sender As Object, e As RoutedEventArgs)
            Dim vm = TryCast(Me.DataContext, MPDeviceViewModel)
            If vm IsNot Nothing AndAlso _vm IsNot Nothing Then
                vm.DeleteBoard(_vm)
                WriteIo(sender, e)
            End If
        End Sub

        Private Sub ReadIo(sender As Object, e As RoutedEventArgs)
            Dim op = _app.PerformOperation(Of IoFile)(1, New ReadIoOperation(_app.CurrentDeviceContext))
            op.Subscribe(
                Sub(result)
                    Dim device = TryCast(_app.CurrentDevice, PELTALIN.Model.MPDevice)
                    If device Is Nothing Then
                        MessageBox.Show("Could not read I/O configuration because the wrong device type was selected.", ZenroRo.PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                        Return
                    End If
                    ' The read inputs and outputs replace the device model's I/O. The grid then
                    ' updates only through the board's Items notifications.
                    device.UpdateIo(result.Inputs, result.Outputs)
                End Sub,
                Sub(ex)
                    MessageBox.Show($"Could not read I/O configuration:{Environment.NewLine}{ex.Message}", ZenroRo.PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End Sub)

        End Sub

        Private Sub WriteIo(sender As Object, e As RoutedEventArgs)
            Dim device = TryCast(_app.CurrentDevice, PELTALIN.Model.MPDevice)
            If device Is Nothing Then
                MessageBox.Show("Could not write I/O configuration because the wrong device type was selected.", ZenroRo.PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If

            ' The whole current Inputs and Outputs lists are packed into one IoFile. Success is
            ' reported only in the completion callback, which shows the restart prompt; the value
            ' callback does nothing.
            Dim op = _app.PerformOperation(Of Reactive.Unit)(1, New WriteIoOperation(_app.CurrentDeviceContext, New IoFile(device.Inputs, device.Outputs)))
            op.Subscribe(
                Sub(u)

                End Sub,
                Sub(ex)
                    MessageBox.Show($"Could not write I/O configuration:{Environment.NewLine}{ex.Message}", ZenroRo.PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End Sub,
                Sub()
                    MessageBox.Show(String.Format(My.Resources.RestartPrompt, "I/O configuration written."), ZenroRo.PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                End Sub)
        End Sub

    End Class
End Namespace
