' Logged event for a password entry; it has no payload, so DataLength is 0 and the base
' constructor without data is used.
Namespace Model.Events
Public NotInheritable Class PasswordEntry
    Inherits LoggedEvent
    Public Const DataLength As Integer = 0
    Public Sub New(ByVal timestamp As DateTime, ByVal source As EventSource, ByVal status As Byte)
        MyBase.New(EventType.PasswordEntry, timestamp, source, status)
    End Sub
    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return "Password entered"
        End Get
    End Property
End Class
End Namespace
