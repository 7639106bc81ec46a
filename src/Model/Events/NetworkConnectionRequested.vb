Namespace Model.Events
''' <summary>
''' Event occurs when a client attempts to opens a network connection.
''' </summary>
Public Class NetworkConnectionRequested
    Inherits NetworkConnectionBase
    Public Sub New(ByVal timestamp As DateTime, ByVal source As EventSource, ByVal status As Byte, ByVal data() As Byte)
        MyBase.New(EventType.NetworkConnectionRequested, timestamp, source, status, data)
    End Sub
    Public Overrides ReadOnly Property DisplayName As String
        Get
            ' For example, protocol 1 with id 7 shows "Open EtherNet/IP connection #7". Payload
            ' checks happen in the base constructor.
            Return String.Format("Open {0} connection #{1}", ProtocolName, ConnectionId)
        End Get
    End Property
End Class
End Namespace
