' Logged event for a password change that carries no payload, so it uses the base constructor
' without data.
Namespace Model.Events
Public NotInheritable Class PasswordChanged
    Inherits LoggedEvent
    Public Const DataLength As Integer = 0
    Public Sub New(ByVal timestamp As DateTime, ByVal source As EventSource, ByVal status As Byte)
        MyBase.New(EventType.PasswordChanged, timestamp, source, status)
    End Sub
    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return "Password changed"
        End Get
    End Property
    Public ReadOnly Property IsDefault As Boolean
        Get
            ' A status byte of 0 marks the default password; any other value gives False.
            Return Status = 0
        End Get
    End Property
End Class
End Namespace
