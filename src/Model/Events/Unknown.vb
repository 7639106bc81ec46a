' Fallback for event types without their own class: it keeps the given type and raw payload
' without any length or null check and always shows a fixed name.
Namespace Model.Events
Public NotInheritable Class Unknown
    Inherits LoggedEvent

    Public Sub New(type As EventType, timestamp As DateTime, source As EventSource, status As Byte, data As Byte())
        MyBase.New(type, timestamp, source, status, data)
    End Sub

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return "Unknown event"
        End Get
    End Property

End Class
End Namespace
