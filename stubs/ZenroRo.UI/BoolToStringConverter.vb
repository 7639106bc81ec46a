' Stand-in for ZenroRo.UI.Converters.BoolToStringConverter (vendor converter): True/False to TrueValue/FalseValue.
Imports System.Globalization
Imports System.Windows.Data

Namespace ZenroRo.UI.Converters
    Public Class BoolToStringConverter
        Implements IValueConverter

        Public Property TrueValue As String
        Public Property FalseValue As String

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If TypeOf value Is Boolean Then Return If(CBool(value), TrueValue, FalseValue)
            Return Nothing
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
