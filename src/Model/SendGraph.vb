' Byte-backed graph send policy whose display text differs from its names, for example Reject
' shows as NOK only.
Imports System.ComponentModel

Namespace Model
    Public Enum SendGraph As Byte
        <Description("Off")>
        Never = 0
        <Description("Every fastening")>
        All = 1
        <Description("Batch complete")>
        Batch = 2
        <Description("NOK only")>
        Reject = 3
    End Enum
End Namespace
