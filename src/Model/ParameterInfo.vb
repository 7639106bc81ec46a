' Holds the editable settings of one tool parameter as one of six nested variants (None, Battery,
' SmartBattery, Input, TorqueBattery, HST), each tied to the Parameter passed to its constructor.
' Callers branch on the variant through either Match overload, which hands the instance to the
' delegate for its runtime type. Most property setters return early on an unchanged value, store
' the new one, run that property's range check if it has one, and then raise PropertyChanged. The
' checks write into one shared error dictionary that the IDataErrorInfo members read.
' TorqueBattery adds per-model torque ranges, unit conversion, cross-checks between related torque
' and calibration fields, and bit-packed flag bytes, while Clone returns a copy of the same
' variant bound to the same owner.
Imports System.ComponentModel

Namespace Model
''' <summary>
''' MustInherit together with the Private constructor means any usable instance is one of the
''' classes nested inside this one. INotifyPropertyChanged and IDataErrorInfo are implemented once
''' here and shared by every variant.
''' </summary>
Public MustInherit Class ParameterInfo
    Implements INotifyPropertyChanged, IDataErrorInfo

    ''' <summary>
    ''' The owner is passed unchanged to every copy made by Clone. ValidateNoLoadSpeed and
    ''' ValidateTorqueByModel dereference it and read Tool through ?., which passes Nothing as the
    ''' model when Tool is Nothing. The TorqueBattery SocketLength setter reads _owner.Tool.Model
    ''' directly.
    ''' </summary>
    Private ReadOnly _owner As Parameter

    ''' <summary>
    ''' Being Private, this constructor can only be called by types nested inside ParameterInfo, so
    ''' only they can derive from it. The error dictionary is created here, before any derived
    ''' setter can reach UpdateValidation. Its Ordinal comparer makes property-name keys
    ''' case-sensitive, so a name passed to UpdateValidation must match exactly the name the error
    ''' indexer is later asked for.
    ''' </summary>
    Private Sub New(ByVal owner As Parameter)
        MyBase.New()
        _validationErrors = New Dictionary(Of String, String)(StringComparer.Ordinal)
        _owner = owner
    End Sub

    ''' <summary>
    ''' Each override returns a new instance of its own variant with the same owner. Which fields
    ''' are copied, and whether the setters run during the copy, differs per variant.
    ''' </summary>
    Public MustOverride Function Clone() As ParameterInfo

    ''' <summary>
    ''' Runs exactly one of the six actions, chosen by the runtime variant, and passes the instance
    ''' typed as that variant; None gets no argument because it carries no settings. All six
    ''' delegates are checked for Nothing before dispatch, so a caller must supply a handler for
    ''' every variant even when it expects only one.
    ''' </summary>
    Public Sub Match(
                        ByVal battery As Action(Of Battery),
                        ByVal smart As Action(Of SmartBattery),
                        ByVal none As Action,
                        ByVal input As Action(Of Input),
                        ByVal torque As Action(Of TorqueBattery),
                        ByVal hst As Action(Of HST)
                    )
        If battery Is Nothing Then Throw New ArgumentNullException(NameOf(battery))
        If smart Is Nothing Then Throw New ArgumentNullException(NameOf(smart))
        If none Is Nothing Then Throw New ArgumentNullException(NameOf(none))
        If input Is Nothing Then Throw New ArgumentNullException(NameOf(input))
        If torque Is Nothing Then Throw New ArgumentNullException(NameOf(torque))
        If hst Is Nothing Then Throw New ArgumentNullException(NameOf(hst))

        ' The order of these TypeOf tests does not affect the outcome, because the variants are
        ' NotInheritable and unrelated to each other. Each branch returns right after its action,
        ' so at most one handler runs.
        If TypeOf Me Is Battery Then
            battery(DirectCast(Me, Battery))
            Return
        End If

        If TypeOf Me Is SmartBattery Then
            smart(DirectCast(Me, SmartBattery))
            Return
        End If

        If TypeOf Me Is None Then
            none()
            Return
        End If

        If TypeOf Me Is Input Then
            input(DirectCast(Me, Input))
            Return
        End If

        If TypeOf Me Is TorqueBattery Then
            torque(DirectCast(Me, TorqueBattery))
            Return
        End If

        If TypeOf Me Is HST Then
            hst(DirectCast(Me, HST))
            Return
        End If

        ' Reached only for a nested subclass other than these six. Adding a variant therefore
        ' needs a branch here and in the function form of Match.
        Throw New InvalidOperationException("No match found for ParameterInfo type.")
    End Sub

    ''' <summary>
    ''' Value-returning form with the same null checks and dispatch order. T is taken from the
    ''' delegates: for example, Match(Of String) with each delegate returning a label gives the
    ''' label of the current variant.
    ''' </summary>
    Public Function Match(Of T)(
                                   ByVal battery As Func(Of Battery, T),
                                   ByVal smart As Func(Of SmartBattery, T),
                                   ByVal none As Func(Of T),
                                   ByVal input As Func(Of Input, T),
                                   ByVal torque As Func(Of TorqueBattery, T),
                                   ByVal hst As Func(Of HST, T)
                               ) As T
        If battery Is Nothing Then Throw New ArgumentNullException(NameOf(battery))
        If smart Is Nothing Then Throw New ArgumentNullException(NameOf(smart))
        If none Is Nothing Then Throw New ArgumentNullException(NameOf(none))
        If input Is Nothing Then Throw New ArgumentNullException(NameOf(input))
        If torque Is Nothing Then Throw New ArgumentNullException(NameOf(torque))
        If hst Is Nothing Then Throw New ArgumentNullException(NameOf(hst))

        If TypeOf Me Is Battery Then
            Return battery(DirectCast(Me, Battery))
        End If

        If TypeOf Me Is SmartBattery Then
            Return smart(DirectCast(Me, SmartBattery))
        End If

        If TypeOf Me Is None Then
            Return none()
        End If

        If TypeOf Me Is Input Then
            Return input(DirectCast(Me, Input))
        End If

        If TypeOf Me Is TorqueBattery Then
            Return torque(DirectCast(Me, TorqueBattery))
        End If

        If TypeOf Me Is HST Then
            Return hst(DirectCast(Me, HST))
        End If

        Throw New InvalidOperationException("No match found for ParameterInfo type.")
    End Function

    ''' <summary>
    ''' Variant without settings. Its Clone only carries the owner across, and it never records
    ''' validation errors.
    ''' </summary>
    Public NotInheritable Class None : Inherits ParameterInfo

        Public Sub New(ByVal owner As Parameter)
            MyBase.New(owner)
        End Sub

        Public Overrides Function Clone() As ParameterInfo
            Return New None(_owner)
        End Function

    End Class

    ''' <summary>
    ''' Battery variant holding two pause durations, each limited to 0 through 9999 seconds by its
    ''' own check.
    ''' </summary>
    Public NotInheritable Class Battery : Inherits ParameterInfo

        Public Sub New(ByVal owner As Parameter)
            MyBase.New(owner)
        End Sub

        Private _timeBetweenCycles As TimeSpan

        Public Property TimeBetweenCycles As TimeSpan
            Get
                Return _timeBetweenCycles
            End Get
            Set(ByVal value As TimeSpan)
                ' An equal value returns before validation and notification. Reassigning the same
                ' TimeSpan therefore raises no event and leaves this property's error entry as it
                ' was.
                If value = _timeBetweenCycles Then Return
                _timeBetweenCycles = value
                ' Validation runs before PropertyChanged, so a listener that reads the error
                ' indexer inside its handler already sees the result for the new value.
                ValidateTimeBetweenCycles()
                OnPropertyChanged(NameOf(TimeBetweenCycles))
            End Set
        End Property

        Private Sub ValidateTimeBetweenCycles()
            Dim validationError As String = String.Empty

            ' TotalSeconds is a Double, so exactly 9999 seconds passes and 9999.5 fails. TimeSpan
            ' allows negative spans, and those fail the lower test. An empty message passed on
            ' removes any earlier error for the property.
            If _timeBetweenCycles.TotalSeconds < 0 OrElse _timeBetweenCycles.TotalSeconds > 9999 Then
                validationError = "Time between cycles must be from 0 to 9999s."
            End If

            UpdateValidation(NameOf(TimeBetweenCycles), validationError)
        End Sub

        Private _timeBetweenBatches As TimeSpan
        Public Property TimeBetweenBatches As TimeSpan
            Get
                Return _timeBetweenBatches
            End Get
            Set(ByVal value As TimeSpan)
                If value = _timeBetweenBatches Then Return
                _timeBetweenBatches = value
                ValidateTimeBetweenBatches()
                OnPropertyChanged(NameOf(TimeBetweenBatches))
            End Set
        End Property

        Private Sub ValidateTimeBetweenBatches()
            Dim validationError As String = String.Empty

            If _timeBetweenBatches.TotalSeconds < 0 OrElse _timeBetweenBatches.TotalSeconds > 9999 Then
                validationError = "Time between batches must be from 0 to 9999s."
            End If

            UpdateValidation(NameOf(TimeBetweenBatches), validationError)
        End Sub

        ''' <summary>
        ''' Copies the backing fields directly. No validation or event runs on the copy, and its
        ''' error dictionary starts empty.
        ''' </summary>
        Public Overrides Function Clone() As ParameterInfo
            Dim result = New Battery(_owner)
            result._timeBetweenCycles = _timeBetweenCycles
            result._timeBetweenBatches = _timeBetweenBatches
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Smart battery variant. Level and TorqueSetting start at 1, and Led and
    ''' RetighteningPrevention have explicit initial values. This matters to Clone, which copies
    ''' through the setters and skips any value equal to these starting ones.
    ''' </summary>
    Public NotInheritable Class SmartBattery : Inherits ParameterInfo

        Public Sub New(ByVal owner As Parameter)
            MyBase.New(owner)
        End Sub

        Private _crossThreadReduction As Byte

        Public Property CrossThreadReduction As Byte
            Get
                Return _crossThreadReduction
            End Get
            Set(ByVal value As Byte)
                ' Settings without a check, such as this one, Buzzer and Speed, accept any value
                ' of their type.
                If value = _crossThreadReduction Then Return
                _crossThreadReduction = value
                OnPropertyChanged(NameOf(CrossThreadReduction))
            End Set
        End Property

        Private _buzzer As BatteryBuzzer
        Public Property Buzzer As BatteryBuzzer
            Get
                Return _buzzer
            End Get
            Set(ByVal value As BatteryBuzzer)
                If value = _buzzer Then Return
                _buzzer = value
                OnPropertyChanged(NameOf(Buzzer))
            End Set
        End Property

        Private _rundownErrorDetection As TimeSpan

        Public Property RundownErrorDetection As TimeSpan
            Get
                Return _rundownErrorDetection
            End Get
            Set(ByVal value As TimeSpan)
                If value = _rundownErrorDetection Then Return
                _rundownErrorDetection = value
                ValidateRundownErrorDetection()
                OnPropertyChanged(NameOf(RundownErrorDetection))
            End Set
        End Property

        Private Sub ValidateRundownErrorDetection()
            Dim validationError As String = String.Empty

            ' Both ends are inclusive: 0 and 3.0 seconds pass, while 3.01 seconds or any negative
            ' span fails.
            If _rundownErrorDetection.TotalSeconds < 0 OrElse _rundownErrorDetection.TotalSeconds > 3 Then
                validationError = "Rundown error detection must be 0.0 to 3.0s."
            End If

            UpdateValidation(NameOf(RundownErrorDetection), validationError)
        End Sub

        Private _speed As Byte
        Public Property Speed As Byte
            Get
                Return _speed
            End Get
            Set(ByVal value As Byte)
                If value = _speed Then Return
                _speed = value
                OnPropertyChanged(NameOf(Speed))
            End Set
        End Property

        ''' <summary>
        ''' Starts at 1 rather than the Byte default of 0, so a new instance already lies inside the
        ''' 1 to 7 range that ValidateLevel enforces.
        ''' </summary>
        Private _level As Byte = 1
        Public Property Level As Byte
            Get
                Return _level
            End Get
            Set(ByVal value As Byte)
                If value = _level Then Return
                _level = value
                ValidateLevel()
                OnPropertyChanged(NameOf(Level))
            End Set
        End Property

        Private Sub ValidateLevel()
            Dim validationError As String = String.Empty

            ' Byte has no negative values, so the lower test catches only 0, and 8 through 255
            ' fail the upper test.
            If _level < 1 OrElse _level > 7 Then
                validationError = "Flush detection mode must be 1 to 7."
            End If

            UpdateValidation(NameOf(Level), validationError)
        End Sub

        Private _torqueSetting As Byte = 1
        Public Property TorqueSetting As Byte
            Get
                Return _torqueSetting
            End Get
            Set(ByVal value As Byte)
                If value = _torqueSetting Then Return
                _torqueSetting = value
                ValidateTorqueSetting()
                OnPropertyChanged(NameOf(TorqueSetting))
            End Set
        End Property

        Private Sub ValidateTorqueSetting()
            Dim validationError As String = String.Empty

            ' Only an upper limit is tested. Any Byte from 0 to 40 passes, including 0, although
            ' the field starts at 1.
            If _torqueSetting > 40 Then
                validationError = "Torque setting cannot be greater than 40."
            End If

            UpdateValidation(NameOf(TorqueSetting), validationError)
        End Sub


        Private _led As LedSetting = LedSetting.Remote
        Public Property Led As LedSetting
            Get
                Return _led
            End Get
            Set(ByVal value As LedSetting)
                If value = _led Then Return
                _led = value
                OnPropertyChanged(NameOf(Led))
            End Set
        End Property

        Private _minRundownTime As TimeSpan

        Public Property MinRundownTime As TimeSpan
            Get
                Return _minRundownTime
            End Get
            Set(ByVal value As TimeSpan)
                If value = _minRundownTime Then Return
                _minRundownTime = value
                ValidateMinRundownTime()
                OnPropertyChanged(NameOf(MinRundownTime))
            End Set
        End Property

        Private Sub ValidateMinRundownTime()
            Dim validationError As String = String.Empty

            If _minRundownTime.TotalSeconds < 0 OrElse _minRundownTime.TotalSeconds > 3 Then
                validationError = "Flush detection delay must be 0.0 to 3.0s."
            End If

            UpdateValidation(NameOf(MinRundownTime), validationError)
        End Sub

        Private _retighteningPrevention As RetighteningPrevention = RetighteningPrevention.U
        Public Property RetighteningPrevention As RetighteningPrevention
            Get
                Return _retighteningPrevention
            End Get
            Set(ByVal value As RetighteningPrevention)
                If value = _retighteningPrevention Then Return
                _retighteningPrevention = value
                OnPropertyChanged(NameOf(RetighteningPrevention))
            End Set
        End Property

        Private _socketExtensionMode As SocketExtension
        Public Property SocketExtensionMode As SocketExtension
            Get
                Return _socketExtensionMode
            End Get
            Set(ByVal value As SocketExtension)
                If value = _socketExtensionMode Then Return
                _socketExtensionMode = value
                OnPropertyChanged(NameOf(SocketExtensionMode))
            End Set
        End Property

        ''' <summary>
        ''' Unlike the other overrides, this copy goes through the public setters. Each value that
        ''' differs from the new instance's starting value is validated and announced on the copy,
        ''' while a value equal to it, such as a Level of 1, returns early. The copy's error
        ''' dictionary therefore holds entries only for copied values that fail their checks.
        ''' </summary>
        Public Overrides Function Clone() As ParameterInfo
            Dim result = New SmartBattery(_owner)
            result.CrossThreadReduction = _crossThreadReduction
            result.Buzzer = _buzzer
            result.RundownErrorDetection = _rundownErrorDetection
            result.Speed = _speed
            result.Level = _level
            result.TorqueSetting = _torqueSetting
            result.Led = _led
            result.MinRundownTime = _minRundownTime
            result.RetighteningPrevention = _retighteningPrevention
            result.SocketExtensionMode = _socketExtensionMode
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Input variant with two durations and no range checks. Clone copies them field by field,
    ''' without events.
    ''' </summary>
    Public NotInheritable Class Input : Inherits ParameterInfo

        Public Sub New(ByVal owner As Parameter)
            MyBase.New(owner)
        End Sub

        Private _tbc As TimeSpan
        Public Property TBC As TimeSpan
            Get
                Return _tbc
            End Get
            Set(ByVal value As TimeSpan)
                If value = _tbc Then Return
                _tbc = value
                OnPropertyChanged(NameOf(TBC))
            End Set
        End Property

        Private _tbb As TimeSpan
        Public Property TBB As TimeSpan
            Get
                Return _tbb
            End Get
            Set(ByVal value As TimeSpan)
                If value = _tbb Then Return
                _tbb = value
                OnPropertyChanged(NameOf(TBB))
            End Set
        End Property

        Public Overrides Function Clone() As ParameterInfo
            Dim result = New Input(_owner)
            result._tbc = _tbc
            result._tbb = _tbb
            Return result
        End Function

    End Class

    ''' <summary>
    ''' Torque battery variant. Torque values are held in the unit chosen by Unit but checked
    ''' against per-model ranges expressed in Nm. Several setters re-run the checks of related
    ''' properties, so that an error depending on two fields is updated on both sides.
    ''' </summary>
    Public NotInheritable Class TorqueBattery : Inherits ParameterInfo

#Region "Validation Helpers"

        ''' <summary>
        ''' Immutable min/max pair that serves as the per-model payload of PerModelValidator. Both
        ''' ends are treated as inclusive by Validate.
        ''' </summary>
        Private Class Range(Of T)
            Public Sub New(min As T, max As T)
                _min = min
                _max = max
            End Sub

            Public ReadOnly Property Min As T
                Get
                    Return _min
                End Get
            End Property
            Private ReadOnly _min As T

            Public ReadOnly Property Max As T
                Get
                    Return _max
                End Get
            End Property
            Private ReadOnly _max As T
        End Class

        ''' <summary>
        ''' Pairs one Range per model group with a message format. The four ranges go to
        ''' PerModelValue, whose GetValueFor returns the range for a given model string, and {0} and
        ''' {1} in the format receive that range's Min and Max.
        ''' </summary>
        Private NotInheritable Class PerModelValidator(Of T As IComparable(Of T))
            Inherits PerModelValue(Of Range(Of T))

            Public Sub New(mh1_3 As Range(Of T), mh2_4 As Range(Of T), nh1_2 As Range(Of T), other As Range(Of T), errorFormat As String)
                MyBase.New(mh1_3, mh2_4, nh1_2, other)
                _errorFormat = errorFormat
            End Sub

            ''' <summary>
            ''' Returns an empty string when actual lies inside the chosen range, ends included, and
            ''' the formatted message otherwise. For example, when GetValueFor yields the mh1_3
            ''' shutoff range of 10 to 70, an actual of 75 gives "Shutoff torque must be from 10 to
            ''' 70 N.m." and 70 passes.
            ''' </summary>
            Public Function Validate(model As String, actual As T) As String
                Dim range = GetValueFor(model)
                If actual.CompareTo(range.Min) < 0 OrElse actual.CompareTo(range.Max) > 0 Then
                    Return String.Format(_errorFormat, range.Min, range.Max)
                Else
                    Return String.Empty
                End If
            End Function

            Private ReadOnly _errorFormat As String
        End Class

        ''' <summary>
        ''' Lets the validator declarations write MakeRange(min:=..., max:=...) with T inferred from
        ''' the arguments. VB does not infer the type argument of New Range(Of T) from its
        ''' constructor arguments.
        ''' </summary>
        Private Shared Function MakeRange(Of T)(min As T, max As T) As Range(Of T)
            Return New Range(Of T)(min, max)
        End Function

#End Region

        Sub New(ByVal owner As Parameter)
            MyBase.New(owner)
        End Sub

        ' No Load Speed
        Private Shared ReadOnly _noLoadSpeedValidator As PerModelValidator(Of UShort) = New PerModelValidator(Of UShort)(
            mh1_3:=MakeRange(min:=1500US, max:=2300US),
            mh2_4:=MakeRange(min:=1500US, max:=2300US),
            nh1_2:=MakeRange(min:=1300US, max:=1900US),
            other:=MakeRange(min:=0US, max:=9900US),
            errorFormat:="No Load Speed must be from {0} to {1}."
        )

        Private _noLoadSpeed As UShort

        Public Property NoLoadSpeed As UShort
            Get
                Return _noLoadSpeed
            End Get
            Set(ByVal value As UShort)
                If value = _noLoadSpeed Then Return
                _noLoadSpeed = value
                ValidateNoLoadSpeed()
                OnPropertyChanged(NameOf(NoLoadSpeed))
            End Set
        End Property

        Private Sub ValidateNoLoadSpeed()
            ' The model comes from the owner's tool. With no tool, ?. yields Nothing and the
            ' validator receives Nothing as the model. For example, if the mh1_3 range applies,
            ' 1400 gives "No Load Speed must be from 1500 to 2300." while 2300 passes.
            Dim validationError = _noLoadSpeedValidator.Validate(_owner.Tool?.Model, _noLoadSpeed)
            UpdateValidation(NameOf(NoLoadSpeed), validationError)
        End Sub

        ''' <summary>
        ''' This TimeSpan has no check. It is unrelated to SmartBattery's RetighteningPrevention,
        ''' which has the same name but an enum type.
        ''' </summary>
        Private _retighteningPrevention As TimeSpan
        Public Property RetighteningPrevention As TimeSpan
            Get
                Return _retighteningPrevention
            End Get
            Set(ByVal value As TimeSpan)
                If value = _retighteningPrevention Then Return
                _retighteningPrevention = value
                OnPropertyChanged(NameOf(RetighteningPrevention))
            End Set
        End Property

        Private _softStartDuration As TimeSpan

        Public Property SoftStartDuration As TimeSpan
            Get
                Return _softStartDuration
            End Get
            Set(ByVal value As TimeSpan)
                If value = _softStartDuration Then Return
                _softStartDuration = value
                ValidateSoftStartDuration()
                OnPropertyChanged(NameOf(SoftStartDuration))
            End Set
        End Property

        Private Sub ValidateSoftStartDuration()
            Dim validationError As String = String.Empty

            ' Only an upper bound is tested: exactly 1.0 second passes and 1.001 seconds fails.
            If _softStartDuration.TotalSeconds > 1 Then
                validationError = "Soft start duration must be 1.0 seconds or less."
            End If

            UpdateValidation(NameOf(SoftStartDuration), validationError)
        End Sub

        Private _snugTorqueDetectionDelay As TimeSpan

        Public Property SnugTorqueDetectionDelay As TimeSpan
            Get
                Return _snugTorqueDetectionDelay
            End Get
            Set(ByVal value As TimeSpan)
                If value = _snugTorqueDetectionDelay Then Return
                _snugTorqueDetectionDelay = value
                ValidateSnugTorqueDetectionDelay()
                OnPropertyChanged(NameOf(SnugTorqueDetectionDelay))
            End Set
        End Property

        Private Sub ValidateSnugTorqueDetectionDelay()
            Dim validationError As String = String.Empty

            If _snugTorqueDetectionDelay.TotalSeconds > 3 Then
                validationError = "Snug torque detection delay must be 3.0 seconds or less."
            End If

            UpdateValidation(NameOf(SnugTorqueDetectionDelay), validationError)
        End Sub

        Private _rundownErrorDetection As TimeSpan

        Public Property RundownErrorDetection As TimeSpan
            Get
                Return _rundownErrorDetection
            End Get
            Set(ByVal value As TimeSpan)
                If value = _rundownErrorDetection Then Return
                _rundownErrorDetection = value
                ValidateRundownErrorDetection()
                OnPropertyChanged(NameOf(RundownErrorDetection))
            End Set
        End Property

        Private Sub ValidateRundownErrorDetection()
            Dim validationError As String = String.Empty

            If _rundownErrorDetection.TotalSeconds > 3 Then
                validationError = "Rundown error detection delay must be 3.0 seconds or less."
            End If

            UpdateValidation(NameOf(RundownErrorDetection), validationError)
        End Sub

        ''' <summary>
        ''' The SocketLength setter also writes this value. Setting it directly leaves SocketLength
        ''' unchanged.
        ''' </summary>
        Private _motorSpeedImpacting As UShort
        Public Property MotorSpeedImpacting As UShort
            Get
                Return _motorSpeedImpacting
            End Get
            Set(ByVal value As UShort)
                If value = _motorSpeedImpacting Then Return
                _motorSpeedImpacting = value
                OnPropertyChanged(NameOf(MotorSpeedImpacting))
            End Set
        End Property

        ''' <summary>
        ''' Maps a motor speed back to a socket length for each model group, and any speed not
        ''' listed gives SocketLength.Unknown. It is not an exact inverse of
        ''' MotorSpeedFromSocketLength. For mh1_3, Long maps to 11000 there, and 11000 maps back to
        ''' Medium here.
        ''' </summary>
        Public Shared ReadOnly SocketLengthFromMotorSpeed As PerModelValue(Of Func(Of UShort, SocketLength)) = New PerModelValue(Of Func(Of UShort, SocketLength))(
                    mh1_3:=Function(speed As UShort) As SocketLength
                               Select Case speed
                                   Case 11000US
                                       Return SocketLength.Medium
                                   Case 11500US
                                       Return SocketLength.Short
                                   Case Else
                                       Return SocketLength.Unknown
                               End Select
                           End Function,
                    mh2_4:=Function(speed As UShort) As SocketLength
                               Select Case speed
                                   Case 10500US
                                       Return SocketLength.Medium
                                   Case 11000US
                                       Return SocketLength.Short
                                   Case Else
                                       Return SocketLength.Unknown
                               End Select
                           End Function,
                    nh1_2:=Function(speed As UShort) As SocketLength
                               Select Case speed
                                   Case 11500US
                                       Return SocketLength.Medium
                                   Case Else
                                       Return SocketLength.Unknown
                               End Select
                           End Function,
                    other:=Function(speed As UShort) As SocketLength
                               Select Case speed
                                   Case 10500US, 11500US
                                       Return SocketLength.Medium
                                   Case 11000US
                                       Return SocketLength.Short
                                   Case Else
                                       Return SocketLength.Unknown
                               End Select
                           End Function
                )

        ''' <summary>
        ''' Gives the speed that the SocketLength setter stores into MotorSpeedImpacting. Lengths
        ''' other than Short, Medium and Long, such as Unknown, give 0. For nh1_2, all three lengths
        ''' give 11500, which SocketLengthFromMotorSpeed reads back as Medium.
        ''' </summary>
        Public Shared ReadOnly MotorSpeedFromSocketLength As PerModelValue(Of Func(Of SocketLength, UShort)) = New PerModelValue(Of Func(Of SocketLength, UShort))(
            mh1_3:=Function(socket As SocketLength) As UShort
                       Select Case socket
                           Case SocketLength.Short : Return 11500
                           Case SocketLength.Medium : Return 11000
                           Case SocketLength.Long : Return 11000
                           Case Else : Return 0
                       End Select
                   End Function,
            mh2_4:=Function(socket As SocketLength) As UShort
                       Select Case socket
                           Case SocketLength.Short : Return 11000
                           Case SocketLength.Medium : Return 10500
                           Case SocketLength.Long : Return 10500
                           Case Else : Return 0
                       End Select
                   End Function,
            nh1_2:=Function(socket As SocketLength) As UShort
                       Select Case socket
                           Case SocketLength.Short : Return 11500
                           Case SocketLength.Medium : Return 11500
                           Case SocketLength.Long : Return 11500
                           Case Else : Return 0
                       End Select
                   End Function,
            other:=Function(socket As SocketLength) As UShort
                       Select Case socket
                           Case SocketLength.Short : Return 11000
                           Case SocketLength.Medium : Return 11500
                           Case SocketLength.Long : Return 11500
                           Case Else : Return 0
                       End Select
                   End Function
        )

        Private _socketLength As SocketLength
        Public Property SocketLength As SocketLength
            Get
                Return _socketLength
            End Get
            Set(ByVal value As SocketLength)
                If value = _socketLength Then Return
                _socketLength = value
                ' The speed goes through the MotorSpeedImpacting setter. Its change event
                ' therefore fires before this property's, and a speed equal to the current one
                ' raises nothing. Because _owner.Tool is read without ?., this setter needs a Tool
                ' on the owner.
                MotorSpeedImpacting = MotorSpeedFromSocketLength.GetValueFor(_owner.Tool.Model)(value)
                OnPropertyChanged(NameOf(SocketLength))
            End Set
        End Property

        Private _unit As TorqueUnit = TorqueUnit.Nm
        Public Property Unit As TorqueUnit
            Get
                Return _unit
            End Get
            Set(ByVal value As TorqueUnit)
                If value = _unit Then Return

                ' The old unit is kept so that OnUnitChanged can convert from it. _unit is updated
                ' first, so the setters called during the conversion already validate in the new
                ' unit.
                Dim oldUnit = _unit
                _unit = value
                OnUnitChanged(oldUnit, value)
            End Set
        End Property

        ''' <summary>
        ''' Converts shutoff, max and min in that order, through their setters. Partway through, the
        ''' three values are in mixed units, so the shutoff check can briefly compare against an
        ''' unconverted max or min. The TorqueMax and TorqueMin setters re-run the related checks
        ''' afterwards, so the final errors reflect the converted values. A value of 0 converts to 0
        ''' and returns early in its setter. The change event for Unit is raised last.
        ''' </summary>
        Private Sub OnUnitChanged(oldUnit As TorqueUnit, newUnit As TorqueUnit)
            ShutoffTorque = ConvertTorqueUnit(ShutoffTorque, oldUnit, newUnit)
            TorqueMax = ConvertTorqueUnit(TorqueMax, oldUnit, newUnit)
            TorqueMin = ConvertTorqueUnit(TorqueMin, oldUnit, newUnit)
            OnPropertyChanged(NameOf(Unit))
        End Sub

        ''' <summary>
        ''' Converts through Nm in two steps: multiply by the old unit's Nm factor, then by the
        ''' reciprocal of the new unit's factor. For example, 10 FtLb gives 10 * 1.355818 = 13.55818
        ''' Nm. Converting 12 InLb to FtLb gives 1.355818032 Nm and then a result slightly above 1,
        ''' because the two constants are not exact multiples and the reciprocal is rounded to
        ''' Decimal precision. Repeated unit switches therefore need not return the starting number
        ''' exactly.
        ''' </summary>
        Friend Shared Function ConvertTorqueUnit(torque As Decimal, oldUnit As TorqueUnit, newUnit As TorqueUnit) As Decimal
            If oldUnit = newUnit Then Return torque

            ' Convert from old to Nm
            Dim multiplier As Decimal
            Select Case oldUnit
                Case TorqueUnit.InLb : multiplier = InLb_2_Nm
                Case TorqueUnit.FtLb : multiplier = FtLb_2_Nm
                Case TorqueUnit.Nm : multiplier = 1D
                ' An enum value outside the three handled cases throws instead of converting. The
                ' same holds for newUnit below.
                Case Else : Throw New ArgumentException("Unknown old unit", "oldUnit")
            End Select
            torque *= multiplier

            ' Convert from Nm to new
            Select Case newUnit
                Case TorqueUnit.InLb : multiplier = 1D / InLb_2_Nm
                Case TorqueUnit.FtLb : multiplier = 1D / FtLb_2_Nm
                Case TorqueUnit.Nm : multiplier = 1D
                Case Else : Throw New ArgumentException("Unknown new unit", "newUnit")
            End Select
            torque *= multiplier
            Return torque
        End Function
        ' 1 in-lb in Nm.
        Private Const InLb_2_Nm = 0.112984836D

        ' 1 ft-lb in Nm.
        Private Const FtLb_2_Nm = 1.355818D

        ' Shutoff Torque
        Private Shared ReadOnly _shutoffTorqueValidator As PerModelValidator(Of Decimal) = New PerModelValidator(Of Decimal)(
            mh1_3:=MakeRange(min:=10D, max:=70D),
            mh2_4:=MakeRange(min:=30D, max:=140D),
            nh1_2:=MakeRange(min:=50D, max:=250D),
            other:=MakeRange(min:=0D, max:=999.9D),
            errorFormat:="Shutoff torque must be from {0} to {1} N.m."
        )

        Private _shutoffTorque As Decimal

        Public Property ShutoffTorque As Decimal
            Get
                Return _shutoffTorque
            End Get
            Set(ByVal value As Decimal)
                If value = _shutoffTorque Then Return
                _shutoffTorque = value
                ' False is passed here because the PropertyChanged raised just after already tells
                ' listeners to re-read this property's error.
                ValidateShutoffTorque(False)
                OnPropertyChanged(NameOf(ShutoffTorque))
            End Set
        End Property

        ''' <summary>
        ''' Checks that the torque, converted to Nm, lies in the half-open span from TorqueOffset up
        ''' to five times TorqueMultiplier above it. For example, multiplier 20 and offset 2 accept
        ''' 2 Nm up to, but not including, 102 Nm. A multiplier of 0 leaves the span empty, so every
        ''' value fails.
        ''' </summary>
        Private Function IsTorqueRepresentableAsAd(torque As Decimal) As Boolean
            torque = ConvertTorqueUnit(torque, _unit, TorqueUnit.Nm)
            Return _torqueOffset <= torque AndAlso torque < 5 * _torqueMultiplier + _torqueOffset
        End Function

        Private Sub ValidateShutoffTorque(raiseNotification As Boolean)
            ' The per-model range is checked first, in Nm. The relational checks below run only
            ' when it passes, and only the first failing one is recorded, so the property holds at
            ' most one message. The comparisons with max and min use the current unit, which works
            ' because all three values share it.
            Dim validationError = ValidateTorqueByModel(_shutoffTorque, _shutoffTorqueValidator)
            If String.IsNullOrEmpty(validationError) Then
                If _shutoffTorque > _torqueMax Then
                    validationError = "Shutoff torque cannot be greater than torque max"
                ElseIf _shutoffTorque < _torqueMin Then
                    validationError = "Shutoff torque cannot be less than torque min"
                ElseIf _shutoffTorque < 0 Then
                    validationError = "Shutoff torque cannot be negative."
                ElseIf Not IsTorqueRepresentableAsAd(_shutoffTorque) Then
                    validationError = "Shutoff torque is not representable with current calibration."
                End If
            End If
            UpdateValidation(NameOf(ShutoffTorque), validationError, raiseNotification)
        End Sub

        ' Torque Max
        Private Shared ReadOnly _torqueMaxValidator As PerModelValidator(Of Decimal) = New PerModelValidator(Of Decimal)(
            mh1_3:=MakeRange(min:=10D, max:=999.9D),
            mh2_4:=MakeRange(min:=30D, max:=999.9D),
            nh1_2:=MakeRange(min:=50D, max:=999.9D),
            other:=MakeRange(min:=0D, max:=999.9D),
            errorFormat:="Torque max must be from {0} to {1} N.m."
        )

        Private _torqueMax As Decimal

        Public Property TorqueMax As Decimal
            Get
                Return _torqueMax
            End Get
            Set(ByVal value As Decimal)
                If value = _torqueMax Then Return
                _torqueMax = value
                ' Its own check runs without a notification, because the event on the next line
                ' covers it. Shutoff and min are then re-checked with notification, because their
                ' errors may change even though their values did not.
                ValidateTorqueMax(False)
                OnPropertyChanged(NameOf(TorqueMax))

                ' Re-validate related properties
                ValidateShutoffTorque(True)
                ' For example, with min 20 and max 50 and the model ranges passing, setting max to
                ' 15 records errors on both TorqueMax and TorqueMin. Setting max back to 30 clears
                ' both errors and also raises PropertyChanged for TorqueMin.
                ValidateTorqueMin(True)
            End Set
        End Property

        Private Sub ValidateTorqueMax(raiseNotification As Boolean)
            Dim validationError = ValidateTorqueByModel(_torqueMax, _torqueMaxValidator)
            If String.IsNullOrEmpty(validationError) Then
                ' Min greater than max is reported on both sides, here and in ValidateTorqueMin,
                ' so both fields show the conflict. Equal values pass.
                If _torqueMin > _torqueMax Then
                    validationError = "Torque max cannot be less than torque min"
                ElseIf _torqueMax < 0 Then
                    validationError = "Torque max cannot be negative."
                End If
            End If
            UpdateValidation(NameOf(TorqueMax), validationError, raiseNotification)
        End Sub

        ' Torque Min
        Private Shared ReadOnly _torqueMinValidator As PerModelValidator(Of Decimal) = New PerModelValidator(Of Decimal)(
            mh1_3:=MakeRange(min:=0D, max:=70D),
            mh2_4:=MakeRange(min:=0D, max:=140D),
            nh1_2:=MakeRange(min:=0D, max:=250D),
            other:=MakeRange(min:=0D, max:=999.9D),
            errorFormat:="Torque min must be {1} N.m or less."
        )

        Private _torqueMin As Decimal

        Public Property TorqueMin As Decimal
            Get
                Return _torqueMin
            End Get
            Set(ByVal value As Decimal)
                If value = _torqueMin Then Return
                _torqueMin = value
                ValidateTorqueMin(False)
                OnPropertyChanged(NameOf(TorqueMin))
                ' Re-validate related properties
                ValidateShutoffTorque(True)
                ' Mirrors the TorqueMax setter: the own check runs without notification, then
                ' shutoff and max are re-checked with notification. After this step, all three
                ' torque errors agree with the current values.
                ValidateTorqueMax(True)
            End Set
        End Property

        Private Sub ValidateTorqueMin(raiseNotification As Boolean)
            ' The min validator's format uses only {1}. With the nh1_2 range of 0 to 250, a value
            ' of 260 gives "Torque min must be 250 N.m or less."
            Dim validationError = ValidateTorqueByModel(_torqueMin, _torqueMinValidator)
            If String.IsNullOrEmpty(validationError) Then
                If _torqueMin > _torqueMax Then
                    validationError = "Torque min cannot be greater than torque max"
                ElseIf _torqueMin < 0 Then
                    validationError = "Torque min cannot be negative."
                End If
            End If
            UpdateValidation(NameOf(TorqueMin), validationError, raiseNotification)
        End Sub

        Private _rundownAngleMax As UInteger
        Public Property RundownAngleMax As UInteger
            Get
                Return _rundownAngleMax
            End Get
            Set(ByVal value As UInteger)
                If value = _rundownAngleMax Then Return
                _rundownAngleMax = value
                ValidateRundownAngleMax()
                OnPropertyChanged(NameOf(RundownAngleMax))
            End Set
        End Property

        Private Sub ValidateRundownAngleMax()
            Dim validationError As String = String.Empty

            ' UInteger has no negative values, so the angle checks here and below test only an
            ' upper bound. Max-style angles allow 99999 and min-style angles allow 9999.
            If _rundownAngleMax > 99999 Then
                validationError = "Rundown angle max must be 99999 or less."
            End If

            UpdateValidation(NameOf(RundownAngleMax), validationError)
        End Sub

        Private _rundownAngleMin As UInteger
        Public Property RundownAngleMin As UInteger
            Get
                Return _rundownAngleMin
            End Get
            Set(ByVal value As UInteger)
                If value = _rundownAngleMin Then Return
                _rundownAngleMin = value
                ValidateRundownAngleMin()
                OnPropertyChanged(NameOf(RundownAngleMin))
            End Set
        End Property

        Private Sub ValidateRundownAngleMin()
            Dim validationError As String = String.Empty

            If _rundownAngleMin > 9999 Then
                validationError = "Rundown angle min must be 9999 or less."
            End If

            UpdateValidation(NameOf(RundownAngleMin), validationError)
        End Sub

        Private _angleMax As UInteger
        Public Property AngleMax As UInteger
            Get
                Return _angleMax
            End Get
            Set(ByVal value As UInteger)
                If value = _angleMax Then Return
                _angleMax = value
                ValidateAngleMax()
                OnPropertyChanged(NameOf(AngleMax))
            End Set
        End Property

        Private Sub ValidateAngleMax()
            Dim validationError As String = String.Empty

            If _angleMax > 99999 Then
                validationError = "Angle max must be 99999 or less."
            End If

            UpdateValidation(NameOf(AngleMax), validationError)
        End Sub

        Private _angleMin As UInteger
        Public Property AngleMin As UInteger
            Get
                Return _angleMin
            End Get
            Set(ByVal value As UInteger)
                If value = _angleMin Then Return
                _angleMin = value
                ValidateAngleMin()
                OnPropertyChanged(NameOf(AngleMin))
            End Set
        End Property

        Private Sub ValidateAngleMin()
            Dim validationError As String = String.Empty

            If _angleMin > 9999 Then
                validationError = "Angle min must be 9999 or less."
            End If

            UpdateValidation(NameOf(AngleMin), validationError)
        End Sub

        Private _torqueMultiplier As Decimal
        Public Property TorqueMultiplier As Decimal
            Get
                Return _torqueMultiplier
            End Get
            Set(ByVal value As Decimal)
                If value = _torqueMultiplier Then Return
                _torqueMultiplier = value
                ' The multiplier feeds both the representable-span test on ShutoffTorque and the
                ' send value behind SnugDT. Both are therefore re-checked with notification after
                ' the multiplier's own check.
                ValidateTorqueMultiplier(False)
                OnPropertyChanged(NameOf(TorqueMultiplier))
                ' Re-validate related properties
                ValidateShutoffTorque(True)
                ValidateSnugDT(True)
            End Set
        End Property

        Private Sub ValidateTorqueMultiplier(raiseNotification As Boolean)
            Dim validationError As String = String.Empty

            ' The limits are inclusive: 0.1 and 500 pass, and 0.09 fails.
            If _torqueMultiplier < 0.1D OrElse _torqueMultiplier > 500.0D Then
                validationError = "Torque Multiplier must be from 0.10 to 500.00."
            End If

            ' The key is a literal here. It must equal NameOf(TorqueMultiplier) exactly, because
            ' the error dictionary compares keys ordinally.
            UpdateValidation("TorqueMultiplier", validationError, raiseNotification)
        End Sub

        Private _torqueOffset As Decimal
        Public Property TorqueOffset As Decimal
            Get
                Return _torqueOffset
            End Get
            Set(ByVal value As Decimal)
                If value = _torqueOffset Then Return
                _torqueOffset = value
                ' The offset shifts the representable span and is subtracted from SnugDT in
                ' SnugTorque mode. That is why this setter re-checks the same two properties as
                ' the multiplier.
                ValidateTorqueOffset(False)
                OnPropertyChanged(NameOf(TorqueOffset))
                ' Re-validate related properties
                ValidateShutoffTorque(True)
                ValidateSnugDT(True)
            End Set
        End Property

        Private Sub ValidateTorqueOffset(raiseNotification As Boolean)
            Dim validationError As String = String.Empty

            ' Both ends are inclusive, so -1000 and 1000 pass. Scaled by 100 in
            ' CalculateSnugDTSendValue, these limits stay well within Integer.
            If _torqueOffset < -1000D OrElse _torqueOffset > 1000D Then
                validationError = "Torque Offset must be from -1000.00 to 1000.00."
            End If

            UpdateValidation(NameOf(TorqueOffset), validationError, raiseNotification)
        End Sub

        Private _shutoffImpacts As UShort
        Public Property ShutoffImpacts As UShort
            Get
                Return _shutoffImpacts
            End Get
            Set(ByVal value As UShort)
                If value = _shutoffImpacts Then Return
                _shutoffImpacts = value
                OnPropertyChanged(NameOf(ShutoffImpacts))
            End Set
        End Property

        Private _snugDT As Decimal
        Public Property SnugDT As Decimal
            Get
                Return _snugDT
            End Get
            Set(ByVal value As Decimal)
                If value = _snugDT Then Return
                _snugDT = value
                ' No other property is re-checked from here. ValidateSnugDT reads the current
                ' multiplier, offset and seating mode itself.
                ValidateSnugDT(False)
                OnPropertyChanged(NameOf(SnugDT))
            End Set
        End Property

        ''' <summary>
        ''' Returns the snug value to send for the current seating mode. Each input is scaled by 100
        ''' first. CUInt, CLng and CInt round to the nearest integer, with ties going to the even
        ''' value, instead of truncating. A negative TorqueMultiplier, or a negative SnugDT outside
        ''' SnugTorque mode, makes CUInt throw OverflowException.
        ''' </summary>
        Private Function CalculateSnugDTSendValue() As UInteger
            ' The three scaled values are computed before the Select. Their conversions therefore
            ' run in every mode, including PulseStart, which recomputes its own value, and the
            ' fallback that returns 0.
            Dim snugScaled = CLng(_snugDT * 100D)
            Dim offsetScaled = CInt(_torqueOffset * 100)
            Dim multiplierScaled = CUInt(_torqueMultiplier * 100)

            Select Case _seatingDetection
                Case SeatingDetection.PulseStart
                    ' PulseStart sends the snug value scaled by 100, with no calibration applied.
                    ' For example, 12.34 becomes 1234.
                    Return CUInt(_snugDT * 100D)
                Case SeatingDetection.Graph
                    ' Worked example: SnugDT 10 and TorqueMultiplier 20 give snugScaled 1000 and
                    ' multiplierScaled 2000. Then 1000 * 81920 \ 2000 = 40960, and (40960 + 5) \ 10 =
                    ' 4096. A multiplierScaled of 0 (multiplier below 0.005) throws DivideByZeroException
                    ' here and in the SnugTorque branch.
                    Dim result As UInteger = CUInt(snugScaled * 81920UI \ multiplierScaled)
                    ' Adding 5 and then integer-dividing by 10 rounds the tenfold value to the
                    ' nearest whole, halves up. For example, 40965 becomes 4097.
                    result += 5UI
                    result \= 10UI
                    ' Large results are capped here rather than rejected. In SnugTorque mode,
                    ' ValidateSnugDT separately rejects any send value above 4096.
                    If result > 524287 Then result = 524287
                    Return result
                Case SeatingDetection.SnugTorque
                    ' Worked example: SnugDT 10, TorqueOffset 2 and TorqueMultiplier 20 give 1000,
                    ' 200 and 2000. Then 800 * 40960 = 32768000, integer-divided by 2000 * 5 =
                    ' 10000 gives 3276, and 3281 integer-divided by 10 gives 328. Multiplication
                    ' binds tighter than integer division in VB, so the product is formed before
                    ' dividing.
                    Dim result As UInteger = CUInt(snugScaled - offsetScaled) * 40960UI \ (multiplierScaled * 5UI)
                    result += 5UI
                    result \= 10UI
                    If result > 524287 Then result = 524287
                    Return result
                Case Else
                    Return 0
            End Select
        End Function

        Private Sub ValidateSnugDT(raiseNotification As Boolean)
            Dim validationError As String = String.Empty

            If _seatingDetection = SeatingDetection.SnugTorque Then
                ' The OrElse order matters. A snug below the offset, or a multiplier below 0.1, is
                ' rejected before CalculateSnugDTSendValue runs, so in that call the scaled
                ' difference cannot go negative and the divisor is at least 50. With the worked
                ' example (send value 328) the check passes. Outside SnugTorque mode the message
                ' stays empty and any earlier error is removed.
                If _snugDT < _torqueOffset OrElse _torqueMultiplier < 0.1D OrElse CalculateSnugDTSendValue() > 4096 Then
                    validationError = "Snug DT is not valid with current calibration."
                End If
            End If

            UpdateValidation(NameOf(SnugDT), validationError, raiseNotification)
        End Sub

        Private _snugAngle As UInteger
        Public Property SnugAngle As UInteger
            Get
                Return _snugAngle
            End Get
            Set(ByVal value As UInteger)
                If value = _snugAngle Then Return
                _snugAngle = value
                ValidateSnugAngle()
                OnPropertyChanged(NameOf(SnugAngle))
            End Set
        End Property

        Private Sub ValidateSnugAngle()
            Dim validationError As String = String.Empty

            If _snugAngle > 99999 Then
                validationError = "Snug Angle must be 99999 or less."
            End If

            UpdateValidation(NameOf(SnugAngle), validationError)
        End Sub

        ''' <summary>
        ''' Selects which formula CalculateSnugDTSendValue uses, and whether ValidateSnugDT checks
        ''' anything at all.
        ''' </summary>
        Private _seatingDetection As SeatingDetection
        Public Property SeatingDetection As SeatingDetection
            Get
                Return _seatingDetection
            End Get
            Set(ByVal value As SeatingDetection)
                If value = _seatingDetection Then Return
                _seatingDetection = value
                OnPropertyChanged(NameOf(SeatingDetection))
            End Set
        End Property

        Private _sendGraph As SendGraph
        Public Property SendGraph As SendGraph
            Get
                Return _sendGraph
            End Get
            Set(ByVal value As SendGraph)
                If value = _sendGraph Then Return
                _sendGraph = value
                OnPropertyChanged(NameOf(SendGraph))
            End Set
        End Property

        ''' <summary>
        ''' Packed flag byte. Bits 0-1 hold Buzzer, bit 2 DisableReverse, bits 3-4
        ''' CrossThreadReduction, bit 5 SpeedControl, bit 6 AngleErrorShutOff and bit 7
        ''' IgnoreResultBeforeSnug. FunctionFlag and the six views below all read and write this
        ''' single field.
        ''' </summary>
        Private _flags As Byte
        Public Property FunctionFlag As Byte
            Get
                Return _flags
            End Get
            Set(ByVal value As Byte)
                If value = _flags Then Return
                _flags = value
                ' Writing the whole byte can change any of the six views, so each one is announced
                ' along with FunctionFlag.
                OnPropertyChanged(NameOf(FunctionFlag))
                OnPropertyChanged(NameOf(Buzzer))
                OnPropertyChanged(NameOf(DisableReverse))
                OnPropertyChanged(NameOf(CrossThreadReduction))
                OnPropertyChanged(NameOf(SpeedControl))
                OnPropertyChanged(NameOf(AngleErrorShutOff))
                OnPropertyChanged(NameOf(IgnoreResultBeforeSnug))
            End Set
        End Property

        Public Property Buzzer As BatteryBuzzer
            Get
                ' For example, _flags of &B0000_0110 reads as Buzzer 2 with DisableReverse true.
                ' The view setters below have no equality guard, so they always raise both of
                ' their events.
                Return CType(_flags And CByte(&B0000_0011), BatteryBuzzer)
            End Get
            Set(value As BatteryBuzzer)
                _flags = (_flags And CByte(&B1111_1100)) Or CByte(value)
                OnPropertyChanged(NameOf(Buzzer))
                OnPropertyChanged(NameOf(FunctionFlag))
            End Set
        End Property

        Public Property DisableReverse As Boolean
            Get
                Return (_flags And CByte(&B0000_0100)) <> 0
            End Get
            Set(value As Boolean)
                _flags = (_flags And CByte(&B1111_1011)) Or If(value, CByte(&B0000_0100), CByte(0))
                OnPropertyChanged(NameOf(DisableReverse))
                OnPropertyChanged(NameOf(FunctionFlag))
            End Set
        End Property

        Public Property CrossThreadReduction As CrossThreadReduction_TorqueBattery
            Get
                Return CType((_flags And CByte(&B0001_1000)) >> 3, CrossThreadReduction_TorqueBattery)
            End Get
            Set(value As CrossThreadReduction_TorqueBattery)
                ' The value is masked to two bits before shifting, so 5 is stored as 1, that is
                ' &B0000_1000. All bits outside 3-4 are kept.
                _flags = (_flags And CByte(&B1110_0111)) Or ((CByte(value) And CByte(3)) << 3)
                OnPropertyChanged(NameOf(CrossThreadReduction))
                OnPropertyChanged(NameOf(FunctionFlag))
            End Set
        End Property

        Public Property SpeedControl As Speed
            Get
                Return CType((_flags And CByte(&B0010_0000)) >> 5, Speed)
            End Get
            Set(value As Speed)
                ' Only bit 0 of the enum value is kept; it is moved to bit 5, and the other bits
                ' are preserved.
                _flags = (_flags And CByte(&B1101_1111)) Or ((CByte(value) And CByte(1)) << 5)
                OnPropertyChanged(NameOf(SpeedControl))
                OnPropertyChanged(NameOf(FunctionFlag))
            End Set
        End Property

        Public Property AngleErrorShutOff As Boolean
            Get
                Return (_flags And CByte(&B0100_0000)) <> 0
            End Get
            Set(value As Boolean)
                _flags = (_flags And CByte(&B1011_1111)) Or If(value, CByte(&B0100_0000), CByte(0))
                OnPropertyChanged(NameOf(AngleErrorShutOff))
                OnPropertyChanged(NameOf(FunctionFlag))
            End Set
        End Property

        Public Property IgnoreResultBeforeSnug As Boolean
            Get
                Return (_flags And CByte(&B1000_0000)) <> 0
            End Get
            Set(value As Boolean)
                _flags = (_flags And CByte(&B0111_1111)) Or If(value, CByte(&B1000_0000), CByte(0))
                OnPropertyChanged(NameOf(IgnoreResultBeforeSnug))
                OnPropertyChanged(NameOf(FunctionFlag))
            End Set
        End Property

        ''' <summary>
        ''' Starts with bit 0 set, so ToolToToolVariationEnabled is true on a new instance. Bits 1-7
        ''' have no named view and pass through FunctionFlag2 unchanged.
        ''' </summary>
        Private _flags2 As Byte = CByte(&B0000_0001)
        Public Property FunctionFlag2 As Byte
            Get
                Return _flags2
            End Get
            Set(ByVal value As Byte)
                If value = _flags2 Then Return
                _flags2 = value
                OnPropertyChanged(NameOf(FunctionFlag2))
                OnPropertyChanged(NameOf(ToolToToolVariationEnabled))
            End Set
        End Property

        Public Property ToolToToolVariationEnabled As Boolean
            Get
                Return (_flags2 And CByte(&B0000_0001)) <> 0
            End Get
            Set(value As Boolean)
                _flags2 = (_flags2 And CByte(&B1111_1110)) Or If(value, CByte(&B0000_0001), CByte(0))
                OnPropertyChanged(NameOf(ToolToToolVariationEnabled))
                OnPropertyChanged(NameOf(FunctionFlag2))
            End Set
        End Property

        Private _rehitTime As TimeSpan
        Public Property RehitTime As TimeSpan
            Get
                Return _rehitTime
            End Get
            Set(ByVal value As TimeSpan)
                If value = _rehitTime Then Return
                _rehitTime = value
                ValidateRehitTime()
                OnPropertyChanged(NameOf(RehitTime))
            End Set
        End Property

        Private Sub ValidateRehitTime()
            Dim validationError As String = String.Empty

            If _rehitTime.TotalSeconds > 3 Then
                validationError = "Rehit time must be 3.0 seconds or less."
            End If

            UpdateValidation(NameOf(RehitTime), validationError)
        End Sub

        Private _snugTorqueDetectionLevel As Byte = 0
        Public Property SnugTorqueDetectionLevel As Byte
            Get
                Return _snugTorqueDetectionLevel
            End Get
            Set(ByVal value As Byte)
                If value = _snugTorqueDetectionLevel Then Return
                _snugTorqueDetectionLevel = value
                ValidateSnugTorqueDetectionLevel()
                OnPropertyChanged(NameOf(SnugTorqueDetectionLevel))
            End Set
        End Property

        Private Sub ValidateSnugTorqueDetectionLevel()
            Dim validationError As String = String.Empty

            ' For a Byte the lower bound of 0 is implicit, so only values from 8 to 255 fail.
            If _snugTorqueDetectionLevel > 7 Then
                validationError = "Snug Torque Detection Level must be 0 to 7."
            End If

            UpdateValidation(NameOf(SnugTorqueDetectionLevel), validationError)
        End Sub

        Private _rehitRundownAngle As UInteger
        Public Property RehitRundownAngle As UInteger
            Get
                Return _rehitRundownAngle
            End Get
            Set(ByVal value As UInteger)
                If value = _rehitRundownAngle Then Return
                _rehitRundownAngle = value
                ValidateRehitRundownAngle()
                OnPropertyChanged(NameOf(RehitRundownAngle))
            End Set
        End Property

        Private Sub ValidateRehitRundownAngle()
            Dim validationError As String = String.Empty

            If _rehitRundownAngle > 1800 Then
                validationError = "Rehit rundown angle must be 1800 or less."
            End If

            UpdateValidation(NameOf(RehitRundownAngle), validationError)
        End Sub

        Private _rehitTotalAngle As UInteger
        Public Property RehitTotalAngle As UInteger
            Get
                Return _rehitTotalAngle
            End Get
            Set(ByVal value As UInteger)
                If value = _rehitTotalAngle Then Return
                _rehitTotalAngle = value
                ValidateRehitTotalAngle()
                OnPropertyChanged(NameOf(RehitTotalAngle))
            End Set
        End Property

        Private Sub ValidateRehitTotalAngle()
            Dim validationError As String = String.Empty

            If _rehitTotalAngle > 3600 Then
                validationError = "Rehit total angle must be 3600 or less."
            End If

            UpdateValidation(NameOf(RehitTotalAngle), validationError)
        End Sub

        ''' <summary>
        ''' Converts to Nm before calling the validator, because the per-model ranges are in Nm; the
        ''' stored value stays in the current unit. For example, 600 InLb is 67.7909016 Nm and
        ''' passes a 10 to 70 shutoff range. A Nothing validator throws before the model is read.
        ''' </summary>
        Private Function ValidateTorqueByModel(actual As Decimal, validator As PerModelValidator(Of Decimal)) As String
            If validator Is Nothing Then Throw New ArgumentNullException("validator")
            Dim model = _owner.Tool?.Model
            Dim actualNm = ConvertTorqueUnit(actual, _unit, TorqueUnit.Nm)
            Return validator.Validate(model, actualNm)
        End Function

        ''' <summary>
        ''' Field-by-field copy that includes both packed flag bytes. No setter, validation or event
        ''' runs, so the copy starts with no recorded errors, even for values that failed their
        ''' checks on the source.
        ''' </summary>
        Public Overrides Function Clone() As ParameterInfo
            Dim result = New TorqueBattery(_owner)
            result._noLoadSpeed = _noLoadSpeed
            result._retighteningPrevention = _retighteningPrevention
            result._softStartDuration = _softStartDuration
            result._snugTorqueDetectionDelay = _snugTorqueDetectionDelay
            result._rundownErrorDetection = _rundownErrorDetection
            result._motorSpeedImpacting = _motorSpeedImpacting
            result._socketLength = _socketLength
            result._unit = _unit
            result._shutoffTorque = _shutoffTorque
            result._torqueMax = _torqueMax
            result._torqueMin = _torqueMin
            result._rundownAngleMax = _rundownAngleMax
            result._rundownAngleMin = _rundownAngleMin
            result._angleMax = _angleMax
            result._angleMin = _angleMin
            result._torqueMultiplier = _torqueMultiplier
            result._torqueOffset = _torqueOffset
            result._shutoffImpacts = _shutoffImpacts
            result._snugDT = _snugDT
            result._snugAngle = _snugAngle
            result._seatingDetection = _seatingDetection
            result._sendGraph = _sendGraph
            result._flags = _flags
            result._flags2 = _flags2
            result._rehitTime = _rehitTime
            result._snugTorqueDetectionLevel = _snugTorqueDetectionLevel
            result._rehitRundownAngle = _rehitRundownAngle
            result._rehitTotalAngle = _rehitTotalAngle
            Return result
        End Function

    End Class

    ''' <summary>
    ''' HST variant holding a parameter byte, a reverse mode, a graph bit mask and a reject flag.
    ''' Clone copies these fields without events.
    ''' </summary>
    Public NotInheritable Class HST : Inherits ParameterInfo

        Public Sub New(ByVal owner As Parameter)
            MyBase.New(owner)
        End Sub

        Private _toolParameter As Byte = 1

        Public Property ToolParameter As Byte
            Get
                Return _toolParameter
            End Get
            Set(ByVal value As Byte)
                If value = _toolParameter Then Return
                _toolParameter = value
                OnPropertyChanged(NameOf(ToolParameter))
            End Set
        End Property



        Private _reverse As ReverseMode = ReverseMode.Nok
        Public Property Reverse As ReverseMode
            Get
                Return _reverse
            End Get
            Set(ByVal value As ReverseMode)
                If value = _reverse Then Return
                _reverse = value
                OnPropertyChanged(NameOf(Reverse))
            End Set
        End Property

        ''' <summary>
        ''' Bit mask with bit 0 for Nok, bit 1 for Ok and bit 2 for Reverse. The starting value 255
        ''' turns all three on, along with bits 3-7, which no view exposes and which the view
        ''' setters leave unchanged. For example, clearing SendGraphOk from 255 leaves 253.
        ''' </summary>
        Private _sendGraph As Byte = 255
        Public Property SendGraph As Byte
            Get
                Return _sendGraph
            End Get
            Set(ByVal value As Byte)
                If value = _sendGraph Then Return
                _sendGraph = value
                ' The three views are derived from this byte, so each one is announced when the
                ' whole byte changes.
                OnPropertyChanged(NameOf(SendGraph))
                OnPropertyChanged(NameOf(SendGraphNok))
                OnPropertyChanged(NameOf(SendGraphOk))
                OnPropertyChanged(NameOf(SendGraphReverse))
            End Set
        End Property

        Public Property SendGraphNok As Boolean
            Get
                Return (_sendGraph And 1) <> 0
            End Get
            Set(value As Boolean)
                If value Then
                    _sendGraph = CByte(_sendGraph Or 1)
                Else
                    ' And Not CByte(1) clears only bit 0. These view setters have no equality
                    ' guard and always raise both events.
                    _sendGraph = _sendGraph And Not CByte(1)
                End If
                OnPropertyChanged(NameOf(SendGraph))
                OnPropertyChanged(NameOf(SendGraphNok))
            End Set
        End Property

        Public Property SendGraphOk As Boolean
            Get
                Return (_sendGraph And 2) <> 0
            End Get
            Set(value As Boolean)
                If value Then
                    _sendGraph = CByte(_sendGraph Or 2)
                Else
                    _sendGraph = _sendGraph And Not CByte(2)
                End If
                OnPropertyChanged(NameOf(SendGraph))
                OnPropertyChanged(NameOf(SendGraphOk))
            End Set
        End Property

        Public Property SendGraphReverse As Boolean
            Get
                Return (_sendGraph And 4) <> 0
            End Get
            Set(value As Boolean)
                If value Then
                    _sendGraph = CByte(_sendGraph Or 4)
                Else
                    _sendGraph = _sendGraph And Not CByte(4)
                End If
                OnPropertyChanged(NameOf(SendGraph))
                OnPropertyChanged(NameOf(SendGraphReverse))
            End Set
        End Property

        Private _alwaysRejectReverse As Boolean = False
        Public Property AlwaysRejectReverse As Boolean
            Get
                Return _alwaysRejectReverse
            End Get
            Set(ByVal value As Boolean)
                If value = _alwaysRejectReverse Then Return
                _alwaysRejectReverse = value
                OnPropertyChanged(NameOf(AlwaysRejectReverse))
            End Set
        End Property

        Public Overrides Function Clone() As ParameterInfo
            Dim result = New HST(_owner)
            result._toolParameter = _toolParameter
            result._reverse = _reverse
            result._sendGraph = _sendGraph
            result._alwaysRejectReverse = _alwaysRejectReverse
            Return result
        End Function

    End Class

#Region "Validation Implementation"

    Public Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises the event with Me as sender. The variants call it after storing and validating a
    ''' value, and UpdateValidation calls it for re-checks that change only an error.
    ''' </summary>
    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public ReadOnly Property HasError() As Boolean
        Get
            ' True while any property of this instance has a recorded error.
            Return (_validationErrors.Count > 0)
        End Get
    End Property

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            If _validationErrors.Count > 0 Then
                ' Joins every recorded message with newlines. The order follows Dictionary
                ' enumeration, which is not a guaranteed order.
                Return String.Join(Environment.NewLine, _validationErrors.Values)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' TryGetValue leaves errorText as Nothing when the key is absent, so a property
            ' without an error yields Nothing rather than an empty string.
            Dim errorText As String = Nothing
            _validationErrors.TryGetValue(columnName, errorText)
            Return errorText
        End Get
    End Property

    Private ReadOnly _validationErrors As Dictionary(Of String, String)

    ''' <summary>
    ''' The only writer of the error dictionary. An empty or Nothing message removes the entry and
    ''' counts as an update only if an entry existed. A non-empty message is stored only when it is
    ''' new or differs ordinally from the current one. Ordinary setters pass False because they
    ''' raise PropertyChanged themselves. Re-checks of a related property whose value did not change
    ''' pass True, so listeners learn of the new or cleared error.
    ''' </summary>
    Protected Sub UpdateValidation(ByVal propertyName As String, ByVal message As String, Optional ByVal raiseNotification As Boolean = False)
        Dim updated As Boolean = False

        If String.IsNullOrEmpty(message) Then
            updated = _validationErrors.Remove(propertyName)
        Else
            Dim currentError As String = Nothing
            If (Not _validationErrors.TryGetValue(propertyName, currentError)) OrElse (Not String.Equals(currentError, message, StringComparison.Ordinal)) Then
                _validationErrors(propertyName) = message
                updated = True
            End If
        End If

        ' For example, re-checking ShutoffTorque with True after TorqueMax drops below it stores
        ' the "greater than torque max" message and raises PropertyChanged for ShutoffTorque.
        ' Repeating the re-check with the same result raises nothing.
        If updated AndAlso raiseNotification Then OnPropertyChanged(propertyName)
    End Sub

#End Region
End Class
End Namespace
