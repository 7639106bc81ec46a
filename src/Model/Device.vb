' Models one configurable device that owns fixed-size, numbered collections of tools, input tools,
' parameters, groups and jobs. It also owns six settings objects and the observable input and
' output field lists. The parameterless constructor builds every collection and a default for each
' settings object. The other constructor chains to it and then swaps in settings supplied by the
' caller. The network address combines the IP address from the qualifier settings with the
' AcopSettings port, and the name comes from the qualifier settings. IJobItemSource and
' IToolsSource expose the same collection instances again as plain lists.
Imports System.Collections.ObjectModel
Imports System.Net
Imports ZenroRo.Collections
Imports WELVANEX.Configurator.Model.IO

Namespace Model
    Public NotInheritable Class Device
        Inherits DeviceBase
        Implements IJobItemSource, IToolsSource, IVinSelectionSource

#Region "Members"

        ''' <summary>
        ''' Input tools are numbered after the primary tools, so these two counts together fix the
        ''' tool numbers 1–24.
        ''' </summary>
        Public Const NumberOfTools As Integer = 16
        Public Const NumberOfInputTools As Integer = 8

        ''' <summary>
        ''' Each count is the size of a fixed collection built once in the constructor, with item
        ''' numbers running from 1 to the count.
        ''' </summary>
        Public Const NumberOfParameters As Integer = 100
        Public Const NumberOfGroups As Integer = 100
        Public Const NumberOfJobs As Integer = 100

        Public Const NumberOfSockets As Integer = 100

        ''' <summary>
        ''' Created once in the parameterless constructor. Callers get these same instances through
        ''' the properties and interface members.
        ''' </summary>
        Private ReadOnly _tools As FixedNotifyReadOnlyCollection(Of Tool)
        Private ReadOnly _inputTools As FixedNotifyReadOnlyCollection(Of Tool)

        Private ReadOnly _parameters As FixedNotifyReadOnlyCollection(Of Parameter)
        Private ReadOnly _groups As FixedNotifyReadOnlyCollection(Of Group)
        Private ReadOnly _jobs As FixedNotifyReadOnlyCollection(Of Job)

        ''' <summary>
        ''' These fields are ReadOnly, yet they are assigned twice when the second constructor is
        ''' used: first the defaults, then the caller's objects.
        ''' </summary>
        Private ReadOnly _settings As QualifierSettings
        Private ReadOnly _acopSettings As AcopSettings
        Private ReadOnly _eipSettings As EipSettings
        Private ReadOnly _toolsNetSettings As ToolsNetSettings
        Private ReadOnly _pfcsSettings As PfcsSettings
        Private ReadOnly _profinetSettings As ProfinetSettings

        ''' <summary>
        ''' UpdateIo empties and refills these lists but never replaces them, so anything holding
        ''' these instances sees the new contents.
        ''' </summary>
        Private ReadOnly _inputs As NotifyObservableCollection(Of InputField)
        Private ReadOnly _outputs As ObservableCollection(Of OutputField)

        Private ReadOnly _vinSelections As ObservableCollection(Of VinSelection)

#End Region

#Region "Constructors"

        Public Sub New()
            MyBase.New(DeviceKind.WELVANEX)

            _settings = New QualifierSettings
            _acopSettings = New AcopSettings()
            _eipSettings = New EipSettings
            _toolsNetSettings = New ToolsNetSettings()
            _pfcsSettings = New PfcsSettings
            _profinetSettings = New ProfinetSettings

            ' Index i becomes tool number i + 1, so the primary tools are numbered 1–16.
            _tools = FixedNotifyReadOnlyCollection.Create(NumberOfTools, Function(i) New Tool(i + 1, ToolGroup.PrimaryRadio))
            ' Input tools continue the numbering: i = 0 gives 0 + 1 + 16 = 17, and i = 7 gives 24.
            _inputTools = FixedNotifyReadOnlyCollection.Create(NumberOfInputTools, Function(i) New Tool(i + 1 + NumberOfTools, ToolGroup.Input))
            ' Parameter i + 1 starts linked to Tools(i) for i below 16, so parameters 1–16 get
            ' tools 1–16 and parameters 17–100 get none. This line reads Tools, so _tools must
            ' already be built.
            _parameters = FixedNotifyReadOnlyCollection.Create(NumberOfParameters, Function(i) New Parameter(i + 1, 1) With {.Tool = If(i < NumberOfTools, Tools(i), Nothing)})
            _groups = FixedNotifyReadOnlyCollection.Create(NumberOfGroups, Function(i) New Group(i + 1))
            _jobs = FixedNotifyReadOnlyCollection.Create(NumberOfJobs, Function(i) New Job(i + 1))

            _inputs = New NotifyObservableCollection(Of InputField)
            _outputs = New ObservableCollection(Of OutputField)
            _vinSelections = New ObservableCollection(Of VinSelection)

        End Sub

        ''' <summary>
        ''' Me.New runs first, so all collections and default settings exist before the null checks.
        ''' A null argument throws after that work. On success the defaults are dropped, and the
        ''' given objects are held by reference.
        ''' </summary>
        Public Sub New(settings As QualifierSettings, acop As AcopSettings, eip As EipSettings, toolsNet As ToolsNetSettings, pfcs As PfcsSettings, profinet As ProfinetSettings)
            Me.New
            If settings Is Nothing Then Throw New ArgumentNullException("settings")
            If acop Is Nothing Then Throw New ArgumentNullException("acop")
            If eip Is Nothing Then Throw New ArgumentNullException("eip")
            If toolsNet Is Nothing Then Throw New ArgumentNullException("toolsNet")
            If pfcs Is Nothing Then Throw New ArgumentNullException("pfcs")
            If profinet Is Nothing Then Throw New ArgumentNullException("profinet")

            _settings = settings
            _acopSettings = acop
            _eipSettings = eip
            _toolsNetSettings = toolsNet
            _pfcsSettings = pfcs
            _profinetSettings = profinet
        End Sub

#End Region

#Region "Properties"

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

        Public ReadOnly Property Parameters As FixedNotifyReadOnlyCollection(Of Parameter)
            Get
                Return _parameters
            End Get
        End Property

        Public ReadOnly Property Groups As FixedNotifyReadOnlyCollection(Of Group)
            Get
                Return _groups
            End Get
        End Property

        Public ReadOnly Property Jobs As FixedNotifyReadOnlyCollection(Of Job)
            Get
                Return _jobs
            End Get
        End Property

        Public ReadOnly Property Settings As QualifierSettings Implements IVinSelectionSource.Settings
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

        Public ReadOnly Property VinSelections As ObservableCollection(Of VinSelection) Implements IVinSelectionSource.VinSelections
            Get
                Return _vinSelections
            End Get
        End Property

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Both lists are cleared before either is refilled. If newOutputs is Nothing, the For Each
        ''' in UpdateIoList throws after the inputs were already replaced, which leaves Outputs
        ''' empty.
        ''' </summary>
        Public Sub UpdateIo(newInputs As IList(Of InputField), newOutputs As IList(Of OutputField))
            _inputs.Clear()
            _outputs.Clear()

            UpdateIoList(_inputs, newInputs)
            UpdateIoList(_outputs, newOutputs)
        End Sub

        ''' <summary>
        ''' Adds the caller's own field objects and increments each Position in place, so a position
        ''' read as 0 becomes 1. Passing the same objects again raises their Position again, so each
        ''' call needs freshly read fields.
        ''' </summary>
        Private Sub UpdateIoList(Of T As IoFieldBase)(toUpdate As IList(Of T), justRead As IEnumerable(Of T))
            For Each field In justRead
                field.Position += 1
                toUpdate.Add(field)
            Next
        End Sub

#End Region

#Region "DeviceBase Overrides"

        ''' <summary>
        ''' Builds a new endpoint on every read from the current IP address and the AcopSettings
        ''' port. With the default port, the endpoint's port is 4545.
        ''' </summary>
        Public Overrides ReadOnly Property Address As IPEndPoint
            Get
                Return New IPEndPoint(Settings.IpAddress, AcopSettings.Port)
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                Return Settings.Name
            End Get
        End Property

#End Region

#Region "IJobItemSource Implementation"

        ''' <summary>
        ''' The explicit interface members return the same collections as the public properties,
        ''' typed as IList, so both views share the same items.
        ''' </summary>
        Private ReadOnly Property IJobItemSource_Parameters As IList(Of Parameter) Implements IJobItemSource.Parameters
            Get
                Return Parameters
            End Get
        End Property

        ''' <summary>
        ''' This device always reports that it has groups, backed by the 100 groups built in the
        ''' constructor.
        ''' </summary>
        Public ReadOnly Property HasGroups As Boolean Implements IJobItemSource.HasGroups
            Get
                Return True
            End Get
        End Property

        Private ReadOnly Property IJobItemSource_Groups As IList(Of Group) Implements IJobItemSource.Groups
            Get
                Return _groups
            End Get
        End Property

        Private ReadOnly Property IJobItemSource_Jobs As IList(Of Job) Implements IJobItemSource.Jobs
            Get
                Return _jobs
            End Get
        End Property

#End Region

#Region "IToolsSource Implementation"

        ''' <summary>
        ''' These are the same instances as Tools and InputTools, so the interface sees primary and
        ''' input tools as two separate lists.
        ''' </summary>
        Private ReadOnly Property IToolsSource_Tools As IList(Of Tool) Implements IToolsSource.Tools
            Get
                Return Tools
            End Get
        End Property

        Private ReadOnly Property IToolsSource_InputTools As IList(Of Tool) Implements IToolsSource.InputTools
            Get
                Return InputTools
            End Get
        End Property

#End Region

    End Class
End Namespace
