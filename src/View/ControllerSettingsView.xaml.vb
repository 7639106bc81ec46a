' Code-behind for a settings panel that keeps a live clock and reads, checks and writes the
' current device's controller settings. A half-second DispatcherTimer runs between Loaded and
' Unloaded and pushes DateTime.Now into CurrentTime unless the date-time picker is being edited.
' Reading copies each section of the returned ControllerSettings onto the device's matching
' settings objects. Writing bundles those same objects and refreshes the device address once the
' write completes. The time and dialog handlers act only when DataContext is a DeviceViewModel.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports ZenroRo
Imports ZenroRo.UI
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.RCP
Imports WELVANEX.Configurator.SystemMessages
Imports WELVANEX.Configurator.ViewModel
Imports Microsoft.Windows.Controls

Namespace View
	''' <summary>
	''' Interaction logic for ControllerSettingsView.xaml
	''' </summary>
	Partial Friend NotInheritable Class ControllerSettingsView
		Inherits UserControl

		''' <summary>
		''' The DateTime.Now default is evaluated once, when the shared field is initialized, so
		''' every instance starts with that load time until the first tick.
		''' </summary>
		Public Shared ReadOnly CurrentTimeProperty As DependencyProperty = DependencyProperty.Register(NameOf(CurrentTime), GetType(DateTime), GetType(ControllerSettingsView), New FrameworkPropertyMetadata(DateTime.Now))

		Private ReadOnly _app As Application = CType(Application.Current, Application)
		Private ReadOnly _timer As New DispatcherTimer

		Public Property CurrentTime As DateTime
			Get
				Return CDate(GetValue(CurrentTimeProperty))
			End Get
			Set(value As DateTime)
				SetValue(CurrentTimeProperty, value)
			End Set
		End Property

		Public Sub New()
			InitializeComponent()
		End Sub

		Private Sub ControllerSettingsView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
			_timer.Interval = TimeSpan.FromSeconds(0.5)
			AddHandler _timer.Tick, AddressOf UpdateTime
			_timer.Start()
		End Sub

		''' <summary>
		''' Removing the handler pairs with the AddHandler in Loaded, so an unload and reload cycle
		''' keeps a single Tick subscription instead of stacking them.
		''' </summary>
		Private Sub ControllerSettingsView_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
			RemoveHandler _timer.Tick, AddressOf UpdateTime
			_timer.Stop()
		End Sub

		Private Sub ReadSettings(sender As Object, e As RoutedEventArgs)
			' Results arrive through Subscribe. On success each section is copied onto the
			' existing device settings objects rather than replacing them. On error a message box
			' shows the exception text.
			_app.PerformOperation(Of ControllerSettings)(1, New ReadSettingsOperation(_app.CurrentDeviceContext)) _
				.Subscribe(Sub(c)
							   With CType(_app.CurrentDevice, Device)
								   c.Qualifier.CopyTo(.Settings)
								   c.Acop.CopyTo(.AcopSettings)
								   c.Eip.CopyTo(.EipSettings)
								   c.ToolsNet.CopyTo(.ToolsNetSettings)
								   c.Pfcs.CopyTo(.PfcsSettings)
								   c.Profinet.CopyTo(.ProfinetSettings)
							   End With
						   End Sub,
						   Sub(ex)
							   MessageBox.Show($"Could not read settings:{Environment.NewLine}{ex.Message}",
																PathHelper.MessageBoxTitle,
																MessageBoxButton.OK, MessageBoxImage.Error)
						   End Sub)
		End Sub

		Private Sub WriteSettings(sender As Object, e As RoutedEventArgs)
			Dim currentDevice As Device = CType(_app.CurrentDevice, Device)
			' Only these four sections are checked for HasError, and any one invalid stops the
			' write before an operation is started.
			If currentDevice.Settings.HasError OrElse currentDevice.AcopSettings.HasError OrElse currentDevice.EipSettings.HasError OrElse currentDevice.ToolsNetSettings.HasError Then
				MessageBox.Show($"Cannot write controller settings because some settings are invalid.",
												PathHelper.MessageBoxTitle,
												MessageBoxButton.OK, MessageBoxImage.Error)
				Return
			End If
			' PfcsSettings and ProfinetSettings go into the payload along with the four checked
			' sections.
			_app.PerformOperation(Of System.Reactive.Unit)(1, New WriteSettingsOperation(_app.CurrentDeviceContext, _
																														  New ControllerSettings(currentDevice.Settings,
																																																			currentDevice.AcopSettings,
																																																			currentDevice.EipSettings,
																																																			currentDevice.ToolsNetSettings,
																																						 currentDevice.PfcsSettings,
								 currentDevice.ProfinetSettings))) _
				 .Subscribe(Sub(u)
								' Nothing to do
							End Sub,
						  Sub(ex)
							  MessageBox.Show($"Could not write settings:{Environment.NewLine}{ex.Message}",
																PathHelper.MessageBoxTitle,
																MessageBoxButton.OK, MessageBoxImage.Error)
						  End Sub,
						   Sub()
							   ' This third lambda is the completion callback, so the address
							   ' refresh runs only after the write finishes without error.
							   _app.RefreshCurrentDeviceAddress()
						   End Sub)
		End Sub

		Private Sub SetTimeNow(sender As Object, e As RoutedEventArgs)
			Dim viewModel = TryCast(DataContext, DeviceViewModel)
			If viewModel IsNot Nothing Then
				viewModel.Settings.TimeOffset = TimeSpan.Zero
			End If
		End Sub

		Private Sub UpdateTime(sender As Object, e As EventArgs)
			' Skipping the update while the picker has focus or is open stops the tick from
			' overwriting a value the user is typing every half second.
			If Not dtp.IsKeyboardFocusWithin Then
				If Not dtp.IsOpen Then CurrentTime = DateTime.Now
			End If
		End Sub

		Private Sub EditPfcsParameterNames(sender As Object, e As RoutedEventArgs)
			Dim viewModel = TryCast(DataContext, DeviceViewModel)
			If viewModel Is Nothing Then Return
			' The dialog is modal, and its DataContext is the view model's PfcsSettings object
			' itself, not a copy made here.
			Dim dialog = New PfcsMachineNamesWindow With {
				.DataContext = viewModel.PfcsSettings
			}
			dialog.ShowDialog()
		End Sub

		Private Sub SelectSerialPrintFields(sender As Object, e As RoutedEventArgs)
			Dim viewModel = TryCast(DataContext, DeviceViewModel)
			If viewModel Is Nothing Then Return
			' This dialog works the same way, with DataContext set to the view model's Settings
			' object.
			Dim dialog = New SerialPrintFieldsWindow With {
				.DataContext = viewModel.Settings
			}
			dialog.ShowDialog()
		End Sub
	End Class
End Namespace
