''' <summary>
''' Integer NOK handling levels, running from Ignore (0) to Count (3).
''' </summary>
Public Enum NokHandling As Integer
    Ignore = 0
    Display = 1
    Report = 2
    Count = 3
End Enum
