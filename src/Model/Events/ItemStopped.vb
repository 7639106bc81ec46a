' Logged event for an item stop, using the same three-byte payload layout as ItemStarted
' (operation number, operation type, item number) and mapping its own status codes to text.
Namespace Model.Events
Public NotInheritable Class ItemStopped
    Inherits LoggedEvent
    Public Const DataLength As Integer = 3
    Public Sub New(ByVal timestamp As DateTime, ByVal source As EventSource, ByVal status As Byte, ByVal data() As Byte)
        MyBase.New(EventType.ItemStopped, timestamp, source, status, data)
        If data Is Nothing Then Throw New ArgumentNullException("data")
        If data.Length < DataLength Then Throw New ArgumentException("Not enough event data", "data")
    End Sub
    Public Overrides ReadOnly Property DisplayName As String
        Get
            ' None gives plain "Item stopped"; any other type prints its enum name, or number if
            ' undefined, and the item number, so item byte 2 ends in "2 stopped".
            If OperationType = OperationType.None Then
                Return "Item stopped"
            Else
                Return String.Format("{0} {1} stopped", OperationType, ItemNumber)
            End If
        End Get
    End Property
    Public ReadOnly Property StatusString As String
        Get
            ' Only codes 0 and 1 are known here; every other status byte reads "Unknown".
            Select Case Status
                Case 0 : Return "Success"
                Case 1 : Return "Invalid not running"
                Case Else : Return "Unknown"
            End Select
        End Get
    End Property
    Public ReadOnly Property OperationNumber As Byte
        Get
            Return Data(0)
        End Get
    End Property
    Public ReadOnly Property OperationType As OperationType
        Get
            Return Data(1)
        End Get
    End Property
    Public ReadOnly Property ItemNumber As Byte
        Get
            Return Data(2)
        End Get
    End Property
End Class
End Namespace
