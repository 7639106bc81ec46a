' Lets the user choose a device from recent entries, a configuration file or a network search, and
' loads it through the application. DialogResult tells the caller how the window ended: True after
' connecting to an address or a listed device, False after loading a file. The search subscription
' is kept in a field so that a second click can drop it.
Imports WELVANEX.Configurator.ViewModel
Imports WELVANEX.Configurator.RCP
Imports System.IO
Imports System.Threading
Imports System.Reactive.Linq
Imports System.Windows
Imports System.Windows.Input
Namespace View
Friend NotInheritable Class SelectDeviceWindow

  Private ReadOnly _app As Application = Application.Current
  Private ReadOnly _vm As SelectDeviceViewModel
  Private _searchOp As IDisposable

  Public Sub New(viewModel As SelectDeviceViewModel)
    If viewModel Is Nothing Then Throw New ArgumentNullException("viewModel")
    InitializeComponent()
    _vm = viewModel
    DataContext = viewModel
  End Sub

  Private Sub Connect(sender As Object, e As RoutedEventArgs)
    _vm.LoadFromIp = True
    Me.DialogResult = True
    Me.Close()
  End Sub

  Private Sub Browse(sender As Object, e As RoutedEventArgs)
    ' Starts the file dialog in the folder of the first recent device that has a non-blank file
    ' name, but only if that folder still exists.
    Dim filePath As String = _vm.RecentDevices.Select(Function(da) da.FileName) _
    .Where(Function(n) Not String.IsNullOrWhiteSpace(n)) _
    .Select(Function(n) Path.GetDirectoryName(n)).FirstOrDefault
    Dim dlg As New Microsoft.Win32.OpenFileDialog
    If Not String.IsNullOrWhiteSpace(filePath) AndAlso Directory.Exists(filePath) Then
      dlg.InitialDirectory = filePath
    End If
    dlg.Title = "Load Configuration"
    dlg.Filter = My.Resources.Resources.AnyDeviceFilter
    If dlg.ShowDialog <> True Then Return
    filePath = dlg.FileName
    If Not String.IsNullOrWhiteSpace(filePath) AndAlso _app.LoadDevice(filePath) Then
      Me.DialogResult = False
      Me.Close()
    End If
  End Sub

  Private Sub SearchNetwork(sender As Object, e As RoutedEventArgs)
    ' Disposing the previous search first stops results from an earlier search from being added to
    ' the cleared list.
    If _searchOp IsNot Nothing Then
      _searchOp.Dispose()
      _searchOp = Nothing
    End If
    ' The button toggles: from Recent it starts a search, and from any other status it returns to
    ' Recent, with the search already disposed above.
    If _vm.SearchStatus = WELVANEX.Configurator.ViewModel.DeviceSearchStatus.Recent Then
      _vm.NetworkDevices.Clear()
      _vm.SearchStatus = WELVANEX.Configurator.ViewModel.DeviceSearchStatus.Searching
      Dim searchOp = New SearchOperation(_app.CurrentDeviceContext)
      ' ObserveOn the captured UI context so that each found device is added to the bound
      ' collection on the dispatcher thread.
      _searchOp = searchOp.Execute.ObserveOn(SynchronizationContext.Current).Subscribe(Sub(di) _vm.NetworkDevices.Add(di),
        Sub(ex As Exception)
          MessageBox.Show(String.Format("Search for devices failed:{0}{1}", Environment.NewLine, ex.Message), ZenroRo.PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Sub,
        Sub()
          _vm.SearchStatus = WELVANEX.Configurator.ViewModel.DeviceSearchStatus.SearchComplete
        End Sub)
    Else
      _vm.SearchStatus = WELVANEX.Configurator.ViewModel.DeviceSearchStatus.Recent
    End If
  End Sub

  Private Sub ConnectToDevice(sender As Object, e As ExecutedRoutedEventArgs)
    ' The command parameter is either a recent DeviceAddress or a DeviceInfo from the search, and
    ' any other value does nothing.
    Dim file As DeviceAddress = TryCast(e.Parameter, DeviceAddress)
    If file IsNot Nothing Then
      If _app.LoadDevice(file) Then
        Me.DialogResult = True
        Me.Close()
      End If
    Else
      Dim netDevice As DeviceInfo = TryCast(e.Parameter, DeviceInfo)
      If netDevice IsNot Nothing AndAlso _app.LoadDevice(netDevice.Name, netDevice.Address) Then
        Me.DialogResult = True
        Me.Close()
      End If
    End If
  End Sub
End Class
End Namespace
