Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Converters count and batch dependencies.
''' </summary>
<ValueConversion(GetType(Model.Tightening), GetType(System.String))> _
Friend NotInheritable Class CountBatchConverter
    Implements IValueConverter

    ''' <summary>
    ''' Converts the tightening result to a displayable string.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim tighteningResult As Model.Tightening = TryCast(value, Model.Tightening)
        ' Non-Tightening values, including Nothing, return UnsetValue, so the binding shows its
        ' fallback rather than text.
        If tighteningResult Is Nothing Then Return DependencyProperty.UnsetValue
        ' Count 3 and Batch 10 give "3/10". Values are written as they are, so a count past the
        ' batch shows as "12/10".
        Return String.Format("{0}/{1}", tighteningResult.Count, tighteningResult.Batch)
    End Function

    ''' <summary>
    ''' Not supported.  This method works in one direction only.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Bindings using this converter must be one-way; a two-way binding throws on edit.
        Throw New NotSupportedException("Cannot convert back")
    End Function

End Class
