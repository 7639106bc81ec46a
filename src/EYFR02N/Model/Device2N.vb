' Models one device as fixed-size collections of tools, parameters and jobs, plus four settings
' objects, editable I/O field lists and VIN selections, and hands them to shared configurator code
' through the job-item, tools and VIN-selection interfaces. The public constructor requires all
' four settings objects, and the readonly fields never replace them, so Name and Address read the
' current values of the same instances. I/O changes go through UpdateIo, which empties both lists
' and refills them with positions shifted up by one; DefaultIo is one caller. The interface views
' expose the same tool, parameter and job collections, while groups and input tools are always
' empty.
Imports System.Collections.ObjectModel
Imports WELVANEX.Configurator.Model.IO
Imports ZenroRo.Collections

Namespace EYFR02N.Model

    ''' <summary>
    ''' The device model for RF.
    ''' </summary>
    Partial Public NotInheritable Class Device2N
        Inherits Configurator.Model.DeviceBase
        Implements Configurator.Model.IJobItemSource
        Implements Configurator.Model.IToolsSource
        Implements Configurator.Model.IVinSelectionSource

        ' Actual lists of tools, parameters and jobs (data items)
        Private ReadOnly _tools As FixedNotifyReadOnlyCollection(Of Configurator.Model.Tool)
        Private ReadOnly _parameters As FixedNotifyReadOnlyCollection(Of Configurator.Model.Parameter)
        Private ReadOnly _jobs As FixedNotifyReadOnlyCollection(Of Configurator.Model.Job)

        Public Const NumberOfParameters As Integer = 10
        Public Const NumberOfJobs As Integer = 10
        Public Const NumberOfSockets As Integer = 100

        ''' <summary>
        ''' These are assigned only in the public constructor, after its null checks, so none of the
        ''' four is Nothing once that constructor returns; Settings, Name and Address dereference
        ''' them without further checks.
        ''' </summary>
        Private ReadOnly _settings As Configurator.Model.QualifierSettings
        Private ReadOnly _acopSettings As Configurator.Model.AcopSettings
        Private ReadOnly _eipSettings As Configurator.Model.EipSettings
        Private ReadOnly _toolsNetSettings As Configurator.Model.ToolsNetSettings

        Public Sub New(numberOfTools As Integer, settings As Configurator.Model.QualifierSettings, acop As Configurator.Model.AcopSettings, eip As Configurator.Model.EipSettings,
                       toolsNet As Configurator.Model.ToolsNetSettings)
            ' VB requires the chained constructor call to come first, so the tool-count
            ' constructor runs before any argument is checked; a Nothing argument throws only
            ' after it has finished.
            Me.New(numberOfTools)

            If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
            If acop Is Nothing Then Throw New ArgumentNullException(NameOf(acop))
            If eip Is Nothing Then Throw New ArgumentNullException(NameOf(eip))
            If toolsNet Is Nothing Then Throw New ArgumentNullException(NameOf(toolsNet))

            _settings = settings
            _acopSettings = acop
            _eipSettings = eip
            _toolsNetSettings = toolsNet
        End Sub

        ''' <summary>
        ''' Number of tools supported by this device.
        ''' </summary>
        Public ReadOnly Property NumberOfTools As Integer
            Get
                ' Derived from the tool collection's size rather than stored, so it always matches
                ' that collection; InstanceNumberOfTools forwards here.
                Return _tools.Count
            End Get
        End Property

        Public Overrides ReadOnly Property InstanceNumberOfTools As Integer
            Get
                Return NumberOfTools
            End Get
        End Property

        Public ReadOnly Property Tools As FixedNotifyReadOnlyCollection(Of Configurator.Model.Tool)
            Get
                Return _tools
            End Get
        End Property

        Public ReadOnly Property Parameters As FixedNotifyReadOnlyCollection(Of Configurator.Model.Parameter)
            Get
                Return _parameters
            End Get
        End Property

        Public ReadOnly Property Jobs As FixedNotifyReadOnlyCollection(Of Configurator.Model.Job)
            Get
                Return _jobs
            End Get
        End Property

        Public ReadOnly Property Settings As Configurator.Model.QualifierSettings Implements Configurator.Model.IVinSelectionSource.Settings
            Get
                Return _settings
            End Get
        End Property

        Public ReadOnly Property AcopSettings As Configurator.Model.AcopSettings
            Get
                Return _acopSettings
            End Get
        End Property

        Public ReadOnly Property EipSettings As Configurator.Model.EipSettings
            Get
                Return _eipSettings
            End Get
        End Property

        Public ReadOnly Property ToolsNetSettings As Configurator.Model.ToolsNetSettings
            Get
                Return _toolsNetSettings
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

        Public ReadOnly Property VinSelections As ObservableCollection(Of Configurator.Model.VinSelection) Implements Configurator.Model.IVinSelectionSource.VinSelections
            Get
                Return _vinSelections
            End Get
        End Property

        ''' <summary>
        ''' Unlike the fixed data-item collections, these lists change; UpdateIo clears and refills
        ''' the same instances rather than creating new ones.
        ''' </summary>
        Private ReadOnly _inputs As NotifyObservableCollection(Of InputField)
        Private ReadOnly _outputs As ObservableCollection(Of OutputField)
        Private ReadOnly _vinSelections As ObservableCollection(Of Configurator.Model.VinSelection)

        ''' <summary>
        ''' Sets I/O to default ("2-cavity mode").
        ''' </summary>
        Public Sub DefaultIo()
            ' Positions are given from 0 here and UpdateIo adds one. The SuspendTool inputs for
            ' tools 1 and 2 end up at positions 1 and 2 on board 0. The accept/reject outputs for
            ' tool 1 and then tool 2 end up at positions 1 to 4.
            Dim defaultInputs As New List(Of InputField) From {
                                                        New IndexedInputField(InputFieldType.SuspendTool, 1) With {
                                                            .Board = 0,
                                                            .Position = 0
                                                        },
                                                        New IndexedInputField(InputFieldType.SuspendTool, 2) With {
                                                            .Board = 0,
                                                            .Position = 1
                                                        }
                                                       }
            Dim defaultOutputs As New List(Of OutputField) From {
                                                        New IndexedOutputField(OutputFieldType.ToolCycleAccept, 1) With {
                                                            .Board = 0,
                                                            .Position = 0
                                                        },
                                                        New IndexedOutputField(OutputFieldType.ToolCycleReject, 1) With {
                                                            .Board = 0,
                                                            .Position = 1
                                                        },
                                                        New IndexedOutputField(OutputFieldType.ToolCycleAccept, 2) With {
                                                            .Board = 0,
                                                            .Position = 2
                                                        },
                                                        New IndexedOutputField(OutputFieldType.ToolCycleReject, 2) With {
                                                            .Board = 0,
                                                            .Position = 3
                                                        }
                                                       }
            UpdateIo(defaultInputs, defaultOutputs)
        End Sub

        ''' <summary>
        ''' Updates the I/O to the specified ones.
        ''' </summary>
        Public Sub UpdateIo(newInputs As IList(Of InputField), newOutputs As IList(Of OutputField))
            ' Both lists are emptied before either is refilled, so the result holds only the new
            ' fields. An empty argument leaves its list empty, and a Nothing argument throws in
            ' UpdateIoList after the clear has already happened.
            _inputs.Clear()
            _outputs.Clear()
            UpdateIoList(_inputs, newInputs)
            UpdateIoList(_outputs, newOutputs)
        End Sub

        ''' <summary>
        ''' Appends the fields from justRead in their given order, with no duplicate or range check.
        ''' </summary>
        Private Sub UpdateIoList(Of T As IoFieldBase)(toUpdate As IList(Of T),
                                                      justRead As IEnumerable(Of T))
            For Each io As T In justRead
                ' Example: a field arriving with Position 0 is stored with Position 1.
                ' FramSerializer.Write skips fields whose Position is 0, so a field added here is
                ' dropped from the image only if it arrived with Position -1.
                io.Position += 1
                toUpdate.Add(io)
            Next
        End Sub

        Public Overrides ReadOnly Property Address As System.Net.IPEndPoint
            Get
                ' Built anew on each read from the qualifier IP address and the ACOP port, so
                ' later edits to either settings object show up in the next result.
                Return New System.Net.IPEndPoint(Settings.IpAddress, AcopSettings.Port)
            End Get
        End Property

        ''' <inheritdoc />
        Public Overrides ReadOnly Property Name As String
            Get
                Return Settings.Name
            End Get
        End Property

        ''' <summary>
        ''' The explicit interface members are private, so shared configurator code reaches them
        ''' only through the interfaces; this one returns the same collection as Tools.
        ''' </summary>
        Private ReadOnly Property ITS_Tools As IList(Of Configurator.Model.Tool) Implements Configurator.Model.IToolsSource.Tools
            Get
                Return Tools
            End Get
        End Property

        Private ReadOnly Property IJO_Parameters As IList(Of Configurator.Model.Parameter) Implements Configurator.Model.IJobItemSource.Parameters
            Get
                Return _parameters
            End Get
        End Property

        ''' <summary>
        ''' This device has no groups. Each read returns a new empty array, which as an IList is
        ''' fixed-size, and HasGroups reports False to match.
        ''' </summary>
        Private ReadOnly Property IJO_Groups As IList(Of Configurator.Model.Group) Implements Configurator.Model.IJobItemSource.Groups
            Get
                Return {}
            End Get
        End Property

        ''' <summary>
        ''' There are no input tools either; this returns an empty array just like Groups does.
        ''' </summary>
        Private ReadOnly Property ITS_InputTools As IList(Of Configurator.Model.Tool) Implements Configurator.Model.IToolsSource.InputTools
            Get
                Return {}
            End Get
        End Property

        Private ReadOnly Property IJO_HasGroups As Boolean Implements Configurator.Model.IJobItemSource.HasGroups
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property IJO_Jobs As IList(Of Configurator.Model.Job) Implements Configurator.Model.IJobItemSource.Jobs
            Get
                Return _jobs
            End Get
        End Property
    End Class
End Namespace
