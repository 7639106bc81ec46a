' Code-behind for a grid of input selector buttons for one I/O board, and for the commands that
' edit, read and write the device's I/O configuration. The grid's board view model drives the
' buttons: sixteen placeholder buttons fill rows 1 to 16, and each input item adds a real button
' at its position that hides the placeholders its span covers. Clicking any button records it in
' _currentSender and opens a popup; the popup's handlers then build an input field for that
' button's position. AddInput removes any overlapping input from the current device before adding
' the new one. ReadIo and WriteIo move the whole configuration through the application's operation
' pipeline.
Imports System.Collections.Specialized
Imports System.Reactive
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports ZenroRo
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.Model.Flash.IO
Imports WELVANEX.Configurator.Model.IO
Imports WELVANEX.Configurator.RCP
Imports WELVANEX.Configurator.ViewModel

Namespace View
Partial Friend NotInheritable Class InputView
    Private ReadOnly _app As Application = CType(System.Windows.Application.Current, Application)
    Private _vm As BoardViewModel
    ''' <summary>
    ''' Sixteen placeholder buttons, created lazily, where slot i sits in row i + 1 of column 1.
    ''' </summary>
    Private ReadOnly _noneInputs(15) As Button
    Private ReadOnly _realButtons As New List(Of Button)
    ''' <summary>
    ''' Maps every button in the grid to its 1-based I/O position: placeholder i maps to i + 1, and
    ''' a real button maps to its item's Position.
    ''' </summary>
    Private ReadOnly _buttonIndexes As New Dictionary(Of Button, Integer)
    ''' <summary>
    ''' The button whose click opened the popup; CloseInputPopup clears it, so the popup handlers do
    ''' nothing once it is Nothing.
    ''' </summary>
    Private _currentSender As Button
    ''' <summary>
    ''' Set by SelectOperator and copied onto each new input in AddInput.
    ''' </summary>
    Private _operator As Integer

    ''' <summary>
    ''' The inner panel gets a new InputViewModel wrapping the device, or Nothing when the
    ''' DataContext is not a DeviceViewModel.
    ''' </summary>
    Private Sub InputView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Dim device As DeviceViewModel = TryCast(DataContext, DeviceViewModel)
        If device Is Nothing Then
            dpMain.DataContext = Nothing
            Return
        End If
        dpMain.DataContext = New InputViewModel(device)
    End Sub

    ''' <summary>
    ''' Rebuilds the grid for a new board: move the collection subscription, drop the old real
    ''' buttons, re-register the placeholders, then add buttons for the new board's inputs.
    ''' </summary>
    Private Sub grdIo_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles grdIo.DataContextChanged
        EnsureNoneButtonsCreated()

        Dim oldBoard As BoardViewModel = TryCast(e.OldValue, BoardViewModel)
        If oldBoard IsNot Nothing Then
            ' Unsubscribing keeps changes to the previous board's items from adding buttons to
            ' this grid.
            RemoveHandler oldBoard.Items.CollectionChanged, AddressOf BoardItemsChanged
        End If

        Dim board As BoardViewModel = TryCast(e.NewValue, BoardViewModel)
        _vm = board
        If board IsNot Nothing Then
            AddHandler board.Items.CollectionChanged, AddressOf BoardItemsChanged
        End If

        For Each rb In _realButtons
            grdIo.Children.Remove(rb)
        Next

        _realButtons.Clear()
        _buttonIndexes.Clear()

        ' Clearing the dictionary also removed the placeholder entries, so they are registered
        ' again before any real buttons are added.
        For i = 0 To _noneInputs.Length - 1
            _buttonIndexes.Add(_noneInputs(i), i + 1)
        Next

        Dim conv As InternalIoVisibilityConverter = TryCast(FindResource("InternalVisConv"), InternalIoVisibilityConverter)

        For Each b In _noneInputs
            If Not grdIo.Children.Contains(b) Then
                grdIo.Children.Add(b)
            End If
            b.Visibility = Visibility.Visible
            b.IsEnabled = _vm IsNot Nothing
            ' The converter decides each placeholder's visibility from the board and the button;
            ' with no board the placeholders also stay disabled.
            b.Visibility = conv.CalculateVisibility(board, b)
        Next

        If board IsNot Nothing Then
            AddIo(board.Items)
        End If

        ' The Visibility multi-bindings read the grid's DataContext, so each one is refreshed once
        ' the rebuild is done.
        For Each ctrl In grdIo.Children
            Dim be As BindingExpressionBase = BindingOperations.GetBindingExpressionBase(ctrl, UIElement.VisibilityProperty)
            If be IsNot Nothing Then
                be.UpdateTarget()
            End If
        Next
    End Sub

    Private Sub IoView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        EnsureNoneButtonsCreated()
    End Sub

    Private Sub EnsureNoneButtonsCreated()
        ' Both Loaded and the grid's DataContextChanged can run first, so the first slot guards
        ' against creating the placeholders twice.
        If _noneInputs(0) Is Nothing Then
            For i = 0 To 15
                Dim ioSelectorButton As Button = CreateIoSelectorButton(Nothing)
                ioSelectorButton.IsEnabled = False
                Grid.SetRow(ioSelectorButton, i + 1)
                Grid.SetColumn(ioSelectorButton, 1)
                grdIo.Children.Add(ioSelectorButton)
                _noneInputs(i) = ioSelectorButton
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
                ' A Reset carries no old items, so every real button's item is removed instead;
                ' ToList takes a snapshot because RemoveIo changes _realButtons.
                RemoveIo(_realButtons.Select(Function(b) CType(b.DataContext, IoViewModel)).ToList)
        End Select
    End Sub

    Private Sub AddIo(items As IEnumerable(Of IoViewModel))
        ' Only input items get buttons; other item types are ignored here and in RemoveIo.
        For Each item In items.Where(Function(vm) vm.Type = IoType.Input)
            Dim ioSelectorButton As Button = CreateIoSelectorButton(item)

            Grid.SetRow(ioSelectorButton, item.Position)

            If item.Type = IoType.Input Then
                Grid.SetColumn(ioSelectorButton, 1)

                'Make room for the selector to be displayed
                For i = item.Position To item.Position + item.Size - 1
                    ' Position is 1-based. For example, Position 3 with Size 4 collapses
                    ' placeholder slots 2 to 5, which are rows 3 to 6.
                    _noneInputs(i - 1).Visibility = Visibility.Collapsed
                Next
            End If

            grdIo.Children.Add(ioSelectorButton)
            _realButtons.Add(ioSelectorButton)
            _buttonIndexes.Add(ioSelectorButton, item.Position)
        Next
    End Sub

    ''' <summary>
    ''' Every selector button shares one style and the SelectInput click handler. Its Visibility is
    ''' bound through the converter to both the grid's DataContext and the button itself, so it is
    ''' recomputed when the board changes.
    ''' </summary>
    Private Function CreateIoSelectorButton(dataContext As Object) As Button
        Dim ioSelectorButton = New Button
        ioSelectorButton.DataContext = dataContext
        ioSelectorButton.Style = FindResource("IoSelector")
        AddHandler ioSelectorButton.Click, AddressOf SelectInput

        Dim mb As New MultiBinding()
        mb.Converter = CType(FindResource("InternalVisConv"), InternalIoVisibilityConverter)
        mb.Bindings.Add(New Binding("DataContext") With {.ElementName = "grdIo"})
        mb.Bindings.Add(New Binding() With {.Source = ioSelectorButton})
        BindingOperations.SetBinding(ioSelectorButton, UIElement.VisibilityProperty, mb)

        Return ioSelectorButton
    End Function

    Private Sub RemoveIo(items As IEnumerable(Of IoViewModel))
        For Each item In items.Where(Function(vm) vm.Type = IoType.Input)

            ' Exit For follows the removal straight away, so the enumerator is never advanced over
            ' the changed list.
            For Each b In _realButtons

                If b.DataContext Is item Then
                    grdIo.Children.Remove(b)
                    _realButtons.Remove(b)
                    _buttonIndexes.Remove(b)
                    Exit For
                End If

            Next

            If item.Type = IoType.Input Then
                For i = item.Position To item.Position + item.Size - 1
                    ' Shows the placeholders again across the span the removed input had covered.
                    _noneInputs(i - 1).Visibility = Visibility.Visible
                Next
            End If
        Next
    End Sub

    Private Function GetCurrentDevice() As Model.Device
        Return TryCast(_app.CurrentDevice, Model.Device)
    End Function

    Private Sub SelectOperator(sender As Object, e As RoutedEventArgs)
        ' The radio button's content must parse as an integer, or Integer.Parse throws.
        _operator = Integer.Parse(CType(sender, RadioButton).Content.ToString)
    End Sub

    Private Sub SelectNone(sender As Object, e As RoutedEventArgs)
        If _currentSender Is Nothing OrElse _vm Is Nothing Then
            CloseInputPopup()
            Exit Sub
        End If

        ' Column 1 means input and any other column means output, and the row is the position.
        ' Removing the matching item raises BoardItemsChanged, which takes its button away.
        Dim t As IoType = If(Grid.GetColumn(_currentSender) = 1, IoType.Input, IoType.Output)
        Dim pos As Integer = Grid.GetRow(_currentSender)

        For Each vm In _vm.Items
            If vm.Type = t AndAlso vm.Position = pos Then
                _vm.Items.Remove(vm)
                Exit For
            End If
        Next

        CloseInputPopup()
    End Sub

    ''' <summary>
    ''' Swaps the input popup for the binary popup, anchored to the same button with the same
    ''' placement.
    ''' </summary>
    Private Sub SelectBinary(sender As Object, e As RoutedEventArgs)
        popInputs.IsOpen = False
        popBinary.PlacementTarget = popInputs.PlacementTarget
        popBinary.Placement = popInputs.Placement
        popBinary.IsOpen = True
    End Sub

    Private Sub CloseInputPopup()
        _currentSender = Nothing
        popInputs.IsOpen = False
        popBinary.IsOpen = False
    End Sub

    ''' <summary>
    ''' Adds the field to the current device's Inputs, not to the board view model, using the
    ''' clicked button's board, position and operator.
    ''' </summary>
    Private Sub AddInput(input As InputField)
        If _currentSender Is Nothing OrElse _vm Is Nothing Then
            CloseInputPopup()
            Exit Sub
        End If

        Dim d As Model.Device = GetCurrentDevice()
        If d Is Nothing Then
            CloseInputPopup()
            Exit Sub
        End If
        input.Board = _vm.Number
        input.Position = _buttonIndexes(_currentSender)
        input.[Operator] = _operator
        ' ToList takes a snapshot before removing. For example, an existing input at position 2
        ' with size 3 covers 2 to 4, so a new input at position 4 overlaps it and replaces it.
        For Each existing In d.Inputs.Where(Function(i) IoOverlaps(i, input)).ToList
            d.Inputs.Remove(existing)
        Next
        d.Inputs.Add(input)
        CloseInputPopup()
    End Sub

    ''' <summary>
    ''' Treats both ranges as inclusive and compares them only on the same board; two Nothing values
    ''' count as overlapping.
    ''' </summary>
    Private Shared Function IoOverlaps(left As IoFieldBase, right As IoFieldBase) As Boolean
        If left Is Nothing AndAlso right Is Nothing Then
            Return True
        End If
        If left Is Nothing OrElse right Is Nothing Then
            Return False
        End If
        If left.Board <> right.Board Then
            Return False
        End If
        Return ((left.Position + left.Size - 1 >= right.Position) AndAlso (right.Position + right.Size - 1 >= left.Position))
    End Function

    Private Sub SelectInput(sender As Object, e As RoutedEventArgs)
        If _vm Is Nothing Then
            Return
        End If
        ' Closes any popup already open first; that also clears _currentSender before the new
        ' sender is stored.
        CloseInputPopup()
        _currentSender = CType(sender, Button)
        popInputs.PlacementTarget = CType(sender, UIElement)
        popInputs.Placement = PlacementMode.Center
        popInputs.IsOpen = True
    End Sub

    Private Sub IndexInput(sender As Object, e As RoutedEventArgs)
        ' The button's Tag is converted to UShort and then to the field type. ToolAccept and
        ' ToolReject are given 17 as the second argument, and every other type is given 1.
        Dim fieldType As InputFieldType = CType(CUShort(CType(sender, Button).Tag), InputFieldType)
        AddInput(New IndexedInputField(fieldType, If(fieldType = InputFieldType.ToolAccept OrElse fieldType = InputFieldType.ToolReject, 17, 1)))
    End Sub

    Private Sub InputSelected(sender As Object, e As RoutedEventArgs)
        AddInput(New InputField(CType(CUShort(CType(sender, Button).Tag), InputFieldType)))
    End Sub

    Private Sub BinaryInput(sender As Object, e As RoutedEventArgs)
        Dim button As Button = CType(sender, Button)
        Dim size As Integer = Integer.Parse(button.Content.ToString)

        ' Board 0 has 8 positions and any other board has 16.
        Dim ioCount As Integer = If(_vm.Number = 0, 8, 16)
        Dim start As Integer = _buttonIndexes(_currentSender)

        If start + size > ioCount Then
            ' Clamps the span to the board's end. For example, on board 1 from start 14 with size
            ' 4, 18 > 16, so size becomes 3 and covers 14 to 16.
            size = ioCount - start + 1
        End If

        ' A span clamped down to one position is not added as a binary input; the popup just
        ' closes.
        If size = 1 Then
            CloseInputPopup()
            Exit Sub
        End If

        AddInput(New BinaryInputField(CType(CUShort(button.Tag), InputFieldType), size))
    End Sub

    Private Sub AddInternalBoard(sender As Object, e As RoutedEventArgs)
        Dim vm As DeviceViewModel = TryCast(DataContext, DeviceViewModel)
        If vm IsNot Nothing Then
            vm.AddInternalBoard()
        End If
    End Sub

    Private Sub AddBoard(sender As Object, e As RoutedEventArgs)
        Dim vm As DeviceViewModel = TryCast(DataContext, DeviceViewModel)
        If vm IsNot Nothing Then
            vm.AddBoard()
        End If
    End Sub

    Private Sub DeleteBoard(sender As Object, e As RoutedEventArgs)
        Dim vm As DeviceViewModel = TryCast(DataContext, DeviceViewModel)
        If vm IsNot Nothing AndAlso _vm IsNot Nothing Then
            vm.DeleteBoard(_vm)
            ' After the board is deleted, the resulting configuration is written to the device
            ' straight away.
            WriteIo(sender, e)
        End If
    End Sub

    Private Sub ReadIo(sender As Object, e As RoutedEventArgs)
        ' The device type is checked only when the result arrives, and the read data then replaces
        ' the device's inputs and outputs.
        Dim subscriber As IObservable(Of IoFile) = _app.PerformOperation(Of IoFile)(1, New ReadIoOperation(_app.CurrentDeviceContext))

        subscriber.Subscribe(Sub(io)
                                 Dim d As Model.Device = TryCast(_app.CurrentDevice, Model.Device)
                                 If d Is Nothing Then
                                     MessageBox.Show("Could not read I/O configuration because the wrong device type was selected.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                                     Return
                                 End If
                                 d.UpdateIo(io.Inputs, io.Outputs)
                             End Sub, Sub(ex) MessageBox.Show(String.Format("Could not read I/O configuration:{0}{1}", Environment.NewLine, ex.Message), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error))
    End Sub

    Private Sub WriteIo(sender As Object, e As RoutedEventArgs)
        Dim d As Model.Device = GetCurrentDevice()
        If d Is Nothing Then
            MessageBox.Show("Could not write I/O configuration because the wrong device type was selected.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' The file is built from the device's current Inputs and Outputs. Items pushed by the
        ' observable are ignored, errors show a message, and on completion the restart prompt is
        ' shown.
        Dim subscriber As IObservable(Of Unit) = _app.PerformOperation(Of Unit)(1, New WriteIoOperation(_app.CurrentDeviceContext, New IoFile(d.Inputs, d.Outputs)))
        subscriber.Subscribe(Sub(u)
                             End Sub,
                             Sub(ex) MessageBox.Show(String.Format("Could not write I/O configuration:{0}{1}", Environment.NewLine, ex.Message), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error),
                             Sub() MessageBox.Show(String.Format(My.Resources.RestartPrompt, "I/O configuration written."), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information))
    End Sub
End Class
End Namespace
