' Code-behind for the device editing view, whose handlers open windows owned by the hosting window
' and pass device work to the shared Application object. On load, when a device address is set and
' the view model holds no valid parameter, a full read from the device starts. Saving serializes
' the current device to a file and records it as a recent device, while full reads and writes go
' through modal sync windows built by CreateSyncWindow.
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.ViewModel
Imports System.Windows.Controls.Primitives
Imports ZenroRo
Imports ZenroRo.Extensions
Imports ZenroRo.UI
Imports Microsoft.Win32

Namespace View
''' <summary>
''' Interaction logic for EditContainer.xaml
''' </summary>
Partial Public Class EditContainer
   ''' <summary>
   ''' Handlers read and change device state through this shared instance rather than through the
   ''' DataContext.
   ''' </summary>
   Private ReadOnly _app As Application = Application.Current

   Private Sub EditContainer_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
      ' A view shown with no device address opens no read window on load.
      If _app.CurrentDeviceAddress Is Nothing Then Return

      If TypeOf DataContext Is DeviceViewModel Then
         Dim deviceVM = TryCast(DataContext, DeviceViewModel)
         ' A full read runs only when no parameter is valid: a device whose parameters are all
         ' invalid gets one, while one holding even a single valid parameter is left as it is.
         If Not deviceVM.Parameters.Cast(Of Parameter).Any(Function(p) p.IsValid) Then
            ReadAll(sender, Nothing)
         End If
      End If
   End Sub

   Private Sub SelectDevice(sender As Object, e As RoutedEventArgs)
      TryCast(Window.GetWindow(Me), MainWindow).SelectDevice()
   End Sub

   Private Sub Save(sender As Object, e As RoutedEventArgs)
      Save(False)
   End Sub

   Private Sub SaveAs(sender As Object, e As RoutedEventArgs)
      Save(True)
   End Sub

   ''' <summary>
   ''' The stored file name is reused unless Save As was chosen or the name is blank. Cancelling the
   ''' dialog aborts without writing. With no CurrentDeviceAddress, as for the device shown at
   ''' start, the name is blank.
   ''' </summary>
   Private Sub Save(showDialog As Boolean)
      Dim fileName As String = Nothing
      If _app.CurrentDeviceAddress IsNot Nothing Then fileName = _app.CurrentDeviceAddress.FileName
      If showDialog OrElse String.IsNullOrWhiteSpace(fileName) Then
         Dim sfd As New SaveFileDialog
         sfd.Title = "Save Configuration"
         sfd.Filter = My.Resources.EYFR03FileFilter
         ' ShowDialog returns a nullable Boolean, so comparing with True treats both False and
         ' Nothing as a cancel.
         If sfd.ShowDialog <> True Then Exit Sub
         fileName = sfd.FileName
      End If

      If Not String.IsNullOrWhiteSpace(fileName) Then
         Try
            ' FileMode.Create replaces any existing file, and FileShare.None keeps others from
            ' opening it while the device is written.
            Using fs As New FileStream(fileName, FileMode.Create, FileAccess.Write, FileShare.None)
               FramSerializer.Write(_app.CurrentDevice, fs)
            End Using
            ' This runs only after the write finished without throwing, so a failed save never
            ' adds the file to the recent list.
            _app.AddRecentDevice(fileName)
         Catch ex As Exception
            ' Any failure while opening or writing is shown to the user with the exception message
            ' instead of propagating.
            MessageBox.Show(String.Format(CultureInfo.CurrentCulture, "Device setup could not be saved because:{0}{1}", Environment.NewLine, ex.Message), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
         End Try
      End If
   End Sub

   Private Sub ReadAll(sender As Object, e As RoutedEventArgs)
      Dim syncWindow As DeviceSyncWindow = CreateSyncWindow(SyncDirection.Read)
      syncWindow.Title = "Upload from Device"
      syncWindow.ShowDialog()
   End Sub

   Private Sub WriteAll(sender As Object, e As RoutedEventArgs)
      Dim syncWindow As DeviceSyncWindow = CreateSyncWindow(SyncDirection.Write)
      syncWindow.Title = "Download to Device"
      syncWindow.ShowDialog()
   End Sub

   Private Function CreateSyncWindow(direction As SyncDirection) As DeviceSyncWindow
      ' Both sync directions share this builder, and each dialog is owned by the hosting window.
      Return New DeviceSyncWindow(New DeviceSyncViewModel(direction)) With {.Owner = Window.GetWindow(Me)}
   End Function

   Private Sub LoadTightenings(sender As Object, e As RoutedEventArgs)
      ' Unlike the sync windows, the results and events windows are modeless, so the editor stays
      ' usable while they are open.
      Dim resultWindow As New OldTighteningWindow(New ResultViewModel(1)) With {.Owner = Window.GetWindow(Me)}
      resultWindow.Show()
   End Sub

   Private Sub LoadEvents(sender As Object, e As RoutedEventArgs)
      Dim eventsWindow As New EventWindow() With {.Owner = Window.GetWindow(Me)}
      eventsWindow.Show()
   End Sub

   Private Sub ReadMac(sender As Object, e As RoutedEventArgs)
      _app.ReadMacAddress()
   End Sub

   Private Sub ShowAbout(sender As Object, e As RoutedEventArgs)
      Dim about As New AboutWindow() With {
          .ShowDefaultCopyLogs = False,
          .Owner = Window.GetWindow(Me),
          .Description = My.Resources.AboutWindowDescription
          }
      about.ShowDialog()
   End Sub

End Class
End Namespace
