' A window that lists old tightening results read from the current device, saves them to CSV, and
' exports the torque and angle graphs of one tightening. Loading the window starts the results
' read: the first streamed value sets the progress maximum, and each tightening after it is added
' to the view model's list. One field holds whichever operation is running, so pressing the read
' button while it is set cancels instead of starting a new read. The Read Graph command collects
' up to two graphs for one tightening and writes them to a file chosen before the read starts.
' Closing the window disposes any running operation.
Imports System.IO
Imports System.Reactive.Disposables
Imports System.Reactive.Linq
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Input
Imports ZenroRo
Imports ZenroRo.UI
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.RCP
Imports WELVANEX.Configurator.ViewModel

Namespace View

  Partial Friend NotInheritable Class OldTighteningWindow

    Private ReadOnly _app As Application = DirectCast(System.Windows.Application.Current, Application)

    Private Shared ReadOnly _readGraphCommand As New RoutedUICommand("Read Graph", "ReadGraph", GetType(OldTighteningWindow))
    ''' <summary>
    ''' Holds the running results or graph operation; non-null means an operation is in progress,
    ''' and the cleanup routines reset it to Nothing.
    ''' </summary>
    Private _tighteningOperation As IDisposable
    Private ReadOnly _vm As ResultViewModel
    Private _startTime As DateTime

    ''' <summary>
    ''' The view model is both the data context and the owner of the results collection that the
    ''' read fills and the save walks.
    ''' </summary>
    Public Sub New(viewModel As ResultViewModel)
      If viewModel Is Nothing Then
        Throw New ArgumentNullException("viewModel")
      End If

      InitializeComponent()

      _vm = viewModel
      DataContext = viewModel
    End Sub

    ''' <summary>
    ''' Disposing the subscription here keeps callbacks from touching controls after the window has
    ''' closed.
    ''' </summary>
    Private Sub OldTighteningWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
      If _tighteningOperation IsNot Nothing Then
        _tighteningOperation.Dispose()
        _tighteningOperation = Nothing
      End If
    End Sub

    Public Shared ReadOnly Property ReadGraphCommand As ICommand
      Get
        Return _readGraphCommand
      End Get
    End Property

    Private Sub CanExecuteReadGraph(sender As Object, e As CanExecuteRoutedEventArgs)
      ' The command is enabled only when its parameter is a Tightening, such as a list row bound
      ' as the parameter.
      e.CanExecute = TypeOf e.Parameter Is Tightening
    End Sub

    Private Sub ExecuteReadGraph(sender As Object, e As ExecutedRoutedEventArgs)
      Dim tightening = TryCast(e.Parameter, Tightening)
      If tightening Is Nothing Then
        Return
      End If

      Dim saveDialog As New Microsoft.Win32.SaveFileDialog()
      saveDialog.Title = "Save Graph"
      saveDialog.Filter = "Comma separated values (*.csv)|*.csv"
      ' With a WELVANEX device named "Line1" and tightening 42, the prefix gives "WELVANEX Line1
      ' T42 Graph.csv".
      saveDialog.FileName = $"{GetFileNamePrefix()}T{tightening.TighteningId} Graph.csv"
      If saveDialog.ShowDialog() <> True Then
        Return
      End If

      btnRead.Content = "Cancel"
      pbResults.Value = 0
      pbResults.Visibility = Visibility.Visible
      tbResultCount.Visibility = Visibility.Hidden
      _startTime = DateTime.Now
      Dim torqueGraph As ToolGraph = Nothing
      Dim angleGraph As ToolGraph = Nothing
      Dim serialDisposable As New SerialDisposable
      ' The field is set before subscribing, so a cleanup that runs during Subscribe still finds
      ' it, and a SerialDisposable that is already disposed disposes any inner value assigned to
      ' it later.
      _tighteningOperation = serialDisposable
      ' Only graphs for this tightening count, and Take(2) completes the sequence after a torque
      ' and an angle graph; a later graph of the same kind replaces the earlier one.
      serialDisposable.Disposable = _app.PerformOperation(Of ToolGraph)(_vm.Operator, New OldGraphOperation(tightening.TighteningId)) _
        .Where(Function(g) g.TighteningId = tightening.TighteningId) _
        .Take(2) _
        .Subscribe(
          Sub(graph)
            If graph.IsAngle Then
              angleGraph = graph
            Else
              torqueGraph = graph
            End If
          End Sub,
          Sub(ex)
            ' The error is shown as an AggregateException's first flattened inner exception when
            ' there is one, otherwise as the exception itself.
            CleanupGraphOperation("failed")
            Dim aggregateEx = TryCast(ex, AggregateException)
            MessageBox.Show(If(aggregateEx IsNot Nothing, aggregateEx.Flatten().InnerException, ex).Message, PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
          End Sub,
          Sub()
            CleanupGraphOperation("completed")
            ' The file is opened only if a torque graph arrived, so a read that returns only an
            ' angle graph writes nothing.
            If torqueGraph IsNot Nothing Then
              Using s = saveDialog.OpenFile()
                WriteGraphsToCsv(s, torqueGraph, angleGraph)
              End Using
            End If
          End Sub)
    End Sub

    Private Sub WriteGraphsToCsv(stream As Stream, torqueGraph As ToolGraph, angleGraph As ToolGraph)
      If torqueGraph Is Nothing Then
        Throw New ArgumentNullException("torqueGraph")
      End If

      Using writer As New StreamWriter(stream)
        If angleGraph Is Nothing Then
          writer.WriteLine("Time (ms),Torque (N.m)")
          For i = 0 To torqueGraph.Samples.Length - 1
            ' The time column is the sample index times the sample rate's Milliseconds, so at a 5
            ' ms rate row 3 reads 15.
            writer.WriteLine("{0},{1}", i * torqueGraph.SampleRate.Milliseconds, torqueGraph.Samples(i))
          Next
        Else
          writer.WriteLine("Time (ms),Angle (degrees),Torque (N.m)")
          ' Rows stop at the shorter of the two sample arrays, and the angle rows use the torque
          ' graph's sample rate.
          For i = 0 To Math.Min(torqueGraph.Samples.Length, angleGraph.Samples.Length) - 1
            writer.WriteLine("{0},{1},{2}", i * torqueGraph.SampleRate.Milliseconds, angleGraph.Samples(i), torqueGraph.Samples(i))
          Next
        End If
      End Using
    End Sub

    Private Sub OldTighteningWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
      ReadResults(sender, e)
    End Sub

    Private Sub ReadResults(sender As Object, e As RoutedEventArgs)
      ' The same handler serves as Read and Cancel: with an operation running, it stops that
      ' operation and reports "cancelled".
      If _tighteningOperation IsNot Nothing Then
        CleanupOperation("cancelled")
      Else
        btnRead.Content = "Cancel"
        pbResults.Value = 0
        pbResults.Visibility = Visibility.Visible
        tbResultCount.Visibility = Visibility.Hidden
        ' The list shows nothing while the read runs; CleanupOperation binds it to the results
        ' again.
        lvwResults.ItemsSource = Nothing
        _vm.Results.Clear()
        _startTime = DateTime.Now
        Dim serialDisposable As New SerialDisposable
        _tighteningOperation = serialDisposable
        serialDisposable.Disposable = _app.PerformOperation(Of Either(Of Long, Tightening))(1, New OldTighteningOperation(_app.CurrentDeviceContext)) _
          .Subscribe(
            Sub(ei)
              ' The Left value is the total count and sets the progress maximum; each Right value
              ' is one tightening.
              ei.
                Switch(
                  Sub(count)
                    pbResults.Maximum = count
                  End Sub,
                  Sub(t)
                    ' Progress is the tightening id measured against that maximum, not the number
                    ' of results received.
                    pbResults.Value = t.TighteningId
                    _vm.Results.Add(t)
                  End Sub)
            End Sub,
            Sub(ex)
              CleanupOperation("failed")
              MessageBox.Show(ex.Message, PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            End Sub,
            Sub()
              CleanupOperation("completed")
            End Sub)
      End If
    End Sub

    Private Sub CleanupOperation(status As String)
      btnRead.Content = "Read"
      lvwResults.ItemsSource = _vm.Results
      If _tighteningOperation IsNot Nothing Then
        _tighteningOperation.Dispose()
        _tighteningOperation = Nothing
      End If
      pbResults.Visibility = Visibility.Hidden
      If _vm.Results.Count = 0 Then
        tbResultCount.Text = String.Format("Upload {0}. No results retreived.", status)
      Else
        ' The range uses the first and last items in list order, so with ids 10, 11 and 12 it
        ' reads "3 results retreived: 10-12".
        tbResultCount.Text = String.Format("Upload {0}. {1} results retreived: {2}-{3}", status, _vm.Results.Count, _vm.Results(0).TighteningId, _vm.Results(_vm.Results.Count - 1).TighteningId)
      End If
      tbResultCount.Visibility = Visibility.Visible
    End Sub

    Private Sub CleanupGraphOperation(status As String)
      ' The updates are queued on the dispatcher, so they run on the UI thread after the calling
      ' callback has returned.
      Dispatcher.BeginInvoke(
        Sub()
          btnRead.Content = "Read"
          ' Saving is enabled only when there are results to write.
          btnSave.IsEnabled = _vm.Results.Count > 0
          If _tighteningOperation IsNot Nothing Then
            _tighteningOperation.Dispose()
            _tighteningOperation = Nothing
          End If
          pbResults.Visibility = Visibility.Hidden
          tbResultCount.Text = $"Graph read {status}."
          tbResultCount.Visibility = Visibility.Visible
        End Sub)
    End Sub

    Private Sub SaveResults(sender As Object, e As RoutedEventArgs)
      Dim dlg As New Microsoft.Win32.SaveFileDialog()
      dlg.Title = "Save Results"
      dlg.Filter = "Comma separated values (*.csv)|*.csv"
      ' A device named "Line1" gives a name like "WELVANEX Results Line1 20240131093000.csv"; a
      ' blank name leaves out that part.
      dlg.FileName = String.Format("WELVANEX Results {0}{1}.csv", If(Not String.IsNullOrWhiteSpace(_app.CurrentDevice.Name), _app.CurrentDevice.Name & " ", String.Empty), DateTime.Now.ToString("yyyyMMddHHmmss"))
      If dlg.ShowDialog() <> True Then
        Return
      End If

      Using sw As New StreamWriter(dlg.FileName)
        sw.WriteLine("TID,Job Seq #,Time,J#,P#,P Name,Last Write Time,Tool SN,OK,Torque Status,Angle Status,Count,Batch,Batch Status,Torque Unit,Torque Min,Torque Max,Torque,Angle Min,Angle Max,Angle,Torque Dir,Torque Mode,T #,Run Duration,Run Ang Min,Run Ang Max,Run Ang,Pulses,Error Code,VIN")
        For Each t In _vm.Results
          ' Only the parameter name and VIN go through CsvField; every other value is written with
          ' its default string form, unquoted.
          sw.WriteLine(String.Join(",", _
            t.TighteningId, _
            t.JobSequenceNumber, _
            t.Timestamp, _
            t.JobNumber, _
            t.ParameterNumber, _
            CsvField(t.ParameterName), _
            t.LastParameterWriteTime, _
            t.ToolSerialNumber, _
            t.Ok, _
            t.TorqueStatus, _
            t.AngleStatus, _
            t.Count, _
            t.Batch, _
            t.BatchStatus, _
            t.TorqueUnit, _
            t.TorqueMin, _
            t.TorqueMax, _
            t.Torque, _
            t.AngleMin, _
            t.AngleMax, _
            t.Angle, _
            t.TorqueDirection, _
            t.TorqueMode, _
            t.ToolNumber, _
            t.RunDuration.TotalSeconds.ToString("0.0"),
            t.RundownAngleMin, _
            t.RundownAngleMax, _
            t.RundownAngle, _
            t.NumberOfPulses, _
            GetErrorCodeExtendedMessage(t.ErrorCodeExtended),
            CsvField(t.VIN)))
        Next
      End Using
      MessageBox.Show("File save complete", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Private Shared Function CsvField(value As Object) As String
      Dim s = If(value Is Nothing, String.Empty, value.ToString())
      ' A value with a comma, quote or line break is wrapped in quotes and its quotes are doubled,
      ' so a,b"c becomes "a,b""c".
      If s.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
        Return """" & s.Replace("""", """""") & """"
      End If
      Return s
    End Function

    Private Function GetFileNamePrefix() As String
      Return String.Format("{0} {1}{2}", _app.CurrentDevice.Kind.ToString(), If(_app.CurrentDevice.Kind = DeviceKind.WELVANEX, String.Empty, "I" & _vm.Operator.ToString() & " "), If(Not String.IsNullOrWhiteSpace(_app.CurrentDevice.Name), _app.CurrentDevice.Name & " ", String.Empty))
    End Function

    ''' <summary>
    ''' The array index is the bit number, so bits 0 to 22 each map to one message.
    ''' </summary>
    Private Shared ReadOnly _extendedErrorCodeMessages As String() = {
      "Maintenance protection",
      "Maintenance warning",
      "Data limit exceeded",
      "Parameter error",
      "Circuit identification error",
      "Tool locked",
      "Torque sensor protection",
      "Torque sensor error",
      "Motor sensor error",
      "Battery sensor error",
      "Battery high temp",
      "Motor high temp",
      "Low voltage",
      "Overcurrent",
      "Shut off incomplete",
      "Stop before shut off",
      "Rundown error",
      "After snug angle below limit",
      "After snug angle above limit",
      "Before snug angle below limit",
      "Before snug angle above limit",
      "Torque below limit",
      "Torque above limit"}

    ''' <summary>
    ''' Set bits are joined in ascending order, so code 5 (bits 0 and 2) gives "Maintenance
    ''' protection; Data limit exceeded"; bits above 22 are ignored and zero gives an empty string.
    ''' </summary>
    Private Shared Function GetErrorCodeExtendedMessage(errorCode As UInt32) As String
      Return String.Join("; ", _
        From bitNumber In Enumerable.Range(0, 23) _
        Where (errorCode And (1 << bitNumber)) <> 0 _
        Select _extendedErrorCodeMessages(bitNumber))
    End Function

  End Class

End Namespace
