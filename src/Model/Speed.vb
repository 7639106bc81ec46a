' Byte-backed speed mode; Single is bracketed because it is a VB keyword.
Namespace Model
    Public Enum Speed As Byte
        Variable = 0
        [Single] = 1
    End Enum
End Namespace
