' Compares a parameter number, or any value convertible to Integer, with the current device's
' InstanceNumberOfTools and returns the Boolean result.
Imports WELVANEX.Configurator.Model
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Returns true if value.Number is less than or equal to the rack's install tool count.
''' </summary>
Friend NotInheritable Class IsFixedToolParameterConverter
    Implements IValueConverter

    ''' <summary>
    ''' The Application is captured once when the converter is constructed; CurrentDevice is reread
    ''' on every Convert call.
    ''' </summary>
    Private ReadOnly _app As Application = DirectCast(Application.Current, Application)

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' With no current device the limit is 0, so only numbers of 0 or below return True.
        ' Example: InstanceNumberOfTools 4 gives True for Number 3 and 4, and False for 5.
        Dim installToolCount As Integer = If(_app.CurrentDevice IsNot Nothing, _app.CurrentDevice.InstanceNumberOfTools, 0)
        Dim param As Parameter = TryCast(value, Parameter)
        If param IsNot Nothing Then
            Return param.Number <= installToolCount
        End If
        Try
            Return CInt(value) <= installToolCount
        Catch ex As InvalidCastException
            Return DependencyProperty.UnsetValue
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException("Cannot convert back")
    End Function
End Class
