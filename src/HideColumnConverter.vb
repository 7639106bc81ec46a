' Maps a Boolean binding value to an Integer: the converter parameter when the value is true, and
' 0 when it is false.
Imports System.Windows
Imports System.Windows.Data

Public NotInheritable Class HideColumnConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, _
                            ByVal targetType As System.Type, _
                            ByVal parameter As Object, _
                            ByVal culture As System.Globalization.CultureInfo) As Object _
                            Implements System.Windows.Data.IValueConverter.Convert

        Try
            ' Example: value True with parameter "120" gives 120, and value False gives 0 whatever
            ' the parameter is; the result is a boxed Integer.
            If CBool(value) Then
                Return CInt(parameter)
            Else
                Return 0
            End If
        Catch ex As InvalidCastException
            Return DependencyProperty.UnsetValue
        End Try
    End Function

    Public Function ConvertBack(ByVal value As Object, _
                                ByVal targetType As System.Type, _
                                ByVal parameter As Object, _
                                ByVal culture As System.Globalization.CultureInfo) As Object _
                                Implements System.Windows.Data.IValueConverter.ConvertBack

        Throw New NotSupportedException("Cannot convert back")
    End Function
End Class
