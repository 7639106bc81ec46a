' Maps a startup type byte to a Boolean for binding, where only 254 reads as true, and maps the
' Boolean back.
Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Converter that retrieves the device startup type from a <see cref="Byte"/>.
''' </summary>
Public NotInheritable Class StartupTypeConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return CByte(value) = 254
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Try
            If CBool(value) Then Return 254 Else Return 255
        Catch ex As Exception
            ' Any value that CBool cannot convert falls back to 255, the same result as false.
            Return 255
        End Try
    End Function

End Class
