' Log event saying a tool needs service. Byte 0 is the tool number and byte 1 is a bit mask: bits
' 0 and 1 flag calibration and PM, and bits 2 and 3 give the battery level.
Namespace Model.Events
Public NotInheritable Class ToolServiceRequired
    Inherits LoggedEvent

    Public Const DataLength As Integer = 2

    Public Sub New(timestamp As DateTime, source As EventSource, status As Byte, data As Byte())
        MyBase.New(EventType.ToolServiceRequired, timestamp, source, status, data)
        If (data Is Nothing) Then Throw New ArgumentNullException("data")
        If (data.Length < DataLength) Then Throw New ArgumentException("Not enough event data", "data")
    End Sub

    Public Overrides ReadOnly Property DisplayName As String
        Get
            ' Numbers above 16 are shown minus 16, so a tool byte of 18 displays as tool 2. Values
            ' 1 to 16 show unchanged.
            If (ToolNumber > 16) Then
                Return String.Format("Tool {0} service required", ToolNumber - 16)
            Else
                Return String.Format("Tool {0} service required", ToolNumber)
            End If
        End Get
    End Property

    Public ReadOnly Property ToolNumber As Byte
        Get
            Return Data(0)
        End Get
    End Property

    Public ReadOnly Property RequiresCalibration As Boolean
        Get
            Return (Data(1) And &H1) <> 0
        End Get
    End Property

    Public ReadOnly Property RequiresPM As Boolean
        Get
            Return (Data(1) And &H2) <> 0
        End Get
    End Property

    Public ReadOnly Property BatteryLevel As String
        Get
            ' The critical bit is tested before the low bit, so a mask with both set (0x0C)
            ' reports "Critical". With neither bit set, the level is "OK".
            If ((Data(1) And &H8) <> 0) Then
                Return "Critical"
            ElseIf ((Data(1) And &H4) <> 0) Then
                Return "Low"
            Else
                Return "OK"
            End If
        End Get
    End Property

End Class
End Namespace
