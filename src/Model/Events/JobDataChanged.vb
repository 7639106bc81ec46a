' Logged event for a change to a job's data, with the job number in payload byte 0 shown in the
' display name.
Namespace Model.Events
Public Class JobDataChanged
    Inherits LoggedEvent
    Public Const DataLength As Integer = 1
    Public Sub New(ByVal timestamp As DateTime, ByVal source As EventSource, ByVal status As Byte, ByVal data() As Byte)
        MyBase.New(EventType.JobDataChanged, timestamp, source, status, data)
        If data Is Nothing Then Throw New ArgumentNullException("data")
        If data.Length < DataLength Then Throw New ArgumentException("Not enough event data", "data")
    End Sub
    Public Overrides ReadOnly Property DisplayName As String
        Get
            ' Job byte 7 gives "Job 7 data changed"; the byte is printed as-is, from 0 to 255.
            Return String.Format("Job {0} data changed", JobNumber)
        End Get
    End Property
    Public ReadOnly Property JobNumber As Byte
        Get
            Return Data(0)
        End Get
    End Property
End Class
End Namespace
