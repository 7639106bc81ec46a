' Binding converter that shows a Boolean as the text "Yes" or "No" and turns that text back into a
' Boolean.
Imports System.Globalization
Imports System.Windows.Data
<ValueConversion(GetType(Boolean), GetType(String))>
Friend NotInheritable Class YesNoConverter
    Implements IValueConverter

    ' Methods
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return If(CBool(value), "Yes", "No")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' The match is ordinal and case-sensitive, so only exactly "Yes" gives True; "yes", "No"
        ' or Nothing give False.
        Return String.Equals(CStr(value), "Yes", StringComparison.Ordinal)
    End Function

End Class
