' Stand-in for ZenroRo.UI.FilteredTextBox (vendor text box); its callers need only a plain TextBox.
Imports System.Windows.Controls

Namespace ZenroRo.UI
    Public Class FilteredTextBox
        Inherits TextBox
    End Class
End Namespace
