Namespace Model.Events
''' <summary>
''' Logged event for a clock change, whose payload carries the previous clock value and is
''' length-checked once at construction.
''' </summary>
Public NotInheritable Class TimeChanged
    Inherits LoggedEvent
    ''' <summary>
    ''' Seven bytes hold the previous clock value, read from offset 0 by BitConverter2.ReadDate.
    ''' </summary>
    Public Const DataLength As Integer = 7
    Public Sub New(ByVal timestamp As DateTime, ByVal source As EventSource, ByVal status As Byte, ByVal data() As Byte)
        MyBase.New(EventType.TimeChanged, timestamp, source, status, data)
        If data Is Nothing Then Throw New ArgumentNullException("data")
        ' Arrays longer than seven bytes pass this check, and OldTime only decodes the first
        ' DataLength bytes.
        If data.Length < DataLength Then Throw New ArgumentException("Not enough event data", "data")
    End Sub
    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return "Time changed"
        End Get
    End Property
    Public ReadOnly Property OldTime As DateTime
        Get
            ' Decoded again on every access from offset 0 rather than cached.
            Return BitConverter2.ReadDate(Data, 0)
        End Get
    End Property
End Class
End Namespace
