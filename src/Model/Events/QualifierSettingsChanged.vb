' Logged event with no payload that records a settings change; the status byte is passed through
' and the display text is fixed.
Namespace Model.Events
Public NotInheritable Class QualifierSettingsChanged
    Inherits LoggedEvent
    Public Const DataLength As Integer = 0
    Public Sub New(ByVal timestamp As DateTime, ByVal source As EventSource, ByVal status As Byte)
        MyBase.New(EventType.QualifierSettingsChanged, timestamp, source, status)
    End Sub
    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return "Settings changed"
        End Get
    End Property
End Class
End Namespace
