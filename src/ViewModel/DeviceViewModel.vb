Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Data
Imports ZenroRo
Imports ZenroRo.Collections, ZenroRo.Common
Imports WELVANEX.Configurator.Common, WELVANEX.Configurator.Model.IO

Namespace ViewModel

	Friend NotInheritable Class DeviceViewModel
		Inherits ViewModelBase : Implements IBoardListViewModel

		Private ReadOnly _device As Model.Device
		Private ReadOnly _tools As CollectionView
		Private ReadOnly _inputTools As CollectionView
		Private ReadOnly _primaryTools As CollectionView
		Private ReadOnly _parameters As CollectionView
		Private ReadOnly _groups As CollectionView
		Private ReadOnly _jobs As CollectionView
		Private ReadOnly _boards As New ObservableCollection(Of BoardViewModel)
		Private ReadOnly _boardsView As New ListCollectionView(_boards)
		''' <summary>
		''' Both flags break the loop between the two sides: while SyncIo copies device fields onto
		''' boards, BoardItemsChanged ignores the resulting item events, and the reverse holds for
		''' _isModifyingBoards.
		''' </summary>
		Private _isModifyingBoards As Boolean
		Private _isModifyingIo As Boolean

#Region " Constructor "

		Public Sub New(ByVal device As Model.Device)

			If (device Is Nothing) Then Throw New ArgumentNullException(NameOf(device))

			_device = device
			_tools = New ListCollectionView(_device.Tools)
			_inputTools = New ListCollectionView(_device.InputTools)

			' It is not really concevable that the tool list will ever be modified; however, in the interest of being safe
			' we still set up a collection that's notified to refresh the primary tools list when a tool is modified.
			Dim allTools = New FixedNotifyCollection(Of Model.Tool)(
				_device.Tools.Concat(_device.InputTools).StartWith(Model.Tool.NoTool))
			_primaryTools = New ListCollectionView(allTools)
			AddHandler allTools.ItemPropertyChanged, Sub(sender, e) _primaryTools.Refresh()

			_parameters = New ListCollectionView(_device.Parameters)
			_groups = New ListCollectionView(_device.Groups)
			_jobs = New ListCollectionView(_device.Jobs)

			AddHandler _device.Inputs.CollectionChanged, AddressOf SyncIo
			AddHandler _device.Outputs.CollectionChanged, AddressOf SyncIo

			' Existing fields are replayed as an Add so the boards start out matching the device.
			' An empty list is skipped.
			If _device.Inputs.Count > 0 Then SyncIo(_device.Inputs, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, _device.Inputs))
			If _device.Outputs.Count > 0 Then SyncIo(_device.Outputs, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, _device.Outputs))

			' Boards created by the initial sync above arrive before this handler is attached, so
			' OnBoardAdded is called for them here.
			AddHandler _boards.CollectionChanged, AddressOf BoardsChanged
			For Each b In _boards
				OnBoardAdded(b)
			Next
			' Nothing was selected while the initial boards were built, so the first one is
			' selected here.
			_boardsView.MoveCurrentToFirst()

		End Sub

#End Region

		Public ReadOnly Property Tools As CollectionView
			Get
				Return _tools
			End Get
		End Property

		Public ReadOnly Property InputTools As CollectionView
			Get
				Return _inputTools
			End Get
		End Property

		Public ReadOnly Property PrimaryTools As CollectionView
			Get
				Return _primaryTools
			End Get
		End Property

		Public ReadOnly Property Parameters As CollectionView
			Get
				Return _parameters
			End Get
		End Property

		Public ReadOnly Property Groups As CollectionView
			Get
				Return _groups
			End Get
		End Property

		Public ReadOnly Property Jobs As CollectionView
			Get
				Return _jobs
			End Get
		End Property

		Public ReadOnly Property Settings As Model.QualifierSettings
			Get
				Return _device.Settings
			End Get
		End Property

		Public ReadOnly Property AcopSettings As Model.AcopSettings
			Get
				Return _device.AcopSettings
			End Get
		End Property

		Public ReadOnly Property EipSettings As Model.EipSettings
			Get
				Return _device.EipSettings
			End Get
		End Property

		Public ReadOnly Property ToolsNetSettings As Model.ToolsNetSettings
			Get
				Return _device.ToolsNetSettings
			End Get
		End Property

		Public ReadOnly Property PfcsSettings As Model.PfcsSettings
			Get
				Return _device.PfcsSettings
			End Get
		End Property

		Public ReadOnly Property Boards As CollectionView Implements IBoardListViewModel.Boards
			Get
				Return _boardsView
			End Get
		End Property

		Public ReadOnly Property Inputs As IList(Of Model.IO.InputField)
			Get
				Return _device.Inputs
			End Get
		End Property

		Public ReadOnly Property Outputs As IList(Of Model.IO.OutputField)
			Get
				Return _device.Outputs
			End Get
		End Property

#Region " Board/IO List Management "

		Public Sub AddInternalBoard() Implements IBoardListViewModel.AddInternalBoard

			' Do nothing if the internal board has already been added.
			If _boards.Any(Function(b) b.Number = 0) Then
				MessageBox.Show("An internal board has already been added.", PathHelper.MessageBoxTitle,
					MessageBoxButton.OK, MessageBoxImage.Exclamation)
				Exit Sub
			End If

			' Just throw it at the beginning (it should always be board 0)
			_boards.Insert(0, New BoardViewModel(0))

		End Sub

		Public Sub AddBoard() Implements IBoardListViewModel.AddBoard

			Dim number = GetNextBoardNumber()
			' AddBoard only hands out boards 1 to 4; board 0 comes only from AddInternalBoard or
			' from device fields.
			If (number > 4) Then Exit Sub

			' Insert it so that the board list always remains sorted
			For i = 0 To _boards.Count - 1
				If (number < _boards(i).Number) Then
					_boards.Insert(i, New BoardViewModel(number))
					Exit Sub
				End If
			Next
			_boards.Add(New BoardViewModel(number))

		End Sub

		Private Function GetNextBoardNumber() As Integer

			' Find the first number that isn't in the list
			Dim boardNum = 0
			For Each number In _boards.Select(Function(b) b.Number).OrderBy(Function(n) n)
				' The first gap above the previous number is returned. For example, {0, 1, 3}
				' gives 2, {2, 3} gives 1, an empty list gives 1 and {0, 1, 2} gives 3. Board 0 is
				' never returned.
				If (number > (boardNum + 1)) Then Return boardNum + 1
				boardNum = number
			Next
			Return boardNum + 1

		End Function

		Public Sub DeleteBoard(ByVal board As BoardViewModel) Implements IBoardListViewModel.DeleteBoard

			' Remove all input and output fields
			Dim inputs = _device.Inputs.Where(Function(i) i.Board = board.Number).ToList()
			For Each input As InputField In inputs
				_device.Inputs.Remove(input)
			Next

			Dim outputs = _device.Outputs.Where(Function(o) o.Board = board.Number).ToList()
			For Each output In outputs
				_device.Outputs.Remove(output)
			Next

			' Remove from board list
			_boards.Remove(board)

			' remove any input tools if all the input tools are removed
			RefreshInputToolValid()

		End Sub

		Private Sub SyncIo(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)

			' Set while board edits are being written back to the device, so the device changes
			' they raise must not be mirrored onto the boards a second time.
			If (_isModifyingBoards) Then Exit Sub

			_isModifyingIo = True

			' Get the io type
			Dim type = If(sender Is _device.Inputs, IoType.Input, IoType.Output)

			' Update boards
			Select Case e.Action

				Case NotifyCollectionChangedAction.Add
					' The IO type comes only from which collection raised the event. Any sender
					' other than Inputs is treated as outputs.
					AddIo(type, e.NewItems.Cast(Of IoFieldBase))

				Case NotifyCollectionChangedAction.Remove
					' Find all the IO
					Dim fields = e.OldItems.Cast(Of IoFieldBase).ToList()

					' Search for an io view model of that type and location on one of boards and remove it.
					RemoveIoWhere(type, Function(v) fields.Any(Function(f) f.Board = v.BoardNumber AndAlso f.Position = v.Position))

				Case NotifyCollectionChangedAction.Replace
					' Find all the IO
					Dim fields = e.OldItems.Cast(Of IoFieldBase).ToList()

					' Search for an io view model of that type and location on one of boards and remove it.
					' This goes first, so a new field at the same place is not removed with the old one.
					RemoveIoWhere(type, Function(v) fields.Any(Function(f) f.Board = v.BoardNumber AndAlso f.Position = v.Position))

					AddIo(type, e.NewItems.Cast(Of IoFieldBase))

				Case NotifyCollectionChangedAction.Reset
					' Just clear everything out.
					RemoveIoWhere(type, Function(v) True)
					' Boards left empty are removed one at a time so that each removal raises a
					' Remove event and OnBoardRemoved unhooks its handler. BoardsChanged ignores
					' Reset, so Clear would leave the handlers attached. Boards that still hold
					' fields of the other list stay.
					For Each emptyBoard In _boards.Where(Function(b) b.Items.Count = 0).ToList()
						_boards.Remove(emptyBoard)
					Next

			End Select

			_isModifyingIo = False

		End Sub

		Private Sub AddIo(ByVal type As IoType, ByVal fields As IEnumerable(Of Model.IO.IoFieldBase))
			For Each field In fields

				' Add the board if any of the io uses it
				Dim board = _boards.FirstOrDefault(Function(b) b.Number = field.Board)
				If (board Is Nothing) Then
					board = New BoardViewModel(field.Board)
					' The board is appended at the end. The BoardsChanged handler hooks its item
					' events and selects it if nothing is selected yet.
					_boards.Add(board)
				End If

				If (type = IoType.Input) Then
					board.AddItem(DirectCast(field, InputField))
				Else
					board.AddItem(DirectCast(field, OutputField))
				End If

			Next
			' update the input tool valid flag on the tool peferences
			RefreshInputToolValid()
		End Sub

		Private Sub RemoveIoWhere(ByVal type As IoType, ByVal predicate As Func(Of IoViewModel, Boolean))
			If (predicate Is Nothing) Then Throw New ArgumentNullException(NameOf(predicate))

			For Each board In _boards

				' Search for an io view model of that type and location on one of boards
				' and remove it.
				Dim views = board.Items.Where(Function(v) v.Type = type AndAlso predicate(v)).ToList()
				For Each view As IoViewModel In views
					board.Items.Remove(view)
				Next

			Next

			' update the input tool valid flag on the tool peferences
			RefreshInputToolValid()
		End Sub

		Private Sub BoardsChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)

			' Only Add, Remove and Replace are handled. Move and Reset leave the item handlers as
			' they are.
			Select Case e.Action
				Case NotifyCollectionChangedAction.Add
					For Each board As BoardViewModel In e.NewItems
						OnBoardAdded(board)
					Next
				Case NotifyCollectionChangedAction.Remove
					For Each board As BoardViewModel In e.OldItems
						OnBoardRemoved(board)
					Next
				Case NotifyCollectionChangedAction.Replace
					For Each board As BoardViewModel In e.NewItems
						OnBoardAdded(board)
					Next
					For Each board As BoardViewModel In e.OldItems
						OnBoardRemoved(board)
					Next
			End Select

		End Sub

		Private Sub OnBoardAdded(ByVal b As BoardViewModel)
			AddHandler b.Items.CollectionChanged, AddressOf BoardItemsChanged

			' Select this board as long as nothing is selected
			If (_boardsView.CurrentItem Is Nothing) Then _boardsView.MoveCurrentToPosition(_boards.IndexOf(b))
		End Sub

		Private Sub OnBoardRemoved(ByVal b As BoardViewModel)
			RemoveHandler b.Items.CollectionChanged, AddressOf BoardItemsChanged
		End Sub

		Private Sub BoardItemsChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)

			' Set while SyncIo is filling boards from device fields, so those item events must not
			' be written back to the device as new fields.
			If (_isModifyingIo) Then Exit Sub

			_isModifyingBoards = True

			Select Case e.Action
				Case NotifyCollectionChangedAction.Add
					For Each item As IoViewModel In e.NewItems
						OnIoAdded(item)
					Next
				Case NotifyCollectionChangedAction.Remove
					For Each item As IoViewModel In e.OldItems
						OnIoRemoved(item)
					Next
				Case NotifyCollectionChangedAction.Replace
					' The old fields go first, as OnIoRemoved removes every field at their place.
					For Each item As IoViewModel In e.OldItems
						OnIoRemoved(item)
					Next
					For Each item As IoViewModel In e.NewItems
						OnIoAdded(item)
					Next
			End Select

			_isModifyingBoards = False

		End Sub

		Private Sub OnIoAdded(ByVal io As IoViewModel)
			If (io.Type = IoType.Input) Then
				' A new model field is built from the view's code, board and position. SyncIo
				' skips the Add event this raises because _isModifyingBoards is set.
				_device.Inputs.Add(New InputField(CType(io.Code, InputFieldType)) With
					{.Board = io.BoardNumber, .Position = io.Position})
			Else
				_device.Outputs.Add(New OutputField(CType(io.Code, OutputFieldType)) With
					{.Board = io.BoardNumber, .Position = io.Position})
			End If

			' update the input tool valid flag on the tool peferences
			RefreshInputToolValid()
		End Sub

		Private Sub OnIoRemoved(ByVal io As IoViewModel)
			' Find the io fields with the same position
			If (io.Type = IoType.Input) Then
				' Every field of this type at the same board and position is removed, so
				' duplicates are all removed together.
				Dim inputs = _device.Inputs.Where(Function(i) i.Position = io.Position AndAlso i.Board = io.BoardNumber).ToList()
				For Each input As InputField In inputs
					_device.Inputs.Remove(input)
				Next
			Else
				Dim outputs = _device.Outputs.Where(Function(i) i.Position = io.Position AndAlso i.Board = io.BoardNumber).ToList()
				For Each output In outputs
					_device.Outputs.Remove(output)
				Next
			End If

			' update the input tool valid flag on the tool peferences
			RefreshInputToolValid()
		End Sub

		Public Sub UpdateIO(inputs As IList(Of Model.IO.InputField), outputs As IList(Of Model.IO.OutputField))
			_device.UpdateIo(inputs, outputs)

			_boardsView.MoveCurrentToFirst()

			RefreshInputToolValid()
		End Sub

#End Region

#Region " Acs Properties "

		Public ReadOnly Property VinSelections As ObservableCollection(Of Model.VinSelection)
			Get
				Return _device.VinSelections
			End Get
		End Property

#End Region

		Private Sub RefreshInputToolValid()
			For Each tool In _device.InputTools
				tool.RefreshValid()
			Next
		End Sub

	End Class

End Namespace
