' Edits the input assignments of one I/O board through a grid of buttons and a popup picker. When
' grdIo gets a new board view model, the grid is rebuilt: sixteen placeholder buttons fill rows 1
' to 16 of column 1, and each input item gets its own button that hides the placeholders it spans.
' Later changes to the board's Items collection add or remove buttons one at a time. Clicking any
' button opens popInputs for that button's position, and the picker handlers build a field, remove
' overlapping inputs from the current device and add the new one. The read and write handlers
' exchange the device's whole input and output lists through observable operations.
Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports WELVANEX.Configurator.PELTALIN.Model
Imports WELVANEX.Configurator.PELTALIN.ViewModel
Imports WELVANEX.Configurator.Model.Flash.IO
Imports WELVANEX.Configurator.RCP
Imports WELVANEX.Configurator.Model.IO
Imports WELVANEX.Configurator.ViewModel
Imports ZenroRo
Imports System.Reactive
Imports System.Windows.Controls.Primitives
Imports System.Reactive.Concurrency

Namespace PELTALIN.View
''' <summary>
''' Interaction logic for InputView.xaml
''' </summary>
Friend Class InputView
    ''' <summary>
    ''' Provides the current device, its context and PerformOperation for the input, read and write
    ''' handlers.
    ''' </summary>
    Private ReadOnly _app As Application = System.Windows.Application.Current
    ''' <summary>
    ''' Board shown in grdIo, kept in step with grdIo's DataContext; when it is Nothing, most
    ''' handlers return early.
    ''' </summary>
    Private _vm As BoardViewModel

    'The buttons representing unconnected inputs
    Private ReadOnly _noneInputs(15) As Button

    'A list of all buttons that represent IO
    Private ReadOnly _realButtons As New List(Of Button)
    ''' <summary>
    ''' Maps each button in the grid, placeholder or real, to its 1-based board position, which
    ''' AddInput and BinaryInput read for the clicked button.
    ''' </summary>
    Private ReadOnly _buttonIndexes As New Dictionary(Of Button, Integer)

    ''' <summary>
    ''' Button whose popup is open; SelectInput sets it and CloseInputPopup clears it, so picker
    ''' clicks after a close do nothing.
    ''' </summary>
    Private _currentSender As Button
    ''' <summary>
    ''' Operator number given to each new input; starts at 1 and is changed by SelectOperator.
    ''' </summary>
    Private _operator As Integer = 1

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Each new device view model gets a fresh InputViewModel for dpMain; any other data context
    ''' clears dpMain.
    ''' </summary>
    Private Sub InputView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Dim newDev As MPDeviceViewModel = TryCast(DataContext, MPDeviceViewModel)
        If newDev Is Nothing Then
            dpMain.DataContext = Nothing
        Else
            dpMain.DataContext = New InputViewModel(newDev)
        End If
    End Sub

    Private Sub grdIo_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles grdIo.DataContextChanged
        ' Called here as well as on Loaded because the placeholders must exist before they are
        ' indexed and re-added below.
        EnsureNoneButtonsCreated()

        Dim oldVm As BoardViewModel = TryCast(e.OldValue, BoardViewModel)
        If oldVm IsNot Nothing Then
            ' Unhooking stops a board that is no longer shown from adding or removing buttons in
            ' this grid.
            RemoveHandler oldVm.Items.CollectionChanged, AddressOf BoardItemsChanged
        End If

        Dim newVm As BoardViewModel = TryCast(e.NewValue, BoardViewModel)
        _vm = newVm
        If newVm IsNot Nothing Then
            AddHandler newVm.Items.CollectionChanged, AddressOf BoardItemsChanged
        End If

        'Remove "real" IO buttons from the grid.
        For Each b In _realButtons
            grdIo.Children.Remove(b)
        Next
        _realButtons.Clear()
        _buttonIndexes.Clear()

        'Populate positions
        For i = 0 To _noneInputs.Length - 1
            ' Placeholder i sits in grid row i + 1, so its position equals its row; for example,
            ' _noneInputs(0) is position 1.
            _buttonIndexes.Add(_noneInputs(i), i + 1)
        Next

        Dim conv As InternalIoVisibilityConverter = TryCast(FindResource("InternalVisConv"), InternalIoVisibilityConverter)

        'Add in buttons that represent unconnected inputs.
        For Each b In _noneInputs
            ' The Contains check stops a placeholder from being added twice, since
            ' EnsureNoneButtonsCreated may already have added it.
            If Not grdIo.Children.Contains(b) Then
                grdIo.Children.Add(b)
            End If

            ' Visibility is first reset so that placeholders hidden by the previous board's inputs
            ' return, then the converter sets the final value; without a board the placeholders
            ' are disabled.
            b.Visibility = Visibility.Visible
            b.IsEnabled = _vm IsNot Nothing
            b.Visibility = conv.CalculateVisibility(newVm, b)
        Next

        'Add in buttons that represent connected inputs.
        If newVm IsNot Nothing Then
            AddIo(newVm.Items)
        End If

        'When the board number changes we will get a notification from BoardViewModel.
        For Each elem As Object In grdIo.Children
            ' The Visibility multibindings depend on grdIo's DataContext, so each one is refreshed
            ' explicitly for the new board.
            Dim expr As BindingExpressionBase = BindingOperations.GetBindingExpressionBase(elem, VisibilityProperty)

            If expr IsNot Nothing Then
                expr.UpdateTarget()
            End If
        Next
    End Sub

    Private Sub IoView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        EnsureNoneButtonsCreated()
    End Sub

    Private Sub EnsureNoneButtonsCreated()
        If _noneInputs(0) IsNot Nothing Then Exit Sub

        ' One placeholder per position, in rows 1 to 16, so row 0 is left free.
        For i = 0 To 15
            Dim b = CreateIoSelectorButton(Nothing)
            b.IsEnabled = False
            Grid.SetRow(b, i + 1)
            Grid.SetColumn(b, 1)

            grdIo.Children.Add(b)
            _noneInputs(i) = b
        Next
    End Sub

    ''' <summary>
    ''' Add and Remove are applied item by item, and Replace is handled as a remove then an add.
    ''' Move is ignored because grid rows come from each item's Position, not from its index in the
    ''' collection.
    ''' </summary>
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
                ' Reset carries no OldItems, so the items are taken from the buttons' data
                ' contexts; ToList copies them because RemoveIo edits _realButtons.
                RemoveIo(_realButtons.Select(Function(b) DirectCast(b.DataContext, IoViewModel)).ToList())
            Case NotifyCollectionChangedAction.Move
                'Do nothing
        End Select
    End Sub

    Private Sub AddIo(items As IEnumerable(Of IoViewModel))
        ' Only input items get a button; outputs in the same collection are skipped.
        For Each vm In items.Where(Function(v) v.Type = IoType.Input)
            'Create a button
            Dim b = CreateIoSelectorButton(vm)

            Grid.SetRow(b, vm.Position)
            If vm.Type = IoType.Input Then
                Grid.SetColumn(b, 1)

                ' Positions are 1-based and _noneInputs is 0-based, so an input at position 3 with
                ' size 2 hides _noneInputs(2) and _noneInputs(3).
                For i = vm.Position To vm.Position + vm.Size - 1
                    _noneInputs(i - 1).Visibility = Visibility.Collapsed
                Next
            End If
            grdIo.Children.Add(b)
            _realButtons.Add(b)
            ' A real button is indexed by its Position, so clicking it targets the first position
            ' it covers.
            _buttonIndexes.Add(b, vm.Position)
        Next
    End Sub

    ''' <summary>
    ''' Serves both placeholders (data context Nothing) and real inputs; every button opens the
    ''' picker through SelectInput.
    ''' </summary>
    Private Function CreateIoSelectorButton(dataContext As Object) As Button
        Dim b As New Button
        b.DataContext = dataContext
        b.Style = DirectCast(FindResource("OperatorIoSelector"), Style)
        AddHandler b.Click, AddressOf SelectInput

        ' The converter computes visibility from the board in grdIo's DataContext and from the
        ' button itself.
        Dim mb As New MultiBinding
        mb.Converter = DirectCast(FindResource("InternalVisConv"), InternalIoVisibilityConverter)
        mb.Bindings.Add(New Binding("DataContext") With {.ElementName = "grdIo"})
        mb.Bindings.Add(New Binding With {.Source = b})

        BindingOperations.SetBinding(b, VisibilityProperty, mb)
        Return b
    End Function

    Private Sub RemoveIo(items As IEnumerable(Of IoViewModel))
        For Each vm As IoViewModel In items.Where(Function(v) v.Type = IoType.Input)
            For Each b In _realButtons
                If b.DataContext Is vm Then
                    grdIo.Children.Remove(b)
                    ' Exit For follows the removal at once, so the loop does not go on over the
                    ' changed list.
                    _realButtons.Remove(b)
                    _buttonIndexes.Remove(b)
                    Exit For
                End If
            Next

            If vm.Type = IoType.Input Then
                ' Shows the placeholders again for each position the removed input covered, which
                ' reverses AddIo.
                For i = vm.Position To vm.Position + vm.Size - 1
                    _noneInputs(i - 1).Visibility = Visibility.Visible
                Next
            End If
        Next
    End Sub

    Private Sub SelectOperator(sender As Object, e As RoutedEventArgs)
        ' The radio button's content must be an integer string, or Parse throws.
        _operator = Integer.Parse(DirectCast(sender, RadioButton).Content.ToString())
    End Sub

    ''' <summary>
    ''' Column 1 means an input and any other column an output; the grid row is the position. The
    ''' first matching item is removed from Items, and RemoveIo then restores the placeholders. A
    ''' placeholder has no matching item, so clicking one removes nothing.
    ''' </summary>
    Private Sub SelectNone(sender As Object, e As RoutedEventArgs)
        If _currentSender Is Nothing OrElse _vm Is Nothing Then
            CloseInputPopup()
            Return
        End If

        Dim t As IoType = If(Grid.GetColumn(_currentSender) = 1, IoType.Input, IoType.Output)
        Dim position As Integer = Grid.GetRow(_currentSender)

        For Each io As IoViewModel In _vm.Items
            If io.Type = t AndAlso io.Position = position Then
                _vm.Items.Remove(io)
                Exit For
            End If
        Next

        CloseInputPopup()
    End Sub

    Private Sub SelectBinary(sender As Object, e As RoutedEventArgs)
        ' SelectInput switches back to the single pane each time the popup opens.
        grdSingle.Visibility = Visibility.Collapsed
        grdBinary.Visibility = Visibility.Visible
    End Sub

    Private Sub CloseInputPopup()
        _currentSender = Nothing
        popInputs.IsOpen = False
    End Sub

    Private Sub AddInput(input As InputField)
        If _currentSender Is Nothing OrElse _vm Is Nothing Then
            CloseInputPopup()
            Return
        End If

        Dim currentDevice = GetCurrentDevice()

        input.Board = _vm.Number
        ' A placeholder gives its own row, while a real button gives the first position it covers.
        input.Position = _buttonIndexes.Item(_currentSender)
        input.Operator = _operator

        'Remove any existing inputs that overlap the new one
        For Each i In (From c In currentDevice.Inputs Where IoOverlaps(c, input)).ToList()
            currentDevice.Inputs.Remove(i)
        Next

        currentDevice.Inputs.Add(input)

        CloseInputPopup()
    End Sub

    Private Sub SelectInput(sender As Object, e As RoutedEventArgs)
        If _vm Is Nothing Then Exit Sub

        CloseInputPopup()

        _currentSender = DirectCast(sender, Button)

        popInputs.PlacementTarget = DirectCast(sender, Button)
        popInputs.Placement = PlacementMode.Center
        popInputs.IsOpen = True
        grdSingle.Visibility = Visibility.Visible
        grdBinary.Visibility = Visibility.Collapsed

    End Sub

    Private Sub IndexInput(sender As Object, e As RoutedEventArgs)
        ' The button's Tag holds the field type; ToolAccept and ToolReject get index 17, and every
        ' other type gets 1.
        Dim ft As InputFieldType = CUShort(DirectCast(sender, Button).Tag)

        AddInput(New IndexedInputField(ft,
                                           If(ft = InputFieldType.ToolAccept OrElse ft = InputFieldType.ToolReject,
                                              17, 1)))
    End Sub

    Private Sub InputSelected(sender As Object, e As RoutedEventArgs)
        AddInput(New InputField(CUShort(DirectCast(sender, Button).Tag)))
    End Sub

    Private Sub BinaryInput(sender As Object, e As RoutedEventArgs)
        Dim b As Button = DirectCast(sender, Button)
        Dim size As Integer = Integer.Parse(b.Content.ToString())

        ' Board 0 has 8 positions and other boards 16, and a field that runs past the end is cut
        ' short. For example, on board 1 at position 14, size 4 would end at 17, so it becomes 16
        ' - 14 + 1 = 3.
        Dim maxPos As Integer = If(_vm.Number = 0, 8, 16)
        Dim p As Integer = _buttonIndexes(_currentSender)

        If p + size > maxPos Then
            size = maxPos - p + 1
        End If

        AddInput(New BinaryInputField(CUShort(b.Tag), size))
    End Sub

    ''' <summary>
    ''' Compares the inclusive ranges Position to Position + Size - 1 on the same board. Two Nothing
    ''' values count as overlapping, one does not. Example: 3 with size 2 against 4 with size 1
    ''' gives 4 &gt;= 4 and not 4 &lt; 3, so they overlap.
    ''' </summary>
    Private Shared Function IoOverlaps(left As IoFieldBase, right As IoFieldBase) As Boolean
        If left Is Nothing Then Return right Is Nothing
        If right Is Nothing Then Return False

        If left.Board <> right.Board Then Return False

        Return (left.Position + left.Size - 1 >= right.Position AndAlso
            Not right.Position + right.Size - 1 < left.Position)
    End Function

    Private Sub AddInternalBoard(sender As Object, e As RoutedEventArgs)
        Dim dev As MPDeviceViewModel = TryCast(DataContext, MPDeviceViewModel)
        If dev Is Nothing Then Exit Sub

        dev.AddInternalBoard()
    End Sub

    Private Sub AddBoard(sender As Object, e As RoutedEventArgs)
        Dim dev As MPDeviceViewModel = TryCast(DataContext, MPDeviceViewModel)
        If dev Is Nothing Then Exit Sub

        dev.AddBoard()
    End Sub

    Private Sub DeleteBoard(sender As Object, e As RoutedEventArgs)
        Dim dev As MPDeviceViewModel = TryCast(DataContext, MPDeviceViewModel)
        If dev Is Nothing OrElse _vm Is Nothing Then Exit Sub

        dev.DeleteBoard(_vm)

        ' After the board is deleted, the whole configuration is written to the device, and
        ' success ends with the restart prompt.
        WriteIo(sender, e)
    End Sub

    Private Function GetCurrentDevice() As MPDevice
        Return TryCast(_app.CurrentDevice, MPDevice)
    End Function

    Private Sub ReadIo(sender As Object, e As RoutedEventArgs)
        Dim ioObs = _app.PerformOperation(Of IoFile)(1, New ReadIoOperation(_app.CurrentDeviceContext))

        ' The device lists change only when the read file arrives; failures show the exception
        ' message.
        ioObs.Subscribe(Sub(io)
                            Dim currDev = GetCurrentDevice()

                            ' Only an MPDevice can take the result; for any other device the read
                            ' data is dropped with an error.
                            If currDev Is Nothing Then
                                MessageBox.Show("Could not read I/O configuration because the wrong device type was selected.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                                Return
                            End If

                            currDev.UpdateIo(io.Inputs, io.Outputs)

                        End Sub,
                        Sub(ex)
                            MessageBox.Show($"Could not read I/O configuration:{Environment.NewLine}{ex.Message}", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                        End Sub)
    End Sub

    Private Sub WriteIo(sender As Object, e As RoutedEventArgs)
        Dim currDev As MPDevice = GetCurrentDevice()

        If currDev Is Nothing Then
            MessageBox.Show("Could not write I/O configuration because the wrong device type was selected.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        ' The file is built from the device's lists as they are at the time of the click.
        Dim writeObs = _app.PerformOperation(Of Unit)(1, New WriteIoOperation(_app.CurrentDeviceContext, New IoFile(currDev.Inputs, currDev.Outputs)))

        ' A write yields no useful value, so success is reported on completion and failures
        ' through the error handler.
        writeObs.Subscribe(Sub(u)
                           End Sub,
                           Sub(ex)
                               MessageBox.Show($"Could not write I/O configuration:{Environment.NewLine}{ex.Message}", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                           End Sub,
                           Sub()
                               MessageBox.Show(String.Format(My.Resources.RestartPrompt, "I/O configuration written."), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                           End Sub)
    End Sub
End Class
End Namespace
