' Models one PELTALIN controller for the configurator. MPDevice owns fixed-size, change-notifying
' collections of tools, input tools and operators, six settings objects, and the lists of input
' and output fields and VIN selections. Each Operator holds 40 parameters and 20 jobs, and its
' first 16 parameters point at the device's own primary tools, so the device's tools must exist
' before any operator is built. PfcsSettings and ToolsNetSettings raise a property change for each
' altered value, restore defaults with Reset, and copy into another instance through CopyTo.
' ControllerSettings groups the six settings objects into one immutable bundle.
Imports System.Collections.ObjectModel
Imports ZenroRo.Collections
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.Model.IO
Imports System.Net

Namespace PELTALIN.Model
	''' <summary>
	''' Immutable holder for the six settings objects a controller needs; its properties only return
	''' the references passed in, so changes made through them reach the same objects.
	''' </summary>
	Friend NotInheritable Class ControllerSettings
		''' <summary>
		''' Every argument is required; a null one throws ArgumentNullException before any field is
		''' set.
		''' </summary>
		Public Sub New(ByVal qualifier As QualifierSettings, ByVal acop As AcopSettings, ByVal eip As EipSettings, ByVal toolsNet As ToolsNetSettings, ByVal pfcs As PfcsSettings, ByVal profinet As ProfinetSettings)
			If qualifier Is Nothing Then Throw New ArgumentNullException(NameOf(qualifier))
			If acop Is Nothing Then Throw New ArgumentNullException(NameOf(acop))
			If eip Is Nothing Then Throw New ArgumentNullException(NameOf(eip))
			If toolsNet Is Nothing Then Throw New ArgumentNullException(NameOf(toolsNet))
			If pfcs Is Nothing Then Throw New ArgumentNullException(NameOf(pfcs))
			If profinet Is Nothing Then Throw New ArgumentNullException(NameOf(profinet))
			_qualifier = qualifier
			_acop = acop
			_eip = eip
			_toolsNet = toolsNet
			_pfcs = pfcs
			_profinet = profinet
		End Sub
		Public ReadOnly Property Qualifier As QualifierSettings
			Get
				Return _qualifier
			End Get
		End Property
		Public ReadOnly Property Acop As AcopSettings
			Get
				Return _acop
			End Get
		End Property
		Public ReadOnly Property Eip As EipSettings
			Get
				Return _eip
			End Get
		End Property
		Public ReadOnly Property ToolsNet As ToolsNetSettings
			Get
				Return _toolsNet
			End Get
		End Property
		Public ReadOnly Property Pfcs As PfcsSettings
			Get
				Return _pfcs
			End Get
		End Property
		Public ReadOnly Property Profinet As ProfinetSettings
			Get
				Return _profinet
			End Get
		End Property
		Private ReadOnly _qualifier As QualifierSettings
		Private ReadOnly _acop As AcopSettings
		Private ReadOnly _eip As EipSettings
		Private ReadOnly _toolsNet As ToolsNetSettings
		Private ReadOnly _pfcs As PfcsSettings
		Private ReadOnly _profinet As ProfinetSettings
	End Class
	Public NotInheritable Class MPDevice
		Inherits DeviceBase
		Implements IToolsSource
		''' <summary>
		''' Count of primary-group tools; it also sets how many of each operator's parameters get a
		''' tool linked to them.
		''' </summary>
		Public Const NumberOfTools As Integer = 16
		Public Const NumberOfInputTools As Integer = 8
		''' <summary>
		''' Number of Operator objects created per device, numbered 1 to 4.
		''' </summary>
		Public Const NumberOfOperators As Integer = 4
		''' <summary>
		''' Builds a device with default settings and all fixed collections filled, so no collection
		''' property ever returns Nothing.
		''' </summary>
		Public Sub New()
			MyBase.New(DeviceKind.PELTALIN)
			_settings = New QualifierSettings()
			_acopSettings = New AcopSettings()
			_eipSettings = New EipSettings()
			_toolsNetSettings = New ToolsNetSettings()
			_pfcsSettings = New PfcsSettings()
			_profinetSettings = New ProfinetSettings()
			' Primary tools are numbered from one: index 0 becomes tool 1 and index 15 becomes
			' tool 16.
			_tools = FixedNotifyReadOnlyCollection.Create(Of Tool)(NumberOfTools, Function(i) New Tool(i + 1, ToolGroup.PrimaryRadio))
			' Input tools continue the numbering after the primary tools, so index 0 becomes tool
			' 17 (0 + 1 + 16) and index 7 becomes tool 24.
			_inputTools = FixedNotifyReadOnlyCollection.Create(Of Tool)(NumberOfInputTools, Function(i) New Tool(i + 1 + NumberOfTools, ToolGroup.Input))
			' This must come after _tools is assigned, because each Operator's constructor reads
			' owner.Tools to link its parameters to the device's tools.
			_operators = FixedNotifyReadOnlyCollection.Create(Of [Operator])(NumberOfOperators, Function(i) New [Operator](i + 1, Me))
			_inputs = New NotifyObservableCollection(Of InputField)()
			_outputs = New ObservableCollection(Of OutputField)()
			_vinSelections = New ObservableCollection(Of VinSelection)()
		End Sub
		''' <summary>
		''' Runs the default constructor first, which builds the tool, operator and I/O collections.
		''' It then replaces the default settings objects with the given ones, and the defaults are
		''' dropped.
		''' </summary>
		Public Sub New(ByVal settings As QualifierSettings, ByVal acop As AcopSettings, ByVal eip As EipSettings, ByVal toolsNet As ToolsNetSettings, ByVal pfcs As PfcsSettings, ByVal profinet As ProfinetSettings)
			' VB requires the chained constructor call to be first, so the null checks below run
			' only after the default objects have been made.
			Me.New()
			If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
			If acop Is Nothing Then Throw New ArgumentNullException(NameOf(acop))
			If eip Is Nothing Then Throw New ArgumentNullException(NameOf(eip))
			If toolsNet Is Nothing Then Throw New ArgumentNullException(NameOf(toolsNet))
			If pfcs Is Nothing Then Throw New ArgumentNullException(NameOf(pfcs))
			If profinet Is Nothing Then Throw New ArgumentNullException(NameOf(profinet))
			_settings = settings
			_acopSettings = acop
			_eipSettings = eip
			_toolsNetSettings = toolsNet
			_pfcsSettings = pfcs
			_profinetSettings = profinet
		End Sub
		''' <summary>
		''' Reports only the 16 primary tools; the 8 input tools are not counted here.
		''' </summary>
		Public Overrides ReadOnly Property InstanceNumberOfTools As Integer
			Get
				Return NumberOfTools
			End Get
		End Property
		Public ReadOnly Property Tools As FixedNotifyReadOnlyCollection(Of Tool)
			Get
				Return _tools
			End Get
		End Property
		Public ReadOnly Property InputTools As FixedNotifyReadOnlyCollection(Of Tool)
			Get
				Return _inputTools
			End Get
		End Property
		Public ReadOnly Property Operators As FixedNotifyReadOnlyCollection(Of [Operator])
			Get
				Return _operators
			End Get
		End Property
		Public ReadOnly Property Settings As QualifierSettings
			Get
				Return _settings
			End Get
		End Property
		Public ReadOnly Property AcopSettings As AcopSettings
			Get
				Return _acopSettings
			End Get
		End Property
		Public ReadOnly Property EipSettings As EipSettings
			Get
				Return _eipSettings
			End Get
		End Property
		Public ReadOnly Property ToolsNetSettings As ToolsNetSettings
			Get
				Return _toolsNetSettings
			End Get
		End Property
		Public ReadOnly Property PfcsSettings As PfcsSettings
			Get
				Return _pfcsSettings
			End Get
		End Property
		Public ReadOnly Property ProfinetSettings As ProfinetSettings
			Get
				Return _profinetSettings
			End Get
		End Property
		Public ReadOnly Property Inputs As NotifyObservableCollection(Of InputField)
			Get
				Return _inputs
			End Get
		End Property
		Public ReadOnly Property Outputs As ObservableCollection(Of OutputField)
			Get
				Return _outputs
			End Get
		End Property
		Public ReadOnly Property VinSelections As ObservableCollection(Of VinSelection)
			Get
				Return _vinSelections
			End Get
		End Property
		''' <summary>
		''' Replaces the whole I/O contents rather than merging. Both lists are cleared before any
		''' new item is added, so observers see the clear, then one add per item.
		''' </summary>
		Public Sub UpdateIo(ByVal newInputs As IList(Of InputField), ByVal newOutputs As IList(Of OutputField))
			_inputs.Clear()
			_outputs.Clear()
			UpdateIoList(_inputs, newInputs)
			UpdateIoList(_outputs, newOutputs)
		End Sub
		''' <summary>
		''' Shared by inputs and outputs through the IoFieldBase constraint. An empty source leaves
		''' the target empty.
		''' </summary>
		Private Sub UpdateIoList(Of T As IoFieldBase)(ByVal toUpdate As IList(Of T), ByVal justRead As IEnumerable(Of T))
			For Each newItem As T In justRead
				' Changes the caller's objects in place: a field read with Position 0 is stored
				' with Position 1. Passing the same objects again would shift them once more.
				newItem.Position += 1
				toUpdate.Add(newItem)
			Next
		End Sub
		Public Overrides ReadOnly Property Address As IPEndPoint
			Get
				' Builds a new endpoint on each read, taking the address from the qualifier
				' settings and the port from the ACOP settings.
				Return New IPEndPoint(Settings.IpAddress, AcopSettings.Port)
			End Get
		End Property
		Public Overrides ReadOnly Property Name As String
			Get
				Return Settings.Name
			End Get
		End Property
		''' <summary>
		''' Exposes the fixed collections through the interface as IList(Of Tool), so the interface
		''' hands out the same instances.
		''' </summary>
		Private ReadOnly Property ITools_Tools As IList(Of Tool) Implements IToolsSource.Tools
			Get
				Return Tools
			End Get
		End Property
		Private ReadOnly Property ITools_InputTools As IList(Of Tool) Implements IToolsSource.InputTools
			Get
				Return InputTools
			End Get
		End Property
		Private ReadOnly _tools As FixedNotifyReadOnlyCollection(Of Tool)
		Private ReadOnly _inputTools As FixedNotifyReadOnlyCollection(Of Tool)
		Private ReadOnly _operators As FixedNotifyReadOnlyCollection(Of [Operator])
		Private ReadOnly _settings As QualifierSettings
		Private ReadOnly _acopSettings As AcopSettings
		Private ReadOnly _eipSettings As EipSettings
		Private ReadOnly _toolsNetSettings As ToolsNetSettings
		Private ReadOnly _pfcsSettings As PfcsSettings
		Private ReadOnly _profinetSettings As ProfinetSettings
		Private ReadOnly _inputs As NotifyObservableCollection(Of InputField)
		Private ReadOnly _outputs As ObservableCollection(Of OutputField)
		Private ReadOnly _vinSelections As ObservableCollection(Of VinSelection)
	End Class
	''' <summary>
	''' One operator of a device, with a fixed set of parameters and jobs. It is a job-item source
	''' without groups.
	''' </summary>
	Public NotInheritable Class [Operator]
		Inherits ModelBase
		Implements IJobItemSource
		Public Const NumberOfParameters As Integer = 40
		Public Const NumberOfJobs As Integer = 20
		''' <summary>
		''' The owner must not be null, because the parameter setup below reads owner.Tools.
		''' </summary>
		Public Sub New(ByVal number As Integer, ByVal owner As MPDevice)
			If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
			_number = number
			' Parameters are numbered 1 to 40 and each carries this operator's number. Only
			' indexes 0 to 15 get a tool, so parameter 1 links to owner.Tools(0) and parameter 16
			' to owner.Tools(15). Parameters 17 to 40 have Tool set to Nothing.
			_parameters = FixedNotifyReadOnlyCollection.Create(Of Parameter)(NumberOfParameters, Function(i) New Parameter(i + 1, _number) With {.Tool = If(i < MPDevice.NumberOfTools, owner.Tools(i), Nothing)})
			' Jobs are numbered 1 to 20.
			_jobs = FixedNotifyReadOnlyCollection.Create(Of Job)(NumberOfJobs, Function(i) New Job(i + 1))
		End Sub
		Public ReadOnly Property Number As Integer
			Get
				Return _number
			End Get
		End Property
		Public ReadOnly Property Parameters As FixedNotifyReadOnlyCollection(Of Parameter)
			Get
				Return _parameters
			End Get
		End Property
		Public ReadOnly Property Jobs As FixedNotifyReadOnlyCollection(Of Job)
			Get
				Return _jobs
			End Get
		End Property
		Private ReadOnly Property IJobItemSource_Parameters As IList(Of Parameter) Implements IJobItemSource.Parameters
			Get
				Return Parameters
			End Get
		End Property
		''' <summary>
		''' Always throws; callers must check HasGroups, which is False here, before reading Groups.
		''' </summary>
		Public ReadOnly Property Groups As IList(Of Group) Implements IJobItemSource.Groups
			Get
				Throw New NotSupportedException("No groups for this source.")
			End Get
		End Property
		Public ReadOnly Property HasGroups As Boolean Implements IJobItemSource.HasGroups
			Get
				Return False
			End Get
		End Property
		Private ReadOnly Property IJobItemSource_Jobs As IList(Of Job) Implements IJobItemSource.Jobs
			Get
				Return _jobs
			End Get
		End Property
		Private ReadOnly _number As Integer
		Private ReadOnly _parameters As FixedNotifyReadOnlyCollection(Of Parameter)
		Private ReadOnly _jobs As FixedNotifyReadOnlyCollection(Of Job)
	End Class
	''' <summary>
	''' PFCS connection settings for four interfaces, each per-interface value held in a fixed
	''' four-slot collection. Changes are reported through ModelBase.
	''' </summary>
	Public NotInheritable Class PfcsSettings
		Inherits ModelBase
		Private Const BlankMachineName As String = "----"
		''' <summary>
		''' Field initializers run before this body, so every fixed collection exists when Reset
		''' writes into it. Reset also sets the scalar values, which would otherwise start at zero
		''' or Nothing.
		''' </summary>
		Public Sub New()
			Reset()
		End Sub
		Public Property ServerAddress As IPAddress
			Get
				Return _serverAddress
			End Get
			Set(value As IPAddress)
				' Compared by reference, so assigning an equal address held in a different
				' IPAddress object still stores it and raises the change. Each Reset call
				' therefore raises ServerAddress.
				If value Is _serverAddress Then Return
				_serverAddress = value
				OnPropertyChanged("ServerAddress")
			End Set
		End Property
		Public ReadOnly Property SolicitedPorts As FixedObservableCollection(Of UShort)
			Get
				Return _solicitedPorts
			End Get
		End Property
		Public ReadOnly Property UnsolicitedPorts As FixedObservableCollection(Of UShort)
			Get
				Return _unsolicitedPorts
			End Get
		End Property
		Public ReadOnly Property SolicitedMachineNames As FixedObservableCollection(Of String)
			Get
				Return _solicitedMachineNames
			End Get
		End Property
		Public ReadOnly Property UnsolicitedMachineNames As FixedObservableCollection(Of String)
			Get
				Return _unsolicitedMachineNames
			End Get
		End Property
		Public Property AckTimeout As TimeSpan
			Get
				Return _ackTimeout
			End Get
			Set(value As TimeSpan)
				If value = _ackTimeout Then Return
				_ackTimeout = value
				OnPropertyChanged("AckTimeout")
			End Set
		End Property
		Public Property KeepAlive As TimeSpan
			Get
				Return _keepAlive
			End Get
			Set(value As TimeSpan)
				If value = _keepAlive Then Return
				_keepAlive = value
				OnPropertyChanged("KeepAlive")
			End Set
		End Property
		Public Property Retries As Byte
			Get
				Return _retries
			End Get
			Set(value As Byte)
				If value = _retries Then Return
				_retries = value
				OnPropertyChanged("Retries")
			End Set
		End Property
		Public ReadOnly Property SolicitedEnabled As FixedObservableCollection(Of Boolean)
			Get
				Return _solicitedEnabled
			End Get
		End Property
		Public ReadOnly Property UnsolicitedEnabled As FixedObservableCollection(Of Boolean)
			Get
				Return _unsolicitedEnabled
			End Get
		End Property
		Public ReadOnly Property SolicitedAuto As FixedObservableCollection(Of Boolean)
			Get
				Return _solicitedAuto
			End Get
		End Property
		Public ReadOnly Property UnsolicitedAuto As FixedObservableCollection(Of Boolean)
			Get
				Return _unsolicitedAuto
			End Get
		End Property
		Public ReadOnly Property StoreResultsAcrossDowntime As FixedObservableCollection(Of Boolean)
			Get
				Return _storeResultsAcrossDowntime
			End Get
		End Property
		Public ReadOnly Property SingleSolicitedName As FixedObservableCollection(Of Boolean)
			Get
				Return _singleSolicitedName
			End Get
		End Property
		Public ReadOnly Property Interface1Names As FixedObservableCollection(Of String)
			Get
				Return _interface1Names
			End Get
		End Property
		Public ReadOnly Property Interface2Names As FixedObservableCollection(Of String)
			Get
				Return _interface2Names
			End Get
		End Property
		Public ReadOnly Property Interface3Names As FixedObservableCollection(Of String)
			Get
				Return _interface3Names
			End Get
		End Property
		Public ReadOnly Property Interface4Names As FixedObservableCollection(Of String)
			Get
				Return _interface4Names
			End Get
		End Property
		''' <summary>
		''' Restores defaults in place: fixed collections are refilled through CopyFrom or indexers
		''' rather than replaced, so anything bound to the collection instances keeps working.
		''' </summary>
		Public Sub Reset()
			ServerAddress = New IPAddress(New Byte() {192, 168, 1, 69})
			' Each interface's solicited port is one below its unsolicited port, for example 16101
			' and 16102 for the first interface.
			SolicitedPorts.CopyFrom(New UShort() {16101, 16103, 16105, 16107})
			UnsolicitedPorts.CopyFrom(New UShort() {16102, 16104, 16106, 16108})
			SolicitedMachineNames.CopyFrom(New String() {BlankMachineName, BlankMachineName, BlankMachineName, BlankMachineName})
			UnsolicitedMachineNames.CopyFrom(New String() {BlankMachineName, BlankMachineName, BlankMachineName, BlankMachineName})
			AckTimeout = TimeSpan.FromSeconds(5.0)
			KeepAlive = TimeSpan.FromSeconds(120.0)
			Retries = 3
			SolicitedEnabled.CopyFrom({False, False, False, False})
			UnsolicitedEnabled.CopyFrom({False, False, False, False})
			SolicitedAuto.CopyFrom({True, True, True, True})
			UnsolicitedAuto.CopyFrom(New Boolean() {True, True, True, True})
			StoreResultsAcrossDowntime.CopyFrom(New Boolean() {True, True, True, True})
			SingleSolicitedName.CopyFrom(New Boolean() {True, True, True, True})
			' Relies on all four name collections having the same length (40 each). Index i gets a
			' two-digit, one-based suffix, so i = 0 gives "I101" and i = 39 gives "I140" in the
			' first collection.
			For i = 0 To _interface1Names.Count - 1
				_interface1Names(i) = String.Format("I1{0:00}", i + 1)
				_interface2Names(i) = String.Format("I2{0:00}", i + 1)
				_interface3Names(i) = String.Format("I3{0:00}", i + 1)
				_interface4Names(i) = String.Format("I4{0:00}", i + 1)
			Next
		End Sub
		''' <summary>
		''' Writes every value into other through its public setters and CopyFrom, so other raises
		''' change notifications and keeps its own collection instances. A null target throws.
		''' </summary>
		Public Sub CopyTo(ByVal other As PfcsSettings)
			If other Is Nothing Then Throw New ArgumentNullException(NameOf(other))
			other.ServerAddress = _serverAddress
			other.SolicitedPorts.CopyFrom(_solicitedPorts)
			other.UnsolicitedPorts.CopyFrom(_unsolicitedPorts)
			other.SolicitedMachineNames.CopyFrom(_solicitedMachineNames)
			other.UnsolicitedMachineNames.CopyFrom(_unsolicitedMachineNames)
			other.AckTimeout = _ackTimeout
			other.KeepAlive = _keepAlive
			other.Retries = _retries
			other.SolicitedEnabled.CopyFrom(_solicitedEnabled)
			other.UnsolicitedEnabled.CopyFrom(_unsolicitedEnabled)
			other.SolicitedAuto.CopyFrom(_solicitedAuto)
			other.UnsolicitedAuto.CopyFrom(_unsolicitedAuto)
			other.StoreResultsAcrossDowntime.CopyFrom(_storeResultsAcrossDowntime)
			other.SingleSolicitedName.CopyFrom(_singleSolicitedName)
			other.Interface1Names.CopyFrom(_interface1Names)
			other.Interface2Names.CopyFrom(_interface2Names)
			other.Interface3Names.CopyFrom(_interface3Names)
			other.Interface4Names.CopyFrom(_interface4Names)
		End Sub
		Private _serverAddress As IPAddress
		''' <summary>
		''' The starting contents fix each collection's length: four entries here, and 40 for the
		''' interface name collections below.
		''' </summary>
		Private ReadOnly _solicitedPorts As New FixedObservableCollection(Of UShort)(New UShort() {16101, 16103, 16105, 16107})
		Private ReadOnly _unsolicitedPorts As New FixedObservableCollection(Of UShort)(New UShort() {16102, 16104, 16106, 16108})
		Private ReadOnly _solicitedMachineNames As New FixedObservableCollection(Of String)(New String() {BlankMachineName, BlankMachineName, BlankMachineName, BlankMachineName})
		Private ReadOnly _unsolicitedMachineNames As New FixedObservableCollection(Of String)(New String() {BlankMachineName, BlankMachineName, BlankMachineName, _
				BlankMachineName})
		Private _ackTimeout As TimeSpan
		Private _keepAlive As TimeSpan
		Private _retries As Byte
		''' <summary>
		''' New Boolean(3) {} gives four entries (indexes 0 to 3), all False.
		''' </summary>
		Private ReadOnly _solicitedEnabled As New FixedObservableCollection(Of Boolean)(New Boolean(3) {})
		Private ReadOnly _unsolicitedEnabled As New FixedObservableCollection(Of Boolean)(New Boolean(3) {})
		Private ReadOnly _solicitedAuto As New FixedObservableCollection(Of Boolean)(New Boolean() {True, True, True, True})
		Private ReadOnly _unsolicitedAuto As New FixedObservableCollection(Of Boolean)(New Boolean() {True, True, True, True})
		Private ReadOnly _storeResultsAcrossDowntime As New FixedObservableCollection(Of Boolean)(New Boolean() {True, True, True, True})
		Private ReadOnly _singleSolicitedName As New FixedObservableCollection(Of Boolean)(New Boolean() {True, True, True, True})
		''' <summary>
		''' New String(39) {} gives 40 entries, all Nothing until Reset fills them with generated
		''' names.
		''' </summary>
		Private ReadOnly _interface1Names As New FixedObservableCollection(Of String)(New String(39) {})
		Private ReadOnly _interface2Names As New FixedObservableCollection(Of String)(New String(39) {})
		Private ReadOnly _interface3Names As New FixedObservableCollection(Of String)(New String(39) {})
		Private ReadOnly _interface4Names As New FixedObservableCollection(Of String)(New String(39) {})
	End Class
	''' <summary>
	''' ToolsNet connection settings: one PIM endpoint and timing values, plus four slots of enable
	''' flags, system numbers and station numbers.
	''' </summary>
	Public NotInheritable Class ToolsNetSettings
		Inherits ModelBase
		Public Sub New()
			Reset()
		End Sub
		Public Property PimAddress As IPAddress
			Get
				Return _pimAddress
			End Get
			Set(value As IPAddress)
				' Compared by value, but a Nothing value skips the check, so assigning Nothing
				' always stores it and raises the change, even when the address is already
				' Nothing.
				If value IsNot Nothing AndAlso value.Equals(_pimAddress) Then Return
				_pimAddress = value
				OnPropertyChanged("PimAddress")
			End Set
		End Property
		Public Property PimPort As UShort
			Get
				Return _pimPort
			End Get
			Set(value As UShort)
				If value = _pimPort Then Return
				_pimPort = value
				OnPropertyChanged("PimPort")
			End Set
		End Property
		Public Property PimRetryInterval As TimeSpan
			Get
				Return _pimRetryInterval
			End Get
			Set(value As TimeSpan)
				If value = _pimRetryInterval Then Return
				' The equality check runs first, then any value over 65535 total seconds throws
				' and leaves the old value. For example, 65535 s is accepted and 65535.5 s is
				' rejected; negative spans are not checked.
				If value.TotalSeconds > UInt16.MaxValue Then Throw New ArgumentOutOfRangeException(NameOf(value), "PIM retry interval must be 65535 seconds or less.")
				_pimRetryInterval = value
				OnPropertyChanged("PimRetryInterval")
			End Set
		End Property
		Public Property ResultTimeout As TimeSpan
			Get
				Return _resultTimeout
			End Get
			Set(value As TimeSpan)
				If value = _resultTimeout Then Return
				' Same limit as PimRetryInterval: TotalSeconds above 65535 throws
				' ArgumentOutOfRangeException and the field keeps its old value.
				If value.TotalSeconds > UInt16.MaxValue Then Throw New ArgumentOutOfRangeException(NameOf(value), "Result timeout must be 65535 seconds or less.")
				_resultTimeout = value
				OnPropertyChanged("ResultTimeout")
			End Set
		End Property
		Public Property KeepAlive As TimeSpan
			Get
				Return _keepAlive
			End Get
			Set(value As TimeSpan)
				If value = _keepAlive Then Return
				' Same 65535-second limit; this KeepAlive is separate from the PfcsSettings one,
				' which has no upper check.
				If value.TotalSeconds > UInt16.MaxValue Then Throw New ArgumentOutOfRangeException(NameOf(value), "Keep alive must be 65535 seconds or less.")
				_keepAlive = value
				OnPropertyChanged("KeepAlive")
			End Set
		End Property
		Public Property SystemType As UInt32
			Get
				Return _systemType
			End Get
			Set(value As UInt32)
				If value = _systemType Then Return
				_systemType = value
				OnPropertyChanged("SystemType")
			End Set
		End Property
		Public ReadOnly Property Enabled As FixedObservableCollection(Of Boolean)
			Get
				Return _enabled
			End Get
		End Property
		Public ReadOnly Property SystemNumbers As FixedObservableCollection(Of UInt32)
			Get
				Return _systemNumbers
			End Get
		End Property
		Public ReadOnly Property StationNumbers As FixedObservableCollection(Of UInt32)
			Get
				Return _stationNumbers
			End Get
		End Property
		Public Property Retries As Byte
			Get
				Return _retries
			End Get
			Set(value As Byte)
				If value = _retries Then Return
				_retries = value
				OnPropertyChanged("Retries")
			End Set
		End Property
		Public Sub Reset()
			' Defaults are applied through the property setters, so each one passes the range
			' checks and raises its change event.
			PimAddress = New IPAddress(New Byte() {192, 168, 1, 66})
			PimPort = 6575
			PimRetryInterval = TimeSpan.FromSeconds(60.0)
			ResultTimeout = TimeSpan.FromSeconds(5.0)
			Retries = 2
			KeepAlive = TimeSpan.FromSeconds(30.0)
			SystemType = &H3UI
			' Clears every enable flag, so each of the four slots starts disabled.
			For i = 0 To Enabled.Count - 1
				Enabled(i) = False
			Next
			For i = 0 To SystemNumbers.Count - 1
				' Numbers slots from one: index 0 gets 1 and index 3 gets 4. The CByte result
				' widens to UInt32 for storage.
				SystemNumbers(i) = CByte(i + 1)
			Next
			For i = 0 To StationNumbers.Count - 1
				StationNumbers(i) = CByte(i + 1)
			Next
		End Sub
		''' <summary>
		''' Copies values one slot at a time through the indexers, with loop bounds taken from this
		''' instance; both instances start with four slots from their field initializers. A null
		''' target throws.
		''' </summary>
		Public Sub CopyTo(ByVal other As ToolsNetSettings)
			If other Is Nothing Then Throw New ArgumentNullException(NameOf(other))
			other.PimAddress = _pimAddress
			other.PimPort = _pimPort
			other.PimRetryInterval = _pimRetryInterval
			other.ResultTimeout = _resultTimeout
			other.Retries = _retries
			other.KeepAlive = _keepAlive
			other.SystemType = _systemType
			For i = 0 To Enabled.Count - 1
				other.Enabled(i) = Enabled(i)
			Next
			For i = 0 To SystemNumbers.Count - 1
				other.SystemNumbers(i) = SystemNumbers(i)
			Next
			For i = 0 To StationNumbers.Count - 1
				other.StationNumbers(i) = StationNumbers(i)
			Next
		End Sub
		Private _pimAddress As IPAddress
		Private _pimPort As UShort
		Private _pimRetryInterval As TimeSpan
		Private _resultTimeout As TimeSpan
		Private _keepAlive As TimeSpan
		Private _systemType As UInt32
		''' <summary>
		''' Four enable slots, all False until Reset or CopyTo writes them.
		''' </summary>
		Private ReadOnly _enabled As New FixedObservableCollection(Of Boolean)(New Boolean(3) {})
		Private ReadOnly _systemNumbers As New FixedObservableCollection(Of UInt32)(New UInt32() {1, 2, 3, 4})
		Private ReadOnly _stationNumbers As New FixedObservableCollection(Of UInt32)(New UInt32() {1, 2, 3, 4})
		Private _retries As Byte
	End Class
End Namespace
