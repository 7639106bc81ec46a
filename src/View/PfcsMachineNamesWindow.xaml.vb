' Code-behind for a window whose only handler closes the window.
Imports System.Windows

Namespace View
Partial Friend Class PfcsMachineNamesWindow
    Inherits Window

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub CloseDialog(sender As Object, e As RoutedEventArgs)

        Close()

    End Sub

End Class
End Namespace
