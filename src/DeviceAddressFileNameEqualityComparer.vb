' Decides whether two DeviceAddress values are the same by comparing their file names without
' regard to case. When either side has no file name, it compares the Address values instead.
' GetHashCode uses the same case-insensitive rule on the file name.
Imports System.Collections.Generic

Public NotInheritable Class DeviceAddressFileNameEqualityComparer
    Implements IEqualityComparer(Of DeviceAddress)

    Public Overloads Function Equals(ByVal x As DeviceAddress, ByVal y As DeviceAddress) As Boolean Implements System.Collections.Generic.IEqualityComparer(Of DeviceAddress).Equals
        If x Is Nothing Then Return y Is Nothing
        If y Is Nothing Then Return False
        ' When either file name is missing, the Address values decide. Two Nothing addresses count
        ' as unequal here, because a Nothing x.Address returns False.
        If x.FileName Is Nothing OrElse y.FileName Is Nothing Then
            Return (x.Address IsNot Nothing AndAlso x.Address.Equals(y.Address))
        End If

        Return String.Equals(x.FileName, y.FileName, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Overloads Function GetHashCode(ByVal obj As DeviceAddress) As Integer Implements System.Collections.Generic.IEqualityComparer(Of DeviceAddress).GetHashCode
        ' A Nothing object or a missing file name hashes to 0, so all such items land in one
        ' bucket.
        If obj Is Nothing OrElse obj.FileName Is Nothing Then Return 0
        Return StringComparer.OrdinalIgnoreCase.GetHashCode(obj.FileName)
    End Function
End Class
