' Reads the device's event log into a list, shows progress while values arrive, and lets the user
' export the events as CSV. ReadEvents subscribes to an event operation run by the Application:
' integer values set the expected count and event values are collected. The subscription is kept
' in _eventOperation, which also marks a read in progress. While that field is set, the Read
' button acts as Cancel. CleanupOperation is reached by cancel, error or completion; it disposes
' the subscription and publishes the gathered events.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Data
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.Model.Events
Imports WELVANEX.Configurator.RCP
Imports System.Reactive.Linq
Imports System.Reactive.Disposables
Imports ZenroRo
Imports ZenroRo.Extensions
Imports ZenroRo.UI

Imports Microsoft.Win32
Imports WELVANEX.Configurator.ViewModel


Namespace View
''' <summary>
''' Interaction logic for EventWindow.xaml
''' </summary>
Friend NotInheritable Class EventWindow
    ''' <summary>
    ''' Set while a read is running; disposing it stops the read.
    ''' </summary>
    Private _eventOperation As IDisposable
    Private ReadOnly _events As New ObservableCollection(Of LoggedEvent)
    Private ReadOnly _app As Application = Application.Current
    Private _startTime As DateTime

   Private Sub EventWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
      ReadEvents(sender, e)
   End Sub

   ''' <summary>
   ''' Closing mid-read ends the subscription, so the read does not go on after the window is gone.
   ''' </summary>
   Private Sub EventWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
      If _eventOperation IsNot Nothing Then
         _eventOperation.Dispose()
         _eventOperation = Nothing
      End If
   End Sub

    Private Sub ReadEvents(sender As Object, e As RoutedEventArgs)
        If _eventOperation IsNot Nothing Then
            ' Cancel operation if we were already reading from the device
            CleanupOperation("cancelled")
            Return
        End If

        btnRead.Content = "Cancel"
        pbResults.Value = 0
        pbResults.Visibility = Visibility.Visible
        tbResultCount.Visibility = Visibility.Hidden
        ' The list is detached during the read and bound again only in CleanupOperation.
        DataContext = Nothing
        _events.Clear()
        _startTime = DateTime.Now

        ' _eventOperation is set before subscribing, so a callback fired during Subscribe can
        ' already clean up; a SerialDisposable disposed that way disposes the subscription as soon
        ' as it is assigned.
        Dim serialDisposable As New SerialDisposable()
        _eventOperation = serialDisposable
        serialDisposable.Disposable =
        _app.
            PerformOperation(Of Either(Of Integer, LoggedEvent))(
               1,
               New EventOperation(_app.CurrentDeviceContext)) _
       .Subscribe(Sub(le)
                     ' A count sets the progress bar range, and each event advances it by one, so
                     ' a count of 50 fills the bar after 50 events.
                     le.Switch(Sub(count)
                                  pbResults.Maximum = count
                               End Sub,
                               Sub(ev)
                                  pbResults.Value += 1
                                  _events.Add(ev)
                               End Sub)
                  End Sub,
                  Sub(ex)
                     CleanupOperation("failed")
                     MessageBox.Show(ex.Message, PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                  End Sub,
                  Sub()
                     CleanupOperation("complete")
                  End Sub)
    End Sub

    Private Sub CleanupOperation(status As String)
        btnRead.Content = "Read"

        ' Events read before a cancel or a failure are kept and shown as well.
        Dim lcv As New ListCollectionView(_events)
        DataContext = lcv
        btnSave.IsEnabled = _events.Count > 0
        If _eventOperation IsNot Nothing Then
            _eventOperation.Dispose()
            _eventOperation = Nothing
        End If
        pbResults.Visibility = Visibility.Hidden
        If _events.Count = 0 Then
            tbResultCount.Text = $"Upload {status}. No events retreived."
        Else
            tbResultCount.Text = $"Upload {status}. {_events.Count} events retreived."
        End If
        tbResultCount.Visibility = Visibility.Visible
    End Sub

    Private Sub SaveResults(sender As Object, e As RoutedEventArgs)
        Dim sfd As New SaveFileDialog
        sfd.Title = "Save Events"
        sfd.Filter = "Comma separated values (*.csv)|*.csv"
        ' The suggested name puts the device name and a space before a fourteen-digit local
        ' timestamp, or uses the timestamp alone when the name is blank.
        sfd.FileName = $"WELVANEX Event Log {If(Not String.IsNullOrWhiteSpace(_app.CurrentDevice.Name), _app.CurrentDevice.Name & " ", String.Empty)}{DateTime.Now.ToString("yyyyMMddHHmmss")}.csv"

        If sfd.ShowDialog <> True Then Exit Sub

        Using sw As New StreamWriter(sfd.FileName)
            sw.WriteLine("Timestamp,Code,Status,Source,Data")
            For Each we As LoggedEvent In _events
               ' Missing Data is hex-encoded as an empty array instead of causing a failure.
               sw.WriteLine(String.Join(",", we.Timestamp, we.Code, we.Status, we.Source, If(we.Data, New Byte() {}).ToHexString()))
            Next
        End Using

        MessageBox.Show("File save complete", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

End Class
End Namespace
