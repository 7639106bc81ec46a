' Edits the tool that is the current item of a CollectionView used as the DataContext. The read
' and write handlers pass the tool to the application's single-item operations for the current
' device. The two Set handlers change only the tool in memory, so their changes reach the device
' only through a later write. Every handler returns silently when the DataContext is not a
' CollectionView or the current item is not a Tool.
Imports WELVANEX.Configurator.Model
Imports System.Windows
Imports System.Windows.Data
Imports WELVANEX.Configurator.RCP
Namespace View
Partial Friend Class ToolEditView
  Private ReadOnly _app As Application = Application.Current
  ''' <summary>
  ''' IsInput and ShowOperator default to False, and ShowSelector defaults to True.
  ''' </summary>
  Public Shared ReadOnly IsInputProperty As DependencyProperty = DependencyProperty.Register("IsInput", GetType(Boolean), GetType(ToolEditView), New PropertyMetadata(False))
  Public Shared ReadOnly ShowOperatorProperty As DependencyProperty = DependencyProperty.Register("ShowOperator", GetType(Boolean), GetType(ToolEditView), New PropertyMetadata(False))
  Public Shared ReadOnly ShowSelectorProperty As DependencyProperty = DependencyProperty.Register("ShowSelector", GetType(Boolean), GetType(ToolEditView), New PropertyMetadata(True))

  Public Sub New()
    InitializeComponent()
  End Sub

  Public Property IsInput As Boolean
    Get
      Return GetValue(IsInputProperty)
    End Get
    Set(value As Boolean)
      SetValue(IsInputProperty, value)
    End Set
  End Property
  Public Property ShowOperator As Boolean
    Get
      Return GetValue(ShowOperatorProperty)
    End Get
    Set(value As Boolean)
      SetValue(ShowOperatorProperty, value)
    End Set
  End Property
  Public Property ShowSelector As Boolean
    Get
      Return GetValue(ShowSelectorProperty)
    End Get
    Set(value As Boolean)
      SetValue(ShowSelectorProperty, value)
    End Set
  End Property

  Private Sub ReadTool(sender As Object, e As RoutedEventArgs)
    Dim cv As CollectionView = TryCast(DataContext, CollectionView)
    If cv Is Nothing Then Return
    Dim selectedTool As Tool = TryCast(cv.CurrentItem, Tool)
    If selectedTool Is Nothing Then Return
    ' The tool's number and group address it on the device, and the tool and its position in the
    ' view are passed along with the read.
    _app.ReadSingleItem(1, New ReadToolOperation(_app.CurrentDeviceContext, selectedTool.Number, selectedTool.Group), selectedTool, cv.CurrentPosition)
  End Sub

  Private Sub WriteTool(sender As Object, e As RoutedEventArgs)
    Dim cv As CollectionView = TryCast(DataContext, CollectionView)
    If cv Is Nothing Then Return
    Dim selectedTool As Tool = TryCast(cv.CurrentItem, Tool)
    If selectedTool Is Nothing Then Return
    _app.WriteSingleItem(1, "Tool", New WriteToolOperation(_app.CurrentDeviceContext, selectedTool))
  End Sub

  Private Sub SetLastCalNow(sender As Object, e As RoutedEventArgs)
    Dim cv As CollectionView = TryCast(DataContext, CollectionView)
    If cv Is Nothing Then Return
    Dim selectedTool As Tool = TryCast(cv.CurrentItem, Tool)
    If selectedTool Is Nothing Then Return
    ' Uses local time from the PC clock, not from the device.
    selectedTool.LastCalibrationDate = DateTime.Now
  End Sub

  Private Sub SetCyclesCurrent(sender As Object, e As RoutedEventArgs)
    Dim cv As CollectionView = TryCast(DataContext, CollectionView)
    If cv Is Nothing Then Return
    Dim selectedTool As Tool = TryCast(cv.CurrentItem, Tool)
    If selectedTool Is Nothing Then Return
    ' Records the tool's present cycle count as its last PM count.
    selectedTool.LastPmCycleCount = selectedTool.CycleCount
  End Sub
End Class
End Namespace
