' Reads one numbered parameter from a device and decodes the binary reply into a Parameter.
' Execute sends a read command with a payload that depends on the revision. A normal reply is
' decoded by ParseAnyResponse. An error reply whose byte 7 is 1 triggers a second,
' battery-specific read, which ParseBatteryResponse decodes. Both decoders walk one BinaryReader
' through a common header, then the kind-specific fields chosen through Info.Match, and read the
' name separately at a fixed absolute offset. The progress callback receives the result after each
' attempt, even when nothing could be decoded.
Imports System.Threading
Imports ZenroRo.Extensions
Imports ZenroRo.Reactive.Communication
Imports System.IO
Imports WELVANEX.Configurator.Model

Namespace RCP
    Friend NotInheritable Class ReadParameterOperation
        Inherits RcpOperation(Of Parameter)
        ''' <summary>
        ''' Parameter number; it is sent as one byte, so CByte raises OverflowException for values
        ''' outside 0–255 when integer overflow checks are on.
        ''' </summary>
        Private ReadOnly _number As Integer
        ''' <summary>
        ''' Source that a tool index in the reply header is mapped to.
        ''' </summary>
        Private ReadOnly _tools As Model.IToolsSource

        Public Sub New(context As RcpDeviceContext, number As Integer, tools As Model.IToolsSource)
            MyBase.New(context)

            If tools Is Nothing Then Throw New ArgumentNullException(NameOf(tools))

            _number = number
            _tools = tools
        End Sub

        ''' <summary>
        ''' Codes 129 and 130 return Accept instead of Throw, so Execute's continuation can inspect
        ''' an error reply through IsErrorResponse and byte 7. Every other code returns Throw.
        ''' </summary>
        Protected Overrides Function ProcessRcpError(command As RcpCommand, revision As Byte, code As Byte, data As Byte()) As ErrorHandling

            Select Case code
                Case 129, 130
                    Return ErrorHandling.Accept
                Case Else
                    Return ErrorHandling.Throw
            End Select
        End Function

        Protected Overrides Function Execute(methods As IProtocolOperationMethods, cancellationToken As CancellationToken, progress As Action(Of Parameter)) As Task
            ' Starts as Parameter(_number, 0), so progress still gets a numbered result when no
            ' reply can be decoded.
            Dim result = New Parameter(_number, 0)
            ' The context gets one payload builder per revision 1–3; which builder it uses is
            ' decided inside SendRevisedCommand.
            Return Context.SendRevisedCommand(methods,
                                   cancellationToken,
                                   RcpCommand.ReadParameter,
                                   {
                                       Function() BuildAnyData(1),
                                       Function() BuildAnyData(2),
                                       Function() BuildAnyData(3)
                                   }).
                Then(
                Function(resp)
                    ' Three outcomes: a normal reply is decoded here; an error reply with byte 7
                    ' equal to 1 goes to the battery read; any other error reply reports the
                    ' result undecoded.
                    If Not IsErrorResponse(resp) Then
                        ' Got reply from a ParamX command.
                        ParseAnyResponse(result, resp)
                    ElseIf resp(7) = 1 Then
                        ' Got error from a ParamX command and that is because parameter is a battery parameter. Send a ParamB command.
                        Return methods.SendCommand(Context.BuildCommand(RcpCommand.ReadBatteryParameter,
                                                                        {CByte(_number)}), cancellationToken).ContinueWith(
                            Sub(t)
                                ' A faulted battery read rethrows its AggregateException, so
                                ' progress is not called. Because of NotOnCanceled, this
                                ' continuation does not run at all when the read is canceled.
                                If t.IsFaulted Then Throw t.Exception
                                If Not IsErrorResponse(t.Result) Then
                                    ParseBatteryResponse(result, t.Result)
                                End If
                                ' In the battery path this is the only progress call, because the
                                ' Return above skips the one after the If block.
                                progress(result)
                            End Sub,
                            TaskContinuationOptions.NotOnCanceled
                            )

                    End If

                    progress(result)
                    Return resp.Return
                End Function
                )
        End Function

        ''' <summary>
        ''' Each revision appends two bytes to the payload of the one before it: revision 1 has 5
        ''' bytes, revision 2 has 7 and revision 3 has 9. Any revision outside 1–3 throws.
        ''' </summary>
        Private Function BuildAnyData(revision As Integer) As Byte()
            Select Case revision
                Case 1
                    ' Number
                    ' Reserved
                    ' Reserved
                    ' Reserved
                    ' Bitfield
                    Return {CByte(_number), 0, 0, 0, 2}
                Case 2
                    Return {CByte(_number), 0, 0, 0, 2, 1, 1}
                Case 3
                    Return {CByte(_number), 0, 0, 0, 2, 1, 1, 3, 1}
                Case Else
                    Throw New ArgumentOutOfRangeException(NameOf(revision), "Revision must be 3 or less.")
            End Select
        End Function

        ''' <summary>
        ''' Byte 0 of the command data is the tool kind and byte 1 is the response revision; both
        ''' decide how far the header runs and where the name starts.
        ''' </summary>
        Private Sub ParseAnyResponse(param As Parameter, response As Byte())
            Dim commandData = RcpDeviceContext.ExtractCommandData(response)
            Using ms = New MemoryStream(commandData), reader As New BinaryReader(ms)
                Dim [type] = CType(reader.ReadByte(), ToolType)
                Dim responseRevision = reader.ReadByte()
                ParseCommon(param, commandData, reader, [type], responseRevision)

                ' Match runs the handler for Info's kind, and that handler keeps reading where the
                ' header stopped. The name is read by absolute offset and does not move the
                ' reader.
                param.Info.Match(Sub(b) ParseBattery(b, reader),
                                 Sub(s) ParseSmart(s, reader),
                                 Sub() Throw New ArgumentException("No matching tool for command response."),
                                 Sub(i) ParseInput(i, reader),
                                 Sub(t) ParseTorque(t, reader, responseRevision),
                                 Sub(h) ParseHST(h, reader))
            End Using

        End Sub

        ''' <summary>
        ''' The battery reply has no kind or revision bytes. It starts directly with the 5-byte
        ''' common header, its name starts at offset 10, and only battery info is accepted.
        ''' </summary>
        Private Sub ParseBatteryResponse(param As Parameter, response As Byte())
            Dim commandData = RcpDeviceContext.ExtractCommandData(response)
            Using ms = New MemoryStream(commandData), reader As New BinaryReader(ms)
                ParseCommon(param, reader)
                param.Name = RcpDeviceContext.ReadFinalString(commandData, 10, 25)

                param.Info.Match(Sub(b) ParseBattery(b, reader),
                                 Sub(s) Throw New ArgumentException("Invalid tool type in comand response."),
                                 Sub() Throw New ArgumentException("No matching tool for command response."),
                                 Sub(i) Throw New ArgumentException("Invalid tool type in comand response."),
                                 Sub(t) Throw New ArgumentException("Invalid tool type in comand response."),
                                 Sub(h) Throw New ArgumentException("Invalid tool type in comand response."))
            End Using
        End Sub

        ''' <summary>
        ''' The name offset equals the number of bytes before it. For torque revision 1 that is 2
        ''' (kind, revision) + 7 (header with socket) + 56 torque bytes = 65; revision 2 adds 9
        ''' bytes (74) and revision 3 adds 3 more (77). An unmatched kind reads no header and sets
        ''' no name.
        ''' </summary>
        Private Sub ParseCommon(param As Parameter, data As Byte(), reader As BinaryReader, [type] As ToolType, responseRevision As Byte)
            Select Case [type]
                Case ToolType.Battery
                    If responseRevision > 1 Then
                        ParseCommonWithSocket(param, reader)
                        param.Name = RcpDeviceContext.ReadFinalString(data, 14, 25)
                    Else
                        ParseCommon(param, reader)
                        param.Name = RcpDeviceContext.ReadFinalString(data, 12, 25)
                    End If
                Case ToolType.SmartBattery
                    ParseCommonWithSocket(param, reader)
                    param.Name = RcpDeviceContext.ReadFinalString(data, 19, 25)
                Case ToolType.Input
                    ParseCommonWithSocket(param, reader)
                    param.Name = RcpDeviceContext.ReadFinalString(data, 13, 25)
                Case ToolType.TorqueBattery
                    ParseCommonWithSocket(param, reader)
                    Dim offset As Integer
                    Select Case responseRevision
                        Case 1
                            offset = 65
                        Case 2
                            offset = 74
                        Case 3
                            offset = 77
                        Case Else
                            Throw New InvalidOperationException("Invalid response revision.")
                    End Select
                    param.Name = RcpDeviceContext.ReadFinalString(data, offset, 25)
                Case ToolType.HST
                    ParseCommonWithSocket(param, reader)
                    param.Name = RcpDeviceContext.ReadFinalString(data, 12, 25)
            End Select
        End Sub

        ''' <summary>
        ''' Reads 5 bytes: one skipped byte, flags, tool index, another skipped byte, and batch.
        ''' </summary>
        Private Sub ParseCommon(param As Parameter, reader As BinaryReader)
            reader.ReadByte()
            ' Flags example: 25 (binary 00011001) gives LockOnBatch False because bit 0 is set,
            ' Noks 3 from bits 3–4, and HasSubItemChanges False because bit 7 is clear.
            Dim flags = reader.ReadByte()
            param.LockOnBatch = (flags And 1) = 0
            param.Noks = CType((flags >> 3) And 3, NokHandling)
            param.HasSubItemChanges = (flags And 128) <> 0
            Dim toolIndex = reader.ReadByte()
            ' Index 0 and indices beyond both ranges mean no tool. Indices 1 to NumberOfTools are
            ' 1-based into Tools; the next NumberOfInputTools indices map into InputTools, so
            ' NumberOfTools + 1 selects InputTools(0).
            If toolIndex = 0 Then
                param.Tool = Nothing
            ElseIf toolIndex <= Model.Device.NumberOfTools Then
                param.Tool = _tools.Tools(toolIndex - 1)
            ElseIf toolIndex <= Model.Device.NumberOfTools + Model.Device.NumberOfInputTools Then
                param.Tool = _tools.InputTools(toolIndex - Model.Device.NumberOfTools - 1)
            Else
                param.Tool = Nothing
            End If
            reader.ReadByte()
            param.Batch = reader.ReadByte()
        End Sub

        ''' <summary>
        ''' Here the fifth header byte is a socket and not the batch. It is moved to Socket, then
        ''' one byte is skipped and the real batch is read, for 7 bytes in total.
        ''' </summary>
        Private Sub ParseCommonWithSocket(param As Parameter, reader As BinaryReader)
            ParseCommon(param, reader)
            param.Socket = param.Batch
            reader.ReadByte()
            param.Batch = reader.ReadByte()
        End Sub

        Private Sub ParseBattery(info As ParameterInfo.Battery, reader As BinaryReader)
            ' BinaryReader reads little-endian, so the bytes 2C 01 give 300 seconds.
            info.TimeBetweenCycles = TimeSpan.FromSeconds(reader.ReadUInt16())
            info.TimeBetweenBatches = TimeSpan.FromSeconds(reader.ReadUInt16())
        End Sub

        Private Sub ParseSmart(info As ParameterInfo.SmartBattery, reader As BinaryReader)
            info.CrossThreadReduction = reader.ReadByte()
            info.Buzzer = CType(reader.ReadByte(), Model.BatteryBuzzer)
            ' Durations in this block are tenths of a second, so 25 gives 2.5 s.
            info.RundownErrorDetection = TimeSpan.FromSeconds(reader.ReadByte() / 10R)
            info.Speed = reader.ReadByte()
            info.Level = reader.ReadByte()
            info.TorqueSetting = reader.ReadByte()
            info.Led = CType(reader.ReadByte(), Model.LedSetting)
            info.MinRundownTime = TimeSpan.FromSeconds(reader.ReadByte() / 10.0R)
            Dim data As Byte = reader.ReadByte
            ' Raw values 11 to 30 are turned into 0 before the cast; values 0–10 and values above
            ' 30 pass through unchanged.
            If data > 10 AndAlso data <= 30 Then data = 0
            info.RetighteningPrevention = CType(data, Model.RetighteningPrevention)
            info.SocketExtensionMode = CType(reader.ReadByte(), Model.SocketExtension)
        End Sub

        ''' <summary>
        ''' Same layout as ParseBattery: two little-endian UInt16 values in whole seconds.
        ''' </summary>
        Private Sub ParseInput(info As ParameterInfo.Input, reader As BinaryReader)
            info.TBC = TimeSpan.FromSeconds(reader.ReadUInt16())
            info.TBB = TimeSpan.FromSeconds(reader.ReadUInt16())
        End Sub

        ''' <summary>
        ''' Revision 1 reads a fixed 56 bytes; revision 2 or higher adds 9 bytes, and revision 3 or
        ''' higher adds another 3. Any change here shifts the name offsets in ParseCommon.
        ''' </summary>
        Private Sub ParseTorque(info As ParameterInfo.TorqueBattery, reader As BinaryReader, revision As Byte)
            info.NoLoadSpeed = reader.ReadUInt16()
            info.RetighteningPrevention = TimeSpan.FromSeconds(reader.ReadByte / 10.0R)
            info.SoftStartDuration = TimeSpan.FromSeconds(reader.ReadByte / 10.0R)
            info.SnugTorqueDetectionDelay = TimeSpan.FromSeconds(reader.ReadByte / 10.0R)
            info.RundownErrorDetection = TimeSpan.FromSeconds(reader.ReadByte / 10.0R)
            info.MotorSpeedImpacting = reader.ReadUInt16()

            ' Torques arrive as tenths on the wire, so 125 gives 12.5. The three values are held
            ' in locals and assigned only after Unit has been set.
            Dim shutoffTorque = Decimal.Divide(New Decimal(reader.ReadUInt32()), New Decimal(10))
            Dim torqueMax = Decimal.Divide(New Decimal(reader.ReadUInt32()), New Decimal(10))
            Dim torqueMin = Decimal.Divide(New Decimal(reader.ReadUInt32()), New Decimal(10))

            info.RundownAngleMax = reader.ReadUInt32()
            info.AngleMax = reader.ReadUInt32()
            info.RundownAngleMin = reader.ReadUInt32()
            info.AngleMin = reader.ReadUInt32()

            ' Multiplier and offset are hundredths; the offset is signed, so -250 gives -2.5.
            info.TorqueMultiplier = Decimal.Divide(New Decimal(CInt(reader.ReadUInt16())), New Decimal(100))
            info.TorqueOffset = Decimal.Divide(New Decimal(reader.ReadInt32()), New Decimal(100))

            info.ShutoffImpacts = reader.ReadUInt16()
            info.FunctionFlag = reader.ReadByte()
            info.Unit = CType(reader.ReadByte(), Model.TorqueUnit)

            info.ShutoffTorque = shutoffTorque
            info.TorqueMax = torqueMax
            info.TorqueMin = torqueMin

            info.SnugDT = Decimal.Divide(New Decimal(reader.ReadUInt32()), New Decimal(100))
            info.SnugAngle = reader.ReadUInt32()
            info.SeatingDetection = CType(reader.ReadByte(), Model.SeatingDetection)
            info.SendGraph = CType(reader.ReadByte(), Model.SendGraph)

            ' These fields exist only from response revision 2 onward; for older replies they keep
            ' whatever values they already had.
            If revision >= 2 Then
                info.RehitTime = TimeSpan.FromSeconds(reader.ReadByte / 10.0R)
                info.RehitRundownAngle = reader.ReadUInt32()
                info.RehitTotalAngle = reader.ReadUInt32()
            End If

            If revision >= 3 Then
                info.FunctionFlag2 = reader.ReadByte()
                info.SnugTorqueDetectionLevel = reader.ReadByte()
                info.SocketLength = CType(reader.ReadByte(), Model.SocketLength)
            End If
        End Sub

        ''' <summary>
        ''' Reads three single bytes; nothing follows them before the name at offset 12.
        ''' </summary>
        Private Sub ParseHST(info As ParameterInfo.HST, reader As BinaryReader)
            info.ToolParameter = reader.ReadByte()
            info.Reverse = CType(reader.ReadByte(), Model.ReverseMode)
            info.SendGraph = reader.ReadByte()
        End Sub
    End Class
End Namespace
