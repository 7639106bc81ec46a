' Code-behind for editing jobs: it reads and writes the selected job on the current device, and
' adds, removes and reorders its steps through routed commands. Each handler takes the DataContext
' as a CollectionView, uses its CurrentItem as the job, and returns quietly if either is missing.
' Each CanExecute handler repeats the guards of its Executed handler, so a command is enabled only
' when executing it would do something. Device work is handed to the application object through
' ReadSingleItem and WriteSingleItem.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports ZenroRo.PathHelper
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.RCP

Namespace View

Friend NotInheritable Class JobEditView
#Region "Ctor"
    Public Sub New()
        InitializeComponent()
    End Sub
#End Region

#Region "Reading / Writing"
    ''' <summary>
    ''' The read operation gets a one-based job number, while Jobs and the last argument take the
    ''' zero-based position. Position 0 reads job 1.
    ''' </summary>
    Private Sub ReadJob(sender As Object, e As RoutedEventArgs)
        Dim vw = TryCast(DataContext, CollectionView)
        If vw Is Nothing OrElse vw.CurrentItem Is Nothing Then
            Return
        End If

        ' DirectCast throws InvalidCastException if the current device does not implement
        ' IJobItemSource.
        Dim src = DirectCast(_app.CurrentDevice, IJobItemSource)
        _app.ReadSingleItem(Of Job)(1,
                                    New ReadJobOperation(_app.CurrentDeviceContext, vw.CurrentPosition + 1, src),
                                    src.Jobs(vw.CurrentPosition),
                                    vw.CurrentPosition)
    End Sub

    Private Sub WriteJob(sender As Object, e As RoutedEventArgs)
        Dim button = TryCast(sender, Button)
        If button Is Nothing Then
            Return
        End If

        Dim readback = False
        Try
            ' CommandParameter selects readback. Nothing converts to False and "True" converts to
            ' True. A value that cannot convert cancels the write without a message.
            readback = CBool(button.CommandParameter)
        Catch ex As InvalidCastException
            Return
        End Try

        Dim vw = TryCast(DataContext, CollectionView)
        If vw Is Nothing Then
            Return
        End If

        Dim currentJob = TryCast(vw.CurrentItem, Job)
        If currentJob Is Nothing Then
            Return
        End If

        Dim device = _app.CurrentDevice
        ' The error and validity check applies only to the two listed device kinds. Jobs for other
        ' kinds are written as they are.
        If device IsNot Nothing AndAlso
                (device.Kind = DeviceKind.EYFR02_1 OrElse
                 device.Kind = DeviceKind.EYFR02_2) AndAlso
                (currentJob.HasError OrElse
                 Not currentJob.IsValidOrUndefined) Then
            MessageBox.Show("Cannot write job because it contains unselectable parameters.", MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        _app.WriteSingleItem(1,
                             "Job",
                             New WriteJobOperation(_app.CurrentDeviceContext, currentJob, readback))
    End Sub
#End Region

#Region "Editing"
    ''' <summary>
    ''' A job that already has MaxNumberOfSteps steps gets no more.
    ''' </summary>
    Private Sub OnAddStep(sender As Object, e As ExecutedRoutedEventArgs)
        Dim vw = TryCast(DataContext, CollectionView)
        If vw Is Nothing Then
            Return
        End If

        Dim currentJob = TryCast(vw.CurrentItem, Job)
        If currentJob Is Nothing OrElse
                currentJob.NumberOfSteps = Job.MaxNumberOfSteps Then
            Return
        End If

        Dim param = TryCast(e.Parameter, Parameter)
        If param IsNot Nothing Then
            ' A Parameter step copies the parameter's Batch, and a Group step leaves Batch unset.
            ' Any other parameter type adds nothing.
            Call currentJob.Steps.Add(New JobStep With {.Item = param, .Batch = param.Batch})
            Return
        End If

        Dim grp = TryCast(e.Parameter, Group)
        If grp IsNot Nothing Then
            Call currentJob.Steps.Add(New JobStep With {.Item = grp})
            Return
        End If
    End Sub

    Private Sub OnCanAddStep(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = CanAddStep(e.Parameter)
    End Sub

    ''' <summary>
    ''' Disables the command when there is no current job, when the parameter is neither a Parameter
    ''' nor a Group, or when the job is full.
    ''' </summary>
    Private Function CanAddStep(parameter As Object) As Boolean
        Dim vw = TryCast(DataContext, CollectionView)
        If vw Is Nothing Then
            Return False
        End If

        Dim currentJob = TryCast(vw.CurrentItem, Job)
        Return currentJob IsNot Nothing AndAlso
               (TypeOf parameter Is Parameter OrElse
                TypeOf parameter Is Group) AndAlso
               currentJob.NumberOfSteps <> Job.MaxNumberOfSteps
    End Function

    Private Sub OnRemoveStep(sender As Object, e As ExecutedRoutedEventArgs)
        Dim vw = TryCast(DataContext, CollectionView)
        If vw Is Nothing Then
            Return
        End If

        Dim currentJob = TryCast(vw.CurrentItem, Job)
        If currentJob Is Nothing OrElse
                currentJob.NumberOfSteps = 0 Then
            Return
        End If

        Dim step_ = TryCast(e.Parameter, JobStep)
        If step_ IsNot Nothing Then
            ' Remove returns False for a step that is not in this job, and the result is
            ' discarded.
            Call currentJob.Steps.Remove(step_)
            Return
        End If
    End Sub

    Private Sub OnCanRemoveStep(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = CanRemoveStep(e.Parameter)
    End Sub

    ''' <summary>
    ''' Checks the type but not whether the step belongs to the current job.
    ''' </summary>
    Private Function CanRemoveStep(parameter As Object) As Boolean
        Dim vw = TryCast(DataContext, CollectionView)
        If vw Is Nothing Then
            Return False
        End If

        Dim currentJob = TryCast(vw.CurrentItem, Job)
        Return currentJob IsNot Nothing AndAlso
               TypeOf parameter Is JobStep AndAlso
               currentJob.NumberOfSteps <> 0
    End Function

    Private Sub OnMoveUp(sender As Object, e As ExecutedRoutedEventArgs)
        Dim vw = TryCast(DataContext, CollectionView)
        If vw Is Nothing Then
            Return
        End If

        Dim currentJob = TryCast(vw.CurrentItem, Job)
        If currentJob Is Nothing Then
            Return
        End If

        Dim step_ = TryCast(e.Parameter, JobStep)
        If step_ Is Nothing Then
            Return
        End If

        ' IndexOf gives -1 for a step of another job, so i > 0 excludes both that case and the
        ' first step. Index 2 moves to 1 and swaps with its neighbour.
        Dim i = currentJob.Steps.IndexOf(step_)
        If i > 0 Then
            currentJob.Steps.Move(i, i - 1)
        End If
    End Sub

    Private Sub OnCanMoveUp(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = CanMoveUp(e.Parameter)
    End Sub

    Private Function CanMoveUp(parameter As Object) As Boolean
        Dim vw = TryCast(DataContext, CollectionView)
        If vw Is Nothing Then
            Return False
        End If

        Dim currentJob = TryCast(vw.CurrentItem, Job)
        If currentJob Is Nothing Then
            Return False
        End If

        Dim step_ = TryCast(parameter, JobStep)
        If step_ Is Nothing Then
            Return False
        End If

        ' Applies the same i > 0 rule as OnMoveUp.
        Return currentJob.Steps.IndexOf(step_) > 0
    End Function

    Private Sub OnMoveDown(sender As Object, e As ExecutedRoutedEventArgs)
        Dim vw = TryCast(DataContext, CollectionView)
        If vw Is Nothing Then
            Return
        End If

        Dim currentJob = TryCast(vw.CurrentItem, Job)
        If currentJob Is Nothing Then
            Return
        End If

        Dim step_ = TryCast(e.Parameter, JobStep)
        If step_ Is Nothing Then
            Return
        End If

        Dim i = currentJob.Steps.IndexOf(step_)
        ' The last step has no place to go and stays where it is, as does a step of another job.
        If i >= 0 AndAlso i < currentJob.Steps.Count - 1 Then
            currentJob.Steps.Move(i, i + 1)
        End If
    End Sub

    Private Sub OnCanMoveDown(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = CanMoveDown(e.Parameter)
    End Sub

    Private Function CanMoveDown(parameter As Object) As Boolean
        Dim vw = TryCast(DataContext, CollectionView)
        If vw Is Nothing Then
            Return False
        End If

        Dim currentJob = TryCast(vw.CurrentItem, Job)
        If currentJob Is Nothing Then
            Return False
        End If

        Dim step_ = TryCast(parameter, JobStep)
        If step_ Is Nothing Then
            Return False
        End If

        ' With 4 steps, indexes 0 to 2 can move down and index 3 cannot.
        Dim i = currentJob.Steps.IndexOf(step_)
        Return i >= 0 AndAlso i < currentJob.Steps.Count - 1
    End Function
#End Region

#Region "Private fields"
    ''' <summary>
    ''' The initializer runs before InitializeComponent. It throws if the running application is not
    ''' this namespace's Application type.
    ''' </summary>
    Private ReadOnly _app As Application = DirectCast(Application.Current, Application)
#End Region
End Class

End Namespace
