' Wraps one VinSelection for editing. Its MatchValue is shown without '?' wildcards and stored
' with '?' at the unmarked positions between marked ones, based on the parent's MatchCharacters.
' When the parent raises MatchLength, the stored value and MatchIndex are rebuilt. A validator
' requires the visible value to have exactly as many characters as there are marked positions.
Imports ZenroRo.Common
Imports System.Text
Imports System.Collections.Generic
Imports WELVANEX.Configurator.Model

Namespace ViewModel
Partial Friend NotInheritable Class VinSelectionViewModel
    Inherits ViewModelBase

    Private ReadOnly _settings As VinSelectionSettingsViewModel
    Private ReadOnly _selection As VinSelection

    Private ReadOnly _validators As Dictionary(Of String, Func(Of ViewModelBase, String))

    Public Sub New(ByVal selection As VinSelection, ByVal settings As VinSelectionSettingsViewModel)
        _selection = selection
        _settings = settings
        ' Validators are keyed by property name; only MatchValue is checked.
        _validators = New Dictionary(Of String, Func(Of ViewModelBase, String)) From {{"MatchValue", AddressOf ValidateMatchValue}}
        AddHandler _settings.PropertyChanged, AddressOf Settings_PropertyChanged
    End Sub

    Public Property ItemType() As ItemType
        Get
            Return _selection.ItemType
        End Get
        Set(ByVal value As ItemType)
            _selection.ItemType = value
        End Set
    End Property

    Public Property ItemNumber() As Byte
        Get
            Return _selection.ItemNumber
        End Get
        Set(ByVal value As Byte)
            _selection.ItemNumber = value
        End Set
    End Property

    Public Property Batch() As Byte
        Get
            Return _selection.Batch
        End Get
        Set(ByVal value As Byte)
            _selection.Batch = value
        End Set
    End Property

    Public Property MatchValue() As String
        Get
            If _selection.MatchValue IsNot Nothing Then
                ' Wildcards are stripped, so the user sees only the characters to match.
                Return _selection.MatchValue.Replace("?", String.Empty)
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)
            _selection.MatchValue = AddWildcards(value)
            OnPropertyChanged("MatchValue")
        End Set
    End Property
    Private Shared Function ValidateMatchValue(ByVal vm As ViewModelBase) As String
        Dim vs = TryCast(vm, VinSelectionViewModel)
        If vs Is Nothing Then Return "Invalid object"

        Dim targetLength As Integer = vs._settings.MatchLength
        ' The visible length excludes wildcards, so it can be compared directly with the
        ' marked-position count.
        Dim length As Integer = If(vs.MatchValue Is Nothing, 0, vs.MatchValue.Count())
        If length < targetLength Then
            Return "Not enough characters in match. Select fewer characters to match or lengthen match."
        ElseIf length > targetLength Then
            Return "Too many characters in match. Select more characters to match or shorten match."
        End If

        Return Nothing
    End Function

    Private Function AddWildcards(ByVal matched As String) As String
        ' A Nothing or empty value is stored unchanged.
        If String.IsNullOrEmpty(matched) Then Return matched

        Dim value As New StringBuilder()
        Dim index As Integer = 0
        ' For example, with marks at slots 2, 3 and 5 and "ABC": slots 0 and 1 add nothing,
        ' because MatchIndex records the start. Slots 2 and 3 add A and B, slot 4 adds ?, and slot
        ' 5 adds C and exits, giving "AB?C". No trailing wildcards are added.
        For i As Integer = 0 To _settings.MatchCharacters.Count() - 1
            If _settings.MatchCharacters(i).Selected Then
                If index >= matched.Length Then Continue For
                value.Append(matched(index))
                index = index + 1
                If index >= matched.Length Then Exit For
            Else
                If value.Length > 0 Then value.Append("?"c)
            End If
        Next

        ' Characters beyond the marked positions are appended at the end.
        While index < matched.Length
            value.Append(matched(index))
            index = index + 1
        End While

        Return value.ToString()
    End Function

    Private Sub RefreshMatchIndexValue()
        ' Writing the visible value back re-lays the wildcards against the current marks and
        ' raises MatchValue.
        Me.MatchValue = MatchValue
        Dim lowestMatch = _settings.MatchCharacters.FirstOrDefault(Function(c) c.Selected)
        ' When nothing is marked, the previous MatchIndex is kept.
        If lowestMatch IsNot Nothing Then
            _selection.MatchIndex = CByte(lowestMatch.Index)
        End If
    End Sub

    Private Sub Settings_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If String.Equals(e.PropertyName, "MatchLength", StringComparison.Ordinal) Then
            RefreshMatchIndexValue()
        End If
    End Sub

    Public Overrides ReadOnly Property Validators() As Dictionary(Of String, Func(Of ViewModelBase, String))
        Get
            Return _validators
        End Get
    End Property
End Class
End Namespace
