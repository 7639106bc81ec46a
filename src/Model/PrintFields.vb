' Bit mask of fields to include in serial print output, one bit per field from VIN at bit 0 to ID4
' at bit 36. None is the empty mask.
Namespace Model
    Public Enum PrintFields As ULong
        None = 0UL
        ''' <summary>
        ''' All sets every one of the 64 bits, including bits above ID4 that have no named field, so
        ''' All is not equal to the Or of the named members.
        ''' </summary>
        All = 18446744073709551615UL
        VIN = 1UL
        ControllerName = 2UL
        CellId = 4UL
        TighteningId = 8UL
        Timestamp = 16UL
        JobNumber = 32UL
        JobSequenceNumber = 64UL
        ParameterNumber = 128UL
        ParameterName = 256UL
        ParameterTimestamp = 512UL
        ToolType = 1024UL
        ToolNumber = 2048UL
        ToolName = 4096UL
        ToolSerialNumber = 8192UL
        Ok = 16384UL
        Result = 32768UL
        Count = 65536UL
        Batch = 131072UL
        BatchStatus = 262144UL
        Torque = 524288UL
        TorqueMin = 1048576UL
        TorqueMax = 2097152UL
        Unit = 4194304UL
        Mode = 8388608UL
        TorqueStatus = 16777216UL
        Angle = 33554432UL
        AngleMin = 67108864UL
        AngleMax = 134217728UL
        AngleStatus = 268435456UL
        PrevailingTorque = 536870912UL
        PrevailingTorqueMin = 1073741824UL
        PrevailingTorqueMax = 2147483648UL
        PrevailingTorqueStatus = 4294967296UL
        ClickTorque = 8589934592UL
        ID2 = 17179869184UL
        ID3 = 34359738368UL
        ID4 = 68719476736UL
    End Enum
End Namespace
