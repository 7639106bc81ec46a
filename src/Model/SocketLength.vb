' Byte-backed socket length; the brackets escape the VB keywords Short and Long, and Unknown is 3.
Namespace Model
    Public Enum SocketLength As Byte
        [Short] = 0
        Medium = 1
        [Long] = 2
        Unknown = 3
    End Enum
End Namespace
