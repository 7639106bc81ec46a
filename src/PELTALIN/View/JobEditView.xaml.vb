' Code-behind for an editor of device jobs. The DataContext is expected to be a CollectionView of
' OperatorViewModel items: its current item is the selected operator, and that operator's Jobs
' view holds the selected Job. The read and write handlers hand the selected operator and job to
' the application's single-item read and write helpers. The radio-button handler switches
' operators by moving the outer view. The routed-command handlers add, remove and reorder the
' steps of the current job, and each CanExecute check repeats its Execute guard so buttons disable
' in the same cases. GetCurrentJob is the shared lookup these command handlers use.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports WELVANEX.Configurator.PELTALIN.Model
Imports WELVANEX.Configurator.PELTALIN.ViewModel
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.RCP
Imports ZenroRo.UI

Namespace PELTALIN.View
Friend NotInheritable Partial Class JobEditView
	''' <summary>
	''' Application instance that supplies the current device, its context and the read and write
	''' helpers. The DirectCast throws if the running application is of another type.
	''' </summary>
	Private ReadOnly _app As Application = DirectCast(Application.Current, Application)

	Public Sub New() '-------------------------------------------------------------------------------------------------------
		InitializeComponent()
	End Sub

	Private Sub ReadJob(sender As Object, e As RoutedEventArgs) '------------------------------------------------------------------
		Dim collectionView = TryCast(DataContext, CollectionView)
		If collectionView Is Nothing Then Return

		' Unlike GetCurrentJob, this DirectCast does not check for a missing or non-operator
		' current item.
		Dim op = DirectCast(collectionView.CurrentItem, OperatorViewModel)
		Dim device = DirectCast(_app.CurrentDevice, MPDevice)
		' Operator numbers are 1-based and job positions 0-based. For operator 2 with its third
		' job selected (position 2), the operation gets job number 3, while the target is
		' Operators(1).Jobs(2) at position 2.
		_app.ReadSingleItem(op.Number, New ReadJobOperation(_app.CurrentDeviceContext, op.Jobs.CurrentPosition + 1, device.Operators(op.Number - 1)), device.Operators(op.Number - 1).Jobs(op.Jobs.CurrentPosition), op.Jobs.CurrentPosition)
	End Sub

	Private Sub WriteJob(sender As Object, e As RoutedEventArgs) '-----------------------------------------------------------------
		Dim b = TryCast(sender, Button)
		If b Is Nothing Then Return

		' The button's CommandParameter selects the save flag. If it cannot be converted to
		' Boolean, the write is silently skipped.
		Dim save As Boolean
		Try
			save = CBool(b.CommandParameter)
		Catch ex As InvalidCastException
			Return
		End Try

		Dim collectionView = TryCast(DataContext, CollectionView)
		If collectionView Is Nothing Then Return

		Dim op = DirectCast(collectionView.CurrentItem, OperatorViewModel)
		Dim currentJob = TryCast(op.Jobs.CurrentItem, Job)
		' Nothing is written when no job is selected.
		If currentJob Is Nothing Then Return

		_app.WriteSingleItem(op.Number, "Job", New WriteJobOperation(_app.CurrentDeviceContext, currentJob, save))
	End Sub

	Private Sub SelectOperator(sender As Object, e As RoutedEventArgs) '-----------------------------------------------------------
		Dim radButton = TryCast(sender, RadioButton)
		Dim collectionView = TryCast(DataContext, CollectionView)
		If radButton Is Nothing OrElse collectionView Is Nothing Then Return

		Try
			' Radio-button content is the 1-based operator number: content "3" moves the view to
			' position 2. Parse failures or an out-of-range position are swallowed and leave the
			' selection unchanged.
			Dim op = Integer.Parse(radButton.Content.ToString()) - 1
			collectionView.MoveCurrentToPosition(op)
		Catch ex As Exception
		End Try
	End Sub

#Region "Event handlers for add-step-button"
	Private Sub OnAddStep(sender As Object, e As ExecutedRoutedEventArgs) '---------------------------------------------------------
		Dim currentJob = GetCurrentJob()
		' Adding stops once the step count equals the maximum; CanAddStep applies the same test so
		' the button disables at that limit.
		If currentJob Is Nothing OrElse currentJob.NumberOfSteps = Job.MaxNumberOfSteps Then Return

		Dim stepParameter = TryCast(e.Parameter, Parameter)
		If stepParameter IsNot Nothing Then
			' The new step takes both its item and its batch from the Parameter passed with the
			' command.
			currentJob.Steps.Add(New JobStep() With {.Item = stepParameter, .Batch = stepParameter.Batch})
		End If
	End Sub

	Private Sub OnCanAddStep(sender As Object, e As CanExecuteRoutedEventArgs) '----------------------------------------------------
		e.CanExecute = CanAddStep(e.Parameter)
	End Sub

	Private Function CanAddStep(item As Object) As Boolean '------------------------------------------------------------------
		Dim currentJob = GetCurrentJob()
		If currentJob Is Nothing OrElse currentJob.NumberOfSteps = Job.MaxNumberOfSteps Then Return False
		Return TypeOf item Is Parameter
	End Function
#End Region

#Region "Event handlers for remove-step-button"
	Private Sub OnRemoveStep(sender As Object, e As ExecutedRoutedEventArgs) '------------------------------------------------------
		Dim currentJob = GetCurrentJob()
		If currentJob Is Nothing OrElse currentJob.NumberOfSteps = 0 Then Return

		Dim step_ = TryCast(e.Parameter, JobStep)
		' A step that is not in the list is ignored by Remove.
		If step_ IsNot Nothing Then currentJob.Steps.Remove(step_)
	End Sub

	Private Sub OnCanRemoveStep(sender As Object, e As CanExecuteRoutedEventArgs) '-------------------------------------------------
		e.CanExecute = CanRemoveStep(e.Parameter)
	End Sub

	Private Function CanRemoveStep(parameter As Object) As Boolean '---------------------------------------------------------------
		Dim currentJob = GetCurrentJob()
		If currentJob Is Nothing OrElse currentJob.NumberOfSteps = 0 Then Return False
		Return TypeOf parameter Is JobStep
	End Function
#End Region

#Region "Event handlers for move-up-step-button"
	Private Sub OnMoveUp(sender As Object, e As ExecutedRoutedEventArgs) '---------------------------------------------------------
		Dim currentJob = GetCurrentJob()
		If currentJob Is Nothing Then Return
		Dim step_ = TryCast(e.Parameter, JobStep)
		If step_ Is Nothing Then Return
		Dim i = currentJob.Steps.IndexOf(step_)
		' IndexOf returns -1 for a foreign step and 0 for the first one, and neither moves. A step
		' at index 2 is moved to index 1.
		If i > 0 Then currentJob.Steps.Move(i, i - 1)
	End Sub

	Private Sub OnCanMoveUp(sender As Object, e As CanExecuteRoutedEventArgs) '----------------------------------------------------
		e.CanExecute = CanMoveUp(e.Parameter)
	End Sub

	Private Function CanMoveUp(parameter As Object) As Boolean '------------------------------------------------------------------
		Dim currentJob = GetCurrentJob()
		If currentJob Is Nothing Then Return False
		Dim step_ = TryCast(parameter, JobStep)
		If step_ Is Nothing Then Return False
		Return currentJob.Steps.IndexOf(step_) > 0
	End Function
#End Region

#Region "Event handlers for move-down-step-button"
	Private Sub OnMoveDown(sender As Object, e As ExecutedRoutedEventArgs) '-------------------------------------------------------
		Dim currentJob = GetCurrentJob()
		If currentJob Is Nothing Then Return
		Dim step_ = TryCast(e.Parameter, JobStep)
		If step_ Is Nothing Then Return
		Dim i = currentJob.Steps.IndexOf(step_)
		' With 4 steps, only indices 0 to 2 can move down; the last step (index 3) and a step not
		' found (-1) stay put.
		If i >= 0 AndAlso i < currentJob.Steps.Count - 1 Then currentJob.Steps.Move(i, i + 1)
	End Sub

	Private Sub OnCanMoveDown(sender As Object, e As CanExecuteRoutedEventArgs) '--------------------------------------------------
		e.CanExecute = CanMoveDown(e.Parameter)
	End Sub

	Private Function CanMoveDown(parameter As Object) As Boolean '----------------------------------------------------------------
		Dim currentJob = GetCurrentJob()
		If currentJob Is Nothing Then Return False
		Dim step_ = TryCast(parameter, JobStep)
		If step_ Is Nothing Then Return False
		Dim i = currentJob.Steps.IndexOf(step_)
		Return i >= 0 AndAlso i < currentJob.Steps.Count - 1
	End Function
#End Region

	''' <summary>
	''' Returns Nothing at any missing link: no CollectionView, no operator selected or no Job
	''' selected. Callers treat that as "do nothing" or "cannot execute".
	''' </summary>
	Private Function GetCurrentJob() As Job '-------------------------------------------------------------------------------------
		Dim collectionView = TryCast(DataContext, CollectionView)
		If collectionView Is Nothing Then Return Nothing

		Dim op = TryCast(collectionView.CurrentItem, OperatorViewModel)
		If op Is Nothing Then Return Nothing

		Return TryCast(op.Jobs.CurrentItem, Job)
	End Function

End Class
End Namespace
