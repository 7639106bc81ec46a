' Holds read-only identity data for a device described by an RCP response: its IP endpoint,
' version, an XbeeAddress number, serial number, name and DeviceKind. FromRcpResponse is the
' parsing path. It takes the command payload out of a raw response and maps the payload's first
' byte to a DeviceKind. It then picks one of four fixed byte layouts by the revision byte at
' offset 6 of the raw response. Every value is set once in the constructor and only read
' afterwards.
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.RCP
Imports System.Net

Friend NotInheritable Class DeviceInfo
    Private ReadOnly _address As IPEndPoint
    Private ReadOnly _version As Version
    Private ReadOnly _xbeeAddress As UInt16
    Private ReadOnly _serialNumber As String
    Private ReadOnly _name As String
    Private ReadOnly _kind As DeviceKind

    Public Sub New(address As IPEndPoint,
                   version As Version,
                   xbeeAddress As UInt16,
                   serialNumber As String,
                   name As String,
                   kind As DeviceKind)
        _address = address
        _version = version
        _xbeeAddress = xbeeAddress
        _serialNumber = serialNumber
        _name = name
        _kind = kind
    End Sub

    Public ReadOnly Property Address As IPEndPoint
        Get
            Return _address
        End Get
    End Property

    Public ReadOnly Property Version As Version
        Get
            Return _version
        End Get
    End Property

    Public ReadOnly Property XbeeAddress As UInt16
        Get
            Return _xbeeAddress
        End Get
    End Property

    Public ReadOnly Property SerialNumber As String
        Get
            Return _serialNumber
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property Kind As DeviceKind
        Get
            Return _kind
        End Get
    End Property

    ''' <summary>
    ''' The revision byte is read from the raw response at index 6, while every field offset below
    ''' indexes into the extracted payload data, whose byte 0 is the device code in all four
    ''' layouts.
    ''' </summary>
    Friend Shared Function FromRcpResponse(address As IPEndPoint, response As Byte()) As DeviceInfo
        Dim data As Byte() = RcpDeviceContext.ExtractCommandData(response)
        Dim kind As DeviceKind = SearchOperation.DeviceCodeToDeviceKind(data(0))

        Select Case response(6)
            ' Revision 1 has a two-byte version (major, minor) at 1–2, the UInt16 at 3–4, a string
            ' from 5 with length argument 14, and the name from 19 (5 + 14) with 25. For example,
            ' data(1) = 2 and data(2) = 7 give version 2.7.
            Case &H1
                ' BitConverter.ToUInt16 reads two bytes in the host's byte order, so on a
                ' little-endian machine the bytes 0x34, 0x12 give 0x1234.
                Return New DeviceInfo(address,
                                      New Version(data(1), data(2)),
                                      BitConverter.ToUInt16(data, 3),
                                      BitConverter2.ReadString(data, 5, 14),
                                      RcpDeviceContext.ReadFinalString(data, 19, 25),
                                      kind)
            ' Revision 2 adds a build byte, so the version spans 1–3 and every later field shifts
            ' by one: UInt16 at 4–5, serial from 6, name from 20.
            Case &H2
                Return New DeviceInfo(address,
                                      New Version(data(1), data(2), data(3)),
                                      BitConverter.ToUInt16(data, 4),
                                      BitConverter2.ReadString(data, 6, 14),
                                      RcpDeviceContext.ReadFinalString(data, 20, 25),
                                      kind)
            ' Revision 3 keeps revision 2's version and UInt16 but starts the serial at 8, leaving
            ' bytes 6–7 unread, and the name at 22.
            Case &H3
                Return New DeviceInfo(address,
                                      New Version(data(1), data(2), data(3)),
                                      BitConverter.ToUInt16(data, 4),
                                      BitConverter2.ReadString(data, 8, 14),
                                      RcpDeviceContext.ReadFinalString(data, 22, 25),
                                      kind)
            ' Revision 4 uses a four-part version from bytes 1–4 and the UInt16 at 5–6, skips
            ' bytes 7–8, then reads the serial from 9 and the name from 23.
            Case &H4
                Return New DeviceInfo(address,
                                      New Version(data(1), data(2), data(3), data(4)),
                                      BitConverter.ToUInt16(data, 5),
                                      BitConverter2.ReadString(data, 9, 14),
                                      RcpDeviceContext.ReadFinalString(data, 23, 25),
                                      kind)
            ' Any other revision byte, including 0, ends in ArgumentException, which callers of
            ' FromRcpResponse must be ready to handle.
            Case Else
                Throw New ArgumentException("Unknown device info revision")
        End Select
    End Function
End Class
