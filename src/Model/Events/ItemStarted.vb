' Logged event for an item start, decoding a three-byte payload (operation number, operation type,
' item number) and the status code into display text.
Namespace Model.Events
Public NotInheritable Class ItemStarted
    Inherits LoggedEvent
    Public Const DataLength As Integer = 3
    Public Sub New(ByVal timestamp As DateTime, ByVal source As EventSource, ByVal status As Byte, ByVal data() As Byte)
        MyBase.New(EventType.ItemStarted, timestamp, source, status, data)
        If data Is Nothing Then Throw New ArgumentNullException("data")
        If data.Length < DataLength Then Throw New ArgumentException("Not enough event data", "data")
    End Sub
    Public Overrides ReadOnly Property DisplayName As String
        Get
            ' Operation type None gives the generic text; otherwise String.Format prints the enum
            ' member name, or the bare number if the byte matches no member, then the item number.
            If OperationType = OperationType.None Then
                Return "Item started"
            Else
                Return String.Format("{0} {1} started", OperationType, ItemNumber)
            End If
        End Get
    End Property
    Public ReadOnly Property StatusString As String
        Get
            ' Status is the base event's status byte; codes 0 to 3 have text and anything else
            ' reads "Unknown".
            Select Case Status
                Case 0 : Return "Success"
                Case 1 : Return "Invalid item number"
                Case 2 : Return "Invalid item data"
                Case 3 : Return "Sub-item changed"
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
            ' The raw byte is converted to OperationType with no range check.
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
