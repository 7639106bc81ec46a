Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports WELVANEX.Configurator.Model

''' <summary>
''' Converts a tightening to and from a string.
''' </summary>
''' <remarks>
''' Converts a tightening to and from the number and name.
''' </remarks>
''' <seealso cref="System.Windows.Data.IValueConverter" />
<ValueConversion(GetType(Tightening), GetType(String))>
Friend NotInheritable Class ModelNameNumberConverter
    Implements IValueConverter

#Region "IValueConverter Support"

    ''' <summary>
    ''' Converts a value.
    ''' </summary>
    ''' <param name="value">The value produced by the binding source.</param>
    ''' <param name="targetType">The type of the binding target property.</param>
    ''' <param name="parameter">The converter parameter to use.</param>
    ''' <param name="culture">The culture to use in the converter.</param>
    ''' <returns>
    ''' A converted value. If the method returns <c>null</c>, the valid <c>null</c> value is used.
    ''' A return value of <see cref="DependencyProperty.UnsetValue"/>
    ''' indicates that the converter did not produce a value, and that the binding will use the
    ''' <c>FallbackValue</c> if it is available, or else it will use the default value.
    ''' A return value of <see cref="Binding.DoNothing"/> indicates that the binding does
    ''' not transfer the value or use the <c>FallbackValue</c> or the default value.
    ''' </returns>
    ''' <remarks>
    ''' Converts a <see cref="Tightening"/> value to a string in the form
    ''' <c>"&lt;number> - &lt;name>"</c>.
    ''' </remarks>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) _
                    As Object Implements IValueConverter.Convert
        ' Null or non-Tightening items return UnsetValue, so the binding shows its
        ' FallbackValue or the target's default.
        Dim tightening = TryCast(value, Tightening)
        If tightening Is Nothing Then Return DependencyProperty.UnsetValue
        ' Example: number 3 and name "M8" give "3 - M8". Interpolation formats the number with
        ' the current thread culture, not the culture argument. A null name leaves just "3 -
        ' ".
        Return $"{tightening.ParameterNumber} - {tightening.ParameterName}"
    End Function

    ''' <summary>
    ''' Convert a value.
    ''' </summary>
    ''' <param name="value">The value that is produced by the binding target.</param>
    ''' <param name="targetType">The type to convert to.</param>
    ''' <param name="parameter">The converter parameter to use.</param>
    ''' <param name="culture">The culture to use in the converter.</param>
    ''' <returns>
    ''' A converted value. If the method returns <c>null</c>, the valid <c>null</c> value is used.
    ''' A return value of <see cref="DependencyProperty.UnsetValue"/>
    ''' indicates that the converter did not produce a value, and that the binding will use the
    ''' <c>FallbackValue</c> if it is available, or else it will use the default value.
    ''' A return value of <see cref="Binding.DoNothing"/> indicates that the binding does
    ''' not transfer the value or use the <c>FallbackValue</c> or the default value.
    ''' </returns>
    ''' <remarks>
    ''' This conversion is not supported; tightenings must be selected from a list.
    ''' </remarks>
    ''' <exception cref="NotSupportedException">Always</exception>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) _
                    As Object Implements IValueConverter.ConvertBack
        ' Only one-way bindings can use this converter. Any binding that writes the text back
        ' throws, so selection must bind the Tightening item itself.
        Throw New NotSupportedException("Cannot convert back")
    End Function

#End Region

End Class
