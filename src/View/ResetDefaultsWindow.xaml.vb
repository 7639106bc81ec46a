' Lets the user pick which groups of device settings to reset to defaults, packs the checkbox
' states into two flag bytes and sends them to the current device as one write operation.
' SelectAll and ClearAll set every checkbox through SetAll, PerformReset reads them back after a
' confirmation prompt, and the nested ResetDefaultsOperation carries the bytes to the device. The
' window closes only once the operation completes or fails.
Imports ZenroRo.Reactive.Communication
Imports System.Reactive
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Namespace View
Partial Friend Class ResetDefaultsWindow
  ''' <summary>
  ''' The three Show* properties default to True, and their getters convert the Object returned by
  ''' GetValue to Boolean implicitly.
  ''' </summary>
  Public Shared ReadOnly ShowGroupsProperty As DependencyProperty = DependencyProperty.Register("ShowGroups", GetType(Boolean), GetType(ResetDefaultsWindow), New PropertyMetadata(True))
  Public Shared ReadOnly ShowJobsProperty As DependencyProperty = DependencyProperty.Register("ShowJobs", GetType(Boolean), GetType(ResetDefaultsWindow), New PropertyMetadata(True))
  Public Shared ReadOnly ShowVinSelectionsProperty As DependencyProperty = DependencyProperty.Register("ShowVinSelections", GetType(Boolean), GetType(ResetDefaultsWindow), New PropertyMetadata(True))
  Public Sub New()
    InitializeComponent()
  End Sub

  Public Property ShowGroups As Boolean
    Get
      Return GetValue(ShowGroupsProperty)
    End Get
    Set(value As Boolean)
      SetValue(ShowGroupsProperty, value)
    End Set
  End Property
  Public Property ShowJobs As Boolean
    Get
      Return GetValue(ShowJobsProperty)
    End Get
    Set(value As Boolean)
      SetValue(ShowJobsProperty, value)
    End Set
  End Property
  Public Property ShowVinSelections As Boolean
    Get
      Return GetValue(ShowVinSelectionsProperty)
    End Get
    Set(value As Boolean)
      SetValue(ShowVinSelectionsProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Covers all nine checkboxes, including the VIN selections box whose flag goes into the second
  ''' byte.
  ''' </summary>
  Private Sub SetAll(value As Boolean)
    chkTools.IsChecked = value
    chkParameters.IsChecked = value
    chkGroups.IsChecked = value
    chkJobs.IsChecked = value
    chkUnit.IsChecked = value
    chkNetwork.IsChecked = value
    chkTight.IsChecked = value
    chkIo.IsChecked = value
    chkVinSelections.IsChecked = value
  End Sub

  Private Sub SelectAll(sender As Object, e As RoutedEventArgs)
    SetAll(True)
  End Sub
  Private Sub ClearAll(sender As Object, e As RoutedEventArgs)
    SetAll(False)
  End Sub

  Private Sub PerformReset(sender As Object, e As RoutedEventArgs)
    ' Each checkbox owns one bit of a Byte, so all eight bits are used; for example, Tools and
    ' Jobs checked gives 1 Or 8 = 9. An unset (Nothing) IsChecked counts as not checked.
    Dim options As Byte
    If chkTools.IsChecked Then options = options Or 1
    If chkParameters.IsChecked Then options = options Or 2
    If chkGroups.IsChecked Then options = options Or 4
    If chkJobs.IsChecked Then options = options Or 8
    If chkUnit.IsChecked Then options = options Or 16
    If chkNetwork.IsChecked Then options = options Or 32
    If chkIo.IsChecked Then options = options Or 64
    If chkTight.IsChecked Then options = options Or 128

    ' The VIN selections flag does not fit in the first byte and goes into bit 0 of a second byte.
    Dim options2 As Byte
    If chkVinSelections.IsChecked Then options2 = options2 Or 1

    If MessageBox.Show(My.Resources.Resources.ConfirmResetDefaults, ZenroRo.PathHelper.MessageBoxTitle, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
      Dim app As Application = Application.Current
      ' The empty OnNext ignores progress, so only the error and completion handlers report to the
      ' user and close the window. Answering No leaves the window open with nothing sent.
      app.PerformOperation(1, New ResetDefaultsOperation(app.CurrentDeviceContext, options, options2)) _
      .Subscribe(Sub()
                 End Sub,
                 Sub(ex As System.Exception)
                   MessageBox.Show(String.Format("Reset Defaults failed:{0}{1}", System.Environment.NewLine, ex.Message), ZenroRo.PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                   Me.Close()
                 End Sub,
                 Sub()
                   MessageBox.Show("Defaults reset.  Restart qualifier.", ZenroRo.PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                   Me.Close()
                 End Sub)
    End If
  End Sub

  Private NotInheritable Class ResetDefaultsOperation
    Inherits WELVANEX.Configurator.RCP.RcpWriteOperation

    Private ReadOnly _options As Byte
    Private ReadOnly _options2 As Byte
    Public Sub New(context As RCP.RcpDeviceContext, options As Byte, options2 As Byte)
      MyBase.New(context)
      _options = options
      _options2 = options2
      ' A single attempt with a 15 second timeout, so a failed reset is reported rather than sent
      ' again.
      Timeout = TimeSpan.FromSeconds(15)
      MaxTries = 1
    End Sub

    ''' <summary>
    ''' Sends command &amp;HD1 with two payload forms, the first byte alone or both bytes, and
    ''' SendRevisedCommand decides which form goes to the device.
    ''' </summary>
    Protected Overrides Function Execute(methods As IProtocolOperationMethods, cancellationToken As CancellationToken, progress As Action(Of Unit)) As Task
      Return Context.SendRevisedCommand(methods, cancellationToken, &HD1,
                                        {Function() {_options}, Function() {_options, _options2}})
    End Function
  End Class
End Class
End Namespace
