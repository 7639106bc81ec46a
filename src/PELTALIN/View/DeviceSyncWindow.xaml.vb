' Lets the user pick tools, input tools, qualifier settings, I/O configuration and per-operator
' parameters and jobs, then reads them from or writes them to the connected device behind a modal
' progress window. SyncSelected splits the choices into four lists, one per operator, validates
' them before a write, and chains one RCP operation per operator so that progress runs from 0 to
' the total item count. A read goes into a cloned device first, and the collected results are
' copied into the current device only after the whole read completes. SyncItem names what to
' transfer and SyncItemData carries what was read. SyncReadOperation and SyncWriteOperation run
' the items one by one and gather command failures.
Imports System.Reactive
Imports System.Reactive.Linq
Imports System.Threading
Imports System.Windows
Imports ZenroRo
Imports ZenroRo.Extensions
Imports ZenroRo.Reactive.Communication
Imports WELVANEX.Configurator.PELTALIN.Model
Imports WELVANEX.Configurator.PELTALIN.RCP
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.Model.Flash.IO
Imports WELVANEX.Configurator.RCP
Imports WELVANEX.Configurator.View
Imports WELVANEX.Configurator.ViewModel

Namespace PELTALIN.View
Partial Friend NotInheritable Class DeviceSyncWindow

    Public Sub New(ByVal viewModel As DeviceSyncViewModel)
        If viewModel Is Nothing Then
            Throw New ArgumentNullException(NameOf(viewModel))
        End If

        InitializeComponent()
        ' DataContext drives the XAML bindings, and the same view model is kept in _vm for the
        ' Direction checks in SyncSelected.
        DataContext = viewModel
        _vm = viewModel
    End Sub

    ''' <summary>
    ''' The running application cast to the configurator's own Application type, which supplies the
    ''' current device, its device context and the PerformOperation call used by the sync.
    ''' </summary>
    Private ReadOnly _app As Application = CType(System.Windows.Application.Current, Application)

    Private ReadOnly _vm As DeviceSyncViewModel

    ''' <summary>
    ''' Sets every range selector to all and ticks both check boxes. ClearAll below is its exact
    ''' inverse, so a new selector must be added to both and to SyncSelected.
    ''' </summary>
    Private Sub SelectAll(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ansTools.IsAll = True
        ansInputTools.IsAll = True
        ansParameters1.IsAll = True
        ansJobs1.IsAll = True
        ansParameters2.IsAll = True
        ansJobs2.IsAll = True
        ansParameters3.IsAll = True
        ansJobs3.IsAll = True
        ansParameters4.IsAll = True
        ansJobs4.IsAll = True
        chkQualStatus.IsChecked = True
        chkIoConfig.IsChecked = True
    End Sub

    Private Sub ClearAll(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ansTools.IsNone = True
        ansInputTools.IsNone = True
        ansParameters1.IsNone = True
        ansJobs1.IsNone = True
        ansParameters2.IsNone = True
        ansJobs2.IsNone = True
        ansParameters3.IsNone = True
        ansJobs3.IsNone = True
        ansParameters4.IsNone = True
        ansJobs4.IsNone = True
        chkQualStatus.IsChecked = False
        chkIoConfig.IsChecked = False
    End Sub

    ''' <summary>
    ''' The dialog closes with a positive result only when SyncSelected reports that a sync ran and
    ''' its progress window returned True. After a validation failure or an empty selection it stays
    ''' open.
    ''' </summary>
    Private Sub CloseDialog(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If SyncSelected() Then
            DialogResult = True
            Close()
        End If
    End Sub

    Private Sub CancelDialog(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    ''' <summary>
    ''' Builds the item lists from the selectors, validates them for a write, runs the transfer in a
    ''' modal ProgressWindow and returns that window's dialog result. Returns False without
    ''' transferring when the current device is not an MPDevice, a selector can't produce indices,
    ''' nothing is selected, or validation fails.
    ''' </summary>
    Private Function SyncSelected() As Boolean
        Dim device = TryCast(_app.CurrentDevice, MPDevice)
        If device Is Nothing Then
            Return False
        End If

        ' One list per operator. Operator 1's list also carries the device-wide items (qualifier
        ' settings, I/O, tools and input tools), while lists 2 to 4 hold only that operator's
        ' parameters and jobs.
        Dim items As New List(Of SyncItem)
        Dim items2 As New List(Of SyncItem)
        Dim items3 As New List(Of SyncItem)
        Dim items4 As New List(Of SyncItem)
        If chkQualStatus.IsChecked Then
            ' A qualifier XbeeChannel of zero is taken to mean the settings were never read from
            ' the device, so writing them is refused with a warning.
            If _vm.Direction = SyncDirection.Write AndAlso device.Settings.XbeeChannel = 0 Then
                MessageBox.Show("You must read the qualifier settings before they can be written.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                Return False
            End If
            items.Add(SyncItem.MakeQualifierSettings())
        End If
        ' Remembered so that the restart prompt appears after a write that included the I/O
        ' configuration.
        Dim hasIo = False
        If chkIoConfig.IsChecked Then
            items.Add(SyncItem.MakeIo())
            hasIo = True
        End If

        ' Fixes the order inside operator 1's list: qualifier and I/O first, then tools, input
        ' tools, parameters and jobs. In a read, ReadParameterOperation receives the device that
        ' already holds the tools read earlier in the list.
        Try
            items.AddRange(ansTools.GetIndices().Select(AddressOf SyncItem.MakeTool).Concat(ansInputTools.GetIndices().Select(AddressOf SyncItem.MakeInputTool)).Concat(ansParameters1.GetIndices().Select(AddressOf SyncItem.MakeParameter)).Concat(ansJobs1.GetIndices().Select(AddressOf SyncItem.MakeJob)))
            items2.AddRange(ansParameters2.GetIndices().Select(AddressOf SyncItem.MakeParameter).Concat(ansJobs2.GetIndices().Select(AddressOf SyncItem.MakeJob)))
            items3.AddRange(ansParameters3.GetIndices().Select(AddressOf SyncItem.MakeParameter).Concat(ansJobs3.GetIndices().Select(AddressOf SyncItem.MakeJob)))
            items4.AddRange(ansParameters4.GetIndices().Select(AddressOf SyncItem.MakeParameter).Concat(ansJobs4.GetIndices().Select(AddressOf SyncItem.MakeJob)))
        Catch ex As InvalidOperationException
            Return False
        End Try

        ' The total becomes the progress window's maximum, and each item moves progress by one.
        Dim count = items.Count + items2.Count + items3.Count + items4.Count
        ' With nothing selected, nothing runs and the dialog stays open.
        If count = 0 Then
            Return False
        End If

        Dim vm As ProgressViewModel = Nothing
        If _vm.Direction = SyncDirection.Write Then
            ' Validation runs on the current device before anything is sent. Each list is checked
            ' against its own operator number, so parameter and job numbers resolve within the
            ' right operator.
            Dim haveError = OperatorHaveError(items, device, 1).Concat(OperatorHaveError(items2, device, 2)).Concat(OperatorHaveError(items3, device, 3)).Concat(OperatorHaveError(items4, device, 4)).ToList()
            If haveError.Count > 0 Then
                ' Builds one line per kind of failing item. For example, failing tools 2 and 5 and
                ' job 3 give "Tool 2, 5" and "Job 3" under the heading.
                Dim errorLines As New List(Of String)
                errorLines.Add("Could not sync because some items have invalid data:")

                Dim toolNumbers = SyncItemHelper.Tools(haveError).ToList()
                If toolNumbers.Count > 0 Then
                    errorLines.Add($"Tool {String.Join(", ", toolNumbers)}")
                End If

                Dim inputToolNumbers = SyncItemHelper.InputTools(haveError).ToList()
                If inputToolNumbers.Count > 0 Then
                    errorLines.Add($"Input Tool {String.Join(", ", inputToolNumbers)}")
                End If

                Dim parameterNumbers = SyncItemHelper.Parameters(haveError).ToList()
                If parameterNumbers.Count > 0 Then
                    errorLines.Add($"Parameter {String.Join(", ", parameterNumbers)}")
                End If

                Dim jobNumbers = SyncItemHelper.Jobs(haveError).ToList()
                If jobNumbers.Count > 0 Then
                    errorLines.Add($"Job {String.Join(", ", jobNumbers)}")
                End If

                ' The qualifier item has no number to list above, so its failure shows up through
                ' these section names. They are checked on the device directly, when that item is
                ' selected.
                If haveError.Contains(SyncItem.MakeQualifierSettings()) Then
                    If device.Settings.HasError Then
                        errorLines.Add("General Settings")
                    End If
                    If device.AcopSettings.HasError Then
                        errorLines.Add("ACOP Settings")
                    End If
                    If device.ToolsNetSettings.HasError Then
                        errorLines.Add("ToolsNet Settings")
                    End If
                    If device.EipSettings.HasError Then
                        errorLines.Add("EtherNet/IP Settings")
                    End If
                    If device.ProfinetSettings.HasError Then
                        errorLines.Add("Profinet Settings")
                    End If
                End If
                Dim errorMessage = String.Join(Environment.NewLine, errorLines)
                MessageBox.Show(errorMessage, PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                Return False
            End If

            ' Wraps one operator's write in Defer, so its SyncWriteOperation is created and
            ' started only when Concat reaches it, after the previous operator has completed. The
            ' progress index it reports is zero-based within its own list and is shifted by
            ' offset.
            Dim runOperator = New Func(Of IList(Of SyncItem), Integer, Integer, IObservable(Of Tuple(Of Integer, String)))(
                    Function(operatorItems, opNum, offset)
                        Return Observable.Defer(Function()
                                                    Return _app.PerformOperation(Of Tuple(Of Integer, String))(opNum, New SyncWriteOperation(_app.CurrentDeviceContext, operatorItems, device, device.Operators(opNum - 1))).Select(Function(os) Tuple.Create(AdjustProgress(os.Item1, offset), os.Item2))
                                                End Function)
                    End Function)
            ' Each offset is the count of all earlier lists. With 4 items for operator 1 and 3 for
            ' operator 2, operator 2's first item reports 0 + 4 = 4, and operator 3 starts at 7.
            Dim op = runOperator(items, 1, 0).Concat(runOperator(items2, 2, items.Count)).Concat(runOperator(items3, 3, items.Count + items2.Count)).Concat(runOperator(items4, 4, items.Count + items2.Count + items3.Count))
            ' The completion handler runs only when all four operators finish without an error, so
            ' the restart prompt is not shown after a failed write.
            Dim operation = op.Do(Sub(v As Tuple(Of Integer, String))
                                  End Sub, Sub(ex As Exception)
                                           End Sub, Sub()
                                                        If hasIo Then
                                                            MessageBox.Show(String.Format(My.Resources.RestartPrompt, "Device sync complete."), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                                                        End If
                                                    End Sub) _
                        .Concat(Observable.Defer(Function()
                                                     ' True only when operator 1's list contains the
                                                     ' qualifier settings item, the one case whose
                                                     ' selector returns True. The device address is then
                                                     ' refreshed, because those settings were just
                                                     ' written. Being deferred and appended after the
                                                     ' writes, this runs only once they all completed.
                                                     Dim updated = items.Any(Function(si As SyncItem) As Boolean
                                                                                 Return si.Switch(Function(t As Integer) False, Function(p As Integer) False, Function(j As Integer) False, Function() True, Function() False, Function(i As Integer) False, Function() False)
                                                                             End Function)
                                                     If updated Then
                                                         _app.RefreshCurrentDeviceAddress()
                                                     End If

                                                     ' Adds no progress values; the deferred block exists
                                                     ' only for the side effect above.
                                                     Return Observable.Empty(Of Tuple(Of Integer, String))()
                                                 End Function))
            vm = New ProgressViewModel(operation)
            vm.Title = "Writing device data"
        Else
            ' The read lands in a copy of the current device, so the current device stays
            ' untouched until the whole read has completed.
            Dim readDevice = CloneCurrentDevice()
            ' Collects (operator number, read data) pairs in arrival order for CopyToCurrent.
            Dim data As New List(Of Tuple(Of Integer, SyncItemData))
            ' Works like the write path, but each read yields one of two values: a progress tuple
            ' (left), shifted by the offset, or read data (right), tagged with the 1-based
            ' operator number it belongs to.
            Dim runOperator = New Func(Of IList(Of SyncItem), Integer, Integer, IObservable(Of ZenroRo.Either(Of Tuple(Of Integer, String), Tuple(Of Integer, SyncItemData))))(
                Function(operatorItems, opNum, offset)
                    Return Observable.Defer(Function()
                                                Return SelectEither(_app.PerformOperation(Of ZenroRo.Either(Of Tuple(Of Integer, String), SyncItemData))(opNum, New SyncReadOperation(_app.CurrentDeviceContext, operatorItems, readDevice, readDevice.Operators(opNum - 1))), Function(os As Tuple(Of Integer, String)) Tuple.Create(AdjustProgress(os.Item1, offset), os.Item2), Function(sid As SyncItemData) Tuple.Create(opNum, sid))
                                            End Function)
                End Function)
            ' Publish().RefCount() shares one run of the chained reads between the progress side
            ' and the data collector, so the device is not read twice.
            Dim operation = runOperator(items, 1, 0).Concat(runOperator(items2, 2, items.Count)).Concat(runOperator(items3, 3, items.Count + items2.Count)).Concat(runOperator(items4, 4, items.Count + items2.Count + items3.Count)).Publish().RefCount()
            ' Only the left values, which carry progress, drive the progress window.
            vm = New ProgressViewModel(operation.Left())
            vm.Title = "Reading device data"
            ' Read results are applied in the completion handler, so a read that ends in an error
            ' copies nothing into the current device.
            vm.Operation = operation.Right().Subscribe(Sub(value As Tuple(Of Integer, SyncItemData))
                                                           data.Add(value)
                                                       End Sub, Sub(ex As Exception)
                                                                End Sub, Sub()
                                                                             CopyToCurrent(data)
                                                                         End Sub)
        End If
        ' Progress covers all four operators' items as one range from 0 to count.
        vm.MinProgress = 0
        vm.MaxProgress = count

        Dim view As New ProgressWindow(vm) With {.Owner = Me}
        ' Blocks until the progress window closes, and its result decides whether the sync dialog
        ' itself closes.
        Return view.ShowDialog().Value
    End Function

    ''' <summary>
    ''' Returns the items whose data on the current device has errors, turning 1-based numbers into
    ''' list indices. Parameters and jobs are looked up in the given operator, while tools and
    ''' settings are device-wide. I/O and VIN selection items never count as errors.
    ''' </summary>
    Private Function OperatorHaveError(ByVal items As IEnumerable(Of SyncItem), ByVal device As MPDevice, ByVal operatorNumber As Integer) As IEnumerable(Of SyncItem)
        Return items.Where(Function(i As SyncItem) As Boolean
                               ' Input tools are indexed with it - 17, so input tool 17 is checked
                               ' against slot 0. The qualifier case checks the same five settings
                               ' groups that the error message lists for it.
                               Return i.Switch(Function(t As Integer) device.Tools(t - 1).HasError,
                                               Function(p As Integer) As Boolean
                                                   Dim param = device.Operators(operatorNumber - 1).Parameters(p - 1)
                                                   ' A parameter fails when either itself or its Info
                                                   ' part has an error.
                                                   Return param.HasError OrElse param.Info.HasError
                                               End Function,
                                               Function(j As Integer) device.Operators(operatorNumber - 1).Jobs(j - 1).HasError,
                                               Function() device.Settings.HasError OrElse device.AcopSettings.HasError OrElse device.ToolsNetSettings.HasError OrElse device.EipSettings.HasError OrElse device.ProfinetSettings.HasError,
                                               Function() False,
                                               Function(it As Integer) device.InputTools(it - 17).HasError,
                                               Function() False)
                           End Function)
    End Function

    ''' <summary>
    ''' Maps each side of an Either with its own selector and keeps the side, so a left stays left
    ''' and a right stays right.
    ''' </summary>
    Private Function SelectEither(Of TLeft, TRight, TLeftResult, TRightResult)(ByVal source As IObservable(Of ZenroRo.Either(Of TLeft, TRight)), ByVal leftSelector As Func(Of TLeft, TLeftResult), ByVal rightSelector As Func(Of TRight, TRightResult)) As IObservable(Of ZenroRo.Either(Of TLeftResult, TRightResult))
        Return source.Select(Function(e As ZenroRo.Either(Of TLeft, TRight))
                                 Return e.Switch(Function(l As TLeft) ZenroRo.Either(Of TLeftResult, TRightResult).Left(leftSelector(l)), Function(r As TRight) ZenroRo.Either(Of TLeftResult, TRightResult).Right(rightSelector(r)))
                             End Function)
    End Function

    ''' <summary>
    ''' Turns an operator-local progress index into a position in the overall range. For example,
    ''' index 2 with offset 5 gives 7.
    ''' </summary>
    Private Function AdjustProgress(ByVal reported As Integer, ByVal countOffset As Integer) As Integer
        Return reported + countOffset
    End Function

    ''' <summary>
    ''' Applies read data to the current device in the order it arrived. Item1 of each entry is the
    ''' 1-based operator number used for parameters and jobs. Tools, input tools, settings, I/O and
    ''' VIN selections are device-wide.
    ''' </summary>
    Private Sub CopyToCurrent(ByVal items As IEnumerable(Of Tuple(Of Integer, SyncItemData)))
        Dim device = DirectCast(_app.CurrentDevice, MPDevice)
        For Each item In items
            item.Item2.Switch(Sub(t As Tool)
                                  t.CopyTo(device.Tools(t.Number - 1))
                              End Sub,
                              Sub(p As Parameter)
                                  ' The read parameter's tool belongs to the read device, so it is
                                  ' swapped for the current device's tool with the same number.
                                  ' Numbers above NumberOfTools come from the input tools, so
                                  ' NumberOfTools + 1 maps to input tool slot 0.
                                  If p.Tool IsNot Nothing Then
                                      If p.Tool.Number > MPDevice.NumberOfTools Then
                                          p.SwapTool(device.InputTools(p.Tool.Number - 1 - MPDevice.NumberOfTools))
                                      Else
                                          p.SwapTool(device.Tools(p.Tool.Number - 1))
                                      End If
                                  End If
                                  p.CopyTo(device.Operators(item.Item1 - 1).Parameters(p.Number - 1))
                              End Sub,
                              Sub(j As Job)
                                  ' Steps point at parameters of the read device. Each step is
                                  ' rebound to the current device's parameter with the same number
                                  ' in the same operator before the job is copied.
                                  For Each jobStep In j.Steps
                                      If jobStep.Item IsNot Nothing Then
                                          jobStep.Item = device.Operators(item.Item1 - 1).Parameters(jobStep.Item.Number - 1)
                                      End If
                                  Next
                                  j.CopyTo(device.Operators(item.Item1 - 1).Jobs(j.Number - 1))
                              End Sub,
                              Sub(q As PELTALIN.Model.ControllerSettings)
                                  q.Qualifier.CopyTo(device.Settings)
                                  q.Acop.CopyTo(device.AcopSettings)
                                  q.Eip.CopyTo(device.EipSettings)
                                  q.ToolsNet.CopyTo(device.ToolsNetSettings)
                                  q.Pfcs.CopyTo(device.PfcsSettings)
                                  q.Profinet.CopyTo(device.ProfinetSettings)
                              End Sub,
                              Sub(io As IoFile)
                                  ' An I/O file with no inputs and no outputs leaves the device's
                                  ' I/O unchanged.
                                  If io.Inputs.Count <> 0 OrElse io.Outputs.Count <> 0 Then
                                      device.UpdateIo(io.Inputs, io.Outputs)
                                  End If
                              End Sub,
                              Sub(it As Tool)
                                  it.CopyTo(device.InputTools(it.Number - MPDevice.NumberOfTools - 1))
                              End Sub,
                              Sub(vinData As Tuple(Of VinSelectionSettings, ICollection(Of VinSelection)))
                                  ' VIN selection data updates the qualifier settings and replaces
                                  ' the whole VIN selection list rather than merging into it.
                                  vinData.Item1.UpdateQualifierSettings(device.Settings)
                                  device.VinSelections.Clear()
                                  For Each selection In vinData.Item2
                                      device.VinSelections.Add(selection)
                                  Next
                              End Sub)
        Next
    End Sub

    ''' <summary>
    ''' Builds a fresh MPDevice holding copies of the current device's tools, input tools, every
    ''' operator's parameters and jobs, and six settings groups. Each is copied into the slot given
    ''' by its 1-based number. Returns Nothing when the current device is not an MPDevice.
    ''' </summary>
    Private Function CloneCurrentDevice() As MPDevice
        Dim current = TryCast(_app.CurrentDevice, MPDevice)
        If current Is Nothing Then
            Return Nothing
        End If

        Dim clone As New MPDevice()
        For Each sourceTool In current.Tools
            sourceTool.CopyTo(clone.Tools(sourceTool.Number - 1))
        Next
        For Each sourceInputTool In current.InputTools
            ' Input tool numbers continue after the regular tools, so the slot is Number - 1 -
            ' NumberOfTools.
            sourceInputTool.CopyTo(clone.InputTools(sourceInputTool.Number - 1 - MPDevice.NumberOfTools))
        Next
        For Each sourceOperator In current.Operators
            For Each sourceParameter In sourceOperator.Parameters
                sourceParameter.CopyTo(clone.Operators(sourceOperator.Number - 1).Parameters(sourceParameter.Number - 1))
            Next
            For Each sourceJob In sourceOperator.Jobs
                sourceJob.CopyTo(clone.Operators(sourceOperator.Number - 1).Jobs(sourceJob.Number - 1))
            Next
        Next
        current.Settings.CopyTo(clone.Settings)
        current.AcopSettings.CopyTo(clone.AcopSettings)
        current.EipSettings.CopyTo(clone.EipSettings)
        current.ToolsNetSettings.CopyTo(clone.ToolsNetSettings)
        current.PfcsSettings.CopyTo(clone.PfcsSettings)
        current.ProfinetSettings.CopyTo(clone.ProfinetSettings)
        Return clone
    End Function

    ''' <summary>
    ''' Names one thing to transfer: a numbered tool, parameter, job or input tool, or one of the
    ''' single qualifier-settings, I/O and VIN-selection cases. The private constructor limits the
    ''' cases to the nested classes, and callers tell the cases apart only through Switch.
    ''' </summary>
    Private MustInherit Class SyncItem
        Private NotInheritable Class Tool
            Inherits SyncItem

            Public ReadOnly Property Number As Integer

            Public Sub New(ByVal number As Integer)
                Me.Number = number
            End Sub
        End Class

        Private NotInheritable Class Parameter
            Inherits SyncItem

            Public ReadOnly Property Number As Integer

            Public Sub New(ByVal number As Integer)
                Me.Number = number
            End Sub
        End Class

        Private NotInheritable Class Job
            Inherits SyncItem

            Public ReadOnly Property Number As Integer

            Public Sub New(ByVal number As Integer)
                Me.Number = number
            End Sub
        End Class

        Private NotInheritable Class QualifierSettings
            Inherits SyncItem

            ''' <summary>
            ''' A single shared instance, so reference comparison works. The Contains check on
            ''' failing items in SyncSelected relies on this.
            ''' </summary>
            Public Shared ReadOnly Property Instance As New QualifierSettings

            Private Sub New()
            End Sub
        End Class

        Private NotInheritable Class Io
            Inherits SyncItem

            Public Shared ReadOnly Property Instance As New Io

            Private Sub New()
            End Sub
        End Class

        Private NotInheritable Class InputTool
            Inherits SyncItem

            Public ReadOnly Property Number As Integer

            Public Sub New(ByVal number As Integer)
                Me.Number = number
            End Sub
        End Class

        Private NotInheritable Class VinSelections
            Inherits SyncItem

            Public Shared ReadOnly Property Instance As New VinSelections

            Private Sub New()
            End Sub
        End Class

        Private Sub New()
        End Sub

        Public Shared Function MakeTool(ByVal number As Integer) As SyncItem
            Return New Tool(number)
        End Function

        Public Shared Function MakeParameter(ByVal number As Integer) As SyncItem
            Return New Parameter(number)
        End Function

        Public Shared Function MakeJob(ByVal number As Integer) As SyncItem
            Return New Job(number)
        End Function

        Public Shared Function MakeQualifierSettings() As SyncItem
            Return QualifierSettings.Instance
        End Function

        Public Shared Function MakeIo() As SyncItem
            Return Io.Instance
        End Function

        Public Shared Function MakeInputTool(ByVal number As Integer) As SyncItem
            Return New InputTool(number)
        End Function

        Public Shared Function MakeVinSelections() As SyncItem
            Return VinSelections.Instance
        End Function

        ''' <summary>
        ''' Calls the handler for the runtime case, passing the item's number where it has one. The
        ''' type checks run in a fixed order, and any other subtype throws
        ''' InvalidOperationException. Every caller must supply all seven handlers, so adding a case
        ''' means touching each use.
        ''' </summary>
        Public Function [Switch](Of T)(ByVal tool As Func(Of Integer, T), ByVal parameter As Func(Of Integer, T), ByVal job As Func(Of Integer, T), ByVal qualifierSettings As Func(Of T), ByVal io As Func(Of T), ByVal input As Func(Of Integer, T), ByVal vins As Func(Of T)) As T
            Dim toolItem = TryCast(Me, Tool)
            If toolItem IsNot Nothing Then
                Return tool(toolItem.Number)
            End If
            Dim parameterItem = TryCast(Me, Parameter)
            If parameterItem IsNot Nothing Then
                Return parameter(parameterItem.Number)
            End If
            Dim jobItem = TryCast(Me, Job)
            If jobItem IsNot Nothing Then
                Return job(jobItem.Number)
            End If
            If TypeOf Me Is QualifierSettings Then
                Return qualifierSettings()
            End If
            If TypeOf Me Is Io Then
                Return io()
            End If
            Dim inputItem = TryCast(Me, InputTool)
            If inputItem IsNot Nothing Then
                Return input(inputItem.Number)
            End If
            If TypeOf Me Is VinSelections Then
                Return vins()
            End If
            Throw New InvalidOperationException("Unknown SyncItem type.")
        End Function
    End Class

    ''' <summary>
    ''' Carries what a read returned for one item: a model object for tools, parameters, jobs and
    ''' input tools, the combined controller settings, an I/O file, or VIN selection settings with
    ''' their list. Its Switch hands the value to the matching action and throws ArgumentException
    ''' for any other subtype.
    ''' </summary>
    Private MustInherit Class SyncItemData
        Private NotInheritable Class Tool
            Inherits SyncItemData

            Public ReadOnly Property Value As Global.WELVANEX.Configurator.Model.Tool

            Public Sub New(ByVal value As Global.WELVANEX.Configurator.Model.Tool)
                Me.Value = value
            End Sub
        End Class

        Private NotInheritable Class Parameter
            Inherits SyncItemData

            Public ReadOnly Property Value As Global.WELVANEX.Configurator.Model.Parameter

            Public Sub New(ByVal value As Global.WELVANEX.Configurator.Model.Parameter)
                Me.Value = value
            End Sub
        End Class

        Private NotInheritable Class Job
            Inherits SyncItemData

            Public ReadOnly Property Value As Global.WELVANEX.Configurator.Model.Job

            Public Sub New(ByVal value As Global.WELVANEX.Configurator.Model.Job)
                Me.Value = value
            End Sub
        End Class

        Private NotInheritable Class QualifierSettings
            Inherits SyncItemData

            Public ReadOnly Property Value As PELTALIN.Model.ControllerSettings

            Public Sub New(ByVal value As PELTALIN.Model.ControllerSettings)
                Me.Value = value
            End Sub
        End Class

        Private NotInheritable Class Io
            Inherits SyncItemData

            Public ReadOnly Property Data As IoFile

            Public Sub New(ByVal data As IoFile)
                Me.Data = data
            End Sub
        End Class

        Private NotInheritable Class InputTool
            Inherits SyncItemData

            Public ReadOnly Property Value As Global.WELVANEX.Configurator.Model.Tool

            Public Sub New(ByVal value As Global.WELVANEX.Configurator.Model.Tool)
                Me.Value = value
            End Sub
        End Class

        Private NotInheritable Class VinSelection
            Inherits SyncItemData

            Public ReadOnly Property Data As Tuple(Of VinSelectionSettings, ICollection(Of Global.WELVANEX.Configurator.Model.VinSelection))

            Public Sub New(ByVal data As Tuple(Of VinSelectionSettings, ICollection(Of Global.WELVANEX.Configurator.Model.VinSelection)))
                Me.Data = data
            End Sub
        End Class

        Private Sub New()
        End Sub

        Public Shared Function MakeTool(ByVal value As Global.WELVANEX.Configurator.Model.Tool) As SyncItemData
            Return New Tool(value)
        End Function

        Public Shared Function MakeParameter(ByVal value As Global.WELVANEX.Configurator.Model.Parameter) As SyncItemData
            Return New Parameter(value)
        End Function

        Public Shared Function MakeJob(ByVal value As Global.WELVANEX.Configurator.Model.Job) As SyncItemData
            Return New Job(value)
        End Function

        Public Shared Function MakeQualifierSettings(ByVal value As PELTALIN.Model.ControllerSettings) As SyncItemData
            Return New QualifierSettings(value)
        End Function

        Public Shared Function MakeIo(ByVal data As IoFile) As SyncItemData
            Return New Io(data)
        End Function

        Public Shared Function MakeInputTool(ByVal value As Global.WELVANEX.Configurator.Model.Tool) As SyncItemData
            Return New InputTool(value)
        End Function

        Public Shared Function MakeVinSelection(ByVal data As Tuple(Of VinSelectionSettings, ICollection(Of Global.WELVANEX.Configurator.Model.VinSelection))) As SyncItemData
            Return New VinSelection(data)
        End Function

        Public Sub [Switch](ByVal tool As Action(Of Global.WELVANEX.Configurator.Model.Tool), ByVal parameter As Action(Of Global.WELVANEX.Configurator.Model.Parameter), ByVal job As Action(Of Global.WELVANEX.Configurator.Model.Job), ByVal qualifierSettings As Action(Of PELTALIN.Model.ControllerSettings), ByVal io As Action(Of IoFile), ByVal inputTool As Action(Of Global.WELVANEX.Configurator.Model.Tool), ByVal vinSelection As Action(Of Tuple(Of VinSelectionSettings, ICollection(Of Global.WELVANEX.Configurator.Model.VinSelection))))
            Dim t = TryCast(Me, Tool)
            If t IsNot Nothing Then
                tool(t.Value)
                Exit Sub
            End If
            Dim p = TryCast(Me, Parameter)
            If p IsNot Nothing Then
                parameter(p.Value)
                Exit Sub
            End If
            Dim j = TryCast(Me, Job)
            If j IsNot Nothing Then
                job(j.Value)
                Exit Sub
            End If
            Dim q = TryCast(Me, QualifierSettings)
            If q IsNot Nothing Then
                qualifierSettings(q.Value)
                Exit Sub
            End If
            Dim i = TryCast(Me, Io)
            If i IsNot Nothing Then
                io(i.Data)
                Exit Sub
            End If
            Dim it = TryCast(Me, InputTool)
            If it IsNot Nothing Then
                inputTool(it.Value)
                Exit Sub
            End If
            Dim v = TryCast(Me, VinSelection)
            If v IsNot Nothing Then
                vinSelection(v.Data)
                Exit Sub
            End If
            Throw New ArgumentException("Unknown SyncItemData type.")
        End Sub
    End Class

    ''' <summary>
    ''' Reads a list of items for one operator. Tools and input tools are stored into the given
    ''' device, and parameters into the given operator, as they arrive. Each result is also passed
    ''' on as a right value.
    ''' </summary>
    Private NotInheritable Class SyncReadOperation
        Inherits RcpOperation(Of ZenroRo.Either(Of Tuple(Of Integer, String), SyncItemData))

        Private ReadOnly _items As IList(Of SyncItem)

        Private ReadOnly _device As MPDevice

        ''' <summary>
        ''' The operator matching this list's operator number; later job reads receive it.
        ''' </summary>
        Private ReadOnly _operator As [Operator]

        Public Sub New(ByVal context As RcpDeviceContext, ByVal items As IList(Of SyncItem),
                       ByVal device As MPDevice, ByVal [operator] As [Operator])
            MyBase.New(context)
            _items = items
            _device = device
            _operator = [operator]
        End Sub

        Protected Overrides Function Execute(ByVal methods As IProtocolOperationMethods, ByVal cancellationToken As CancellationToken, ByVal progress As Action(Of ZenroRo.Either(Of Tuple(Of Integer, String), SyncItemData))) As Task
            ' Emits a left progress value with the item's zero-based index and a label first, then
            ' runs the deferred read, so the label shows while that item is being read.
            Dim op = _items.Select(Function(si As SyncItem, index As Integer) As IObservable(Of ZenroRo.Either(Of Tuple(Of Integer, String), SyncItemData))
                                       ' Show progress for current item.
                                       Dim left = Observable.Return(ZenroRo.Either(Of Tuple(Of Integer, String), SyncItemData).Left(Tuple.Create(index, GetItemName(si))))
                                       ' Execute the operation.
                                       Dim right = Observable.Defer(Function() ExecuteItemOperation(si, methods))

                                       Return left.Concat(right.Select(Function(d As SyncItemData) ZenroRo.Either(Of Tuple(Of Integer, String), SyncItemData).Right(d)))
                                   End Function)

            ' Its values carry either a value from the item sequences or a caught
            ' RcpCommandFailedException. The Switch below forwards the former to progress and
            ' keeps the latter.
            Dim operation = Observable2.OnErrorResumeNext(Of ZenroRo.Either(Of Tuple(Of Integer, String), SyncItemData), RcpCommandFailedException)(op)
            ' The task ends when the sequence ends. It succeeds when no command failed, fails with
            ' one RcpOperationFailedException bundling all collected failures otherwise, and is
            ' faulted directly by any other error.
            Dim tcs = New TaskCompletionSource(Of Object)()
            Dim errors = New List(Of RcpCommandFailedException)
            Dim subscription = operation.Subscribe(Sub(v)
                                                       v.Switch(Sub(t) progress(t), Sub(ex) errors.Add(ex))
                                                   End Sub, Sub(ex As Exception)
                                                                tcs.TrySetException(ex)
                                                            End Sub, Sub()
                                                                         If errors.Count = 0 Then
                                                                             tcs.TrySetResult(Nothing)
                                                                         Else
                                                                             tcs.TrySetException(New RcpOperationFailedException("Read completed with errors.", errors))
                                                                         End If
                                                                     End Sub)
            ' Cancelling disposes the subscription, which stops the remaining item reads.
            cancellationToken.Register(Sub()
                                           If subscription IsNot Nothing Then
                                               subscription.Dispose()
                                           End If
                                       End Sub)
            Return tcs.Task
        End Function

        Private Function GetItemName(ByVal item As SyncItem) As String
            Return item.Switch(Function(t) $"Reading tool {t}.", Function(p) $"Reading parameter {p}.", Function(j) $"Reading job {j}.", Function() "Reading qualifier settings", Function() "Reading I/O configuration", Function(it) $"Reading input tool {it}.", Function() "Reading VIN selections")
        End Function

        Private Function ExecuteItemOperation(ByVal item As SyncItem, ByVal methods As IProtocolOperationMethods) As IObservable(Of SyncItemData)
            Return item.Switch(Of IObservable(Of SyncItemData))(
                Function(t As Integer) methods.ExecuteNestedOperation(Of Tool)(New ReadToolOperation(Context, t, ToolGroup.PrimaryRadio)).Select(Function(v As Tool)
                                                                                                                                                     ' The read tool is copied into the device's slot
                                                                                                                                                     ' with the same number before it is wrapped.
                                                                                                                                                     ' ReadParameterOperation later receives this same
                                                                                                                                                     ' device.
                                                                                                                                                     v.CopyTo(_device.Tools(v.Number - 1))
                                                                                                                                                     Return SyncItemData.MakeTool(v)
                                                                                                                                                 End Function),
                Function(p As Integer) methods.ExecuteNestedOperation(Of Parameter)(New ReadParameterOperation(Context, p, _device)).Select(Function(v As Parameter)
                                                                                                                                                ' Storing read parameters in the operator means that
                                                                                                                                                ' the operator later handed to ReadJobOperation
                                                                                                                                                ' already holds them.
                                                                                                                                                v.CopyTo(_operator.Parameters(v.Number - 1))
                                                                                                                                                Return SyncItemData.MakeParameter(v)
                                                                                                                                            End Function),
                Function(j As Integer) methods.ExecuteNestedOperation(Of Job)(New ReadJobOperation(Context, j, _operator)).Select(Function(v As Job) SyncItemData.MakeJob(v)),
                Function() methods.ExecuteNestedOperation(Of PELTALIN.Model.ControllerSettings)(New PELTALIN.RCP.ReadSettingsOperation(Context)).Select(Function(v As PELTALIN.Model.ControllerSettings) SyncItemData.MakeQualifierSettings(v)),
                Function() methods.ExecuteNestedOperation(Of IoFile)(New ReadIoOperation(Context)).Select(Function(v As IoFile) SyncItemData.MakeIo(v)),
                Function(it As Integer) methods.ExecuteNestedOperation(Of Tool)(New ReadToolOperation(Context, it, ToolGroup.Input)).Select(Function(v As Tool)
                                                                                                                                                v.CopyTo(_device.InputTools(v.Number - 1 - MPDevice.NumberOfTools))
                                                                                                                                                Return SyncItemData.MakeInputTool(v)
                                                                                                                                            End Function).[Catch](Function(ex As RcpCommandFailedException)
                                                                                                                                                                      ' An input tool read that fails with code 128 yields
                                                                                                                                                                      ' no data and records no error, so that input tool
                                                                                                                                                                      ' is skipped. Any other code still fails the item.
                                                                                                                                                                      If ex.Code = 128 Then
                                                                                                                                                                          Return Observable.Empty(Of SyncItemData)()
                                                                                                                                                                      Else
                                                                                                                                                                          Return Observable.Throw(Of SyncItemData)(ex)
                                                                                                                                                                      End If
                                                                                                                                                                  End Function),
                Function() methods.ExecuteNestedOperation(Of Tuple(Of VinSelectionSettings, ICollection(Of VinSelection)))(New ReadVinOperation(Context)).Select(Function(v As Tuple(Of VinSelectionSettings, ICollection(Of VinSelection))) SyncItemData.MakeVinSelection(v)))
        End Function
    End Class

    ''' <summary>
    ''' Writes a list of items for one operator from the given device and operator. It emits a
    ''' progress value before each item and gathers command failures the same way SyncReadOperation
    ''' does.
    ''' </summary>
    Private NotInheritable Class SyncWriteOperation
        Inherits RcpOperation(Of Tuple(Of Integer, String))

        Private ReadOnly _items As IList(Of SyncItem)

        Private ReadOnly _device As MPDevice

        Private ReadOnly _operator As [Operator]

        Public Sub New(ByVal context As RcpDeviceContext, ByVal items As IList(Of SyncItem),
                       ByVal device As MPDevice, ByVal [operator] As [Operator])
            MyBase.New(context)
            _items = items
            _device = device
            _operator = [operator]
        End Sub

        Protected Overrides Function Execute(ByVal methods As IProtocolOperationMethods, ByVal cancellationToken As CancellationToken, ByVal progress As Action(Of Tuple(Of Integer, String))) As Task
            ' Progress for an item is reported before its write starts, carrying the item's
            ' zero-based index in this list.
            Dim op = _items.Select(Function(si As SyncItem, index As Integer) As IObservable(Of Tuple(Of Integer, String))
                                       ' Show progress for current item.
                                       Dim left = Observable.Return(Tuple.Create(index, GetItemName(si)))
                                       ' Execute the operation.
                                       Dim right = Observable.Defer(Function() ExecuteItemOperation(si, methods)).Do(Sub(v As Unit)
                                                                                                                     End Sub, Sub(ex As Exception)
                                                                                                                              End Sub).Select(Function(u As Unit) As Tuple(Of Integer, String)
                                                                                                                                                  Return Nothing
                                                                                                                                              End Function)

                                       Return left.Concat(right)
                                   End Function)

            ' Command failures are kept as values, so the other items still get their turn and all
            ' failures are reported together when the sequence completes.
            Dim operation = Observable2.OnErrorResumeNext(Of Tuple(Of Integer, String), RcpCommandFailedException)(op)
            Dim tcs = New TaskCompletionSource(Of Object)()
            Dim errors = New List(Of RcpCommandFailedException)
            Dim subscription = operation.Subscribe(Sub(v)
                                                       v.Switch(Sub(t) progress(t), Sub(ex) errors.Add(ex))
                                                   End Sub, Sub(ex As Exception)
                                                                tcs.TrySetException(ex)
                                                            End Sub, Sub()
                                                                         If errors.Count = 0 Then
                                                                             tcs.TrySetResult(Nothing)
                                                                         Else
                                                                             tcs.TrySetException(New RcpOperationFailedException("Write completed with errors.", errors))
                                                                         End If
                                                                     End Sub)
            cancellationToken.Register(Sub()
                                           If subscription IsNot Nothing Then
                                               subscription.Dispose()
                                           End If
                                       End Sub)
            Return tcs.Task
        End Function

        Private Function GetItemName(ByVal item As SyncItem) As String
            Return item.Switch(Function(t) $"Writing tool {t}.", Function(p) $"Writing parameter {p}.", Function(j) $"Writing job {j}.", Function() "Writing qualifier settings", Function() "Writing I/O configuration", Function(it) $"Writing input tool {it}.", Function() "Writing VIN selections")
        End Function

        ''' <summary>
        ''' Each case sends the data now held by the device or operator. The qualifier case bundles
        ''' the six settings groups into one ControllerSettings, the I/O case sends the device's
        ''' inputs and outputs, and the VIN case derives its settings from the qualifier settings.
        ''' </summary>
        Private Function ExecuteItemOperation(ByVal item As SyncItem, ByVal methods As IProtocolOperationMethods) As IObservable(Of Unit)
            Return item.Switch(Of IObservable(Of Unit))(
                Function(t As Integer) methods.ExecuteNestedOperation(Of Unit)(New WriteToolOperation(Context, _device.Tools(t - 1))),
                Function(p As Integer) methods.ExecuteNestedOperation(Of Unit)(New WriteParameterOperation(Context, _operator.Parameters(p - 1))),
                Function(j As Integer) methods.ExecuteNestedOperation(Of Unit)(New WriteJobOperation(Context, _operator.Jobs(j - 1), False)),
                Function() methods.ExecuteNestedOperation(Of Unit)(New PELTALIN.RCP.WriteSettingsOperation(Context, New PELTALIN.Model.ControllerSettings(_device.Settings, _device.AcopSettings, _device.EipSettings, _device.ToolsNetSettings, _device.PfcsSettings, _device.ProfinetSettings))),
                Function() methods.ExecuteNestedOperation(Of Unit)(New WriteIoOperation(Context, New IoFile(_device.Inputs, _device.Outputs))),
                Function(it As Integer) methods.ExecuteNestedOperation(Of Unit)(New WriteToolOperation(Context, _device.InputTools(it - MPDevice.NumberOfTools - 1))).[Catch](Function(ex As RcpCommandFailedException)
                                                                                                                                                              ' As in the read, code 128 on an input tool write
                                                                                                                                                              ' skips the item without recording an error.
                                                                                                                                                              If ex.Code = 128 Then
                                                                                                                                                                  Return Observable.Empty(Of Unit)()
                                                                                                                                                              Else
                                                                                                                                                                  Return Observable.Throw(Of Unit)(ex)
                                                                                                                                                              End If
                                                                                                                                                          End Function),
                Function() methods.ExecuteNestedOperation(Of Unit)(New WriteVinOperation(Context, VinSelectionSettings.FromQualifierSettings(_device.Settings), _device.VinSelections)))
        End Function
    End Class

    ''' <summary>
    ''' Extracts the numbers of one kind of item from a mixed list for the error message. The -1
    ''' placeholders never come out, because the Where clause keeps only items of that kind.
    ''' </summary>
    Private Class SyncItemHelper
        Public Shared Function Tools(ByVal source As IEnumerable(Of SyncItem)) As IEnumerable(Of Integer)
            Return From i In source
                   Where i.Switch(Function(t As Integer) True, Function(p As Integer) False, Function(j As Integer) False, Function() False, Function() False, Function(it As Integer) False, Function() False)
                   Select i.Switch(Function(t As Integer) t, Function(p As Integer) -1, Function(j As Integer) -1, Function() -1, Function() -1, Function(t As Integer) -1, Function() -1)
        End Function

        Public Shared Function Parameters(ByVal source As IEnumerable(Of SyncItem)) As IEnumerable(Of Integer)
            Return From i In source
                   Where i.Switch(Function(t As Integer) False, Function(p As Integer) True, Function(j As Integer) False, Function() False, Function() False, Function(t As Integer) False, Function() False)
                   Select i.Switch(Function(t As Integer) -1, Function(p As Integer) p, Function(j As Integer) -1, Function() -1, Function() -1, Function(t As Integer) -1, Function() -1)
        End Function

        Public Shared Function Jobs(ByVal source As IEnumerable(Of SyncItem)) As IEnumerable(Of Integer)
            Return From i In source
                   Where i.Switch(Function(t As Integer) False, Function(p As Integer) False, Function(j As Integer) True, Function() False, Function() False, Function(t As Integer) False, Function() False)
                   Select i.Switch(Function(t As Integer) -1, Function(p As Integer) -1, Function(j As Integer) j, Function() -1, Function() -1, Function(t As Integer) -1, Function() -1)
        End Function

        Public Shared Function InputTools(ByVal source As IEnumerable(Of SyncItem)) As IEnumerable(Of Integer)
            Return From i In source
                   Where i.Switch(Function(t As Integer) False, Function(p As Integer) False, Function(j As Integer) False, Function() False, Function() False, Function(t As Integer) True, Function() False)
                   Select i.Switch(Function(t As Integer) -1, Function(p As Integer) -1, Function(j As Integer) -1, Function() -1, Function() -1, Function(t As Integer) t, Function() -1)
        End Function
    End Class

End Class
End Namespace
