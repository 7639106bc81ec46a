Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Turns True into False and back.
''' </summary>
Public NotInheritable Class BooleanInverter
    Implements IValueConverter

    ''' <summary>
    ''' CBool turns an Object that is Nothing into False, so a null source comes out as True. A
    ''' string such as "True" is parsed first.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return Not CBool(value)
    End Function

    ''' <summary>
    ''' ConvertBack inverts in the same way, so a two-way binding writes back the opposite of what
    ''' it shows.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Not CBool(value)
    End Function
End Class
