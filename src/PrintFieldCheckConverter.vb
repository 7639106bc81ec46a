Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports WELVANEX.Configurator.Model

''' <summary>
''' Converts <see cref="Model.PrintFields"/> values for checkboxes.
''' </summary>
''' <seealso cref="System.Windows.Data.IValueConverter" />
<ValueConversion(GetType(PrintFields), GetType(Boolean))>
Friend NotInheritable Class PrintFieldCheckConverter
    Implements IValueConverter

    ''' <summary>
    ''' The underlying <see cref="PrintFields"/> value.
    ''' </summary>
    Private _value As PrintFields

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
    ''' <para>Converts a <see cref="PrintFields"/> value to a checkbox state.</para>
    ''' <para><paramref name="parameter"/> must contain a <see cref="UInt64"/> value with
    ''' only one bit set.</para>
    ''' </remarks>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) _
                    As Object Implements IValueConverter.Convert
        ' Only InvalidCastException is handled here; any other exception from the casts
        ' propagates to the binding.
        Try
            ' CType from Object also converts numeric strings, so a ConverterParameter written
            ' in XAML as text such as "4" works. A parameter that cannot be converted raises
            ' InvalidCastException, which is caught below.
            Dim mask As ULong = CType(parameter, ULong)
            ' The value is kept in this instance because ConvertBack builds its result from
            ' it, not from the binding source.
            _value = CType(CType(value, ULong), PrintFields)
            ' Example: mask 4 against value 6 gives True, and against value 3 gives False. A
            ' mask with several bits set reports checked when any one of them overlaps.
            Return (mask And _value) <> 0
        Catch ex As InvalidCastException
            ' Invalid value or mask parameter.
            Return DependencyProperty.UnsetValue
        End Try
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
    ''' <para>Converts a checkbox state to an updated <see cref="PrintFields"/> value.</para>
    ''' <para><paramref name="parameter"/> must contain a <see cref="UInt64"/> value with
    ''' only one bit set.</para>
    ''' </remarks>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) _
                    As Object Implements IValueConverter.ConvertBack
        Try
            ' The incoming checkbox state is never read; each call flips the mask bit in the
            ' stored value. Example: stored value 6 with mask 4 gives 2.
            _value = CType(CType(_value, ULong) Xor CType(parameter, ULong), PrintFields)
            Return _value
        Catch ex As InvalidCastException
            ' Invalid value or mask parameter.
            Return DependencyProperty.UnsetValue
        End Try
    End Function

#End Region

End Class
