' Holds the WPF application's single current device model, its network or file address, and four
' TCP transceivers, one per operator, that carry protocol operations to the device. Loading a
' device from a file or through a network connect sets CurrentDeviceAddress and CurrentDevice.
' That rebuilds the transceivers, swaps the main window's view model and pushes the entry to the
' front of the recent-devices list. Every protocol exchange that uses the per-operator
' transceivers goes through PerformOperation. It marks the operator busy, drives OperationState
' and the status message, and frees the operator when the returned observable ends. Settings are
' rewritten to XML on every Updated event and again on exit, and a one-shot timer clears each
' status message three seconds after it is set.
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reactive
Imports System.Reactive.Disposables
Imports System.Reactive.Linq
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading
Imports System.Xml.Linq
Imports ZenroRo
Imports ZenroRo.Communication
Imports ZenroRo.Extensions
Imports ZenroRo.Reactive
Imports ZenroRo.Reactive.Communication
Imports WELVANEX.Configurator.EYFR02N.Model
Imports WELVANEX.Configurator.EYFR02N.Serialization
Imports WELVANEX.Configurator.EYFR02N.ViewModel
Imports WELVANEX.Configurator.PELTALIN.Model
Imports WELVANEX.Configurator.PELTALIN.Serialization
Imports WELVANEX.Configurator.PELTALIN.ViewModel
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.RCP
Imports WELVANEX.Configurator.View
Imports WELVANEX.Configurator.ViewModel


Public Class Application
    Inherits System.Windows.Application
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Decides in the CurrentDeviceAddress setter whether a new address needs new transceivers;
    ''' addresses it calls equal keep the existing connections.
    ''' </summary>
    Private Shared ReadOnly _addressComparer As New DeviceAddressIpEqualityComparer()
    Private Shared ReadOnly SettingsPath As String = Path.Combine(PathHelper.UserDirectory, "settings.xml")
    Private _settings As New ApplicationSettings()
    Private _currentDevice As DeviceBase
    ''' <summary>
    ''' Four slots indexed by operator minus one; slot i connects to the address's port plus i, and
    ''' every slot is Nothing until an address is assigned.
    ''' </summary>
    Private ReadOnly _transceivers As ProtocolTransceiver() = New ProtocolTransceiver(3) {}
    Private _currentDeviceAddress As DeviceAddress
    Private _currentContext As New RcpDeviceContext()
    Private _operationState As OperationState
    Private _operationStatusMessage As String
    ''' <summary>
    ''' One-shot timer: a period of -1 ms means it never repeats, so each Change call arms a single
    ''' firing that sets the message to Nothing from a timer thread. It is also armed at
    ''' construction, so it fires once three seconds after start.
    ''' </summary>
    Private ReadOnly _statusResetTimer As Timer = New Timer(Sub(state) OperationStatusMessage = Nothing, Nothing, TimeSpan.FromSeconds(3), TimeSpan.FromMilliseconds(-1))
    ''' <summary>
    ''' Per-operator readiness flags, all False until Startup sets them; a False slot means that
    ''' operator has an operation in flight.
    ''' </summary>
    Private ReadOnly _readyForOperation As Boolean() = New Boolean(3) {}

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ' Any failure reading or parsing the settings file is swallowed, leaving the default
        ' settings in place.
        Try
            If File.Exists(SettingsPath) Then
                _settings = ApplicationSettings.Load(XElement.Load(SettingsPath))
            End If
        Catch ex As Exception

        End Try

        ' Attached after loading so the handler sits on the instance actually in use; each update
        ' rewrites the whole settings file.
        AddHandler _settings.Updated, Sub(ss, se) SaveSettings()
        ' Assigned to the field directly, so no view model is built and no change notification is
        ' raised for this initial device.
        _currentDevice = New Device()

        Dim mainView = New MainWindow()
        Me.MainWindow = mainView
        MainWindow.Show()
        ShutdownMode = ShutdownMode.OnMainWindowClose
        mainView.SelectDevice()

        ' Until this loop runs, PerformOperation returns an empty observable for every operator.
        For i = 1 To 4
            SetOperatorReadyForOperation(i, True)
        Next
    End Sub

    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        SaveSettings()
    End Sub

    ''' <summary>
    ''' The user directory is created on demand because the first save can happen before any file
    ''' exists there.
    ''' </summary>
    Private Sub SaveSettings()
        If Not Directory.Exists(PathHelper.UserDirectory) Then
            Directory.CreateDirectory(PathHelper.UserDirectory)
        End If

        _settings.Save().Save(SettingsPath)
    End Sub

    Public ReadOnly Property Settings As ApplicationSettings
        Get
            Return _settings
        End Get
    End Property
    Public Property CurrentDevice As DeviceBase
        Get
            Return _currentDevice
        End Get
        Set(value As DeviceBase)
            ' Reference comparison: reassigning the same instance returns early and does not reset
            ' the device context.
            If value Is _currentDevice Then
                Return
            End If

            _currentDevice = value
            ' The view model is chosen by Kind and the value is cast to match it; both EYFR02
            ' kinds share Device2NViewModel.
            If value Is Nothing Then
                MainWindow.DataContext = Nothing
            ElseIf value.Kind = DeviceKind.WELVANEX Then
                MainWindow.DataContext = New DeviceViewModel(CType(value, Device))
            ElseIf value.Kind = DeviceKind.PELTALIN Then
                MainWindow.DataContext = New MPDeviceViewModel(CType(value, MPDevice))
            ElseIf value.Kind = DeviceKind.EYFR02_1 Then
                MainWindow.DataContext = New Device2NViewModel(CType(value, Device2N))
            ElseIf value.Kind = DeviceKind.EYFR02_2 Then
                MainWindow.DataContext = New Device2NViewModel(CType(value, Device2N))
            End If

            ' Each device gets a fresh RCP context, so operations built after this point use state
            ' tied to the new device.
            _currentContext = New RcpDeviceContext()
            OnPropertyChanged("CurrentDevice")
            OnPropertyChanged("CurrentDeviceContext")
        End Set
    End Property

    Public Property CurrentDeviceAddress As DeviceAddress
        Get
            Return _currentDeviceAddress
        End Get
        Set(value As DeviceAddress)
            If value = _currentDeviceAddress Then
                Return
            End If

            ' Only an address the comparer treats as different tears down and recreates the
            ' transceivers. Otherwise just the stored value changes, and in-flight connections
            ' survive.
            If Not _addressComparer.Equals(value, _currentDeviceAddress) Then
                'Dispose the current transceivers and create new ones for the new address
                For i As Integer = 0 To ((_transceivers.Length) - 1)
                    Dim t As ProtocolTransceiver = _transceivers(i)
                    If t IsNot Nothing Then
                        t.Dispose()
                    End If
                    ' Assigned on every pass, but only the first pass can raise a change because
                    ' the setter ignores an unchanged value.
                    OperationState = OperationState.None
                    If value Is Nothing Then
                        _transceivers(i) = Nothing
                    Else

                        ' Example: a base port of 5000 gives operators 1 to 4 ports 5000, 5001,
                        ' 5002 and 5003.
                        _transceivers(i) = CreateTransceiver(value, i)
                    End If
                Next
                ' ReadyForOperation depends on slot 0 being non-null, so it is re-announced
                ' whenever the slots are rebuilt or cleared.
                OnPropertyChanged("ReadyForOperation")
            End If

            _currentDeviceAddress = value
            OnPropertyChanged("CurrentDeviceAddress")
        End Set
    End Property

    ''' <summary>
    ''' Runs a connect on each operator the device kind uses, then rebuilds CurrentDeviceAddress
    ''' from the current device, keeping the stored file name and version. Values and errors from
    ''' the connect are discarded, and a kind outside the listed ones does nothing.
    ''' </summary>
    Public Sub RefreshCurrentDeviceAddress()
        Dim operation As IObservable(Of DeviceInfo)
        Select Case _currentDevice.Kind
            Case DeviceKind.WELVANEX, DeviceKind.EYFR02_1, DeviceKind.EYFR02_2
                ' Requires CurrentDeviceAddress to be set. Every PerformOperation call runs when
                ' the chain is built, so all four PELTALIN operators are marked busy at once; Concat
                ' then connects them one after another.
                operation = PerformOperation(1, New ConnectOperation(CurrentDeviceContext, CurrentDeviceAddress.Address))
            ' PELTALIN devices are reached on all four operator ports, one connect per port in
            ' sequence.
            Case DeviceKind.PELTALIN
                operation = PerformOperation(1, New ConnectOperation(CurrentDeviceContext, CurrentDeviceAddress.Address)) _
                .Concat(PerformOperation(2, New ConnectOperation(CurrentDeviceContext, CurrentDeviceAddress.Address))) _
                .Concat(PerformOperation(3, New ConnectOperation(CurrentDeviceContext, CurrentDeviceAddress.Address))) _
                .Concat(PerformOperation(4, New ConnectOperation(CurrentDeviceContext, CurrentDeviceAddress.Address)))
            Case Else
                Return
        End Select

        ' Finally runs on completion, error or disposal, so the address is rebuilt whatever the
        ' connect outcome. With no stored address it gets no file name and version 0.0.0, and the
        ' empty error handler keeps a failed connect from escaping as an unhandled exception.
        operation.Finally(
        Sub()
            If _currentDeviceAddress Is Nothing Then
                CurrentDeviceAddress = DeviceAddress.FromDevice(_currentDevice, Nothing, New Version(0, 0, 0))
            Else
                CurrentDeviceAddress = DeviceAddress.FromDevice(_currentDevice, _currentDeviceAddress.FileName, _currentDeviceAddress.Version)
            End If
        End Sub).
        Subscribe(Sub(v) Return, Sub(ex) Return)
    End Sub

    Public ReadOnly Property CurrentDeviceContext As RcpDeviceContext
        Get
            Return _currentContext
        End Get
    End Property

    ''' <summary>
    ''' Set only inside this class: InProgress when an operation starts, then Complete, Failed or
    ''' None as operations end or transceivers are replaced.
    ''' </summary>
    Public Property OperationState As OperationState
        Get
            Return _operationState
        End Get
        Private Set(value As OperationState)
            If value = _operationState Then
                Return
            End If

            _operationState = value
            OnPropertyChanged("OperationState")
        End Set
    End Property

    Public Property OperationStatusMessage As String
        Get
            Return _operationStatusMessage
        End Get
        Set(value As String)
            ' Ordinal comparison means only an exact repeat is ignored; a repeat neither notifies
            ' nor restarts the clear timer.
            If String.Equals(value, _operationStatusMessage, StringComparison.Ordinal) Then
                Return
            End If

            _operationStatusMessage = value
            OnPropertyChanged("OperationStatusMessage")

            If Not String.IsNullOrEmpty(_operationStatusMessage) Then
                ' Each new non-empty message restarts the countdown, so the latest message stays
                ' for a full three seconds. Setting Nothing does not re-arm the timer.
                _statusResetTimer.Change(TimeSpan.FromSeconds(3), TimeSpan.FromMilliseconds(-1))
            End If
        End Set
    End Property

    Public ReadOnly Property ReadyForOperation As Boolean
        Get
            ' True only when no operator is busy and transceivers exist; one busy operator makes
            ' the whole application report not ready.
            Return _readyForOperation.All(Function(r) r) AndAlso (_transceivers(0) IsNot Nothing)
        End Get
    End Property

    Private Sub SetOperatorReadyForOperation([operator] As Integer, value As Boolean)
        ' Operator numbers outside 1 to 4 are ignored silently, and an unchanged flag raises no
        ' notification.
        If [operator] < 1 OrElse [operator] > 4 OrElse value = _readyForOperation(([operator] - 1)) Then
            Return
        End If

        _readyForOperation(([operator] - 1)) = value
        OnPropertyChanged("ReadyForOperation")
    End Sub

    ''' <summary>
    ''' The offset is the zero-based slot index, added to the base port.
    ''' </summary>
    Private Function CreateTransceiver(address As DeviceAddress, offset As Integer) As ProtocolTransceiver
        Return New ProtocolTransceiver(New SocketIO( _
                                       Function() New Socket(AddressFamily.InterNetwork, SocketType.Stream, Sockets.ProtocolType.Tcp), _
                                       New IPEndPoint(
                                            address.Address.Address,
                                            address.Address.Port + offset)))
    End Function

    Private Sub OperationFinished(status As OperationState)
        OperationState = status
    End Sub

    ''' <summary>
    ''' Converts the end of an operation into OperationState. Disposing early, while still
    ''' InProgress, counts as Complete. An error maps to Failed and normal completion to Complete.
    ''' Those handlers sit after ObserveOn(Dispatcher), so they run on the UI dispatcher.
    ''' </summary>
    Private Function WrapOperation(Of T)(operation As IObservable(Of T)) As IObservable(Of T)
        Return Observable.Create(Of T)(Function(obs)
                                           Return New CompositeDisposable( _
                                               operation.Subscribe(obs),
                                               Disposable.Create(Sub()
                                                                     ' The guard keeps disposal from overwriting a state
                                                                     ' that was already set to Failed or Complete.
                                                                     If OperationState = OperationState.InProgress Then
                                                                         OperationFinished(OperationState.Complete)
                                                                     End If
                                                                 End Sub))


                                       End Function) _
            .ObserveOn(Dispatcher) _
            .Do(Sub(v) Return,
                Sub(ex) OperationFinished(OperationState.Failed),
                Sub() OperationFinished(OperationState.Complete))
    End Function


    ''' <summary>
    ''' PerformOperation checks the operator number before the null operation. A busy operator
    ''' yields an empty observable with no state or message change. Otherwise the operator is marked
    ''' busy at call time, not at subscription, and stays busy until the returned observable
    ''' terminates or is disposed.
    ''' </summary>
    Public Function PerformOperation(Of T)([operator] As Integer, operation As IProtocolOperation(Of T)) As IObservable(Of T)
        If [operator] < 1 OrElse [operator] > _transceivers.Length Then
            Throw New ArgumentOutOfRangeException("operator", "Invalid operator number")
        End If

        If operation Is Nothing Then
            Throw New ArgumentNullException("operation")
        End If

        If Not _readyForOperation(([operator] - 1)) Then
            Return Observable.Empty(Of T)()
        End If

        OperationState = OperationState.InProgress
        ' The message names the current device's kind, which assumes CurrentDevice is set.
        OperationStatusMessage = String.Format("Communicating with {0}", [CurrentDevice].Kind)
        Dim transceiver = _transceivers(([operator] - 1))
        SetOperatorReadyForOperation([operator], False)

        ' Finally frees the operator after WrapOperation has recorded the outcome.
        ' SynchronizationContext.Current is captured when this method is called, so a caller on
        ' the UI thread gets its callbacks there.
        Return WrapOperation(transceiver.PerformOperationAsync(operation)) _
            .Finally(Sub() SetOperatorReadyForOperation([operator], True)) _
            .ObserveOn(SynchronizationContext.Current)
    End Function

    ''' <summary>
    ''' ReadSingleItem copies each received value into the caller's item in place and reports
    ''' completion through the status message. An RcpCommandFailedException with code 129 resets the
    ''' item and shows no dialog; any other error shows a dialog naming the item type.
    ''' </summary>
    Public Sub ReadSingleItem(Of T As {NamedModelBase, ICopyable(Of T)})([operator] As Integer, operation As IProtocolOperation(Of T), item As T, index As Integer)
        PerformOperation([operator], operation).Subscribe(
            Sub(i) i.CopyTo(item),
            Sub(ex)
                Dim fex = TryCast(ex, RcpCommandFailedException)
                If fex IsNot Nothing AndAlso fex.Code = 129 Then
                    item.Reset()
                    Return
                End If

                MessageBox.Show( _
                    String.Format("{2} read failed:{0}{1}", Environment.NewLine, ex.Message, GetType(T).Name),
                    PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            End Sub,
            Sub() OperationStatusMessage = String.Format("{0} read complete", GetType(T).Name))
    End Sub

    ''' <summary>
    ''' WriteSingleItem ignores values from the write. typeName only labels the error dialog and the
    ''' completion message.
    ''' </summary>
    Public Sub WriteSingleItem([operator] As Integer, typeName As String, operation As IProtocolOperation(Of Unit))
        PerformOperation([operator], operation).Subscribe(
            Sub(i) Return,
            Sub(ex)
                MessageBox.Show( _
                    String.Format("{2} write failed:{0}{1}", Environment.NewLine, ex.Message, typeName),
                    PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            End Sub,
            Sub() OperationStatusMessage = String.Format("{0} write complete", typeName))
    End Sub

    ''' <summary>
    ''' ReadMacOperation yields six bytes: copied from reply data offsets 2 to 7 when data byte 0 is
    ''' 1, and six zeros otherwise. A failed or cancelled command also produces zeros rather than an
    ''' error.
    ''' </summary>
    Private NotInheritable Class ReadMacOperation
        Inherits RcpOperation(Of Byte())

        Public Sub New(context As RcpDeviceContext)
            MyBase.New(context)
        End Sub

        Protected Overrides Function Execute(methods As IProtocolOperationMethods, cancellationToken As CancellationToken, progress As Action(Of Byte())) As Task
            Dim completion = methods.SendCommand(Context.BuildCommand(RcpCommand.ReadMac), cancellationToken) _
            .ContinueWith(Function(t As Task(Of Byte()))

                              Dim result = New Byte(5) {}
                              ' Example: reply data {1, x, 0A, 0B, 0C, 0D, 0E, 0F} gives {0A, 0B,
                              ' 0C, 0D, 0E, 0F}; data starting with 0 leaves all six bytes zero.
                              If t.Status = TaskStatus.RanToCompletion Then
                                  Dim data = RcpDeviceContext.ExtractCommandData(t.Result)
                                  If data(0) = 1 Then
                                      Array.Copy(data, 2, result, 0, 6)
                                  End If
                              End If

                              ' The continuation returns a task, so ContinueWith produces a nested
                              ' task that Unwrap flattens.
                              Return result.Return()
                          End Function).Unwrap()

            Return completion.Do(progress)
        End Function
    End Class

    ''' <summary>
    ''' ReadMacAddress uses operator 1, so it does nothing if that operator is busy. Bytes are shown
    ''' as colon-separated two-digit upper-case hex, for example 00:1A:2B:3C:4D:5E.
    ''' </summary>
    Public Sub ReadMacAddress()
        If CurrentDevice Is Nothing OrElse CurrentDevice.Address Is Nothing Then
            Throw New InvalidOperationException("Cannot read MAC address without a device with an IP address.")
        End If

        PerformOperation(1, New ReadMacOperation(CurrentDeviceContext)).Subscribe(
            Sub(address) MessageBox.Show( _
                String.Format("Unit at {0} has{2}MAC address {1}", CurrentDevice.Address.Address, String.Join(":", address.Select(Function(b) b.ToString("X2"))), Environment.NewLine),
                PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information),
            Sub(ex) MessageBox.Show("Could not get MAC address.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error))
    End Sub

    Public Function LoadDevice(fileName As String) As Boolean
        Try
            ' The extension, compared without regard to case, picks the serializer. For .eqs and
            ' .eqt the EYFR02N serializer receives variant 1 or 2.
            Using fs As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                Dim ext = Path.GetExtension(fileName)
                If String.Equals(ext, ".eqc", StringComparison.OrdinalIgnoreCase) Then
                    CurrentDevice = FramSerializer.Read(fs)
                ElseIf String.Equals(ext, ".eqm", StringComparison.OrdinalIgnoreCase) Then
                    CurrentDevice = PELTALIN.Serialization.FramSerializer.Read(fs)
                ElseIf String.Equals(ext, ".eqs", StringComparison.OrdinalIgnoreCase) Then
                    CurrentDevice = EYFR02N.Serialization.FramSerializer.Read(fs, 1)
                ElseIf String.Equals(ext, ".eqt", StringComparison.OrdinalIgnoreCase) Then
                    CurrentDevice = EYFR02N.Serialization.FramSerializer.Read(fs, 2)
                Else
                    MessageBox.Show("Unknown file type.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show(String.Format("Could not load device setup file {0} because:{1}{2}", fileName, Environment.NewLine, ex.Message), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End Try

        ' Built from the newly assigned device, with the file name and version 0.0.0, before the
        ' file is recorded as recent.
        CurrentDeviceAddress = DeviceAddress.FromDevice(_currentDevice, fileName, New Version(0, 0, 0))
        AddRecentDevice(fileName)
        Return True
    End Function

    ''' <summary>
    ''' Returns True as soon as the connect starts. The result arrives later: success goes through
    ''' CreateDevice, failure only to a dialog.
    ''' </summary>
    Public Function LoadDevice(name As String, address As IPEndPoint) As Boolean
        If address Is Nothing Then
            Throw New ArgumentNullException("address")
        End If

        ConnectToDevice(address,
                        Sub(ex)
                            MessageBox.Show(String.Format("Could not load device setup from {0} because:{1}{2}", address, Environment.NewLine, ex.Message), _
                                            PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                        End Sub)
        Return True
    End Function

    Public Function LoadDevice(address As DeviceAddress) As Boolean
        If address Is Nothing Then
            Throw New ArgumentNullException("address")
        End If

        ' An address with no file name is treated as a network device and connected to by
        ' endpoint.
        If String.IsNullOrWhiteSpace(address.FileName) Then
            Return LoadDevice(address.Name, address.Address)
        End If
        Return LoadDevice(address.FileName)

    End Function

    ''' <summary>
    ''' Moves a matching entry to the front or inserts the new one there, then trims the list to
    ''' MaxRecentDevices. For example, adding a match for C to [A, B, C] gives [C, A, B].
    ''' </summary>
    Public Sub AddRecentDevice(fileName As String)
        Dim address = DeviceAddress.FromDevice(_currentDevice, fileName, New Version(0, 0, 0))

        Dim comparer As IEqualityComparer(Of DeviceAddress)
        ' Network entries have no file name, so they match by IP; file entries match by file name.
        If String.IsNullOrWhiteSpace(fileName) Then
            comparer = New DeviceAddressIpEqualityComparer()
        Else
            comparer = New DeviceAddressFileNameEqualityComparer()
        End If

        For i = 0 To _settings.RecentDevices.Count - 1
            If comparer.Equals(address, _settings.RecentDevices(i)) Then
                ' A matching file entry is replaced so it picks up the current device, while a
                ' matching network entry is kept as stored and only moved.
                If Not String.IsNullOrWhiteSpace(fileName) Then
                    _settings.RecentDevices(i) = address
                End If

                _settings.RecentDevices.Move(i, 0)
                Return
            End If
        Next

        _settings.RecentDevices.Insert(0, address)
        ' When the list was already full, the oldest entry at the end drops off.
        While _settings.RecentDevices.Count > ApplicationSettings.MaxRecentDevices
            _settings.RecentDevices.RemoveAt(_settings.RecentDevices.Count - 1)
        End While
    End Sub

    Private Function GetAddressName(device As Device) As String
        ' A blank or whitespace name falls back to a fixed placeholder.
        If Not String.IsNullOrWhiteSpace(device.Settings.Name) Then
            Return device.Settings.Name
        End If
        Return "<unnamed device>"
    End Function

    ''' <summary>
    ''' ConnectToDevice connects through a temporary transceiver, not the per-operator slots, so
    ''' readiness flags and OperationState are untouched. Observable.Using disposes that transceiver
    ''' when the sequence ends or is disposed.
    ''' </summary>
    Private Sub ConnectToDevice(address As IPEndPoint, onConnectFailed As Action(Of Exception))
        ' SingleAssignmentDisposable lets the callbacks dispose their own subscription; if Dispose
        ' runs before assignment, the later assignment is disposed at once.
        Dim connectCompleteDisposable = New SingleAssignmentDisposable()
        connectCompleteDisposable.Disposable = Observable.Using(
                Function() New ProtocolTransceiver(New SocketIO(
                                                       Function() New Socket(AddressFamily.InterNetwork, SocketType.Stream, Sockets.ProtocolType.Tcp),
                                                       New IPEndPoint(address.Address, address.Port))),
                Function(trans As ProtocolTransceiver) trans.PerformOperationAsync(New ConnectOperation(CurrentDeviceContext, address))) _
                .ObserveOnDispatcher() _
                .Subscribe(
                    Sub(di)
                        ' The first device info ends the subscription and closes the temporary
                        ' connection before the device model is built.
                        connectCompleteDisposable.Dispose()
                        CreateDevice(di)
                    End Sub,
                    Sub(ex)
                        connectCompleteDisposable.Dispose()
                        onConnectFailed(ex)
                    End Sub)
    End Sub

    ''' <summary>
    ''' CreateDevice builds an empty model of the reported kind and copies the name, IP address and
    ''' port into its settings. An unrecognised kind shows a dialog and leaves the current device
    ''' and address as they were.
    ''' </summary>
    Friend Sub CreateDevice(info As DeviceInfo)
        If info Is Nothing Then
            Throw New ArgumentNullException("info")
        End If
        Dim dev As DeviceBase
        If info.Kind = DeviceKind.PELTALIN Then
            Dim newDevice = New MPDevice()
            With newDevice.Settings
                .Name = info.Name
                .IpAddress = info.Address.Address
            End With
            newDevice.AcopSettings.Port = CUShort(info.Address.Port)
            dev = newDevice
        ElseIf info.Kind = DeviceKind.WELVANEX Then
            Dim newDevice = New Device()
            With newDevice.Settings
                .Name = info.Name
                .IpAddress = info.Address.Address
            End With
            newDevice.AcopSettings.Port = CUShort(info.Address.Port)
            dev = newDevice
        ElseIf info.Kind = DeviceKind.EYFR02_1 Then
            Dim newDevice = New Device2N(1)
            With newDevice.Settings
                .Name = info.Name
                .IpAddress = info.Address.Address
            End With
            newDevice.AcopSettings.Port = CUShort(info.Address.Port)
            dev = newDevice
        ElseIf info.Kind = DeviceKind.EYFR02_2 Then
            Dim newDevice = New Device2N(2)
            With newDevice.Settings
                .Name = info.Name
                .IpAddress = info.Address.Address
            End With
            newDevice.AcopSettings.Port = CUShort(info.Address.Port)
            dev = newDevice
        Else
            MessageBox.Show(String.Format("Could not load device setup from {0} because:{1}No device was found", info.Address, Environment.NewLine), _
                            PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        ' The address, with no file name and the reported version, is set before the device.
        ' AddRecentDevice must follow the CurrentDevice assignment because it reads
        ' _currentDevice.
        CurrentDeviceAddress = DeviceAddress.FromDevice(dev, Nothing, info.Version)
        CurrentDevice = dev
        ' Nothing as the file name makes the recent-list lookup match by IP.
        AddRecentDevice(Nothing)
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raised on the caller's thread, which for the status-clear timer is a timer thread rather
    ''' than the UI thread.
    ''' </summary>
    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
