' Code-behind for a dialog whose only action is closing itself.
Imports System.Windows
Namespace View
Partial Friend Class SerialPrintFieldsWindow

  Public Sub New()
    Me.InitializeComponent()
  End Sub

  Private Sub CloseDialog(sender As Object, e As RoutedEventArgs)
    Me.Close()
  End Sub
End Class
End Namespace
