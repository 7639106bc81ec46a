' Read-only access to two tool lists: the main tools and the input tools.
Namespace Model
    Public Interface IToolsSource
        ReadOnly Property Tools As IList(Of Tool)
        ReadOnly Property InputTools As IList(Of Tool)
    End Interface
End Namespace
