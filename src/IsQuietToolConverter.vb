' Returns True when a Tool's Model has "F" as its second character.
Imports WELVANEX.Configurator.Model
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Returns true if the tool is the quiet version of the machine.
''' </summary>
Friend NotInheritable Class IsQuietToolConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim currentTool As Tool = TryCast(value, Tool)
        ' Any non-Tool value, Nothing included, yields UnsetValue.
        If currentTool Is Nothing Then Return DependencyProperty.UnsetValue

        Dim toolModel As String = currentTool.Model
        ' A missing Model, or one shorter than two characters, gives False rather than UnsetValue,
        ' since the value is still a Tool.
        If String.IsNullOrEmpty(toolModel) OrElse toolModel.Length < 2 Then
            Return False
        Else
            ' This is a case-sensitive single-character test: "AF200" gives True, while "Af200"
            ' and "FA200" give False.
            Return toolModel.Chars(1) = "F"c
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException("Cannot convert back")
    End Function
End Class
