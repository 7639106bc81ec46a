' Presents an MPDevice to the configurator views: its tool and operator lists as collection views,
' its settings objects passed straight through, and its I/O fields regrouped into a list of
' boards. The boards and the device's Inputs and Outputs lists are kept in step in both
' directions. SyncIo copies changes in the device lists into board items, and BoardItemsChanged
' copies changes in board items back into the device lists. Two flags stop each direction from
' echoing into the other. Every path that changes I/O ends by asking each input tool to recheck
' its validity.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Data
Imports ZenroRo.Collections
Imports WELVANEX.Configurator.PELTALIN.Model
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.Model.IO
Imports WELVANEX.Configurator.ViewModel
Imports ZenroRo

Namespace PELTALIN.ViewModel
    ''' <summary>
    ''' Carries out the board list commands of IBoardListViewModel: add the internal board, add an
    ''' external board and delete a board.
    ''' </summary>
    Friend NotInheritable Class MPDeviceViewModel
        Inherits ViewModelBase
        Implements IBoardListViewModel

        ''' <summary>
        ''' The model instance that everything here reads and writes; it is set once in the
        ''' constructor.
        ''' </summary>
        Private ReadOnly _device As MPDevice

        Private ReadOnly _tools As CollectionView
        Private ReadOnly _inputTools As CollectionView
        Private ReadOnly _primaryTools As CollectionView
        ''' <summary>
        ''' Views OperatorViewModel wrappers that the constructor builds once into a separate list,
        ''' so operators added to the device later do not appear here.
        ''' </summary>
        Private ReadOnly _operators As CollectionView

        Private ReadOnly _boards As New ObservableCollection(Of BoardViewModel)
        ''' <summary>
        ''' _boards holds the board list, and the current item of this view is the selected board.
        ''' </summary>
        Private ReadOnly _boardsView As New ListCollectionView(_boards)

        ' workaround for collections pass-back modification
        Private _isModifyingBoards As Boolean
        ''' <summary>
        ''' Each flag is set while one sync direction runs. SyncIo sets _isModifyingIo so
        ''' BoardItemsChanged ignores the board item changes it causes. BoardItemsChanged sets
        ''' _isModifyingBoards so SyncIo ignores the device list changes it causes.
        ''' </summary>
        Private _isModifyingIo As Boolean

        Public Sub New(device As MPDevice)
            If device Is Nothing Then Throw New ArgumentNullException("device")

            _device = device

            _tools = New ListCollectionView(_device.Tools)
            _inputTools = New ListCollectionView(_device.InputTools)

            ' Choices for a primary tool: NoTool first, then the device's Tools, followed by its
            ' InputTools.
            Dim primaryToolsFixed As New FixedNotifyCollection(Of Tool)(_device.Tools.Concat(_device.InputTools).StartWith(Tool.NoTool))
            _primaryTools = New ListCollectionView(primaryToolsFixed)

            ' Refreshing on any item property change makes the view re-read the tools when one of
            ' them changes.
            AddHandler primaryToolsFixed.ItemPropertyChanged, Sub(sender, e) _
                                                                  _primaryTools.Refresh()

            _operators = New ListCollectionView(_device.Operators.Select(
                                                Function(o) New OperatorViewModel(o)).ToList())
            ' Starts with the first operator selected.
            _operators.MoveCurrentToFirst()

            ' These handlers are attached before the initial sync, but the sync below calls SyncIo
            ' directly rather than through these events.
            AddHandler _device.Inputs.CollectionChanged, AddressOf SyncIo
            AddHandler _device.Outputs.CollectionChanged, AddressOf SyncIo

            ' Replays the existing inputs, then outputs, as one Add each so the boards are built
            ' from them; the count checks skip empty lists.
            If _device.Inputs.Count > 0 Then SyncIo(_device.Inputs, New System.Collections.Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Add, _device.Inputs))
            If _device.Outputs.Count > 0 Then SyncIo(_device.Outputs, New System.Collections.Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Add, _device.Outputs))

            ' Boards built by the initial sync above arrive before this handler is attached, so
            ' OnBoardAdded is called for them here.
            AddHandler _boards.CollectionChanged, AddressOf BoardsChanged
            For Each b In _boards
                OnBoardAdded(b)
            Next

            ' Selects the first board, or nothing if no board was built.
            _boardsView.MoveCurrentToFirst()
        End Sub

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

        Public ReadOnly Property Operators As CollectionView
            Get
                Return _operators
            End Get
        End Property

        Public ReadOnly Property Settings As QualifierSettings
            Get
                Return _device.Settings
            End Get
        End Property

        Public ReadOnly Property AcopSettings As AcopSettings
            Get
                Return _device.AcopSettings
            End Get
        End Property

        Public ReadOnly Property EipSettings As EipSettings
            Get
                Return _device.EipSettings
            End Get
        End Property

        Public ReadOnly Property ToolsNetSettings As PELTALIN.Model.ToolsNetSettings
            Get
                Return _device.ToolsNetSettings
            End Get
        End Property

        Public ReadOnly Property PfcsSettings As PELTALIN.Model.PfcsSettings
            Get
                Return _device.PfcsSettings
            End Get
        End Property

        Public ReadOnly Property ProfinetSettings As ProfinetSettings
            Get
                Return _device.ProfinetSettings
            End Get
        End Property

        Public ReadOnly Property Boards As CollectionView Implements IBoardListViewModel.Boards
            Get
                Return _boardsView
            End Get
        End Property

        Public ReadOnly Property Inputs As IList(Of InputField)
            Get
                Return _device.Inputs
            End Get
        End Property

        Public ReadOnly Property Outputs As IList(Of OutputField)
            Get
                Return _device.Outputs
            End Get
        End Property

        ''' <summary>
        ''' Board number 0 is the internal board. At most one is allowed, and it goes to the front
        ''' of the list.
        ''' </summary>
        Public Sub AddInternalBoard() Implements IBoardListViewModel.AddInternalBoard
            ' internal Board
            If _boards.Any(Function(b) b.Number = 0) Then
                MessageBox.Show("An internal board has already been added.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return
            End If

            _boards.Insert(0, New BoardViewModel(0))
        End Sub

        Public Sub AddBoard() Implements IBoardListViewModel.AddBoard
            ' For example, boards 0, 1 and 3 give 2. Boards 1 to 4 give 5, so nothing is added and
            ' no message is shown.
            Dim boardNumber = GetNextBoardNumber()

            ' admits up to 4 external boards
            If boardNumber > 4 Then Return

            ' Inserting before the first higher number keeps the list ascending if it already was.
            ' With boards 0, 1 and 3 and number 2, the new board goes to index 2.
            For index = 0 To _boards.Count - 1
                If boardNumber < _boards(index).Number Then
                    ' insert new board before the first higher board
                    _boards.Insert(index, New BoardViewModel(boardNumber))
                    Return
                End If
            Next

            ' add after the last board
            _boards.Add(New BoardViewModel(boardNumber))
        End Sub

        ''' <summary>
        ''' Walks the board numbers in ascending order and returns the first one missing after 0.
        ''' Boards 0, 1, 3: 0 and 1 leave no gap, then 3 &gt; 1 + 1, so the result is 2. With no
        ''' boards, or only board 0, the result is 1. A repeated number counts once, since it is
        ''' never greater than lastNumber + 1.
        ''' </summary>
        Private Function GetNextBoardNumber() As Integer
            ' make a virtual empty number if there is none
            Dim lastNumber As Integer = 0

            For Each number In (From b In _boards Select n = b.Number Order By n)
                If number > lastNumber + 1 Then
                    ' found a gap and the last number will not reach the gap, so use the empty entry
                    Return lastNumber + 1
                End If

                lastNumber = number
            Next

            Return lastNumber + 1
        End Function

        Public Sub DeleteBoard(board As BoardViewModel) Implements IBoardListViewModel.DeleteBoard
            ' The device fields are removed first. Each removal reaches SyncIo, which takes the
            ' matching items out of the boards before the board itself is dropped.
            Dim inputItemsToRemove = _device.Inputs.Where(Function(i) i.Board = board.Number).ToList()

            For Each item In inputItemsToRemove
                _device.Inputs.Remove(item)
            Next

            Dim outputItemsToRemove = _device.Outputs.Where(Function(o) o.Board = board.Number).ToList()

            For Each item In outputItemsToRemove
                _device.Outputs.Remove(item)
            Next

            ' The Remove event reaches BoardsChanged, which unhooks this board's item list.
            _boards.Remove(board)

            RefreshInputToolValid()
        End Sub

        Private Sub SyncIo(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
            ' Changes made by BoardItemsChanged are already in the boards, so they are skipped
            ' here.
            If _isModifyingBoards Then Return

            _isModifyingIo = True

            ' Any sender other than the Inputs list is treated as Outputs.
            Dim type As IoType = If(sender Is _device.Inputs, IoType.Input, IoType.Output)

            Select Case e.Action
                Case Specialized.NotifyCollectionChangedAction.Add
                    AddIo(type, e.NewItems.Cast(Of IoFieldBase))
                Case Specialized.NotifyCollectionChangedAction.Remove
                    Dim fields = e.OldItems.Cast(Of IoFieldBase).ToList()
                    ' Board items are matched by board number and position only, so every item of
                    ' this type at a removed field's place is taken out.
                    RemoveIoWhere(type, Function(v) fields.Any(Function(o) o.Board = v.BoardNumber AndAlso o.Position = v.Position))
                Case Specialized.NotifyCollectionChangedAction.Replace
                    ' The old items go first, so a new field at the same place is not removed too.
                    Dim fields = e.OldItems.Cast(Of IoFieldBase).ToList()
                    RemoveIoWhere(type, Function(v) fields.Any(Function(o) o.Board = v.BoardNumber AndAlso o.Position = v.Position))
                    AddIo(type, e.NewItems.Cast(Of IoFieldBase))
                Case Specialized.NotifyCollectionChangedAction.Reset
                    ' A reset of either list drops the boards it leaves empty; boards still holding
                    ' items of the other type stay.
                    RemoveIoWhere(type, Function(v) True)

                    ' Boards are removed one at a time so each removal raises a Remove event, and
                    ' OnBoardRemoved unhooks that board. A Clear would raise Reset, which
                    ' BoardsChanged ignores.
                    For Each emptyBoard In _boards.Where(Function(b) b.Items.Count = 0).ToList()
                        _boards.Remove(emptyBoard)
                    Next
            End Select

            _isModifyingIo = False
        End Sub

        Private Sub AddIo(type As IoType, fields As IEnumerable(Of IoFieldBase))
            For Each field In fields
                ' A field for a board that is not in the list creates that board and appends it at
                ' the end, not in number order. Its Add event then hooks the board through
                ' BoardsChanged, except during the constructor's initial sync.
                Dim targetBoard = _boards.FirstOrDefault(Function(b) b.Number = field.Board)

                If targetBoard Is Nothing Then
                    targetBoard = New BoardViewModel(field.Board)
                    _boards.Add(targetBoard)
                End If

                If type = IoType.Input Then
                    targetBoard.AddItem(DirectCast(field, InputField))
                Else
                    targetBoard.AddItem(DirectCast(field, OutputField))
                End If
            Next

            RefreshInputToolValid()
        End Sub

        ''' <summary>
        ''' Takes matching items of the given type out of every board. Boards left empty stay in the
        ''' list; only the Reset case in SyncIo drops them.
        ''' </summary>
        Private Sub RemoveIoWhere(type As IoType, predicate As Func(Of IoViewModel, Boolean))
            If predicate Is Nothing Then Throw New ArgumentNullException("predicate")

            For Each board In _boards
                Dim itemsToRemove = board.Items.Where(Function(v) v.Type = type AndAlso predicate(v)).ToList()

                For Each item In itemsToRemove
                    board.Items.Remove(item)
                Next
            Next

            RefreshInputToolValid()
        End Sub

        ''' <summary>
        ''' Keeps a handler on the item list of each board in _boards, so edits in any board reach
        ''' BoardItemsChanged.
        ''' </summary>
        Private Sub BoardsChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
            Select Case e.Action
                Case Specialized.NotifyCollectionChangedAction.Add
                    For Each board In e.NewItems.Cast(Of BoardViewModel)()
                        OnBoardAdded(board)
                    Next
                Case Specialized.NotifyCollectionChangedAction.Remove
                    For Each board In e.OldItems.Cast(Of BoardViewModel)()
                        OnBoardRemoved(board)
                    Next
                Case Specialized.NotifyCollectionChangedAction.Replace
                    For Each board In e.NewItems.Cast(Of BoardViewModel)()
                        OnBoardAdded(board)
                    Next

                    For Each board In e.OldItems.Cast(Of BoardViewModel)()
                        OnBoardRemoved(board)
                    Next
            End Select
        End Sub

        ''' <summary>
        ''' If nothing is selected yet, the new board becomes the selection.
        ''' </summary>
        Private Sub OnBoardAdded(b As BoardViewModel)
            AddHandler b.Items.CollectionChanged, AddressOf BoardItemsChanged
            If _boardsView.CurrentItem Is Nothing Then
                _boardsView.MoveCurrentToPosition(_boards.IndexOf(b))
            End If
        End Sub

        ''' <summary>
        ''' Unhooks the board so later edits to its items no longer reach the device lists.
        ''' </summary>
        Private Sub OnBoardRemoved(b As BoardViewModel)
            RemoveHandler b.Items.CollectionChanged, AddressOf BoardItemsChanged
        End Sub

        Private Sub BoardItemsChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
            ' Changes made by SyncIo came from the device lists, so they are not written back.
            If _isModifyingIo Then Return

            _isModifyingBoards = True

            Select Case e.Action
                Case Specialized.NotifyCollectionChangedAction.Add
                    For Each io As IoViewModel In e.NewItems.Cast(Of IoViewModel)()
                        OnIoAdded(io)
                    Next
                Case Specialized.NotifyCollectionChangedAction.Remove
                    For Each io As IoViewModel In e.OldItems.Cast(Of IoViewModel)()
                        OnIoRemoved(io)
                    Next
                ' Replace is handled as a removal of the old items followed by an add of the new
                ' ones.
                Case Specialized.NotifyCollectionChangedAction.Replace
                    ' The old fields go first, as OnIoRemoved removes every field at their place.
                    For Each io As IoViewModel In e.OldItems.Cast(Of IoViewModel)()
                        OnIoRemoved(io)
                    Next

                    For Each io As IoViewModel In e.NewItems.Cast(Of IoViewModel)()
                        OnIoAdded(io)
                    Next
            End Select

            _isModifyingBoards = False
        End Sub

        Private Sub OnIoAdded(io As IoViewModel)
            If io.Type = IoType.Input Then
                ' The new device field is built from the item's code, board number and position.
                ' Its Add event reaches SyncIo, which ignores it because _isModifyingBoards is
                ' set.
                _device.Inputs.Add(New InputField(CType(io.Code, InputFieldType)) With {.Board = io.BoardNumber, .Position = io.Position})
            Else
                _device.Outputs.Add(New OutputField(CType(io.Code, OutputFieldType)) With {.Board = io.BoardNumber, .Position = io.Position})
            End If

            RefreshInputToolValid()
        End Sub

        Private Sub OnIoRemoved(io As IoViewModel)
            If io.Type = IoType.Input Then
                ' Every device input at the item's board and position is removed, so if several
                ' share one place they all go.
                Dim inputsToRemove = _device.Inputs.Where(Function(i) i.Position = io.Position AndAlso i.Board = io.BoardNumber).ToList()

                For Each item In inputsToRemove
                    _device.Inputs.Remove(item)
                Next
            Else
                ' Same rule for outputs: every field at this board and position is removed.
                Dim outputsToRemove = _device.Outputs.Where(Function(i) i.Position = io.Position AndAlso i.Board = io.BoardNumber).ToList()

                For Each item In outputsToRemove
                    _device.Outputs.Remove(item)
                Next
            End If

            RefreshInputToolValid()
        End Sub

        ''' <summary>
        ''' Hands the new lists to the device. Any change it makes to Inputs or Outputs reaches the
        ''' boards through the SyncIo handlers. The first board is then selected.
        ''' </summary>
        Public Sub UpdateIO(inputs As IList(Of InputField), outputs As IList(Of OutputField))
            _device.UpdateIo(inputs, outputs)

            _boardsView.MoveCurrentToFirst()
            RefreshInputToolValid()
        End Sub

        Public ReadOnly Property VinSelections As ObservableCollection(Of VinSelection)
            Get
                Return _device.VinSelections
            End Get
        End Property

        ''' <summary>
        ''' Asks each input tool to recheck its validity. Every method here that changes I/O calls
        ''' this at its end.
        ''' </summary>
        Private Sub RefreshInputToolValid()
            For Each tool In _device.InputTools
                tool.RefreshValid()
            Next
        End Sub
    End Class
End Namespace
