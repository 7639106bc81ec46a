' Log event for a newly learned tool. The properties read its six-byte payload on demand: tool
' number at byte 0, tool type at byte 1, a 16-bit address at bytes 2–3 and a major.minor version
' at bytes 4–5.
Namespace Model.Events
Public NotInheritable Class ToolLearned
    Inherits LoggedEvent

    Public Const DataLength As Integer = 6

    Public Sub New(timestamp As DateTime, source As EventSource, status As Byte, data As Byte())
        MyBase.New(EventType.ToolLearned, timestamp, source, status, data)
        If (data Is Nothing) Then Throw New ArgumentNullException("data")
        If (data.Length < DataLength) Then Throw New ArgumentException("Not enough event data", "data")
    End Sub

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return String.Format("Tool {0} learned", ToolNumber)
        End Get
    End Property

    Public ReadOnly Property ToolNumber As Byte
        Get
            Return Data(0)
        End Get
    End Property

    Public ReadOnly Property ToolType As ToolType
        Get
            Return CType(Data(1), ToolType)
        End Get
    End Property

    Public ReadOnly Property Address As UShort
        Get
            ' BitConverter follows the host's byte order, so on a little-endian machine bytes 0x34
            ' and 0x12 at offsets 2 and 3 give 0x1234.
            Return BitConverter.ToUInt16(Data, 2)
        End Get
    End Property

    Public ReadOnly Property Version As Version
        Get
            ' Only major and minor are set, so bytes {2, 7} give version 2.7.
            Return New Version(CType(Data(4), Int32), CType(Data(5), Int32))
        End Get
    End Property

End Class
End Namespace
