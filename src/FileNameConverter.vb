Imports System.IO
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Assigns to a TextBlock the file name (with no path or extension)
''' given the path of a file.
''' </summary>
Friend NotInheritable Class FileNameConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim filePath As String = TryCast(value, String)
        ' Non-string values, including null, leave the target at its fallback rather than showing
        ' text.
        If filePath Is Nothing Then Return DependencyProperty.UnsetValue

        Return Path.GetFileNameWithoutExtension(filePath)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException("Cannot convert back")
    End Function
End Class
