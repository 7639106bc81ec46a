' Logged event for network settings changes, with payload byte 0 holding one flag bit for each of
' the four Boolean properties.
Namespace Model.Events
Public Class NetworkSettingsChanged
    Inherits LoggedEvent
    Public Const DataLength As Integer = 3
    Public Sub New(ByVal timestamp As DateTime, ByVal source As EventSource, ByVal status As Byte, ByVal data() As Byte)
        MyBase.New(EventType.NetworkSettingsChanged, timestamp, source, status, data)
        If data Is Nothing Then Throw New ArgumentNullException("data")
        If data.Length < DataLength Then Throw New ArgumentException("Not enough event data", "data")
    End Sub
    Public Overrides ReadOnly Property DisplayName As String
        Get
            ' The display text is fixed; callers read the flag properties to learn which parts
            ' changed.
            Return "Network settings changed"
        End Get
    End Property

    Public ReadOnly Property General() As Boolean
        Get
            ' Bits 0 to 3 of byte 0 map to General, Acop, Eip and ToolsNet, so &H6 sets only Acop
            ' and Eip; higher bits are ignored.
            Return (Data(0) And &H1) <> 0
        End Get
    End Property
    Public ReadOnly Property Acop() As Boolean
        Get
            Return (Data(0) And &H2) <> 0
        End Get
    End Property
    Public ReadOnly Property Eip() As Boolean
        Get
            Return (Data(0) And &H4) <> 0
        End Get
    End Property
    Public ReadOnly Property ToolsNet() As Boolean
        Get
            Return (Data(0) And &H8) <> 0
        End Get
    End Property
End Class
End Namespace
