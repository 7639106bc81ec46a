' Byte-backed serial port role; the default zero selects Barcode.
Namespace Model
    Public Enum SerialPortUsage As Byte
        Barcode = 0
        Toyota = 1
        ACOP = 2
    End Enum
End Namespace
