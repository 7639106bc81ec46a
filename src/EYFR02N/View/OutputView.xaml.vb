' Shows one board's output slots as a column of buttons in the grid and lets the user assign,
' replace or clear the output at each slot. Sixteen placeholder buttons fill rows 1 to 16; each
' output item of the board's view model gets its own button at its position, and the placeholders
' it covers are collapsed. The board's Items collection events keep the buttons in step, while a
' popup opened from any button writes the chosen output field into the current device's Outputs.
' ReadIo and WriteIo move the whole I/O configuration between the device and the application.
Imports System.Collections.Specialized
Imports System.Reactive.Linq
Imports System.Reactive
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Imports WELVANEX.Configurator.ViewModel
Imports WELVANEX.Configurator.Model.IO
Imports WELVANEX.Configurator.Model.Flash.IO
Imports WELVANEX.Configurator.EYFR02N.Model
Imports WELVANEX.Configurator.RCP


Namespace EYFR02N.View
Partial Friend Class OutputView
	Inherits UserControl

	Private ReadOnly _app As Application = DirectCast(System.Windows.Application.Current, Application)
	Private _vm As BoardViewModel

	''' <summary>
	''' Placeholder buttons, one per slot; slot i+1 lives at index i, so a 1-based position p maps
	''' to index p-1.
	''' </summary>
	Private ReadOnly _noneOutputs(15) As Button
	Private ReadOnly _realButtons As New List(Of Button)
	''' <summary>
	''' Maps every button in the column to the 1-based position an output chosen from it will get:
	''' placeholder i maps to i+1, and an item's button maps to that item's Position.
	''' </summary>
	Private ReadOnly _buttonIndexes As New Dictionary(Of Button, Integer)
	''' <summary>
	''' The button whose popup is open; CloseOutputPopup clears it, and AddOutput and SelectNone do
	''' nothing without it.
	''' </summary>
	Private _currentSender As Button
	Private _operator As Integer = 1


	Public Sub New()
		InitializeComponent()
	End Sub

	Private Sub grdIo_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles grdIo.DataContextChanged
		' DataContextChanged can come before Loaded, so the placeholders must exist before they
		' are indexed below.
		EnsureNoneButtonsCreated()

		Dim oldBoard = TryCast(e.OldValue, BoardViewModel)
		If oldBoard IsNot Nothing Then
			' Detaching the old collection stops its later changes from adding buttons for a board
			' that is no longer shown.
			RemoveHandler oldBoard.Items.CollectionChanged, AddressOf BoardItemsChanged
		End If

		Dim newBoard = TryCast(e.NewValue, BoardViewModel)
		_vm = newBoard
		If newBoard IsNot Nothing Then
			AddHandler newBoard.Items.CollectionChanged, AddressOf BoardItemsChanged
		End If

		' Item buttons belong to the old board and are rebuilt below; placeholders are reused and
		' only re-indexed.
		For Each realButton In _realButtons
			Me.grdIo.Children.Remove(realButton)
		Next
		_realButtons.Clear()
		_buttonIndexes.Clear()

		For i = 0 To _noneOutputs.Length - 1
			_buttonIndexes.Add(_noneOutputs(i), (i + 1))
		Next

		Dim conv = TryCast(FindResource("InternalVisConv"), InternalIoVisibilityConverter)
		For Each b In _noneOutputs
			If Not grdIo.Children.Contains(b) Then
				grdIo.Children.Add(b)
			End If

			' Placeholders collapsed for the previous board's items are reset here, then
			' recomputed by the converter for the new board.
			b.Visibility = Nothing
			b.IsEnabled = (_vm IsNot Nothing)
			b.Visibility = conv.CalculateVisibility(newBoard, b)
		Next

		If newBoard IsNot Nothing Then
			AddIo(newBoard.Items)
		End If

		' Re-evaluates each remaining Visibility binding so every button reflects the new board.
		For Each element In grdIo.Children
			Dim beb = BindingOperations.GetBindingExpressionBase(element, VisibilityProperty)
			If beb IsNot Nothing Then
				beb.UpdateTarget()
			End If
		Next
	End Sub

	Private Sub IoView_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
		EnsureNoneButtonsCreated()
	End Sub

	Private Sub EnsureNoneButtonsCreated()
		' The array is filled in one pass, so a set first element means all sixteen exist.
		If _noneOutputs(0) IsNot Nothing Then
			Return
		End If

		For i = 0 To 15
			Dim b = CreateIoSelectorButton(Nothing)
			b.IsEnabled = False
			Grid.SetRow(b, (i + 1))
			Grid.SetColumn(b, 1)
			grdIo.Children.Add(b)
			_noneOutputs(i) = b
		Next
	End Sub

	Private Sub BoardItemsChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
		Select Case e.Action
			Case NotifyCollectionChangedAction.Add
				Me.AddIo(e.NewItems.Cast(Of IoViewModel)())

			Case NotifyCollectionChangedAction.Remove
				Me.RemoveIo(e.OldItems.Cast(Of IoViewModel)())

			Case NotifyCollectionChangedAction.Replace
				Me.RemoveIo(e.OldItems.Cast(Of IoViewModel)())
				Me.AddIo(e.NewItems.Cast(Of IoViewModel)())

			Case NotifyCollectionChangedAction.Reset
				' ToList takes a snapshot because RemoveIo removes entries from _realButtons while
				' working.
				Me.RemoveIo(Me._realButtons.Select(Function(b) DirectCast(b.DataContext, IoViewModel)).ToList())
		End Select
	End Sub

	Private Sub AddIo(items As IEnumerable(Of IoViewModel))
		For Each vm In items.Where(Function(i) i.Type = IoType.Output)
			Dim b = CreateIoSelectorButton(vm)
			Grid.SetRow(b, vm.Position)
			If vm.Type = IoType.Output Then
				Grid.SetColumn(b, 1)

				' Collapses every placeholder the item spans; for Position 3 and Size 2 that is
				' indices 2 and 3, meaning slots 3 and 4. Position must be at least 1 and
				' Position+Size-1 at most 16, or the array index throws.
				For pos = vm.Position To vm.Position + vm.Size - 1
					_noneOutputs(pos - 1).Visibility = Visibility.Collapsed
				Next
			End If
			grdIo.Children.Add(b)
			_realButtons.Add(b)

			' Replaces the placeholder's mapping for this slot with the item's own button, so a
			' choice made from it keeps the item's start position.
			_buttonIndexes.Add(b, vm.Position)
		Next
	End Sub

	Private Function CreateIoSelectorButton(dataContext As Object) As Button
		Dim b = New Button()
		b.DataContext = dataContext
		b.Style = DirectCast(FindResource("OperatorIoSelector"), Style)
		AddHandler b.Click, AddressOf SelectOutput
		Dim mb = New MultiBinding()
		mb.Converter = DirectCast(FindResource("InternalVisConv"), InternalIoVisibilityConverter)
		' The converter receives both the board and the button, so it can decide each button's
		' visibility from the two together.
		mb.Bindings.Add(New Binding("DataContext") With {
			.ElementName = "grdIo"
		})
		mb.Bindings.Add(New Binding() With {
			.Source = b
		})
		BindingOperations.SetBinding(b, VisibilityProperty, mb)
		Return b
	End Function

	Private Sub RemoveIo(items As IEnumerable(Of IoViewModel))
		For Each vm In items.Where(Function(i) i.Type = IoType.Output)
			For Each bx In _realButtons
				If bx.DataContext Is vm Then
					Me.grdIo.Children.Remove(bx)
					' Removing from the list being looped over is allowed only because the loop
					' exits right after.
					_realButtons.Remove(bx)
					_buttonIndexes.Remove(bx)
					Exit For
				End If
			Next

			If vm.Type = IoType.Output Then
				' Shows again the placeholders this item had hidden, so the slots can be picked
				' once more.
				For pos = vm.Position To vm.Position + vm.Size - 1
					_noneOutputs(pos - 1).Visibility = Visibility.Visible
				Next
			End If
		Next
	End Sub

	Private Function GetCurrentDevice() As Device2N
		Return TryCast(_app.CurrentDevice, Device2N)
	End Function

	Private Sub SelectOperator(sender As Object, e As RoutedEventArgs)
		Dim b = DirectCast(sender, RadioButton)
		' The radio button's caption is the operator number; text that is not an integer makes
		' Parse throw.
		_operator = Int32.Parse(b.Content.ToString())
	End Sub

	Private Sub SelectNone(sender As Object, e As RoutedEventArgs)
		If _currentSender Is Nothing OrElse _vm Is Nothing Then
			CloseOutputPopup()
			Return
		End If

		' The grid row equals the 1-based slot position, so it finds the output item that starts
		' at this button. Removing it raises Remove on Items, which restores the placeholders.
		Dim row = Grid.GetRow(_currentSender)
		For Each ioVm In _vm.Items
			If ioVm.Type = IoType.Output AndAlso ioVm.Position = row Then
				_vm.Items.Remove(ioVm)
				Exit For
			End If
		Next

		CloseOutputPopup()
	End Sub

	Private Sub CloseOutputPopup()
		Me._currentSender = Nothing
		Me.popOutputs.IsOpen = False
	End Sub

	Private Sub AddOutput(output As OutputField)
		If Me._currentSender Is Nothing OrElse _vm Is Nothing Then
			CloseOutputPopup()
			Return
		End If

		Dim dev = GetCurrentDevice()

		output.Board = _vm.Number
		output.Position = _buttonIndexes(Me._currentSender)
		output.Operator = _operator

		' ToList is needed because the loop removes from the collection it came from. Any output
		' on this board whose range intersects the new one is dropped first, so slots never hold
		' two outputs.
		For Each overlapping In dev.Outputs.Where(Function(i) IoOverlaps(i, output)).ToList()
			dev.Outputs.Remove(overlapping)
		Next
		dev.Outputs.Add(output)

		CloseOutputPopup()
	End Sub

	Private Sub SelectOutput(sender As Object, e As RoutedEventArgs)
		If _vm Is Nothing Then
			Return
		End If

		CloseOutputPopup()

		' CloseOutputPopup above cleared the previous button, so only this one is remembered.
		_currentSender = DirectCast(sender, Button)
		popOutputs.PlacementTarget = _currentSender
		popOutputs.Placement = System.Windows.Controls.Primitives.PlacementMode.Center
		popOutputs.IsOpen = True
		grdSingle.Visibility = Visibility.Visible
	End Sub

	Private Sub IndexOutput(sender As Object, e As RoutedEventArgs)
		' The button's Tag holds the field type as a number; the indexed field is created with 1
		' as its second argument.
		AddOutput(New IndexedOutputField(CType(CUShort(DirectCast(sender, Button).Tag), OutputFieldType), 1))
	End Sub

	Private Sub OutputSelected(sender As Object, e As RoutedEventArgs)
		AddOutput(New OutputField(CType(CUShort(DirectCast(sender, Button).Tag), OutputFieldType)))
	End Sub

	Private Shared Function IoOverlaps(left As IoFieldBase, right As IoFieldBase) As Boolean
		If left Is Nothing Then
			' Two missing fields count as overlapping; only one missing counts as not overlapping.
			Return right Is Nothing
		ElseIf right Is Nothing Then
			Return False
		End If

		If left.Board <> right.Board Then
			Return False
		End If

		' Inclusive ranges intersect when each one ends at or after the other's start: position 3
		' size 2 (3..4) and position 4 size 1 (4..4) overlap, but with position 5 the test 4 >= 5
		' fails.
		Return (((left.Position + left.Size - 1) >= right.Position) AndAlso
				((right.Position + right.Size - 1) >= left.Position))
	End Function

	Private Sub ReadIo(sender As Object, e As RoutedEventArgs)
		Dim o = _app.PerformOperation(Of IoFile)(1,
								New ReadIoOperation(_app.CurrentDeviceContext))
		o.Subscribe(Sub(io)
						Dim dev = GetCurrentDevice()
						If dev Is Nothing Then
							MessageBox.Show("Could not read I/O configuration because the wrong device type was selected.",
											ZenroRo.PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
							Return
						End If

						' A read with neither inputs nor outputs makes the device fall back to its
						' defaults instead of taking the empty lists.
						If io.Inputs.Count = 0 AndAlso io.Outputs.Count = 0 Then
							dev.DefaultIo()
						Else
							dev.UpdateIo(io.Inputs, io.Outputs)
						End If
					End Sub,
					Sub(ex)
						MessageBox.Show(String.Format("Could not read I/O configuration:{0}{1}",
										Environment.NewLine, ex.Message),
										ZenroRo.PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
					End Sub)
	End Sub

	Private Sub WriteIo(sender As Object, e As RoutedEventArgs)
		Dim dev = GetCurrentDevice()
		If dev Is Nothing Then
			MessageBox.Show("Could not write I/O configuration because the wrong device type was selected.",
							ZenroRo.PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
			Return
		End If

		Dim o = _app.PerformOperation(Of Unit)(1,
								New WriteIoOperation(_app.CurrentDeviceContext, New IoFile(dev.Inputs, dev.Outputs)))
		o.Subscribe(Sub(u)
					End Sub,
					Sub(ex)
						MessageBox.Show(String.Format("Could not write I/O configuration:{0}{1}",
										Environment.NewLine, ex.Message),
										ZenroRo.PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
					End Sub,
					Sub() MessageBox.Show(String.Format(My.Resources.Resources.RestartPrompt, "I/O configuration written."),
						 ZenroRo.PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information))
	End Sub

End Class
End Namespace
