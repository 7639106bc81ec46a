Imports System.Globalization
Imports System.Net
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Convert an <see cref="IPAddress"/> to and from a string.
''' </summary>
''' <seealso cref="System.Windows.Data.IValueConverter" />
<ValueConversion(GetType(IPAddress), GetType(String))>
Public NotInheritable Class IpAddressConverter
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
    ''' Converts an <see cref="IPAddress"/> into a <see cref="String"/>.
    ''' </remarks>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) _
                    As Object Implements IValueConverter.Convert
        ' Only handle IPAddress values.
        Dim address = TryCast(value, IPAddress)
        ' A null or non-IPAddress source returns UnsetValue, so the binding shows its
        ' FallbackValue or the target's default instead of an empty string.
        If address Is Nothing Then Return DependencyProperty.UnsetValue

        Return address.ToString()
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
    ''' Converts a <see cref="String"/> into an <see cref="IPAddress"/>.
    ''' </remarks>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) _
                    As Object Implements IValueConverter.ConvertBack
        ' Only handle String values.
        Dim str = TryCast(value, String)
        ' A null or non-string target value is not converted, so the source keeps its current
        ' address.
        If str Is Nothing Then Return DependencyProperty.UnsetValue

        ' Parse the string as an IP address.
        Dim address As IPAddress = Nothing
        ' Text that does not parse is not written back, so partial input such as "192.168."
        ' leaves the source unchanged. TryParse also accepts shortened IPv4 forms, so "10.1"
        ' becomes 10.0.0.1.
        If Not IPAddress.TryParse(str, address) Then Return DependencyProperty.UnsetValue
        Return address
    End Function

#End Region

End Class
