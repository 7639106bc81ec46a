' Edits the parameter at the current position of the CollectionView in DataContext. Read and write
' hand that parameter to the application's single-item device operations, and open loads a CSV
' file into it. Copy and paste take their parameter from the command and share one private holder:
' copy fills it, and paste transfers its values and then replaces it.
Imports WELVANEX.Configurator.Model
Imports ZenroRo.Common
Imports ZenroRo.Common.DataFormatting
Imports System.Windows
Imports System.Windows.Controls
Imports WELVANEX.Configurator.RCP
Namespace View
Partial Friend NotInheritable Class ParameterEditView
    Inherits UserControl

    Public Shared ReadOnly ToolsProperty As DependencyProperty _
        = DependencyProperty.Register("Tools", GetType(Data.CollectionView), GetType(ParameterEditView), New PropertyMetadata(Nothing))

    Private ReadOnly _app As Application = Application.Current
    ''' <summary>
    ''' Holds the values of the last copied parameter until a paste uses them, and starts as
    ''' Parameter(0, 1).
    ''' </summary>
    Private _copyHolder As New Parameter(0, 1)

    Public Property Tools As Data.CollectionView
        Get
            Return GetValue(ToolsProperty)
        End Get
        Set(ByVal value As Data.CollectionView)
            SetValue(ToolsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing when DataContext is not a CollectionView or its current item is not a
    ''' Parameter, and the callers' null checks rely on this.
    ''' </summary>
    Private Function GetSelectedParameter() As Parameter

        Dim view As Data.CollectionView = TryCast(Me.DataContext, Data.CollectionView)

        If view IsNot Nothing Then

            Return TryCast(view.CurrentItem, Parameter)

        Else

            Return Nothing

        End If

    End Function

    Private Sub ReadParameter(sender As Object, e As RoutedEventArgs)

        Dim view As Data.CollectionView = TryCast(Me.DataContext, Data.CollectionView)

        Dim toolsSource As IToolsSource = TryCast(_app.CurrentDevice, IToolsSource)

        If view IsNot Nothing AndAlso toolsSource IsNot Nothing Then
            ' The operation gets a one-based number, so position 0 gives 1, while ReadSingleItem
            ' gets the zero-based position. Nothing is read unless the current device is an
            ' IToolsSource.
            _app.ReadSingleItem(1, New ReadParameterOperation(_app.CurrentDeviceContext, view.CurrentPosition + 1, toolsSource), GetSelectedParameter(), view.CurrentPosition)
        End If

    End Sub

    Private Sub WriteParameter(sender As Object, e As RoutedEventArgs)

        Dim p As Parameter = GetSelectedParameter()

        If Not p Is Nothing Then

            ' Errors on the parameter or on its Info block the write and are reported together.
            ' The & operator treats a Nothing error as empty, and Trim drops the newlines left
            ' behind by an empty error.
            If p.HasError OrElse p.Info.HasError Then

                Dim parameterError As String = p.Error
                Dim infoError As String = p.Info.Error

                MessageBox.Show(
                    ("Cannot write parameter because some settings are invalid." & System.Environment.NewLine & (parameterError & (System.Environment.NewLine & (infoError)))).Trim(),
                    ZenroRo.PathHelper.MessageBoxTitle,
                    MessageBoxButton.OK,
                    MessageBoxImage.Error)

            Else

                _app.WriteSingleItem(1, "Parameter", New WriteParameterOperation(_app.CurrentDeviceContext, p))

            End If

        End If

    End Sub

    Private Sub CanExecuteOpen(sender As Object, e As Input.CanExecuteRoutedEventArgs)

        e.CanExecute = TorqueBatteryCsvLoader.CanLoadInto(GetSelectedParameter())

    End Sub

    Private Sub ExecuteOpen(sender As Object, e As Input.ExecutedRoutedEventArgs)

        Dim p As Parameter = GetSelectedParameter()

        ' The check is repeated when the command runs, and a failed load is shown in a message box
        ' instead of being thrown on.
        If TorqueBatteryCsvLoader.CanLoadInto(p) Then

            Try

                TorqueBatteryCsvLoader.LoadInto(p)

            Catch ex As Exception

                MessageBox.Show(String.Format("Could not load parameter file:{0}{1}",
                                              Environment.NewLine, ex.Message),
                                ZenroRo.PathHelper.MessageBoxTitle,
                                MessageBoxButton.OK,
                                MessageBoxImage.Error)

            End Try

        End If

    End Sub

    Private Sub ExecuteCopyParameter(sender As Object, e As Input.ExecutedRoutedEventArgs)

        Dim p As Parameter = TryCast(e.Parameter, Parameter)

        If (Not p Is Nothing) AndAlso (Not p.Tool Is Nothing) Then p.CopyTo(_copyHolder)

    End Sub

    Private Sub CanExecuteCopyParameter(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        Dim p As Parameter = TryCast(e.Parameter, Parameter)
        e.CanExecute = (Not p Is Nothing) AndAlso (Not p.Tool Is Nothing)
    End Sub

    Private Sub ExecutePasteParameter(sender As Object, e As Input.ExecutedRoutedEventArgs)

        Dim target As Parameter = TryCast(e.Parameter, Parameter)

        If (Not target Is Nothing) AndAlso (Not _copyHolder.Tool Is Nothing) Then

            ' Paste is allowed when the target's Number is greater than InstanceNumberOfTools or
            ' equals the copied Tool's Number. For example, with InstanceNumberOfTools 8 and a
            ' copy of tool 3, targets 3 and 9 accept the paste and target 5 does not.
            If target.Number > _app.CurrentDevice.InstanceNumberOfTools OrElse (target.Number = _copyHolder.Tool.Number) Then

                _copyHolder.CopyTo(target)
                _copyHolder = New Parameter(0, 1)

            End If

        End If

    End Sub

    Private Sub CanExecutePasteParameter(sender As Object, e As Input.CanExecuteRoutedEventArgs)

        Dim p As Parameter = TryCast(e.Parameter, Parameter)
        ' Uses the same test as ExecutePasteParameter, so the command is disabled whenever running
        ' it would do nothing.
        e.CanExecute = (Not p Is Nothing AndAlso Not _copyHolder.Tool Is Nothing) AndAlso (p.Number > _app.CurrentDevice.InstanceNumberOfTools OrElse (p.Number = _copyHolder.Tool.Number))

    End Sub

End Class
End Namespace
