' Turns a controller's settings into byte payloads and sends them to the device as a fixed
' sequence of write commands. Execute first gives the context thirteen qualifier payload builders,
' ordered to match their Rev suffixes. It then chains the time, general network, ACOP, EIP,
' ToolsNet, PFCS, two PFCS name blocks and Profinet writes, each built inside its own continuation
' from the same stored settings. The qualifier builders share one layout whose fixed part only
' grows: each later builder keeps every earlier byte position and adds fields or room at the end.
' Multi-byte fields are written with BitConverter2 helpers, except the EIP payload, which comes
' from BitConverter.GetBytes.
Imports ZenroRo.Common
Imports ZenroRo.Extensions
Imports ZenroRo.Reactive.Communication
Imports WELVANEX.Configurator.Model
Imports System.Threading

Namespace RCP
''' <summary>
''' Write operation on top of RcpWriteOperation; one instance holds one ControllerSettings and turns
''' it into the command chain in Execute.
''' </summary>
Friend NotInheritable Class WriteSettingsOperation
    Inherits RcpWriteOperation

#Region "Fields"

    ''' <summary>
    ''' Source of every payload. It is read only inside the builder lambdas and continuations, so
    ''' each payload reflects the object's state when that step runs, not when the operation was
    ''' constructed.
    ''' </summary>
    Private ReadOnly _settings As ControllerSettings

#End Region

#Region "Constructors"

    Public Sub New(context As RcpDeviceContext, settings As ControllerSettings)
        MyBase.New(context)

        ' The base constructor has already received the context by this point, so a null settings
        ' argument fails after base initialisation, with an ArgumentNullException naming
        ' "settings".
        If settings Is Nothing Then Throw New ArgumentNullException("settings")

        ' Set properties
        Me._settings = settings
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Every send in the chain uses the same methods object and cancellationToken, and the returned
    ''' task stands for the whole sequence rather than the first command alone.
    ''' </summary>
    Protected Overrides Function Execute(methods As IProtocolOperationMethods, cancellationToken As CancellationToken, progress As Action(Of System.Reactive.Unit)) _
    As Task

        ' The qualifier builders are passed as deferred Func(Of Byte()) entries, so none of them
        ' runs here. Array position follows the Rev suffix, and the eighth and ninth slots both
        ' point at BuildQualifierDataRev8And9, which keeps Rev10 to Rev13 in slots ten to
        ' thirteen. The other writes follow through Then in this order: time, general network,
        ' ACOP, EIP, ToolsNet, PFCS, names from 1, names from 51, Profinet. Only the last four
        ' sends are wrapped in IgnoreUnsupported. BuildTimeData runs inside its continuation, so
        ' the clock is read when that step starts.
        Return Me.Context.SendRevisedCommand(methods, cancellationToken, RcpCommand.WriteQualifier, _
                                             New Func(Of Byte())() {Function() WriteSettingsOperation.BuildQualifierDataRev1(Me._settings.Qualifier), _
                                             Function() WriteSettingsOperation.BuildQualifierDataRev2(Me._settings.Qualifier), _
                                             Function() WriteSettingsOperation.BuildQualifierDataRev3(Me._settings.Qualifier), _
                                             Function() WriteSettingsOperation.BuildQualifierDataRev4(Me._settings.Qualifier), _
                                             Function() WriteSettingsOperation.BuildQualifierDataRev5(Me._settings.Qualifier), _
                                             Function() WriteSettingsOperation.BuildQualifierDataRev6(Me._settings.Qualifier), _
                                             Function() WriteSettingsOperation.BuildQualifierDataRev7(Me._settings.Qualifier), _
                                             Function() WriteSettingsOperation.BuildQualifierDataRev8And9(Me._settings.Qualifier), _
                                             Function() WriteSettingsOperation.BuildQualifierDataRev8And9(Me._settings.Qualifier), _
                                             Function() WriteSettingsOperation.BuildQualifierDataRev10(Me._settings.Qualifier), _
                                             Function() WriteSettingsOperation.BuildQualifierDataRev11(Me._settings.Qualifier), _
                                             Function() WriteSettingsOperation.BuildQualifierDataRev12(Me._settings.Qualifier), _
                                             Function() WriteSettingsOperation.BuildQualifierDataRev13(Me._settings.Qualifier) _
                                             }) _
        .Then(Function(r) methods.SendCommand(Me.Context.BuildCommand(RcpCommand.WriteTime, BuildTimeData(Me._settings.Qualifier)), cancellationToken)) _
        .Then(Function(r) methods.SendCommand(Me.Context.BuildCommand(RcpCommand.WriteNetworkGeneral, BuildNetworkGeneralData(Me._settings.Qualifier)), cancellationToken)) _
        .Then(Function(r) methods.SendCommand(Me.Context.BuildCommand(RcpCommand.WriteAcop, BuildAcopData(Me._settings.Acop)), cancellationToken)) _
        .Then(Function(r) methods.SendCommand(Me.Context.BuildCommand(RcpCommand.WriteEip, BuildEipData(Me._settings.Eip)), cancellationToken)) _
        .Then(Function(r) methods.SendCommand(Me.Context.BuildCommand(RcpCommand.WriteToolsNet, BuildToolsNetData(Me._settings.ToolsNet)), cancellationToken)) _
        .Then(Function(r) methods.SendCommand(Me.Context.BuildCommand(RcpCommand.WritePfcs, BuildPfcsData(Me._settings.Pfcs)), cancellationToken).IgnoreUnsupported()) _
        .Then(Function() methods.SendCommand(Me.Context.BuildCommand(RcpCommand.WritePfcsName, BuildPfcsNameData(Me._settings.Pfcs, 1)), cancellationToken).IgnoreUnsupported()) _
        .Then(Function() methods.SendCommand(Me.Context.BuildCommand(RcpCommand.WritePfcsName, BuildPfcsNameData(Me._settings.Pfcs, 51)), cancellationToken).IgnoreUnsupported()) _
        .Then(Function() methods.SendCommand(Me.Context.BuildCommand(RcpCommand.WriteProfinet, BuildProfinetData(Me._settings.Profinet)), cancellationToken).IgnoreUnsupported())
    End Function

    ''' <summary>
    ''' Oldest qualifier layout: 13 fixed bytes, then Name through CreateBufferWithFinalString with
    ''' 25 as its last argument. Every later builder gives bytes 0 to 12 the same meaning as here.
    ''' </summary>
    Private Shared Function BuildQualifierDataRev1(settings As QualifierSettings) As Byte()
        Dim data As Byte()

        ' Set size of data
        data = CreateBufferWithFinalString(13, settings.Name, 25)

        ' Set flags
        Dim flags As Byte
        ' Byte 0 packs the three beep options as bits 1, 2 and 4. For example, BeepOnBatch and
        ' BeepOnCycle set with BeepOnReject clear gives 1 Or 4 = 5. A local Byte starts at 0 in
        ' VB, so unset options leave their bits clear.
        If settings.BeepOnBatch Then flags = CByte(flags Or 1)
        If settings.BeepOnReject Then flags = CByte(flags Or 2)
        If settings.BeepOnCycle Then flags = CByte(flags Or 4)
        data(0) = flags

        ' Set simple values
        data(1) = settings.Volume

        ' Set timeouts
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        ' Each timeout fills two bytes, in milliseconds. CUShort rounds fractional milliseconds,
        ' so 2.5 s becomes 2500, and anything above 65535 ms (about 65.5 s) does not fit the
        ' field.
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))

        ' Set bar code baud rate
        data(8) = CByte(settings.BarCodeBaudRate)

        ' Set VIN settings
        flags = 0
        ' Byte 9 is a separate flag byte with bit 1 for RequireVinToStart and bit 2 for
        ' ClearVinOnComplete. flags is reset to 0 first so the beep bits from byte 0 do not carry
        ' over.
        If settings.RequireVinToStart Then flags = CByte(flags Or 1)
        If settings.ClearVinOnComplete Then flags = CByte(flags Or 2)
        data(9) = flags

        ' Set radio values
        data(10) = settings.RadioTransmitCount
        ' Bytes 10 to 12 take the three radio values one byte each, with no scaling.
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel

        ' The array is only the payload for one slot of the revised qualifier command; sending
        ' happens in the context.
        Return data
    End Function

    ''' <summary>
    ''' Rev1 layout plus two screen bytes, giving 15 fixed bytes before the name.
    ''' </summary>
    Private Shared Function BuildQualifierDataRev2(settings As QualifierSettings) As Byte()
        Dim data As Byte()

        ' Set size of data
        data = CreateBufferWithFinalString(15, settings.Name, 25)

        ' Set flags
        Dim flags As Byte
        If settings.BeepOnBatch Then flags = CByte(flags Or 1)
        If settings.BeepOnReject Then flags = CByte(flags Or 2)
        If settings.BeepOnCycle Then flags = CByte(flags Or 4)
        data(0) = flags

        ' Set simple values
        data(1) = settings.Volume

        ' Set timeouts
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))

        ' Set bar code baud rate
        data(8) = CByte(settings.BarCodeBaudRate)

        ' Set VIN settings
        flags = 0
        If settings.RequireVinToStart Then flags = CByte(flags Or 1)
        If settings.ClearVinOnComplete Then flags = CByte(flags Or 2)
        data(9) = flags

        ' Set radio values
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel

        ' Set screen settings
        data(13) = CByte(settings.Noks)
        ' Bytes 13 and 14 hold the numeric values of Noks and BatchResetButton through CByte, so
        ' each must lie between 0 and 255.
        data(14) = CByte(settings.BatchResetButton)

        Return data
    End Function

    ''' <summary>
    ''' Adds byte 15 for SerialPrintFormat, for 16 fixed bytes in total.
    ''' </summary>
    Private Shared Function BuildQualifierDataRev3(settings As QualifierSettings) As Byte()
        Dim data As Byte()

        ' Set size of data
        data = CreateBufferWithFinalString(16, settings.Name, 25)

        ' Set flags
        Dim flags As Byte
        If settings.BeepOnBatch Then flags = CByte(flags Or 1)
        If settings.BeepOnReject Then flags = CByte(flags Or 2)
        If settings.BeepOnCycle Then flags = CByte(flags Or 4)
        data(0) = flags

        ' Set simple values
        data(1) = settings.Volume

        ' Set timeouts
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))

        ' Set bar code baud rate
        data(8) = CByte(settings.BarCodeBaudRate)

        ' Set VIN settings
        flags = 0
        If settings.RequireVinToStart Then flags = CByte(flags Or 1)
        If settings.ClearVinOnComplete Then flags = CByte(flags Or 2)
        data(9) = flags

        ' Set radio values
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel

        ' Set screen settings
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)

        ' Set serial print settings
        data(15) = CByte(settings.SerialPrintFormat)

        Return data
    End Function

    ''' <summary>
    ''' Grows the fixed part to 18 bytes, with bytes 16 and 17 carrying the startup type and number.
    ''' </summary>
    Private Shared Function BuildQualifierDataRev4(settings As QualifierSettings) As Byte()
        Dim data As Byte()

        ' Set size of data
        data = CreateBufferWithFinalString(18, settings.Name, 25)

        ' Set flags
        Dim flags As Byte
        If settings.BeepOnBatch Then flags = CByte(flags Or 1)
        If settings.BeepOnReject Then flags = CByte(flags Or 2)
        If settings.BeepOnCycle Then flags = CByte(flags Or 4)
        data(0) = flags

        ' Set simple values
        data(1) = settings.Volume

        ' Set timeouts
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))

        ' Set bar code baud rate
        data(8) = CByte(settings.BarCodeBaudRate)

        ' Set VIN settings
        flags = 0
        If settings.RequireVinToStart Then flags = CByte(flags Or 1)
        If settings.ClearVinOnComplete Then flags = CByte(flags Or 2)
        ' Bit 4 of byte 9 first appears in this layout; the three earlier builders never set it.
        If settings.BypassVerificationInputs Then flags = CByte(flags Or 4)
        data(9) = flags

        ' Set radio values
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel

        ' Set screen settings
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)

        ' Set serial print format
        data(15) = CByte(settings.SerialPrintFormat)

        ' Set startup
        data(16) = settings.StartupType
        data(17) = settings.StartupNumber

        Return data
    End Function

    ''' <summary>
    ''' Writes exactly the same bytes as BuildQualifierDataRev4 for the same settings, including the
    ''' 18-byte fixed part. The fifth slot in Execute points here.
    ''' </summary>
    Private Shared Function BuildQualifierDataRev5(settings As QualifierSettings) As Byte()
        Dim data As Byte()

        ' Set size of data
        data = CreateBufferWithFinalString(18, settings.Name, 25)

        ' Set flags
        Dim flags As Byte
        If settings.BeepOnBatch Then flags = CByte(flags Or 1)
        If settings.BeepOnReject Then flags = CByte(flags Or 2)
        If settings.BeepOnCycle Then flags = CByte(flags Or 4)
        data(0) = flags

        ' Set simple values
        data(1) = settings.Volume

        ' Set timeouts
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))

        ' Set bar code baud rate
        data(8) = CByte(settings.BarCodeBaudRate)

        ' Set VIN settings
        flags = 0
        If settings.RequireVinToStart Then flags = CByte(flags Or 1)
        If settings.ClearVinOnComplete Then flags = CByte(flags Or 2)
        If settings.BypassVerificationInputs Then flags = CByte(flags Or 4)
        data(9) = flags

        ' Set radio values
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel

        ' Set screen settings
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)

        ' Set serial print format
        data(15) = CByte(settings.SerialPrintFormat)

        ' Set startup
        data(16) = settings.StartupType
        data(17) = settings.StartupNumber

        Return data
    End Function

    ''' <summary>
    ''' Same writes as Rev5, but the fixed part is 19 bytes, so byte 18 is not written by this
    ''' method.
    ''' </summary>
    Private Shared Function BuildQualifierDataRev6(settings As QualifierSettings) As Byte()
        Dim data As Byte()

        ' Set size of data
        data = CreateBufferWithFinalString(19, settings.Name, 25)

        ' Set flags
        Dim flags As Byte
        If settings.BeepOnBatch Then flags = CByte(flags Or 1)
        If settings.BeepOnReject Then flags = CByte(flags Or 2)
        If settings.BeepOnCycle Then flags = CByte(flags Or 4)
        data(0) = flags

        ' Set simple values
        data(1) = settings.Volume

        ' Set timeouts
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))

        ' Set bar code baud rate
        data(8) = CByte(settings.BarCodeBaudRate)

        ' Set VIN settings
        flags = 0
        If settings.RequireVinToStart Then flags = CByte(flags Or 1)
        If settings.ClearVinOnComplete Then flags = CByte(flags Or 2)
        If settings.BypassVerificationInputs Then flags = CByte(flags Or 4)
        data(9) = flags

        ' Set radio values
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel

        ' Set screen settings
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)

        ' Set serial print format
        data(15) = CByte(settings.SerialPrintFormat)

        ' Set startup
        data(16) = settings.StartupType
        data(17) = settings.StartupNumber

        Return data
    End Function

    ''' <summary>
    ''' The fixed part grows to 20 bytes while the writes still stop at index 17, leaving bytes 18
    ''' and 19 untouched here.
    ''' </summary>
    Private Shared Function BuildQualifierDataRev7(settings As QualifierSettings) As Byte()
        Dim data As Byte()

        ' Set size of data
        data = CreateBufferWithFinalString(20, settings.Name, 25)

        ' Set flags
        Dim flags As Byte
        If settings.BeepOnBatch Then flags = CByte(flags Or 1)
        If settings.BeepOnReject Then flags = CByte(flags Or 2)
        If settings.BeepOnCycle Then flags = CByte(flags Or 4)
        data(0) = flags

        ' Set simple values
        data(1) = settings.Volume

        ' Set timeouts
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))

        ' Set bar code baud rate
        data(8) = CByte(settings.BarCodeBaudRate)

        ' Set VIN settings
        flags = 0
        If settings.RequireVinToStart Then flags = CByte(flags Or 1)
        If settings.ClearVinOnComplete Then flags = CByte(flags Or 2)
        If settings.BypassVerificationInputs Then flags = CByte(flags Or 4)
        data(9) = flags

        ' Set radio values
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel

        ' Set screen settings
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)

        ' Set serial print format
        data(15) = CByte(settings.SerialPrintFormat)

        ' Set startup
        data(16) = settings.StartupType
        data(17) = settings.StartupNumber

        Return data
    End Function

    ''' <summary>
    ''' Serves both the eighth and ninth slots in Execute. It uses the same 20-byte fixed part as
    ''' Rev7 and adds bit 32 to byte 9.
    ''' </summary>
    Private Shared Function BuildQualifierDataRev8And9(settings As QualifierSettings) As Byte()
        Dim data As Byte()

        ' Set size of data
        data = CreateBufferWithFinalString(20, settings.Name, 25)

        ' Set flags
        Dim flags As Byte
        If settings.BeepOnBatch Then flags = CByte(flags Or 1)
        If settings.BeepOnReject Then flags = CByte(flags Or 2)
        If settings.BeepOnCycle Then flags = CByte(flags Or 4)
        data(0) = flags

        ' Set simple values
        data(1) = settings.Volume

        ' Set timeouts
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))

        ' Set bar code baud rate
        data(8) = CByte(settings.BarCodeBaudRate)

        ' Set VIN settings
        flags = 0
        If settings.RequireVinToStart Then flags = CByte(flags Or 1)
        If settings.ClearVinOnComplete Then flags = CByte(flags Or 2)
        If settings.BypassVerificationInputs Then flags = CByte(flags Or 4)
        ' Bit 32 is the sixth bit of byte 9; bits 8 and 16 are never set by any builder here. With
        ' all four VIN options on, byte 9 is 1 + 2 + 4 + 32 = 39.
        If settings.LockOperationInProgress Then flags = CByte(flags Or 32)
        data(9) = flags

        ' Set radio values
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel

        ' Set screen settings
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)

        ' Set serial print format
        data(15) = CByte(settings.SerialPrintFormat)

        ' Set startup
        data(16) = settings.StartupType
        data(17) = settings.StartupNumber

        Return data
    End Function

    ''' <summary>
    ''' The fixed part becomes 28 bytes. Bytes 18 and 19 stay unwritten, and SerialPrintFields fills
    ''' the eight bytes 20 to 27 through CULng.
    ''' </summary>
    Private Shared Function BuildQualifierDataRev10(settings As QualifierSettings) As Byte()
        Dim data As Byte()

        ' Set size of data
        data = CreateBufferWithFinalString(28, settings.Name, 25)

        ' Set flags
        Dim flags As Byte
        If settings.BeepOnBatch Then flags = CByte(flags Or 1)
        If settings.BeepOnReject Then flags = CByte(flags Or 2)
        If settings.BeepOnCycle Then flags = CByte(flags Or 4)
        data(0) = flags

        ' Set simple values
        data(1) = settings.Volume

        ' Set timeouts
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))

        ' Set bar code baud rate
        data(8) = CByte(settings.BarCodeBaudRate)

        ' Set VIN settings
        flags = 0
        If settings.RequireVinToStart Then flags = CByte(flags Or 1)
        If settings.ClearVinOnComplete Then flags = CByte(flags Or 2)
        If settings.BypassVerificationInputs Then flags = CByte(flags Or 4)
        If settings.LockOperationInProgress Then flags = CByte(flags Or 32)
        data(9) = flags

        ' Set radio values
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel

        ' Set screen settings
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)

        ' Set serial print format
        data(15) = CByte(settings.SerialPrintFormat)

        ' Set startup
        data(16) = settings.StartupType
        data(17) = settings.StartupNumber

        ' Set serial print fields
        BitConverter2.WriteUInt64(data, 20, CULng(settings.SerialPrintFields))

        Return data
    End Function

    ''' <summary>
    ''' Adds a two-byte SmartBatteryTimeout at bytes 28 and 29, giving 30 fixed bytes. Unlike the
    ''' other timeouts it is counted in whole minutes: 90 minutes becomes 90, and CUShort rounds
    ''' fractional minutes.
    ''' </summary>
    Private Shared Function BuildQualifierDataRev11(settings As QualifierSettings) As Byte()
        Dim data As Byte()

        ' Set size of data
        data = CreateBufferWithFinalString(30, settings.Name, 25)

        ' Set flags
        Dim flags As Byte
        If settings.BeepOnBatch Then flags = CByte(flags Or 1)
        If settings.BeepOnReject Then flags = CByte(flags Or 2)
        If settings.BeepOnCycle Then flags = CByte(flags Or 4)
        data(0) = flags

        ' Set simple values
        data(1) = settings.Volume

        ' Set timeouts
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))

        ' Set bar code baud rate
        data(8) = CByte(settings.BarCodeBaudRate)

        ' Set VIN settings
        flags = 0
        If settings.RequireVinToStart Then flags = CByte(flags Or 1)
        If settings.ClearVinOnComplete Then flags = CByte(flags Or 2)
        If settings.BypassVerificationInputs Then flags = CByte(flags Or 4)
        If settings.LockOperationInProgress Then flags = CByte(flags Or 32)
        data(9) = flags

        ' Set radio values
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel

        ' Set screen settings
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)

        ' Set serial print format
        data(15) = CByte(settings.SerialPrintFormat)

        ' Set startup
        data(16) = settings.StartupType
        data(17) = settings.StartupNumber

        ' Set serial print fields
        BitConverter2.WriteUInt64(data, 20, CULng(settings.SerialPrintFields))

        ' Set smart battery timeout
        BitConverter2.WriteUInt16(data, 28, CUShort(settings.SmartBatteryTimeout.TotalMinutes))

        Return data
    End Function

    ''' <summary>
    ''' 31 fixed bytes, adding SerialPortUsage at byte 30 as one CByte value.
    ''' </summary>
    Private Shared Function BuildQualifierDataRev12(settings As QualifierSettings) As Byte()
        Dim data As Byte()

        ' Set size of data
        data = CreateBufferWithFinalString(31, settings.Name, 25)

        ' Set flags
        Dim flags As Byte
        If settings.BeepOnBatch Then flags = CByte(flags Or 1)
        If settings.BeepOnReject Then flags = CByte(flags Or 2)
        If settings.BeepOnCycle Then flags = CByte(flags Or 4)
        data(0) = flags

        ' Set simple values
        data(1) = settings.Volume

        ' Set timeouts
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))

        ' Set bar code baud rate
        data(8) = CByte(settings.BarCodeBaudRate)

        ' Set VIN settings
        flags = 0
        If settings.RequireVinToStart Then flags = CByte(flags Or 1)
        If settings.ClearVinOnComplete Then flags = CByte(flags Or 2)
        If settings.BypassVerificationInputs Then flags = CByte(flags Or 4)
        If settings.LockOperationInProgress Then flags = CByte(flags Or 32)
        data(9) = flags

        ' Set radio values
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel

        ' Set screen settings
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)

        ' Set serial print format
        data(15) = CByte(settings.SerialPrintFormat)

        ' Set startup
        data(16) = settings.StartupType
        data(17) = settings.StartupNumber

        ' Set serial print fields
        BitConverter2.WriteUInt64(data, 20, CULng(settings.SerialPrintFields))

        ' Set smart battery timeout
        BitConverter2.WriteUInt16(data, 28, CUShort(settings.SmartBatteryTimeout.TotalMinutes))

        ' Set serial usage
        data(30) = CByte(settings.SerialPortUsage)

        Return data
    End Function

    ''' <summary>
    ''' 32 fixed bytes. Byte 31 is a new option byte whose only bit set here is 1, for
    ''' AllowDefaultOffsets; it is kept apart from the VIN flags in byte 9.
    ''' </summary>
    Private Shared Function BuildQualifierDataRev13(settings As QualifierSettings) As Byte()
        Dim data As Byte()

        ' Set size of data
        data = CreateBufferWithFinalString(32, settings.Name, 25)

        ' Set flags
        Dim flags As Byte
        If settings.BeepOnBatch Then flags = CByte(flags Or 1)
        If settings.BeepOnReject Then flags = CByte(flags Or 2)
        If settings.BeepOnCycle Then flags = CByte(flags Or 4)
        data(0) = flags

        ' Set simple values
        data(1) = settings.Volume

        ' Set timeouts
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.BatchTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 4, CUShort(settings.CycleTimeout.TotalMilliseconds))
        BitConverter2.WriteUInt16(data, 6, CUShort(settings.RejectTimeout.TotalMilliseconds))

        ' Set bar code baud rate
        data(8) = CByte(settings.BarCodeBaudRate)

        ' Set VIN settings
        flags = 0
        If settings.RequireVinToStart Then flags = CByte(flags Or 1)
        If settings.ClearVinOnComplete Then flags = CByte(flags Or 2)
        If settings.BypassVerificationInputs Then flags = CByte(flags Or 4)
        If settings.LockOperationInProgress Then flags = CByte(flags Or 32)
        data(9) = flags

        ' Set radio values
        data(10) = settings.RadioTransmitCount
        data(11) = settings.RadioBufferSize
        data(12) = settings.XbeeChannel

        ' Set screen settings
        data(13) = CByte(settings.Noks)
        data(14) = CByte(settings.BatchResetButton)

        ' Set serial print format
        data(15) = CByte(settings.SerialPrintFormat)

        ' Set startup
        data(16) = settings.StartupType
        data(17) = settings.StartupNumber

        ' Set serial print fields
        BitConverter2.WriteUInt64(data, 20, CULng(settings.SerialPrintFields))

        ' Set smart battery timeout
        BitConverter2.WriteUInt16(data, 28, CUShort(settings.SmartBatteryTimeout.TotalMinutes))

        ' Set serial usage
        data(30) = CByte(settings.SerialPortUsage)

        ' Set options
        flags = 0
        ' flags was reset just before, so no beep or VIN bits reach byte 31. It is 1 when
        ' AllowDefaultOffsets is true and 0 otherwise.
        If settings.AllowDefaultOffsets Then flags = CByte(flags Or 1)
        data(31) = flags

        Return data
    End Function

    ''' <summary>
    ''' Seven-byte payload (upper bound 6) holding local Date.Now shifted by TimeOffset, so an
    ''' offset of one hour sends local time plus one hour. How the seven bytes are laid out is left
    ''' to BitConverter2.WriteDate.
    ''' </summary>
    Private Shared Function BuildTimeData(settings As QualifierSettings) As Byte()
        Dim data(6) As Byte

        ' Set time value with offset
        BitConverter2.WriteDate(data, 0, Date.Now + settings.TimeOffset)

        Return data
    End Function

    ''' <summary>
    ''' Thirteen bytes: three four-byte addresses at 0, 4 and 8 for the IP address, subnet mask and
    ''' gateway, then the DHCP flag at byte 12.
    ''' </summary>
    Private Shared Function BuildNetworkGeneralData(settings As QualifierSettings) As Byte()
        Dim data(12) As Byte

        ' Set values
        BitConverter2.WriteIp(data, 0, settings.IpAddress)
        BitConverter2.WriteIp(data, 4, settings.SubnetMask)
        BitConverter2.WriteIp(data, 8, settings.Gateway)
        BitConverter2.WriteBool(data, 12, settings.UseDhcp)

        Return data
    End Function

    ''' <summary>
    ''' Thirteen-byte ACOP block. KeepAlive and AckTimeout are sent in whole seconds, not
    ''' milliseconds, so 30 s becomes 30 and each field holds up to 65535 s.
    ''' </summary>
    Private Shared Function BuildAcopData(settings As AcopSettings) As Byte()
        Dim data(12) As Byte

        ' Copy numeric values
        BitConverter2.WriteUInt16(data, 0, CUShort(settings.KeepAlive.TotalSeconds))
        BitConverter2.WriteUInt16(data, 2, CUShort(settings.AckTimeout.TotalSeconds))
        BitConverter2.WriteUInt16(data, 4, settings.Port)
        BitConverter2.WriteUInt16(data, 6, settings.CellId)
        ' ChannelId and Retries take one byte each at 8 and 9. Two boolean bytes follow, then the
        ' protocol type at byte 12.
        data(8) = settings.ChannelId
        data(9) = settings.Retries

        ' Copy flags
        BitConverter2.WriteBool(data, 10, settings.OPCommandsEnabled)
        BitConverter2.WriteBool(data, 11, settings.TransmitRejects)

        ' Copy protocol type
        data(12) = CByte(settings.ProtocolType)

        Return data
    End Function

    ''' <summary>
    ''' The payload is whatever BitConverter.GetBytes returns for Port. Its length follows Port's
    ''' declared type, and its byte order follows the machine's BitConverter.IsLittleEndian.
    ''' </summary>
    Private Shared Function BuildEipData(settings As EipSettings) As Byte()
        Return BitConverter.GetBytes(settings.Port)
    End Function

    ''' <summary>
    ''' Twenty-six bytes: PIM address at 0 to 3, four two-byte fields at 4, 6, 8 and 10, three
    ''' four-byte numbers at 12, 16 and 20, Retries at 24 and Enabled at 25.
    ''' </summary>
    Private Shared Function BuildToolsNetData(settings As ToolsNetSettings) As Byte()
        Dim data(25) As Byte

        ' Copy values
        BitConverter2.WriteIp(data, 0, settings.PimAddress)
        BitConverter2.WriteUInt16(data, 4, settings.PimPort)
        ' Retry interval, result timeout and keep-alive are encoded in whole seconds, each within
        ' 0 to 65535.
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

    ''' <summary>
    ''' Sixty-three bytes with gaps: bytes 6 to 11, 14 to 19, 24 to 35 and 40 to 51 are not written
    ''' here, so only the listed offsets carry values.
    ''' </summary>
    Private Shared Function BuildPfcsData(settings As PfcsSettings) As Byte()
        Dim data(62) As Byte

        ' Copy values
        BitConverter2.WriteIp(data, 0, settings.ServerAddress)
        BitConverter2.WriteUInt16(data, 4, settings.SolicitedPort)
        BitConverter2.WriteUInt16(data, 12, settings.UnsolicitedPort)
        ' Each name is padded with spaces to four characters and then written with a length of 4,
        ' so "AB" goes out as "AB" plus two spaces. PadRight does not shorten longer names, which
        ' leaves that case to WriteString, and a Nothing name throws before anything is written.
        BitConverter2.WriteString(data, 20, settings.SolicitedName.PadRight(4, " "c), 4)
        BitConverter2.WriteString(data, 36, settings.UnsolicitedName.PadRight(4, " "c), 4)
        BitConverter2.WriteUInt16(data, 52, CUShort(settings.AckTimeout.TotalSeconds))
        BitConverter2.WriteUInt16(data, 54, CUShort(settings.KeepAlive.TotalSeconds))
        data(56) = settings.Retries
        BitConverter2.WriteBool(data, 57, settings.SolicitedEnabled)
        BitConverter2.WriteBool(data, 58, settings.UnsolicitedEnabled)
        BitConverter2.WriteBool(data, 59, settings.SolicitedAuto)
        BitConverter2.WriteBool(data, 60, settings.UnsolicitedAuto)
        BitConverter2.WriteBool(data, 61, settings.StoreResultsAcrossDowntime)
        BitConverter2.WriteBool(data, 62, settings.SingleSolicitedName)

        Return data
    End Function

    ''' <summary>
    ''' Builds one block of 50 parameter names. The header is 1, then the starting parameter number,
    ''' then the count 50, followed by 50 four-character slots: 3 + 50 × 4 = 203 bytes (upper bound
    ''' 202).
    ''' </summary>
    Private Shared Function BuildPfcsNameData(settings As PfcsSettings, firstParameter As Integer) As Byte()
        Dim data(202) As Byte

        data(0) = 1
        ' CByte needs firstParameter between 0 and 255; Execute passes only 1 and 51.
        data(1) = CByte(firstParameter)
        data(2) = 50

        For parameter As Integer = 0 To 49
            ' Slot p holds ParameterNames(firstParameter - 1 + p). With firstParameter 1 this
            ' covers indices 0 to 49, and with 51 it covers 50 to 99, so the two calls in Execute
            ' need at least 100 names, none of them Nothing. The last slot, p = 49, starts at byte
            ' 199 and ends exactly at byte 202.
            BitConverter2.WriteString(data, 3 + parameter * 4, settings.ParameterNames(firstParameter - 1 + parameter).PadRight(4, " "c), 4)
        Next

        Return data
    End Function

    ''' <summary>
    ''' Single-byte payload carrying only the Enabled flag, written through WriteBool at index 0.
    ''' </summary>
    Private Shared Function BuildProfinetData(settings As ProfinetSettings) As Byte()
        Dim data(0) As Byte
        BitConverter2.WriteBool(data, 0, settings.Enabled)
        Return data
    End Function

#End Region

End Class
End Namespace
