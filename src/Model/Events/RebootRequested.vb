' Logged event with no payload that records a reboot request; only the timestamp, source and
' status byte go to the base constructor.
Namespace Model.Events
Public NotInheritable Class RebootRequested
    Inherits LoggedEvent
    Public Const DataLength As Integer = 0
    Public Sub New(ByVal timestamp As DateTime, ByVal source As EventSource, ByVal status As Byte)
        MyBase.New(EventType.RebootRequested, timestamp, source, status)
    End Sub
    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return "Reboot Requested"
        End Get
    End Property
End Class
End Namespace
