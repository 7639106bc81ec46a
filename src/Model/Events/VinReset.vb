' Log event for a VIN reset. Its one-byte payload carries the same four update bits as VinChanged
' but no text fields, so it only records which of the VIN and Id2 to Id4 were affected.
Namespace Model.Events
Public NotInheritable Class VinReset
    Inherits LoggedEvent

    Public Const DataLength As Integer = 1

    Public Sub New(timestamp As DateTime, source As EventSource, status As Byte, data As Byte())
        MyBase.New(EventType.VinReset, timestamp, source, status, data)
        If (data Is Nothing) Then Throw New ArgumentNullException("data")
        ' Only byte 0 is required; any extra payload bytes are kept but never read.
        If (data.Length < DataLength) Then Throw New ArgumentException("Not enough event data", "data")
    End Sub

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return "VIN Reset"
        End Get
    End Property

    Public ReadOnly Property VinUpdated As Boolean
        Get
            ' Bits 0 to 3 of byte 0 map to VIN, Id2, Id3 and Id4 in that order, so 0x0F flags all
            ' four.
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

End Class
End Namespace
