Imports System.Collections.ObjectModel
Imports WELVANEX.Configurator.Model.IO
Imports ZenroRo.Collections

Namespace EYFR02N.Model

    Partial Public NotInheritable Class Device2N

        ''' <summary>
        ''' One tool makes an EYFR02_1, any other count an EYFR02_2. Settings start at their
        ''' defaults; parameter n is bound to tool n where that tool exists.
        ''' </summary>
        Public Sub New(numberOfTools As Integer)
            ' Only a count of exactly 1 selects EYFR02_1. Zero, negative and larger counts all
            ' give EYFR02_2.
            MyBase.New(If(numberOfTools = 1, Configurator.Model.DeviceKind.EYFR02_1, Configurator.Model.DeviceKind.EYFR02_2))

            _settings = New Configurator.Model.QualifierSettings()
            _acopSettings = New Configurator.Model.AcopSettings()
            _eipSettings = New Configurator.Model.EipSettings()
            _toolsNetSettings = New Configurator.Model.ToolsNetSettings()

            ' Tool numbers are 1-based: index 0 becomes tool 1. Every tool starts in the
            ' PrimaryRadio group.
            _tools = FixedNotifyReadOnlyCollection.Create(numberOfTools, Function(i) New Configurator.Model.Tool(i + 1, Configurator.Model.ToolGroup.PrimaryRadio))
            ' Each parameter lambda reads _tools(i), so _tools must be assigned before this line.
            ' With 2 tools, parameters 1 and 2 get tools 1 and 2 and the rest get Nothing. The
            ' second constructor argument is 1 for every parameter.
            _parameters = FixedNotifyReadOnlyCollection.Create(NumberOfParameters, Function(i) New Configurator.Model.Parameter(i + 1, 1) With {.Tool = If(i < numberOfTools, _tools(i), Nothing)})
            _jobs = FixedNotifyReadOnlyCollection.Create(NumberOfJobs, Function(i) New Configurator.Model.Job(i + 1))

            _inputs = New NotifyObservableCollection(Of InputField)
            _outputs = New ObservableCollection(Of OutputField)
            _vinSelections = New ObservableCollection(Of Configurator.Model.VinSelection)
        End Sub

    End Class
End Namespace
