Namespace Model
    ''' <summary>
    ''' One byte (FRAM @67, RCP VIN d2). Values chosen; DoubleScan reads a selector in a second scan.
    ''' </summary>
    Public Enum VinSelectionMode As Byte
        SingleScan = 0
        DoubleScan = 1
    End Enum
End Namespace
