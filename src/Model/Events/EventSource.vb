Namespace Model.Events
    ''' <summary>
    ''' Source byte (@11 of an event record). Values chosen.
    ''' </summary>
    Public Enum EventSource As Byte
        Unknown = 0
        Controller = 1
        Tool = 2
        Network = 3
        Input = 4
    End Enum
End Namespace
