' Base for one decoded log entry: it holds the event type, time, source, a status byte and an
' optional raw payload. Each subclass reads its own fields from that payload and supplies a
' display name. Both constructors end in the five-argument one, so every instance has all five
' fields set.
Namespace Model.Events
Public MustInherit Class LoggedEvent

    Private ReadOnly _type As EventType
    Private ReadOnly _timestamp As DateTime
    Private ReadOnly _source As EventSource
    Private ReadOnly _status As Byte
    Private ReadOnly _data As Byte()

    Protected Sub New(type As EventType, timestamp As DateTime, source As EventSource, status As Byte)
        ' Events without a payload pass Nothing, so Data can be Nothing for them.
        Me.New(type, timestamp, source, status, Nothing)
    End Sub

    Protected Sub New(type As EventType, timestamp As DateTime, source As EventSource, status As Byte, data As Byte())
        _type = type
        _timestamp = timestamp
        _source = source
        _status = status
        _data = data
    End Sub

    Public MustOverride ReadOnly Property DisplayName As String

    Public ReadOnly Property Code As Integer
        Get
            ' Exposes the enum's underlying number, not the enum value itself.
            Return CType(_type, Int32)
        End Get
    End Property

    Public ReadOnly Property Timestamp As DateTime
        Get
            Return _timestamp
        End Get
    End Property

    Public ReadOnly Property Source As EventSource
        Get
            Return _source
        End Get
    End Property

    Public ReadOnly Property Status As Byte
        Get
            Return _status
        End Get
    End Property

    Public ReadOnly Property Success As Boolean
        Get
            ' Only a status of zero counts as success, so any other byte, for example 3, reads as
            ' failure.
            Return (_status = 0)
        End Get
    End Property

    Public ReadOnly Property Data As Byte()
        Get
            ' The stored array is returned itself, so the subclass accessors and callers all read
            ' the same bytes.
            Return _data
        End Get
    End Property

End Class
End Namespace
