' Byte-backed buzzer setting, stored in byte 30 of smart battery parameter records.
Namespace Model
    Public Enum BatteryBuzzer As Byte
        Off = 0
        OK = 1
        NOK = 2
    End Enum
End Namespace
