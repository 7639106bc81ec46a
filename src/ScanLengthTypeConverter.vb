' Maps a Model.ScanLength to a Boolean telling whether it is in the case selected by FixedValue.
' When AllowConvertBack is set, it maps a Boolean back to either a fixed length of 17 or a
' variable length. Two bindings with opposite FixedValue settings give opposite results for the
' same scan length.
Imports System.Windows
Imports System.Windows.Data

<ValueConversion(GetType(Model.ScanLength), GetType(Boolean))>
<ValueConversion(GetType(Model.ScanLength), GetType(Boolean?))>
Public Class ScanLengthTypeConverter
    Implements Data.IValueConverter

    Public Property FixedValue As Boolean

    Public Property AllowConvertBack As Boolean

    Public Function Convert(ByVal value As Object,
                            targetType As Type,
                            parameter As Object,
                            culture As Globalization.CultureInfo
                           ) As Object Implements Data.IValueConverter.Convert

        Dim scan = TryCast(value, Model.ScanLength)
        If scan Is Nothing Then
            Return DependencyProperty.UnsetValue
        End If

        ' The Switch case that receives a value yields FixedValue, and the parameterless case
        ' yields its negation, so the two cases always give opposite Booleans.
        Dim isFixed = scan.Switch(
                    Function(v) FixedValue = True,
                    Function() Not FixedValue)
        If targetType Is GetType(Boolean) OrElse targetType Is GetType(Boolean?) Then
            Return isFixed
        End If

        Return DependencyProperty.UnsetValue
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Data.IValueConverter.ConvertBack
        If Not AllowConvertBack Then
            Return DependencyProperty.UnsetValue
        End If

        If value Is Nothing Then
            Return DependencyProperty.UnsetValue
        End If

        Try
            ' A value equal to FixedValue builds the fixed length. For example, with FixedValue
            ' False, False gives MakeFixed(17) and True gives a variable length.
            If CBool(value) = FixedValue Then
                Return Model.ScanLength.MakeFixed(17)
            Else
                Return Model.ScanLength.MakeVariable()
            End If
        Catch ex As InvalidCastException
            Return DependencyProperty.UnsetValue
        End Try
    End Function

End Class
