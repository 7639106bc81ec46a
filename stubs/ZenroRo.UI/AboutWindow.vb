' Stand-in for ZenroRo.UI.AboutWindow (vendor about dialog): program name, version, description and an OK button.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls

Namespace ZenroRo.UI
    Public Class AboutWindow
        Inherits Window

        Private ReadOnly _description As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 8)}

        Public Sub New()
            Dim name = If(Assembly.GetEntryAssembly(), Assembly.GetExecutingAssembly()).GetName()
            Dim ok As New Button With {.Content = "OK", .IsDefault = True, .Width = 75, .HorizontalAlignment = HorizontalAlignment.Right}
            AddHandler ok.Click, Sub() Close()
            Dim panel As New StackPanel With {.Margin = New Thickness(12)}
            panel.Children.Add(New TextBlock With {.Text = $"{name.Name} {name.Version}", .FontWeight = FontWeights.Bold})
            panel.Children.Add(_description)
            panel.Children.Add(ok)
            Title = "About"
            Content = panel
            Width = 400
            SizeToContent = SizeToContent.Height
            ResizeMode = ResizeMode.NoResize
            ShowInTaskbar = False
            WindowStartupLocation = WindowStartupLocation.CenterOwner
        End Sub

        Public Property ShowDefaultCopyLogs As Boolean

        Public Property Description As String
            Get
                Return _description.Text
            End Get
            Set(value As String)
                _description.Text = value
            End Set
        End Property
    End Class
End Namespace
