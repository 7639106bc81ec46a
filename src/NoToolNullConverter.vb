' Lets a binding show Model.Tool.NoTool wherever the bound tool is Nothing, and stores Nothing
' back when NoTool is chosen.
Imports System.Windows
Imports System.Windows.Data

<ValueConversion(GetType(Model.Tool), GetType(Model.Tool))>
Public NotInheritable Class NoToolNullConverter

    Implements Data.IValueConverter

    Public Function Convert(value As Object, targetType As Type,
                            parameter As Object,
                            culture As Globalization.CultureInfo
                           ) As Object Implements Data.IValueConverter.Convert

        Return If(value, Model.Tool.NoTool)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type,
                                parameter As Object,
                                culture As Globalization.CultureInfo
                               ) As Object Implements Data.IValueConverter.ConvertBack

        ' Compares by reference, so only the exact NoTool instance becomes Nothing; any other tool
        ' passes through unchanged.
        Return If(value Is Model.Tool.NoTool, Nothing, value)
    End Function

End Class
