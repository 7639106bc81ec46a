' Two-state show or hide choice; the default zero value is Show.
Namespace Model
    Public Enum ButtonVisibility As Integer
        Show = 0
        Hide = 1
    End Enum
End Namespace
