Imports System.Globalization
Imports System.Windows.Data
Imports WELVANEX.Configurator.Model.IO

''' <summary>
''' Gives the input name for a numeric InputFieldType, such as a button Tag of "9" for Stop
''' Operation.
''' </summary>
Public NotInheritable Class InputFieldNameConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return New InputField(CType(CInt(value), InputFieldType)).Name
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException("Cannot convert back")
    End Function
End Class
