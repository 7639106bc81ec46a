' Sends one RCP write command that stores a configurator parameter on the device, with the payload
' chosen by the kind of the parameter's Info. Execute matches Info against six cases. Battery and
' torque-battery parameters hand SendRevisedCommand a list of payload builders, one per protocol
' revision, while the other kinds send a single revision-1 command. Each builder fills a
' fixed-size buffer from its start through a BinaryWriter: first the parameter's common header,
' with or without socket fields, then the fields for its kind. Device error replies pass through
' ProcessRcpError.
Imports System.Reactive
Imports ZenroRo.Reactive.Communication
Imports WELVANEX.Configurator.Model
Imports IO = System.IO
Imports Threading = System.Threading

Namespace RCP

    Friend NotInheritable Class WriteParameterOperation
        Inherits RcpWriteOperation

        ''' <summary>
        ''' The parameter being written. Every builder reads its number, name, options, tool and
        ''' batch from here, and Execute dispatches on its Info.
        ''' </summary>
        Private ReadOnly _parameter As Model.Parameter

        ''' <summary>
        ''' Rejects a missing parameter up front, since every builder dereferences it.
        ''' </summary>
        Public Sub New(context As RcpDeviceContext, parameter As Model.Parameter)
            MyBase.New(context)

            If parameter Is Nothing Then Throw New ArgumentNullException(NameOf(parameter))
            _parameter = parameter
        End Sub

        ''' <summary>
        ''' Only error code 130 for parameter numbers up to 16 is accepted. For example, parameter
        ''' 17 with code 130, or parameter 3 with code 131, is thrown. The command, revision and
        ''' data are not consulted.
        ''' </summary>
        Protected Overrides Function ProcessRcpError(command As RcpCommand,
                                                     revision As Byte,
                                                     code As Byte,
                                                     data As Byte()) As RcpOperation(Of Unit).ErrorHandling

            If _parameter.Number <= 16 AndAlso code = 130 Then
                Return RcpOperation(Of Unit).ErrorHandling.Accept
            Else
                Return RcpOperation(Of Unit).ErrorHandling.Throw
            End If

        End Function

        Protected Overrides Function Execute(methods As IProtocolOperationMethods,
                                             cancellationToken As Threading.CancellationToken,
                                             progress As Action(Of Unit)) As Task

            ' Match takes one function per Info kind, and each returns the task of sending a
            ' command and getting its reply bytes. That task is returned here as a plain Task, so
            ' the reply is not inspected. In the battery and torque-battery arrays, entry n builds
            ' revision n.
            Return _parameter.Info.Match(Of Task(Of Byte()))(
                Function(b) Context.SendRevisedCommand(methods, cancellationToken, RcpCommand.WriteNone,
                                                       New Func(Of Byte())() {
                                                           Function() WriteBattery(b, 1),
                                                           Function() WriteBattery(b, 2)
                                                       }),
                Function(s) methods.SendCommand(WriteSmartBattery(s), cancellationToken),
                Function() methods.SendCommand(WriteNone(), cancellationToken),
                Function(i) methods.SendCommand(WriteInput(i, 1), cancellationToken),
                Function(t) Context.SendRevisedCommand(methods, cancellationToken, RcpCommand.WriteTb10,
                                                       New Func(Of Byte())() {
                                                           Function() WriteTorqueBattery(t, 1),
                                                           Function() WriteTorqueBattery(t, 2),
                                                           Function() WriteTorqueBattery(t, 3)
                                                       }),
                Function(h) methods.SendCommand(WriteHST(h, 1), cancellationToken))

        End Function

        '     byte  Operator_ID            1-35
        '           bit 0     Crs
        '           bit 1     Buzz
        ' Ushort 1 TBC                     0-3600                         Seconds
        ' Ushort 1 TBB                     0-3600                         Seconds
        '           bit 0     COM_BOX
        ' Byte 1 BOX_NO
        ' Byte 1 STOP_BOX
        ' Ushort 1 BOX_COUNTER
        ' Byte 1 USB_LOCK
        ' Byte final String name
        ' Byte 1 Tool model
        ' Uint 1 RCP revision ID No
        Private Function WriteBattery(info As ParameterInfo.Battery,
                                      revision As Byte) As Byte()

            ' Revision 1 reserves 10 bytes and revision 2 reserves 12; Execute only asks for these
            ' two.
            Dim size As Integer
            Select Case revision
                Case 1 : size = 10
                Case 2 : size = 12
            End Select

            Dim commonBytes As Byte() = CreateBufferWithFinalString(size, _parameter.Name, 25)
            ' The MemoryStream wraps commonBytes itself and cannot grow, so every write lands in
            ' the returned array and writing past its length throws. The size chosen above must
            ' therefore cover all fields written here.
            Using stream As New IO.MemoryStream(commonBytes)
                Using writer As New IO.BinaryWriter(stream)

                    ' Common data
                    If revision = 1 Then
                        ' Revision 1 gets the header without socket fields, and revision 2 the
                        ' socket header, which is why its buffer is larger.
                        WriteNonSocketCommonData(writer)
                    Else
                        WriteSocketCommonData(writer)
                    End If

                    ' Whole seconds as unsigned 16-bit values. CUShort rounds half to even, so 2.5
                    ' s is written as 2, and negative spans or spans beyond 65535 s cannot
                    ' convert.
                    writer.Write(CUShort(info.TimeBetweenCycles.TotalSeconds))
                    writer.Write(CUShort(info.TimeBetweenBatches.TotalSeconds))

                    ' Box, and anything after it, is just written as zero,
                    ' i.e. inactive (boxes are unsupported in this version of EFforce)
                    writer.Write(CByte(0))
                End Using
            End Using

            ' Returns the bare payload without Context.BuildCommand, unlike the builders that
            ' Execute sends directly.
            Return commonBytes
        End Function

        Private Function WriteSmartBattery(smart As ParameterInfo.SmartBattery) As Byte()

            ' WRITE_SBRP2 (0x1D) command data:
            '     byte  Operator_ID            1-35
            '           bit 0     Crs
            '           bit 1     Buzz
            '           bit 2     LEDS
            '     byte  Rundown_Error detection(in turns)    0-100          turns.
            '     byte  SPEED                0-5
            '                               0     1.0%
            '                               1     2.0%
            '                               2     3.5%
            '                               3     5.0%
            '                               4     6.5%
            '                               5     8.0%
            '     byte  LEVEL                1-9
            '     byte  Torque_Setting       0-5
            '                               0     3.0%
            '                               1     3.5%
            '                               2     4.0%
            '                               3     4.5%
            '                               4     5.5%
            '                               5     6.5%
            '     byte  LED                  0-3
            '                               bit 0 sensitivity (0: 6%it%9, 1: 15%it%19)
            '                               bit 1 overcrisp prevention ( 0: non used, 1: used)
            '     byte  Minimum_Rundown_Time         0-200            0.1 sec. units.
            '     byte  Retightening_Prevention     0-200            0.1 sec. units.
            '     byte Socket_Ext_Mode
            '     byte final String name
            '     byte Tool model
            Dim commonBytes As Byte() = CreateBufferWithFinalString(17, _parameter.Name, 25)
            ' A fixed 17-byte buffer over which the writer runs as in WriteBattery, so the socket
            ' header and the ten fields below must fit in it.
            Using stream As New IO.MemoryStream(commonBytes)
                Using writer As New IO.BinaryWriter(stream)

                    ' Common data
                    WriteSocketCommonData(writer)

                    ' CrossThreadReduction, Speed, Level and TorqueSetting are written with their
                    ' own model types, so those types set how many bytes each takes.
                    writer.Write(smart.CrossThreadReduction)
                    writer.Write(CByte(smart.Buzzer))
                    ' Time spans go out in tenths of a second: 1.5 s becomes 15, and anything
                    ' above 25.5 s no longer fits in the byte.
                    writer.Write(CByte(smart.RundownErrorDetection.TotalSeconds * 10))
                    writer.Write(smart.Speed)
                    writer.Write(smart.Level)
                    writer.Write(smart.TorqueSetting)
                    writer.Write(CByte(smart.Led))
                    writer.Write(CByte(smart.MinRundownTime.TotalSeconds * 10))
                    writer.Write(CByte(smart.RetighteningPrevention))
                    writer.Write(CByte(smart.SocketExtensionMode))
                End Using
            End Using

            ' Wrapped into a complete WriteSbrp2 command at revision 1, ready for SendCommand.
            Return Context.BuildCommand(RcpCommand.WriteSbrp2, 1, commonBytes)

        End Function

        Private Function WriteNone() As Byte()

            ' WRITE_NONE (0x17) command data:
            '      Byte  PARAM_NO                       1-35          -
            '     byte Lock_Flag                     0-1           -           bit base.
            '     Byte  MS_COMPLETED_BITS1           0-1           -
            '           bit 0     TQ_OK/NG
            '           bit 1     AT_OK/NG
            '           bit 2     TA_OK/NG
            '     Byte  MS_COMPLETED_BITS2           0-1           -
            '           bit 0     START Input
            '           bit 1     INCH_REV_Input
            '           bit 2     TBC
            '           bit 3     TBB
            '           bit 4     Box_Counter
            '     Ushort  Reserved               -             -
            '     Ushort  Reserved               -             -
            '     Byte  Tool model                0-5           -           1:HSB-A3, 2:HSB-N3, 3:SBT-N3, 4:SBT, 5:EYF-Smart Battery-N3, 6:EYF-Impulse Screwdriver-N3

            Dim commonBytes As Byte() = CreateBufferWithFinalString(12, _parameter.Name, 25)

            ' Only the non-socket header carries data. Both completion-bit bytes, both reserved
            ' words and the tool model byte are sent as zero.
            Using stream As New IO.MemoryStream(commonBytes)
                Using writer As New IO.BinaryWriter(stream)

                    ' Common data
                    WriteNonSocketCommonData(writer)

                    ' MS_Complete bits
                    writer.Write(CByte(0))
                    writer.Write(CByte(0))

                    writer.Write(CUShort(0))            'Reserved
                    writer.Write(CUShort(0))            'Reserved
                    writer.Write(CByte(0))              'ToolModel
                End Using
            End Using

            ' Built as a WriteNone command at revision 1. Execute also names WriteNone as the
            ' command code for the battery revisions.
            Return Context.BuildCommand(RcpCommand.WriteNone, 1, commonBytes)

        End Function

        Private Function WriteInput(input As ParameterInfo.Input, revision As Byte) As Byte()

            ' WRITE_INPUT (0x1B) command data:
            '     Byte  PARAM_NO                  1-35          -
            '     Byte  Scanlength                0-50          1m/s           Null when variable
            '           bit 0     COM_BOX
            '     Ushort  TBC                     0-60          sec
            '     Ushort  TBB                     0-60          sec
            '     Byte  BOX_NO                    -             -
            '     Byte  STOP_BOX                  -             -
            '     Ushort  BOX_COUNTER             -             -
            '     Byte  USB_LOCK                  0-1           -
            '     Byte[25]  Final String name Printable characters     -                   
            '     Byte  Tool model                0-5           -           1:HSB-A3, 2:HSB-N3, 3:SBT-N3, 4:SBT, 5:EYF-Smart Battery-N3, 6:EYF-Impulse Screwdriver-N3
            Dim size As Integer
            ' Revision 1 reserves 11 bytes; Execute always requests revision 1.
            If revision = 1 Then size = 11

            Dim commonBytes As Byte() = CreateBufferWithFinalString(size, _parameter.Name, 25)

            Using stream As New IO.MemoryStream(commonBytes)
                Using writer As New IO.BinaryWriter(stream)

                    ' Common data
                    WriteSocketCommonData(writer)

                    ' TBC and TBB are written as whole seconds in unsigned 16-bit values, rounded
                    ' half to even like the battery times.
                    writer.Write(CUShort(input.TBC.TotalSeconds))
                    writer.Write(CUShort(input.TBB.TotalSeconds))
                End Using
            End Using

            ' The command revision is fixed at 1 here, whatever the revision argument was.
            Return Context.BuildCommand(RcpCommand.WriteInput, 1, commonBytes)

        End Function

        Private Function WriteTorqueBattery(torque As ParameterInfo.TorqueBattery, revision As Byte) As Byte()

            Dim size As Integer
            Select Case revision
                ' Each later revision keeps the earlier field order and reserves room for the
                ' fields appended under the revision checks below: 63, then 72, then 75 bytes.
                Case 1 : size = 63
                Case 2 : size = 72
                Case 3 : size = 75
            End Select

            Dim commonBytes As Byte() = CreateBufferWithFinalString(size, _parameter.Name, 25)

            Using stream As New IO.MemoryStream(commonBytes)
                Using writer As New IO.BinaryWriter(stream)

                    ' Common data
                    WriteSocketCommonData(writer)

                    ' The byte-sized time fields that follow are tenths of a second; for example,
                    ' a 0.3 s soft start becomes 3.
                    writer.Write(torque.NoLoadSpeed)
                    writer.Write(CByte(torque.RetighteningPrevention.TotalSeconds * 10))
                    writer.Write(CByte(torque.SoftStartDuration.TotalSeconds * 10))
                    writer.Write(CByte(torque.SnugTorqueDetectionDelay.TotalSeconds * 10))
                    writer.Write(CByte(torque.RundownErrorDetection.TotalSeconds * 10))
                    writer.Write(torque.MotorSpeedImpacting)
                    ' Torques are scaled by 10 into unsigned 32-bit values, so 12.34 becomes 123
                    ' after rounding; a negative torque cannot convert.
                    writer.Write(CUInt(torque.ShutoffTorque * 10))
                    writer.Write(CUInt(torque.TorqueMax * 10))
                    writer.Write(CUInt(torque.TorqueMin * 10))
                    writer.Write(torque.RundownAngleMax)
                    writer.Write(torque.AngleMax)
                    writer.Write(torque.RundownAngleMin)
                    writer.Write(torque.AngleMin)
                    ' The multiplier is scaled by 100 into an unsigned 16-bit value, so 1.05
                    ' becomes 105.
                    writer.Write(CUShort(torque.TorqueMultiplier * 100))
                    ' The offset uses a signed 32-bit value, so negative offsets survive: -0.25
                    ' becomes -25.
                    writer.Write(CInt(torque.TorqueOffset * 100))
                    writer.Write(torque.ShutoffImpacts)
                    writer.Write(torque.FunctionFlag)
                    writer.Write(CByte(torque.Unit))
                    ' SnugDT is also scaled by 100, into an unsigned 32-bit value.
                    writer.Write(CUInt(torque.SnugDT * 100))
                    writer.Write(torque.SnugAngle)
                    writer.Write(CByte(torque.SeatingDetection))
                    writer.Write(CByte(torque.SendGraph))

                    ' Revision 2 appends the rehit time, in tenths of a second, and the two rehit
                    ' angles.
                    If revision >= 2 Then
                        writer.Write(CByte(torque.RehitTime.TotalSeconds * 10))
                        writer.Write(torque.RehitRundownAngle)
                        writer.Write(torque.RehitTotalAngle)
                    End If

                    ' Revision 3 appends a second function flag, the snug torque detection level
                    ' and the socket length after the revision-2 fields.
                    If revision >= 3 Then
                        writer.Write(torque.FunctionFlag2)
                        writer.Write(torque.SnugTorqueDetectionLevel)
                        writer.Write(CByte(torque.SocketLength))
                    End If
                End Using
            End Using

            ' Returns the bare payload, as WriteBattery does; SendRevisedCommand receives it
            ' through the builder list in Execute.
            Return commonBytes

        End Function

        Private Function WriteHST(hst As ParameterInfo.HST, revision As Byte) As Byte()

            ' WRITE_HST (0x73) command content
            '       BYTE PA_N                      0-34                   -                           
            '       BYTE SOCKET_NO                 0-9                   -   
            '       BYTE tool parameter                       0-4                   -                   0:NO, 1:SBT 2:SBT2,3:ET,  4:IS
            '       BYTE REV_ON                    1                   -
            '       BYTE SEND_GRAPH                0-2                   -                  0:OFF, 2:ON
            '     byte 1 Operator_ID_No	            0~11                -
            '     byte 1 Ending_String [25]	        String name Printable	-
            '     byte 1 Reserved [3]	            0~11                -
            Dim size As Integer
            ' Revision 1 reserves 10 bytes for the socket header and the three HST fields; Execute
            ' always requests revision 1.
            If revision = 1 Then size = 10
            Dim commonBytes As Byte() = CreateBufferWithFinalString(size, _parameter.Name, 25)

            Using stream As New IO.MemoryStream(commonBytes)
                Using writer As New IO.BinaryWriter(stream)

                    ' Common data
                    WriteSocketCommonData(writer)

                    writer.Write(hst.ToolParameter)
                    ' Reverse is narrowed to a byte, while ToolParameter and SendGraph are written
                    ' with their model types.
                    writer.Write(CByte(hst.Reverse))
                    writer.Write(hst.SendGraph)
                End Using
            End Using

            ' Built as a WriteHst command with the revision fixed at 1.
            Return Context.BuildCommand(RcpCommand.WriteHst, 1, commonBytes)

        End Function

        ''' <summary>
        ''' Header for the revision-1 battery and WriteNone layouts: parameter number, item options,
        ''' tool number, a zero byte, then the batch. The number is narrowed with CByte, so it must
        ''' fit 0 to 255.
        ''' </summary>
        Private Sub WriteNonSocketCommonData(writer As IO.BinaryWriter)
            writer.Write(CByte(_parameter.Number))
            ' The first option flag is the inverse of LockOnBatch, and the next two are always
            ' False. They go to WriteItemOptions with Noks and HasSubItemChanges.
            writer.Write(WriteItemOptions(Not _parameter.LockOnBatch, False, False, _parameter.Noks, _parameter.HasSubItemChanges))
            writer.Write(CByte(NamedModelBase.NumberIfNotNull(_parameter.Tool)))
            writer.Write(CByte(0))
            writer.Write(_parameter.Batch)
        End Sub

        ''' <summary>
        ''' The same header as WriteNonSocketCommonData, with the socket value and another zero byte
        ''' inserted before the batch. It is used by every layout except revision-1 battery and
        ''' WriteNone, so edits to the shared leading fields belong in both subs.
        ''' </summary>
        Private Sub WriteSocketCommonData(writer As IO.BinaryWriter)
            writer.Write(CByte(_parameter.Number))
            writer.Write(WriteItemOptions(Not _parameter.LockOnBatch, False, False, _parameter.Noks, _parameter.HasSubItemChanges))
            writer.Write(CByte(NamedModelBase.NumberIfNotNull(_parameter.Tool)))
            writer.Write(CByte(0))
            writer.Write(_parameter.Socket)
            writer.Write(CByte(0))
            writer.Write(_parameter.Batch)
        End Sub

    End Class
End Namespace
