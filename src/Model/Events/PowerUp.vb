' Logged event for a power-up, decoding an 11-byte payload into a 32-bit identifier and two
' version numbers, and the status byte into four health flags.
Namespace Model.Events
Public NotInheritable Class PowerUp
    Inherits LoggedEvent
    Public Const DataLength As Integer = 11
    Public Sub New(ByVal timestamp As DateTime, ByVal source As EventSource, ByVal status As Byte, ByVal data() As Byte)
        MyBase.New(EventType.PowerUp, timestamp, source, status, data)
        If data Is Nothing Then Throw New ArgumentNullException("data")
        If data.Length < DataLength Then Throw New ArgumentException("Not enough event data", "data")
    End Sub
    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return "Power up"
        End Get
    End Property
    Public ReadOnly Property RSID As UInteger
        Get
            Return BitConverter.ToUInt32(Data, 0)
        End Get
    End Property
    Public ReadOnly Property Version As Version
        Get
            ' Bytes 4-5 form a signed Int16 major in host byte order, followed by minor byte 6 and
            ' build byte 7; a major whose top bit is set is negative, which Version rejects.
            Return New Version(BitConverter.ToInt16(Data, 4), Data(6), Data(7))
        End Get
    End Property
    Public ReadOnly Property DisplayVersion As Version
        Get
            Return New Version(Data(8), Data(9), Data(10))
        End Get
    End Property
    Public ReadOnly Property FramValid As Boolean
        Get
            ' Each status bit is set on failure, so a clear bit means OK: status &H5 gives
            ' FramValid and RadioInitialized False, FlashValid and NetworkInitialized True.
            Return (Status And &H1) = 0
        End Get
    End Property
    Public ReadOnly Property FlashValid As Boolean
        Get
            Return (Status And &H2) = 0
        End Get
    End Property
    Public ReadOnly Property RadioInitialized As Boolean
        Get
            Return (Status And &H4) = 0
        End Get
    End Property
    Public ReadOnly Property NetworkInitialized As Boolean
        Get
            Return (Status And &H8) = 0
        End Get
    End Property
End Class
End Namespace
