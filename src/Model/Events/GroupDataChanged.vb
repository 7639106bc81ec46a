' Logged event for a change to a group's stored data; the group number is payload byte 0 and feeds
' the display text.
Namespace Model.Events
    Public NotInheritable Class GroupDataChanged
        Inherits LoggedEvent
        Public Const DataLength As Integer = 1
        Public Sub New(ByVal timestamp As DateTime, ByVal source As EventSource, ByVal status As Byte, ByVal data() As Byte)
            MyBase.New(EventType.GroupDataChanged, timestamp, source, status, data)
            If data Is Nothing Then Throw New ArgumentNullException("data")
            ' Checks run after the base constructor because VB requires MyBase.New first; an empty
            ' payload is rejected here before GroupNumber can read byte 0.
            If data.Length < DataLength Then Throw New ArgumentException("Not enough event data", "data")
        End Sub
        Public Overrides ReadOnly Property DisplayName As String
            Get
                Return String.Format("Group {0} data changed", GroupNumber)
            End Get
        End Property
        Public ReadOnly Property GroupNumber As Byte
            Get
                Return Data(0)
            End Get
        End Property
    End Class
End Namespace
