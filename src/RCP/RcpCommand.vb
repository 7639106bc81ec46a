Namespace RCP
    ''' <summary>
    ''' RCP command byte. Kept from the code: ReadMac 0x06, WriteNone 0x17, WriteInput 0x1B,
    ''' WriteSbrp2 0x1D, WriteTool 0x21, Tightening 0x40, WriteVin 0x61, WriteHst 0x73,
    ''' ResetDefaults 0xD1. All other values are chosen (a read even, its write odd). PELTALIN and
    ''' EYFR02N names of the same settings command are aliases with equal values.
    ''' </summary>
    Public Enum RcpCommand As Byte
        Connect = &H1
        ReadMac = &H6
        ReadParameter = &H16
        WriteNone = &H17
        ReadBatteryParameter = &H18
        WriteTb10 = &H19
        WriteInput = &H1B
        WriteSbrp2 = &H1D
        R_Tool = &H20
        WriteTool = &H21
        R_Group = &H24
        WriteGroup = &H25
        R_Job = &H26
        WriteJob = &H27
        R_FileSize = &H30
        WriteFileSize = &H31
        R_File = &H32
        WriteFile = &H33
        Tightening = &H40
        R_HeuristicTighteningRange = &H41
        EventRange = &H44
        [Event] = &H45
        R_Qual = &H50
        WriteQualifier = &H51
        R_Clock = &H52
        WriteTime = &H53
        R_Enet = &H54
        WriteNetworkGeneral = &H55
        R_Comp_Server = &H56
        WriteAcop = &H57
        R_Comp_Net = &H58
        WriteEip = &H59
        R_Ethernet_Address = &H5A
        WriteToolsNet = &H5B
        R_ToolsNetTcpIp = &H5C
        WritePfcs = &H5D
        R_Profinet = &H5E
        WritePfcsName = &H5F
        R_Vin = &H60
        WriteVin = &H61
        R_ProfinetEnable = &H62
        WriteProfinet = &H63
        WriteHst = &H73
        ResetDefaults = &HD1

        ' PELTALIN
        Settings = R_Qual
        GetDateTime = R_Clock
        GetIpSettings = R_Enet
        GetAcopSettings = R_Comp_Server
        ToolsNet = R_Ethernet_Address
        Pfcs = R_ToolsNetTcpIp
        PfcsInterfaces = R_Profinet
        PlcSettings = R_ProfinetEnable
        SetQualifierSettings = WriteQualifier
        SetControllerTime = WriteTime
        SetNetworkGeneral = WriteNetworkGeneral
        SetAcop = WriteAcop
        SetToolsNet = WriteToolsNet
        SetPfcs = WritePfcs
        SetPfcsName = WritePfcsName
        SetProfinet = WriteProfinet

        ' EYFR02N
        LoadAllSettings = R_Qual
        LoadTimeOffset = R_Clock
        LoadNetwork = R_Enet
        LoadAcop = R_Comp_Server
        LoadEthernetIp = R_Comp_Net
        LoadToolsNetCommand = R_Ethernet_Address
        SetQualifier = WriteQualifier
        SetTime = WriteTime
        SetAcopNetwork = WriteAcop
        SetEip = WriteEip
        SetToolsnetNetwork = WriteToolsNet
    End Enum
End Namespace
