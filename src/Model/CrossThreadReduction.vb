' Byte-backed choice of off or 360° reverse, with display text in Description.
Imports System.ComponentModel

Namespace Model
    Public Enum CrossThreadReduction As Byte
        Off = 0
        <Description("360° reverse")>
        Start360Reverse = 1
    End Enum
End Namespace
