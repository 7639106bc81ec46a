' Models one tool slot, identified by a number and a fixed group, with its address, type, version,
' serial number, calibration and maintenance values and model text, all as notifying properties.
' Validity and the accept/reject input texts are derived, not stored. For the Input group they
' come from the current device's input list through GetInputs; otherwise validity comes from
' Address and Type. Address and Type setters call RefreshValid so bound views re-read them, and
' Reset restores defaults through the setters from the constructor.
Imports System.ComponentModel
Imports WELVANEX.Configurator.Model.IO

Namespace Model


	''' <summary>
	''' The debugger shows each tool as its number, name, hex address from AddressHexString, and
	''' type.
	''' </summary>
	<DebuggerDisplay("T{Number}: {Name} @ {AddressHexString} ({Type})")>
	Public NotInheritable Class Tool
		Inherits NamedModelBase
		Implements ICopyable(Of Tool)

		''' <summary>
		''' Shared sentinel: the constructor's Reset names it Tool 0, then the object initializer
		''' runs afterwards and renames it No Tool; NoTool hands out this one instance, so any
		''' change to it is seen by every caller.
		''' </summary>
		Private Shared ReadOnly _noTool As New Tool(0, ToolGroup.PrimaryRadio) With {.Name = "No Tool"}

		Private ReadOnly _group As ToolGroup
		Private _serialNumber As String
		Private _version As New Version(0, 0)
		Private _address As ULong
		Private _type As ToolType
		Private _maintenanceOptions As ToolMaintenance
		Private _lastCalibrationDate As Date
		Private _nextCalibrationDate As Date
		Private _lastPmCycleCount As UInteger
		Private _cyclesBetweenPm As UInteger
		Private _cycleCount As UInteger
		Private _operator As UInteger = 1UI
		Private _maintenanceInterval As Byte
		Private _model As String

		Public Sub New(number As Integer, group As ToolGroup)
			MyBase.New(number)
			' _group must be set before Reset runs, because Reset checks it; for Input tools Type
			' is fixed to Input here and Reset then leaves it alone.
			_group = group
			If _group = ToolGroup.Input Then _type = ToolType.Input
			Reset()
		End Sub

		Public ReadOnly Property Group As ToolGroup
			Get
				Return _group
			End Get
		End Property

		Public ReadOnly Property IsPrimaryRadio As Boolean
			Get
				Return _group = ToolGroup.PrimaryRadio
			End Get
		End Property

		Public ReadOnly Property IsHolding As Boolean
			Get
				Return _group = ToolGroup.Holding
			End Get
		End Property

		Public ReadOnly Property IsInput As Boolean
			Get
				Return _group = ToolGroup.Input
			End Get
		End Property

		Public Overrides ReadOnly Property IsValid As Boolean
			Get
				If _group = ToolGroup.Input Then
					' For Input tools validity depends on the current device rather than on this
					' tool: it needs at least one indexed ToolAccept input whose Index equals
					' Number, e.g. tool 3 is valid only if such an input with Index 3 exists;
					' reject inputs play no part.
					Dim inputs = GetInputs()
					If inputs Is Nothing Then
						Return False
					End If
					Return inputs.Any(
						Function(i)
							Dim ii = TryCast(i, IndexedInputField)
							Return ii IsNot Nothing _
								AndAlso ii.Type = InputFieldType.ToolAccept _
								AndAlso ii.Index = Number
						End Function)
				End If

				' Reset leaves Address at 0 and Type at None for non-Input tools, so a freshly
				' reset tool of those groups is invalid until both are set.
				Return _address <> 0 AndAlso _type <> ToolType.None
			End Get
		End Property

		Public ReadOnly Property AcceptInput As String
			Get
				If _group = ToolGroup.Input Then
					Dim inputs = GetInputs()
					Dim input As InputField = Nothing
					If inputs IsNot Nothing Then
						input = inputs.FirstOrDefault(
							Function(i)
								Dim ii = TryCast(i, IndexedInputField)
								Return ii IsNot Nothing _
									AndAlso ii.Type = InputFieldType.ToolAccept _
									AndAlso ii.Index = Number
							End Function)
					End If
					' The first matching input wins; with no inputs or no match the text says so,
					' and non-Input tools always show N/A. RejectInput repeats this lookup for the
					' ToolReject type.
					Return If(input Is Nothing, "No input defined", $"Board {input.Board} Input {input.Position}")
				End If

				Return "N/A"
			End Get
		End Property

		Public ReadOnly Property RejectInput As String
			Get
				If _group = ToolGroup.Input Then
					Dim inputs = GetInputs()
					Dim input As InputField = Nothing
					If inputs IsNot Nothing Then
						input = inputs.FirstOrDefault(
							Function(i)
								Dim ii = TryCast(i, IndexedInputField)
								Return ii IsNot Nothing _
									AndAlso ii.Type = InputFieldType.ToolReject _
									AndAlso ii.Index = Number
							End Function)
					End If
					Return If(input Is Nothing, "No input defined", $"Board {input.Board} Input {input.Position}")
				End If

				Return "N/A"
			End Get
		End Property

		''' <summary>
		''' A current device is required. Any kind other than WELVANEX is cast to MPDevice, so a
		''' device of another type throws InvalidCastException.
		''' </summary>
		Private Shared Function GetInputs() As IList(Of InputField)
			Dim dev As DeviceBase = DirectCast(System.Windows.Application.Current, Application).CurrentDevice
			If dev.Kind = DeviceKind.WELVANEX Then

				Return DirectCast(dev, Device).Inputs
			Else
				Return DirectCast(dev, PELTALIN.Model.MPDevice).Inputs
			End If
		End Function

		Friend Sub RefreshValid()
			' Raises notifications for the three values derived from Address, Type and the device
			' inputs, since none of them has a setter to raise its own.
			OnPropertyChanged(NameOf(IsValid))
			OnPropertyChanged(NameOf(AcceptInput))
			OnPropertyChanged(NameOf(RejectInput))
		End Sub

		Public Property SerialNumber As String
			Get
				Return _serialNumber
			End Get
			Set
				If Not String.Equals(Value, _serialNumber, StringComparison.Ordinal) Then
					' Checks run only when the value differs and throw before the field changes,
					' so a 15-character serial leaves the old one in place; since Nothing is
					' refused and Reset stores an empty string, CopyTo never passes Nothing on.
					If Value Is Nothing Then Throw New ArgumentNullException("value")
					If Value.Length > 14 Then Throw New ArgumentException("Serial number cannot be more than 14 characters.", "value")

					_serialNumber = Value
					OnPropertyChanged(NameOf(SerialNumber))
				End If
			End Set
		End Property

		Public Property Version As Version
			Get
				Return _version
			End Get
			Set
				If Value <> _version Then
					_version = Value
					OnPropertyChanged(NameOf(Version))
				End If
			End Set
		End Property

		Public Property Address As ULong
			Get
				Return _address
			End Get
			Set
				If Value <> _address Then
					_address = Value
					OnPropertyChanged(NameOf(Address))
					OnPropertyChanged(NameOf(AddressHexString))
					RefreshValid()
				End If
			End Set
		End Property

		Public ReadOnly Property AddressHexString As String
			Get
				' Addresses using any bit above the low 16 show the low 40 bits as 10 hex digits,
				' e.g. 65536 gives 0000010000 and bits above bit 39 are dropped; smaller addresses
				' get 4 digits, e.g. 4660 gives 1234.
				If (_address And &HFFFFFFFFFFFF0000UL) <> 0 Then Return (_address And &HFFFFFFFFFFUL).ToString("X10")
				Return _address.ToString("X4")
			End Get
		End Property

		Public Property Type As ToolType
			Get
				Return _type
			End Get
			Set
				If Value <> _type Then
					_type = Value
					OnPropertyChanged(NameOf([Type]))
					RefreshValid()
				End If
			End Set
		End Property

		Public Property MaintenanceOptions As ToolMaintenance
			Get
				Return _maintenanceOptions
			End Get
			Set
				If Value <> _maintenanceOptions Then
					_maintenanceOptions = Value
					OnPropertyChanged(NameOf(MaintenanceOptions))
				End If
			End Set
		End Property

		Public Property LastCalibrationDate As Date
			Get
				Return _lastCalibrationDate
			End Get
			Set
				If Value <> _lastCalibrationDate Then
					_lastCalibrationDate = Value
					OnPropertyChanged(NameOf(LastCalibrationDate))
				End If
			End Set
		End Property

		Public Property NextCalibrationDate As Date
			Get
				Return _nextCalibrationDate
			End Get
			Set
				If Value <> _nextCalibrationDate Then
					_nextCalibrationDate = Value
					OnPropertyChanged(NameOf(NextCalibrationDate))
				End If
			End Set
		End Property

		Public Property LastPmCycleCount As UInteger
			Get
				Return _lastPmCycleCount
			End Get
			Set
				If Value <> _lastPmCycleCount Then
					_lastPmCycleCount = Value
					OnPropertyChanged(NameOf(LastPmCycleCount))
				End If
			End Set
		End Property

		Public Property CyclesBetweenPm As UInteger
			Get
				Return _cyclesBetweenPm
			End Get
			Set
				If Value <> _cyclesBetweenPm Then
					_cyclesBetweenPm = Value
					OnPropertyChanged(NameOf(CyclesBetweenPm))
				End If
			End Set
		End Property

		Public Property CycleCount As UInteger
			Get
				Return _cycleCount
			End Get
			Set
				If Value <> _cycleCount Then
					_cycleCount = Value
					OnPropertyChanged(NameOf(CycleCount))
				End If
			End Set
		End Property

		Public Property [Operator] As UInteger
			Get
				Return _operator
			End Get
			Set
				If Value <> _operator Then
					_operator = Value
					OnPropertyChanged(NameOf([Operator]))
				End If
			End Set
		End Property

		Public Property MaintenanceInterval As Byte
			Get
				Return _maintenanceInterval
			End Get
			Set
				If Value <> _maintenanceInterval Then
					_maintenanceInterval = Value
					OnPropertyChanged(NameOf(MaintenanceInterval))
				End If
			End Set
		End Property

		Public Property Model As String
			Get
				Return _model
			End Get
			Set
				If Not String.Equals(Value, _model, StringComparison.Ordinal) Then
					_model = Value
					OnPropertyChanged(NameOf(Model))
				End If
			End Set
		End Property

		Public Overrides Sub Reset()
			Name = $"Tool {Number}"
			SerialNumber = String.Empty
			[Version] = New Version(0, 0)
			Address = 0UL
			' Input tools keep their Input type across resets; every other value returns to its
			' default through the setters, so changed values raise notifications.
			If _group <> ToolGroup.Input Then Type = ToolType.None
			MaintenanceOptions = ToolMaintenance.None
			LastCalibrationDate = Date.MinValue
			NextCalibrationDate = Date.MinValue
			LastPmCycleCount = 0UI
			CyclesBetweenPm = 250000UI
			CycleCount = 0UI
			MaintenanceInterval = 0
			[Operator] = 1UI
			Model = String.Empty
		End Sub

		Public Sub CopyTo(other As Tool) Implements ICopyable(Of Tool).CopyTo
			If other Is Nothing Then Throw New ArgumentNullException("other")
			' Group is read-only and not copied, so the target keeps its own group; Address and
			' Type go through setters that also refresh the target's derived values.
			MyBase.CopyTo(other)
			other.Address = _address
			other.Type = _type
			other.MaintenanceInterval = _maintenanceInterval
			other.Version = _version
			other.MaintenanceOptions = _maintenanceOptions
			other.LastPmCycleCount = _lastPmCycleCount
			other.CyclesBetweenPm = _cyclesBetweenPm
			other.LastCalibrationDate = _lastCalibrationDate
			other.NextCalibrationDate = _nextCalibrationDate
			other.SerialNumber = _serialNumber
			other.CycleCount = _cycleCount
			other.Operator = _operator
			other.Model = _model
		End Sub

		Public Shared Function TypeIfNotNull(tool As Tool) As ToolType
			Return If(tool Is Nothing, ToolType.None, tool.Type)
		End Function

		Public Shared ReadOnly Property NoTool As Tool
			Get
				Return _noTool
			End Get
		End Property

		Public Shared Function AdjustNumber(number As Integer, group As ToolGroup) As Integer
			Select Case group
				' Only PrimaryRadio and Input numbers pass through; any other group, such as
				' Holding, maps to 0.
				Case ToolGroup.PrimaryRadio, ToolGroup.Input : Return number
				Case Else : Return 0
			End Select
		End Function
		Public Shared Function UnadjustNumber(number As Integer, group As ToolGroup) As Integer
			Select Case group
				Case ToolGroup.PrimaryRadio, ToolGroup.Input : Return number
				Case Else : Return number
			End Select
		End Function


		Public Shared Function FromAdjustedNumber(number As Integer) As Tool
			' Numbers up to 16 become primary radio tools with the same number and larger ones
			' become Input tools offset by 16, e.g. 17 gives Input tool 1 and 20 gives Input tool
			' 4; no Holding tool is produced.
			If number <= 16 Then Return New Tool(number, ToolGroup.PrimaryRadio)
			Return New Tool(number - 16, ToolGroup.Input)
		End Function
	End Class
End Namespace
