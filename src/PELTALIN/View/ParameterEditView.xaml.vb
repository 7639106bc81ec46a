' Code-behind for a control that edits the parameters of the operator that is current in a
' CollectionView DataContext. Read and write buttons send that one parameter through the
' application's single-item device operations, and radio buttons choose the current operator.
' Routed commands load a CSV file into the selected parameter and copy or paste parameters through
' a private holder. The holder is filled by copy and replaced after each paste, and each
' CanExecute handler uses the same conditions as its Execute handler.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports WELVANEX.Configurator.PELTALIN.Model
Imports WELVANEX.Configurator.PELTALIN.ViewModel
Imports WELVANEX.Configurator.Model
Imports ZenroRo

Namespace PELTALIN.View
    Friend NotInheritable Partial Class ParameterEditView
        Inherits UserControl

        ''' <summary>
        ''' The current application is cast so its device, device context and single-item read/write
        ''' helpers can be used.
        ''' </summary>
        Private ReadOnly _app As Application = DirectCast(Application.Current, Application)
        ''' <summary>
        ''' Serves as the paste buffer: paste is enabled only when its Tool is set, and it is
        ''' replaced by a fresh instance after each paste.
        ''' </summary>
        Private _copyHolder As New Parameter(0, 1)

        Public Shared ReadOnly ToolsProperty As DependencyProperty =
DependencyProperty.Register("Tools", GetType(CollectionView), GetType(ParameterEditView), New PropertyMetadata(Nothing))

        Public Property Tools As CollectionView
            Get
                Return CType(GetValue(ToolsProperty), CollectionView)
            End Get
            Set(value As CollectionView)
                SetValue(ToolsProperty, value)
            End Set
        End Property

        Private Sub ReadParameter(sender As Object, e As RoutedEventArgs)
            Dim view = TryCast(DataContext, CollectionView)
            If view IsNot Nothing Then
                Dim op = CType(view.CurrentItem, OperatorViewModel)
                Dim device = CType(_app.CurrentDevice, MPDevice)
                ' Operator Number is one-based and CurrentPosition is zero-based. For operator 2
                ' with the third parameter selected, the operation gets parameter number 3 and the
                ' result goes into device.Operators(1).Parameters(2).
                _app.ReadSingleItem(op.Number, New Configurator.RCP.ReadParameterOperation(_app.CurrentDeviceContext, op.Parameters.CurrentPosition + 1, device), device.Operators(op.Number - 1).Parameters(op.Parameters.CurrentPosition), op.Parameters.CurrentPosition)
            End If
        End Sub

        Private Sub WriteParameter(sender As Object, e As RoutedEventArgs)
            Dim view = TryCast(DataContext, CollectionView)
            If view IsNot Nothing Then
                Dim op = CType(view.CurrentItem, OperatorViewModel)
                Dim selected = TryCast(op.Parameters.CurrentItem, Parameter)
                If selected IsNot Nothing Then
                    ' An error on either the parameter or its Info blocks the write. The two
                    ' messages are joined, and Trim removes the edge newline when one of them is
                    ' empty.
                    If selected.HasError OrElse selected.Info.HasError Then
                        Dim fullError = selected.Error & Environment.NewLine & selected.Info.Error
                        MessageBox.Show("Cannot write parameter because some settings are invalid." & Environment.NewLine & fullError.Trim(), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                    Else
                        _app.WriteSingleItem(op.Number, "Parameter", New Configurator.RCP.WriteParameterOperation(_app.CurrentDeviceContext, selected))
                    End If
                End If
            End If
        End Sub

        Private Sub SelectOperator(sender As Object, e As RoutedEventArgs)
            Dim button = TryCast(sender, RadioButton)
            Dim view = TryCast(DataContext, CollectionView)
            If button IsNot Nothing AndAlso view IsNot Nothing Then
                Try
                    ' The radio button's content is the one-based operator number, so a label of
                    ' "3" moves to position 2. Content that is not a number, or is out of range,
                    ' throws, and the exception is swallowed, so the selection stays as it was.
                    Dim newIndex = Integer.Parse(button.Content.ToString()) - 1
                    view.MoveCurrentToPosition(newIndex)
                Catch ex As Exception
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Follows DataContext to the current operator and then to its current parameter, returning
        ''' Nothing at the first missing step; the open command handlers use it.
        ''' </summary>
        Private Function GetSelectedParameter() As Parameter
            Dim view = TryCast(DataContext, CollectionView)
            If view Is Nothing Then Return Nothing
            Dim op As OperatorViewModel = TryCast(view.CurrentItem, OperatorViewModel)
            If op Is Nothing Then Return Nothing
            Return TryCast(op.Parameters.CurrentItem, Parameter)
        End Function

        Private Sub CanExecuteOpen(sender As Object, e As CanExecuteRoutedEventArgs)
            e.CanExecute = TorqueBatteryCsvLoader.CanLoadInto(GetSelectedParameter())
        End Sub

        Private Sub ExecuteOpen(sender As Object, e As ExecutedRoutedEventArgs)
            Dim selected As Parameter = GetSelectedParameter()
            ' The check is repeated because Execute can run without a fresh CanExecute query. Any
            ' load error is shown in a message box instead of being thrown further.
            If TorqueBatteryCsvLoader.CanLoadInto(selected) Then
                Try
                    TorqueBatteryCsvLoader.LoadInto(selected)
                Catch ex As Exception
                    MessageBox.Show($"Could not load parameter file:{Environment.NewLine}{ex.Message}", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If
        End Sub

        Private Sub ExecuteCopyParameter(sender As Object, e As ExecutedRoutedEventArgs)
            Dim src = TryCast(e.Parameter, Parameter)
            ' Only a parameter with a tool can be copied, and each copy overwrites whatever the
            ' holder held before.
            If src IsNot Nothing AndAlso src.Tool IsNot Nothing Then
                src.CopyTo(_copyHolder)
            End If
        End Sub

        Private Sub CanExecuteCopyParameter(sender As Object, e As CanExecuteRoutedEventArgs)
            Dim src = TryCast(e.Parameter, Parameter)
            e.CanExecute = src IsNot Nothing AndAlso src.Tool IsNot Nothing
        End Sub

        Private Sub ExecutePasteParameter(sender As Object, e As ExecutedRoutedEventArgs)
            Dim dst = TryCast(e.Parameter, Parameter)
            If dst IsNot Nothing AndAlso _copyHolder.Tool IsNot Nothing Then
                ' The paste target must either be numbered above the device's tool count or have
                ' the same number as the copied tool. With 4 tools and a copy from tool 2, targets
                ' 2 and 5 or above are accepted, and 1, 3 and 4 are refused.
                If dst.Number > _app.CurrentDevice.InstanceNumberOfTools OrElse dst.Number = _copyHolder.Tool.Number Then
                    _copyHolder.CopyTo(dst)
                    ' The holder is reset after a paste, so each copy can be pasted only once.
                    _copyHolder = New Parameter(0, 1)
                End If
            End If
        End Sub

        Private Sub CanExecutePasteParameter(sender As Object, e As CanExecuteRoutedEventArgs)
            Dim dst = TryCast(e.Parameter, Parameter)
            ' Uses the same rule as the paste handler, so the command is enabled only when a paste
            ' would actually happen.
            e.CanExecute = dst IsNot Nothing AndAlso _copyHolder.Tool IsNot Nothing AndAlso (dst.Number > _app.CurrentDevice.InstanceNumberOfTools OrElse dst.Number = _copyHolder.Tool.Number)
        End Sub

    End Class
End Namespace
