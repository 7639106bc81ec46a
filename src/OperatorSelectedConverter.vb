' Multi-binding converter that returns True when its first value is exactly one more than its
' second.
Imports System.Windows.Data
Imports System.Windows
Imports System.Globalization

Friend Class OperatorSelectedConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Exactly two values are required; anything else gives UnsetValue.
        If values Is Nothing OrElse values.Length <> 2 Then
            Return DependencyProperty.UnsetValue
        Else
            Try
                ' Example: values 3 and 2 give True, while 2 and 2 give False; both are converted
                ' with CInt, so numeric strings also work, and values that cannot be converted
                ' give UnsetValue.
                Return CInt(values(0)) = CInt(values(1)) + 1
            Catch ex As InvalidCastException
                Return DependencyProperty.UnsetValue
            End Try
        End If
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException("Cannot convert back")
    End Function
End Class
