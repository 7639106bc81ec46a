' Logged event for a failed tightening read, carrying a 32-bit ID in payload bytes 0-3.
Namespace Model.Events
Public NotInheritable Class TighteningReadFailed
    Inherits LoggedEvent
    Public Const DataLength As Integer = 4
    Public Sub New(ByVal timestamp As DateTime, ByVal source As EventSource, ByVal status As Byte, ByVal data() As Byte)
        MyBase.New(EventType.TighteningReadFailed, timestamp, source, status, data)
        If data Is Nothing Then Throw New ArgumentNullException("data")
        If data.Length < DataLength Then Throw New ArgumentException("Not enough event data", "data")
    End Sub
    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return "Tightening Read Failed"
        End Get
    End Property
    Public ReadOnly Property ID As UInt32
        Get
            ' Read in host byte order, so bytes 01 00 00 00 give ID 1 on little-endian machines.
            Return BitConverter.ToUInt32(Data, 0)
        End Get
    End Property
End Class
End Namespace
