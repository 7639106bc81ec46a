Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Adds the first and the last bound value; a single value is returned unchanged.
''' </summary>
Public NotInheritable Class AddFirstLastConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values.Length = 1 Then Return values(0)
        Return CULng(values(0)) + CULng(values(values.Length - 1))
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException("Cannot convert back")
    End Function
End Class
