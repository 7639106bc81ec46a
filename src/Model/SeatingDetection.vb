' Byte-backed seating detection method; the default zero is PulseStart, and Description supplies
' the display text.
Imports System.ComponentModel

Namespace Model
    Public Enum SeatingDetection As Byte
        <Description("Pulse start")>
        PulseStart = 0
        <Description("From graph")>
        Graph = 1
        <Description("Snug Torque")>
        SnugTorque = 2
    End Enum
End Namespace
