' Logged event for a tool communication failure, with the tool number in payload byte 0 and
' receive and transmit failure bits in byte 1.
Namespace Model.Events
Public NotInheritable Class ToolCommunicationFailed
    Inherits LoggedEvent
    Public Const DataLength As Integer = 2
    Public Sub New(ByVal timestamp As DateTime, ByVal source As EventSource, ByVal status As Byte, ByVal data() As Byte)
        MyBase.New(EventType.ToolCommunicationFailed, timestamp, source, status, data)
        If data Is Nothing Then Throw New ArgumentNullException("data")
        If data.Length < DataLength Then Throw New ArgumentException("Not enough event data", "data")
    End Sub
    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return String.Format("Tool {0} communication failed", ToolNumber)
        End Get
    End Property
    Public ReadOnly Property ToolNumber As Byte
        Get
            Return Data(0)
        End Get
    End Property
    Public ReadOnly Property ReceiveOk As Boolean
        Get
            ' A set bit marks the failed direction: byte 1 of &H2 gives ReceiveOk True and
            ' TransmitOk False, and &H3 makes both False.
            Return (Data(1) And &H1) = 0
        End Get
    End Property
    Public ReadOnly Property TransmitOk As Boolean
        Get
            Return (Data(1) And &H2) = 0
        End Get
    End Property
End Class
End Namespace
