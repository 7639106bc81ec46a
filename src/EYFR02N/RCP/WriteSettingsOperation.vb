' Writes a full set of controller settings to a device as a series of RCP packets: the qualifier
' packet first, then time, general network, ACOP, EIP and ToolsNet, in that order. Execute chains
' the sends, and each packet's bytes come from a shared builder that reads one part of the
' ControllerSettings held by the operation. The qualifier packet has several layouts; all thirteen
' builder delegates go to SendRevisedCommand, and each later layout keeps every earlier byte
' position and only appends fields or flag bits. The builders depend only on their settings
' argument, except the time builder, which also reads the current clock.
Imports System.Threading
Imports System.Reactive
Imports ZenroRo.Extensions
Imports ZenroRo.Reactive.Communication
Imports WELVANEX.Configurator.EYFR02N.Model
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.RCP

Namespace EYFR02N.RCP

#Region "Write Settings Operation"
#Region "Packet operation"
''' <summary>
''' Wraps one ControllerSettings whose parts feed every packet that Execute sends through the base
''' operation's Context.
''' </summary>
Friend NotInheritable Class WriteSettingsOperation
    Inherits RcpWriteOperation

    ' Store the settings
    Private ReadOnly _settings As EYFR02N.Model.ControllerSettings

    ''' <summary>
    ''' Create operation
    ''' </summary>
    ''' <param name="context">RCP context needed to send commands</param>
    ''' <param name="settings">settings to write</param>
    Public Sub New(context As RcpDeviceContext, settings As EYFR02N.Model.ControllerSettings)
        ' Visual Basic requires the base constructor call to be the first statement, so the
        ' context reaches the base class before settings is checked.
        MyBase.New(context)

        ' After this check _settings is never Nothing, and ControllerSettings itself rejects null
        ' parts, so the builders read Qualifier, Acop, Eip and ToolsNet without further checks.
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))

        _settings = settings
    End Sub

    ''' <summary>
    ''' Write the settings
    ''' </summary>
    ''' <param name="methods">Function needed to send protocol packets</param>
    ''' <param name="cancellationToken">Token to monitory for operation cancelation</param>
    ''' <param name="progress">Action used to report progress with <see cref="Unit"/> instance of data</param>
    Protected Overrides Function Execute(methods As IProtocolOperationMethods, cancellationToken As CancellationToken,
                                          progress As Action(Of Unit)) As Task


        ' The qualifier layouts are passed as delegates, so no layout's bytes exist until
        ' SendRevisedCommand invokes one. Entries follow the builders' revision order, and the
        ' Rev8And9 builder fills two consecutive slots so Rev10 to Rev13 sit in the tenth to
        ' thirteenth positions. Each Then lambda builds its packet only when invoked, so the time
        ' packet reads the clock at that step rather than when Execute starts. The same
        ' cancellation token is passed to every send.
        Return Context _
            .SendRevisedCommand(methods, cancellationToken, RcpCommand.SetQualifier,
                                New Func(Of Byte())() {
                                Function() BuildQualifierDataRev1(_settings.Qualifier),
                                Function() BuildQualifierDataRev2(_settings.Qualifier),
                                Function() BuildQualifierDataRev3(_settings.Qualifier),
                                Function() BuildQualifierDataRev4(_settings.Qualifier),
                                Function() BuildQualifierDataRev5(_settings.Qualifier),
                                Function() BuildQualifierDataRev6(_settings.Qualifier),
                                Function() BuildQualifierDataRev7(_settings.Qualifier),
                                Function() BuildQualifierDataRev8And9(_settings.Qualifier),
                                Function() BuildQualifierDataRev8And9(_settings.Qualifier),
                                Function() BuildQualifierDataRev10(_settings.Qualifier),
                                Function() BuildQualifierDataRev11(_settings.Qualifier),
                                Function() BuildQualifierDataRev12(_settings.Qualifier),
                                Function() BuildQualifierDataRev13(_settings.Qualifier)}) _
            .Then(Function() methods.SendCommand(Context.BuildCommand(RcpCommand.SetTime, BuildTimeData(_settings.Qualifier)), cancellationToken)) _
            .Then(Function() methods.SendCommand(Context.BuildCommand(RcpCommand.SetNetworkGeneral,
                                                                       BuildNetworkGeneralData(_settings.Qualifier)),
                                                  cancellationToken)) _
            .Then(Function() methods.SendCommand(Context.BuildCommand(RcpCommand.SetAcopNetwork, BuildAcopData(_settings.Acop)),
                                                  cancellationToken)) _
            .Then(Function() methods.SendCommand(Context.BuildCommand(RcpCommand.SetEip, BuildEipData(_settings.Eip)), cancellationToken)) _
            .Then(Function() methods.SendCommand(Context.BuildCommand(RcpCommand.SetToolsnetNetwork, BuildToolsNetData(_settings.ToolsNet)),
                                                  cancellationToken))
    End Function

    ' Create data packet
    Private Shared Function BuildQualifierDataRev1(settings As QualifierSettings) As Byte()
        ' Fill the packet from the settings
        Dim data = CreateBufferWithFinalString(13, settings.Name, 25)

        ' Rev1 fields occupy indexes 0 to 12, matching the 13 passed to
        ' CreateBufferWithFinalString along with the name and 25. Byte 0 packs the beep options as
        ' bits 0, 1 and 2; with beep on batch and on cycle set and reject clear it is 1 + 4 = 5.
        ' Addition works as OR here because each term is a distinct bit.
        data(0) = CType(If(settings.BeepOnBatch, 1 << 0, 0) +
                        If(settings.BeepOnReject, 1 << 1, 0) +
                        If(settings.BeepOnCycle, 1 << 2, 0), Byte)
        data(1) = settings.Volume
        ' The three timeouts go out as UInt16 millisecond counts at offsets 2, 4 and 6; CUShort
        ' rounds to a whole millisecond, so 1.5 seconds becomes 1500, and a timeout above 65535 ms
        ' does not fit the field.
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))
        ' The baud rate value is narrowed with CByte, so it must lie in 0 to 255 to convert.
        data(8) = CByte(settings.BarCodeBaudRate)
        ' Byte 9 holds the VIN flags: bit 0 requires a VIN to start and bit 1 clears it on
        ' complete, so both set gives 3.
        data(9) = CType(If(settings.RequireVinToStart, 1 << 0, CByte(0)) +
            If(settings.ClearVinOnComplete, 1 << 1, CByte(0)), Byte)
        ' Bytes 10 to 12 carry radio transmit count, radio buffer size and XBee channel, positions
        ' every later layout keeps unchanged.
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel

        Return data
    End Function

    ' Create data packet
    Private Shared Function BuildQualifierDataRev2(settings As QualifierSettings) As Byte()
        '  Rev2
        ' Fill the packet from the settings
        Dim data = CreateBufferWithFinalString(15, settings.Name, 25)

        ' Identical to Rev1 through index 12; the fixed part grows to 15 bytes to add Noks at 13
        ' and the batch reset button at 14.
        data(0) = CType(If(settings.BeepOnBatch, 1 << 0, 0) +
                        If(settings.BeepOnReject, 1 << 1, 0) +
                        If(settings.BeepOnCycle, 1 << 2, 0), Byte)
        data(1) = settings.Volume
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))
        data(8) = CByte(settings.BarCodeBaudRate)
        data(9) = CType(If(settings.RequireVinToStart, 1 << 0, CByte(0)) +
            If(settings.ClearVinOnComplete, 1 << 1, CByte(0)), Byte)
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel
        ' Both values are narrowed with CByte, so each must lie in 0 to 255 to convert.
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)

        Return data
    End Function

    ' Create data packet
    Private Shared Function BuildQualifierDataRev3(settings As QualifierSettings) As Byte()
        'Rev3
        ' Fill the packet from the settings
        Dim data = CreateBufferWithFinalString(16, settings.Name, 25)

        ' Rev3 grows the fixed part to 16 bytes, adding the serial print format at index 15;
        ' indexes 0 to 14 match Rev2.
        data(0) = CType(If(settings.BeepOnBatch, 1 << 0, 0) +
                        If(settings.BeepOnReject, 1 << 1, 0) +
                        If(settings.BeepOnCycle, 1 << 2, 0), Byte)
        data(1) = settings.Volume
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))
        data(8) = CByte(settings.BarCodeBaudRate)
        data(9) = CType(If(settings.RequireVinToStart, 1 << 0, CByte(0)) +
            If(settings.ClearVinOnComplete, 1 << 1, CByte(0)), Byte)
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)
        data(15) = CByte(settings.SerialPrintFormat)

        Return data
    End Function

    ' Create data packet
    Private Shared Function BuildQualifierDataRev4(settings As QualifierSettings) As Byte()
        ' Fill the packet from the settings
        Dim data = CreateBufferWithFinalString(18, settings.Name, 25)

        ' Rev4 grows the fixed part to 18 bytes, adding startup type and startup number at 16 and
        ' 17 and a third flag in byte 9.
        data(0) = CType(If(settings.BeepOnBatch, 1 << 0, 0) +
                        If(settings.BeepOnReject, 1 << 1, 0) +
                        If(settings.BeepOnCycle, 1 << 2, 0), Byte)
        data(1) = settings.Volume
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))
        data(8) = CByte(settings.BarCodeBaudRate)
        ' Bit 2 of byte 9 now carries BypassVerificationInputs, so with all three flags set the
        ' byte is 1 + 2 + 4 = 7.
        data(9) = CType(If(settings.RequireVinToStart, 1 << 0, CByte(0)) +
            If(settings.ClearVinOnComplete, 1 << 1, CByte(0)) +
            If(settings.BypassVerificationInputs, 1 << 2, CByte(0)), Byte)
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

    ' Create data packet
    Private Shared Function BuildQualifierDataRev5(settings As QualifierSettings) As Byte()
        ' Rev5
        ' Fill the packet from the settings
        Dim data = CreateBufferWithFinalString(18, settings.Name, 25)

        ' Rev5 writes exactly the Rev4 fields with the same 18-byte fixed size.
        data(0) = CType(If(settings.BeepOnBatch, 1 << 0, 0) +
                        If(settings.BeepOnReject, 1 << 1, 0) +
                        If(settings.BeepOnCycle, 1 << 2, 0), Byte)
        data(1) = settings.Volume
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))
        data(8) = CByte(settings.BarCodeBaudRate)
        ' last bit previously was cell
        data(9) = CType(If(settings.RequireVinToStart, 1 << 0, CByte(0)) +
            If(settings.ClearVinOnComplete, 1 << 1, CByte(0)) +
            If(settings.BypassVerificationInputs, 1 << 2, CByte(0)), Byte)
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

    ' Create data packet
    Private Shared Function BuildQualifierDataRev6(settings As QualifierSettings) As Byte()
        ' Fill the packet from the settings
        Dim data = CreateBufferWithFinalString(19, settings.Name, 25)

        ' Rev6 passes 19 as the fixed size but writes the same fields as Rev5, so nothing in this
        ' method sets index 18.
        data(0) = CType(If(settings.BeepOnBatch, 1 << 0, 0) +
                        If(settings.BeepOnReject, 1 << 1, 0) +
                        If(settings.BeepOnCycle, 1 << 2, 0), Byte)
        data(1) = settings.Volume
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))
        data(8) = CByte(settings.BarCodeBaudRate)
        ' last bit previously was cell
        data(9) = CType(If(settings.RequireVinToStart, 1 << 0, CByte(0)) +
            If(settings.ClearVinOnComplete, 1 << 1, CByte(0)) +
            If(settings.BypassVerificationInputs, 1 << 2, CByte(0)), Byte)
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

    ' Create data packet
    Private Shared Function BuildQualifierDataRev7(settings As QualifierSettings) As Byte()
        ' Fill the packet from the settings
        Dim data = CreateBufferWithFinalString(20, settings.Name, 25)

        ' Rev7 passes 20 as the fixed size with the Rev5 fields, so indexes 18 and 19 are not
        ' written by this method.
        data(0) = CType(If(settings.BeepOnBatch, 1 << 0, 0) +
                        If(settings.BeepOnReject, 1 << 1, 0) +
                        If(settings.BeepOnCycle, 1 << 2, 0), Byte)
        data(1) = settings.Volume
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))
        data(8) = CByte(settings.BarCodeBaudRate)
        ' last bit previously was cell
        data(9) = CType(If(settings.RequireVinToStart, 1 << 0, CByte(0)) +
            If(settings.ClearVinOnComplete, 1 << 1, CByte(0)) +
            If(settings.BypassVerificationInputs, 1 << 2, CByte(0)), Byte)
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


    ' Create data packet
    Private Shared Function BuildQualifierDataRev8And9(settings As QualifierSettings) As Byte()
        ' Fill the packet from the settings
        Dim data = CreateBufferWithFinalString(20, settings.Name, 25)

        ' Fills both the revision 8 and revision 9 slots in Execute, with the same 20-byte fixed
        ' part as Rev7. Byte 9 gains LockOperationInProgress as bit 5, leaving bits 3 and 4 at
        ' zero, so all four flags set give 1 + 2 + 4 + 32 = 39.
        data(0) = CType(If(settings.BeepOnBatch, 1 << 0, 0) +
                        If(settings.BeepOnReject, 1 << 1, 0) +
                        If(settings.BeepOnCycle, 1 << 2, 0), Byte)
        data(1) = settings.Volume
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))
        data(8) = CByte(settings.BarCodeBaudRate)
        ' last bit previously was cell
        data(9) = CType(If(settings.RequireVinToStart, 1 << 0, CByte(0)) +
            If(settings.ClearVinOnComplete, 1 << 1, CByte(0)) +
            If(settings.BypassVerificationInputs, 1 << 2, CByte(0)) +
            If(settings.LockOperationInProgress, 1 << 5, CByte(0)), Byte)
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

    ' Create data packet
    Private Shared Function BuildQualifierDataRev10(settings As QualifierSettings) As Byte()
        ' Fill the packet from the settings
        Dim data = CreateBufferWithFinalString(28, settings.Name, 25)

        ' Rev10 grows the fixed part to 28 bytes: the Rev8 fields at 0 to 17, indexes 18 and 19
        ' unwritten, then SerialPrintFields converted with CULng and written as a UInt64 at
        ' offsets 20 to 27, which ends exactly at the fixed size.
        data(0) = CType(If(settings.BeepOnBatch, 1 << 0, 0) +
                        If(settings.BeepOnReject, 1 << 1, 0) +
                        If(settings.BeepOnCycle, 1 << 2, 0), Byte)
        data(1) = settings.Volume
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))
        data(8) = CByte(settings.BarCodeBaudRate)
        ' last bit previously was cell
        data(9) = CType(If(settings.RequireVinToStart, 1 << 0, CByte(0)) +
            If(settings.ClearVinOnComplete, 1 << 1, CByte(0)) +
            If(settings.BypassVerificationInputs, 1 << 2, CByte(0)) +
            If(settings.LockOperationInProgress, 1 << 5, CByte(0)), Byte)
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)
        data(15) = CByte(settings.SerialPrintFormat)
        data(16) = settings.StartupType
        data(17) = settings.StartupNumber

        ' set some bytes inside of 20-end bytes to print JID # , WIN # and clock number, v2.7.0 (plus 8 bytes)
        BitConverter2.WriteUInt64(data, 20, CULng(settings.SerialPrintFields))
        Return data
    End Function

    ' Create data packet
    Private Shared Function BuildQualifierDataRev11(settings As QualifierSettings) As Byte()
        ' Fill the packet from the settings
        ' Revision 11 version also adds the following items:
        '  Smart Battery Timeout (2-bytes; not controllable in UI)
        Dim data = CreateBufferWithFinalString(30, settings.Name, 25)

        ' Rev11 grows the fixed part to 30 bytes and adds a UInt16 at offset 28 holding the smart
        ' battery timeout in whole minutes; 10 minutes writes 10, and 90 seconds is 1.5 minutes,
        ' which CUShort rounds to 2.
        data(0) = CType(If(settings.BeepOnBatch, 1 << 0, 0) +
                        If(settings.BeepOnReject, 1 << 1, 0) +
                        If(settings.BeepOnCycle, 1 << 2, 0), Byte)
        data(1) = settings.Volume
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))
        data(8) = CByte(settings.BarCodeBaudRate)
        ' last bit previously was cell
            data(9) = CType(If(settings.RequireVinToStart, 1 << 0, CByte(0)) +
            If(settings.ClearVinOnComplete, 1 << 1, CByte(0)) +
            If(settings.BypassVerificationInputs, 1 << 2, CByte(0)) +
                If(settings.LockOperationInProgress, 1 << 5, CByte(0)), Byte)
        ' Everything from here to offset 27 is laid out exactly as in Rev10.
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)
        data(15) = CByte(settings.SerialPrintFormat)
        data(16) = settings.StartupType
        data(17) = settings.StartupNumber

        ' set some bytes inside of 20-end bytes to print JID # , WIN # and clock number, v2.7.0 (plus 8 bytes)
        BitConverter2.WriteUInt64(data, 20, CULng(settings.SerialPrintFields))

        ' Smart Battery Timeout(2-bytes; Limit = 120 minutes, change default to 10 minutes)
        BitConverter2.WriteUInt16(data, 28, CUShort(settings.SmartBatteryTimeout.TotalMinutes))

        Return data
    End Function


    ' Create data packet
    Private Shared Function BuildQualifierDataRev12(settings As QualifierSettings) As Byte()
        ' Fill the packet from the settings
        ' Revision 12 version also adds the following items:
        '  Serial port usage (1-byte)
        Dim data = CreateBufferWithFinalString(31, settings.Name, 25)

        ' Rev12 grows the fixed part to 31 bytes and adds SerialPortUsage, narrowed with CByte, at
        ' index 30; all earlier offsets match Rev11.
        data(0) = CType(If(settings.BeepOnBatch, 1 << 0, 0) +
                        If(settings.BeepOnReject, 1 << 1, 0) +
                        If(settings.BeepOnCycle, 1 << 2, 0), Byte)
        data(1) = settings.Volume
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))
        data(8) = CByte(settings.BarCodeBaudRate)
        ' last bit previously was cell
        data(9) = CType(If(settings.RequireVinToStart, 1 << 0, CByte(0)) +
            If(settings.ClearVinOnComplete, 1 << 1, CByte(0)) +
            If(settings.BypassVerificationInputs, 1 << 2, CByte(0)) +
            If(settings.LockOperationInProgress, 1 << 5, CByte(0)), Byte)
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)
        data(15) = CByte(settings.SerialPrintFormat)
        data(16) = settings.StartupType
        data(17) = settings.StartupNumber

        ' set some bytes inside of 20-end bytes to print JID # , WIN # and clock number, v2.7.0 (plus 8 bytes)
        BitConverter2.WriteUInt64(data, 20, CULng(settings.SerialPrintFields))

        ' Smart Battery Timeout(2-bytes; Limit = 120 minutes, change default to 10 minutes)
        BitConverter2.WriteUInt16(data, 28, CUShort(settings.SmartBatteryTimeout.TotalMinutes))

        ' Which serial port behavior (0 [TCP port 10000], 1 [USB to serial])
        data(30) = CByte(settings.SerialPortUsage)

        Return data
    End Function

    ''' <summary>
    ''' Rev13 grows the fixed part to 32 bytes; byte 31 holds AllowDefaultOffsets as bit 0, so it is
    ''' 1 when allowed and 0 otherwise, while indexes 0 to 30 match Rev12.
    ''' </summary>
    Private Shared Function BuildQualifierDataRev13(settings As QualifierSettings) As Byte()
        ' Fill the packet from the settings
        ' Revision 13 version also adds the following items:
        '  Enable/Disable Default Tightening Offsets (1-byte)
        Dim data = CreateBufferWithFinalString(32, settings.Name, 25)

        data(0) = CType(If(settings.BeepOnBatch, 1 << 0, 0) +
                        If(settings.BeepOnReject, 1 << 1, 0) +
                        If(settings.BeepOnCycle, 1 << 2, 0), Byte)
        data(1) = settings.Volume
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))
        data(8) = CByte(settings.BarCodeBaudRate)
        ' last bit previously was cell
        data(9) = CType(If(settings.RequireVinToStart, 1 << 0, CByte(0)) +
            If(settings.ClearVinOnComplete, 1 << 1, CByte(0)) +
            If(settings.BypassVerificationInputs, 1 << 2, CByte(0)) +
            If(settings.LockOperationInProgress, 1 << 5, CByte(0)), Byte)
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)
        data(15) = CByte(settings.SerialPrintFormat)
        data(16) = settings.StartupType
        data(17) = settings.StartupNumber

        ' set some bytes inside of 20-end bytes to print JID # , WIN # and clock number, v2.7.0 (plus 8 bytes)
        BitConverter2.WriteUInt64(data, 20, CULng(settings.SerialPrintFields))

        ' Smart Battery Timeout(2-bytes; Limit = 120 minutes, change default to 10 minutes)
        BitConverter2.WriteUInt16(data, 28, CUShort(settings.SmartBatteryTimeout.TotalMinutes))

        ' Which serial port behavior (0 [TCP port 10000], 1 [USB to serial])
        data(30) = CByte(settings.SerialPortUsage)

        ' Default Tightening Offsets (true, enabled, usual; false, disabled)

        data(31) = CType(If(settings.AllowDefaultOffsets, 1 << 0, CByte(0)), Byte)

        Return data
    End Function


    ' Create time packet
    Private Shared Function BuildTimeData(settings As QualifierSettings) As Byte()
        ' Fill the packet from the settings
        Dim data = New Byte(6) {}
        ' The buffer has 7 bytes, since New Byte(6) gives indexes 0 to 6. The value written is the
        ' local Date.Now shifted by TimeOffset, so an offset of one hour sends the local time plus
        ' one hour; because Execute calls this inside a Then lambda, the clock is read when that
        ' step runs.
        BitConverter2.WriteDate(data, 0, Date.Now + settings.TimeOffset)
        Return data
    End Function

    ''' <summary>
    ''' A 13-byte packet: address, subnet mask and gateway at offsets 0, 4 and 8, four bytes apart,
    ''' then the DHCP flag at 12.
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
    ''' A 13-byte packet. KeepAlive and AckTimeout go out as UInt16 whole seconds at 0 and 2;
    ''' CUShort rounds halves to even, so 2.5 seconds sends 2 and 3.5 seconds sends 4. Port and cell
    ''' ID follow at 4 and 6, channel ID and retries at 8 and 9, the two flags at 10 and 11, and the
    ''' protocol type, narrowed with CByte, at 12.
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

    ''' <summary>
    ''' Unlike the other builders this uses no fixed buffer: BitConverter.GetBytes returns the port
    ''' in the platform's byte order, and the packet length follows the declared type of Port.
    ''' </summary>
    Private Shared Function BuildEipData(settings As EipSettings) As Byte()
        Return BitConverter.GetBytes(settings.Port)
    End Function

    ''' <summary>
    ''' A 26-byte packet (indexes 0 to 25): PIM address at 0 and PIM port at 4, then retry interval,
    ''' result timeout and keep-alive as UInt16 whole seconds at 6, 8 and 10. System type, system
    ''' number and station number follow as UInt32 values at 12, 16 and 20, then retries at 24 and
    ''' the enabled flag as the last byte, 25.
    ''' </summary>
    Private Shared Function BuildToolsNetData(settings As ToolsNetSettings) As Byte()
        Dim data = New Byte(25) {}
        BitConverter2.WriteIp(data, 0, settings.PimAddress)
        BitConverter2.WriteUInt16(data, 4, settings.PimPort)
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.PimRetryInterval.TotalSeconds))
        BitConverter2.WriteUInt16(data, 8, CUShort(settings.ResultTimeout.TotalSeconds))
        BitConverter2.WriteUInt16(data, 10, CUShort(settings.KeepAlive.TotalSeconds))
        BitConverter2.WriteUInt32(data, 12, settings.SystemType)
        BitConverter2.WriteUInt32(data, 16, settings.SystemNumber)
        BitConverter2.WriteUInt32(data, 20, settings.StationNumber)
        data(24) = settings.Retries
        BitConverter2.WriteBool(data, 25, settings.Enabled)
        Return data
    End Function
End Class
#End Region
#End Region
End Namespace
