' Code-behind for a board's input column: grdIo column 1 holds sixteen disabled-by-default
' placeholder buttons in rows 1–16, plus one selector button for each input IoViewModel on the
' bound BoardViewModel. A placeholder is hidden under every row an input covers. Any button click
' stores that button in _currentSender and opens popInputs beside it. The chosen field type then
' becomes an InputField at the button's mapped position, replacing overlapping inputs in the
' current device. Changes to the board's Items keep the buttons in step, and Read/Write run device
' operations whose results or errors are shown in message boxes.
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Linq
Imports System.Reactive
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports ZenroRo
Imports ZenroRo.Collections
Imports WELVANEX.Configurator.EYFR02N.Model
Imports WELVANEX.Configurator.Model.Flash.IO
Imports WELVANEX.Configurator.Model.IO
Imports WELVANEX.Configurator.RCP
Imports WELVANEX.Configurator.ViewModel

Namespace EYFR02N.View
Friend NotInheritable Class InputView
    Private ReadOnly _app As Application = System.Windows.Application.Current
    Private _vm As BoardViewModel

    ''' <summary>
    ''' Placeholder at index i sits in grid row i+1 and maps to position i+1 in _buttonIndexes.
    ''' </summary>
    Private ReadOnly _noneInputs(15) As Button
    Private ReadOnly _realButtons As New List(Of Button)
    ''' <summary>
    ''' Maps every live button to the 1-based board position AddInput assigns; placeholders map to
    ''' their row, real buttons to io.Position.
    ''' </summary>
    Private ReadOnly _buttonIndexes As New Dictionary(Of Button, Integer)
    ''' <summary>
    ''' Button whose popup is open; Nothing means no pending selection, and AddInput and SelectNone
    ''' then only close the popup.
    ''' </summary>
    Private _currentSender As Button

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Rebuilds the column for a new board: moves the CollectionChanged handler, drops all real
    ''' buttons, re-registers placeholders, recomputes their visibility and adds the new board's
    ''' inputs.
    ''' </summary>
    Private Sub grdIo_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles grdIo.DataContextChanged
        ' Also called here because the data context can change before Loaded fires, and the
        ' placeholders must exist before they are indexed below.
        EnsureNoneButtonsCreated()

        Dim old = TryCast(e.OldValue, BoardViewModel)
        If old IsNot Nothing Then
            ' Without unsubscribing, a previous board's changes would still add buttons to this
            ' view.
            RemoveHandler old.Items.CollectionChanged, AddressOf BoardItemsChanged
        End If

        Dim current = TryCast(e.NewValue, BoardViewModel)
        _vm = current

        If current IsNot Nothing Then
            AddHandler current.Items.CollectionChanged, AddressOf BoardItemsChanged
        End If

        For Each button In _realButtons
            grdIo.Children.Remove(button)
        Next

        _realButtons.Clear()
        _buttonIndexes.Clear()

        ' The Clear above also removed the placeholder entries, so they are re-added, e.g.
        ' _noneInputs(0) -> 1.
        For i = 0 To _noneInputs.Length - 1
            _buttonIndexes.Add(_noneInputs(i), i + 1)
        Next

        Dim conv = TryCast(FindResource("InternalVisConv"), InternalIoVisibilityConverter)

        For Each button In _noneInputs
            If Not grdIo.Children.Contains(button) Then
                grdIo.Children.Add(button)
            End If

            ' Reset the visibility so all elements in the grid will update
            button.Visibility = Visibility.Visible
            ' Placeholders are clickable only while a board is bound; AddIo below then hides those
            ' covered by inputs.
            button.IsEnabled = _vm IsNot Nothing
            button.Visibility = conv.CalculateVisibility(current, button)
        Next

        If current IsNot Nothing Then
            AddIo(current.Items)
        End If

        ' This fixes the issue where the TextBlock needs a layout pass to change the visibility
        For Each obj In grdIo.Children
            Dim binding = BindingOperations.GetBindingExpressionBase(obj, UIElement.VisibilityProperty)
            binding?.UpdateTarget()
        Next
    End Sub

    Private Sub IoView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        EnsureNoneButtonsCreated()
    End Sub

    Private Sub EnsureNoneButtonsCreated()
        ' Placeholders are made once; a filled first slot means all sixteen exist.
        If _noneInputs(0) IsNot Nothing Then _
          Exit Sub

        For i = 0 To 15
            ' A Nothing data context marks a placeholder; SelectNone and AddInput identify it by
            ' grid cell and index instead.
            Dim b = CreateIoSelectorButton(Nothing)
            b.IsEnabled = False

            Grid.SetRow(b, i + 1)
            Grid.SetColumn(b, 1)

            grdIo.Children.Add(b)
            _noneInputs(i) = b
        Next
    End Sub

    ''' <summary>
    ''' Move is not handled. Reset carries no item lists, so the view's own buttons supply the view
    ''' models to remove.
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
                ' ToList snapshots the view models first, because RemoveIo removes from
                ' _realButtons.
                RemoveIo(_realButtons.Select(Function(b) CType(b.DataContext, IoViewModel)).ToList())

        End Select
    End Sub

    Private Sub AddIo(items As IEnumerable(Of IoViewModel))
        ' Only inputs get buttons; outputs on the board are ignored by this view.
        For Each io As IoViewModel In items.Where(Function(vm) vm.Type = IoType.Input)
            Dim button = CreateIoSelectorButton(io)

            Grid.SetRow(button, io.Position)

            If io.Type = IoType.Input Then
                Grid.SetColumn(button, 1)

                ' Fix the None for the correct row.
                Dim i = io.Position
                ' n is the last covered row: Position 3, Size 2 gives rows 3 and 4, hiding
                ' _noneInputs(2) and _noneInputs(3).
                Dim n = io.Position + io.Size - 1

                Do While i <= n
                    ' Hide the None button
                    _noneInputs(i - 1).Visibility = Visibility.Hidden

                    i += 1
                Loop
            End If

            grdIo.Children.Add(button)
            _realButtons.Add(button)
            _buttonIndexes.Add(button, io.Position)
        Next
    End Sub

    ''' <summary>
    ''' Every button's Visibility is bound through InternalVisConv to grdIo's DataContext and the
    ''' button itself, so it is recomputed when the board changes.
    ''' </summary>
    Private Function CreateIoSelectorButton(dataContext As Object) As Button
        Dim b = New Button With {
            .DataContext = dataContext,
            .Style = CType(FindResource("IoSelector"), Style)
        }

        ' Placeholders and real buttons share one click handler and thus one popup.
        AddHandler b.Click, AddressOf SelectInput

        Dim mb = New MultiBinding With {
            .Converter = CType(FindResource("InternalVisConv"), InternalIoVisibilityConverter)
        }

        mb.Bindings.Add(New Binding() With {.ElementName = "grdIo", .Path = New PropertyPath("DataContext")})
        mb.Bindings.Add(New Binding() With {.Source = b})
        BindingOperations.SetBinding(b, UIElement.VisibilityProperty, mb)

        Return b
    End Function

    Private Sub RemoveIo(items As IEnumerable(Of IoViewModel))
        For Each item In items.Where(Function(vm) vm.Type = IoType.Input)
            ' Remove the item from the list
            For Each b In _realButtons
                ' Matches by reference to the same view model instance; Exit For is required
                ' because _realButtons was just modified and its enumeration cannot continue.
                If b.DataContext Is item Then
                    grdIo.Children.Remove(b)
                    _realButtons.Remove(b)
                    _buttonIndexes.Remove(b)
                    Exit For
                End If
            Next

            If item.Type = IoType.Input Then
                ' Fix the None for the correct row.
                Dim i = item.Position
                ' Same range arithmetic as AddIo, now making the freed rows' placeholders visible
                ' again.
                Dim n = item.Position + item.Size - 1

                Do While i <= n
                    ' Show the None button
                    _noneInputs(i - 1).Visibility = Visibility.Visible
                    i += 1
                Loop
            End If
        Next
    End Sub

    Private Function GetCurrentDevice() As Device2N
        Return TryCast(_app.CurrentDevice, Device2N)
    End Function

    Private Sub SelectNone(sender As Object, e As RoutedEventArgs)
        If _currentSender Is Nothing OrElse _vm Is Nothing Then
            CloseInputPopup()
            Exit Sub
        End If

        ' Column 1 means input; the row equals io.Position for real buttons and the placeholder
        ' position, so either kind matches.
        Dim type As IoType = If(Grid.GetColumn(_currentSender) = 1, IoType.Input, IoType.Output)
        Dim position = Grid.GetRow(_currentSender)

        For Each io As IoViewModel In _vm.Items
            If io.Type <> type OrElse io.Position <> position Then
                Continue For
            End If

            _vm.Items.Remove(io)
            ' Only the first match is removed, and leaving the loop avoids enumerating Items after
            ' changing it.
            Exit For
        Next

        CloseInputPopup()
    End Sub

    ''' <summary>
    ''' Resets the selection and closes the popup; runs before each new selection and after each
    ''' choice.
    ''' </summary>
    Private Sub CloseInputPopup()
        _currentSender = Nothing
        popInputs.IsOpen = False
    End Sub

    Private Sub AddInput(input As InputField)
        If _currentSender Is Nothing OrElse _vm Is Nothing Then
            CloseInputPopup()
            Exit Sub
        End If

        Dim device = GetCurrentDevice()

        ' Board, position and operator are set here, overriding whatever the field was built with.
        input.Board = _vm.Number
        input.Position = _buttonIndexes(_currentSender)
        input.Operator = 0

        ' ToList collects all overlapping inputs before any removal, so Inputs is not modified
        ' while being enumerated.
        For Each existing In device.Inputs.Where(Function(i) IoOverlaps(i, input)).ToList()
            device.Inputs.Remove(existing)
        Next

        device.Inputs.Add(input)
        CloseInputPopup()
    End Sub

    Private Sub SelectInput(sender As Object, e As RoutedEventArgs)
        If _vm Is Nothing Then
            Exit Sub
        End If

        ' Clears any earlier pending selection before recording the new sender.
        CloseInputPopup()
        _currentSender = CType(sender, Button)

        popInputs.PlacementTarget = CType(sender, UIElement)
        popInputs.Placement = PlacementMode.Center
        popInputs.IsOpen = True

        grdSingle.Visibility = Visibility.Visible
    End Sub

    Private Sub IndexInput(sender As Object, e As RoutedEventArgs)
        ' Tag holds the field type; ToolAccept and ToolReject pass 17 as the second argument,
        ' every other type 1.
        Dim i = CType(CType(sender, Button).Tag, InputFieldType)

        Select Case i
            Case InputFieldType.ToolAccept, InputFieldType.ToolReject
                AddInput(New IndexedInputField(i, 17))

            Case Else
                AddInput(New IndexedInputField(i, 1))
        End Select
    End Sub

    Private Sub InputSelected(sender As Object, e As RoutedEventArgs)
        Dim f As New InputField(CType(CType(sender, Button).Tag, InputFieldType))
        AddInput(f)
    End Sub

    ''' <summary>
    ''' Treats each field as the inclusive range Position..Position+Size-1 on one board. Two Nothing
    ''' values count as overlapping, one Nothing does not, and different boards never overlap.
    ''' Example: 2..4 against 4..4 gives 4&gt;=4 and 4&gt;=2, True; against 5..5, 4&gt;=5 fails,
    ''' False.
    ''' </summary>
    Private Shared Function IoOverlaps(left As IoFieldBase, right As IoFieldBase) As Boolean
        If left Is Nothing Then
            Return right Is Nothing
        End If

        If right Is Nothing Then
            Return False
        End If

        If left.Board <> right.Board Then
            Return False
        End If

        Dim ln = left.Position + left.Size - 1
        Dim rn = right.Position + right.Size - 1

        Return ln >= right.Position AndAlso rn >= left.Position
    End Function

    Private Sub ReadIo(sender As Object, e As RoutedEventArgs)
        ' Results arrive through the subscription: a wrong device type reports an error, a file
        ' with no inputs and no outputs resets the device to its default I/O, otherwise the read
        ' lists replace the device's.
        Dim op = _app.PerformOperation(Of IoFile)(1, New ReadIoOperation(_app.CurrentDeviceContext))

        op.Subscribe(
            Sub(io)
                Dim d = GetCurrentDevice()

                If d Is Nothing Then
                    MessageBox.Show("Could not read I/O configuration because the wrong device type was selected.", PathHelper.MessageBoxTitle,
                                    MessageBoxButton.OK, MessageBoxImage.Error)
                ElseIf io.Inputs.Count = 0 AndAlso io.Outputs.Count = 0 Then
                    d.DefaultIo()
                Else
                    d.UpdateIo(io.Inputs, io.Outputs)
                End If
            End Sub,
            Sub(ex) MessageBox.Show("Could not read I/O configuration:" & Environment.NewLine & ex.Message, PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error))
    End Sub

    Private Sub WriteIo(sender As Object, e As RoutedEventArgs)
        Dim d = GetCurrentDevice()

        If d Is Nothing Then
            MessageBox.Show("Could not write I/O configuration because the wrong device type was selected.", PathHelper.MessageBoxTitle,
                            MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' Builds the IoFile from the device's current Inputs and Outputs; OnNext is ignored,
        ' errors are shown, and completion shows the restart prompt formatted with the success
        ' text.
        Dim op = _app.PerformOperation(Of Unit)(1,
                                                New WriteIoOperation(_app.CurrentDeviceContext, New IoFile(d.Inputs, d.Outputs)))

        op.Subscribe(
            Sub(u)
            End Sub,
            Sub(ex) MessageBox.Show("Could not write I/O configuration:" & Environment.NewLine & ex.Message, PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error),
            Sub() MessageBox.Show(String.Format(My.Resources.RestartPrompt, "I/O configuration written."), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information))
    End Sub
End Class
End Namespace
