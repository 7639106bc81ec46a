' Logged event for a key switch change whose single payload byte gives the lock state, shown both
' as text and as a Boolean.
Namespace Model.Events
Public NotInheritable Class KeySwitchChanged
    Inherits LoggedEvent
    Public Const DataLength As Integer = 1
    Public Sub New(ByVal timestamp As DateTime, ByVal source As EventSource, ByVal status As Byte, ByVal data() As Byte)
        MyBase.New(EventType.KeySwitchChanged, timestamp, source, status, data)
    End Sub
    Public Overrides ReadOnly Property DisplayName As String
        Get
            ' Byte 0 equal to zero shows "Key switch Locked"; 1 or any other value shows
            ' "Unlocked".
            Return String.Format("Key switch {0}", If(Data(0) = 0, "Locked", "Unlocked"))
        End Get
    End Property
    Public ReadOnly Property Locked As Boolean
        Get
            ' Reads payload byte 0, matching the display text: any non-zero value means unlocked.
            Return Data(0) = 0
        End Get
    End Property
End Class
End Namespace
