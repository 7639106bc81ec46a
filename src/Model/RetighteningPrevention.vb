' Byte-coded retightening prevention choices, where each Description holds the text shown for that
' code.
Imports System.ComponentModel

Namespace Model
    Public Enum RetighteningPrevention As Byte
        ''' <summary>
        ''' Codes do not follow display order: U, shown as 0.0, is code 10, while U0 to U9 map 0.1
        ''' through 3.0 to codes 0 to 9.
        ''' </summary>
        <Description("0.0")>
        U = 10
        <Description("0.1")>
        U0 = 0
        <Description("0.3")>
        U1 = 1
        <Description("0.5")>
        U2 = 2
        <Description("0.7")>
        U3 = 3
        <Description("1.0")>
        U4 = 4
        <Description("1.2")>
        U5 = 5
        <Description("1.5")>
        U6 = 6
        <Description("2.0")>
        U7 = 7
        <Description("2.5")>
        U8 = 8
        <Description("3.0")>
        U9 = 9
    End Enum
End Namespace
