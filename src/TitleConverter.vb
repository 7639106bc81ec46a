' Builds a title string from a DeviceAddress followed by the Base text, and shows an offline
' marker when no address is bound.
Imports System.Globalization
Imports System.Windows.Data

Public NotInheritable Class TitleConverter
    Implements IValueConverter

    Private _base As String

    ''' <summary>
    ''' Base is the text placed after " - " in every title; changing it affects only conversions
    ''' made after the change.
    ''' </summary>
    Public Property Base As String
        Get
            Return _base
        End Get
        Set(value As String)
            _base = value
        End Set
    End Property

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim address = TryCast(value, DeviceAddress)
        If address Is Nothing Then
            Return $"[Offline] - {_base}"
        ElseIf address.Version.Major = 0 Then
            Return $"{address.Name} @ {address.Address} - {_base}"
        ElseIf address.Version.Revision > 0 Then
            Return $"{address.Name} @ {address.Address} v{address.Version.Major}.{address.Version.Minor}.{address.Version.Build}b{address.Version.Revision} - {_base}"
        Else
            Return $"{address.Name} @ {address.Address} v{address.Version.Major}.{address.Version.Minor}.{address.Version.Build} - {_base}"
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException("Cannot convert back")
    End Function

End Class
