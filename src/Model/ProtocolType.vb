' Byte-backed protocol choice with three variants; zero is Standard.
Namespace Model
    Public Enum ProtocolType As Byte
        Standard = 0
        Ford = 1
        Pinpoint = 2
    End Enum
End Namespace
