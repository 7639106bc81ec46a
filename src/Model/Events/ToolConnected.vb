' Logged event for a tool connection, with the tool number in payload byte 0 shown in the display
' name.
Namespace Model.Events
Public NotInheritable Class ToolConnected
    Inherits LoggedEvent
    Public Const DataLength As Integer = 1
    Public Sub New(ByVal timestamp As DateTime, ByVal source As EventSource, ByVal status As Byte, ByVal data() As Byte)
        MyBase.New(EventType.ToolConnected, timestamp, source, status, data)
        If data Is Nothing Then Throw New ArgumentNullException("data")
        ' Validation after the base call means a null or empty payload throws here, not later when
        ' ToolNumber reads byte 0.
        If data.Length < DataLength Then Throw New ArgumentException("Not enough event data", "data")
    End Sub
    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return String.Format("Tool {0} connected", ToolNumber)
        End Get
    End Property
    Public ReadOnly Property ToolNumber As Byte
        Get
            Return Data(0)
        End Get
    End Property
End Class
End Namespace
