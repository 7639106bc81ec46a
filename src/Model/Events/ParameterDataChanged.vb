' Logged event for a change to a parameter's data, with the parameter number in payload byte 0.
Namespace Model.Events
Public NotInheritable Class ParameterDataChanged
    Inherits LoggedEvent
    Public Const DataLength As Integer = 1
    Public Sub New(ByVal timestamp As DateTime, ByVal source As EventSource, ByVal status As Byte, ByVal data() As Byte)
        MyBase.New(EventType.ParameterDataChanged, timestamp, source, status, data)
        If data Is Nothing Then Throw New ArgumentNullException("data")
        ' The length check runs after the base constructor, so a null or empty payload throws here
        ' before ParameterNumber can index byte 0.
        If data.Length < DataLength Then Throw New ArgumentException("Not enough event data", "data")
    End Sub
    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return String.Format("Parameter {0} data changed", ParameterNumber)
        End Get
    End Property
    Public ReadOnly Property ParameterNumber As Byte
        Get
            Return Data(0)
        End Get
    End Property
End Class
End Namespace
