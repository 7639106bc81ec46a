Namespace Model.Events
    ''' <summary>
    ''' Operation type byte of ItemStarted / ItemStopped. Values chosen.
    ''' </summary>
    Public Enum OperationType As Byte
        None = 0
        Parameter = 1
        Group = 2
        Job = 3
    End Enum
End Namespace
