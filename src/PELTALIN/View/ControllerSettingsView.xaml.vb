' Code-behind for a settings view that reads and writes the current device's controller settings
' through asynchronous operations and keeps a clock property up to date. Loaded starts a
' half-second dispatcher timer that refreshes CurrentTime unless the date-time picker is being
' edited, and Unloaded stops it and detaches the handler. ReadSettings copies each settings group
' of the result into the current device's existing settings objects. WriteSettings packs those
' same objects into one settings value and sends it. The remaining handlers act on the view model
' taken from DataContext.
Imports System.Reactive.Linq
Imports System.Windows
Imports System.Windows.Threading

Namespace PELTALIN.View

   Partial Friend NotInheritable Class ControllerSettingsView

      ''' <summary>
      ''' DirectCast throws an InvalidCastException while the view is being constructed if the
      ''' running application object is not of this type.
      ''' </summary>
      Private ReadOnly _app As Application = DirectCast(System.Windows.Application.Current, Application)
      ''' <summary>
      ''' A DispatcherTimer raises Tick on the dispatcher thread, so UpdateTime may set the
      ''' dependency property directly.
      ''' </summary>
      Private ReadOnly _timer As New DispatcherTimer

      ''' <summary>
      ''' The default value DateTime.Now is evaluated once, when the shared field is initialized, so
      ''' CurrentTime shows that fixed moment until the first tick replaces it.
      ''' </summary>
      Public Shared ReadOnly CurrentTimeProperty As DependencyProperty = DependencyProperty.Register("CurrentTime", GetType(DateTime), GetType(ControllerSettingsView), New FrameworkPropertyMetadata(System.DateTime.Now))

      Public Sub New()

         InitializeComponent()

      End Sub

      Public Property CurrentTime As DateTime
         Get
            Return CDate(GetValue(CurrentTimeProperty))
         End Get
         Set(ByVal value As DateTime)
            SetValue(CurrentTimeProperty, value)
         End Set
      End Property

      Private Sub ControllerSettingsView_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
         ' Unloaded removes the same handler, so a view that is unloaded and loaded again ends
         ' each cycle with no Tick handler still attached.
         _timer.Interval = TimeSpan.FromSeconds(0.5)
         AddHandler _timer.Tick, AddressOf UpdateTime
         _timer.Start()
      End Sub

      Private Sub ControllerSettingsView_Unloaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Unloaded
         _timer.Stop()
         RemoveHandler _timer.Tick, AddressOf UpdateTime
      End Sub

      Private Sub ReadSettings(ByVal sender As Object, ByVal e As RoutedEventArgs)

         ' The subscription's first lambda handles the read result and the second handles failure.
         ' Each group is copied into the device's existing settings object rather than replacing
         ' the object. DirectCast requires the current device to be an MPDevice.
         _app.PerformOperation(Of Model.ControllerSettings)(1, New RCP.ReadSettingsOperation(_app.CurrentDeviceContext)).Subscribe(Sub(c)
                                                                                                         Dim d = DirectCast(_app.CurrentDevice, Model.MPDevice)
                                                                                                         c.Qualifier.CopyTo(d.Settings)
                                                                                                         c.Acop.CopyTo(d.AcopSettings)
                                                                                                         c.Eip.CopyTo(d.EipSettings)
                                                                                                         c.ToolsNet.CopyTo(d.ToolsNetSettings)
                                                                                                         c.Pfcs.CopyTo(d.PfcsSettings)
                                                                                                         c.Profinet.CopyTo(d.ProfinetSettings)
                                                                                                      End Sub, Sub(ex)
                                                                                                                  ' Failures surface only as an error message box,
                                                                                                                  ' with the exception text on a new line under the
                                                                                                                  ' heading. The device settings are left untouched.
                                                                                                                  System.Windows.MessageBox.Show(String.Format("Could not read settings:{0}{1}", System.Environment.NewLine, ex.Message), ZenroRo.PathHelper.MessageBoxTitle, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                                                                                                               End Sub)

      End Sub

      Private Sub WriteSettings(ByVal sender As Object, ByVal e As RoutedEventArgs)

         Dim device = DirectCast(_app.CurrentDevice, Model.MPDevice)

         ' The value lambda is empty because Unit carries no data. The address refresh sits in the
         ' completion lambda, which under Rx rules runs only when the write finishes without an
         ' error.
         _app.PerformOperation(Of System.Reactive.Unit)(1, New RCP.WriteSettingsOperation(_app.CurrentDeviceContext, New Model.ControllerSettings(device.Settings, device.AcopSettings, device.EipSettings, device.ToolsNetSettings, device.PfcsSettings, device.ProfinetSettings))).Subscribe(Sub(u)
                                                                                                                                                                                                                                                                  End Sub, Sub(ex)
                                                                                                                                                                                                                                                                              System.Windows.MessageBox.Show(String.Format("Could not write settings:{0}{1}", System.Environment.NewLine, ex.Message), ZenroRo.PathHelper.MessageBoxTitle, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                                                                                                                                                                                                                                                                           End Sub, Sub()
                                                                                                                                                                                                                                                                                       _app.RefreshCurrentDeviceAddress()
                                                                                                                                                                                                                                                                                    End Sub)

      End Sub

      Private Sub SetTimeNow(ByVal sender As Object, ByVal e As RoutedEventArgs)

         Dim viewModel = TryCast(Me.DataContext, PELTALIN.ViewModel.MPDeviceViewModel)
         If viewModel IsNot Nothing Then
            ' This handler does nothing when DataContext is not an MPDeviceViewModel.
            viewModel.Settings.TimeOffset = System.TimeSpan.Zero
         End If

      End Sub

      Private Sub UpdateTime(ByVal sender As Object, ByVal e As EventArgs)
         ' Skipping the refresh while the picker has keyboard focus or its drop-down is open keeps
         ' the half-second tick from overwriting a time the user is entering.
         If Not dtp.IsKeyboardFocusWithin AndAlso Not dtp.IsOpen Then
            CurrentTime = DateTime.Now
         End If
      End Sub

      Private Sub EditPfcsParameterNames(sender As Object, e As RoutedEventArgs)

         Dim viewModel = TryCast(Me.DataContext, PELTALIN.ViewModel.MPDeviceViewModel)
         If viewModel IsNot Nothing Then
            ' ShowDialog blocks until the window closes. The window edits the view model's PFCS
            ' settings object in place through its DataContext.
            Dim w As New PfcsMachineNamesWindow With {.DataContext = viewModel.PfcsSettings}
            w.ShowDialog()
         End If

      End Sub

      Private Sub SelectSerialPrintFields(sender As Object, e As RoutedEventArgs)

         Dim viewModel = TryCast(Me.DataContext, PELTALIN.ViewModel.MPDeviceViewModel)
         If viewModel IsNot Nothing Then
            ' The fields window is bound to the same Settings object that SetTimeNow changes, so
            ' its edits go straight to that object.
            Dim w As New WELVANEX.Configurator.View.SerialPrintFieldsWindow With {.DataContext = viewModel.Settings}
            w.ShowDialog()
         End If

      End Sub

   End Class

End Namespace
