' Log event for an unexpected tool result. Byte 0 is the tool number and byte 1 is a bit mask read
' by one Boolean property per bit, from 0x01 to 0x10.
Namespace Model.Events
Public NotInheritable Class UnexpectedResult
    Inherits LoggedEvent

    Public Const DataLength As Integer = 2

    Public Sub New(timestamp As DateTime, source As EventSource, status As Byte, data As Byte())
        MyBase.New(EventType.UnexpectedResult, timestamp, source, status, data)
        If (data Is Nothing) Then Throw New ArgumentNullException("data")
        If (data.Length < DataLength) Then Throw New ArgumentException("Not enough event data", "data")
    End Sub

    Public Overrides ReadOnly Property DisplayName As String
        Get
            ' Unlike the service events, the raw tool number is shown here without the minus-16
            ' adjustment.
            Return String.Format("Unexpected tool {0} result", ToolNumber)
        End Get
    End Property

    Public ReadOnly Property ToolNumber As Byte
        Get
            Return Data(0)
        End Get
    End Property

    Public ReadOnly Property QualifierSuspended As Boolean
        Get
            ' The flags are independent bits, so a mask of 0x0A sets OutOfParameter and
            ' BeforeStart together. Bits above 0x10 are never read.
            Return (Data(1) And &H1) <> 0
        End Get
    End Property

    Public ReadOnly Property OutOfParameter As Boolean
        Get
            Return (Data(1) And &H2) <> 0
        End Get
    End Property

    Public ReadOnly Property IoSuspended As Boolean
        Get
            Return (Data(1) And &H4) <> 0
        End Get
    End Property

    Public ReadOnly Property BeforeStart As Boolean
        Get
            Return (Data(1) And &H8) <> 0
        End Get
    End Property

    Public ReadOnly Property Programming As Boolean
        Get
            Return (Data(1) And &H10) <> 0
        End Get
    End Property

End Class
End Namespace
