' Formats a span as a number of minutes, using the binding culture and an optional format string
' passed as the converter parameter. It parses such a number back into a TimeSpan. A Nothing,
' wrongly typed or unparsable value becomes UnsetValue.
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Converts <see cref="TimeSpan"/> to <see cref="String"/>; the string
''' value represents the span in minutes, in the supplied format.
''' </summary>
<ValueConversion(GetType(TimeSpan), GetType(String))>
Public NotInheritable Class TimeSpanMinutesConverter
    Implements Data.IValueConverter

    Public Function Convert(value As Object, targetType As Type,
                            parameter As Object,
                            culture As Globalization.CultureInfo
                           ) As Object Implements Data.IValueConverter.Convert
        Try
            If value Is Nothing Then
                Return DependencyProperty.UnsetValue
            Else
                ' Unboxing a non-TimeSpan throws InvalidCastException, which is caught below. For
                ' example, 90 seconds gives TotalMinutes 1.5, shown as "1.50" with format "0.00".
                Dim span As TimeSpan = CType(value, TimeSpan)
                Dim format As String = TryCast(parameter, String)

                If String.IsNullOrWhiteSpace(format) Then
                    Return span.TotalMinutes.ToString(culture)
                Else
                    Return span.TotalMinutes.ToString(format, culture)
                End If
            End If
        Catch ex As InvalidCastException
            Return DependencyProperty.UnsetValue
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type,
                                parameter As Object,
                                culture As Globalization.CultureInfo
                               ) As Object Implements Data.IValueConverter.ConvertBack

        Dim number As Double
        ' The format parameter is ignored here. NumberStyles.Any also accepts signs, thousands
        ' separators and exponents, so "2.5" becomes 2 minutes 30 seconds. A non-string value
        ' fails the TryCast, so parsing fails and UnsetValue is returned.
        If Not Double.TryParse(TryCast(value, String), Globalization.NumberStyles.Any, culture, number) Then
            Return DependencyProperty.UnsetValue
        Else
            Return TimeSpan.FromMinutes(number)
        End If

    End Function

End Class
