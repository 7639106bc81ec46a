''' <summary>
''' Three-state availability flag; the default zero value means Unknown.
''' </summary>
Public Enum FeatureAvailability As Integer
    Unknown = 0
    Available = 1
    Unavailable = 2
End Enum
