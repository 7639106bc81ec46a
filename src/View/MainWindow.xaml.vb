' Code-behind for the main window. On load it adds the entry assembly's version to the title
' converter's base text, refreshes the title binding, and picks a view model for the current
' device. Setting DataContext raises DataContextChanged, which swaps the edit panel to match the
' device kind, so both handlers read the same _app.CurrentDevice. SelectDevice opens a modal
' dialog and asks the application to load a device from the chosen IP endpoint.
Imports System.Globalization
Imports System.Net
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports WELVANEX.Configurator.Model
Namespace View
Friend NotInheritable Class MainWindow
    Private ReadOnly _app As Application = Application.Current


    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim dataTitleConverter = CType(FindResource("TitleConv"), TitleConverter)
        Dim version As Version = Assembly.GetEntryAssembly().GetName().Version
        dataTitleConverter.Base &= String.Format(CultureInfo.CurrentCulture, " v{0}.{1}.{2}", version.Major, version.Minor, version.Build)

        ' Base was changed outside the binding system, so the title has to be pushed to the window
        ' again to show the suffix.
        BindingOperations.GetBindingExpression(Me, TitleProperty).UpdateTarget()
        ' Other kinds leave DataContext unchanged, so DataContextChanged is not raised for them
        ' from here.
        If _app.CurrentDevice.Kind = DeviceKind.WELVANEX Then
            DataContext = New ViewModel.DeviceViewModel(CType(_app.CurrentDevice, Model.Device))
        ElseIf _app.CurrentDevice.Kind = DeviceKind.PELTALIN Then
            DataContext = New PELTALIN.ViewModel.MPDeviceViewModel(CType(_app.CurrentDevice, PELTALIN.Model.MPDevice))
        End If
    End Sub

    Public Sub SelectDevice()
        Dim vm = New ViewModel.SelectDeviceViewModel(_app.Settings)
        ' Only an WELVANEX view model supplies the previous address.
        Dim existing = TryCast(DataContext, ViewModel.DeviceViewModel)
        If (existing IsNot Nothing) Then
            vm.IpAddress = existing.Settings.IpAddress
        End If

        Dim res = (New SelectDeviceWindow(vm) With {.Owner = Me}).ShowDialog()
        ' res is a nullable Boolean, and Nothing or False both fail this test. The device is
        ' loaded only when the dialog returned True and asked to load from an IP address.
        If (Not (res = False).GetValueOrDefault() AndAlso vm.LoadFromIp) Then
            _app.LoadDevice(Nothing, New IPEndPoint(vm.IpAddress, vm.Port))
        End If
    End Sub


    ''' <summary>
    ''' Both EYFR02 kinds share one edit container, and any other kind gets a plain text
    ''' placeholder.
    ''' </summary>
    Private Sub MainWindow_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Select Case _app.CurrentDevice.Kind
            Case DeviceKind.WELVANEX
                editHolder.Child = New EditContainer
            Case DeviceKind.PELTALIN
                editHolder.Child = New PELTALIN.View.EditContainer
            Case DeviceKind.EYFR02_1
                editHolder.Child = New EYFR02N.View.EditContainer

            Case DeviceKind.EYFR02_2
                editHolder.Child = New EYFR02N.View.EditContainer

            Case Else
                editHolder.Child = New TextBlock() With {.Text = "Unknown device kind."}
        End Select
    End Sub
End Class
End Namespace
