' Log event for a forgotten tool; its one-byte payload holds the tool number, so data {5} shows
' "Tool 5 forgotten".
Namespace Model.Events
Public NotInheritable Class ToolForgotten
    Inherits LoggedEvent

    Public Const DataLength As Integer = 1

    Public Sub New(timestamp As DateTime, source As EventSource, status As Byte, data As Byte())
        MyBase.New(EventType.ToolForgotten, timestamp, source, status, data)
        ' The checks run after the base constructor has stored the array, so a missing or empty
        ' payload throws before the object is returned.
        If (data Is Nothing) Then Throw New ArgumentNullException("data")
        If (data.Length < DataLength) Then Throw New ArgumentException("Not enough event data", "data")
    End Sub

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return String.Format("Tool {0} forgotten", ToolNumber)
        End Get
    End Property

    Public ReadOnly Property ToolNumber As Byte
        Get
            Return Data(0)
        End Get
    End Property

End Class
End Namespace
