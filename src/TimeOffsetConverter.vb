' Adds a date and a time span that arrive as two bound values in either order, and splits an
' edited date back into the current time plus the span remaining until that date.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Converter that adds a <see cref="DateTime"/> value to a <see cref="TimeSpan"/> value.
''' </summary>
Public NotInheritable Class TimeOffsetConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim datePortion As DateTime
        Dim timeSpanPortion As TimeSpan

        If values Is Nothing OrElse values.Length <> 2 Then
            Return DependencyProperty.UnsetValue
        End If

        Try
            ' The type of the first value decides the order: if it is a TimeSpan, the date is
            ' second, otherwise the date is first, so 10:00 with 00:30 gives 10:30 either way.
            If values(0).GetType() Is GetType(TimeSpan) Then
                timeSpanPortion = CType(values(0), TimeSpan)
                datePortion = CDate(values(1))
            Else
                datePortion = CDate(values(0))
                timeSpanPortion = CType(values(1), TimeSpan)
            End If
        Catch ex As InvalidCastException
            Return DependencyProperty.UnsetValue
        End Try

        Return datePortion + timeSpanPortion
    End Function
    Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        If targetTypes Is Nothing OrElse targetTypes.Length <> 2 Then
            Throw New ArgumentException("Invalid target types.", NameOf(targetTypes))
        End If

        Dim dueDate As DateTime
        Try
            dueDate = CDate(value)
        Catch ex As InvalidCastException
            Throw New ArgumentException("Invalid value type.", NameOf(value))
        End Try

        Dim now = DateTime.Now
        ' For a due date of 12:00 at 11:15 the duration is 00:45, and a due date already past
        ' gives a negative span; the pair is then ordered to match targetTypes.
        Dim duration = dueDate - now
        If targetTypes(0) Is GetType(TimeSpan) Then
            Return {duration, now}
        Else
            Return {now, duration}
        End If
    End Function
End Class
