Namespace ViewModel
    ''' <summary>
    ''' Read and Write take the implicit values 0 and 1.
    ''' </summary>
    Public Enum SyncDirection
        Read
        Write
    End Enum
End Namespace
