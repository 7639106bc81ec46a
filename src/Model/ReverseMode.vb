' Byte-backed reverse mode choices, with display text in Description attributes.
Imports System.ComponentModel

Namespace Model
    Public Enum ReverseMode As Byte
        <Description("Never")>
        Never = 0
        <Description("NOK")>
        Nok = 1
        <Description("OK or NOK")>
        OkOrNok = 2
        ''' <summary>
        ''' Code 3 is skipped, so FreeUntilOk and its two combinations use codes 4 to 6.
        ''' </summary>
        <Description("Free until OK")>
        FreeUntilOk = 4
        <Description("Free until OK + NOK")>
        FreeUntilOkPlusNok = 5
        <Description("Free until OK + OK or NOK")>
        FreeUntilOkPlusOkOrNok = 6
    End Enum
End Namespace
