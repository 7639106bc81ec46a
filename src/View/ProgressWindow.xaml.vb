' Shows a ProgressViewModel in a dialog. The dialog closes with DialogResult True when the model
' raises Close, and with False when the user cancels an operation that is cancelable. The model is
' disposed after the window closes, whichever way it closed.
Imports System.Windows
Imports WELVANEX.Configurator.ViewModel


Namespace View
Friend NotInheritable Class ProgressWindow
    Inherits Window

    Public Sub New(viewModel As ProgressViewModel)

        If viewModel Is Nothing Then
            Throw New ArgumentNullException("viewModel")
        End If

        InitializeComponent()

        Me.DataContext = viewModel

        ' Setting DialogResult requires the window to be shown with ShowDialog.
        AddHandler viewModel.Close, Sub(sender As Object, e As EventArgs)

                                        Me.DialogResult = True

                                        Me.Close()

                                    End Sub

    End Sub

    Private Sub CancelOperation(sender As Object, e As RoutedEventArgs)

        Dim model As ProgressViewModel = TryCast(Me.DataContext, ProgressViewModel)

        If Not model Is Nothing Then

            If model.IsCancelable Then

                Me.DialogResult = False

                Me.Close()

            End If

        End If

    End Sub

    Private Sub ProgressWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed

        Dim model As ProgressViewModel = TryCast(Me.DataContext, ProgressViewModel)

        If Not model Is Nothing Then model.Dispose()

    End Sub

End Class
End Namespace
