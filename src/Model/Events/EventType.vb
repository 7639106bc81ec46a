Namespace Model.Events
    ''' <summary>
    ''' Event id (Int32 @0 of an event record). Names equal the event class names (EventOperation looks
    ''' the class up by name); the values are chosen. Undefined ids become class Unknown.
    ''' </summary>
    Public Enum EventType As Integer
        FirmwareUpdate = 1
        GroupDataChanged = 2
        ItemStarted = 3
        ItemStopped = 4
        JobDataChanged = 5
        KeySwitchChanged = 6
        NetworkConnectionRequested = 7
        NetworkConnectionTerminated = 8
        NetworkKeepAliveTimeout = 9
        NetworkSettingsChanged = 10
        ParameterDataChanged = 11
        PasswordChanged = 12
        PasswordEntry = 13
        PowerUp = 14
        QualifierSettingsChanged = 15
        RebootRequested = 16
        TighteningReadFailed = 17
        TimeChanged = 18
        ToolCommunicationFailed = 19
        ToolConnected = 20
        ToolDataChanged = 21
        ToolForgotten = 22
        ToolLearned = 23
        ToolServiceRequired = 24
        ToolServiced = 25
        UnexpectedResult = 26
        VinChanged = 27
        VinReset = 28
    End Enum
End Namespace
