Imports System.Net

Namespace Model
''' <summary>
''' Device settings of one controller. Reset sets every default through the setters, so each default
''' must pass their range checks. CopyTo also uses the setters, so the target raises a notification
''' for each value that differs.
''' </summary>
Public NotInheritable Class QualifierSettings
    Inherits ModelBase
    Implements ICopyable(Of QualifierSettings)

    ''' <summary>
    ''' Construction runs Reset, so a new instance already holds every default. Fields whose initial
    ''' value differs from their default (Password, Volume, the timeouts, the addresses and others)
    ''' go through a real change and raise a notification. Name, XbeeChannel and AllowDefaultOffsets
    ''' start equal to their defaults and raise nothing.
    ''' </summary>
    Public Sub New()
        Reset()
    End Sub

    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            ' Nothing is allowed and is the Reset default. 26 or more characters throw.
            If value IsNot Nothing AndAlso value.Length > 25 Then Throw New ArgumentException("Name must be 25 characters or less", NameOf(value))
            ' The static String.Equals accepts Nothing on either side. Nothing to Nothing counts
            ' as equal and raises nothing. Nothing to "" counts as a change and raises. The
            ' comparison is case-sensitive, so "abc" to "ABC" also raises.
            If Not String.Equals(value, _name, StringComparison.Ordinal) Then
                _name = value
                OnPropertyChanged(NameOf(Name))
            End If
        End Set
    End Property

    Public Property Password As String
        Get
            Return _password
        End Get
        Set(value As String)
            ' Nothing is allowed; 11 or more characters throw.
            If value IsNot Nothing AndAlso value.Length > 10 Then Throw New ArgumentException("Password must be 10 characters or less", NameOf(value))
            ' Same ordinal, case-sensitive test as Name. Changing "1011" to "1011" raises nothing,
            ' while "1011" to an empty string raises.
            If Not String.Equals(value, _password, StringComparison.Ordinal) Then
                _password = value
                OnPropertyChanged(NameOf(Password))
            End If
        End Set
    End Property

    Public Property XbeeChannel As Byte
        Get
            Return _xbeeChannel
        End Get
        Set(value As Byte)
            ' The change test runs before the range check, which is only sound because the field
            ' can only ever hold 1 to 15. It starts at 1 and is written nowhere but here after the
            ' check. An equal value is therefore always already valid.
            If value <> _xbeeChannel Then

                ' Checked only when the value changes. 0 or 16 throws and leaves the channel
                ' unchanged.
                If value < 1US OrElse value > 15US Then
                    Throw New ArgumentOutOfRangeException(NameOf(value), "XBEE channel must be 1 to 15.")

                End If

                ' The field is stored before the notification, so a handler that reads XbeeChannel
                ' sees the new channel. Every setter in this class keeps that order.
                _xbeeChannel = value
                OnPropertyChanged(NameOf(XbeeChannel))
            End If
        End Set
    End Property

    Public Property BeepOnCycle As Boolean
        Get
            Return _beepOnCycle
        End Get
        Set(value As Boolean)
            ' Like every Boolean setter here, only a real flip raises a notification. Assigning
            ' True when the field is already True does nothing.
            If value <> _beepOnCycle Then
                _beepOnCycle = value
                OnPropertyChanged(NameOf(BeepOnCycle))
            End If
        End Set
    End Property

    Public Property BeepOnBatch As Boolean
        Get
            Return _beepOnBatch
        End Get
        Set(value As Boolean)
            If value <> _beepOnBatch Then
                _beepOnBatch = value
                OnPropertyChanged(NameOf(BeepOnBatch))
            End If
        End Set
    End Property

    Public Property BeepOnReject As Boolean
        Get
            Return _beepOnReject
        End Get
        Set(value As Boolean)
            If value <> _beepOnReject Then
                _beepOnReject = value
                OnPropertyChanged(NameOf(BeepOnReject))
            End If
        End Set
    End Property

    Public Property Volume As Byte
        Get
            Return _volume
        End Get
        Set(value As Byte)
            ' Byte is unsigned, so only the upper bound needs a check. The change-first test is
            ' safe because the field holds 0 to 10 at all times: 0 before Reset, then only checked
            ' values.
            If value <> _volume Then
                ' 0 to 10. 11 throws and keeps the old volume.
                If value > 10 Then Throw New ArgumentOutOfRangeException(NameOf(value), "Volume must be 0 to 10.")

                _volume = value
                OnPropertyChanged(NameOf(Volume))
            End If
        End Set
    End Property

    Public Property BatchTimeout As TimeSpan
        Get
            Return _batchTimeout
        End Get
        Set(value As TimeSpan)
            ' TotalMilliseconds is a Double, so fractions count. 65,535.4 ms throws because it
            ' exceeds 65,535. A negative duration has negative milliseconds and passes the check.
            ' The comparison against the stored value is by ticks.
            If value <> _batchTimeout Then
                ' The limit is 65,535 ms, the largest UInt16. 65.535 s is accepted and 65.536 s
                ' throws. Checked only when the value changes.
                If value.TotalMilliseconds > CULng(UInt16.MaxValue) Then Throw New ArgumentOutOfRangeException(NameOf(value), "Batch timeout must be 65.535 seconds or less.")

                ' Stored only after the limit check, so a rejected timeout leaves the previous
                ' value and raises nothing.
                _batchTimeout = value
                OnPropertyChanged(NameOf(BatchTimeout))
            End If
        End Set
    End Property

    Public Property CycleTimeout As TimeSpan
        Get
            Return _cycleTimeout
        End Get
        Set(value As TimeSpan)
            ' The change test guards the check here too, so re-assigning the current cycle timeout
            ' never throws.
            If value <> _cycleTimeout Then
                ' Same 65,535 ms limit as BatchTimeout.
                If value.TotalMilliseconds > CULng(UInt16.MaxValue) Then Throw New ArgumentOutOfRangeException(NameOf(value), "Cycle timeout must be 65.535 seconds or less.")

                _cycleTimeout = value
                OnPropertyChanged(NameOf(CycleTimeout))
            End If
        End Set
    End Property

    Public Property RejectTimeout As TimeSpan
        Get
            Return _rejectTimeout
        End Get
        Set(value As TimeSpan)
            ' Same limit and order as BatchTimeout. A value of exactly 65,535 ms is accepted.
            If value <> _rejectTimeout Then
                ' Same 65,535 ms limit as BatchTimeout.
                If value.TotalMilliseconds > CULng(UInt16.MaxValue) Then Throw New ArgumentOutOfRangeException(NameOf(value), "Reject timeout must be 65.535 seconds or less.")

                _rejectTimeout = value
                OnPropertyChanged(NameOf(RejectTimeout))
            End If
        End Set
    End Property

    Public Property IpAddress As IPAddress
        Get
            Return _ipAddress
        End Get
        Set(value As IPAddress)
            ' Nothing is always assigned and raises a change, even when the value is already
            ' Nothing. Otherwise IPAddress.Equals compares by address, so a new instance with the
            ' same address raises nothing.
            If value Is Nothing OrElse Not value.Equals(_ipAddress) Then
                ' The caller's IPAddress object is stored as given. The getter hands back that
                ' same object.
                _ipAddress = value
                OnPropertyChanged(NameOf(IpAddress))
            End If
        End Set
    End Property

    Public Property SubnetMask As IPAddress
        Get
            Return _subnetMask
        End Get
        Set(value As IPAddress)
            ' Same rule as IpAddress: Nothing always raises, an equal address never does.
            If value Is Nothing OrElse Not value.Equals(_subnetMask) Then
                _subnetMask = value
                OnPropertyChanged(NameOf(SubnetMask))
            End If
        End Set
    End Property

    Public Property Gateway As IPAddress
        Get
            Return _gateway
        End Get
        Set(value As IPAddress)
            ' Same rule as IpAddress: Nothing always raises, an equal address never does.
            If value Is Nothing OrElse Not value.Equals(_gateway) Then
                _gateway = value
                OnPropertyChanged(NameOf(Gateway))
            End If
        End Set
    End Property

    Public Property UseDhcp As Boolean
        Get
            Return _useDhcp
        End Get
        Set(value As Boolean)
            If value <> _useDhcp Then
                _useDhcp = value
                OnPropertyChanged(NameOf(UseDhcp))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Any Integer is accepted, including 0 (the Reset default) and negative numbers. This property
    ''' has no range check.
    ''' </summary>
    Public Property BarCodeBaudRate As Integer
        Get
            Return _barCodeBaudRate
        End Get
        Set(value As Integer)
            ' Integer comparison. Only a different rate raises a notification.
            If value <> _barCodeBaudRate Then
                _barCodeBaudRate = value
                OnPropertyChanged(NameOf(BarCodeBaudRate))
            End If
        End Set
    End Property

    Public Property RequireVinToStart As Boolean
        Get
            Return _requireVinToStart
        End Get
        Set(value As Boolean)
            If value <> _requireVinToStart Then
                _requireVinToStart = value
                OnPropertyChanged(NameOf(RequireVinToStart))
            End If
        End Set
    End Property

    Public Property ClearVinOnComplete As Boolean
        Get
            Return _clearVinOnComplete
        End Get
        Set(value As Boolean)
            If value <> _clearVinOnComplete Then
                _clearVinOnComplete = value
                OnPropertyChanged(NameOf(ClearVinOnComplete))
            End If
        End Set
    End Property

    Public Property BypassVerificationInputs As Boolean
        Get
            Return _bypassVerificationInputs
        End Get
        Set(value As Boolean)
            If value <> _bypassVerificationInputs Then
                _bypassVerificationInputs = value
                OnPropertyChanged(NameOf(BypassVerificationInputs))
            End If
        End Set
    End Property

    Public Property LockOperationInProgress As Boolean
        Get
            Return _lockOperationInProgress
        End Get
        Set(value As Boolean)
            If value <> _lockOperationInProgress Then
                _lockOperationInProgress = value
                OnPropertyChanged(NameOf(LockOperationInProgress))
            End If
        End Set
    End Property

    Public Property RadioTransmitCount As Byte
        Get
            Return _radioTransmitCount
        End Get
        Set(value As Byte)
            ' The whole Byte range 0 to 255 is accepted. No limit is applied, unlike XbeeChannel
            ' and Volume.
            If value <> _radioTransmitCount Then
                _radioTransmitCount = value
                OnPropertyChanged(NameOf(RadioTransmitCount))
            End If
        End Set
    End Property

    Public Property RadioBufferSize As Byte
        Get
            Return _radioBufferSize
        End Get
        Set(value As Byte)
            If value <> _radioBufferSize Then
                _radioBufferSize = value
                OnPropertyChanged(NameOf(RadioBufferSize))
            End If
        End Set
    End Property

    Public Property Noks As NokHandling
        Get
            Return _noks
        End Get
        Set(value As NokHandling)
            ' Enum values are compared by their underlying number. The setter does not check that
            ' the value is a defined member, so any cast number is stored.
            If value <> _noks Then
                _noks = value
                OnPropertyChanged(NameOf(Noks))
            End If
        End Set
    End Property

    Public Property TimeOffset As TimeSpan
        Get
            Return _timeOffset
        End Get
        Set(value As TimeSpan)
            ' No limit applies, so negative and very large offsets are both stored. Only a
            ' tick-level difference raises a notification.
            If value <> _timeOffset Then
                _timeOffset = value
                OnPropertyChanged(NameOf(TimeOffset))
            End If
        End Set
    End Property

    Public Property BatchResetButton As ButtonVisibility
        Get
            Return _batchResetButton
        End Get
        Set(value As ButtonVisibility)
            If value <> _batchResetButton Then
                _batchResetButton = value
                OnPropertyChanged(NameOf(BatchResetButton))
            End If
        End Set
    End Property

    Public Property SerialPrintFormat As SerialPrintFormat
        Get
            Return _serialPrintFormat
        End Get
        Set(value As SerialPrintFormat)
            If value <> _serialPrintFormat Then
                _serialPrintFormat = value
                OnPropertyChanged(NameOf(SerialPrintFormat))
            End If
        End Set
    End Property

    Public Property StartupType As Byte
        Get
            Return _startupType
        End Get
        Set(value As Byte)
            If value <> _startupType Then
                _startupType = value
                OnPropertyChanged(NameOf(StartupType))
            End If
        End Set
    End Property

    Public Property StartupNumber As Byte
        Get
            Return _startupNumber
        End Get
        Set(value As Byte)
            If value <> _startupNumber Then
                _startupNumber = value
                OnPropertyChanged(NameOf(StartupNumber))
            End If
        End Set
    End Property

    Public Property SecondScanTimeout As TimeSpan
        Get
            Return _secondScanTimeout
        End Get
        Set(value As TimeSpan)
            ' Unlike the three 65,535 ms timeouts, this one has no upper limit, so any TimeSpan is
            ' stored.
            If value <> _secondScanTimeout Then
                _secondScanTimeout = value
                OnPropertyChanged(NameOf(SecondScanTimeout))
            End If
        End Set
    End Property

    Public Property VinNoMatchBehavior As VinNoMatchBehavior
        Get
            Return _vinNoMatch
        End Get
        Set(value As VinNoMatchBehavior)
            If value <> _vinNoMatch Then
                _vinNoMatch = value
                OnPropertyChanged(NameOf(VinNoMatchBehavior))
            End If
        End Set
    End Property

    Public Property VinSelectionMode As VinSelectionMode
        Get
            Return _vinSelectionMode
        End Get
        Set(value As VinSelectionMode)
            If value <> _vinSelectionMode Then
                _vinSelectionMode = value
                OnPropertyChanged(NameOf(VinSelectionMode))
            End If
        End Set
    End Property

    Public Property VinLength As ScanLength
        Get
            Return _vinLength
        End Get
        Set(value As ScanLength)
            ' The <> test uses the comparison defined by ScanLength itself. Whether two lengths
            ' count as equal, and so whether a notification is raised, depends on that type.
            If value <> _vinLength Then
                _vinLength = value
                OnPropertyChanged(NameOf(VinLength))
            End If
        End Set
    End Property

    Public Property SelectorLength As ScanLength
        Get
            Return _selectorLength
        End Get
        Set(value As ScanLength)
            If value <> _selectorLength Then
                _selectorLength = value
                OnPropertyChanged(NameOf(SelectorLength))
            End If
        End Set
    End Property

    Public Property SmartBatteryTimeout As TimeSpan
        Get
            Return _smartBatteryTimeout
        End Get
        Set(value As TimeSpan)
            ' Unlike the other timeouts, the limit is checked before the change test, so it
            ' applies to every assignment. 720 minutes (12 hours) passes; 720 minutes and 1 second
            ' throws.
            If value.TotalMinutes > 720 Then Throw New ArgumentOutOfRangeException(NameOf(value), "Smart battery timeout must be 720 minutes or less.")
            If value <> _smartBatteryTimeout Then
                _smartBatteryTimeout = value
                OnPropertyChanged(NameOf(SmartBatteryTimeout))
            End If
        End Set
    End Property

    Public Property SerialPortUsage As SerialPortUsage
        Get
            Return _serialPortUsage
        End Get
        Set(value As SerialPortUsage)
            ' Compared by underlying number, with no check for a defined member, the same as the
            ' other enum setters.
            If value <> _serialPortUsage Then
                _serialPortUsage = value
                OnPropertyChanged(NameOf(SerialPortUsage))
            End If
        End Set
    End Property

    Public Property SerialPrintFields As PrintFields
        Get
            Return _serialPrintFields
        End Get
        Set(value As PrintFields)
            ' The whole flag set is compared as one value. Turning any single bit on or off counts
            ' as one change and raises a single SerialPrintFields notification.
            If value <> _serialPrintFields Then
                _serialPrintFields = value
                OnPropertyChanged(NameOf(SerialPrintFields))
            End If
        End Set
    End Property

    Public Property AllowDefaultOffsets As Boolean
        Get
            Return _allowDefaultOffsets
        End Get
        Set(value As Boolean)
            ' The field initializer is True, matching the Reset default, so construction raises
            ' nothing for this property.
            If value <> _allowDefaultOffsets Then
                _allowDefaultOffsets = value
                OnPropertyChanged(NameOf(AllowDefaultOffsets))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reset can also be called on a live instance. Each property returns to its default, and only
    ''' those whose current value differs raise a notification. Every default lies inside its
    ''' setter's limits, so no assignment here throws and the reset never stops partway.
    ''' </summary>
    Public Sub Reset()
        ' When called from the constructor, the fields still hold their initial values. Setters
        ' whose default already matches, such as Name, XbeeChannel and AllowDefaultOffsets,
        ' therefore raise nothing.
        Name = Nothing
        ' Four characters, under the 10-character limit, and different from the initial Nothing.
        ' The first Reset therefore raises a Password notification.
        Password = "1011"
        XbeeChannel = 1US
        BeepOnBatch = True
        BeepOnCycle = True
        BeepOnReject = True
        ' 3 is within 0 to 10. The field starts at 0, so construction raises a Volume
        ' notification.
        Volume = 3US
        ' 2 s is 2,000 ms, well inside the 65,535 ms limit.
        BatchTimeout = TimeSpan.FromSeconds(2)
        CycleTimeout = TimeSpan.FromSeconds(2)
        RejectTimeout = TimeSpan.FromSeconds(2)
        ' Each Reset builds new IPAddress objects. Because the setters compare by address, a
        ' second Reset on an unchanged instance raises nothing for IpAddress, SubnetMask or
        ' Gateway.
        IpAddress = New IPAddress(New Byte() {192, 168, 1, 68})
        SubnetMask = New IPAddress(New Byte() {255, 255, 255, 0})
        Gateway = New IPAddress(New Byte() {192, 168, 1, 113})
        ' Nothing for an Integer is 0.
        BarCodeBaudRate = Nothing
        UseDhcp = False
        RequireVinToStart = False
        ClearVinOnComplete = False
        BypassVerificationInputs = False
        LockOperationInProgress = False
        RadioTransmitCount = 5US
        RadioBufferSize = 10US
        Noks = NokHandling.Report
        TimeOffset = TimeSpan.Zero
        BatchResetButton = ButtonVisibility.Show
        ' The full namespace is needed here. Inside this class the bare name SerialPrintFormat
        ' refers to the property, not the enum type. The same applies to the VinNoMatchBehavior,
        ' VinSelectionMode and SerialPortUsage lines.
        SerialPrintFormat = Configurator.Model.SerialPrintFormat.None
        ' 254 fits in a Byte; StartupType has no range check of its own.
        StartupType = 254US
        StartupNumber = 0US
        SecondScanTimeout = TimeSpan.FromSeconds(5)
        ' The brackets around Continue are needed because Continue is a Visual Basic keyword.
        VinNoMatchBehavior = Configurator.Model.VinNoMatchBehavior.[Continue]
        VinSelectionMode = Configurator.Model.VinSelectionMode.SingleScan
        VinLength = ScanLength.MakeVariable()
        SelectorLength = ScanLength.MakeVariable()
        ' 90 minutes, inside the 720-minute limit.
        SmartBatteryTimeout = TimeSpan.FromMinutes(90)
        SerialPortUsage = Configurator.Model.SerialPortUsage.Barcode
        ' The flag set is given as one number cast to PrintFields. Changing the default means
        ' supplying the whole combined value, not one flag.
        SerialPrintFields = CType(34299929UL, PrintFields)
        ' Assigned last. This is a no-op on a new instance because the field initializer already
        ' holds True.
        AllowDefaultOffsets = True
    End Sub

    ''' <summary>
    ''' Copies through the setters, so the same range checks apply to other. IPAddress instances are
    ''' shared, not duplicated.
    ''' </summary>
    Public Sub CopyTo(other As QualifierSettings) Implements ICopyable(Of QualifierSettings).CopyTo
        ' The null check comes before any assignment, so a Nothing argument leaves nothing partly
        ' copied. The source fields only hold values their own setters accepted. Because the
        ' target applies the same checks, the assignments below do not throw.
        If other Is Nothing Then Throw New ArgumentNullException(NameOf(other))
        ' Notifications on the target fire in the order of these lines, one per property whose
        ' value differs. A target that already matches raises none, apart from the address case
        ' below.
        other.Name = _name
        other.Password = _password
        other.XbeeChannel = _xbeeChannel
        other.BeepOnBatch = _beepOnBatch
        other.BeepOnCycle = _beepOnCycle
        other.BeepOnReject = _beepOnReject
        other.BatchTimeout = _batchTimeout
        other.CycleTimeout = _cycleTimeout
        other.RejectTimeout = _rejectTimeout
        other.Volume = _volume
        ' If this instance's address is Nothing, the target raises an IpAddress notification even
        ' when its own address is already Nothing. This happens because a Nothing value always
        ' passes the setter's test. SubnetMask and Gateway behave the same way.
        other.IpAddress = _ipAddress
        other.SubnetMask = _subnetMask
        other.Gateway = _gateway
        other.BarCodeBaudRate = _barCodeBaudRate
        other.UseDhcp = _useDhcp
        other.RequireVinToStart = _requireVinToStart
        other.ClearVinOnComplete = _clearVinOnComplete
        other.BypassVerificationInputs = _bypassVerificationInputs
        other.LockOperationInProgress = _lockOperationInProgress
        other.RadioTransmitCount = _radioTransmitCount
        other.RadioBufferSize = _radioBufferSize
        other.Noks = _noks
        other.TimeOffset = _timeOffset
        other.BatchResetButton = _batchResetButton
        other.SerialPrintFormat = _serialPrintFormat
        other.StartupType = _startupType
        other.StartupNumber = _startupNumber
        other.SecondScanTimeout = _secondScanTimeout
        other.VinNoMatchBehavior = _vinNoMatch
        other.VinSelectionMode = _vinSelectionMode
        other.VinLength = _vinLength
        other.SelectorLength = _selectorLength
        other.SmartBatteryTimeout = _smartBatteryTimeout
        other.SerialPortUsage = _serialPortUsage
        other.SerialPrintFields = _serialPrintFields
        other.AllowDefaultOffsets = _allowDefaultOffsets
    End Sub

    ''' <summary>
    ''' Starts as Nothing, the same as the Reset default, so construction raises no Name
    ''' notification.
    ''' </summary>
    Private _name As String
    Private _password As String
    ''' <summary>
    ''' Reset also sets 1, so a new instance raises no XbeeChannel change during construction.
    ''' </summary>
    Private _xbeeChannel As Byte = 1
    Private _beepOnCycle As Boolean
    Private _beepOnBatch As Boolean
    Private _beepOnReject As Boolean
    ''' <summary>
    ''' Starts at 0. That is inside the 0 to 10 range, which keeps the Volume setter's change-first
    ''' test sound before Reset runs.
    ''' </summary>
    Private _volume As Byte
    ''' <summary>
    ''' The three 65,535 ms timeouts start at zero. Reset moves them to 2 s, so each raises one
    ''' notification during construction.
    ''' </summary>
    Private _batchTimeout As TimeSpan
    Private _cycleTimeout As TimeSpan
    Private _rejectTimeout As TimeSpan
    ''' <summary>
    ''' Starts as Nothing. Reset's first assignment therefore goes through the not-equal branch and
    ''' raises a notification.
    ''' </summary>
    Private _ipAddress As IPAddress
    Private _subnetMask As IPAddress
    Private _gateway As IPAddress
    Private _useDhcp As Boolean
    Private _barCodeBaudRate As Integer
    Private _requireVinToStart As Boolean
    Private _clearVinOnComplete As Boolean
    Private _bypassVerificationInputs As Boolean
    Private _lockOperationInProgress As Boolean
    Private _radioTransmitCount As Byte
    Private _radioBufferSize As Byte
    Private _noks As NokHandling
    Private _timeOffset As TimeSpan
    Private _batchResetButton As ButtonVisibility
    Private _serialPrintFormat As SerialPrintFormat
    Private _startupType As Byte
    Private _startupNumber As Byte
    Private _secondScanTimeout As TimeSpan
    Private _vinNoMatch As VinNoMatchBehavior
    Private _vinSelectionMode As VinSelectionMode
    ''' <summary>
    ''' Holds whatever object or value ScanLength.MakeVariable returns. Equality for change tests
    ''' comes from the ScanLength type.
    ''' </summary>
    Private _vinLength As ScanLength
    Private _selectorLength As ScanLength
    ''' <summary>
    ''' Starts at zero. The first Reset sets 90 minutes, which raises a SmartBatteryTimeout
    ''' notification.
    ''' </summary>
    Private _smartBatteryTimeout As TimeSpan
    Private _serialPortUsage As SerialPortUsage
    ''' <summary>
    ''' Starts with no flags set. Reset assigns the combined default, so construction raises a
    ''' notification here.
    ''' </summary>
    Private _serialPrintFields As PrintFields
    Private _allowDefaultOffsets As Boolean = True

End Class
End Namespace
