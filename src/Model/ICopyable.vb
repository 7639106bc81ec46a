' Contract for copying an instance's values onto an existing object of type T.
Namespace Model
    Public Interface ICopyable(Of T)
        Sub CopyTo(other As T)
    End Interface
End Namespace
