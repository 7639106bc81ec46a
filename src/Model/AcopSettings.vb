' Holds a set of communication settings (keep-alive, acknowledge timeout, retries, port, cell and
' channel IDs, two feature flags and a protocol type) as a bindable model. Each setter ignores an
' unchanged value and raises a change notification only after a real change. Range rules come in
' three forms. KeepAlive, AckTimeout and Retries store an out-of-range value and record a message
' through UpdateValidation. Port refuses an out-of-range value but still records a message. CellId
' and ChannelId throw. The constructor runs Reset, and CopyTo pushes every value through the
' target's setters, so the target validates and notifies the same way.
Namespace Model
    Public NotInheritable Class AcopSettings
        Inherits ModelBase

#Region "Members"

        ''' <summary>
        ''' Both timeouts accept any TimeSpan. Only their validators judge the range, and the stored
        ''' value stays even when it fails.
        ''' </summary>
        Private _keepAlive As TimeSpan
        Private _ackTimeout As TimeSpan

        ''' <summary>
        ''' Port is the only field whose setter refuses an out-of-range value, so it never holds
        ''' more than 65530.
        ''' </summary>
        Private _port As UInt16
        ''' <summary>
        ''' CellId stays within 0–9999 and ChannelId within 0–99, because their setters throw before
        ''' storing anything larger.
        ''' </summary>
        Private _cellId As UInt16
        Private _channelId As Byte
        Private _retries As Byte

        Private _opEnabled As Boolean
        Private _transmitRejects As Boolean

        Private _protocolType As ProtocolType

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Reset goes through the property setters, so construction already raises change
        ''' notifications and records validation state for the defaults. CellId and ChannelId stay
        ''' silent because 0 equals their field defaults.
        ''' </summary>
        Public Sub New()
            Reset()
        End Sub

#End Region

#Region "Properties"

        Public Property KeepAlive As TimeSpan
            Get
                Return _keepAlive
            End Get
            Set(value As TimeSpan)
                ' The new value is stored first, then validated, then announced, so listeners see
                ' the value and its validation state together. An out-of-range value is kept, not
                ' refused.
                If value = _keepAlive Then Return
                _keepAlive = value
                ValidateKeepAlive()
                OnPropertyChanged("KeepAlive")
            End Set
        End Property

        Private Sub ValidateKeepAlive()
            Dim message As String = String.Empty
            ' The test is on TotalSeconds as a Double: exactly 3600 s passes, while 3600.5 s
            ' records the message.
            If _keepAlive.TotalSeconds > 3600 Then
                message = "Keep alive cannot be greater than 3600s."
            End If

            ' Called with an empty message when the value is in range. The keep-alive is stored
            ' either way.
            UpdateValidation("KeepAlive", message, False)
        End Sub

        Public Property AckTimeout As TimeSpan
            Get
                Return _ackTimeout
            End Get
            Set(value As TimeSpan)
                ' Uses the same store, validate and notify order as KeepAlive. For example, 7200 s
                ' is stored and reported with the ACK Timeout message.
                If value = _ackTimeout Then Return
                _ackTimeout = value
                ValidateAckTimeout()
                OnPropertyChanged("AckTimeout")
            End Set
        End Property

        Private Sub ValidateAckTimeout()
            Dim message As String = String.Empty
            If _ackTimeout.TotalSeconds > 3600 Then
                message = "ACK Timeout cannot be greater than 3600s."
            End If

            UpdateValidation("AckTimeout", message, False)
        End Sub

        Public Property Port As UInt16
            Get
                Return _port
            End Get
            Set(value As UInt16)
                ' Validation comes before the equality test, so setting the current value again
                ' re-validates. An invalid port is refused and the old value kept, while its
                ' message is still recorded. For example, 65531 leaves the port unchanged.
                If Not ValidatePort(value) OrElse value = _port Then Return
                _port = value
                OnPropertyChanged("Port")
            End Set
        End Property

        ''' <summary>
        ''' Judges the candidate value rather than the stored one, and reports whether it passed so
        ''' the setter can refuse it. 65530 passes and 65531 fails.
        ''' </summary>
        Private Function ValidatePort(value As UInt16) As Boolean
            Dim message As String = String.Empty
            If value > 65530 Then
                message = "Port cannot be greater than 65530."
            End If

            UpdateValidation("Port", message, True)
            Return String.IsNullOrEmpty(message)
        End Function

        Public Property CellId As UInt16
            Get
                Return _cellId
            End Get
            Set(value As UInt16)
                If value = _cellId Then Return
                ' Equality is checked before the range, and the throw leaves the old value with no
                ' notification. 10000 throws, while 9999 is stored.
                If value > 9999 Then Throw New ArgumentOutOfRangeException("value", "Cell ID must be 9999 or less.")
                _cellId = value
                OnPropertyChanged("CellId")
            End Set
        End Property

        Public Property ChannelId As Byte
            Get
                Return _channelId
            End Get
            Set(value As Byte)
                If value = _channelId Then Return
                ' A Byte allows up to 255, but only 0–99 are accepted. 100 throws without changing
                ' the stored ID.
                If value > 99 Then Throw New ArgumentOutOfRangeException("value", "Channel ID must be 99 or less.")
                _channelId = value
                OnPropertyChanged("ChannelId")
            End Set
        End Property

        Public Property Retries As Byte
            Get
                Return _retries
            End Get
            Set(value As Byte)
                ' Retries above 10 are stored and flagged rather than refused. For example, 11 is
                ' kept with the message recorded.
                If value = _retries Then Return
                _retries = value
                ValidateRetries()
                OnPropertyChanged("Retries")
            End Set
        End Property

        Private Sub ValidateRetries()
            Dim message As String = String.Empty
            If _retries > 10 Then
                message = "Retries cannot be greater than 10."
            End If

            UpdateValidation("Retries", message, False)
        End Sub

        Public Property OPCommandsEnabled As Boolean
            Get
                Return _opEnabled
            End Get
            Set(value As Boolean)
                If value = _opEnabled Then Return
                _opEnabled = value
                OnPropertyChanged("OPCommandsEnabled")
            End Set
        End Property

        Public Property TransmitRejects As Boolean
            Get
                Return _transmitRejects
            End Get
            Set(value As Boolean)
                If value = _transmitRejects Then Return
                _transmitRejects = value
                OnPropertyChanged("TransmitRejects")
            End Set
        End Property

        Public Property ProtocolType As ProtocolType
            Get
                Return _protocolType
            End Get
            Set(value As ProtocolType)
                If value = _protocolType Then Return
                _protocolType = value
                OnPropertyChanged("ProtocolType")
            End Set
        End Property

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Each default is in range. Port 4545 also clears any earlier port message, because
        ''' ValidatePort runs whenever the port is set.
        ''' </summary>
        Public Sub Reset()
            KeepAlive = TimeSpan.FromSeconds(30)
            AckTimeout = TimeSpan.FromSeconds(10)
            Retries = 3
            Port = 4545
            CellId = 0
            ChannelId = 0
            OPCommandsEnabled = True
            TransmitRejects = True
            ProtocolType = ProtocolType.Standard
        End Sub

        ''' <summary>
        ''' Writes through the target's setters in the same order as Reset, so the target raises its
        ''' own notifications and runs its own validation. Port, CellId and ChannelId from this
        ''' instance always satisfy the target's rules, so those assignments neither throw nor get
        ''' refused. Out-of-range timeouts or retries are copied and flagged on the target too.
        ''' </summary>
        Public Sub CopyTo(other As AcopSettings)
            If other Is Nothing Then Throw New ArgumentNullException("other")

            other.KeepAlive = _keepAlive
            other.AckTimeout = _ackTimeout
            other.Retries = _retries
            other.Port = _port
            other.CellId = _cellId
            other.ChannelId = _channelId
            other.OPCommandsEnabled = _opEnabled
            other.TransmitRejects = _transmitRejects
            other.ProtocolType = _protocolType
        End Sub

#End Region

    End Class
End Namespace
