' Log event for a VIN change. Its 101-byte payload is one flag byte followed by four 25-byte text
' fields for the VIN and Id2 to Id4, each decoded on demand through BitConverter2.ReadString.
Imports ZenroRo

Namespace Model.Events
Public NotInheritable Class VinChanged
    Inherits LoggedEvent

    Public Const DataLength As Integer = 101

    Public Sub New(timestamp As DateTime, source As EventSource, status As Byte, data As Byte())
        MyBase.New(EventType.VinChanged, timestamp, source, status, data)
        If (data Is Nothing) Then Throw New ArgumentNullException("data")
        ' 101 is 1 flag byte plus 4 × 25 text bytes, so the last field ends at offset 100.
        If (data.Length < DataLength) Then Throw New ArgumentException("Not enough event data", "data")
    End Sub

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return "VIN Changed"
        End Get
    End Property

    Public ReadOnly Property VinUpdated As Boolean
        Get
            ' Bits 0 to 3 of byte 0 mark which of the four fields were updated, so 0x05 means the
            ' VIN and Id3.
            Return (Data(0) And &H1) <> 0
        End Get
    End Property

    Public ReadOnly Property Id2Updated As Boolean
        Get
            Return (Data(0) And &H2) <> 0
        End Get
    End Property

    Public ReadOnly Property Id3Updated As Boolean
        Get
            Return (Data(0) And &H4) <> 0
        End Get
    End Property

    Public ReadOnly Property Id4Updated As Boolean
        Get
            Return (Data(0) And &H8) <> 0
        End Get
    End Property

    Public ReadOnly Property Vin As String
        Get
            ' The text fields sit back to back at offsets 1, 26, 51 and 76, and each is 25 bytes
            ' long.
            Return BitConverter2.ReadString(Data, 1, 25)
        End Get
    End Property

    Public ReadOnly Property Id2 As String
        Get
            Return BitConverter2.ReadString(Data, 26, 25)
        End Get
    End Property

    Public ReadOnly Property Id3 As String
        Get
            Return BitConverter2.ReadString(Data, 51, 25)
        End Get
    End Property

    Public ReadOnly Property Id4 As String
        Get
            Return BitConverter2.ReadString(Data, 76, 25)
        End Get
    End Property

End Class
End Namespace
