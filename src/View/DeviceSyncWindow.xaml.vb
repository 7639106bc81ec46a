' Runs a dialog where the user picks tools, input tools, parameters, groups, jobs and three
' settings blocks. It then writes those items from the in-memory current device to the connected
' device, or reads them from it, depending on the view model's Direction. SyncSelected turns the
' picks into SyncItem keys and, before a write, checks them for invalid data. It then hands an
' RcpOperation to the application's PerformOperation and shows that operation's progress in a
' modal ProgressWindow. A read fills a copy made by CloneCurrentDevice and yields SyncItemData
' results, which CopyToCurrent applies to the current device only once the read completes.
' SyncItem and SyncItemData are closed case hierarchies matched through positional Switch methods,
' so every caller must pass its callbacks in the same order.
Imports System.Reactive
Imports System.Reactive.Linq
Imports System.Threading
Imports System.Windows
Imports ZenroRo
Imports ZenroRo.Extensions
Imports ZenroRo.Reactive.Communication
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.RCP
Imports WELVANEX.Configurator.ViewModel

Namespace View

    ''' <summary>
    ''' Modal dialog whose DialogResult becomes True only after a sync has been run through the
    ''' progress window and that window returned True; the code that opens it reads that result.
    ''' </summary>
    Friend NotInheritable Class DeviceSyncWindow

        ''' <summary>
        ''' Cast once when the window is built; each sync reads CurrentDevice, CurrentDeviceContext
        ''' and CurrentDeviceAddress through it at the moment the sync starts, so the dialog acts on
        ''' whichever device is current then.
        ''' </summary>
        Private ReadOnly _app As Application = CType(System.Windows.Application.Current, Application)
        ''' <summary>
        ''' Kept beside DataContext so SyncSelected can read Direction without casting DataContext
        ''' back.
        ''' </summary>
        Private ReadOnly _vm As DeviceSyncViewModel

        Public Sub New(viewModel As DeviceSyncViewModel)
            ' The check comes before InitializeComponent, so the window is never built without a
            ' view model behind its bindings.
            If viewModel Is Nothing Then Throw New ArgumentNullException(NameOf(viewModel))

            InitializeComponent()

            DataContext = viewModel
            _vm = viewModel
        End Sub

        ''' <summary>
        ''' Ticks every choice: the ans pickers are set through IsAll and the three settings check
        ''' boxes are checked, so SyncSelected builds the largest possible item list.
        ''' </summary>
        Private Sub SelectAll(sender As Object, e As RoutedEventArgs)
            ansTools.IsAll = True
            ansInputTools.IsAll = True
            ansParameter.IsAll = True
            ansGroups.IsAll = True
            ansJobs.IsAll = True
            chkQualStatus.IsChecked = True
            chkIoConfig.IsChecked = True
            chkVinSelections.IsChecked = True
        End Sub

        ''' <summary>
        ''' Opposite of SelectAll; with everything cleared, SyncSelected finds no items and returns
        ''' False, so pressing the confirm button afterwards leaves the dialog open.
        ''' </summary>
        Private Sub ClearAll(sender As Object, e As RoutedEventArgs)
            ansTools.IsNone = True
            ansInputTools.IsNone = True
            ansParameter.IsNone = True
            ansGroups.IsNone = True
            ansJobs.IsNone = True
            chkQualStatus.IsChecked = False
            chkIoConfig.IsChecked = False
            chkVinSelections.IsChecked = False
        End Sub

        ''' <summary>
        ''' Confirm handler. The dialog closes with True only when SyncSelected returns True. On an
        ''' empty selection, on invalid data, or when the progress window returns False, the dialog
        ''' stays open so the user can change the choice and try again.
        ''' </summary>
        Private Sub CloseDialog(sender As Object, e As RoutedEventArgs)
            If SyncSelected() Then
                DialogResult = True
                Close()
            End If
        End Sub

        ''' <summary>
        ''' Closes with False without touching the device, whatever is selected.
        ''' </summary>
        Private Sub CancelDialog(sender As Object, e As RoutedEventArgs)
            DialogResult = False
            Close()
        End Sub

        ''' <summary>
        ''' Builds the item list, runs the write or read, and returns the progress window's result.
        ''' The list order is fixed: tools, input tools, parameters, groups, jobs, then qualifier
        ''' settings, I/O and VIN selections. In a read, this order means an item read later gets a
        ''' target device that already holds the tools, input tools, parameters and groups read
        ''' earlier in the same run.
        ''' </summary>
        Private Function SyncSelected() As Boolean
            Dim items As New List(Of SyncItem)

            '' Iterate requested device items to read/write
            Dim toolItems = ansTools.GetIndices().Select(AddressOf SyncItem.MakeTool)
            If toolItems Is Nothing Then Return False
            ' GetIndices yields item numbers, each wrapped as a numbered SyncItem. The numbers are
            ' 1-based: every later lookup subtracts 1, so tool 3 is Tools(2).
            items.AddRange(toolItems)

            Dim inputToolItems = ansInputTools.GetIndices().Select(AddressOf SyncItem.MakeInputTool)
            If inputToolItems Is Nothing Then Return False
            ' Input tool numbers follow on after the regular tools, so every lookup also subtracts
            ' Device.NumberOfTools. With N standing for NumberOfTools, input tool N+1 maps to
            ' InputTools(0).
            items.AddRange(inputToolItems)

            Dim parameterItems = ansParameter.GetIndices().Select(AddressOf SyncItem.MakeParameter)
            If parameterItems Is Nothing Then Return False
            items.AddRange(parameterItems)

            Dim groupItems = ansGroups.GetIndices().Select(AddressOf SyncItem.MakeGroup)
            If groupItems Is Nothing Then Return False
            items.AddRange(groupItems)

            Dim jobItems = ansJobs.GetIndices().Select(AddressOf SyncItem.MakeJob)
            If jobItems Is Nothing Then Return False
            items.AddRange(jobItems)

            ' GetValueOrDefault treats an indeterminate (Nothing) check box as unchecked. Each of
            ' these three keys is a shared singleton, so the object added here is the same one any
            ' other call to the matching Make function returns.
            If chkQualStatus.IsChecked.GetValueOrDefault Then items.Add(SyncItem.MakeQualifierSettings())
            If chkIoConfig.IsChecked.GetValueOrDefault Then items.Add(SyncItem.MakeIo())
            If chkVinSelections.IsChecked.GetValueOrDefault Then items.Add(SyncItem.MakeVinSelections())

            ' An empty selection returns before any device traffic, which leaves the dialog open.
            If items.Count = 0 Then Return False

            '' Perform operation
            Dim start = DateTime.Now
            ' Each branch below assigns progress; after the branch it gets its range and is shown.
            Dim progress As ProgressViewModel = Nothing

            ' Before writing, every chosen item is checked against the in-memory device, and a
            ' single item reporting HasError blocks the whole write.
            If _vm.Direction = SyncDirection.Write Then
                Dim currentDevice = CType(_app.CurrentDevice, Device)
                ' Callbacks are positional: tool, parameter, group, job, qualifier settings, I/O,
                ' input tool, VIN. A parameter fails if it or its Info has an error. Qualifier
                ' settings fail if any of five settings blocks has one. I/O and VIN selections
                ' never block. For example, picking tool 3 checks Tools(2).HasError.
                Dim itemsWithError = items.Where(Function(i)
                                                     Return i.Switch(
                                                        Function(number) currentDevice.Tools(number - 1).HasError,
                                                        Function(number) currentDevice.Parameters(number - 1).HasError OrElse
                                                                         currentDevice.Parameters(number - 1).Info.HasError,
                                                        Function(number) currentDevice.Groups(number - 1).HasError,
                                                        Function(number) currentDevice.Jobs(number - 1).HasError,
                                                        Function() currentDevice.Settings.HasError OrElse
                                                                   currentDevice.AcopSettings.HasError OrElse
                                                                   currentDevice.ToolsNetSettings.HasError OrElse
                                                                   currentDevice.EipSettings.HasError OrElse
                                                                   currentDevice.ProfinetSettings.HasError,
                                                        Function() False,
                                                        Function(number) currentDevice.InputTools(number - Device.NumberOfTools - 1).HasError,
                                                        Function() False
                                                     )
                                                 End Function).ToList()
                ' Builds one message line per kind listing the failing numbers; for example, tools
                ' 2 and 5 with errors produce the line "Tool 2, 5".
                If itemsWithError.Count > 0 Then
                    Dim lines As New List(Of String) From {"Could not sync because some items have invalid data:"}
                    Dim nums = SyncItemHelper.Tools(itemsWithError).ToList()
                    If nums.Count > 0 Then lines.Add($"Tool {String.Join(", ", nums)}")
                    nums = SyncItemHelper.InputTools(itemsWithError).ToList()
                    If nums.Count > 0 Then lines.Add($"Input Tool {String.Join(", ", nums)}")
                    nums = SyncItemHelper.Parameters(itemsWithError).ToList()
                    If nums.Count > 0 Then lines.Add($"Parameter {String.Join(", ", nums)}")
                    nums = SyncItemHelper.Groups(itemsWithError).ToList()
                    If nums.Count > 0 Then lines.Add($"Group {String.Join(", ", nums)}")
                    nums = SyncItemHelper.Jobs(itemsWithError).ToList()
                    If nums.Count > 0 Then lines.Add($"Job {String.Join(", ", nums)}")

                    ' Contains matches because MakeQualifierSettings returns the same singleton
                    ' that was put in the list, and SyncItem defines no equality of its own, so
                    ' the comparison is by reference. The five checks repeat those in the filter
                    ' and tell which settings block is invalid.
                    If itemsWithError.Contains(SyncItem.MakeQualifierSettings()) Then
                        If currentDevice.Settings.HasError Then lines.Add("General Settings")
                        If currentDevice.AcopSettings.HasError Then lines.Add("ACOP Settings")
                        If currentDevice.ToolsNetSettings.HasError Then lines.Add("ToolsNet Settings")
                        If currentDevice.EipSettings.HasError Then lines.Add("EtherNet/IP Settings")
                        If currentDevice.ProfinetSettings.HasError Then lines.Add("Profinet Settings")
                    End If

                    MessageBox.Show(String.Join(Environment.NewLine, lines), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)

                    ' Nothing has been sent to the device; returning False keeps the dialog open.
                    Return False
                End If

                ' The write operation reads straight from the current device, not a copy. Concat
                ' subscribes to the deferred block only after the write sequence completes without
                ' error, so a failed write leaves CurrentDeviceAddress unchanged. Defer keeps the
                ' address code from running while the chain is being built.
                Dim writeProgress = _app.PerformOperation(
                    1,
                    New SyncWriteOperation(_app.CurrentDeviceContext, items, currentDevice)
                ).Do(Sub(x) Return, Sub(ex) Return, Sub() Return) _
                      .Concat(Observable.Defer(
                          Function()
                              '' Update current device file details
                              If _app.CurrentDeviceAddress Is Nothing Then
                                  ' With no address yet, one is made from the device with no file
                                  ' name and version 0.0.0. Otherwise the existing file name and
                                  ' version are carried into a new address built from the updated
                                  ' device.
                                  _app.CurrentDeviceAddress = DeviceAddress.FromDevice(_app.CurrentDevice, Nothing, New Version(0, 0, 0))
                              Else
                                  _app.CurrentDeviceAddress = DeviceAddress.FromDevice(_app.CurrentDevice, _app.CurrentDeviceAddress.FileName, _app.CurrentDeviceAddress.Version)
                              End If
                              ' Emits no progress events; the block exists only for the address
                              ' update above.
                              Return Observable.Empty(Of Tuple(Of Integer, String))()
                          End Function))

                ' The progress view follows the combined sequence, so it sees the write's progress
                ' tuples followed by completion after the address update.
                progress = New ProgressViewModel(writeProgress) With {.Title = "Writing device data"}
            Else
                ' syncResult gathers read results in arrival order. They are applied to the
                ' current device only in the completion handler, so a read that ends in error
                ' never reaches CopyToCurrent and leaves the current device as it was.
                Dim syncResult As New List(Of SyncItemData)
                '' Make a copy of current device
                Dim currentClone = CloneCurrentDevice()
                '' Start with reading a fresh copy of all items into a clone of current device
                Dim ob = _app.PerformOperation(
                    1,
                    New SyncReadOperation(_app.CurrentDeviceContext, items, currentClone)
                ).Publish().RefCount()
                ' Publish().RefCount() lets the progress view (Left: index and message) and the
                ' result collector (Right: item data) share one subscription to the read instead
                ' of subscribing separately. The collector's subscription is made while the view
                ' model is built and is kept in Operation.
                progress = New ProgressViewModel(ob.Left()) With {
                    .Title = "Reading device data",
                    .Operation = ob.Right().Subscribe(
                        AddressOf syncResult.Add,
                        Sub(ex) Return,
                        Sub()
                            '' Copy data into the current device and update ui
                            CopyToCurrent(syncResult)
                            '' Update current device file details
                            Dim changes =
                                items.Where(
                                    Function(i)
                                        ' Only the qualifier settings case returns True, so the
                                        ' address is refreshed only when those settings were part
                                        ' of the read; reads of other items leave
                                        ' CurrentDeviceAddress as it is.
                                        Return i.Switch(
                                            Function(number) False,
                                            Function(number) False,
                                            Function(number) False,
                                            Function(number) False,
                                            Function() True,
                                            Function() False,
                                            Function(number) False,
                                            Function() False)
                                    End Function).Any()
                            If changes Then
                                If _app.CurrentDeviceAddress Is Nothing Then
                                    ' Same address refresh as after a write: a new address,
                                    ' keeping the file name and version when one already exists.
                                    _app.CurrentDeviceAddress = DeviceAddress.FromDevice(_app.CurrentDevice, Nothing, New Version(0, 0, 0))
                                Else
                                    _app.CurrentDeviceAddress = DeviceAddress.FromDevice(_app.CurrentDevice, _app.CurrentDeviceAddress.FileName, _app.CurrentDeviceAddress.Version)
                                End If
                            End If
                        End Sub)}
            End If

            ' Progress indices are the zero-based list positions emitted before each item starts.
            ' With three items the view sees 0, 1 and 2 against a maximum of 3.
            progress.MinProgress = 0
            progress.MaxProgress = items.Count
            ' ShowDialog blocks until the progress window closes. Its Nullable(Of Boolean) result
            ' is read through Value and becomes SyncSelected's result.
            Return (New ProgressWindow(progress) With {.Owner = Me}).ShowDialog().Value
        End Function

        ''' <summary>
        ''' Applies read results to the current device in arrival order. Before CopyTo, references
        ''' inside a result (a parameter's tool, a group's parameters, a job's steps) are re-pointed
        ''' by item number at the current device's own objects, so the copied data refers to the
        ''' current device's items.
        ''' </summary>
        Private Sub CopyToCurrent(items As IEnumerable(Of SyncItemData))
            Dim currentDevice = CType(_app.CurrentDevice, Device)
            For Each item In items
                item.Switch(
                    Sub(t)
                        '' Update current device to reflect changes
                        t.CopyTo(currentDevice.Tools(t.Number - 1))
                    End Sub,
                    Sub(p)
                        '' Update current device to reflect changes
                        If p.Tool IsNot Nothing Then
                            ' A tool number above NumberOfTools belongs to an input tool. With N
                            ' as NumberOfTools, tool number N+2 maps to InputTools(1), and tool
                            ' number 4 maps to Tools(3).
                            If p.Tool.Number > Device.NumberOfTools Then
                                p.SwapTool(currentDevice.InputTools(p.Tool.Number - 1 - Device.NumberOfTools))
                            Else
                                p.SwapTool(currentDevice.Tools(p.Tool.Number - 1))
                            End If
                        End If
                        ' The swap happens first, so the copied parameter carries the current
                        ' device's tool reference.
                        p.CopyTo(currentDevice.Parameters(p.Number - 1))
                    End Sub,
                    Sub(g)
                        '' Update current device to reflect changes
                        For Each gp In g.Parameters
                            ' Slots without a parameter are left as they are.
                            If gp.Parameter Is Nothing Then Continue For
                            ' The batch value read before the reassignment is written back
                            ' afterwards, so the group keeps the batch it was read with.
                            Dim batch = gp.Batch
                            gp.Parameter = currentDevice.Parameters(gp.Parameter.Number - 1)
                            gp.Batch = batch
                        Next
                        g.CopyTo(currentDevice.Groups(g.Number - 1))
                    End Sub,
                    Sub(j)
                        '' Update current device to reflect changes
                        For Each js In j.Steps
                            ' Steps without an item are skipped. IsGroup decides whether the
                            ' number is looked up among groups or among parameters.
                            If js.Item Is Nothing Then Continue For
                            If js.IsGroup Then
                                js.Item = currentDevice.Groups(js.Item.Number - 1)
                            Else
                                js.Item = currentDevice.Parameters(js.Item.Number - 1)
                            End If
                        Next
                        ' Copied only after every step has been re-pointed, so the job in the
                        ' current device refers to the current device's groups and parameters.
                        j.CopyTo(currentDevice.Jobs(j.Number - 1))
                    End Sub,
                    Sub(q)
                        '' Update current device to reflect changes
                        q.Qualifier.CopyTo(currentDevice.Settings)
                        ' All six settings blocks come from one ControllerSettings read, including
                        ' Pfcs, which the write check in SyncSelected does not look at.
                        q.Acop.CopyTo(currentDevice.AcopSettings)
                        q.Eip.CopyTo(currentDevice.EipSettings)
                        q.ToolsNet.CopyTo(currentDevice.ToolsNetSettings)
                        q.Pfcs.CopyTo(currentDevice.PfcsSettings)
                        q.Profinet.CopyTo(currentDevice.ProfinetSettings)
                    End Sub,
                    Sub(io)
                        '' Update current device to reflect changes
                        If io.Inputs.Count <> 0 OrElse io.Outputs.Count <> 0 Then
                            ' When both lists are empty, the current I/O configuration is left
                            ' untouched.
                            currentDevice.UpdateIo(io.Inputs, io.Outputs)
                        End If
                    End Sub,
                    Sub(it)
                        '' Update current device to reflect changes
                        it.CopyTo(currentDevice.InputTools(it.Number - Device.NumberOfTools - 1))
                    End Sub,
                    Sub(vinData)
                        '' Update current device to reflect changes
                        vinData.Item1.UpdateQualifierSettings(currentDevice.Settings)

                        ' The VIN settings in Item1 first update the qualifier settings. The
                        ' selection list is then replaced as a whole, so entries missing from the
                        ' read are removed.
                        currentDevice.VinSelections.Clear()
                        For Each vs In vinData.Item2
                            currentDevice.VinSelections.Add(vs)
                        Next
                    End Sub)
            Next
        End Sub

        ''' <summary>
        ''' Builds a fresh Device and copies every tool, input tool, parameter, group and job into
        ''' it by number, along with the six settings blocks. A read can then fill the clone while
        ''' the current device stays unchanged until CopyToCurrent. I/O and VIN selections are not
        ''' copied. Returns Nothing when CurrentDevice is not a Device.
        ''' </summary>
        Private Function CloneCurrentDevice() As Device
            Dim current = TryCast(_app.CurrentDevice, Device)
            If current Is Nothing Then Return Nothing

            Dim clone = New Device()
            For Each tItem In current.Tools
                tItem.CopyTo(clone.Tools(tItem.Number - 1))
            Next
            For Each tItem In current.InputTools
                ' Input tools are numbered after the regular tools, so the clone's index subtracts
                ' NumberOfTools as well as 1.
                tItem.CopyTo(clone.InputTools(tItem.Number - 1 - Device.NumberOfTools))
            Next
            For Each pItem In current.Parameters
                pItem.CopyTo(clone.Parameters(pItem.Number - 1))
            Next
            For Each gItem In current.Groups
                gItem.CopyTo(clone.Groups(gItem.Number - 1))
            Next
            For Each jItem In current.Jobs
                jItem.CopyTo(clone.Jobs(jItem.Number - 1))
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
        ''' Reads the chosen items one after another. Each element it reports is either Left, a
        ''' progress tuple of index and message, or Right, the data read for one item.
        ''' </summary>
        Private NotInheritable Class SyncReadOperation : Inherits RcpOperation(Of Either(Of Tuple(Of Integer, String), SyncItemData))

            Private ReadOnly _items As IList(Of SyncItem)
            ''' <summary>
            ''' Device that read results are copied into as they arrive: the clone that SyncSelected
            ''' passes in.
            ''' </summary>
            Private ReadOnly _device As Device
            Private ReadOnly _context As RcpDeviceContext

            Public Sub New(deviceContext As RcpDeviceContext,
                           items As IList(Of SyncItem),
                           targetDevice As Device)

                MyBase.New(deviceContext)

                _items = items
                _device = targetDevice
            End Sub

            ''' <summary>
            ''' Returns a task for the whole run. It succeeds when no RcpCommandFailedException was
            ''' recorded. Otherwise it fails with an RcpOperationFailedException carrying every
            ''' recorded one. Any other error faults the task at once through TrySetException.
            ''' </summary>
            Protected Overrides Function Execute(methods As IProtocolOperationMethods, token As CancellationToken, progress As Action(Of Either(Of Tuple(Of Integer, String), SyncItemData))) As Task

                '' Reads a sequence of items while emitting progress with name and index
                Dim ob = Observable2.OnErrorResumeNext(Of Either(Of Tuple(Of Integer, String), SyncItemData), RcpCommandFailedException)(
                    _items.Select(
                        Function(si, index)
                            ' A Left progress tuple goes out before each item's read, using the
                            ' item's list position as the index.
                            Dim ret = Observable.[Return](Either(Of Tuple(Of Integer, String), SyncItemData).Left(Tuple.Create(index, GetItemName(si))))
                            ' Defer creates the nested read only when this item's turn comes, not
                            ' when the sequence of per-item observables is built.
                            Dim oper = Observable.Defer(Function() ExecuteItemOperation(si, methods))
                            ' Concat makes the progress tuple precede the item's data, and each
                            ' read result is wrapped as Right.
                            Return ret.Concat(oper.[Select](Function(d) Either(Of Tuple(Of Integer, String), SyncItemData).Right(d)))
                        End Function))

                Dim tcs As New TaskCompletionSource(Of Object)
                Dim exceptions As New List(Of RcpCommandFailedException)
                Dim subscription = ob.Subscribe(
                    Sub(data)
                        ' The first branch carries reported values, which go to progress; the
                        ' second carries RcpCommandFailedException instances, which are kept until
                        ' completion instead of faulting the task at once.
                        data.Switch(
                            Sub(t) progress(t),
                            Sub(ex) exceptions.Add(ex))
                    End Sub,
                    Sub(ex)
                        tcs.TrySetException(ex)
                    End Sub,
                    Sub()
                        ' With no recorded failures the run succeeds; otherwise all failures are
                        ' reported together in one exception.
                        If exceptions.Count = 0 Then
                            tcs.TrySetResult(Nothing)
                        Else
                            tcs.TrySetException(New RcpOperationFailedException("Read completed with errors.", exceptions))
                        End If
                    End Sub)
                ' Cancelling the token disposes the subscription, so no further items are read.
                token.Register(Sub()
                                   If subscription IsNot Nothing Then subscription.Dispose()
                               End Sub)

                Return tcs.Task
            End Function

            ''' <summary>
            ''' Message shown in the progress window for each item; numbered items include their
            ''' number, for example "Reading tool 3.".
            ''' </summary>
            Private Function GetItemName(item As SyncItem) As String
                Return item.Switch(
                    Function(t) $"Reading tool {t}.",
                    Function(p) $"Reading parameter {p}.",
                    Function(g) $"Reading group {g}.",
                    Function(j) $"Reading job {j}.",
                    Function() "Reading qualifier settings",
                    Function() "Reading I/O configuration",
                    Function(it) $"Reading input tool {it}.",
                    Function() "Reading VIN selections")
            End Function

            ''' <summary>
            ''' Maps each key to its nested read and wraps the result as SyncItemData. Tools,
            ''' parameters, groups and input tools are also copied into _device by number at once,
            ''' so reads later in the same run see them. Jobs, settings, I/O and VIN data are only
            ''' wrapped.
            ''' </summary>
            Private Function ExecuteItemOperation(item As SyncItem, methods As IProtocolOperationMethods) As IObservable(Of SyncItemData)
                Return item.Switch(
                    Function(t) methods.
                            ExecuteNestedOperation(Of Tool)(New ReadToolOperation(Context, t, ToolGroup.PrimaryRadio)).
                            [Select](Function(v)
                                         '' update device reference and also keep a list for later use
                                         v.CopyTo(_device.Tools(v.Number - 1))
                                         Return SyncItemData.MakeTool(v)
                                     End Function),
                    Function(p) methods.
                            ExecuteNestedOperation(Of Parameter)(New ReadParameterOperation(Context, p, _device)).
                            [Select](Function(v)
                                         '' update device reference and also keep a list for later use
                                         v.CopyTo(_device.Parameters(v.Number - 1))
                                         Return SyncItemData.MakeParameter(v)
                                     End Function),
                    Function(g) methods.
                            ExecuteNestedOperation(Of [Group])(New ReadGroupOperation(Context, g, _device)).
                            [Select](Function(v)
                                         '' update device reference and also keep a list for later use
                                         v.CopyTo(_device.Groups(v.Number - 1))
                                         Return SyncItemData.MakeGroup(v)
                                     End Function),
                    Function(j) methods.
                            ExecuteNestedOperation(Of Job)(New ReadJobOperation(Context, j, _device)).
                            [Select](Function(v) SyncItemData.MakeJob(v)),
                    Function() methods.
                            ExecuteNestedOperation(Of ControllerSettings)(New ReadSettingsOperation(Context)).
                            [Select](Function(v) SyncItemData.MakeQualifierSettings(v)),
                    Function() methods.
                            ExecuteNestedOperation(Of Flash.IO.IoFile)(New ReadIoOperation(Context)).
                            [Select](Function(v) SyncItemData.MakeIo(v)),
                    Function(it) methods.
                            ExecuteNestedOperation(Of Tool)(New ReadToolOperation(Context, it, ToolGroup.Input)).
                            [Select](Function(v)
                                         '' update device reference and also keep a list for later use
                                         v.CopyTo(_device.InputTools(v.Number - 1 - Device.NumberOfTools))
                                         Return SyncItemData.MakeInputTool(v)
                                     End Function).
                            [Catch](Function(ex As RcpCommandFailedException)
                                        ' Code 128 from an input tool read yields no data and no
                                        ' failure, so the item is passed over; any other code is
                                        ' rethrown unchanged.
                                        If ex.Code = 128 Then
                                            Return Observable.Empty(Of SyncItemData)
                                        Else
                                            Return Observable.Throw(Of SyncItemData)(ex)
                                        End If
                                    End Function),
                    Function() methods.
                            ExecuteNestedOperation(Of Tuple(Of VinSelectionSettings, ICollection(Of VinSelection)))(New ReadVinOperation(Context)).
                            [Select](Function(v) SyncItemData.MakeVinSelection(v)))
            End Function

        End Class

        ''' <summary>
        ''' Writes the chosen items, in list order, from the target device, which is the current
        ''' device itself. It reports only progress tuples, never item data.
        ''' </summary>
        Private NotInheritable Class SyncWriteOperation : Inherits RcpOperation(Of Tuple(Of Integer, String))

            Private ReadOnly _items As IList(Of SyncItem)
            Private ReadOnly _device As Device

            Public Sub New(deviceContext As RcpDeviceContext,
                           items As IList(Of SyncItem),
                           targetDevice As Device)

                MyBase.New(deviceContext)

                _items = items
                _device = targetDevice
            End Sub

            ''' <summary>
            ''' Same run and completion rules as the read's Execute: tuples go to progress, command
            ''' failures are collected, and other errors fault the task.
            ''' </summary>
            Protected Overrides Function Execute(methods As IProtocolOperationMethods, token As CancellationToken, progress As Action(Of Tuple(Of Integer, String))) As Task

                '' Writes a sequence of items while emitting progress with name and index
                Dim ob = Observable2.OnErrorResumeNext(Of Tuple(Of Integer, String), RcpCommandFailedException)(
                    _items.Select(
                        Function(si, index)
                            ' The progress tuple is emitted before each write, indexed by the
                            ' item's list position.
                            Dim ret = Observable.[Return](Tuple.Create(index, GetItemName(si)))
                            Dim oper = Observable.Defer(Function() ExecuteItemOperation(si, methods))
                            ' Each value from an item's write is turned into a Nothing tuple,
                            ' which the subscriber also passes to progress.
                            Return ret.Concat(oper.Do(Sub(v) Return, Sub(ex) Return).Select(Function(v) CType(Nothing, Tuple(Of Integer, String))))
                        End Function))

                Dim tcs As New TaskCompletionSource(Of Object)
                Dim exceptions As New List(Of RcpCommandFailedException)
                Dim subscription = ob.Subscribe(
                    Sub(data)
                        data.Switch(
                            Sub(p) progress(p),
                            Sub(ex) exceptions.Add(ex))
                    End Sub,
                    Sub(ex)
                        tcs.TrySetException(ex)
                    End Sub,
                    Sub()
                        If exceptions.Count = 0 Then
                            tcs.TrySetResult(Nothing)
                        Else
                            ' Command failures from all items are reported together once the last
                            ' item has been processed.
                            tcs.TrySetException(New RcpOperationFailedException("Write completed with errors.", exceptions))
                        End If
                    End Sub)
                ' Cancelling the token disposes the subscription, so no further items are written.
                token.Register(Sub()
                                   If subscription IsNot Nothing Then subscription.Dispose()
                               End Sub)

                Return tcs.Task
            End Function

            ''' <summary>
            ''' Message shown for each item while writing, mirroring the read messages.
            ''' </summary>
            Private Function GetItemName(item As SyncItem) As String
                Return item.Switch(
                    Function(t) $"Writing tool {t}.",
                    Function(p) $"Writing parameter {p}.",
                    Function(g) $"Writing group {g}.",
                    Function(j) $"Writing job {j}.",
                    Function() "Writing qualifier settings",
                    Function() "Writing I/O configuration",
                    Function(it) $"Writing input tool {it}.",
                    Function() "Writing VIN selections")
            End Function

            ''' <summary>
            ''' Looks each item up in _device by 1-based number and hands it to the nested write.
            ''' Settings and I/O are each assembled into the single ControllerSettings or IoFile
            ''' that their write takes.
            ''' </summary>
            Private Function ExecuteItemOperation(item As SyncItem, methods As IProtocolOperationMethods) As IObservable(Of Unit)
                Return item.Switch(
                    Function(t) methods.ExecuteNestedOperation(Of Unit)(New WriteToolOperation(Context, _device.Tools(t - 1))),
                    Function(p) methods.ExecuteNestedOperation(Of Unit)(New WriteParameterOperation(Context, _device.Parameters(p - 1))),
                    Function(g) methods.ExecuteNestedOperation(Of Unit)(New WriteGroupOperation(Context, _device.Groups(g - 1))),
                    Function(j) methods.ExecuteNestedOperation(Of Unit)(New WriteJobOperation(Context, _device.Jobs(j - 1), False)),
                    Function() methods.ExecuteNestedOperation(Of Unit)(New WriteSettingsOperation(Context, New ControllerSettings(_device.Settings, _device.AcopSettings, _device.EipSettings, _device.ToolsNetSettings, _device.PfcsSettings, _device.ProfinetSettings))),
                    Function() methods.ExecuteNestedOperation(Of Unit)(New WriteIoOperation(Context, New Flash.IO.IoFile(_device.Inputs, _device.Outputs))),
                    Function(it) methods.ExecuteNestedOperation(Of Unit)(New WriteToolOperation(Context, _device.InputTools(it - Device.NumberOfTools - 1))).
                                         [Catch](Function(ex As RcpCommandFailedException)
                                                     ' Code 128 from an input tool write is passed over
                                                     ' in the same way as in the read; other codes are
                                                     ' rethrown unchanged.
                                                     If ex.Code = 128 Then
                                                         Return Observable.Empty(Of Unit)
                                                     Else
                                                         Return Observable.Throw(Of Unit)(ex)
                                                     End If
                                                 End Function),
                    Function() methods.ExecuteNestedOperation(Of Unit)(New WriteVinOperation(Context, VinSelectionSettings.FromQualifierSettings(_device.Settings), _device.VinSelections)))
            End Function

        End Class

        ''' <summary>
        ''' Key naming one thing to sync. The private constructor means only the nested classes can
        ''' derive from it, so Switch covers every case. Numbered kinds are new objects on each
        ''' call, while the three settings kinds are singletons.
        ''' </summary>
        Private MustInherit Class SyncItem
            Private Sub New()
            End Sub
            Public Shared Function MakeTool(number As Integer) As SyncItem
                Return New Tool(number)
            End Function
            Public Shared Function MakeParameter(number As Integer) As SyncItem
                Return New Parameter(number)
            End Function
            Public Shared Function MakeGroup(number As Integer) As SyncItem
                Return New [Group](number)
            End Function
            Public Shared Function MakeJob(number As Integer) As SyncItem
                Return New Job(number)
            End Function
            Public Shared Function MakeQualifierSettings() As SyncItem
                Return QualifierSettings.Instance
            End Function
            Public Shared Function MakeIo() As SyncItem
                Return Io.Instance
            End Function
            Public Shared Function MakeInputTool(number As Integer) As SyncItem
                Return New InputTool(number)
            End Function
            Public Shared Function MakeVinSelections() As SyncItem
                Return VinSelections.Instance
            End Function

            ''' <summary>
            ''' Calls the callback for the runtime case and returns its result; numbered cases
            ''' receive their number. Callbacks are positional, and input tool comes seventh, after
            ''' I/O, not next to tool. Swapped lambdas of the same type still compile, so each
            ''' caller must keep this order. An unknown subclass raises InvalidOperationException.
            ''' </summary>
            Public Function [Switch](Of T)(
                             onTool As Func(Of Integer, T),
                             onParameter As Func(Of Integer, T),
                             onGroup As Func(Of Integer, T),
                             onJob As Func(Of Integer, T),
                             onQualifierSettings As Func(Of T),
                             onIo As Func(Of T),
                             input As Func(Of Integer, T),
                             vins As Func(Of T)) As T

                Dim tool_ = TryCast(Me, Tool)
                If tool_ IsNot Nothing Then Return onTool(tool_.Number)

                Dim parameter_ = TryCast(Me, Parameter)
                If parameter_ IsNot Nothing Then Return onParameter(parameter_.Number)

                Dim group_ = TryCast(Me, [Group])
                If group_ IsNot Nothing Then Return onGroup(group_.Number)

                Dim job_ = TryCast(Me, Job)
                If job_ IsNot Nothing Then Return onJob(job_.Number)

                If TypeOf Me Is QualifierSettings Then Return onQualifierSettings()
                If TypeOf Me Is Io Then Return onIo()

                Dim input_ = TryCast(Me, InputTool)
                If input_ IsNot Nothing Then Return input(input_.Number)

                If TypeOf Me Is VinSelections Then Return vins()

                Throw New InvalidOperationException("Unknown SyncItem type.")
            End Function

            ''' <summary>
            ''' Holds only the number. No equality is defined, so two keys for the same tool are
            ''' different objects.
            ''' </summary>
            <DebuggerDisplay("Tool {Number}")>
            Private NotInheritable Class Tool : Inherits SyncItem
                Private ReadOnly _number As Integer
                Public Sub New(itemNumber As Integer)
                    _number = itemNumber
                End Sub
                Public ReadOnly Property Number As Integer
                    Get
                        Return _number
                    End Get
                End Property
            End Class

            <DebuggerDisplay("Parameter {Number}")>
            Private NotInheritable Class Parameter : Inherits SyncItem
                Private ReadOnly _number As Integer
                Public Sub New(itemNumber As Integer)
                    _number = itemNumber
                End Sub
                Public ReadOnly Property Number As Integer
                    Get
                        Return _number
                    End Get
                End Property
            End Class

            <DebuggerDisplay("Group {Number}")>
            Private NotInheritable Class [Group] : Inherits SyncItem
                Private ReadOnly _number As Integer
                Public Sub New(itemNumber As Integer)
                    _number = itemNumber
                End Sub
                Public ReadOnly Property Number As Integer
                    Get
                        Return _number
                    End Get
                End Property
            End Class

            <DebuggerDisplay("Job {Number}")>
            Private NotInheritable Class Job : Inherits SyncItem
                Private ReadOnly _number As Integer
                Public Sub New(itemNumber As Integer)
                    _number = itemNumber
                End Sub
                Public ReadOnly Property Number As Integer
                    Get
                        Return _number
                    End Get
                End Property
            End Class

            ''' <summary>
            ''' One shared instance, which is what lets reference comparison such as Contains find
            ''' it in a list.
            ''' </summary>
            Private NotInheritable Class QualifierSettings : Inherits SyncItem
                Private Shared ReadOnly _instance As New QualifierSettings
                Private Sub New()
                End Sub
                Public Shared ReadOnly Property Instance As QualifierSettings
                    Get
                        Return _instance
                    End Get
                End Property
            End Class

            Private NotInheritable Class Io : Inherits SyncItem
                Private Shared ReadOnly _instance As New Io
                Private Sub New()
                End Sub
                Public Shared ReadOnly Property Instance As Io
                    Get
                        Return _instance
                    End Get
                End Property
            End Class

            ''' <summary>
            ''' Number uses the combined numbering, so it is above Device.NumberOfTools.
            ''' </summary>
            <DebuggerDisplay("Input Tool {Number}")>
            Private NotInheritable Class InputTool : Inherits SyncItem
                Private ReadOnly _number As Integer
                Public Sub New(itemNumber As Integer)
                    _number = itemNumber
                End Sub
                Public ReadOnly Property Number As Integer
                    Get
                        Return _number
                    End Get
                End Property
            End Class

            ''' <summary>
            ''' One shared instance, like QualifierSettings.
            ''' </summary>
            Private NotInheritable Class VinSelections : Inherits SyncItem
                Private Shared ReadOnly _instance As New VinSelections
                Private Sub New()
                End Sub
                Public Shared ReadOnly Property Instance As VinSelections
                    Get
                        Return _instance
                    End Get
                End Property
            End Class

        End Class

        ''' <summary>
        ''' Result of reading one item, carrying the model object that was read. It uses the same
        ''' closed-hierarchy pattern as SyncItem.
        ''' </summary>
        Private MustInherit Class SyncItemData
            Private Sub New()
            End Sub
            Public Shared Function MakeTool(value As Model.Tool) As SyncItemData
                Return New Tool(value)
            End Function
            Public Shared Function MakeParameter(value As Model.Parameter) As SyncItemData
                Return New Parameter(value)
            End Function
            Public Shared Function MakeGroup(value As Model.[Group]) As SyncItemData
                Return New [Group](value)
            End Function
            Public Shared Function MakeJob(value As Model.Job) As SyncItemData
                Return New Job(value)
            End Function
            Public Shared Function MakeQualifierSettings(value As ControllerSettings) As SyncItemData
                Return New QualifierSettings(value)
            End Function
            Public Shared Function MakeIo(data As Flash.IO.IoFile) As SyncItemData
                Return New Io(data)
            End Function
            Public Shared Function MakeInputTool(value As Model.Tool) As SyncItemData
                Return New InputTool(value)
            End Function
            Public Shared Function MakeVinSelection(data As Tuple(Of VinSelectionSettings, ICollection(Of Model.VinSelection))) As SyncItemData
                Return New VinSelection(data)
            End Function

            ''' <summary>
            ''' Runs the action for the runtime case in the order tool, parameter, group, job,
            ''' settings, I/O, input tool, VIN. Tools and input tools both carry Model.Tool, so only
            ''' the case decides which device list the value reaches. An unknown subclass raises
            ''' ArgumentException.
            ''' </summary>
            Public Sub [Switch](
                   onTool As Action(Of Model.Tool),
                   onParameter As Action(Of Model.Parameter),
                   onGroup As Action(Of Model.[Group]),
                   onJob As Action(Of Model.Job),
                   onQualifierSettings As Action(Of ControllerSettings),
                   onIo As Action(Of Flash.IO.IoFile),
                   onInputTool As Action(Of Model.Tool),
                   onVinSelection As Action(Of Tuple(Of VinSelectionSettings, ICollection(Of Model.VinSelection))))

                Dim tool_ = TryCast(Me, Tool)
                If tool_ IsNot Nothing Then
                    onTool(tool_.Value)
                    Return
                End If

                Dim parameter_ = TryCast(Me, Parameter)
                If parameter_ IsNot Nothing Then
                    onParameter(parameter_.Value)
                    Return
                End If

                Dim group_ = TryCast(Me, [Group])
                If group_ IsNot Nothing Then
                    onGroup(group_.Value)
                    Return
                End If

                Dim job_ = TryCast(Me, Job)
                If job_ IsNot Nothing Then
                    onJob(job_.Value)
                    Return
                End If

                Dim qualifierSettings_ = TryCast(Me, QualifierSettings)
                If qualifierSettings_ IsNot Nothing Then
                    onQualifierSettings(qualifierSettings_.Value)
                    Return
                End If

                Dim io_ = TryCast(Me, Io)
                If io_ IsNot Nothing Then
                    onIo(io_.Data)
                    Return
                End If

                Dim inputTool_ = TryCast(Me, InputTool)
                If inputTool_ IsNot Nothing Then
                    onInputTool(inputTool_.Value)
                    Return
                End If

                Dim vinData = TryCast(Me, VinSelection)
                If vinData IsNot Nothing Then
                    onVinSelection(vinData.Data)
                    Return
                End If

                Throw New ArgumentException("Unknown SyncItemData type.")
            End Sub

            Private NotInheritable Class Tool : Inherits SyncItemData
                Private ReadOnly _value As Model.Tool
                Public Sub New(item As Model.Tool)
                    _value = item
                End Sub
                Public ReadOnly Property Value As Model.Tool
                    Get
                        Return _value
                    End Get
                End Property
            End Class

            Private NotInheritable Class Parameter : Inherits SyncItemData
                Private ReadOnly _value As Model.Parameter
                Public Sub New(item As Model.Parameter)
                    _value = item
                End Sub
                Public ReadOnly Property Value As Model.Parameter
                    Get
                        Return _value
                    End Get
                End Property
            End Class

            Private NotInheritable Class [Group] : Inherits SyncItemData
                Private ReadOnly _value As Model.[Group]
                Public Sub New(item As Model.[Group])
                    _value = item
                End Sub
                Public ReadOnly Property Value As Model.[Group]
                    Get
                        Return _value
                    End Get
                End Property
            End Class

            Private NotInheritable Class Job : Inherits SyncItemData
                Private ReadOnly _value As Model.Job
                Public Sub New(item As Model.Job)
                    _value = item
                End Sub
                Public ReadOnly Property Value As Model.Job
                    Get
                        Return _value
                    End Get
                End Property
            End Class

            Private NotInheritable Class QualifierSettings : Inherits SyncItemData
                Private ReadOnly _value As ControllerSettings
                Public Sub New(item As ControllerSettings)
                    _value = item
                End Sub
                Public ReadOnly Property Value As ControllerSettings
                    Get
                        Return _value
                    End Get
                End Property
            End Class

            Private NotInheritable Class Io : Inherits SyncItemData
                Private ReadOnly _data As Flash.IO.IoFile
                Public Sub New(file As Flash.IO.IoFile)
                    _data = file
                End Sub
                Public ReadOnly Property Data As Flash.IO.IoFile
                    Get
                        Return _data
                    End Get
                End Property
            End Class

            Private NotInheritable Class InputTool : Inherits SyncItemData
                Private ReadOnly _value As Model.Tool
                Public Sub New(item As Model.Tool)
                    _value = item
                End Sub
                Public ReadOnly Property Value As Model.Tool
                    Get
                        Return _value
                    End Get
                End Property
            End Class

            ''' <summary>
            ''' Item1 holds the VIN settings and Item2 the selection list, as read together by one
            ''' VIN read.
            ''' </summary>
            Private NotInheritable Class VinSelection : Inherits SyncItemData
                Private ReadOnly _data As Tuple(Of VinSelectionSettings, ICollection(Of WELVANEX.Configurator.Model.VinSelection))
                Public Sub New(vinData As Tuple(Of VinSelectionSettings, ICollection(Of WELVANEX.Configurator.Model.VinSelection)))
                    _data = vinData
                End Sub
                Public ReadOnly Property Data As Tuple(Of VinSelectionSettings, ICollection(Of WELVANEX.Configurator.Model.VinSelection))
                    Get
                        Return _data
                    End Get
                End Property
            End Class

        End Class

        ''' <summary>
        ''' Pulls out the numbers of one kind from a key list, for the invalid-data message. Each
        ''' method filters by kind, then projects the number. The -1 branches are never reached,
        ''' because Where has already kept only matching keys. Numbers come out in list order.
        ''' </summary>
        Private Class SyncItemHelper

            Public Shared Function Tools(source As IEnumerable(Of SyncItem)) _
                                      As IEnumerable(Of Integer)

                Return source.Where(
                        Function(i)
                            Return i.Switch(
                                    Function(t) True,
                                    Function(p) False,
                                    Function(g) False,
                                    Function(j) False,
                                    Function() False,
                                    Function() False,
                                    Function(it) False,
                                    Function() False)
                        End Function).[Select](
                    Function(i) _
                        i.Switch(
                            Function(t) t,
                            Function(p) -1,
                            Function(g) -1,
                            Function(j) -1,
                            Function() -1,
                            Function() -1,
                            Function(it) -1,
                            Function() -1))
            End Function

            Public Shared Function Parameters(source As IEnumerable(Of SyncItem)) _
                                            As IEnumerable(Of Integer)

                Return source.Where(
                    Function(i)
                        Return i.Switch(
                            Function(t) False,
                            Function(p) True,
                            Function(g) False,
                            Function(j) False,
                            Function() False,
                            Function() False,
                            Function(it) False,
                            Function() False)
                    End Function).[Select](
                    Function(i) _
                        i.Switch(
                            Function(t) -1,
                            Function(p) p,
                            Function(g) -1,
                            Function(j) -1,
                            Function() -1,
                            Function() -1,
                            Function(it) -1,
                            Function() -1))
            End Function

            Public Shared Function Groups(source As IEnumerable(Of SyncItem)) _
                                       As IEnumerable(Of Integer)

                Return source.Where(
                    Function(i)
                        Return i.Switch(
                            Function(t) False,
                            Function(p) False,
                            Function(g) True,
                            Function(j) False,
                            Function() False,
                            Function() False,
                            Function(it) False,
                            Function() False)
                    End Function).[Select](
                    Function(i) _
                        i.Switch(
                            Function(t) -1,
                            Function(p) -1,
                            Function(g) g,
                            Function(j) -1,
                            Function() -1,
                            Function() -1,
                            Function(it) -1,
                            Function() -1))
            End Function

            Public Shared Function Jobs(source As IEnumerable(Of SyncItem)) _
                                         As IEnumerable(Of Integer)

                Return source.Where(
                    Function(i)
                        Return i.Switch(
                            Function(t) False,
                            Function(p) False,
                            Function(g) False,
                            Function(j) True,
                            Function() False,
                            Function() False,
                            Function(it) False,
                            Function() False)
                    End Function).[Select](
                    Function(i) _
                        i.Switch(
                            Function(t) -1,
                            Function(p) -1,
                            Function(g) -1,
                            Function(j) j,
                            Function() -1,
                            Function() -1,
                            Function(it) -1,
                            Function() -1))
            End Function

            ''' <summary>
            ''' Returns numbers in the combined numbering, so the message shows input tools with
            ''' numbers above NumberOfTools.
            ''' </summary>
            Public Shared Function InputTools(source As IEnumerable(Of SyncItem)) _
                                               As IEnumerable(Of Integer)

                Return source.Where(
                    Function(i)
                        Return i.Switch(
                            Function(t) False,
                            Function(p) False,
                            Function(g) False,
                            Function(j) False,
                            Function() False,
                            Function() False,
                            Function(it) True,
                            Function() False)
                    End Function).[Select](
                    Function(i) _
                    i.Switch(
                            Function(t) -1,
                            Function(p) -1,
                            Function(g) -1,
                            Function(j) -1,
                            Function() -1,
                            Function() -1,
                            Function(it) it,
                            Function() -1))
            End Function

        End Class

    End Class

End Namespace
