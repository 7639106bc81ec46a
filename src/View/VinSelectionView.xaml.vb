' Code-behind for editing the current device's VIN selections. On load it wraps the device's
' settings and selections in a VinSelectionSettingsViewModel that becomes the DataContext. The add
' and remove command handlers forward to that view model, so Loaded must run before them. ReadVins
' and WriteVins run device operations through the application's PerformOperation and handle the
' returned observable. A read rebuilds the device's selection list, a completed write shows a
' restart prompt, and any failure appears in a message box.
Imports System.Windows
Imports System.Reactive.Linq
Imports ZenroRo
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.ViewModel
Imports WELVANEX.Configurator.RCP
Namespace View
Public NotInheritable Class VinSelectionView
    Private ReadOnly _app As Application = Application.Current

    Private _vm As VinSelectionSettingsViewModel

    Private Sub VinSelectionView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' This is a direct cast, so a current device that is not an IVinSelectionSource throws
        ' here.
        Dim dev = CType(_app.CurrentDevice, IVinSelectionSource)

        ' The third argument is True only when the device does not also implement IJobItemSource.
        _vm = New VinSelectionSettingsViewModel(dev.Settings, dev.VinSelections, TypeOf dev IsNot IJobItemSource)
        DataContext = _vm
    End Sub

    ' Methods

    Private Sub ReadVins(sender As Object, e As RoutedEventArgs)
        ' The result pairs the settings read from the device with the collection of selections.
        Dim observable As IObservable(Of Tuple(Of VinSelectionSettings, ICollection(Of VinSelection))) = _app.PerformOperation(Of Tuple(Of VinSelectionSettings, ICollection(Of VinSelection)))(1, New ReadVinOperation(_app.CurrentDeviceContext))
        observable.Subscribe(Sub(vinData)
                                 ' A read needs the concrete Device type, while a write accepts
                                 ' any IVinSelectionSource.
                                 Dim currentDevice As Device = TryCast(_app.CurrentDevice, Device)
                                 If (currentDevice Is Nothing) Then
                                     MessageBox.Show("Could not read VIN selections because the wrong device type was selected.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Hand)
                                 Else
                                     ' The settings that were read are copied into the device's
                                     ' qualifier settings before the list is rebuilt.
                                     vinData.Item1.UpdateQualifierSettings(currentDevice.Settings)
                                     ' The collection is cleared and refilled in place instead of
                                     ' being replaced, so anything bound to it keeps the same
                                     ' instance.
                                     currentDevice.VinSelections.Clear()
                                     For Each selection In vinData.Item2
                                         currentDevice.VinSelections.Add(selection)
                                     Next

                                 End If
                             End Sub, Sub(ex As Exception) MessageBox.Show(String.Format("Could not read VIN selections:{0}{1}", Environment.NewLine, ex.Message), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Hand))
    End Sub

    Private Sub WriteVins(sender As Object, e As RoutedEventArgs)
        Dim source As IVinSelectionSource = TryCast(_app.CurrentDevice, IVinSelectionSource)
        If (source Is Nothing) Then
            MessageBox.Show("Could not write VIN selections because the wrong device type was selected.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Hand)
        Else

            ' The qualifier settings are converted to VinSelectionSettings and sent together with
            ' the current selections.
            Dim op As WriteVinOperation = New WriteVinOperation(_app.CurrentDeviceContext, VinSelectionSettings.FromQualifierSettings(source.Settings), source.VinSelections)

            Dim observable As IObservable(Of System.Reactive.Unit) = _app.PerformOperation(Of System.Reactive.Unit)(1, op)
            ' The per-item handler does nothing. Success is reported only when the operation
            ' completes, through the restart prompt.
            observable.Subscribe(Sub(u)
                                 End Sub, Sub(ex As Exception) MessageBox.Show(String.Format("Could not write VIN selections:{0}{1}", Environment.NewLine, ex.Message), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Hand),
                                               Sub() MessageBox.Show(String.Format(My.Resources.Resources.RestartPrompt, "VIN selections written."), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Asterisk))
        End If
    End Sub


    Private Sub OnAddSelection(sender As Object, e As Input.ExecutedRoutedEventArgs)
        _vm.AddSelection()
    End Sub

    Private Sub OnCanAddSelection(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    Private Sub OnRemoveSelection(sender As Object, e As Input.ExecutedRoutedEventArgs)
        ' A command whose parameter is not a selection view model is ignored.
        Dim vm = TryCast(e.Parameter, VinSelectionViewModel)
        If (vm Is Nothing) Then
            Return
        End If
        _vm.RemoveSelection(vm)
    End Sub

    Private Sub OnCanRemoveSelection(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        ' Remove is enabled only for a selection view model parameter, which matches the guard in
        ' OnRemoveSelection.
        e.CanExecute = TypeOf (e.Parameter) Is VinSelectionViewModel
    End Sub

End Class
End Namespace
