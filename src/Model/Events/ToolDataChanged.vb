' Logged event for a change to a tool's data, with the raw tool number in payload byte 0.
Namespace Model.Events
Public NotInheritable Class ToolDataChanged
    Inherits LoggedEvent
    Public Const DataLength As Integer = 1
    Public Sub New(ByVal timestamp As DateTime, ByVal source As EventSource, ByVal status As Byte, ByVal data() As Byte)
        MyBase.New(EventType.ToolDataChanged, timestamp, source, status, data)
        If data Is Nothing Then Throw New ArgumentNullException("data")
        If data.Length < DataLength Then Throw New ArgumentException("Not enough event data", "data")
    End Sub
    Public Overrides ReadOnly Property DisplayName As String
        Get
            ' Numbers above 16 are shown less 16, so byte 18 displays as tool 2 while 16 stays
            ' tool 16; ToolNumber itself keeps the raw value.
            If ToolNumber > 16 Then
                Return String.Format("Tool {0} data changed", ToolNumber - 16)
            Else
                Return String.Format("Tool {0} data changed", ToolNumber)
            End If
        End Get
    End Property
    Public ReadOnly Property ToolNumber As Byte
        Get
            Return Data(0)
        End Get
    End Property
End Class
End Namespace
