' Dialog window built from its XAML markup that closes itself when its close handler runs.
Imports System.Windows

Namespace PELTALIN.View
    Partial Friend Class PfcsMachineNamesWindow
        Inherits Window

        Public Sub New()
            InitializeComponent()
        End Sub

        Private Sub CloseDialog(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Close()
        End Sub
    End Class
End Namespace
