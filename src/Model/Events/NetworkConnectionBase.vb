' Shared base for network connection events, decoding a 16-byte payload into a remote IPv4
' address, MAC address, protocol, remote port and connection number; subclasses supply only the
' event type and display text.
Imports System.Net

Namespace Model.Events
''' <summary>
''' Base class for network events.
''' </summary>
Public MustInherit Class NetworkConnectionBase
    Inherits LoggedEvent
    ''' <summary>
    ''' Payload layout: bytes 0-3 IPv4 address, 4-9 MAC, 10 protocol code, 12-13 port, 14-15
    ''' connection number.
    ''' </summary>
    Public Const DataLength As Integer = 16
    Public Sub New(ByVal type As EventType, ByVal timestamp As DateTime, ByVal source As EventSource, ByVal status As Byte, ByVal data() As Byte)
        MyBase.New(type, timestamp, source, status, data)
        If data Is Nothing Then Throw New ArgumentNullException("data")
        If data.Length < DataLength Then Throw New ArgumentException("Not enough data", "data")
    End Sub
    Public ReadOnly Property RemoteIp() As IPAddress
        Get
            Dim addressBytes(3) As Byte
            Array.Copy(Data, 0, addressBytes, 0, 4)
            ' A 4-byte array makes an IPv4 address with Data(0) as the first octet.
            Return New IPAddress(addressBytes)
        End Get
    End Property
    Public ReadOnly Property RemoteMac() As Byte()
        Get
            Dim macBytes(5) As Byte
            Array.Copy(Data, 4, macBytes, 0, 6)
            Return macBytes
        End Get
    End Property
    Public ReadOnly Property Protocol() As Byte
        Get
            Return Data(10)
        End Get
    End Property
    Public ReadOnly Property ProtocolName() As String
        Get
            Select Case Protocol
                Case 0 : Return "ACOP"
                Case 1 : Return "EtherNet/IP"
                Case 2 : Return "ToolsNet"
                Case Else : Return "unknown"
            End Select
        End Get
    End Property
    Public ReadOnly Property RemotePort() As UShort
        Get
            ' BitConverter uses the host byte order, little-endian on x86 and x64, so bytes 12-13
            ' of &H50, &H00 give port 80.
            Return BitConverter.ToUInt16(Data, 12)
        End Get
    End Property
    Public ReadOnly Property ConnectionId() As UShort
        Get
            Return BitConverter.ToUInt16(Data, 14)
        End Get
    End Property
End Class
End Namespace
