Namespace Model.IO
    ''' <summary>
    ''' Stored as one byte in the I/O image. The values are chosen; 0x1A stays unnamed.
    ''' </summary>
    Public Enum OutputFieldType As Byte
        ToolActive = 1
        SocketActive = 2
        ToolCycleAccept = 3
        ToolCycleReject = 4
        ToolBatch = 5
        ParameterActiveSingle = 6
        ParameterCycleAccept = 7
        ParameterCycleReject = 8
        ParameterBatch = 9
        GroupActiveSingle = 10
        JobActiveSingle = 11
        QualifierSuspended = 12
        OperationComplete = 13
        OperationCycleAccept = 14
        OperationCycleReject = 15
        OperationBatch = 16
        ItemActive = 17
        ItemActiveType = 18
        AcopControlled = 19
        ToolActiveBinary = 20
        SocketActiveBinary = 21
        ParameterActiveBinary = 22
        GroupActiveBinary = 23
        JobActiveBinary = 24
    End Enum
End Namespace
