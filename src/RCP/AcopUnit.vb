Namespace RCP
    ''' <summary>
    ''' 3-digit Open Protocol unit code of a graph (MID 0900). Values chosen.
    ''' </summary>
    Public Enum AcopUnit As UShort
        newtonMeters = 1
        degrees = 9
    End Enum
End Namespace
