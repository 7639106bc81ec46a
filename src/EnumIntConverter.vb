' Two-way WPF binding converter between a boxed enum value and its Int32 number.
Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Converts from any enum type to Int32 and vice versa.
''' </summary>
Public NotInheritable Class EnumIntConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, _
                            ByVal targetType As System.Type, _
                            ByVal parameter As Object, _
                            ByVal culture As System.Globalization.CultureInfo) As Object _
                            Implements System.Windows.Data.IValueConverter.Convert

        ' VB's CType on an Object converts the boxed enum through its IConvertible number, so a
        ' member with value 3 yields 3; targetType and parameter are ignored.
        Return CType(value, Integer)
    End Function

    Public Function ConvertBack(ByVal value As Object, _
                                ByVal targetType As System.Type, _
                                ByVal parameter As Object, _
                                ByVal culture As System.Globalization.CultureInfo) As Object _
                                Implements System.Windows.Data.IValueConverter.ConvertBack

        ' Enum.ToObject needs targetType to be the enum type and value to be an integral number;
        ' it does not check that a member exists, so an undefined number still becomes a value of
        ' that enum.
        Return System.Convert.ChangeType([Enum].ToObject(targetType, value), targetType)
    End Function
End Class
