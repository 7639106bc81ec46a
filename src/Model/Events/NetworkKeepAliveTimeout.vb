Namespace Model.Events
''' <summary>
''' Event occours when the client fails to send data within the keep alive period and the server closes the connection. 
''' </summary>
Public Class NetworkKeepAliveTimeout
    Inherits NetworkConnectionBase
    Public Sub New(ByVal timestamp As DateTime, ByVal source As EventSource, ByVal status As Byte, ByVal data() As Byte)
        MyBase.New(EventType.NetworkKeepAliveTimeout, timestamp, source, status, data)
    End Sub
    Public Overrides ReadOnly Property DisplayName As String
        Get
            ' The protocol name leads the text, e.g. "ACOP keep alive timeout connection #4".
            ' Unknown codes give "unknown keep alive ...".
            Return String.Format("{0} keep alive timeout connection #{1}", ProtocolName, ConnectionId)
        End Get
    End Property
End Class
End Namespace
