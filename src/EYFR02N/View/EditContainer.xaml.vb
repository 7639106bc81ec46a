' Code-behind for the device editing view, which connects its buttons to dialogs, file saving and
' device sync. When it loads, it starts a full read from the device if an address is set and none
' of the view model's parameters are valid yet. Saving serializes the current device with
' FramSerializer. Read and write both go through CreateSyncWindow, which builds the same modal
' sync window with a different direction. All handlers share the application object captured at
' construction for the current device and address.
Imports ZenroRo
Imports ZenroRo.Common
Imports ZenroRo.Reactive
Imports ZenroRo.UI
Imports WELVANEX.Configurator.EYFR02_1.View
Imports WELVANEX.Configurator.EYFR02N.Model
Imports WELVANEX.Configurator.EYFR02N.Serialization
Imports WELVANEX.Configurator.EYFR02N.ViewModel
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.View
Imports WELVANEX.Configurator.ViewModel
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls

Namespace EYFR02N.View
Public Class EditContainer

    ''' <summary>
    ''' Captured once when the control is created, so every handler works against the same
    ''' application instance.
    ''' </summary>
    Private ReadOnly _app As Application = Application.Current

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub EditContainer_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' A DataContext that is not a Device2NViewModel skips the automatic read. ReadAll ignores
        ' its event arguments, so passing Nothing here is harmless.
        If _app.CurrentDeviceAddress IsNot Nothing Then
            ' read configuration from device if no parameters have been read
            Dim deviceViewModel As Device2NViewModel = TryCast(DataContext, Device2NViewModel)
            If deviceViewModel IsNot Nothing Then
                Dim params = deviceViewModel.Parameters.Cast(Of Parameter)()
                ' The read runs only when no parameter is valid. If even one parameter is valid,
                ' the loaded values are kept and nothing is read.
                If Not params.Any(Function(p) p.IsValid) Then
                    ReadAll(sender, Nothing)
                End If
            End If
        End If
    End Sub

    Private Sub SelectDevice(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim mainWin As MainWindow = TryCast(Window.GetWindow(Me), MainWindow)
        mainWin.SelectDevice()
    End Sub

    Private Sub Save(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Save(False)
    End Sub

    Private Sub SaveAs(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Save(True)
    End Sub

    ''' <summary>
    ''' The current address's file name is reused unless Save As was chosen or the name is blank;
    ''' cancelling the dialog returns without writing.
    ''' </summary>
    Private Sub Save(ByVal showDialog As Boolean)
        Dim filename As String = Nothing
        If _app.CurrentDeviceAddress IsNot Nothing Then filename = _app.CurrentDeviceAddress.FileName
        If showDialog OrElse String.IsNullOrWhiteSpace(filename) Then
            Dim dlg As New SaveFileDialog
            dlg.Title = "Save Configuration"
            dlg.Filter = My.Resources.Resources.EYFR02NFileFilter
            ' FilterIndex is 1-based, so this preselects the second entry of the resource filter
            ' for that device kind.
            If _app.CurrentDevice.Kind = DeviceKind.EYFR02_2 Then dlg.FilterIndex = 2
            If Not dlg.ShowDialog = True Then Exit Sub
            filename = dlg.FileName
        End If
        If Not String.IsNullOrWhiteSpace(filename) Then
            Try
                ' FileMode.Create truncates an existing file, and FileShare.None blocks other
                ' access while the device is written.
                Using ouputStream As New System.IO.FileStream(filename, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None)
                    EYFR02N.Serialization.FramSerializer.Write(_app.CurrentDevice, ouputStream)
                End Using
                ' The file is added to the recent list only after a successful write; any
                ' exception is shown to the user instead.
                _app.AddRecentDevice(filename)
            Catch ex As Exception
                MessageBox.Show(String.Format(Globalization.CultureInfo.CurrentCulture, "Device setup could not be saved because:{0}{1}", Environment.NewLine, ex.Message), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End Try
        End If
    End Sub

    Private Sub ReadAll(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim syncWindow = CreateSyncWindow(SyncDirection.Read)
        syncWindow.Title = "Upload from Device"
        syncWindow.ShowDialog()
    End Sub

    Private Sub WriteAll(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim syncWindow = CreateSyncWindow(SyncDirection.Write)
        syncWindow.Title = "Download to Device"
        syncWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' Setting the owner keeps the modal sync window above the window that hosts this control.
    ''' </summary>
    Private Function CreateSyncWindow(ByVal direction As SyncDirection) As EYFR02_1.View.DeviceSyncWindow
        Return New EYFR02_1.View.DeviceSyncWindow(New DeviceSyncViewModel(direction)) With {.Owner = Window.GetWindow(Me)}
    End Function

    Private Sub LoadTightenings(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Opened with Show rather than ShowDialog, so the editor stays usable while this window is
        ' open.
        Dim tighteningWin = New OldTighteningWindow(New ResultViewModel(1)) With {.Owner = Window.GetWindow(Me)}
        tighteningWin.Show()
    End Sub

    Private Sub LoadEvents(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim eventWin = New EventWindow() With {.Owner = Window.GetWindow(Me)}
        eventWin.Show()
    End Sub

    Private Sub ResetDefaults(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Only the job options are offered in this reset dialog, and the group options are hidden.
        Dim resetWin = New ResetDefaultsWindow() With {.ShowGroups = False, .ShowJobs = True}
        resetWin.ShowDialog()
    End Sub

    Private Sub ReadMac(ByVal sender As Object, ByVal e As RoutedEventArgs)
        _app.ReadMacAddress()
    End Sub

    Private Sub ShowAbout(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim win = New AboutWindow() With {
                .ShowDefaultCopyLogs = False,
                .Owner = Window.GetWindow(Me),
                .Description = My.Resources.Resources.AboutWindowDescription
                }
        win.ShowDialog()
    End Sub


End Class
End Namespace
