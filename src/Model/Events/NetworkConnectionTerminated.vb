' Logged event for a closed network connection; all payload decoding comes from
' NetworkConnectionBase, and only the type and display text are set here.
Namespace Model.Events
Public Class NetworkConnectionTerminated
    Inherits NetworkConnectionBase
    Public Sub New(ByVal timestamp As DateTime, ByVal source As EventSource, ByVal status As Byte, ByVal data() As Byte)
        MyBase.New(EventType.NetworkConnectionTerminated, timestamp, source, status, data)
    End Sub
    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return String.Format("Close {0} connection #{1}", ProtocolName, ConnectionId)
        End Get
    End Property
End Class
End Namespace
