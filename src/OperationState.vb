''' <summary>
''' Integer operation state; zero is None, followed by in progress, complete and failed.
''' </summary>
Public Enum OperationState As Integer
    None = 0
    InProgress = 1
    Complete = 2
    Failed = 3
End Enum
