' Wraps a Device2N for binding by exposing its tool, parameter and job lists as CollectionViews
' and its settings objects directly. It also mirrors the device's input and output fields into a
' single BoardViewModel. SyncIo carries device collection changes to the board, and
' BoardItemsChanged carries board changes back into the device lists. The flags _isModifyingIo and
' _isModifyingBoards are set while one direction runs, so the change it causes in the other
' collection is ignored instead of echoing back. Existing fields are copied to the board in the
' constructor before the board's handler is attached.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Linq
Imports System.Windows.Data
Imports ZenroRo.Collections
Imports WELVANEX.Configurator.EYFR02N.Model
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.Model.IO
Imports WELVANEX.Configurator.ViewModel
Imports System.Windows

Namespace EYFR02N.ViewModel
Friend NotInheritable Class Device2NViewModel
    Inherits ViewModelBase

    Private ReadOnly _device As Device2N
    Private ReadOnly _tools, _primaryTools, _parameters, _jobs As CollectionView
    ''' <summary>
    ''' The only board in use: AddIo adds every field to it whatever the field's Board value.
    ''' </summary>
    Private ReadOnly _board As New BoardViewModel(0)

    ''' <summary>
    ''' Reentrancy guards. Each is true only while one sync direction is running, and the opposite
    ''' handler returns early when it sees it.
    ''' </summary>
    Private _isModifyingBoards, _isModifyingIo As Boolean

    Public Sub New(device As Device2N)
        If device Is Nothing Then Throw New ArgumentNullException("device")

        _device = device

        _tools = New ListCollectionView(_device.Tools)
        ' The primary tool list is the device's tools with Tool.NoTool placed first.
        Dim cptools As New FixedNotifyCollection(Of Tool)(_device.Tools.StartWith(Tool.NoTool))
        _primaryTools = New ListCollectionView(cptools)
        ' The view is refreshed whenever any item raises a property change, so it re-evaluates the
        ' changed tool.
        AddHandler cptools.ItemPropertyChanged, Sub() _primaryTools.Refresh()
        _parameters = New ListCollectionView(_device.Parameters)
        _jobs = New ListCollectionView(_device.Jobs)

        AddHandler _device.Inputs.CollectionChanged, AddressOf SyncIo
        AddHandler _device.Outputs.CollectionChanged, AddressOf SyncIo

        ' The initial contents are pushed to the board as a synthetic Add of the whole list. This
        ' happens before the board handler is attached on the last line, so the copy cannot echo
        ' back into the device.
        If _device.Inputs.Count > 0 Then
            SyncIo(_device.Inputs, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, _device.Inputs))
        End If
        If _device.Outputs.Count > 0 Then
            SyncIo(_device.Outputs, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, _device.Outputs))
        End If

        AddHandler _board.Items.CollectionChanged, AddressOf BoardItemsChanged
    End Sub

    Public ReadOnly Property Tools As CollectionView
        Get
            Return _tools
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
    Public ReadOnly Property Jobs As CollectionView
        Get
            Return _jobs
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

    Public ReadOnly Property ToolsNetSettings As ToolsNetSettings
        Get
            Return _device.ToolsNetSettings
        End Get
    End Property

    Public ReadOnly Property Board As BoardViewModel
        Get
            Return _board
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

    Private Sub SyncIo(sender As Object, e As NotifyCollectionChangedEventArgs)
        If _isModifyingBoards Then Return
        _isModifyingIo = True
        ' Any sender other than the Inputs list is treated as outputs.
        Dim type = If(sender Is _device.Inputs, IoType.Input, IoType.Output)
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
                AddIo(type, e.NewItems.Cast(Of IoFieldBase)())
            Case NotifyCollectionChangedAction.Remove
                Dim removeIo = e.OldItems.Cast(Of IoFieldBase)().ToList()
                ' Board items are IoViewModels rather than fields, so matching is done by slot
                ' (board number and position) instead of by reference.
                RemoveIoWhere(type, Function(v) removeIo.Any(
                    Function(o) o.Board = v.BoardNumber AndAlso
                                o.Position = v.Position))
            Case NotifyCollectionChangedAction.Replace
                ' The old items go first, so a new field at the same slot is not removed too.
                Dim removeIo = e.OldItems.Cast(Of IoFieldBase)().ToList()
                RemoveIoWhere(type, Function(v) removeIo.Any(
                    Function(o) o.Board = v.BoardNumber AndAlso
                                o.Position = v.Position))
                AddIo(type, e.NewItems.Cast(Of IoFieldBase)())
            Case NotifyCollectionChangedAction.Reset
                ' Reset removes every board item of this type and adds none back.
                RemoveIoWhere(type, Function(v) True)
        End Select
        _isModifyingIo = False
    End Sub

    Private Sub AddIo(type As IoType, fields As IEnumerable(Of IoFieldBase))
        For Each io As IoFieldBase In fields
            Dim number = io.Board
            ' A nonzero board number only triggers a message box; the field is still added to the
            ' single board.
            If number <> 0 Then
                MessageBox.Show(String.Format("No board {0} found for input.", (number)))
            End If

            If type = IoType.Input Then
                _board.AddItem(CType(io, InputField))
            Else
                _board.AddItem(CType(io, OutputField))
            End If
        Next
    End Sub

    Private Sub RemoveIoWhere(type As IoType, predicate As Func(Of IoViewModel, Boolean))
        If predicate Is Nothing Then Throw New ArgumentNullException("predicate")
        ' ToList takes a snapshot first, so removing items does not alter the collection being
        ' enumerated.
        Dim toRemove = (From v In _board.Items
                        Where v.Type = type AndAlso predicate(v)).ToList
        For Each io As IoViewModel In toRemove
            _board.Items.Remove(io)
        Next
    End Sub

    Private Sub BoardItemsChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        ' Ignores board changes made by SyncIo, which would otherwise add the device's own fields
        ' to it a second time.
        If _isModifyingIo Then Return
        _isModifyingBoards = True
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
                For Each i As IoViewModel In e.NewItems
                    OnIoAdded(i)
                Next
            Case NotifyCollectionChangedAction.Remove
                For Each i As IoViewModel In e.OldItems
                    OnIoRemoved(i)
                Next
            ' Old fields are removed from the device before the new ones are added, as
            ' OnIoRemoved removes every field at their slot.
            Case NotifyCollectionChangedAction.Replace
                For Each i As IoViewModel In e.OldItems
                    OnIoRemoved(i)
                Next
                For Each i As IoViewModel In e.NewItems
                    OnIoAdded(i)
                Next
        End Select
        _isModifyingBoards = False
    End Sub

    Private Sub OnIoAdded(io As IoViewModel)
        If io.Type = IoType.Input Then
            ' The view model's Code is cast to the input or output field type enum, and the board
            ' number and position are copied so the slot can be matched later.
            _device.Inputs.Add(New InputField(CType(io.Code, InputFieldType)) With {.Board = io.BoardNumber, .Position = io.Position})
        Else
            _device.Outputs.Add(New OutputField(CType(io.Code, OutputFieldType)) With {.Board = io.BoardNumber, .Position = io.Position})
        End If
    End Sub

    Private Sub OnIoRemoved(io As IoViewModel)
        If io.Type = IoType.Input Then
            ' Every device field at this slot is removed, including duplicates. The query is
            ' materialised first because the list is modified inside the loop.
            Dim ios = (From i In _device.Inputs
                       Where i.Position = io.Position AndAlso
                             i.Board = io.BoardNumber).ToList
            For Each i In ios
                _device.Inputs.Remove(i)
            Next
        Else
            Dim ios = (From i In _device.Outputs
                       Where i.Position = io.Position AndAlso
                             i.Board = io.BoardNumber).ToList
            For Each i In ios
                _device.Outputs.Remove(i)
            Next
        End If
    End Sub

    Public Sub UpdateIO(inputs As IList(Of InputField), outputs As IList(Of OutputField))
        ' Delegates to the device; any collection events this raises on Inputs or Outputs reach
        ' SyncIo through the handlers attached in the constructor.
        _device.UpdateIo(inputs, outputs)
    End Sub

    Public ReadOnly Property VinSelections As ObservableCollection(Of VinSelection)
        Get
            Return _device.VinSelections
        End Get
    End Property
End Class
End Namespace
