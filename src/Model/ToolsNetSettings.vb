' Holds settings for a network link to a PIM endpoint: address and port, retry interval, result
' timeout, retry count, keep-alive, three numeric identifiers and an on/off switch. Setters raise
' change notifications, and four of them first record a validation message through the base
' class's UpdateValidation. The constructor calls Reset, and CopyTo copies every setting into
' another instance through its setters.
Imports System.Net

Namespace Model
	Public NotInheritable Class ToolsNetSettings
		Inherits ModelBase

		Private _pimAddress As IPAddress
		Private _pimPort As UInt16
		Private _pimRetryInterval As TimeSpan
		Private _resultTimeout As TimeSpan
		Private _keepAlive As TimeSpan
		Private _systemType As UInt32
		Private _systemNumber As UInt32
		Private _stationNumber As UInt32
		Private _retries As Byte
		Private _enabled As Boolean

		Public Sub New()
			Reset()
		End Sub

		Public Property PimAddress As IPAddress
			Get
				Return _pimAddress
			End Get
			Set
				' A Nothing value is always stored and notified, even when the field is already
				' Nothing; otherwise IPAddress.Equals compares address values, so an equal address
				' in a new object counts as no change.
				If Value Is Nothing OrElse Not Value.Equals(_pimAddress) Then
					_pimAddress = Value
					OnPropertyChanged(NameOf(PimAddress))
				End If
			End Set
		End Property

		Public Property PimPort As UInt16
			Get
				Return _pimPort
			End Get
			Set
				If Value <> _pimPort Then
					_pimPort = Value
					OnPropertyChanged(NameOf(PimPort))
				End If
			End Set
		End Property

		Public Property PimRetryInterval As TimeSpan
			Get
				Return _pimRetryInterval
			End Get
			Set
				If Value <> _pimRetryInterval Then
					_pimRetryInterval = Value
					' Out-of-range values are still stored; validation only records a message,
					' e.g. 3601 s is flagged while exactly 3600 s passes, and it runs before the
					' notification.
					ValidatePimRetryInterval()
					OnPropertyChanged(NameOf(PimRetryInterval))
				End If
			End Set
		End Property

		Private Sub ValidatePimRetryInterval()
			Dim error0 As String = String.Empty

			If _pimRetryInterval.TotalSeconds > 3600 Then error0 = "PIM Retry Interval cannot be greater than 3600s."

			' An empty string is passed when the value is in range, clearing any earlier message
			' for this property.
			UpdateValidation(NameOf(PimRetryInterval), error0, False)
		End Sub

		Public Property ResultTimeout As TimeSpan
			Get
				Return _resultTimeout
			End Get
			Set
				If Value <> _resultTimeout Then
					_resultTimeout = Value
					ValidateResultTimeout()
					OnPropertyChanged(NameOf(ResultTimeout))
				End If
			End Set
		End Property

		Private Sub ValidateResultTimeout()
			Dim error0 As String = String.Empty

			' TotalSeconds is fractional, so 60.5 s already exceeds the limit.
			If _resultTimeout.TotalSeconds > 60 Then error0 = "Result timeout cannot be greater than 60s."

			UpdateValidation(NameOf(ResultTimeout), error0, False)
		End Sub

		Public Property KeepAlive As TimeSpan
			Get
				Return _keepAlive
			End Get
			Set
				If Value <> _keepAlive Then
					_keepAlive = Value
					ValidateKeepAlive()
					OnPropertyChanged(NameOf(KeepAlive))
				End If
			End Set
		End Property

		Private Sub ValidateKeepAlive()
			Dim error0 As String = String.Empty

			If _keepAlive.TotalSeconds > 3600 Then error0 = "Keep alive cannot be greater than 3600s."

			UpdateValidation(NameOf(KeepAlive), error0, False)
		End Sub

		Public Property SystemType As UInt32
			Get
				Return _systemType
			End Get
			Set
				If Value <> _systemType Then
					_systemType = Value
					OnPropertyChanged(NameOf(SystemType))
				End If
			End Set
		End Property

		Public Property SystemNumber As UInt32
			Get
				Return _systemNumber
			End Get
			Set
				If Value <> _systemNumber Then
					_systemNumber = Value
					OnPropertyChanged(NameOf(SystemNumber))
				End If
			End Set
		End Property

		Public Property StationNumber As UInt32
			Get
				Return _stationNumber
			End Get
			Set
				If Value <> _stationNumber Then
					_stationNumber = Value
					OnPropertyChanged(NameOf(StationNumber))
				End If
			End Set
		End Property

		Public Property Retries As Byte
			Get
				Return _retries
			End Get
			Set
				If Value <> _retries Then
					_retries = Value
					ValidateRetries()
					OnPropertyChanged(NameOf(Retries))
				End If
			End Set
		End Property

		Private Sub ValidateRetries()
			Dim error0 As String = String.Empty

			' Retries is a Byte, so only values 11 to 255 produce the message.
			If _retries > 10 Then error0 = "Result retries cannot be greater than 10."

			UpdateValidation(NameOf(Retries), error0, False)
		End Sub

		Public Property Enabled As Boolean
			Get
				Return _enabled
			End Get
			Set
				If Value <> _enabled Then
					_enabled = Value
					OnPropertyChanged(NameOf(Enabled))
				End If
			End Set
		End Property

		Public Sub Reset()
			' Reset assigns through the setters, so defaults are validated and notified; every
			' default sits inside its validation limit.
			Enabled = False
			PimAddress = New IPAddress(New Byte() {192, 168, 1, 66})

			PimPort = 6575US
			PimRetryInterval = TimeSpan.FromSeconds(60)
			ResultTimeout = TimeSpan.FromSeconds(5)
			Retries = 2
			KeepAlive = TimeSpan.FromSeconds(30)
			SystemType = 3
			SystemNumber = 1
			StationNumber = 1
		End Sub

		Public Sub CopyTo(other As ToolsNetSettings)
			If other Is Nothing Then Throw New ArgumentNullException("other")

			other.Enabled = _enabled
			' The same IPAddress instance is assigned to the target rather than a new one; the
			' target's setters run, so its own validation and notifications update.
			other.PimAddress = _pimAddress
			other.PimPort = _pimPort
			other.PimRetryInterval = _pimRetryInterval
			other.ResultTimeout = _resultTimeout
			other.Retries = _retries
			other.KeepAlive = _keepAlive
			other.SystemType = _systemType
			other.SystemNumber = _systemNumber
			other.StationNumber = _stationNumber
		End Sub
	End Class
End Namespace
