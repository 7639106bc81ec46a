' Converts between a Model.ScanLength and an integer for binding: a fixed length shows as its
' count and a variable length as 0, and entering 0 gives a variable length again.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

<ValueConversion(GetType(Model.ScanLength), GetType(Integer))>
Public Class ScanLengthValueConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim length = TryCast(value, Model.ScanLength)
        If length Is Nothing Then
            Return DependencyProperty.UnsetValue
        Else
            ' The first function passes its integer through and the second yields 0, the same 0
            ' that ConvertBack turns into a variable length.
            Return length.Switch(Function(i) i, Function() 0)
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If value Is Nothing Then
            Return DependencyProperty.UnsetValue
        Else
            Try
                Dim intValue = CInt(value)
                If intValue = 0 Then
                    Return Model.ScanLength.MakeVariable()
                ElseIf intValue < 0 Then
                    ' Negative counts are rejected, and UnsetValue leaves the bound source
                    ' unchanged.
                    Return DependencyProperty.UnsetValue
                Else
                    Return Model.ScanLength.MakeFixed(intValue)
                End If
            Catch ex As InvalidCastException
                Return DependencyProperty.UnsetValue
            End Try
        End If
    End Function
End Class
