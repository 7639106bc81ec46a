' Decides the Visibility of an element placed in a Grid from the board it belongs to. On board
' number 0 only rows up to MaxInternal are shown, and on any other board everything is visible.
' Convert takes exactly two bound values, the BoardViewModel and the UIElement, and passes them to
' CalculateVisibility.
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.ViewModel
Imports System.Windows
Imports System.Windows.Data

Friend NotInheritable Class InternalIoVisibilityConverter
    Implements IMultiValueConverter

    ''' <summary>
    ''' Highest Grid row, inclusive, still shown on board 0; the default is 8.
    ''' </summary>
    Public Property MaxInternal As Integer = 8

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Any other count of values, or a wrong type in either slot, gives UnsetValue rather than
        ' an exception.
        If Not values Is Nothing AndAlso values.Length = 2 Then
            Dim boardVM As BoardViewModel = TryCast(values(0), BoardViewModel)
            If boardVM Is Nothing Then Return DependencyProperty.UnsetValue

            Dim element As System.Windows.UIElement = TryCast(values(1), System.Windows.UIElement)
            If element Is Nothing Then Return DependencyProperty.UnsetValue

            Return CalculateVisibility(boardVM, element)
        Else
            Return DependencyProperty.UnsetValue
        End If
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException("Cannot convert back.")
    End Function

    Public Function CalculateVisibility(board As BoardViewModel, element As System.Windows.UIElement) As Visibility
        ' A Nothing board only reaches here through direct calls, since Convert filters it out.
        If board Is Nothing Then
            Return Visibility.Visible
        ElseIf board.Number <> 0 Then
            Return Visibility.Visible
        ElseIf System.Windows.Controls.Grid.GetRow(element) <= MaxInternal Then
            Return Visibility.Visible
        Else
            Return Visibility.Hidden
        End If
    End Function
End Class
