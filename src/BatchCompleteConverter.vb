' WPF one-way value converter that returns True once a Tightening's Count has reached its Batch
' size, so a view can bind that flag.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

<ValueConversion(GetType(Model.Tightening), GetType(String))> _
Public NotInheritable Class BatchCompleteConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim tighteningResult As Model.Tightening = TryCast(value, Model.Tightening)
        ' Nothing or a non-Tightening value yields UnsetValue, so the binding uses its fallback.
        If tighteningResult Is Nothing Then Return DependencyProperty.UnsetValue
        ' Count 5 and Batch 5 give True.
        Return tighteningResult.Count >= tighteningResult.Batch
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException("Cannot convert back")
    End Function
End Class
