' Integer tool grouping; the default zero is PrimaryRadio.
Namespace Model
    Public Enum ToolGroup As Integer
        PrimaryRadio = 0
        Holding = 1
        Input = 2
    End Enum
End Namespace
