' Models a job as a named, numbered list of steps, where each step points at a parameter or group
' and carries a batch number. The job subscribes to item changes in its step collection, so a
' change to any step's item is raised again as a change of NumberOfSteps. Validity is derived from
' the steps' items. Reset restores the default settings and empties each step's item without
' removing the steps. CopyTo duplicates the settings and steps into another job.
Imports ZenroRo.Collections

Namespace Model
Public NotInheritable Class Job
	Inherits NamedModelBase
	Implements ICopyable(Of Job)

	''' <summary>
	''' Max number of total steps (all batches)
	''' </summary>
	Public Const MaxNumberOfSteps As Integer = 30

	Public Sub New(number As Integer)
		MyBase.New(number)
		' The steps field is read-only, so this one subscription stays attached to the same
		' collection for the whole life of the job.
		AddHandler _steps.ItemPropertyChanged, AddressOf OnStepChanged
		Reset()
	End Sub

	Public Overrides ReadOnly Property IsValid As Boolean
		Get
			' A job needs at least one step, and every step must have an item that is itself
			' valid; two steps with one empty item give False.
			Return _steps.Count > 0 AndAlso Not _steps.Any(Function(js) js.Item Is Nothing OrElse Not js.Item.IsValid)
		End Get
	End Property

	Public ReadOnly Property IsValidOrUndefined As Boolean
		Get
			' An empty job counts as acceptable, so only a job that has steps is checked against
			' IsValid.
			Return _steps.Count = 0 OrElse IsValid
		End Get
	End Property

	Public Property LockOnDone As Boolean
		Get
			Return _lockOnDone
		End Get
		Set(value As Boolean)
			If value <> _lockOnDone Then
				_lockOnDone = value
				OnPropertyChanged(NameOf(LockOnDone))
			End If
		End Set
	End Property

	Public Property BatchOnParameter As Boolean
		Get
			Return _batchOnParameter
		End Get
		Set(value As Boolean)
			If value <> _batchOnParameter Then
				_batchOnParameter = value
				OnPropertyChanged(NameOf(BatchOnParameter))
			End If
		End Set
	End Property

	Public Property Noks As NokHandling
		Get
			Return _noks
		End Get
		Set(value As NokHandling)
			If value <> _noks Then
				_noks = value
				OnPropertyChanged(NameOf(Noks))
			End If
		End Set
	End Property

	Public Property HasSubItemChanges As Boolean
		Get
			Return _hasSubItemChanges
		End Get
		Set(value As Boolean)
			If value <> _hasSubItemChanges Then
				_hasSubItemChanges = value
				OnPropertyChanged(NameOf(HasSubItemChanges))
			End If
		End Set
	End Property

	Public ReadOnly Property Steps As NotifyObservableCollection(Of JobStep)
		Get
			Return _steps
		End Get
	End Property

	Public ReadOnly Property NumberOfSteps As Integer
		Get
			' Only filled steps are counted; three steps with one cleared item give 2.
			Return _steps.Where(Function(s) s.Item IsNot Nothing).Count()
		End Get
	End Property

	Public Overrides Sub Reset()
		Name = $"Job {Number}"
		LockOnDone = False
		BatchOnParameter = False
		Noks = NokHandling.Report

		For Each jobStep In _steps
			jobStep.Item = Nothing
		Next
	End Sub

	Public Overloads Sub CopyTo(other As Job) Implements ICopyable(Of Job).CopyTo
		If other Is Nothing Then Throw New ArgumentNullException(NameOf(other))

		MyBase.CopyTo(other)
		other.LockOnDone = _lockOnDone
		other.BatchOnParameter = _batchOnParameter
		other.Noks = _noks
		other.HasSubItemChanges = _hasSubItemChanges

		' The copies are new JobStep objects that share the source's parameter or group instances,
		' so edits to those items are seen by both jobs.
		other._steps.Clear()
		For Each js In _steps
			other._steps.Add(New JobStep With {.Item = js.Item, .Batch = js.Batch})
		Next
	End Sub

	Private Sub OnStepChanged(sender As Object, e As ItemPropertyChangedEventArgs)
		' Only Item changes can alter the count, so Batch changes are ignored here.
		If String.Equals(e.PropertyName, NameOf(JobStep.Item), StringComparison.Ordinal) Then
			OnPropertyChanged(NameOf(NumberOfSteps))
		End If
	End Sub

	Private _lockOnDone As Boolean
	Private _batchOnParameter As Boolean
	Private _noks As NokHandling
	Private _hasSubItemChanges As Boolean
	Private ReadOnly _steps As New NotifyObservableCollection(Of JobStep)()
End Class
End Namespace
