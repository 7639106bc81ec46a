' Byte-backed torque unit; Description holds the shown abbreviation, and zero is in.lb.
Imports System.ComponentModel

Namespace Model
    Public Enum TorqueUnit As Byte
        <Description("in.lb")>
        InLb = 0
        <Description("ft.lb")>
        FtLb = 1
        <Description("N.m")>
        Nm = 2
    End Enum
End Namespace
