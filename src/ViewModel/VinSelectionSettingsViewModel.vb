' Presents a qualifier's VIN selection settings for editing, along with its list of VinSelection
' entries. It also keeps a list of numbered character positions that the user can mark as the
' positions to match. The length of that list follows the active scan length, and the marks start
' out from the first selection's MatchValue and MatchIndex. Changing a mark raises MatchLength,
' which each VinSelectionViewModel listens for so it can re-lay its stored value. Selections
' mirrors the base collection, and adding or removing entries goes through the base collection.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports ZenroRo.Common
Imports System.Linq
Imports ZenroRo.Collections
Imports WELVANEX.Configurator.Model

Namespace ViewModel
Friend NotInheritable Class VinSelectionSettingsViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Set while this class changes marks itself. While it is set, MatchCharacterPropertyChanged
    ''' does not raise MatchLength for each item.
    ''' </summary>
    Private _changingMatchCharacters As Boolean

    Private ReadOnly _parametersOnly As Boolean
    Private ReadOnly _qualifier As QualifierSettings

    Private ReadOnly _matchCharacters As New ObservableCollection(Of SelectableIndex)
    Private ReadOnly _baseSelections As ObservableCollection(Of VinSelection)
    Private ReadOnly _selections As MirrorObservableCollection(Of VinSelection, VinSelectionViewModel)

    Public Sub New(ByVal qualifier As QualifierSettings, ByVal selections As ObservableCollection(Of VinSelection), ByVal parametersOnly As Boolean)
        If qualifier Is Nothing Then Throw New ArgumentNullException("qualifier")
        If selections Is Nothing Then Throw New ArgumentNullException("selections")

        _qualifier = qualifier
        _parametersOnly = parametersOnly
        _baseSelections = selections
        ' Each wrapper receives Me so it can read MatchCharacters and MatchLength and listen for
        ' MatchLength changes.
        _selections = MirrorObservableCollection.Create(Of VinSelection, VinSelectionViewModel, ObservableCollection(Of VinSelection))(selections, Function(vs) New VinSelectionViewModel(vs, Me))

        ForwardPropertyChanges(_qualifier, New String() {"VinSelectionMode", "VinLength", "SelectorLength", "SecondScanTimeout", "VinNoMatchBehavior"})

        AddHandler _qualifier.PropertyChanged, AddressOf Qualifier_PropertyChanged
        AddHandler _baseSelections.CollectionChanged, AddressOf Selections_CollectionChanged
        ' This handler must be attached before SyncMatchCharacters runs, so the positions it
        ' creates get their PropertyChanged handlers.
        AddHandler _matchCharacters.CollectionChanged, AddressOf MatchCharacters_CollectionChanged

        SyncMatchCharacters()
        ' Called directly to apply the first selection's marks; it never reads its event
        ' arguments.
        Selections_CollectionChanged(selections, Nothing)
    End Sub

    Public ReadOnly Property ParametersOnly() As Boolean
        Get
            Return _parametersOnly
        End Get
    End Property

    Private Sub Selections_CollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        ' Only the first selection drives the position marks.
        If _baseSelections Is Nothing OrElse _baseSelections.Count = 0 Then Return

        Try
            _changingMatchCharacters = True
            Dim selection As VinSelection = _baseSelections(0)
            ' Returning inside Try still runs Finally, so the flag is cleared.
            If String.IsNullOrEmpty(selection.MatchValue) Then Return
            For Each mc In MatchCharacters
                mc.Selected = False
            Next

            ' i indexes MatchValue, and MatchIndex is the 1-based position of its first character.
            ' The bounds keep the target slot inside the list. For example, with MatchIndex 3,
            ' MatchValue "AB?C" and 17 positions, i runs from 0 to 3 and marks slots 2 to 5 as
            ' selected, selected, unselected, selected, since '?' is a gap.
            For i As Integer = Math.Max(0, 1 - selection.MatchIndex) To Math.Min(selection.MatchValue.Length, MatchCharacters.Count - selection.MatchIndex + 1) - 1
                MatchCharacters(i + selection.MatchIndex - 1).Selected = selection.MatchValue(i) <> "?"c
            Next
        Finally
            _changingMatchCharacters = False
        End Try
    End Sub

    Private Sub MatchCharacters_CollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        If e.NewItems IsNot Nothing Then
            For Each mc In e.NewItems.OfType(Of SelectableIndex)()
                AddHandler mc.PropertyChanged, AddressOf MatchCharacterPropertyChanged
            Next
        End If
        If e.OldItems IsNot Nothing Then
            For Each mc In e.OldItems.OfType(Of SelectableIndex)()
                RemoveHandler mc.PropertyChanged, AddressOf MatchCharacterPropertyChanged
            Next
        End If
        ' Adding or removing positions can change how many are selected.
        OnPropertyChanged("MatchLength")
    End Sub

    Private Sub MatchCharacterPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' Skips marks changed by Selections_CollectionChanged. Setting the flag here also stops
        ' the notification from re-entering this handler.
        If _changingMatchCharacters Then Return
        Try
            _changingMatchCharacters = True
            If String.Equals(e.PropertyName, "Selected") Then
                OnPropertyChanged("MatchLength")
            End If
        Finally
            _changingMatchCharacters = False
        End Try
    End Sub

    Private Sub Qualifier_PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If String.Equals(e.PropertyName, "VinLength") Then
            OnPropertyChanged("VinLength")
            SyncMatchCharacters()
        ElseIf String.Equals(e.PropertyName, "SelectorLength") Then
            OnPropertyChanged("SelectorLength")
            SyncMatchCharacters()
        ElseIf String.Equals(e.PropertyName, "VinSelectionMode") Then
            OnPropertyChanged("VinSelectionMode")
            SyncMatchCharacters()
        End If
    End Sub

    Private Sub SyncMatchCharacters()
        ' Single-scan mode uses the VIN length; any other mode uses the selector length. The count
        ' is the value from Switch's first branch, or 25 from its second.
        Dim active = If(_qualifier.VinSelectionMode = VinSelectionMode.SingleScan, _qualifier.VinLength, _qualifier.SelectorLength)
        Dim activeLength = active.Switch(Function(l) l, Function() 25)

        ' Positions are numbered from 1 and are changed only at the end, so existing ones keep
        ' their index and mark. For example, going from 17 to 20 adds positions 18, 19 and 20.
        While _matchCharacters.Count < activeLength
            _matchCharacters.Add(New SelectableIndex(_matchCharacters.Count + 1))
        End While
        While _matchCharacters.Count > activeLength
            _matchCharacters.RemoveAt(_matchCharacters.Count - 1)
        End While
    End Sub

#Region " Top level properties "
    Public Property VinSelectionMode() As VinSelectionMode
        Get
            Return _qualifier.VinSelectionMode
        End Get
        Set(ByVal value As VinSelectionMode)
            _qualifier.VinSelectionMode = value
        End Set
    End Property

    Public Property VinLength() As ScanLength
        Get
            Return _qualifier.VinLength
        End Get
        Set(ByVal value As ScanLength)
            _qualifier.VinLength = value
        End Set
    End Property

    Public Property SelectorLength() As ScanLength
        Get
            Return _qualifier.SelectorLength
        End Get
        Set(ByVal value As ScanLength)
            _qualifier.SelectorLength = value
        End Set
    End Property

    Public Property SecondScanTimeout() As TimeSpan
        Get
            Return _qualifier.SecondScanTimeout
        End Get
        Set(ByVal value As TimeSpan)
            _qualifier.SecondScanTimeout = value
        End Set
    End Property

    Public Property VinNoMatchBehavior() As VinNoMatchBehavior
        Get
            Return _qualifier.VinNoMatchBehavior
        End Get
        Set(ByVal value As VinNoMatchBehavior)
            _qualifier.VinNoMatchBehavior = value
        End Set
    End Property
#End Region

#Region " Match characters "
#Region " Match char index/length "
    Public ReadOnly Property MatchCharacters() As ObservableCollection(Of SelectableIndex)
        Get
            Return _matchCharacters
        End Get
    End Property

    Public ReadOnly Property MatchLength() As Integer
        Get
            ' The number of marked positions, which is the count that VinSelectionViewModel
            ' validates against.
            Return _matchCharacters.Where(Function(m) m.Selected).Count()
        End Get
    End Property
#End Region

#End Region

#Region " Selections "
    Public ReadOnly Property Selections() As ObservableCollection(Of VinSelectionViewModel)
        Get
            Return _selections
        End Get
    End Property

    Public Sub AddSelection()
        ' A new selection starts at the first marked position, or at 0 when none is marked.
        Dim first = _matchCharacters.FirstOrDefault(Function(c) c.Selected)
        Dim index As Byte = CByte(If(first Is Nothing, 0, first.Index))

        Dim vsm = New VinSelection()
        vsm.MatchIndex = index

        _baseSelections.Add(vsm)
    End Sub

    Public Sub RemoveSelection(ByVal selection As VinSelectionViewModel)
        ' This relies on the mirror keeping the same order as the base collection, so the same
        ' index removes the matching VinSelection.
        Dim index As Integer = _selections.IndexOf(selection)
        If index >= 0 AndAlso index < _baseSelections.Count Then
            _baseSelections.RemoveAt(index)
        End If
    End Sub
#End Region
End Class
End Namespace
