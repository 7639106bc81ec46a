' Dialog logic that lets the user choose tools, parameters, jobs, qualifier settings, I/O
' configuration and VIN selections. Depending on the view model's direction, it writes them from
' the application's current device to the hardware or reads them back into it. SyncSelected turns
' the checked boxes into SyncItem values, validates them for a write, and runs a
' SyncWriteOperation or SyncReadOperation inside a modal ProgressWindow. Each operation walks the
' item list in order, emitting an (index, message) tuple before each nested RCP operation and
' collecting command failures instead of stopping. Read results land first in a cloned device and
' reach the current device through CopyToCurrent only once the read sequence completes.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports ZenroRo.Extensions
Imports ZenroRo.Reactive
Imports ZenroRo.Reactive.Communication
Imports ZenroRo.Reactive.Data
Imports WELVANEX.Configurator.EYFR02N.Model
Imports WELVANEX.Configurator.EYFR02N.RCP
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.Model.Flash.IO
Imports WELVANEX.Configurator.Model.IO
Imports WELVANEX.Configurator.RCP
Imports WELVANEX.Configurator.View
Imports WELVANEX.Configurator.ViewModel
Imports ZenroRo.Extensions.ObservableExtensions
Imports System.Reactive
Imports System.Reactive.Disposables
Imports System.Reactive.Linq
Imports System.Reactive.Threading.Tasks
Imports System.Threading
Imports ZenroRo
Imports ZenroRo.Data

Namespace EYFR02_1.View
    Partial Friend NotInheritable Class DeviceSyncWindow
        ''' <summary>
        ''' Cast once when the window is built, so it throws InvalidCastException if the running
        ''' application is not this Application type. Device, context and address state are all read
        ''' from and written back to this object.
        ''' </summary>
        Private ReadOnly _app As Application = DirectCast(Application.Current, Application)
        ''' <summary>
        ''' Kept alongside DataContext so SyncSelected can read Direction without casting.
        ''' </summary>
        Private ReadOnly _vm As DeviceSyncViewModel

        Public Sub New(ByVal viewModel As DeviceSyncViewModel)
            ' Checked before InitializeComponent, so a missing view model fails before any XAML is
            ' loaded.
            If viewModel Is Nothing Then Throw New ArgumentNullException("viewModel")

            InitializeComponent()

            DataContext = viewModel
            _vm = viewModel
        End Sub

        ''' <summary>
        ''' Checks every category. The two index selectors take IsAll because they supply a set of
        ''' numbers through GetIndices rather than a single flag.
        ''' </summary>
        Private Sub SelectAll(ByVal sender As Object, ByVal e As RoutedEventArgs)
            chkTools.IsChecked = True
            ansParameter.IsAll = True
            ansJobs.IsAll = True
            chkQualStatus.IsChecked = True
            chkIoConfig.IsChecked = True
            chkVinSelections.IsChecked = True
        End Sub

        ''' <summary>
        ''' Mirror of SelectAll, clearing every category including both index selectors.
        ''' </summary>
        Private Sub ClearAll(ByVal sender As Object, ByVal e As RoutedEventArgs)
            chkTools.IsChecked = False
            ansParameter.IsNone = True
            ansJobs.IsNone = True
            chkQualStatus.IsChecked = False
            chkIoConfig.IsChecked = False
            chkVinSelections.IsChecked = False
        End Sub

        Private Sub CloseDialog(ByVal sender As Object, ByVal e As RoutedEventArgs)
            ' The dialog closes with True only when SyncSelected reports a run whose progress
            ' window returned True. After a validation stop, an empty selection or an unsuccessful
            ' run, it stays open so the selection can be changed.
            If SyncSelected() Then
                DialogResult = True
                Close()
            End If
        End Sub

        Private Sub CancelDialog(ByVal sender As Object, ByVal e As RoutedEventArgs)
            ' Closes with False whatever earlier runs from this dialog already did; those runs are
            ' not undone.
            DialogResult = False
            Close()
        End Sub

        ''' <summary>
        ''' Returns True only when an operation ran and its ProgressWindow closed with True. The
        ''' steps are fixed: collect items, validate (write only), build the observable for the
        ''' direction, then show the progress window. Every early exit also returns False, so a
        ''' validation stop and a failed run look the same to the caller.
        ''' </summary>
        Private Function SyncSelected() As Boolean
            ' DirectCast throws if the current device is not a Device2N; every index lookup below
            ' assumes that model.
            Dim device = DirectCast(_app.CurrentDevice, Device2N)
            Dim items = New List(Of SyncItem)()
            ' Set when a write changes the qualifier IP address or the I/O configuration. It only
            ' decides whether the restart prompt appears after the write completes.
            Dim mustRestart = False

            ' Create commands for items to send to device.
            If chkTools.IsChecked Then items.AddRange(Enumerable.Range(1, device.NumberOfTools).Select(AddressOf SyncItem.MakeTool))
            ' Tool, parameter and job numbers are 1-based. For example, NumberOfTools = 4 gives
            ' tool items 1 to 4, and every later lookup subtracts one to index the device
            ' collections.
            Dim IndexedItemSource = ansParameter.GetIndices().[Select](AddressOf SyncItem.MakeParameter)
            If IndexedItemSource Is Nothing Then
                Return False
            End If
            items.AddRange(IndexedItemSource)
            IndexedItemSource = ansJobs.GetIndices().[Select](AddressOf SyncItem.MakeJob)
            If IndexedItemSource Is Nothing Then
                Return False
            End If
            items.AddRange(IndexedItemSource)
            ' Qualifier settings form one shared item. On a write they are refused while
            ' XbeeChannel is 0, which the message treats as settings not yet read from the device.
            If chkQualStatus.IsChecked Then
                items.Add(SyncItem.MakeQualifierSettings())
                If _vm.Direction = SyncDirection.Write Then
                    If device.Settings.XbeeChannel = 0 Then
                        MessageBox.Show("You must read the qualifier settings before they can be written.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Return False
                    End If
                    ' Writing an IP address that differs from the address the application is
                    ' currently connected through calls for a device restart once the write
                    ' completes.
                    If Not device.Settings.IpAddress.Equals(_app.CurrentDeviceAddress.Address.Address) Then
                        mustRestart = True
                    End If
                End If
            End If
            If chkIoConfig.IsChecked Then
                items.Add(SyncItem.MakeIo())
                ' Any I/O write asks for the restart prompt; reading I/O does not.
                If _vm.Direction = SyncDirection.Write Then mustRestart = True
            End If
            If chkVinSelections.IsChecked Then items.Add(SyncItem.MakeVinSelections())

            ' With nothing selected, return False without opening the progress window, so the
            ' dialog stays open.
            If items.Count = 0 Then
                Return False
            End If

            ' Perform and monitor operation.
            Dim syncTime = DateTime.Now
            ' Assigned in exactly one of the two branches below; both results get the same
            ' progress range and are shown by the same ProgressWindow.
            Dim operation As ProgressViewModel = Nothing

            If _vm.Direction = SyncDirection.Write Then
                ' Validation runs against the in-memory device before anything is sent. Tools and
                ' parameters fail on their error flags, and jobs also fail when not
                ' IsValidOrUndefined. Qualifier settings fail if any of the four settings objects
                ' has errors. I/O and VIN items are never rejected here.
                Dim invalidItems = items.Where(Function(i) i.[Switch](Function(t) device.Tools(t - 1).HasError, Function(p) device.Parameters(p - 1).HasError OrElse device.Parameters(p - 1).Info.HasError, Function(j) device.Jobs(j - 1).HasError OrElse Not device.Jobs(j - 1).IsValidOrUndefined, Function() device.Settings.HasError OrElse device.AcopSettings.HasError OrElse device.ToolsNetSettings.HasError OrElse device.EipSettings.HasError, Function() False, Function() False)).ToList()

                ' All invalid items are reported in one message, grouped by kind. For example,
                ' tools 2 and 5 with job 1 give the lines "Tool 2, 5" and "Job 1" under the
                ' heading.
                If invalidItems.Count > 0 Then
                    Dim errors = New List(Of String)()
                    errors.Add("Could not sync because some items have invalid data:")
                    Dim invalidTools = SyncItemHelper.Tools(invalidItems).ToList()
                    If invalidTools.Count > 0 Then errors.Add(String.Format("Tool {0}", String.Join(", ", invalidTools)))
                    Dim invalidParam = SyncItemHelper.Parameters(invalidItems).ToList()
                    If invalidParam.Count > 0 Then errors.Add(String.Format("Parameter {0}", String.Join(", ", invalidParam)))
                    Dim invalidJobs = SyncItemHelper.Jobs(invalidItems).ToList()
                    If invalidJobs.Count > 0 Then errors.Add(String.Format("Job {0}", String.Join(", ", invalidJobs)))
                    ' Contains finds the qualifier item by reference because MakeQualifierSettings
                    ' always returns the same singleton. The four checks repeat the validation
                    ' test to name which settings object failed.
                    If invalidItems.Contains(SyncItem.MakeQualifierSettings()) Then
                        If device.Settings.HasError Then errors.Add("General Settings")
                        If device.AcopSettings.HasError Then errors.Add("ACOP Settings")
                        If device.ToolsNetSettings.HasError Then errors.Add("ToolsNet Settings")
                        If device.EipSettings.HasError Then errors.Add("EtherNet/IP Settings")
                    End If
                    MessageBox.Show(String.Join(Environment.NewLine, errors), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False
                End If

                ' The write operation gets the items list and the current device itself, not a
                ' copy, so each item sends whatever the model holds when that item runs.
                Dim writeObservable = _app.PerformOperation(Of Tuple(Of Integer, String))(1, New SyncWriteOperation(_app.CurrentDeviceContext, items, device)) _
                    .Do(Sub(value) Return,
                        Sub(ex) Return,
                        Sub()
                            ' This completion callback of Do runs only when the write sequence
                            ' ends normally, not on error, so a failed write shows no restart
                            ' prompt.
                            If mustRestart Then
                                MessageBox.Show(String.Format(My.Resources.RestartPrompt, "Device sync complete."), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                            End If
                        End Sub) _
                    .Concat(Observable.Defer(Function()
                                                 ' Defer postpones this check until the write
                                                 ' sequence has completed, so the address is
                                                 ' refreshed from data that was actually written.
                                                 ' Only the qualifier branch of Switch returns True
                                                 ' here.
                                                 If items.Any(Function(si) si.[Switch](Function(t) False, Function(p) False, Function(j) False, Function() True, Function() False, Function() False)) Then
                                                     ' Update CurrentDeviceAddress to match most recently written data.
                                                     _app.RefreshCurrentDeviceAddress()
                                                 End If

                                                 ' Adds no values; it only holds back completion
                                                 ' until the refresh has run.
                                                 Return Observable.Empty(Of Tuple(Of Integer, String))()
                                             End Function))
                operation = New ProgressViewModel(writeObservable)
                operation.Title = "Writing device data"
            Else
                ' Read payloads collect here and are applied only when the read stream completes,
                ' so a read that ends in error leaves the current device untouched.
                Dim readItems = New List(Of SyncItemData)()
                ' Reads go into a copy so that tools and parameters read early can be linked from
                ' later parameter and job reads without changing the current device.
                Dim clonedDevice = CloneCurrentDevice()

                'Note: Publish + RefCount used to prevent subscribing twice to operation.
                Dim readObservable = _app.PerformOperation(Of Either(Of Tuple(Of Integer, String), SyncItemData))(1, New SyncReadOperation(_app.CurrentDeviceContext, items, clonedDevice)) _
                    .Publish() _
                    .RefCount()
                ' Left values (index, message) drive the progress display, and Right values carry
                ' the read payloads. Publish and RefCount let both subscriptions share one run of
                ' the operation.
                operation = New ProgressViewModel(readObservable.Left())
                operation.Title = "Reading device data"

                ' Errors are ignored in this handler, so only a completed read reaches
                ' CopyToCurrent, using the payloads in their arrival order.
                operation.Operation = readObservable.Right().Subscribe(
                    Sub(value) readItems.Add(value),
                    Sub(ex) Return,
                    Sub()
                        ' Payloads arrive in item order: tools, parameters, jobs, qualifier
                        ' settings, I/O, VIN. Tools and parameters are therefore applied before
                        ' the jobs that refer to them.
                        CopyToCurrent(readItems)

                        ' Reading qualifier settings can change the device's network data, so the
                        ' stored address is rebuilt from the device just updated.
                        If items.Any(Function(si) si.[Switch](Function(t) False, Function(p) False, Function(j) False, Function() True, Function() False, Function() False)) Then
                            ' Update CurrentDeviceAddress to match the data just read.
                            If _app.CurrentDeviceAddress Is Nothing Then
                                ' With no stored address, build one with no file name and version
                                ' 0.0.0. Otherwise keep the existing file name and version and
                                ' take the rest from the device.
                                _app.CurrentDeviceAddress = DeviceAddress.FromDevice(_app.CurrentDevice, Nothing, New Version(0, 0, 0))
                            Else
                                _app.CurrentDeviceAddress = DeviceAddress.FromDevice(_app.CurrentDevice, _app.CurrentDeviceAddress.FileName, _app.CurrentDeviceAddress.Version)
                            End If
                        End If
                    End Sub)
            End If
            ' Progress spans 0 to the item count. Each item emits its 0-based index before it
            ' starts, so three items report 0, 1 and 2.
            operation.MinProgress = 0
            operation.MaxProgress = items.Count
            ' ShowDialog blocks until the progress window closes. Value unwraps its nullable
            ' result, so True means the window set DialogResult to True.
            Return (New ProgressWindow(operation) With {
                .Owner = Me
            }).ShowDialog().Value
        End Function

        ''' <summary>
        ''' Copies read payloads into the current device. Parameters and job steps read into the
        ''' clone still point at clone tools and parameters, so those links are rebound to the
        ''' current device's objects before CopyTo. Without this, the current device would keep
        ''' referring to the discarded clone.
        ''' </summary>
        Private Sub CopyToCurrent(ByVal items As IEnumerable(Of SyncItemData))
            Dim device = DirectCast(_app.CurrentDevice, Device2N)

            For Each item In items
                item.[Switch](
                    Sub(t) t.CopyTo(device.Tools(t.Number - 1)),
                    Sub(p)
                        If p.Tool IsNot Nothing Then
                            ' Points the parameter at the current device's tool with the same
                            ' number.
                            p.SwapTool(device.Tools(p.Tool.Number - 1))
                        End If
                        p.CopyTo(device.Parameters(p.Number - 1))
                    End Sub,
                    Sub(j)
                        For Each stepItem In j.Steps
                            ' Steps without an item stay as they are; the others are given the
                            ' current device's parameter of the same number.
                            If stepItem.Item IsNot Nothing Then
                                stepItem.Item = device.Parameters(stepItem.Item.Number - 1)
                            End If
                        Next
                        j.CopyTo(device.Jobs(j.Number - 1))
                    End Sub,
                    Sub(q)
                        q.Qualifier.CopyTo(device.Settings)
                        q.Acop.CopyTo(device.AcopSettings)
                        q.Eip.CopyTo(device.EipSettings)
                        q.ToolsNet.CopyTo(device.ToolsNetSettings)
                    End Sub,
                    Sub(io)
                        ' An I/O read with no inputs and no outputs resets the device to its
                        ' default I/O instead of applying an empty configuration.
                        If io.Inputs.Count = 0 AndAlso io.Outputs.Count = 0 Then
                            device.DefaultIo()
                        Else
                            device.UpdateIo(io.Inputs, io.Outputs)
                        End If
                    End Sub,
                    Sub(vinData)
                        ' VIN settings update the qualifier settings first. The selection list is
                        ' then replaced as a whole, so selections the device did not return are
                        ' dropped.
                        vinData.Item1.UpdateQualifierSettings(device.Settings)
                        device.VinSelections.Clear()
                        For Each selection In vinData.Item2
                            device.VinSelections.Add(selection)
                        Next
                    End Sub)
            Next
        End Sub

        ''' <summary>
        ''' Builds a detached Device2N with copies of the tools, parameters, jobs and the four
        ''' settings objects; I/O and VIN selections are not copied. Returns Nothing when the
        ''' current device is not a Device2N.
        ''' </summary>
        Private Function CloneCurrentDevice() As Device2N
            Dim device = TryCast(_app.CurrentDevice, Device2N)
            If device Is Nothing Then
                Return Nothing
            End If

            ' Built with the current tool count so that each copy below finds its target at Number
            ' - 1.
            Dim clone = New Device2N(device.NumberOfTools)

            For Each t In device.Tools
                t.CopyTo(clone.Tools(t.Number - 1))
            Next
            For Each p In device.Parameters
                p.CopyTo(clone.Parameters(p.Number - 1))
            Next
            For Each j In device.Jobs
                j.CopyTo(clone.Jobs(j.Number - 1))
            Next
            device.Settings.CopyTo(clone.Settings)
            device.AcopSettings.CopyTo(clone.AcopSettings)
            device.EipSettings.CopyTo(clone.EipSettings)
            device.ToolsNetSettings.CopyTo(clone.ToolsNetSettings)
            Return clone
        End Function

        ''' <summary>
        ''' Writes the selected items from a live device model to the hardware one after another. It
        ''' reports an (index, message) tuple before each item and gathers command failures into a
        ''' single RcpOperationFailedException at the end.
        ''' </summary>
        Private NotInheritable Class SyncWriteOperation
            Inherits RcpOperation(Of Tuple(Of Integer, String))
            Private ReadOnly _items As IList(Of SyncItem)
            Private ReadOnly _device As Device2N

            Public Sub New(ByVal context As RcpDeviceContext, ByVal items As IList(Of SyncItem), ByVal device As Device2N)
                MyBase.New(context)

                ' Both the list and the device are held by reference, so edits made before an item
                ' executes are what gets written.
                _items = items
                _device = device
            End Sub

            Protected Overrides Function Execute(ByVal methods As IProtocolOperationMethods, ByVal cancelToken As CancellationToken, ByVal progress As Action(Of Tuple(Of Integer, String))) As Task
                ' Each item produces a progress tuple, then its nested write. Defer waits to
                ' create the nested operation until its sequence is subscribed. The nested results
                ' are mapped to Nothing so the sequence keeps the tuple element type.
                Dim myObservables = _items.Select(Function(si, index) Observable.Return(Tuple.Create(index, GetItemName(si))).Concat(Observable.Defer(Function() ExecuteItemOperation(si, methods)).Do(Sub(v) Return, Sub(ex) Return).Select(Function(u) CType(Nothing, Tuple(Of Integer, String)))))
                ' Each element reaches the subscriber as either a value or a caught
                ' RcpCommandFailedException. A failing item is therefore recorded while the next
                ' item still runs.
                Dim results = Observable2.OnErrorResumeNext(Of Tuple(Of Integer, String), RcpCommandFailedException)(myObservables)

                ' Bridges the observable to the Task that Execute must return.
                Dim tcs = New TaskCompletionSource(Of Object)()
                Dim errors = New List(Of RcpCommandFailedException)()
                Dim subscription As IDisposable = results.Subscribe(
                    Sub(e) e.Switch(
                        Sub(t) progress.Invoke(t),
                        Sub(ex) errors.Add(ex)),
                    Sub(ex) tcs.TrySetException(ex),
                    Sub()
                        ' Collected failures fault the task together; for example, two failed jobs
                        ' give one exception carrying both. Any other exception faults it directly
                        ' through the error handler.
                        If errors.Count = 0 Then
                            tcs.TrySetResult(Nothing)
                        Else
                            tcs.TrySetException(New RcpOperationFailedException("Write completed with errors.", errors))
                        End If
                    End Sub)

                ' Cancellation disposes the subscription, so items not yet subscribed never start.
                cancelToken.Register(Sub() If subscription IsNot Nothing Then subscription.Dispose())
                Return tcs.Task
            End Function

            ''' <summary>
            ''' Message shown while an item runs; for example, tool 3 gives "Writing tool 3.".
            ''' </summary>
            Private Function GetItemName(ByVal item As SyncItem) As String
                Return item.[Switch](Function(t) String.Format("Writing tool {0}.", t), Function(p) String.Format("Writing parameter {0}.", p), Function(j) String.Format("Writing job {0}.", j), Function() "Writing qualifier settings", Function() "Writing I/O configuration", Function() "Writing VIN selections")
            End Function

            ''' <summary>
            ''' Maps each item to its nested write and looks up the 1-based number in the device at
            ''' call time. Qualifier settings are bundled with the ACOP, EtherNet/IP and ToolsNet
            ''' settings into one ControllerSettings write. VIN settings are derived from the
            ''' device's qualifier settings.
            ''' </summary>
            Private Function ExecuteItemOperation(ByVal item As SyncItem, ByVal methods As IProtocolOperationMethods) As IObservable(Of Unit)
                Return item.[Switch](
                    Function(t) methods.ExecuteNestedOperation(New WriteToolOperation(Context, _device.Tools(t - 1))),
                    Function(p) methods.ExecuteNestedOperation(New WriteParameterOperation(Context, _device.Parameters(p - 1))),
                    Function(j) methods.ExecuteNestedOperation(New WriteJobOperation(Context, _device.Jobs(j - 1), False)),
                    Function() methods.ExecuteNestedOperation(New EYFR02N.RCP.WriteSettingsOperation(Context, New EYFR02N.Model.ControllerSettings(_device.Settings, _device.AcopSettings, _device.EipSettings, _device.ToolsNetSettings))),
                    Function() methods.ExecuteNestedOperation(New WriteIoOperation(Context, New IoFile(_device.Inputs, _device.Outputs))),
                    Function() methods.ExecuteNestedOperation(New WriteVinOperation(Context, VinSelectionSettings.FromQualifierSettings(_device.Settings), _device.VinSelections)))
            End Function
        End Class

        ''' <summary>
        ''' Reads the selected items in order, emitting progress as Left values and read payloads as
        ''' Right values on one stream. Command failures are collected as in the write operation.
        ''' </summary>
        Private NotInheritable Class SyncReadOperation
            Inherits RcpOperation(Of Either(Of Tuple(Of Integer, String), SyncItemData))
            Private ReadOnly _items As IList(Of SyncItem)
            Private ReadOnly _device As Device2N
            Private ReadOnly _context As RcpDeviceContext

            Public Sub New(ByVal context As RcpDeviceContext, ByVal items As IList(Of SyncItem), ByVal device As Device2N)
                MyBase.New(context)

                _items = items
                _device = device
            End Sub

            Protected Overrides Function Execute(ByVal methods As IProtocolOperationMethods, ByVal cancelToken As CancellationToken, ByVal progress As Action(Of Either(Of Tuple(Of Integer, String), SyncItemData))) As Task
                ' Each item yields Left(index, message) followed by the Right payloads of its
                ' nested read. For example, items tool 1 then parameter 4 give Left(0, "Reading
                ' tool 1."), Right(tool), Left(1, "Reading parameter 4."), Right(parameter).
                Dim myObservables = _items.Select(Function(si, index) Observable.Return(Either(Of Tuple(Of Integer, String), SyncItemData).Left(Tuple.Create(index, GetItemName(si)))).Concat(Observable.Defer(Function() ExecuteItemOperation(si, methods)).[Select](Function(d) Either(Of Tuple(Of Integer, String), SyncItemData).Right(d))))
                ' As with the write, a failed item is recorded as an exception element and the
                ' following items still run.
                Dim results = Observable2.OnErrorResumeNext(Of Either(Of Tuple(Of Integer, String), SyncItemData), RcpCommandFailedException)(myObservables)

                Dim tcs = New TaskCompletionSource(Of Object)()
                Dim errors = New List(Of RcpCommandFailedException)()
                Dim subscription As IDisposable = results.Subscribe(
                    Sub(e) e.Switch(Sub(t) progress.Invoke(t), Sub(ex) errors.Add(ex)),
                    Sub(ex) tcs.TrySetException(ex),
                    Sub()
                        ' A clean run completes the task; otherwise every collected failure is
                        ' wrapped in one RcpOperationFailedException.
                        If errors.Count = 0 Then
                            tcs.TrySetResult(Nothing)
                        Else
                            tcs.TrySetException(New RcpOperationFailedException("Read completed with errors.", errors))
                        End If
                    End Sub)

                cancelToken.Register(Sub() If subscription IsNot Nothing Then subscription.Dispose())
                Return tcs.Task
            End Function

            Private Function GetItemName(ByVal item As SyncItem) As String
                ' Message shown while an item is read; for example, job 2 gives "Reading job 2.".
                Return item.[Switch](Function(t) String.Format("Reading tool {0}.", t), Function(p) String.Format("Reading parameter {0}.", p), Function(j) String.Format("Reading job {0}.", j), Function() "Reading qualifier settings", Function() "Reading I/O configuration", Function() "Reading VIN selections")
            End Function

            ''' <summary>
            ''' Tool and parameter reads are copied into the working device as they arrive, because
            ''' later ReadParameterOperation and ReadJobOperation calls receive that same device.
            ''' Jobs and settings are only wrapped.
            ''' </summary>
            Private Function ExecuteItemOperation(ByVal item As SyncItem, ByVal methods As IProtocolOperationMethods) As IObservable(Of SyncItemData)
                Return item.[Switch](
                    Function(t) methods.ExecuteNestedOperation(New ReadToolOperation(Context, t, ToolGroup.PrimaryRadio)).[Select](
                        Function(v)
                            ' Stored in the working device so parameter reads that follow, which
                            ' take this device, can see it.
                            v.CopyTo(_device.Tools(v.Number - 1))
                            Return SyncItemData.MakeTool(v)
                        End Function),
                    Function(p) methods.ExecuteNestedOperation(New ReadParameterOperation(Context, p, _device)).[Select](
                        Function(v)
                            ' Stored in the working device so job reads that follow, which take
                            ' this device, can see it.
                            v.CopyTo(_device.Parameters(v.Number - 1))
                            Return SyncItemData.MakeParameter(v)
                        End Function),
                    Function(j) methods.ExecuteNestedOperation(New ReadJobOperation(Context, j, _device)).[Select](Function(v) SyncItemData.MakeJob(v)),
                    Function() methods.ExecuteNestedOperation(New EYFR02N.RCP.ReadSettingsOperation(Context)).[Select](Function(v) SyncItemData.MakeQualifierSettings(v)),
                    Function() methods.ExecuteNestedOperation(New ReadIoOperation(Context)).[Select](Function(v) SyncItemData.MakeIo(v)),
                    Function() methods.ExecuteNestedOperation(New ReadVinOperation(Context)).[Select](Function(v) SyncItemData.MakeVinSelection(v)))
            End Function
        End Class

        ''' <summary>
        ''' Closed set of sync targets. The private constructor leaves only the nested classes able
        ''' to derive from it, and Switch dispatches on the concrete type. Numbered items are
        ''' separate objects, while the three settings items are singletons compared by reference.
        ''' </summary>
        Private MustInherit Class SyncItem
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

            Public Shared Function MakeVinSelections() As SyncItem
                Return VinSelections.Instance
            End Function

            ''' <summary>
            ''' Tests the kinds in a fixed order and calls one callback, passing the number where
            ''' the kind has one. A subclass not listed here makes it throw
            ''' InvalidOperationException.
            ''' </summary>
            Public Function [Switch](Of T)(ByVal onTool As Func(Of Integer, T), ByVal onParameter As Func(Of Integer, T), ByVal onJob As Func(Of Integer, T), ByVal onQualifierSettings As Func(Of T), ByVal onIo As Func(Of T), ByVal vins As Func(Of T)) As T
                Dim tItem = TryCast(Me, Tool)
                If tItem IsNot Nothing Then Return onTool(tItem.Number)
                Dim pItem = TryCast(Me, Parameter)
                If pItem IsNot Nothing Then Return onParameter(pItem.Number)
                Dim jItem = TryCast(Me, Job)
                If jItem IsNot Nothing Then Return onJob(jItem.Number)
                If TypeOf Me Is QualifierSettings Then Return onQualifierSettings()
                If TypeOf Me Is Io Then Return onIo()
                If TypeOf Me Is VinSelections Then Return vins()
                Throw New InvalidOperationException("Unknown SyncItem type.")
            End Function

            ''' <summary>
            ''' Tool, Parameter and Job hold only a 1-based number and do not override Equals, so
            ''' two items with the same number are distinct.
            ''' </summary>
            <DebuggerDisplay("Tool {Number}")>
            Private NotInheritable Class Tool
                Inherits SyncItem
                Private ReadOnly _number As Integer

                Public Sub New(ByVal itemNumber As Integer)
                    _number = itemNumber
                End Sub

                Public ReadOnly Property Number As Integer
                    Get
                        Return _number
                    End Get
                End Property

            End Class

            <DebuggerDisplay("Parameter {Number}")>
            Private NotInheritable Class Parameter
                Inherits SyncItem
                Private ReadOnly _number As Integer

                Public Sub New(ByVal itemNumber As Integer)
                    _number = itemNumber
                End Sub

                Public ReadOnly Property Number As Integer
                    Get
                        Return _number
                    End Get
                End Property

            End Class

            <DebuggerDisplay("Job {Number}")>
            Private NotInheritable Class Job
                Inherits SyncItem
                Private ReadOnly _number As Integer

                Public Sub New(ByVal itemNumber As Integer)
                    _number = itemNumber
                End Sub

                Public ReadOnly Property Number As Integer
                    Get
                        Return _number
                    End Get
                End Property

            End Class

            Private NotInheritable Class QualifierSettings
                Inherits SyncItem

                ''' <summary>
                ''' Single shared instance; the private constructor prevents any other, which lets
                ''' Contains find it by reference.
                ''' </summary>
                Private Shared ReadOnly _instance As New QualifierSettings()

                Private Sub New()
                End Sub

                Public Shared ReadOnly Property Instance As QualifierSettings
                    Get
                        Return _instance
                    End Get
                End Property

            End Class

            Private NotInheritable Class Io
                Inherits SyncItem

                ''' <summary>
                ''' Single shared instance, like the qualifier settings item.
                ''' </summary>
                Private Shared ReadOnly _instance As New Io()

                Private Sub New()
                End Sub

                Public Shared ReadOnly Property Instance As Io
                    Get
                        Return _instance
                    End Get
                End Property

            End Class

            Private NotInheritable Class VinSelections
                Inherits SyncItem

                ''' <summary>
                ''' Single shared instance, like the qualifier settings item.
                ''' </summary>
                Private Shared ReadOnly _instance As New VinSelections()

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
        ''' Payload read from the device, tagged by kind. It is built only through the Make
        ''' functions and consumed through Switch in CopyToCurrent.
        ''' </summary>
        Private MustInherit Class SyncItemData
            Private Sub New()
            End Sub

            Public Shared Function MakeTool(ByVal value As Model.Tool) As SyncItemData
                Return New Tool(value)
            End Function

            Public Shared Function MakeParameter(ByVal value As Model.Parameter) As SyncItemData
                Return New Parameter(value)
            End Function

            Public Shared Function MakeJob(ByVal value As Model.Job) As SyncItemData
                Return New Job(value)
            End Function

            Public Shared Function MakeQualifierSettings(ByVal value As EYFR02N.Model.ControllerSettings) As SyncItemData
                Return New QualifierSettings(value)
            End Function

            Public Shared Function MakeIo(ByVal data As Model.Flash.IO.IoFile) As SyncItemData
                Return New Io(data)
            End Function

            ''' <summary>
            ''' Takes the pair returned by the VIN read: the settings that feed the qualifier
            ''' settings and the list of selections.
            ''' </summary>
            Public Shared Function MakeVinSelection(ByVal data As Tuple(Of Model.VinSelectionSettings, ICollection(Of Model.VinSelection))) As SyncItemData
                Return New VinSelection(data)
            End Function

            ''' <summary>
            ''' Calls exactly one action for the concrete payload type and returns. An unknown type
            ''' raises ArgumentException rather than the InvalidOperationException of
            ''' SyncItem.Switch.
            ''' </summary>
            Public Sub [Switch](ByVal onTool As Action(Of Model.Tool), ByVal onParameter As Action(Of Model.Parameter), ByVal onJob As Action(Of Model.Job), ByVal onQualifierSettings As Action(Of EYFR02N.Model.ControllerSettings), ByVal onIo As Action(Of IoFile), ByVal onVinSelection As Action(Of Tuple(Of Model.VinSelectionSettings, ICollection(Of Model.VinSelection))))
                Dim tData = TryCast(Me, Tool)
                If tData IsNot Nothing Then
                    onTool(tData.Value)
                    Return
                End If

                Dim pData = TryCast(Me, Parameter)
                If pData IsNot Nothing Then
                    onParameter(pData.Value)
                    Return
                End If

                Dim jData = TryCast(Me, Job)
                If jData IsNot Nothing Then
                    onJob(jData.Value)
                    Return
                End If

                Dim qData = TryCast(Me, QualifierSettings)
                If qData IsNot Nothing Then
                    onQualifierSettings(qData.Value)
                    Return
                End If

                Dim iData = TryCast(Me, Io)
                If iData IsNot Nothing Then
                    onIo(iData.Data)
                    Return
                End If

                Dim vData = TryCast(Me, VinSelection)
                If vData IsNot Nothing Then
                    onVinSelection(vData.Data)
                    Return
                End If

                Throw New ArgumentException("Unknown SyncItemData type.")
            End Sub

            ''' <summary>
            ''' Each wrapper holds the model object returned by its nested read, later copied into
            ''' the current device.
            ''' </summary>
            Private NotInheritable Class Tool
                Inherits SyncItemData
                Private ReadOnly _value As Model.Tool

                Public Sub New(ByVal itemValue As Model.Tool)
                    _value = itemValue
                End Sub

                Public ReadOnly Property Value As Model.Tool
                    Get
                        Return _value
                    End Get
                End Property

            End Class

            Private NotInheritable Class Parameter
                Inherits SyncItemData
                Private ReadOnly _value As Model.Parameter

                Public Sub New(ByVal itemValue As Model.Parameter)
                    _value = itemValue
                End Sub

                Public ReadOnly Property Value As Model.Parameter
                    Get
                        Return _value
                    End Get
                End Property

            End Class

            Private NotInheritable Class Job
                Inherits SyncItemData
                Private ReadOnly _value As Model.Job

                Public Sub New(ByVal itemValue As Model.Job)
                    _value = itemValue
                End Sub

                Public ReadOnly Property Value As Model.Job
                    Get
                        Return _value
                    End Get
                End Property

            End Class

            Private NotInheritable Class QualifierSettings
                Inherits SyncItemData
                Private ReadOnly _value As EYFR02N.Model.ControllerSettings

                Public Sub New(ByVal itemValue As EYFR02N.Model.ControllerSettings)
                    _value = itemValue
                End Sub

                Public ReadOnly Property Value As EYFR02N.Model.ControllerSettings
                    Get
                        Return _value
                    End Get
                End Property

            End Class

            Private NotInheritable Class Io
                Inherits SyncItemData
                Private ReadOnly _data As IoFile

                Public Sub New(ByVal itemData As IoFile)
                    _data = itemData
                End Sub

                Public ReadOnly Property Data As IoFile
                    Get
                        Return _data
                    End Get
                End Property

            End Class

            Private NotInheritable Class VinSelection
                Inherits SyncItemData
                Private ReadOnly _data As Tuple(Of Model.VinSelectionSettings, ICollection(Of Model.VinSelection))

                Public Sub New(ByVal itemData As Tuple(Of Model.VinSelectionSettings, ICollection(Of Model.VinSelection)))
                    _data = itemData
                End Sub

                Public ReadOnly Property Data As Tuple(Of Model.VinSelectionSettings, ICollection(Of Model.VinSelection))
                    Get
                        Return _data
                    End Get
                End Property

            End Class
        End Class

        ''' <summary>
        ''' Extracts the numbers of one item kind. For example, items Tool 2, Job 1, Tool 5 give
        ''' Tools = 2, 5 and Jobs = 1. The -1 results in each projection never appear because Where
        ''' has already kept only that kind.
        ''' </summary>
        Private Class SyncItemHelper
            Public Shared Function Tools(ByVal source As IEnumerable(Of SyncItem)) As IEnumerable(Of Integer)
                Return source.Where(Function(i) i.[Switch](Function(t) True, Function(p) False, Function(j) False, Function() False, Function() False, Function() False)) _
                    .Select(Function(i) i.[Switch](Function(t) t, Function(p) -1, Function(j) -1, Function() -1, Function() -1, Function() -1))
            End Function

            ''' <summary>
            ''' Parameter numbers in list order, used to name invalid parameters.
            ''' </summary>
            Public Shared Function Parameters(ByVal source As IEnumerable(Of SyncItem)) As IEnumerable(Of Integer)
                Return source.Where(Function(i) i.[Switch](Function(t) False, Function(p) True, Function(j) False, Function() False, Function() False, Function() False)) _
                    .Select(Function(i) i.[Switch](Function(t) -1, Function(p) p, Function(j) -1, Function() -1, Function() -1, Function() -1))
            End Function

            ''' <summary>
            ''' Job numbers in list order, used to name invalid jobs.
            ''' </summary>
            Public Shared Function Jobs(ByVal source As IEnumerable(Of SyncItem)) As IEnumerable(Of Integer)
                Return source.Where(Function(i) i.[Switch](Function(t) False, Function(p) False, Function(j) True, Function() False, Function() False, Function() False)) _
                    .Select(Function(i) i.[Switch](Function(t) -1, Function(p) -1, Function(j) j, Function() -1, Function() -1, Function() -1))
            End Function
        End Class
    End Class
End Namespace
