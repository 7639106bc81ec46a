' Byte-backed item kind, numbered from zero: parameter, group, job.
Namespace Model
    Public Enum ItemType As Byte
        Parameter = 0
        Group = 1
        Job = 2
    End Enum
End Namespace
