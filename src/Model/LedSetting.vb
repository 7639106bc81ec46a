' LED source stored in smart battery records; the values start at 1, not 0.
Imports System.ComponentModel

Namespace Model
    Public Enum LedSetting As Byte
        <Description("LED button")>
        Remote = 1
        <Description("Trigger switch")>
        Trigger = 2
    End Enum
End Namespace
