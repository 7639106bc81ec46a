Namespace Model
    ''' <summary>
    ''' Unknown is 4, not 0, so a default value means WELVANEX.
    ''' </summary>
    Public Enum DeviceKind As Integer
        WELVANEX = 0
        PELTALIN = 1
        EYFR02_1 = 2
        EYFR02_2 = 3
        Unknown = 4
    End Enum
End Namespace
