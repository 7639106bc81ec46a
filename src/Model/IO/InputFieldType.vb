Namespace Model.IO
    ''' <summary>
    ''' Stored as one byte in the I/O image. The values are chosen; the Parameter/Group/Job *Select*
    ''' names are aliases used by the flash reader. 0x2A stays unnamed.
    ''' </summary>
    Public Enum InputFieldType As Byte
        SelectParameterSingle = 1
        SelectGroupSingle = 2
        SelectJobSingle = 3
        SelectParameterBinary = 4
        SelectGroupBinary = 5
        SelectJobBinary = 6
        SelectItem = 7
        SelectItemType = 8
        StopOperation = 9
        SuspendQualifier = 10
        BatchReset = 11
        OperationReset = 12
        ClearVin = 13
        ClearIdPart2 = 14
        ClearIdPart3 = 15
        ClearIdPart4 = 16
        ClearAllIdentifiers = 17
        BypassVin = 18
        DeactivateLatchedOutputs = 19
        BypassVerify = 20
        NextJobStep = 21
        VerifyTool = 22
        VerifySocket = 23
        SuspendTool = 24
        VerifyToolBinary = 25
        VerifySocketBinary = 26
        ToolAccept = 27
        ToolReject = 28
        AcopMonitored = 29
        ParameterSelectSingle = SelectParameterSingle
        GroupSelectSingle = SelectGroupSingle
        JobSelectSingle = SelectJobSingle
        ParameterSelectBinary = SelectParameterBinary
        GroupSelectBinary = SelectGroupBinary
        JobSelectBinary = SelectJobBinary
    End Enum
End Namespace
