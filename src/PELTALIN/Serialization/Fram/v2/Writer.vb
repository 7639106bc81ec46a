' Serializes configuration model objects into fixed-size byte blocks and appends each block to the
' writable stream given at construction. Each public method fills a zero-initialized buffer at
' fixed byte offsets. Most blocks then go through WriteChunk, which stamps the current date into
' the last 8 bytes and then hands off to WriteDatelessChunk, which fills the checksum and writes.
' The counter blocks skip the date stamp. Machine names and the all-zero blocks for null tools,
' parameters and jobs are written raw, with neither date nor checksum. The stream is the only
' shared state, so block order is whatever order the caller makes the calls in.
Imports WELVANEX.Configurator.PELTALIN.Model
Imports WELVANEX.Configurator.Model
Imports System.IO
Imports ZenroRo

Namespace PELTALIN.Serialization.Fram.v2
 ''' <summary>
 ''' Contains methods to write a full configuration to the controller as well
 ''' as write individual parameters, jobs etc..
 ''' </summary>
 Friend NotInheritable Class Writer
  ''' <summary>
  ''' Every write appends at the stream's current position, so consecutive calls produce consecutive
  ''' blocks.
  ''' </summary>
  Private ReadOnly _stream As Stream

  ''' <summary>
  ''' Initializes a new instance of the <see cref="Writer"/> class.
  ''' </summary>
  ''' <param name="stream">The <see cref="Stream"/> to write data to.</param>
  Public Sub New(stream As Stream)
   ' Both checks run up front so every later write can assume a non-null, writable stream.
   If stream Is Nothing Then Throw New ArgumentNullException(NameOf(stream))
   If Not stream.CanWrite Then Throw New ArgumentException("Stream must be writable.", NameOf(stream))
   _stream = stream
  End Sub

  ''' <summary>
  ''' Writes the shared counters in <paramref name="counters"/> to the stream.
  ''' </summary>
  Public Sub WriteSharedCounters(counters As IList(Of UInteger))
   If counters Is Nothing Then Throw New ArgumentNullException(NameOf(counters))
   ' Sixteen 4-byte counters fill bytes 0–63; the rest of the 128-byte block stays zero apart from
   ' what FillChecksum sets.
   Dim buffer = New Byte(127) {}
   For i = 0 To 15
    Dim value As UInteger
    ' Missing counters are written as zero and entries past the sixteenth are ignored, e.g. a list
    ' of 3 leaves slots 3–15 zero.
    If i < counters.Count Then
     value = counters(i)
    Else
     value = 0
    End If
    ' BitConverter.GetBytes emits the value in the machine's native byte order, 4 bytes per
    ' counter at offset i*4.
    Array.Copy(BitConverter.GetBytes(value), 0, buffer, i * 4, 4)
   Next

   WriteDatelessChunk(buffer)
  End Sub

  ''' <summary>
  ''' Writes all operation counters to the stream.
  ''' </summary>
  Public Sub WriteOperationCounters()
   ' No counter values are filled in, so all 256 bytes go out as zero except what FillChecksum
   ' sets.
   Dim buffer = New Byte(255) {}

   WriteDatelessChunk(buffer)
  End Sub

  Public Sub WritePfcsMachineNames(pfcs As PELTALIN.Model.PfcsSettings)
   ' The 640 bytes are four 160-byte interface sections, each holding 40 four-byte names.
   Dim buffer = New Byte(639) {}

   WriteMachineNames(buffer, 0, pfcs.Interface1Names)
   WriteMachineNames(buffer, 160, pfcs.Interface2Names)
   WriteMachineNames(buffer, 320, pfcs.Interface3Names)
   WriteMachineNames(buffer, 480, pfcs.Interface4Names)

   _stream.Write(buffer, 0, buffer.Length)
  End Sub

  Private Sub WriteMachineNames(buffer As Byte(), start As Integer, names As IList(Of String))
   ' Each list needs at least 40 non-null entries; short names are space-padded to 4, e.g. "AB"
   ' becomes "AB  ".
   For i = 0 To 39
    BitConverter2.WriteString(buffer, start + i * 4, names(i).PadRight(4, " "c), 4)
   Next
  End Sub

  ''' <summary>
  ''' Writes all settings starting from qualifier name to profinet enabled.
  ''' </summary>
  Public Sub WriteSettings(qualifier As QualifierSettings, acop As AcopSettings, eip As EipSettings,
                           toolsNet As PELTALIN.Model.ToolsNetSettings, pfcs As PELTALIN.Model.PfcsSettings, profinet As ProfinetSettings)
   ' The sections sit at fixed offsets: qualifier at 0, ACOP at 128, EIP at 192, ToolsNet at 256,
   ' PFCS at 320 and Profinet at 384; WriteChunk puts the date at 888.
   Dim buffer = New Byte(895) {}

   BitConverter2.WriteString(buffer, 0, If(qualifier.Name, ""), 25)
   BitConverter2.WriteString(buffer, 25, If(qualifier.Password, ""), 10)
   ' A channel of 0 is stored as 1, so the byte is never zero.
   buffer(35) = If(qualifier.XbeeChannel = 0, CByte(1), qualifier.XbeeChannel)

   ' Each option sets one bit, e.g. BeepOnBatch plus BeepOnCycle gives 1 Or 4 = 5.
   Dim flags As Byte = 0
   If qualifier.BeepOnBatch Then flags = flags Or 1
   If qualifier.BeepOnReject Then flags = flags Or 2
   If qualifier.BeepOnCycle Then flags = flags Or 4
   buffer(36) = flags

   buffer(37) = qualifier.Volume
   ' Timeouts are stored as 16-bit milliseconds, so they must lie within 0–65535 ms; for example,
   ' 1.5 s is stored as 1500.
   BitConverter2.WriteUInt16(buffer, 38, CUShort(qualifier.BatchTimeout.TotalMilliseconds))
   BitConverter2.WriteUInt16(buffer, 40, CUShort(qualifier.CycleTimeout.TotalMilliseconds))
   BitConverter2.WriteUInt16(buffer, 42, CUShort(qualifier.RejectTimeout.TotalMilliseconds))
   BitConverter2.WriteIp(buffer, 44, qualifier.IpAddress)
   BitConverter2.WriteIp(buffer, 48, qualifier.SubnetMask)
   BitConverter2.WriteIp(buffer, 52, qualifier.Gateway)
   buffer(56) = CByte(qualifier.BarCodeBaudRate)

   flags = 0
   If qualifier.UseDhcp Then flags = flags Or 1
   If qualifier.RequireVinToStart Then flags = flags Or 2
   If qualifier.ClearVinOnComplete Then flags = flags Or 4
   If qualifier.BypassVerificationInputs Then flags = flags Or 8
   ' Bits 16 and 32 of this byte are never set.
   If qualifier.LockOperationInProgress Then flags = flags Or 64
   buffer(57) = flags

   buffer(58) = qualifier.RadioTransmitCount
   buffer(59) = qualifier.RadioBufferSize
   buffer(60) = CByte(qualifier.Noks)
   buffer(61) = CByte(qualifier.BatchResetButton)
   buffer(62) = CByte(qualifier.SerialPrintFormat)
   buffer(63) = qualifier.StartupType
   buffer(64) = qualifier.StartupNumber

   flags = 0
   If qualifier.AllowDefaultOffsets Then flags = flags Or 1
   buffer(65) = flags

   ' The 64-bit print-field mask starts at 72, leaving bytes 66–71 zero.
   BitConverter2.WriteUInt64(buffer, 72, CULng(qualifier.SerialPrintFields))

   ' ACOP timings are stored in whole seconds as 16-bit values.
   BitConverter2.WriteUInt16(buffer, 128, CUShort(acop.KeepAlive.TotalSeconds))
   BitConverter2.WriteUInt16(buffer, 130, CUShort(acop.AckTimeout.TotalSeconds))
   BitConverter2.WriteUInt16(buffer, 132, acop.Port)
   BitConverter2.WriteUInt16(buffer, 134, acop.CellId)
   buffer(136) = acop.ChannelId
   buffer(137) = acop.Retries
   BitConverter2.WriteBool(buffer, 138, acop.OPCommandsEnabled)
   BitConverter2.WriteBool(buffer, 139, acop.TransmitRejects)
   buffer(140) = CByte(acop.ProtocolType)

   BitConverter2.WriteUInt16(buffer, 192, eip.Port)

   BitConverter2.WriteIp(buffer, 256, toolsNet.PimAddress)
   BitConverter2.WriteUInt16(buffer, 260, toolsNet.PimPort)
   BitConverter2.WriteUInt16(buffer, 262, CUShort(toolsNet.PimRetryInterval.TotalSeconds))
   BitConverter2.WriteUInt16(buffer, 264, CUShort(toolsNet.ResultTimeout.TotalSeconds))
   BitConverter2.WriteUInt16(buffer, 266, CUShort(toolsNet.KeepAlive.TotalSeconds))
   BitConverter2.WriteUInt32(buffer, 268, toolsNet.SystemType)
   ' SystemNumbers and StationNumbers each need at least four entries; they fill bytes 272–287 and
   ' 288–303.
   For i = 0 To 3
    BitConverter2.WriteUInt32(buffer, 272 + i * 4, toolsNet.SystemNumbers(i))
   Next

   For i = 0 To 3
    BitConverter2.WriteUInt32(buffer, 288 + i * 4, toolsNet.StationNumbers(i))
   Next

   buffer(304) = toolsNet.Retries
   flags = 0
   ' Bit i is set when interface i is enabled, e.g. {True, False, True, False} gives 5.
   If toolsNet.Enabled(0) Then flags = flags Or 1
   If toolsNet.Enabled(1) Then flags = flags Or 2
   If toolsNet.Enabled(2) Then flags = flags Or 4
   If toolsNet.Enabled(3) Then flags = flags Or 8
   buffer(305) = flags

   BitConverter2.WriteIp(buffer, 320, pfcs.ServerAddress)
   ' Four tables are interleaved by index, e.g. for i = 1 the ports land at 326 and 334 and the
   ' names at 344 and 360.
   For i = 0 To 3
    BitConverter2.WriteUInt16(buffer, 324 + 2 * i, pfcs.SolicitedPorts(i))
    BitConverter2.WriteUInt16(buffer, 332 + 2 * i, pfcs.UnsolicitedPorts(i))
    BitConverter2.WriteString(buffer, 340 + 4 * i, pfcs.SolicitedMachineNames(i).PadRight(4, " "c), 4)
    BitConverter2.WriteString(buffer, 356 + 4 * i, pfcs.UnsolicitedMachineNames(i).PadRight(4, " "c), 4)
   Next

   BitConverter2.WriteUInt16(buffer, 372, CUShort(pfcs.AckTimeout.TotalSeconds))
   BitConverter2.WriteUInt16(buffer, 374, CUShort(pfcs.KeepAlive.TotalSeconds))
   buffer(376) = pfcs.Retries
   BitConverter2.WriteInterfaceFlags(buffer, 377, pfcs.SolicitedEnabled)
   BitConverter2.WriteInterfaceFlags(buffer, 378, pfcs.UnsolicitedEnabled)
   BitConverter2.WriteInterfaceFlags(buffer, 379, pfcs.SolicitedAuto)
   BitConverter2.WriteInterfaceFlags(buffer, 380, pfcs.UnsolicitedAuto)
   BitConverter2.WriteInterfaceFlags(buffer, 381, pfcs.StoreResultsAcrossDowntime)
   BitConverter2.WriteInterfaceFlags(buffer, 382, pfcs.SingleSolicitedName)

   flags = 0
   If profinet.Enabled Then flags = flags Or 1
   buffer(384) = flags

   ' These two fixed bytes sit just before the 8-byte date area that starts at 888.
   buffer(886) = 2
   buffer(887) = 19

   WriteChunk(buffer)
  End Sub

  ''' <summary>
  ''' Writes a tool to the appropriate position without modifying any of the following tool data in the controller.
  ''' </summary>
  Public Sub WriteTool(tool As Tool)
   Dim buffer = New Byte(127) {}

   ' A null tool writes 128 zero bytes, without a checksum or date, which blanks that tool slot.
   If tool Is Nothing Then
    _stream.Write(buffer, 0, buffer.Length)
    Return
   End If

   buffer(0) = CByte(tool.Type)
   ' Only the low 16 bits of the address are kept, e.g. &H12345 is stored as &H2345.
   BitConverter2.WriteUInt16(buffer, 1, CUShort(tool.Address And 65535UL))
   BitConverter2.WriteString(buffer, 3, tool.Name, 25)
   BitConverter2.WriteString(buffer, 28, tool.SerialNumber, 14)
   ' The offsets give each date 7 bytes, at 42–48 and 49–55.
   BitConverter2.WriteDate(buffer, 42, tool.LastCalibrationDate)
   BitConverter2.WriteDate(buffer, 49, tool.NextCalibrationDate)
   buffer(56) = tool.MaintenanceInterval
   buffer(57) = CByte(tool.Version.Major)
   buffer(58) = CByte(tool.Version.Minor)
   buffer(59) = CByte(tool.MaintenanceOptions)
   BitConverter2.WriteUInt32(buffer, 60, tool.LastPmCycleCount)
   BitConverter2.WriteUInt32(buffer, 64, tool.CyclesBetweenPm)
   buffer(68) = CByte(tool.Operator)
   BitConverter2.WriteString(buffer, 72, tool.Model, 4)

   WriteChunk(buffer)
  End Sub

  ''' <summary>
  ''' Writes a parameter to the appropriate position without modifying any of the following parameter data in the controller.
  ''' </summary>
  Public Sub WriteParameter(parameter As Parameter)
   Dim buffer = New Byte(127) {}

   If parameter Is Nothing Then
    _stream.Write(buffer, 0, buffer.Length)
    Return
   End If

   buffer(0) = CByte(NamedModelBase.NumberIfNotNull(parameter.Tool))
   buffer(1) = 0 ' Reserved
   BitConverter2.WriteString(buffer, 2, parameter.Name, 25)
   buffer(27) = parameter.Batch

   ' Bit 0 is set when the parameter is not locked on batch, Noks is shifted into bit 3 and above,
   ' and bit 7 marks sub-item changes, e.g. unlocked with Noks 2 and changes gives 1 Or 16 Or 128
   ' = 145.
   Dim flags = 0
   If Not parameter.LockOnBatch Then flags = flags Or 1
   flags = flags Or (CInt(parameter.Noks) << 3)
   If parameter.HasSubItemChanges Then flags = flags Or 128
   buffer(28) = CByte(flags)

   ' Exactly one branch runs, chosen by the info variant, and each branch lays its own fields out
   ' from offset 29. The lambdas must stay in the order Match expects. The trigger branch writes
   ' nothing, so its bytes 29 onward stay zero.
   parameter.Info.Match(
    Sub(battery)
     BitConverter2.WriteUInt16(buffer, 29, CUShort(battery.TimeBetweenCycles.TotalSeconds))
     BitConverter2.WriteUInt16(buffer, 31, CUShort(battery.TimeBetweenBatches.TotalSeconds))
    End Sub,
    Sub(smartBattery)
     buffer(29) = smartBattery.CrossThreadReduction
     buffer(30) = CByte(smartBattery.Buzzer)
     ' Durations are stored in tenths of a second in one byte, e.g. 1.5 s becomes 15, so they must
     ' not exceed 25.5 s.
     buffer(31) = CByte(smartBattery.RundownErrorDetection.TotalSeconds * 10)
     buffer(32) = smartBattery.Speed
     buffer(33) = smartBattery.Level
     buffer(34) = smartBattery.TorqueSetting
     buffer(35) = CByte(smartBattery.Led)
     buffer(36) = CByte(smartBattery.MinRundownTime.TotalSeconds * 10)
     buffer(37) = CByte(smartBattery.RetighteningPrevention)
     buffer(38) = CByte(smartBattery.SocketExtensionMode)
    End Sub,
    Sub() ' Trigger
    End Sub, Sub(input)
     BitConverter2.WriteUInt16(buffer, 29, CUShort(input.TBC.TotalSeconds))
     BitConverter2.WriteUInt16(buffer, 31, CUShort(input.TBB.TotalSeconds))
    End Sub, Sub(torqueBattery)
     ' Torque limits are scaled by 10 and the multiplier and offset by 100, e.g. a multiplier of
     ' 1.25 is stored as 125; the offset uses a signed 32-bit field so it can be negative.
     BitConverter2.WriteUInt16(buffer, 29, torqueBattery.NoLoadSpeed)
     buffer(31) = CByte(torqueBattery.RetighteningPrevention.TotalSeconds * 10)
     buffer(32) = CByte(torqueBattery.SoftStartDuration.TotalSeconds * 10)
     buffer(33) = CByte(torqueBattery.SnugTorqueDetectionDelay.TotalSeconds * 10)
     buffer(34) = CByte(torqueBattery.RundownErrorDetection.TotalSeconds * 10)
     BitConverter2.WriteUInt16(buffer, 35, torqueBattery.MotorSpeedImpacting)
     BitConverter2.WriteUInt32(buffer, 37, CUInt(torqueBattery.ShutoffTorque * 10))
     BitConverter2.WriteUInt32(buffer, 41, CUInt(torqueBattery.TorqueMax * 10))
     BitConverter2.WriteUInt32(buffer, 45, CUInt(torqueBattery.TorqueMin * 10))
     BitConverter2.WriteUInt32(buffer, 49, torqueBattery.RundownAngleMax)
     BitConverter2.WriteUInt32(buffer, 53, torqueBattery.AngleMax)
     BitConverter2.WriteUInt32(buffer, 57, torqueBattery.RundownAngleMin)
     BitConverter2.WriteUInt32(buffer, 61, torqueBattery.AngleMin)
     BitConverter2.WriteUInt16(buffer, 65, CUShort(torqueBattery.TorqueMultiplier * 100))
     buffer(67) = torqueBattery.FunctionFlag2
     buffer(68) = CByte(torqueBattery.SocketLength)
     BitConverter2.WriteInt32(buffer, 69, CInt(torqueBattery.TorqueOffset * 100))
     BitConverter2.WriteUInt16(buffer, 73, torqueBattery.ShutoffImpacts)
     buffer(75) = torqueBattery.FunctionFlag
     buffer(76) = CByte(torqueBattery.Unit)
     BitConverter2.WriteUInt32(buffer, 77, CUInt(torqueBattery.SnugDT * 100))
     BitConverter2.WriteUInt32(buffer, 81, torqueBattery.SnugAngle)
     buffer(85) = CByte(torqueBattery.SeatingDetection)
     buffer(86) = CByte(torqueBattery.SendGraph)
     buffer(87) = CByte(torqueBattery.RehitTime.TotalSeconds * 10)
     buffer(88) = torqueBattery.SnugTorqueDetectionLevel
     BitConverter2.WriteUInt32(buffer, 89, torqueBattery.RehitRundownAngle)
     BitConverter2.WriteUInt32(buffer, 93, torqueBattery.RehitTotalAngle)
    End Sub, Sub(hst)
     buffer(29) = hst.ToolParameter
     buffer(30) = CByte(hst.Reverse)
     buffer(31) = hst.SendGraph
     BitConverter2.WriteBool(buffer, 32, hst.AlwaysRejectReverse)
    End Sub)

   ' The socket sits at 118, so every variant's data must end before it; the date stamp then takes
   ' bytes 120–127.
   buffer(118) = parameter.Socket
   buffer(119) = 0 ' Reserved

   WriteChunk(buffer)
  End Sub

  ''' <summary>
  ''' Writes a job to the appropriate position without modifying any of the following job data in the controller.
  ''' </summary>
  Public Sub WriteJob(job As Job)
   Dim buffer = New Byte(255) {}

   ' A null job writes 256 zero bytes, without a checksum or date, which blanks that job slot.
   If job Is Nothing Then
    _stream.Write(buffer, 0, buffer.Length)
    Return
   End If

   BitConverter2.WriteString(buffer, 0, job.Name, 25)

   Dim flags = 0
   ' Bit 0 is inverted as in WriteParameter, bit 1 marks batching on parameter, and Noks and the
   ' change flag use the same positions.
   If Not job.LockOnDone Then flags = flags Or 1
   If job.BatchOnParameter Then flags = flags Or 2
   flags = flags Or (CInt(job.Noks) << 3)
   If job.HasSubItemChanges Then flags = flags Or 128
   buffer(25) = CByte(flags)

   ' Steps take 4 bytes each from offset 27, so the table stays clear of the date stamp at 248
   ' only for up to 55 steps.
   buffer(26) = CByte(job.Steps.Count)
   For stepIndex = 0 To job.Steps.Count - 1
    Dim current = job.Steps(stepIndex)
    buffer(27 + stepIndex * 4) = CByte(NamedModelBase.NumberIfNotNull(current.Item))
    buffer(28 + stepIndex * 4) = current.Batch
    ' Every step is written with its third byte set to 1 regardless of the model.
    buffer(29 + stepIndex * 4) = 1 ' OK Step
    buffer(30 + stepIndex * 4) = 0 ' Reserved
   Next

   WriteChunk(buffer)
  End Sub

  Private Sub WriteChunk(buffer As Byte())
   ' The date is stamped before the checksum is filled, so it is already in place when
   ' FillChecksum runs over the buffer.
   BitConverter2.WriteDate(buffer, buffer.Length - 8, Date.Now)
   WriteDatelessChunk(buffer)
  End Sub

  Private Sub WriteDatelessChunk(buffer As Byte())
   ' The checksum must be filled last, after every field is set, and before the bytes reach the
   ' stream.
   ChecksumHelper.FillChecksum(buffer)
   _stream.Write(buffer, 0, buffer.Length)
  End Sub
 End Class
End Namespace
