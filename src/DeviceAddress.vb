' Identifies a device by its display name, IP endpoint, file name and version, with value-based
' equality. FromDevice builds one from a Model.DeviceBase and supplies a placeholder when the name
' is blank. Equals compares all four parts, while GetHashCode uses only the endpoint. That stays
' consistent, because equal instances always have equal endpoints. The = and <> operators go
' through EqualityComparer, so they handle Nothing on either side.
Imports System.Net

Public NotInheritable Class DeviceAddress
    Implements IEquatable(Of DeviceAddress)

#Region "Fields"

    Private ReadOnly _name As String

    Private ReadOnly _address As IPEndPoint
    Private ReadOnly _fileName As String
    Private ReadOnly _version As Version

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Only the address is required. Name, fileName and version may be Nothing. Equals and
    ''' GetHashCode dereference _address without a check, and this guard is what keeps that sound.
    ''' </summary>
    Public Sub New(name As String, address As IPEndPoint, fileName As String, version As Version)
        If address Is Nothing Then Throw New ArgumentNullException("address")
        _name = name
        _address = address
        _fileName = fileName
        _version = version
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property Address As IPEndPoint
        Get
            Return _address
        End Get
    End Property

    Public ReadOnly Property FileName As String
        Get
            Return _fileName
        End Get
    End Property

    Public ReadOnly Property Version As Version
        Get
            Return _version
        End Get
    End Property

#End Region

    Public Overloads Shared Function FromDevice(device As Model.DeviceBase, fileName As String, version As Version) As DeviceAddress
        If device Is Nothing Then Throw New ArgumentNullException("device")

        ' A name that is Nothing, empty or only whitespace becomes "<unnamed device>". A device
        ' whose Address is Nothing still fails, with ArgumentNullException for "address".
        Return New DeviceAddress(If(String.IsNullOrWhiteSpace(device.Name), "<unnamed device>", device.Name), device.Address, fileName, version)
    End Function

    Public Overloads Overrides Function GetHashCode() As Integer
        ' Instances that differ only in name, file name or version share a hash bucket, yet Equals
        ' still tells them apart.
        Return _address.GetHashCode()
    End Function

    Overloads Function Equals(other As DeviceAddress) As Boolean Implements IEquatable(Of DeviceAddress).Equals
        ' Name and file name ignore case, so "Press1" equals "PRESS1". Version uses its own =
        ' operator, under which two Nothing versions are equal and one Nothing against a set
        ' version is not.
        Return (Not other Is Nothing) AndAlso
                String.Equals(_name, other._name, StringComparison.OrdinalIgnoreCase) AndAlso
                _address.Equals(other._address) AndAlso
                String.Equals(_fileName, other._fileName, StringComparison.OrdinalIgnoreCase) AndAlso
                _version = other._version
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        ' An argument that is not a DeviceAddress casts to Nothing, and the typed Equals then
        ' returns False.
        Return Equals(TryCast(obj, DeviceAddress))
    End Function

    Public Overloads Shared Operator =(left As DeviceAddress, right As DeviceAddress) As Boolean
        ' The default comparer returns True for two Nothing values and False when only one is
        ' Nothing. Otherwise it calls the IEquatable Equals above.
        Return EqualityComparer(Of DeviceAddress).Default.Equals(left, right)
    End Operator

    Public Overloads Shared Operator <>(left As DeviceAddress, right As DeviceAddress) As Boolean
        Return Not EqualityComparer(Of DeviceAddress).Default.Equals(left, right)
    End Operator

End Class
