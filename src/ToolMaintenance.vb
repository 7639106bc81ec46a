''' <summary>
''' Maintenance reasons as powers of two so they can combine; for example, Calibration Or BatteryLow
''' = 5.
''' </summary>
<Flags>
Public Enum ToolMaintenance As Integer
    None = 0
    Calibration = 1
    Cycles = 2
    BatteryLow = 4
    BatteryCritical = 8
End Enum
