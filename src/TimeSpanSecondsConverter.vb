' Shows a TimeSpan as its total seconds in text and parses edited text back into a TimeSpan.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Converts from a <see cref="TimeSpan"/> to a <see cref="String"/> representing the number of seconds (and vice versa).
''' </summary>
<ValueConversion(GetType(TimeSpan), GetType(String))>
Public NotInheritable Class TimeSpanSecondsConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            If value Is Nothing Then Return DependencyProperty.UnsetValue
            Dim timeSpan = DirectCast(value, TimeSpan)
            ' When given, the converter parameter is a numeric format string: 90 seconds with "F1"
            ' in an invariant culture gives "90.0". Without a parameter, the default double
            ' formatting is used.
            Dim format = TryCast(parameter, String)
            If String.IsNullOrWhiteSpace(format) Then
                Return timeSpan.TotalSeconds.ToString(culture)
            Else
                Return timeSpan.TotalSeconds.ToString(format, culture)
            End If
        Catch ex As InvalidCastException
            Return DependencyProperty.UnsetValue
        End Try
    End Function

    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim seconds As Double
        ' A non-string value becomes Nothing and fails TryParse; NumberStyles.Any accepts signs,
        ' separators and exponents, so "1.5" gives 1.5 seconds.
        If Double.TryParse(TryCast(value, String), NumberStyles.Any, culture, seconds) Then
            Return TimeSpan.FromSeconds(seconds)
        Else
            Return DependencyProperty.UnsetValue
        End If
    End Function

End Class
