' Serializes a controller settings object into a series of RCP write commands and sends them to a
' device as one operation. WriteSettingsOperation keeps the settings given to its constructor.
' When Execute runs, it chains the sends so each one starts only after the previous one completes:
' qualifier settings, controller time, general network, ACOP, ToolsNet, the PFCS group and then
' Profinet. The Shared builder functions each turn one settings section into a fixed-layout byte
' payload by writing every field at a set offset. The qualifier section has one builder per
' revision, with revisions 8 and 9 sharing one, and later revisions keep the earlier offsets and
' place new fields after them.
Imports ZenroRo.Extensions
Imports ZenroRo.Reactive.Communication
Imports WELVANEX.Configurator.PELTALIN.Model
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.RCP
Imports System.Reactive
Imports System.Threading
Namespace PELTALIN.RCP
''' <summary>
''' A write operation whose payloads all come from one ControllerSettings. It holds no other state,
''' so every payload is rebuilt from that object's current contents each time Execute runs.
''' </summary>
Friend NotInheritable Class WriteSettingsOperation

    Inherits RcpWriteOperation

    ''' <summary>
    ''' Read lazily: the lambdas in Execute reach into its sections only when they run, so the bytes
    ''' sent reflect the object's contents at send time, not at construction.
    ''' </summary>
    Private ReadOnly _settings As PELTALIN.Model.ControllerSettings

    ''' <summary>
    ''' The device context goes to the base constructor before settings is checked, so the base
    ''' constructor runs even when settings is Nothing and the call then fails with
    ''' ArgumentNullException.
    ''' </summary>
    Public Sub New(context As RcpDeviceContext, settings As PELTALIN.Model.ControllerSettings)
        MyBase.New(context)
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
        _settings = settings
    End Sub

    ''' <summary>
    ''' Hands methods and cancellationToken to every send in the chain and returns the task for the
    ''' whole chain. Each payload builder runs only when its step is reached.
    ''' </summary>
    Protected Overrides Function Execute(methods As IProtocolOperationMethods, cancellationToken As CancellationToken, progress As Action(Of Unit)) As Task
        ' The qualifier array is positional: its n-th entry builds revision n, so entries 8 and 9
        ' both call BuildQualifierDataRev8And9 and a new revision would go at entry 12. ToolsNet
        ' is the only later command built with an explicit revision, 2, matching its single
        ' builder. The PFCS command and its four name commands, for interfaces 1 to 4, form one
        ' inner chain, so IgnoreUnsupported wraps that group as a whole. The Profinet send has its
        ' own IgnoreUnsupported, while time, network, ACOP and ToolsNet have none.
        Return _
            Context _
                .SendRevisedCommand(
                    methods,
                    cancellationToken,
                    RcpCommand.SetQualifierSettings,
                    {Function() BuildQualifierDataRev1(_settings.Qualifier),
                     Function() BuildQualifierDataRev2(_settings.Qualifier),
                     Function() BuildQualifierDataRev3(_settings.Qualifier),
                     Function() BuildQualifierDataRev4(_settings.Qualifier),
                     Function() BuildQualifierDataRev5(_settings.Qualifier),
                     Function() BuildQualifierDataRev6(_settings.Qualifier),
                     Function() BuildQualifierDataRev7(_settings.Qualifier),
                     Function() BuildQualifierDataRev8And9(_settings.Qualifier),
                     Function() BuildQualifierDataRev8And9(_settings.Qualifier),
                     Function() BuildQualifierDataRev10(_settings.Qualifier),
                     Function() BuildQualifierDataRev11(_settings.Qualifier)}) _
                .Then(
                    Function(r) methods.SendCommand(Context.BuildCommand(RcpCommand.SetControllerTime, BuildTimeData(_settings.Qualifier)), cancellationToken)) _
                .Then(
                    Function(r) methods.SendCommand(Context.BuildCommand(RcpCommand.SetNetworkGeneral, BuildNetworkGeneralData(_settings.Qualifier)), cancellationToken)) _
                .Then(
                    Function(r) methods.SendCommand(Context.BuildCommand(RcpCommand.SetAcop, BuildAcopData(_settings.Acop)), cancellationToken)) _
                .Then(
                    Function(r) methods.SendCommand(Context.BuildCommand(RcpCommand.SetToolsNet, 2, BuildToolsNetDataRev2(_settings.ToolsNet)), cancellationToken)) _
                .Then(
                    Function(r) _
                        methods _
                            .SendCommand(Context.BuildCommand(RcpCommand.SetPfcs, BuildPfcsData(_settings.Pfcs)),
                                         cancellationToken) _
                            .Then(Function() methods.SendCommand(Context.BuildCommand(RcpCommand.SetPfcsName, BuildPfcsNameData(_settings.Pfcs, 1)),
                                                                  cancellationToken)) _
                            .Then(Function() methods.SendCommand(Context.BuildCommand(RcpCommand.SetPfcsName, BuildPfcsNameData(_settings.Pfcs, 2)),
                                                                  cancellationToken)) _
                            .Then(Function() methods.SendCommand(Context.BuildCommand(RcpCommand.SetPfcsName, BuildPfcsNameData(_settings.Pfcs, 3)),
                                                                  cancellationToken)) _
                            .Then(Function() methods.SendCommand(Context.BuildCommand(RcpCommand.SetPfcsName, BuildPfcsNameData(_settings.Pfcs, 4)),
                                                                  cancellationToken)) _
                            .IgnoreUnsupported()) _
                .Then(Function() _
                          methods _
                              .SendCommand(Context.BuildCommand(RcpCommand.SetProfinet,
                                                                BuildProfinetData(_settings.Profinet)),
                                           cancellationToken) _
                              .IgnoreUnsupported())
    End Function

    ''' <summary>
    ''' Fills a 13-byte revision-1 qualifier prefix. CreateBufferWithFinalString receives the prefix
    ''' length 13, Name and 25, and this method assigns only bytes 0 to 12.
    ''' </summary>
    Private Shared Function BuildQualifierDataRev1(settings As QualifierSettings) As Byte()
        Dim data = CreateBufferWithFinalString(13, settings.Name, 25)
        ' Byte 0 is a bit set: BeepOnBatch 1, BeepOnReject 2, BeepOnCycle 4. For example, beeping
        ' on batch and cycle only gives 1 Or 4 = 5.
        Dim operationFlags As Byte = 0
        If settings.BeepOnBatch Then operationFlags = operationFlags Or 1
        If settings.BeepOnReject Then operationFlags = operationFlags Or 2
        If settings.BeepOnCycle Then operationFlags = operationFlags Or 4
        data(0) = operationFlags
        data(1) = settings.Volume
        ' Each timeout is sent as a UInt16 count of milliseconds at offsets 2, 4 and 6, so 1.5
        ' seconds becomes 1500. CUShort rounds fractional milliseconds and, under Visual Basic's
        ' default overflow checking, throws OverflowException above 65535 ms (about 65.5 s) or for
        ' durations that round below zero.
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))
        ' CByte narrows the baud rate to one byte and, with overflow checking, throws rather than
        ' truncating if the underlying value is outside 0 to 255.
        data(8) = CByte(settings.BarCodeBaudRate)
        ' The flag variable is reused for the second bit set at byte 9: RequireVinToStart 1,
        ' ClearVinOnComplete 2.
        operationFlags = 0
        If settings.RequireVinToStart Then operationFlags = operationFlags Or 1
        If settings.ClearVinOnComplete Then operationFlags = operationFlags Or 2
        data(9) = operationFlags
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel
        Return data
    End Function

    ''' <summary>
    ''' Revision 2 keeps the revision-1 offsets and widens the prefix to 15 bytes to hold Noks at
    ''' byte 13 and BatchResetButton at byte 14, both narrowed with CByte.
    ''' </summary>
    Private Shared Function BuildQualifierDataRev2(settings As QualifierSettings) As Byte()
        Dim data = CreateBufferWithFinalString(15, settings.Name, 25)
        Dim operationFlags As Byte = 0
        If settings.BeepOnBatch Then operationFlags = operationFlags Or 1
        If settings.BeepOnReject Then operationFlags = operationFlags Or 2
        If settings.BeepOnCycle Then operationFlags = operationFlags Or 4
        data(0) = operationFlags
        data(1) = settings.Volume
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))
        data(8) = CByte(settings.BarCodeBaudRate)
        operationFlags = 0
        If settings.RequireVinToStart Then operationFlags = operationFlags Or 1
        If settings.ClearVinOnComplete Then operationFlags = operationFlags Or 2
        data(9) = operationFlags
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)
        Return data
    End Function

    ''' <summary>
    ''' Revision 3 adds SerialPrintFormat at byte 15 for a 16-byte prefix, and everything before it
    ''' matches revision 2.
    ''' </summary>
    Private Shared Function BuildQualifierDataRev3(settings As QualifierSettings) As Byte()
        Dim data = CreateBufferWithFinalString(16, settings.Name, 25)
        Dim operationFlags As Byte = 0
        If settings.BeepOnBatch Then operationFlags = operationFlags Or 1
        If settings.BeepOnReject Then operationFlags = operationFlags Or 2
        If settings.BeepOnCycle Then operationFlags = operationFlags Or 4
        data(0) = operationFlags
        data(1) = settings.Volume
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))
        data(8) = CByte(settings.BarCodeBaudRate)
        operationFlags = 0
        If settings.RequireVinToStart Then operationFlags = operationFlags Or 1
        If settings.ClearVinOnComplete Then operationFlags = operationFlags Or 2
        data(9) = operationFlags
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)
        data(15) = CByte(settings.SerialPrintFormat)
        Return data
    End Function

    ''' <summary>
    ''' Revision 4 uses an 18-byte prefix. StartupType and StartupNumber fill bytes 16 and 17, and
    ''' byte 9 gains BypassVerificationInputs with value 4.
    ''' </summary>
    Private Shared Function BuildQualifierDataRev4(settings As QualifierSettings) As Byte()
        Dim data = CreateBufferWithFinalString(18, settings.Name, 25)
        Dim operationFlags As Byte = 0
        If settings.BeepOnBatch Then operationFlags = operationFlags Or 1
        If settings.BeepOnReject Then operationFlags = operationFlags Or 2
        If settings.BeepOnCycle Then operationFlags = operationFlags Or 4
        data(0) = operationFlags
        data(1) = settings.Volume
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))
        data(8) = CByte(settings.BarCodeBaudRate)
        operationFlags = 0
        If settings.RequireVinToStart Then operationFlags = operationFlags Or 1
        If settings.ClearVinOnComplete Then operationFlags = operationFlags Or 2
        ' With this flag, RequireVinToStart plus BypassVerificationInputs gives byte 9 = 1 Or 4 =
        ' 5.
        If settings.BypassVerificationInputs Then operationFlags = operationFlags Or 4
        data(9) = operationFlags
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)
        data(15) = CByte(settings.SerialPrintFormat)
        data(16) = settings.StartupType
        data(17) = settings.StartupNumber
        Return data
    End Function

    ''' <summary>
    ''' Revision 5 writes exactly the same 18-byte prefix and fields as revision 4. It has its own
    ''' entry so the array in Execute stays aligned by position.
    ''' </summary>
    Private Shared Function BuildQualifierDataRev5(settings As QualifierSettings) As Byte()
        Dim data = CreateBufferWithFinalString(18, settings.Name, 25)
        Dim operationFlags As Byte = 0
        If settings.BeepOnBatch Then operationFlags = operationFlags Or 1
        If settings.BeepOnReject Then operationFlags = operationFlags Or 2
        If settings.BeepOnCycle Then operationFlags = operationFlags Or 4
        data(0) = operationFlags
        data(1) = settings.Volume
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))
        data(8) = CByte(settings.BarCodeBaudRate)
        operationFlags = 0
        If settings.RequireVinToStart Then operationFlags = operationFlags Or 1
        If settings.ClearVinOnComplete Then operationFlags = operationFlags Or 2
        If settings.BypassVerificationInputs Then operationFlags = operationFlags Or 4
        data(9) = operationFlags
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)
        data(15) = CByte(settings.SerialPrintFormat)
        data(16) = settings.StartupType
        data(17) = settings.StartupNumber
        Return data
    End Function

    ''' <summary>
    ''' Revision 6 asks for a 19-byte prefix but sets the same fields as revision 5, so byte 18 is
    ''' left as CreateBufferWithFinalString produced it.
    ''' </summary>
    Private Shared Function BuildQualifierDataRev6(settings As QualifierSettings) As Byte()
        Dim data = CreateBufferWithFinalString(19, settings.Name, 25)
        Dim operationFlags As Byte = 0
        If settings.BeepOnBatch Then operationFlags = operationFlags Or 1
        If settings.BeepOnReject Then operationFlags = operationFlags Or 2
        If settings.BeepOnCycle Then operationFlags = operationFlags Or 4
        data(0) = operationFlags
        data(1) = settings.Volume
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))
        data(8) = CByte(settings.BarCodeBaudRate)
        operationFlags = 0
        If settings.RequireVinToStart Then operationFlags = operationFlags Or 1
        If settings.ClearVinOnComplete Then operationFlags = operationFlags Or 2
        If settings.BypassVerificationInputs Then operationFlags = operationFlags Or 4
        data(9) = operationFlags
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)
        data(15) = CByte(settings.SerialPrintFormat)
        data(16) = settings.StartupType
        data(17) = settings.StartupNumber
        Return data
    End Function

    ''' <summary>
    ''' Revision 7 widens the prefix to 20 bytes with the same assignments as revision 6, leaving
    ''' bytes 18 and 19 as created.
    ''' </summary>
    Private Shared Function BuildQualifierDataRev7(settings As QualifierSettings) As Byte()
        Dim data = CreateBufferWithFinalString(20, settings.Name, 25)
        Dim operationFlags As Byte = 0
        If settings.BeepOnBatch Then operationFlags = operationFlags Or 1
        If settings.BeepOnReject Then operationFlags = operationFlags Or 2
        If settings.BeepOnCycle Then operationFlags = operationFlags Or 4
        data(0) = operationFlags
        data(1) = settings.Volume
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))
        data(8) = CByte(settings.BarCodeBaudRate)
        operationFlags = 0
        If settings.RequireVinToStart Then operationFlags = operationFlags Or 1
        If settings.ClearVinOnComplete Then operationFlags = operationFlags Or 2
        If settings.BypassVerificationInputs Then operationFlags = operationFlags Or 4
        data(9) = operationFlags
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)
        data(15) = CByte(settings.SerialPrintFormat)
        data(16) = settings.StartupType
        data(17) = settings.StartupNumber
        Return data
    End Function

    ''' <summary>
    ''' Used for both revisions 8 and 9, since both array positions in Execute point here. The
    ''' 20-byte prefix matches revision 7, except that byte 9 can also carry
    ''' LockOperationInProgress.
    ''' </summary>
    Private Shared Function BuildQualifierDataRev8And9(settings As QualifierSettings) As Byte()
        Dim data = CreateBufferWithFinalString(20, settings.Name, 25)
        Dim operationFlags As Byte = 0
        If settings.BeepOnBatch Then operationFlags = operationFlags Or 1
        If settings.BeepOnReject Then operationFlags = operationFlags Or 2
        If settings.BeepOnCycle Then operationFlags = operationFlags Or 4
        data(0) = operationFlags
        data(1) = settings.Volume
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))
        data(8) = CByte(settings.BarCodeBaudRate)
        operationFlags = 0
        If settings.RequireVinToStart Then operationFlags = operationFlags Or 1
        If settings.ClearVinOnComplete Then operationFlags = operationFlags Or 2
        If settings.BypassVerificationInputs Then operationFlags = operationFlags Or 4
        ' LockOperationInProgress uses value 32, and no builder here sets 8 or 16. With all four
        ' flags on, byte 9 is 1 Or 2 Or 4 Or 32 = 39.
        If settings.LockOperationInProgress Then _
            operationFlags = operationFlags Or 32
        data(9) = operationFlags
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)
        data(15) = CByte(settings.SerialPrintFormat)
        data(16) = settings.StartupType
        data(17) = settings.StartupNumber
        Return data
    End Function

    ''' <summary>
    ''' Revision 10 grows the prefix to 28 bytes and writes SerialPrintFields across bytes 20 to 27.
    ''' As in revisions 7 to 9, bytes 18 and 19 are not assigned here.
    ''' </summary>
    Private Shared Function BuildQualifierDataRev10(settings As QualifierSettings) As Byte()
        Dim data = CreateBufferWithFinalString(28, settings.Name, 25)
        Dim operationFlags As Byte = 0
        If settings.BeepOnBatch Then operationFlags = operationFlags Or 1
        If settings.BeepOnReject Then operationFlags = operationFlags Or 2
        If settings.BeepOnCycle Then operationFlags = operationFlags Or 4
        data(0) = operationFlags
        data(1) = settings.Volume
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))
        data(8) = CByte(settings.BarCodeBaudRate)
        operationFlags = 0
        If settings.RequireVinToStart Then operationFlags = operationFlags Or 1
        If settings.ClearVinOnComplete Then operationFlags = operationFlags Or 2
        If settings.BypassVerificationInputs Then operationFlags = operationFlags Or 4
        If settings.LockOperationInProgress Then _
            operationFlags = operationFlags Or 32
        data(9) = operationFlags
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)
        data(15) = CByte(settings.SerialPrintFormat)
        data(16) = settings.StartupType
        data(17) = settings.StartupNumber
        ' CULng converts SerialPrintFields to an unsigned 64-bit number, which WriteUInt64 stores
        ' in the eight bytes starting at offset 20.
        BitConverter2.WriteUInt64(data, 20, CULng(settings.SerialPrintFields))
        Return data
    End Function

    ''' <summary>
    ''' Revision 11 is revision 10 plus SmartBatteryTimeout at bytes 28 and 29, giving a 30-byte
    ''' prefix.
    ''' </summary>
    Private Shared Function BuildQualifierDataRev11(settings As QualifierSettings) As Byte()
        Dim data = CreateBufferWithFinalString(30, settings.Name, 25)
        Dim operationFlags As Byte = 0
        If settings.BeepOnBatch Then operationFlags = operationFlags Or 1
        If settings.BeepOnReject Then operationFlags = operationFlags Or 2
        If settings.BeepOnCycle Then operationFlags = operationFlags Or 4
        data(0) = operationFlags
        data(1) = settings.Volume
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))
        data(8) = CByte(settings.BarCodeBaudRate)
        operationFlags = 0
        If settings.RequireVinToStart Then operationFlags = operationFlags Or 1
        If settings.ClearVinOnComplete Then operationFlags = operationFlags Or 2
        If settings.BypassVerificationInputs Then operationFlags = operationFlags Or 4
        If settings.LockOperationInProgress Then _
            operationFlags = operationFlags Or 32
        data(9) = operationFlags
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)
        data(15) = CByte(settings.SerialPrintFormat)
        data(16) = settings.StartupType
        data(17) = settings.StartupNumber
        BitConverter2.WriteUInt64(data, 20, CULng(settings.SerialPrintFields))
        ' Unlike the other qualifier timeouts, this one is in whole minutes. CUShort rounds half
        ' to even, so 90 seconds (1.5 min) becomes 2 and 150 seconds (2.5 min) also becomes 2.
        BitConverter2.WriteUInt16(data, 28, CUShort(settings.SmartBatteryTimeout.TotalMinutes))
        Return data
    End Function

    ''' <summary>
    ''' Builds the 7-byte SetControllerTime payload. New Byte(6) declares an upper bound, not a
    ''' length, so the array holds seven bytes.
    ''' </summary>
    Private Shared Function BuildTimeData(settings As QualifierSettings) As Byte()
        Dim data = New Byte(6) {}
        ' The clock is read when this builder runs, which is after the qualifier command has
        ' finished, and TimeOffset is added to that moment. For example, an offset of minus one
        ' hour sends the local time one hour earlier.
        BitConverter2.WriteDate(data, 0, DateTime.Now + settings.TimeOffset)
        Return data
    End Function

    ''' <summary>
    ''' Builds a 13-byte payload from the qualifier section: IP address at 0, subnet mask at 4 and
    ''' gateway at 8, four bytes apart, then the DHCP flag in the last byte, 12.
    ''' </summary>
    Private Shared Function BuildNetworkGeneralData(settings As QualifierSettings) As Byte()
        Dim data = New Byte(12) {}
        BitConverter2.WriteIp(data, 0, settings.IpAddress)
        BitConverter2.WriteIp(data, 4, settings.SubnetMask)
        BitConverter2.WriteIp(data, 8, settings.Gateway)
        BitConverter2.WriteBool(data, 12, settings.UseDhcp)
        Return data
    End Function

    ''' <summary>
    ''' Builds the 13-byte ACOP payload. KeepAlive and AckTimeout go at 0 and 2 as whole seconds in
    ''' UInt16s, with the same rounding as elsewhere and a limit of 65535 s. Port and CellId follow
    ''' at 4 and 6, ChannelId and Retries are single bytes at 8 and 9, two boolean flags sit at 10
    ''' and 11, and ProtocolType is narrowed to one byte at 12.
    ''' </summary>
    Private Shared Function BuildAcopData(settings As AcopSettings) As Byte()
        Dim data = New Byte(12) {}
        BitConverter2.WriteUInt16(data, 0, CUShort(settings.KeepAlive.TotalSeconds))
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.AckTimeout.TotalSeconds))
        BitConverter2.WriteUInt16(data, 4, settings.Port)
        BitConverter2.WriteUInt16(data, 6, settings.CellId)
        data(8) = settings.ChannelId
        data(9) = settings.Retries
        BitConverter2.WriteBool(data, 10, settings.OPCommandsEnabled)
        BitConverter2.WriteBool(data, 11, settings.TransmitRejects)
        data(12) = CByte(settings.ProtocolType)
        Return data
    End Function

    Private Shared Function BuildEipData(settings As EipSettings) As Byte()
        Return BitConverter.GetBytes(settings.Port)
    End Function

    ''' <summary>
    ''' Builds the 50-byte revision-2 ToolsNet layout that Execute sends with revision 2.
    ''' SystemNumbers and StationNumbers each contribute four UInt32s, at 16 to 31 and 32 to 47, so
    ''' both lists and Enabled need at least four entries or indexing throws.
    ''' </summary>
    Private Shared Function BuildToolsNetDataRev2(settings As PELTALIN.Model.ToolsNetSettings) As Byte()
        Dim data = New Byte(49) {}
        BitConverter2.WriteIp(data, 0, settings.PimAddress)
        BitConverter2.WriteUInt16(data, 4, settings.PimPort)
        ' The retry interval, result timeout and keep-alive are sent as whole seconds, so 2.5
        ' seconds rounds to 2.
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.PimRetryInterval.TotalSeconds))
        BitConverter2.WriteUInt16(data, 8, CUShort(settings.ResultTimeout.TotalSeconds))
        BitConverter2.WriteUInt16(data, 10, CUShort(settings.KeepAlive.TotalSeconds))
        BitConverter2.WriteUInt32(data, 12, settings.SystemType)
        For i = 0 To 3
            BitConverter2.WriteUInt32(data, 16 + 4 * i, settings.SystemNumbers(i))
        Next
        For i = 0 To 3
            BitConverter2.WriteUInt32(data, 32 + 4 * i, settings.StationNumbers(i))
        Next
        data(48) = settings.Retries
        ' Byte 49 packs Enabled(0) to Enabled(3) as values 1, 2, 4 and 8. Enabling entries 0 and 2
        ' sends 5.
        Dim operationFlags As Byte = 0
        If settings.Enabled(0) Then operationFlags = operationFlags Or 1
        If settings.Enabled(1) Then operationFlags = operationFlags Or 2
        If settings.Enabled(2) Then operationFlags = operationFlags Or 4
        If settings.Enabled(3) Then operationFlags = operationFlags Or 8
        data(49) = operationFlags
        Return data
    End Function

    ''' <summary>
    ''' Builds the 63-byte PFCS payload. It holds the server IP at 0, four solicited and four
    ''' unsolicited UInt16 ports at 4 to 11 and 12 to 19, and four-character solicited and
    ''' unsolicited machine names at 20 to 35 and 36 to 51. Timeouts in seconds follow at 52 and 54,
    ''' then Retries at 56 and six interface-flag bytes at 57 to 62.
    ''' </summary>
    Private Shared Function BuildPfcsData(settings As PELTALIN.Model.PfcsSettings) As Byte()
        Dim data = New Byte(62) {}
        BitConverter2.WriteIp(data, 0, settings.ServerAddress)
        For i = 0 To 3
            BitConverter2.WriteUInt16(data, 4 + 2 * i, settings.SolicitedPorts(i))
        Next
        For i = 0 To 3
            BitConverter2.WriteUInt16(data, 12 + 2 * i, settings.UnsolicitedPorts(i))
        Next
        For i = 0 To 3
            ' PadRight fills short names with spaces, so "AB" becomes "AB  ". It never shortens a
            ' longer name, and a Nothing entry throws before WriteString is reached.
            BitConverter2.WriteString(data, 20 + 4 * i, settings.SolicitedMachineNames(i).PadRight(4, " "c), 4)
        Next
        For i = 0 To 3
            BitConverter2.WriteString(data, 36 + 4 * i, settings.UnsolicitedMachineNames(i).PadRight(4, " "c), 4)
        Next
        BitConverter2.WriteUInt16(data, 52, CUShort(settings.AckTimeout.TotalSeconds))
        BitConverter2.WriteUInt16(data, 54, CUShort(settings.KeepAlive.TotalSeconds))
        data(56) = settings.Retries
        ' Each WriteInterfaceFlags call fills one byte from one settings member, so the six
        ' members map to bytes 57 through 62 in the order written.
        BitConverter2.WriteInterfaceFlags(data, 57, settings.SolicitedEnabled)
        BitConverter2.WriteInterfaceFlags(data, 58, settings.UnsolicitedEnabled)
        BitConverter2.WriteInterfaceFlags(data, 59, settings.SolicitedAuto)
        BitConverter2.WriteInterfaceFlags(data, 60, settings.UnsolicitedAuto)
        BitConverter2.WriteInterfaceFlags(data, 61, settings.StoreResultsAcrossDowntime)
        BitConverter2.WriteInterfaceFlags(data, 62, settings.SingleSolicitedName)
        Return data
    End Function

    ''' <summary>
    ''' Builds one SetPfcsName payload for interface operatorNumber, which Execute calls with 1 to 4
    ''' in order. The 163 bytes are a 3-byte header (operatorNumber, the constant 1, and 40)
    ''' followed by 40 four-byte names: 3 + 40 × 4 = 163.
    ''' </summary>
    Private Shared Function BuildPfcsNameData(settings As PELTALIN.Model.PfcsSettings, operatorNumber As Integer) As Byte()
        Dim data = New Byte(162) {}
        data(0) = CByte(operatorNumber)
        data(1) = 1
        data(2) = 40
        Dim names As IList(Of String)
        ' An operatorNumber outside 1 to 4 throws ArgumentException. Because this builder is
        ' called inside a lambda in Execute, the throw happens when that step runs, not when the
        ' operation is constructed.
        Select Case operatorNumber
            Case 1
                names = settings.Interface1Names
            Case 2
                names = settings.Interface2Names
            Case 3
                names = settings.Interface3Names
            Case 4
                names = settings.Interface4Names
            Case Else
                Throw New ArgumentException("Operator number must be from 1 to 4.", NameOf(operatorNumber))
        End Select
        ' Name i starts at 3 + 4i, so the last name (i = 39) fills bytes 159 to 162. The chosen
        ' list needs at least 40 entries, and each name is padded as in BuildPfcsData.
        For i = 0 To 39
            BitConverter2.WriteString(data, 3 + i * 4, names(i).PadRight(4, " "c), 4)
        Next
        Return data
    End Function

    ''' <summary>
    ''' Builds a one-byte Profinet payload that carries only the Enabled flag.
    ''' </summary>
    Private Shared Function BuildProfinetData(settings As ProfinetSettings) As Byte()
        Dim data = New Byte(0) {}
        BitConverter2.WriteBool(data, 0, settings.Enabled)
        Return data
    End Function

End Class
End Namespace
