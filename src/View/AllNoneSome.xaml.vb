' A WPF control for choosing all, none or a typed list of numbers within a Min to Max range;
' GetIndices turns the current choice into a list of integers. Checking All or None clears the
' typed list, checking Some moves focus to it, and typing non-blank text sets IsSome, which keeps
' the text box and the choice in step.
Imports System.Windows
Imports System.Windows.Controls

Namespace View
    Partial Friend NotInheritable Class AllNoneSome

        Public Shared ReadOnly LabelProperty As DependencyProperty = DependencyProperty.Register(NameOf(Label), GetType(String), GetType(AllNoneSome), New PropertyMetadata(Nothing))
        ''' <summary>
        ''' Min defaults to 1 and Max to 0, so until both are set, choosing All yields an empty
        ''' range.
        ''' </summary>
        Public Shared ReadOnly MinProperty As DependencyProperty = DependencyProperty.Register(NameOf(Min), GetType(Integer), GetType(AllNoneSome), New PropertyMetadata(1))
        Public Shared ReadOnly MaxProperty As DependencyProperty = DependencyProperty.Register(NameOf(Max), GetType(Integer), GetType(AllNoneSome), New PropertyMetadata(0))

        Private Shared ReadOnly IsAllProperty As DependencyProperty = DependencyProperty.Register(NameOf(IsAll), GetType(Boolean), GetType(AllNoneSome), New PropertyMetadata(True))
        Private Shared ReadOnly IsNoneProperty As DependencyProperty = DependencyProperty.Register(NameOf(IsNone), GetType(Boolean), GetType(AllNoneSome), New PropertyMetadata(False))
        Private Shared ReadOnly IsSomeProperty As DependencyProperty = DependencyProperty.Register(NameOf(IsSome), GetType(Boolean), GetType(AllNoneSome), New PropertyMetadata(False))

        Public Sub New()
            Me.InitializeComponent()
        End Sub

        Public Property Label As String
            Get
                Return CStr(GetValue(LabelProperty))
            End Get
            Set(value As String)
                SetValue(LabelProperty, value)
            End Set
        End Property

        Public Property Min As Integer
            Get
                Return CInt(GetValue(MinProperty))
            End Get
            Set(value As Integer)
                SetValue(MinProperty, value)
            End Set
        End Property

        Public Property Max As Integer
            Get
                Return CInt(GetValue(MaxProperty))
            End Get
            Set(value As Integer)
                SetValue(MaxProperty, value)
            End Set
        End Property

        Public Property IsAll As Boolean
            Get
                Return CBool(GetValue(IsAllProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsAllProperty, value)
            End Set
        End Property

        Public Property IsNone As Boolean
            Get
                Return CBool(GetValue(IsNoneProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsNoneProperty, value)
            End Set
        End Property

        Public Property IsSome As Boolean
            Get
                Return CBool(GetValue(IsSomeProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsSomeProperty, value)
            End Set
        End Property

        Private Sub NotSome_Checked(sender As Object, e As RoutedEventArgs) Handles rdoAll.Checked, rdoNone.Checked
            ' The null check covers a Checked event raised before txtList has been assigned.
            If txtList IsNot Nothing Then txtList.Text = String.Empty
        End Sub
        Private Sub rdoSome_Checked(sender As Object, e As RoutedEventArgs) Handles rdoSome.Checked
            If txtList IsNot Nothing Then txtList.Focus()
        End Sub

        Private Sub txtList_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtList.TextChanged
            ' Only non-blank text selects Some; clearing the text does not deselect it.
            If Not String.IsNullOrWhiteSpace(txtList.Text) Then IsSome = True
        End Sub

        Public Function GetIndices() As IList(Of Integer)
            If rdoAll.IsChecked.GetValueOrDefault() Then
                ' Range takes a start and a count, so Min 1 and Max 5 give 1 to 5 inclusive. Max
                ' must be at least Min - 1, because a negative count makes Range throw.
                Return Enumerable.Range(Min, Max - Min + 1).ToList()
            ElseIf rdoNone.IsChecked.GetValueOrDefault() Then
                Return {}
            End If

            Try
                ' The parser returns text pieces, which are parsed in the current culture and
                ' filtered to Min..Max; with Min 1 and Max 10, pieces 3 and 12 give just [3].
                Dim parts = ZenroRo.FloorRangeParser.Parse(txtList.Text, ZenroRo.FloorRangeOptions.None)
                Return parts.Select(Function(s) Integer.Parse(s, Globalization.CultureInfo.CurrentCulture)) _
                            .Where(Function(i) i >= Min AndAlso i <= Max) _
                            .ToList()
            Catch ex As Exception
                ' Any parse or range failure is rethrown with the Label in the message, and the
                ' original exception is kept as the inner exception.
                Throw New InvalidOperationException($"Could not determine which {Label} to sync.", ex)
            End Try
        End Function
    End Class
End Namespace
