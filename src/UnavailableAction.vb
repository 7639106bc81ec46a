''' <summary>
''' Integer action for unavailable items; the default zero is None.
''' </summary>
Public Enum UnavailableAction As Integer
    None = 0
    Hide = 1
    Collapse = 2
    Disable = 3
End Enum
