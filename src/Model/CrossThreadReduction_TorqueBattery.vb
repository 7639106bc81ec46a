' Torque battery variant that adds a soft start value; zero means Off, and Description gives the
' display text.
Imports System.ComponentModel

Namespace Model
    Public Enum CrossThreadReduction_TorqueBattery As Byte
        Off = 0
        <Description("Soft start")>
        SoftStart = 1
        <Description("360° reverse")>
        Reverse360 = 2
    End Enum
End Namespace
