' Code-behind for a view that reads and writes a device's controller settings and shows a live
' clock. Loaded starts a half-second DispatcherTimer that pushes DateTime.Now into the CurrentTime
' dependency property, and Unloaded stops it and detaches the Tick handler. ReadSettings and
' WriteSettings run operations through the application's PerformOperation and subscribe to the
' resulting observable. A read copies the four settings sections into the current Device2N, a
' write sends them from it, and any failure is shown in a message box. SetTimeNow clears the view
' model's time offset.
Imports ZenroRo
Imports WELVANEX.Configurator.EYFR02N.Model
Imports WELVANEX.Configurator.EYFR02N.RCP
Imports System.Reactive
Imports System.Windows
Imports System.Windows.Threading
Imports WELVANEX.Configurator.EYFR02N.ViewModel

Namespace EYFR02N.View
Friend NotInheritable Class ControllerSettingsView
    Private ReadOnly _app As Application = Application.Current
    ''' <summary>
    ''' Shared by Loaded and Unloaded, which start and stop it and add and remove the UpdateTime
    ''' handler as a pair.
    ''' </summary>
    Private ReadOnly _timer As New DispatcherTimer()

    ''' <summary>
    ''' The metadata default DateTime.Now is evaluated once, when the property is registered, so it
    ''' holds that moment until the first tick replaces it.
    ''' </summary>
    Public Shared ReadOnly CurrentTimeProperty As DependencyProperty = DependencyProperty.Register("CurrentTime", GetType(DateTime), GetType(ControllerSettingsView), New FrameworkPropertyMetadata(DateTime.Now))

    Public Property CurrentTime As DateTime
        Get
            Return GetValue(CurrentTimeProperty)
        End Get
        Set(value As DateTime)
            SetValue(CurrentTimeProperty, value)
        End Set
    End Property

    Private Sub ControllerSettingsView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        _timer.Interval = TimeSpan.FromSeconds(0.5)
        AddHandler _timer.Tick, AddressOf UpdateTime
        _timer.Start()
    End Sub

    Private Sub ControllerSettingsView_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        _timer.Stop()
        RemoveHandler _timer.Tick, AddressOf UpdateTime
    End Sub

    Private Sub ReadSettings(sender As Object, e As RoutedEventArgs)
        ' On success each section is copied into the device's existing settings objects rather
        ' than replacing them, so anything bound to those instances keeps its reference and sees
        ' the new values.
        _app.PerformOperation(Of EYFR02N.Model.ControllerSettings)(1, New ReadSettingsOperation(_app.CurrentDeviceContext)) _
            .Subscribe(
            Sub(s)

                ' CType throws if the current device is not a Device2N.
                Dim device = CType(_app.CurrentDevice, Device2N)

                s.Qualifier.CopyTo(device.Settings)
                s.Acop.CopyTo(device.AcopSettings)
                s.Eip.CopyTo(device.EipSettings)
                s.ToolsNet.CopyTo(device.ToolsNetSettings)
            End Sub,
            Sub(ex)
                MessageBox.Show(String.Format("Could not read settings:{0}{1}",
                                              Environment.NewLine,
                                              ex.Message),
                                PathHelper.MessageBoxTitle,
                                MessageBoxButton.OK,
                                MessageBoxImage.Error)
            End Sub)
    End Sub

    Private Sub WriteSettings(sender As Object, e As RoutedEventArgs)
        Dim d = CType(_app.CurrentDevice, Device2N)
        ' The write is refused if any of the four sections reports a validation error, so a mix of
        ' valid and invalid values is never sent.
        If d.Settings.HasError OrElse
            d.AcopSettings.HasError OrElse
            d.EipSettings.HasError OrElse
            d.ToolsNetSettings.HasError Then
            MessageBox.Show("Cannot write controller settings because some settings are invalid.",
                            PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        ' Computed before the write, because the completion handler refreshes the current device
        ' address that this comparison is made against.
        Dim restartRequired = Not d.Settings.IpAddress.Equals(_app.CurrentDeviceAddress.Address.Address)
        _app.PerformOperation(Of Unit)(1, New WriteSettingsOperation(_app.CurrentDeviceContext, New EYFR02N.Model.ControllerSettings(d.Settings, d.AcopSettings, d.EipSettings, d.ToolsNetSettings))) _
            .Subscribe(
            Sub(u)
                ' nothing to do
            End Sub,
            Sub(ex)
                MessageBox.Show(String.Format("Could not write settings:{0}{1}",
                                              Environment.NewLine,
                                              ex.Message),
                                PathHelper.MessageBoxTitle,
                                MessageBoxButton.OK,
                                MessageBoxImage.Error)
            End Sub,
            Sub()
                ' With Rx semantics this completion callback runs only when the write finished
                ' without error, so the refresh and restart prompt follow a successful write only.
                _app.RefreshCurrentDeviceAddress()
                If restartRequired Then
                    MessageBox.Show(String.Format(My.Resources.RestartPrompt, "Qualifier Settings writen."), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                End If
            End Sub)
    End Sub

    Private Sub SetTimeNow(sender As Object, e As RoutedEventArgs)
        Dim v = TryCast(DataContext, Device2NViewModel)
        If Not v Is Nothing Then
            ' Setting the offset to zero is how the time is set to now; nothing happens when the
            ' DataContext is not a Device2NViewModel.
            v.Settings.TimeOffset = TimeSpan.Zero
        End If
    End Sub

    Private Sub UpdateTime(sender As Object, e As EventArgs)
        ' Ticks are skipped while the user is typing in the picker or its dropdown is open, so the
        ' clock does not overwrite a value being entered.
        If dtp.IsKeyboardFocusWithin OrElse dtp.IsOpen Then
            Return
        End If
        CurrentTime = DateTime.Now
    End Sub

End Class
End Namespace
