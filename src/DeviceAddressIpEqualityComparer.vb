' Decides whether two DeviceAddress values are the same by comparing only their Address values.
' File names and other members are ignored, and GetHashCode uses the Address hash, so items with
' equal addresses fall into the same bucket.
Imports System.Collections.Generic

Public NotInheritable Class DeviceAddressIpEqualityComparer
    Implements IEqualityComparer(Of DeviceAddress)

    Public Overloads Function Equals(ByVal x As DeviceAddress, ByVal y As DeviceAddress) As Boolean Implements System.Collections.Generic.IEqualityComparer(Of DeviceAddress).Equals
        If x Is Nothing Then Return y Is Nothing
        If y Is Nothing Then Return False
        ' Two missing addresses count as equal. A missing address never equals a present one.
        If x.Address Is Nothing Then Return y.Address Is Nothing
        If y.Address Is Nothing Then Return False
        Return x.Address.Equals(y.Address)
    End Function

    Public Overloads Function GetHashCode(ByVal obj As DeviceAddress) As Integer Implements System.Collections.Generic.IEqualityComparer(Of DeviceAddress).GetHashCode
        ' A Nothing object and a missing address both hash to 0, which agrees with Equals treating
        ' them alike.
        If obj Is Nothing OrElse obj.Address Is Nothing Then Return 0
        Return obj.Address.GetHashCode()
    End Function
End Class
