' Reports True when the bound value converts to integer zero. It maps a Boolean back to
' Model.ButtonVisibility Show or Hide, falling back to Hide for Nothing or any value CBool
' rejects.
Imports System.Windows
Imports System.Windows.Data

Public NotInheritable Class ResetBooleanConverter
    Implements System.Windows.Data.IValueConverter

    Function Convert(value As Object, targetType As Type,
                     parameter As Object,
                     culture As Globalization.CultureInfo
                    ) As Object Implements Data.IValueConverter.Convert

        ' CInt of Nothing is 0, so a missing value also reads as True; an unconvertible value
        ' throws from here.
        Return CInt(value) = 0
    End Function


    Function ConvertBack(value As Object, targetType As Type,
                         parameter As Object,
                         culture As Globalization.CultureInfo
                        ) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Try
            If CBool(value) Then
                Return Model.ButtonVisibility.Show
            Else
                Return Model.ButtonVisibility.Hide
            End If
        Catch ex As Exception
            Return Model.ButtonVisibility.Hide
        End Try

    End Function


End Class
