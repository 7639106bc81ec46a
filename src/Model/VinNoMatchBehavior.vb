Namespace Model
    ''' <summary>
    ''' One byte (FRAM @66, RCP VIN d1). Values chosen; [Continue] is the default.
    ''' </summary>
    Public Enum VinNoMatchBehavior As Byte
        [Continue] = 0
        [Stop] = 1
    End Enum
End Namespace
