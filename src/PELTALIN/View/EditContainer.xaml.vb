' Backs a device editing control. When its data context becomes a device view model in which no
' operator has a valid parameter, it opens the modal read-from-device window by itself. Button
' handlers save the current device to a file, asking for a path when needed. They also open modal
' windows to read or write all values and modeless result and event windows, each owned by the
' hosting window. The application object captured here supplies the current device, its file name
' and the recent-files list.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32

Imports WELVANEX.Configurator.PELTALIN.Model
Imports WELVANEX.Configurator.PELTALIN.Serialization
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.View
Imports WELVANEX.Configurator.ViewModel

Namespace PELTALIN.View

    Partial Public NotInheritable Class EditContainer
        Inherits UserControl

        ''' <summary>
        ''' Captured once when the control is created; saving and reading the MAC address both go
        ''' through it.
        ''' </summary>
        Private ReadOnly _app As Application = Application.Current

        Public Sub New()
            InitializeComponent()
        End Sub

        Private Sub EditContainer_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) _
            Handles Me.DataContextChanged

            ' Any other data context type is ignored, so no automatic read starts.
            Dim model = TryCast(DataContext, PELTALIN.ViewModel.MPDeviceViewModel)
            If model IsNot Nothing Then

                ' Check if at least one parameter is valid. If not, then we haven't read out the device and we read now.
                Dim hasAnyValue As Boolean = Aggregate o As PELTALIN.ViewModel.OperatorViewModel In model.Operators
                                             Into Any(Aggregate p As Parameter In o.Parameters Into Any(p.IsValid))
                ' A device with no operators also gives False here and triggers a read. ReadAll
                ' shows its window modally, so this handler does not return until that window
                ' closes.
                If Not hasAnyValue Then ReadAll(sender, Nothing)

            End If

        End Sub

        Private Sub SelectDevice(sender As Object, e As RoutedEventArgs)
            ' Relies on the hosting window being a MainWindow.
            TryCast(Window.GetWindow(Me), MainWindow).SelectDevice()
        End Sub

        Private Sub Save(sender As Object, e As RoutedEventArgs)
            Save(False)
        End Sub

        Private Sub SaveAs(sender As Object, e As RoutedEventArgs)
            Save(True)
        End Sub

        Private Sub Save(showDialog As Boolean)
            Dim path = _app.CurrentDeviceAddress.FileName

            ' Example: Save with a stored file name writes straight to it, while Save As, or a
            ' blank stored name, shows the dialog first.
            If showDialog OrElse String.IsNullOrWhiteSpace(path) Then
                Dim dialog = New SaveFileDialog With
                        {
                            .Title = "Save Configuration",
                            .Filter = My.Resources.EYFR04FileFilter
                        }

                ' ShowDialog returns a nullable Boolean, and both False and Nothing fail this
                ' test, so cancelling writes nothing.
                If dialog.ShowDialog <> True Then Return

                path = dialog.FileName
            End If

            ' Also guards a blank name coming back from the dialog.
            If String.IsNullOrWhiteSpace(path) Then Return

            Try
                ' FileMode.Create truncates an existing file, and FileShare.None keeps other
                ' handles out while writing.
                Using stream = New FileStream(path, FileMode.Create, FileAccess.Write, FileShare.None)
                    PELTALIN.Serialization.FramSerializer.Write(_app.CurrentDevice, stream)
                End Using

                ' Reached only after the serializer returns without throwing, so a failed save
                ' never enters the recent list.
                _app.AddRecentDevice(path)
            Catch ex As Exception
                ' Exceptions from opening the file or from serializing are shown as a warning
                ' instead of being propagated.
                MessageBox.Show(
                    String.Format(Globalization.CultureInfo.CurrentCulture,
                                  "Device setup could not be saved because:{0}{1}",
                                  Environment.NewLine,
                                  ex.Message),
                    ZenroRo.PathHelper.MessageBoxTitle,
                    MessageBoxButton.OK,
                    MessageBoxImage.Exclamation)
            End Try
        End Sub

        Private Sub ReadAll(sender As Object, e As RoutedEventArgs)
            Dim dlg = CreateSyncWindow(SyncDirection.Read)
            dlg.Title = "Upload from Device"
            dlg.ShowDialog()
        End Sub

        Private Sub WriteAll(sender As Object, e As RoutedEventArgs)
            Dim dlg = CreateSyncWindow(SyncDirection.Write)
            dlg.Title = "Download to Device"
            dlg.ShowDialog()
        End Sub

        ''' <summary>
        ''' Shared by ReadAll and WriteAll, which differ only in direction and title; the owner ties
        ''' the window to the one hosting this control.
        ''' </summary>
        Private Function CreateSyncWindow(direction As SyncDirection) As DeviceSyncWindow
            Dim model = New DeviceSyncViewModel(direction)

            Return New DeviceSyncWindow(model) With
                {
                    .Owner = Window.GetWindow(Me)
                }
        End Function

        Private Sub LoadTightenings(sender As Object, e As RoutedEventArgs)
            Dim model = New ResultViewModel(1)
            Dim dlg = New OldTighteningWindow(model) With
                {
                    .Owner = Window.GetWindow(Me)
                }
            ' Show rather than ShowDialog, so this window stays open alongside the editor.
            dlg.Show()
        End Sub

        Private Sub LoadEvents(sender As Object, e As RoutedEventArgs)
            Dim dlg = New EventWindow With
                {
                    .Owner = Window.GetWindow(Me)
                }
            dlg.Show()
        End Sub

        Private Sub ReadMac(sender As Object, e As RoutedEventArgs)
            _app.ReadMacAddress()
        End Sub

        Private Sub ShowAbout(sender As Object, e As RoutedEventArgs)
            Dim dlg = New ZenroRo.UI.AboutWindow With
                    {
                        .ShowDefaultCopyLogs = False,
                        .Owner = Window.GetWindow(Me),
                        .Description = My.Resources.AboutWindowDescription
                    }

            dlg.ShowDialog()
        End Sub

    End Class

End Namespace
