' Byte-backed serial print format; zero means None.
Namespace Model
    Public Enum SerialPrintFormat As Byte
        None = 0
        Line = 1
        CSV = 2
    End Enum
End Namespace
