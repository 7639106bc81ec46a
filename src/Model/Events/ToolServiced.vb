' Log event recording that a tool was serviced. Byte 0 holds the tool number and byte 1 is a bit
' mask whose bits 0, 1 and 2 say whether it was calibrated, had PM done or had its battery
' replaced.
Namespace Model.Events
Public NotInheritable Class ToolServiced
    Inherits LoggedEvent

    Public Const DataLength As Integer = 2

    Public Sub New(timestamp As DateTime, source As EventSource, status As Byte, data As Byte())
        MyBase.New(EventType.ToolServiced, timestamp, source, status, data)
        If (data Is Nothing) Then Throw New ArgumentNullException("data")
        If (data.Length < DataLength) Then Throw New ArgumentException("Not enough event data", "data")
    End Sub

    Public Overrides ReadOnly Property DisplayName As String
        Get
            ' Uses the same numbering as ToolServiceRequired: values above 16 drop by 16, so byte
            ' 20 shows as "Tool 4 serviced".
            If (ToolNumber > 16) Then
                Return String.Format("Tool {0} serviced", ToolNumber - 16)
            Else
                Return String.Format("Tool {0} serviced", ToolNumber)
            End If
        End Get
    End Property

    Public ReadOnly Property ToolNumber As Byte
        Get
            Return Data(0)
        End Get
    End Property

    Public ReadOnly Property Calibrated As Boolean
        Get
            ' Each flag tests one bit on its own, so a mask of 0x05 reports calibrated and battery
            ' replaced but no PM.
            Return (Data(1) And &H1) <> 0
        End Get
    End Property

    Public ReadOnly Property PerformedPM As Boolean
        Get
            Return (Data(1) And &H2) <> 0
        End Get
    End Property

    Public ReadOnly Property ReplacedBattery As Boolean
        Get
            Return (Data(1) And &H4) <> 0
        End Get
    End Property

End Class
End Namespace
