Namespace ViewModel
    ''' <summary>
    ''' Recent shows the recent devices; the other two show the network search results.
    ''' </summary>
    Public Enum DeviceSearchStatus
        Recent
        Searching
        SearchComplete
    End Enum
End Namespace
