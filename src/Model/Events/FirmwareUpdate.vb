Namespace Model.Events
''' <summary>
''' Built-in event generated when firmware is updated.
''' </summary>
Public NotInheritable Class FirmwareUpdate
    Inherits LoggedEvent

    ''' <summary>
    ''' Only the version that was replaced is logged; the new version is not in this payload.
    ''' </summary>
    Public Const DataLength As Integer = 4
    ''' <summary>
    ''' Initializes a new instance of the FirmwareUpdate class.
    ''' </summary>
    ''' <param name="timestamp">The time that the event occured.</param>
    ''' <param name="source">The source of the event.</param>
    ''' <param name="status">The status of the event.</param>
    ''' <param name="data">The event data.</param>
    Public Sub New(ByVal timestamp As DateTime, ByVal source As EventSource, ByVal status As Byte, ByVal data() As Byte)
        MyBase.New(EventType.FirmwareUpdate, timestamp, source, status, data)
        If data Is Nothing Then Throw New ArgumentNullException("data")
        If data.Length < DataLength Then Throw New ArgumentException("Not enough event data", "data")
    End Sub
    ''' <summary>
    ''' Gets the display name of the event.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return "Firmware update"
        End Get
    End Property
    ''' <summary>
    ''' Gets the previously installed version number.
    ''' </summary>
    Public ReadOnly Property OldVersion As Version
        Get
            ' Same encoding as PowerUp.Version: a two-byte major in machine byte order, then a
            ' one-byte minor and build, so 01 00 02 03 is 1.2.3 on little-endian. A major of
            ' &H8000 or more is negative, and Version throws.
            Return New Version(BitConverter.ToInt16(Data, 0), Data(2), Data(3))
        End Get
    End Property
End Class
End Namespace
