' Byte-backed socket extension length; None is zero and has no Description.
Imports System.ComponentModel

Namespace Model
    Public Enum SocketExtension As Byte
        None = 0
        <Description("150 mm")>
        mm150 = 1
        <Description("250 mm")>
        mm250 = 2
    End Enum
End Namespace
