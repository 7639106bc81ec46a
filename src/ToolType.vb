''' <summary>
''' Integer tool type codes; the numbering jumps from 12 to 19, so TorqueBattery is 19 and HST is
''' 20.
''' </summary>
Public Enum ToolType As Integer
    None = 0
    Air = 1
    Click = 2
    Digital = 3
    Battery = 4
    PopClamp = 5
    PopClampOverride = 6
    Holding = 7
    Exacta1200 = 8
    Air2 = 9
    Exacta1250 = 10
    Input = 11
    SmartBattery = 12
    TorqueBattery = 19
    HST = 20
End Enum
