' One-way converter that ignores the bound value and returns the converter parameter as an Integer
' plus the Start property.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public NotInheritable Class OffsetConverter
    Implements IValueConverter

    Private _start As Integer

    ''' <summary>
    ''' Offset added to the parameter; it is 0 unless set, for example from XAML.
    ''' </summary>
    Public Property Start As Integer
        Get
            Return _start
        End Get
        Set(value As Integer)
            _start = value
        End Set
    End Property

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try
            ' Example: Start 1 and ConverterParameter "3" give 4; a parameter that VB cannot turn
            ' into an Integer gives UnsetValue.
            Return CInt(parameter) + _start
        Catch ex As InvalidCastException
            Return DependencyProperty.UnsetValue
        End Try
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException("Cannot convert back")
    End Function
End Class
