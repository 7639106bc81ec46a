' Defines a notifying data record for one tightening result: identifiers, job and parameter data,
' tool details, torque and angle limits and measured values, status bytes, run duration, pulse
' count, an extended error code, a VIN and a graph flag. Each property is backed by a private
' field. It raises a change notification through the base class's OnPropertyChanged only when the
' new value differs from the stored one. The class derives nothing and checks no value against
' another, so callers may fill it in any order.
Imports ZenroRo.UI

Namespace Model
	''' <summary>
	''' NotInheritable, so the property set is fixed here; no member compares one field with
	''' another, so a Torque outside TorqueMin to TorqueMax, or an Angle outside its limits, is kept
	''' as assigned.
	''' </summary>
	Public NotInheritable Class Tightening
		Inherits ModelBase

		''' <summary>
		''' Backing fields are written only by their property setters, which keeps every change
		''' paired with a notification; writing a field directly would leave bound views stale.
		''' </summary>
		Private _tighteningId As UInteger
		Private _jobSequenceNumber As UShort
		Private _timestamp As Date
		Private _jobNumber As Integer
		Private _parameterNumber As Byte
		Private _parameterName As String
		Private _lastParameterWriteTime As Date
		Private _toolSerialNumber As String
		Private _ok As Boolean
		Private _torqueStatus As Byte
		Private _angleStatus As Byte
		Private _count As Byte
		Private _batch As Byte
		Private _batchStatus As Byte
		Private _torqueUnit As Byte
		Private _torqueMin As Decimal
		Private _torqueMax As Decimal
		Private _torque As Decimal
		Private _angleMin As UInteger
		Private _angleMax As UInteger
		Private _angle As UInteger
		Private _rundownAngleMin As UInteger
		Private _rundownAngleMax As UInteger
		Private _rundownAngle As UInteger
		Private _torqueDirection As Byte
		Private _torqueMode As Byte
		Private _toolNumber As Byte

		Private _runDuration As TimeSpan
		Private _numberOfPulses As UShort

		Private _errorCodeExtended As UInteger
		Private _vin As String

		Private _hasGraph As Boolean

		Public Property TighteningId As UInteger
			Get
				Return _tighteningId
			End Get
			Set
				' The inequality guard makes assigning an equal value a no-op with no
				' notification; every setter below uses the same guard, so bindings refresh only
				' on real changes.
				If Value <> _tighteningId Then
					_tighteningId = Value
					' NameOf ties the notified name to the property, so a rename updates the
					' string with it and bindings keyed on the name keep working.
					OnPropertyChanged(NameOf(TighteningId))
				End If
			End Set
		End Property

		Public Property JobSequenceNumber As UShort
			Get
				Return _jobSequenceNumber
			End Get
			Set
				If Value <> _jobSequenceNumber Then
					_jobSequenceNumber = Value
					OnPropertyChanged(NameOf(JobSequenceNumber))
				End If
			End Set
		End Property

		Public Property Timestamp As Date
			Get
				Return _timestamp
			End Get
			Set
				' Date equality compares ticks and ignores Kind, so reassigning the same instant
				' marked Local instead of Utc counts as no change, and the stored Kind stays as it
				' was.
				If Value <> _timestamp Then
					_timestamp = Value
					OnPropertyChanged(NameOf(Timestamp))
				End If
			End Set
		End Property

		Public Property JobNumber As Integer
			Get
				Return _jobNumber
			End Get
			Set
				If Value <> _jobNumber Then
					_jobNumber = Value
					OnPropertyChanged(NameOf(JobNumber))
				End If
			End Set
		End Property

		Public Property ParameterNumber As Byte
			Get
				Return _parameterNumber
			End Get
			Set
				If Value <> _parameterNumber Then
					_parameterNumber = Value
					OnPropertyChanged(NameOf(ParameterNumber))
				End If
			End Set
		End Property

		Public Property ParameterName As String
			Get
				Return _parameterName
			End Get
			Set
				' Ordinal comparison is case-sensitive and treats Nothing and an empty string as
				' different, so changing Nothing to empty, or abc to ABC, raises a notification.
				If Not String.Equals(Value, _parameterName, StringComparison.Ordinal) Then
					_parameterName = Value
					OnPropertyChanged(NameOf(ParameterName))
				End If
			End Set
		End Property

		Public Property LastParameterWriteTime As Date
			Get
				Return _lastParameterWriteTime
			End Get
			Set
				If Value <> _lastParameterWriteTime Then
					_lastParameterWriteTime = Value
					OnPropertyChanged(NameOf(LastParameterWriteTime))
				End If
			End Set
		End Property

		Public Property ToolSerialNumber As String
			Get
				Return _toolSerialNumber
			End Get
			Set
				If Not String.Equals(Value, _toolSerialNumber, StringComparison.Ordinal) Then
					_toolSerialNumber = Value
					OnPropertyChanged(NameOf(ToolSerialNumber))
				End If
			End Set
		End Property

		Public Property Ok As Boolean
			Get
				Return _ok
			End Get
			Set
				If Value <> _ok Then
					_ok = Value
					OnPropertyChanged(NameOf(Ok))
				End If
			End Set
		End Property

		Public Property TorqueStatus As Byte
			Get
				Return _torqueStatus
			End Get
			Set
				If Value <> _torqueStatus Then
					_torqueStatus = Value
					OnPropertyChanged(NameOf(TorqueStatus))
				End If
			End Set
		End Property

		Public Property AngleStatus As Byte
			Get
				Return _angleStatus
			End Get
			Set
				If Value <> _angleStatus Then
					_angleStatus = Value
					OnPropertyChanged(NameOf(AngleStatus))
				End If
			End Set
		End Property

		Public Property Count As Byte
			Get
				Return _count
			End Get
			Set
				If Value <> _count Then
					_count = Value
					OnPropertyChanged(NameOf(Count))
				End If
			End Set
		End Property

		Public Property Batch As Byte
			Get
				Return _batch
			End Get
			Set
				If Value <> _batch Then
					_batch = Value
					OnPropertyChanged(NameOf(Batch))
				End If
			End Set
		End Property

		Public Property BatchStatus As Byte
			Get
				Return _batchStatus
			End Get
			Set
				If Value <> _batchStatus Then
					_batchStatus = Value
					OnPropertyChanged(NameOf(BatchStatus))
				End If
			End Set
		End Property

		Public Property TorqueUnit As Byte
			Get
				Return _torqueUnit
			End Get
			Set
				If Value <> _torqueUnit Then
					_torqueUnit = Value
					OnPropertyChanged(NameOf(TorqueUnit))
				End If
			End Set
		End Property

		Public Property TorqueMin As Decimal
			Get
				Return _torqueMin
			End Get
			Set
				' Decimal equality ignores scale: with 10.5 stored, assigning 10.50 is seen as
				' equal, nothing is raised and the stored 10.5 keeps its scale, which matters if
				' views format the raw Decimal; TorqueMax and Torque behave the same way.
				If Value <> _torqueMin Then
					_torqueMin = Value
					OnPropertyChanged(NameOf(TorqueMin))
				End If
			End Set
		End Property

		Public Property TorqueMax As Decimal
			Get
				Return _torqueMax
			End Get
			Set
				If Value <> _torqueMax Then
					_torqueMax = Value
					OnPropertyChanged(NameOf(TorqueMax))
				End If
			End Set
		End Property

		Public Property Torque As Decimal
			Get
				Return _torque
			End Get
			Set
				If Value <> _torque Then
					_torque = Value
					OnPropertyChanged(NameOf(Torque))
				End If
			End Set
		End Property

		''' <summary>
		''' Angle limits and values are UInteger, so they cannot hold negative values; the setters
		''' add no range check of their own.
		''' </summary>
		Public Property AngleMin As UInteger
			Get
				Return _angleMin
			End Get
			Set
				If Value <> _angleMin Then
					_angleMin = Value
					OnPropertyChanged(NameOf(AngleMin))
				End If
			End Set
		End Property

		Public Property AngleMax As UInteger
			Get
				Return _angleMax
			End Get
			Set
				If Value <> _angleMax Then
					_angleMax = Value
					OnPropertyChanged(NameOf(AngleMax))
				End If
			End Set
		End Property

		Public Property Angle As UInteger
			Get
				Return _angle
			End Get
			Set
				If Value <> _angle Then
					_angle = Value
					OnPropertyChanged(NameOf(Angle))
				End If
			End Set
		End Property

		Public Property RundownAngleMin As UInteger
			Get
				Return _rundownAngleMin
			End Get
			Set
				If Value <> _rundownAngleMin Then
					_rundownAngleMin = Value
					OnPropertyChanged(NameOf(RundownAngleMin))
				End If
			End Set
		End Property

		Public Property RundownAngleMax As UInteger
			Get
				Return _rundownAngleMax
			End Get
			Set
				If Value <> _rundownAngleMax Then
					_rundownAngleMax = Value
					OnPropertyChanged(NameOf(RundownAngleMax))
				End If
			End Set
		End Property

		Public Property RundownAngle As UInteger
			Get
				Return _rundownAngle
			End Get
			Set
				If Value <> _rundownAngle Then
					_rundownAngle = Value
					OnPropertyChanged(NameOf(RundownAngle))
				End If
			End Set
		End Property

		Public Property TorqueDirection As Byte
			Get
				Return _torqueDirection
			End Get
			Set
				If Value <> _torqueDirection Then
					_torqueDirection = Value
					OnPropertyChanged(NameOf(TorqueDirection))
				End If
			End Set
		End Property

		Public Property TorqueMode As Byte
			Get
				Return _torqueMode
			End Get
			Set
				If Value <> _torqueMode Then
					_torqueMode = Value
					OnPropertyChanged(NameOf(TorqueMode))
				End If
			End Set
		End Property

		Public Property ToolNumber As Byte
			Get
				Return _toolNumber
			End Get
			Set
				If Value <> _toolNumber Then
					_toolNumber = Value
					OnPropertyChanged(NameOf(ToolNumber))
				End If
			End Set
		End Property

		Public Property RunDuration As TimeSpan
			Get
				Return _runDuration
			End Get
			Set
				' TimeSpan comparison is by ticks, so durations built from different units, such
				' as 1.5 seconds and 1500 milliseconds, are equal and the second assignment raises
				' nothing.
				If Value <> _runDuration Then
					_runDuration = Value
					OnPropertyChanged(NameOf(RunDuration))
				End If
			End Set
		End Property

		Public Property NumberOfPulses As UShort
			Get
				Return _numberOfPulses
			End Get
			Set
				If Value <> _numberOfPulses Then
					_numberOfPulses = Value
					OnPropertyChanged(NameOf(NumberOfPulses))
				End If
			End Set
		End Property

		Public Property ErrorCodeExtended As UInteger
			Get
				Return _errorCodeExtended
			End Get
			Set
				If Value <> _errorCodeExtended Then
					_errorCodeExtended = Value
					OnPropertyChanged(NameOf(ErrorCodeExtended))
				End If
			End Set
		End Property

		Public Property VIN As String
			Get
				Return _vin
			End Get
			Set
				' VIN uses the same ordinal comparison as the other strings, so a change in letter
				' case alone is treated as a new value.
				If Not String.Equals(Value, _vin, StringComparison.Ordinal) Then
					_vin = Value
					OnPropertyChanged(NameOf(VIN))
				End If
			End Set
		End Property

		''' <summary>
		''' HasGraph is a flag only; nothing in this class loads or holds graph data, so callers set
		''' it themselves.
		''' </summary>
		Public Property HasGraph As Boolean
			Get
				Return _hasGraph
			End Get
			Set
				If Value <> _hasGraph Then
					_hasGraph = Value
					OnPropertyChanged(NameOf(HasGraph))
				End If
			End Set
		End Property
	End Class

End Namespace
