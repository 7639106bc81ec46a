' Serializes configuration objects into fixed-size binary records appended to a writable stream:
' counters, settings, tools, parameters, groups, jobs and PFCS names. Each public method fills a
' fresh zeroed buffer at fixed byte offsets with BitConverter2 helpers, so any field it does not
' write stays zero. Most records then pass through WriteChunk, which stamps the current local time
' eight bytes before the end, and then WriteDatelessChunk, which fills in the checksum and writes
' the buffer. The counters record skips the timestamp. A Nothing tool, parameter, group or job is
' written as an all-zero record with no checksum or timestamp, and the stream is the only state,
' so records land in the order the caller invokes the methods.
Imports System.IO
Imports ZenroRo

Namespace Fram.v1_0
    Friend NotInheritable Class Writer
        Private ReadOnly _stream As Stream

        ''' <summary>
        ''' A missing or read-only stream is rejected here, so the failure shows up at construction
        ''' rather than on the first record.
        ''' </summary>
        Public Sub New(stream As Stream)
            If stream Is Nothing Then Throw New ArgumentNullException(NameOf(stream))
            If Not stream.CanWrite Then Throw New ArgumentException("Stream must be writable.", NameOf(stream))
            _stream = stream
        End Sub

        ''' <summary>
        ''' Packs the first 16 counters into a 128-byte record as 4-byte values at offset i * 4; for
        ''' example, counter 3 fills bytes 12 to 15. Entries past the 16th are ignored, and bytes 64
        ''' onward stay zero apart from the checksum.
        ''' </summary>
        Public Sub WriteCounters(counters As IList(Of UInt32))
            If counters Is Nothing Then Throw New ArgumentNullException(NameOf(counters))
            If counters.Count < 16 Then Throw New ArgumentException("At least 16 counters must be provided.", NameOf(counters))
            Dim buffer = New Byte(127) {}

            For i As Integer = 0 To 15
                ' BitConverter.GetBytes follows the host's byte order, which is little-endian on
                ' common platforms.
                Array.Copy(BitConverter.GetBytes(counters(i)), 0, buffer, i * 4, 4)
            Next

            ' Goes straight to WriteDatelessChunk, so no timestamp is placed in bytes 120 to 127
            ' of this record.
            WriteDatelessChunk(buffer)
        End Sub

        ''' <summary>
        ''' Builds the 896-byte settings record with one region per argument: qualifier from byte 0,
        ''' acop from 128, eip at 192, toolsNet from 256, pfcs from 320 and profinet at 384. No
        ''' argument is null-checked, so a Nothing argument throws NullReferenceException at its
        ''' first property access.
        ''' </summary>
        Public Sub WriteSettings(qualifier As Model.QualifierSettings, acop As Model.AcopSettings, eip As Model.EipSettings, toolsNet As Model.ToolsNetSettings, pfcs As Model.PfcsSettings, profinet As Model.ProfinetSettings)
            Dim buffer = New Byte(895) {}
            ' Name and password get 25 and 10 bytes; a Nothing value is written as an empty
            ' string.
            BitConverter2.WriteString(buffer, 0, If(qualifier.Name, ""), 25)
            BitConverter2.WriteString(buffer, 25, If(qualifier.Password, ""), 10)
            ' A channel of 0 is stored as 1, so the record never holds channel 0.
            buffer(35) = If(qualifier.XbeeChannel = CByte(0), 1, qualifier.XbeeChannel)
            ' Bits 0 to 2 of byte 36 are beep on batch, reject and cycle; for example, batch plus
            ' cycle gives 1 Or 4 = 5.
            Dim flags As Byte = 0

            If qualifier.BeepOnBatch Then
                flags = flags Or 1UI
            End If

            If qualifier.BeepOnReject Then flags = flags Or 2UI
            If qualifier.BeepOnCycle Then flags = flags Or 4UI
            buffer(36) = flags
            buffer(37) = qualifier.Volume
            ' Timeouts are stored as whole milliseconds in 16 bits. CUShort rounds and throws
            ' OverflowException when a value rounds outside 0 to 65535, so anything above about
            ' 65.5 s fails.
            BitConverter2.WriteUInt16(buffer, 38, CUShort(qualifier.BatchTimeout.TotalMilliseconds))
            BitConverter2.WriteUInt16(buffer, 40, CUShort(qualifier.CycleTimeout.TotalMilliseconds))
            BitConverter2.WriteUInt16(buffer, 42, CUShort(qualifier.RejectTimeout.TotalMilliseconds))
            BitConverter2.WriteIp(buffer, 44, qualifier.IpAddress)
            BitConverter2.WriteIp(buffer, 48, qualifier.SubnetMask)
            BitConverter2.WriteIp(buffer, 52, qualifier.Gateway)
            buffer(56) = CByte(qualifier.BarCodeBaudRate)
            ' Byte 57 reuses flags: bits 0 to 3 hold DHCP, RequireVinToStart, ClearVinOnComplete
            ' and BypassVerificationInputs, and bit 6 (value 64) holds the lock. Bits 4 and 5 are
            ' left clear.
            flags = 0

            If qualifier.UseDhcp Then
                flags = flags Or 1UI
            End If

            If qualifier.RequireVinToStart Then flags = flags Or 2UI
            If qualifier.ClearVinOnComplete Then flags = flags Or 4UI
            If qualifier.BypassVerificationInputs Then flags = flags Or 8UI
            If qualifier.LockOperationInProgress Then flags = flags Or 64UI
            buffer(57) = flags
            buffer(58) = qualifier.RadioTransmitCount
            buffer(59) = qualifier.RadioBufferSize
            buffer(60) = CByte(qualifier.Noks)
            buffer(61) = CByte(qualifier.BatchResetButton)
            buffer(62) = CByte(qualifier.SerialPrintFormat)
            buffer(63) = qualifier.StartupType
            buffer(64) = qualifier.StartupNumber
            ' Second scan timeout is whole seconds in a single byte, so it must round to 0 through
            ' 255 or CByte throws.
            buffer(65) = CByte(qualifier.SecondScanTimeout.TotalSeconds)
            buffer(66) = CByte(qualifier.VinNoMatchBehavior)
            buffer(67) = CByte(qualifier.VinSelectionMode)
            ' ToStorage supplies the byte forms of the two lengths; bytes 70 and 71 stay zero.
            buffer(68) = qualifier.VinLength.ToStorage()
            buffer(69) = qualifier.SelectorLength.ToStorage()
            ' Smart battery timeout is whole minutes in 16 bits; bytes 74 and 77 to 79 stay zero.
            BitConverter2.WriteUInt16(buffer, 72, CUShort(qualifier.SmartBatteryTimeout.TotalMinutes))
            buffer(75) = CByte(qualifier.SerialPortUsage)
            flags = 0

            If qualifier.AllowDefaultOffsets Then
                flags = flags Or 1UI
            End If

            buffer(76) = flags
            ' The 64-bit print field mask fills bytes 80 to 87, and the rest of the qualifier
            ' region up to byte 127 stays zero.
            BitConverter2.WriteUInt64(buffer, 80, qualifier.SerialPrintFields)
            ' ACOP region: keep-alive and ack timeouts in whole seconds, then port, cell and
            ' channel, retries, two boolean bytes, and the protocol type at byte 140.
            BitConverter2.WriteUInt16(buffer, 128, CUShort(acop.KeepAlive.TotalSeconds))
            BitConverter2.WriteUInt16(buffer, 130, CUShort(acop.AckTimeout.TotalSeconds))
            BitConverter2.WriteUInt16(buffer, 132, acop.Port)
            BitConverter2.WriteUInt16(buffer, 134, acop.CellId)
            buffer(136) = acop.ChannelId
            buffer(137) = acop.Retries
            BitConverter2.WriteBool(buffer, 138, acop.OPCommandsEnabled)
            BitConverter2.WriteBool(buffer, 139, acop.TransmitRejects)
            buffer(140) = CByte(acop.ProtocolType)
            ' Only the port is stored for eip, in bytes 192 and 193.
            BitConverter2.WriteUInt16(buffer, 192, eip.Port)
            ' The toolsNet region holds a 4-byte IP address and port, three timeouts in whole
            ' seconds, three 32-bit numbers, retries at 280 and the enabled flag at 281.
            BitConverter2.WriteIp(buffer, 256, toolsNet.PimAddress)
            BitConverter2.WriteUInt16(buffer, 260, toolsNet.PimPort)
            BitConverter2.WriteUInt16(buffer, 262, CUShort(toolsNet.PimRetryInterval.TotalSeconds))
            BitConverter2.WriteUInt16(buffer, 264, CUShort(toolsNet.ResultTimeout.TotalSeconds))
            BitConverter2.WriteUInt16(buffer, 266, CUShort(toolsNet.KeepAlive.TotalSeconds))
            BitConverter2.WriteUInt32(buffer, 268, toolsNet.SystemType)
            BitConverter2.WriteUInt32(buffer, 272, toolsNet.SystemNumber)
            BitConverter2.WriteUInt32(buffer, 276, toolsNet.StationNumber)
            buffer(280) = toolsNet.Retries
            BitConverter2.WriteBool(buffer, 281, toolsNet.Enabled)
            BitConverter2.WriteIp(buffer, 320, pfcs.ServerAddress)
            BitConverter2.WriteUInt16(buffer, 324, pfcs.SolicitedPort)
            BitConverter2.WriteUInt16(buffer, 326, pfcs.UnsolicitedPort)
            ' PadRight makes each name at least 4 characters, so "AB" becomes "AB  " and short
            ' names are space-filled rather than zero-filled. A Nothing name throws
            ' NullReferenceException here.
            BitConverter2.WriteString(buffer, 328, pfcs.SolicitedName.PadRight(4, " "c), 4)
            BitConverter2.WriteString(buffer, 332, pfcs.UnsolicitedName.PadRight(4, " "c), 4)
            BitConverter2.WriteUInt16(buffer, 336, CUShort(pfcs.AckTimeout.TotalSeconds))
            BitConverter2.WriteUInt16(buffer, 338, CUShort(pfcs.KeepAlive.TotalSeconds))
            buffer(340) = pfcs.Retries
            ' The six PFCS booleans go to WriteBools from byte 341 in this argument order, so
            ' reordering them changes the stored layout.
            BitConverter2.WriteBools(buffer, 341, pfcs.SolicitedEnabled, pfcs.UnsolicitedEnabled, pfcs.SolicitedAuto, pfcs.UnsolicitedAuto, pfcs.StoreResultsAcrossDowntime, pfcs.SingleSolicitedName)
            ' Only bit 0 of byte 384 is used; it is set when profinet is enabled.
            flags = 0

            If profinet.Enabled Then
                flags = flags Or 1UI
            End If

            buffer(384) = flags
            ' Bytes 886 and 887 get fixed values on every call, regardless of the inputs, and
            ' WriteChunk then stamps the time from byte 888.
            buffer(886) = 1
            buffer(887) = 27
            WriteChunk(buffer)
        End Sub

        ''' <summary>
        ''' Writes one 128-byte tool record. A Nothing tool produces 128 zero bytes written
        ''' directly, with no checksum or timestamp.
        ''' </summary>
        Public Sub WriteTool(tool As Model.Tool)
            Dim buffer = New Byte(127) {}

            If tool Is Nothing Then
                _stream.Write(buffer, 0, buffer.Length)
                Return
            End If

            buffer(0) = CByte(tool.Type)
            ' The address is split across three places: the low 16 bits at byte 1, bits 16 to 31
            ' at byte 86 and the top 32 bits at byte 88. For example, &H123456789 stores &H6789 at
            ' 1, &H2345 at 86 and 1 at 88.
            BitConverter2.WriteUInt16(buffer, 1, CUShort(tool.Address And &HFFFFUL))
            BitConverter2.WriteString(buffer, 3, tool.Name, 25)
            BitConverter2.WriteString(buffer, 28, tool.SerialNumber, 14)
            ' The two dates start 7 bytes apart, at 42 and 49, which leaves 7 bytes for the first
            ' one.
            BitConverter2.WriteDate(buffer, 42, tool.LastCalibrationDate)
            BitConverter2.WriteDate(buffer, 49, tool.NextCalibrationDate)
            buffer(56) = tool.MaintenanceInterval
            ' Version parts go through CByte, so a major or minor number above 255 throws
            ' OverflowException.
            buffer(57) = CByte(tool.Version.Major)
            buffer(58) = CByte(tool.Version.Minor)
            buffer(59) = CByte(tool.MaintenanceOptions)
            BitConverter2.WriteUInt32(buffer, 60, tool.LastPmCycleCount)
            BitConverter2.WriteUInt32(buffer, 64, tool.CyclesBetweenPm)
            ' Model gets 4 bytes at 68; bytes 72 to 85 stay zero.
            BitConverter2.WriteString(buffer, 68, tool.Model, 4)
            BitConverter2.WriteUInt16(buffer, 86, CUShort((tool.Address >> 16) And &HFFFFUL))
            BitConverter2.WriteUInt32(buffer, 88, CUInt(tool.Address >> 32))
            WriteChunk(buffer)
        End Sub

        ''' <summary>
        ''' Writes one 128-byte parameter record: a common header in bytes 0 to 28, a kind-specific
        ''' block from byte 29 and the socket at 118. A Nothing parameter produces 128 raw zero
        ''' bytes with no checksum or timestamp.
        ''' </summary>
        Public Sub WriteParameter(parameter As Model.Parameter)
            Dim buffer = New Byte(127) {}

            If parameter Is Nothing Then
                _stream.Write(buffer, 0, buffer.Length)
                Return
            End If

            buffer(0) = CByte(Model.NamedModelBase.NumberIfNotNull(parameter.Tool))
            buffer(1) = 0
            BitConverter2.WriteString(buffer, 2, parameter.Name, 25)
            buffer(27) = parameter.Batch
            ' In the options byte, bit 0 is set when LockOnBatch is off, Noks fills bits 3 upward
            ' and bit 7 marks sub-item changes. For example, LockOnBatch False, Noks 2 and changes
            ' True give 1 Or 16 Or 128 = 145; a total above 255 makes CByte throw.
            Dim options As Integer = 0
            If Not parameter.LockOnBatch Then options = options Or 1
            options = options Or CInt(parameter.Noks) << 3
            If parameter.HasSubItemChanges Then options = options Or 128
            buffer(28) = CByte(options)
            ' Match takes six handlers in a fixed order: battery, smart battery, a no-argument
            ' case that writes nothing, input, torque battery and HST. Each handler writes into
            ' the same captured buffer starting at byte 29, so the meaning of those bytes depends
            ' on which handler runs.
            parameter.Info.Match(Sub(b As Model.ParameterInfo.Battery)
                                     ' Times between cycles and between batches are whole seconds
                                     ' in 16 bits; the input handler below uses the same layout.
                                     BitConverter2.WriteUInt16(buffer, 29, CUShort(b.TimeBetweenCycles.TotalSeconds))
                                     BitConverter2.WriteUInt16(buffer, 31, CUShort(b.TimeBetweenBatches.TotalSeconds))
                                 End Sub, Sub(s As Model.ParameterInfo.SmartBattery)
                                              buffer(29) = s.CrossThreadReduction
                                              buffer(30) = CByte(s.Buzzer)
                                              ' Byte-sized durations are stored in tenths of a
                                              ' second, so 0.5 s becomes 5, and anything that
                                              ' rounds above 255 tenths (25.5 s) overflows CByte.
                                              buffer(31) = CByte(s.RundownErrorDetection.TotalSeconds * 10.0R)
                                              buffer(32) = s.Speed
                                              buffer(33) = s.Level
                                              buffer(34) = s.TorqueSetting
                                              buffer(35) = CByte(s.Led)
                                              buffer(36) = CByte(s.MinRundownTime.TotalSeconds * 10.0R)
                                              buffer(37) = CByte(s.RetighteningPrevention)
                                              buffer(38) = CByte(s.SocketExtensionMode)
                                          End Sub, Sub()
                                          End Sub, Sub(i As Model.ParameterInfo.Input)
                                                       BitConverter2.WriteUInt16(buffer, 29, CUShort(i.TBC.TotalSeconds))
                                                       BitConverter2.WriteUInt16(buffer, 31, CUShort(i.TBB.TotalSeconds))
                                                   End Sub, Sub(t As Model.ParameterInfo.TorqueBattery)
                                                                ' No-load speed and motor speed are raw 16-bit
                                                                ' values, while bytes 31 to 34 are durations in
                                                                ' tenths of a second.
                                                                BitConverter2.WriteUInt16(buffer, 29, t.NoLoadSpeed)
                                                                buffer(31) = CByte(t.RetighteningPrevention.TotalSeconds * 10.0R)
                                                                buffer(32) = CByte(t.SoftStartDuration.TotalSeconds * 10.0R)
                                                                buffer(33) = CByte(t.SnugTorqueDetectionDelay.TotalSeconds * 10.0R)
                                                                buffer(34) = CByte(t.RundownErrorDetection.TotalSeconds * 10.0R)
                                                                BitConverter2.WriteUInt16(buffer, 35, t.MotorSpeedImpacting)
                                                                ' Torque is stored ×10 in 4-byte fields. For example,
                                                                ' 12.3 is written as 123.
                                                                BitConverter2.WriteUInt32(buffer, 37, Convert.ToUInt32(t.ShutoffTorque * 10))
                                                                BitConverter2.WriteUInt32(buffer, 41, Convert.ToUInt32(t.TorqueMax * 10))
                                                                BitConverter2.WriteUInt32(buffer, 45, Convert.ToUInt32(t.TorqueMin * 10))
                                                                ' Angle limits are raw 32-bit values with no
                                                                ' scaling.
                                                                BitConverter2.WriteUInt32(buffer, 49, t.RundownAngleMax)
                                                                BitConverter2.WriteUInt32(buffer, 53, t.AngleMax)
                                                                BitConverter2.WriteUInt32(buffer, 57, t.RundownAngleMin)
                                                                BitConverter2.WriteUInt32(buffer, 61, t.AngleMin)
                                                                ' Multiplier, offset and snug value are stored ×100.
                                                                ' Only the offset is signed, so -1.25 becomes -125,
                                                                ' whereas Convert.ToUInt16 and ToUInt32 throw
                                                                ' OverflowException on negative results.
                                                                BitConverter2.WriteUInt16(buffer, 65, Convert.ToUInt16(t.TorqueMultiplier * 100))
                                                                buffer(67) = t.FunctionFlag2
                                                                buffer(68) = CByte(t.SocketLength)
                                                                BitConverter2.WriteInt32(buffer, 69, Convert.ToInt32(t.TorqueOffset * 100))
                                                                BitConverter2.WriteUInt16(buffer, 73, t.ShutoffImpacts)
                                                                buffer(75) = t.FunctionFlag
                                                                buffer(76) = CByte(t.Unit)
                                                                BitConverter2.WriteUInt32(buffer, 77, Convert.ToUInt32(t.SnugDT * 100))
                                                                BitConverter2.WriteUInt32(buffer, 81, t.SnugAngle)
                                                                buffer(85) = CByte(t.SeatingDetection)
                                                                buffer(86) = CByte(t.SendGraph)
                                                                ' Rehit time uses tenths of a second like the other
                                                                ' byte durations, and the rehit angles run up to
                                                                ' byte 96.
                                                                buffer(87) = CByte(t.RehitTime.TotalSeconds * 10.0R)
                                                                buffer(88) = t.SnugTorqueDetectionLevel
                                                                BitConverter2.WriteUInt32(buffer, 89, t.RehitRundownAngle)
                                                                BitConverter2.WriteUInt32(buffer, 93, t.RehitTotalAngle)
                                                            End Sub, Sub(h As Model.ParameterInfo.HST)
                                                                         ' The HST block uses only bytes 29 to 32.
                                                                         buffer(29) = h.ToolParameter
                                                                         buffer(30) = CByte(h.Reverse)
                                                                         buffer(31) = h.SendGraph
                                                                         BitConverter2.WriteBool(buffer, 32, h.AlwaysRejectReverse)
                                                                     End Sub)
            ' Every kind-specific block ends by byte 96, so the socket at 118 never overlaps them
            ' and sits just before the timestamp area at 120.
            buffer(118) = parameter.Socket
            WriteChunk(buffer)
        End Sub

        ''' <summary>
        ''' Writes a 128-byte group record: the name in bytes 0 to 24, options at 25, then a pair of
        ''' bytes per member parameter. A Nothing group produces 128 raw zero bytes.
        ''' </summary>
        Public Sub WriteGroup(group As Model.Group)
            Dim buffer = New Byte(127) {}

            If group Is Nothing Then
                _stream.Write(buffer, 0, buffer.Length)
                Return
            End If

            BitConverter2.WriteString(buffer, 0, group.Name, 25)
            ' Uses the same options layout as a parameter, with LockOnDone inverted in bit 0,
            ' BatchOnParameter in bit 1 and Free in bit 2.
            Dim options As Integer = 0
            If Not group.LockOnDone Then options = options Or 1
            If group.BatchOnParameter Then options = options Or 2
            If group.Free Then options = options Or 4
            options = options Or CInt(group.Noks) << 3
            If group.HasSubItemChanges Then options = options Or 128
            buffer(25) = CByte(options)

            ' Member i uses bytes 26 + 2i for the parameter number and 27 + 2i for the batch; for
            ' example, i = 3 uses 32 and 33. No count is stored, so unused pairs stay zero.
            For i As Integer = 0 To group.Parameters.Count - 1
                Dim groupParameter = group.Parameters(i)
                buffer(26 + i * 2) = CByte(Model.NamedModelBase.NumberIfNotNull(groupParameter.Parameter))
                buffer(27 + i * 2) = groupParameter.Batch
            Next

            WriteChunk(buffer)
        End Sub

        ''' <summary>
        ''' Writes a 256-byte job record; a Nothing job produces 256 raw zero bytes.
        ''' </summary>
        Public Sub WriteJob(job As Model.Job)
            Dim buffer = New Byte(255) {}

            If job Is Nothing Then
                _stream.Write(buffer, 0, buffer.Length)
                Return
            End If

            BitConverter2.WriteString(buffer, 0, job.Name, 25)
            ' The options match the group layout except that there is no Free bit, so bit 2 stays
            ' clear.
            Dim options As Integer = 0
            If Not job.LockOnDone Then options = options Or 1
            If job.BatchOnParameter Then options = options Or 2
            options = options Or CInt(job.Noks) << 3
            If job.HasSubItemChanges Then options = options Or 128
            buffer(25) = CByte(options)
            ' Byte 26 comes from Steps.Count, because the loop below writes every
            ' entry in Steps.
            buffer(26) = CByte(job.Steps.Count)

            ' Step i takes four bytes from 27 + 4i: item number, batch, a kind code (3 for a
            ' group, 1 otherwise) and a zero byte. For example, step 2 fills bytes 35 to 38.
            For i As Integer = 0 To job.Steps.Count - 1
                Dim currentStep = job.Steps(i)
                buffer(27 + i * 4) = CByte(Model.NamedModelBase.NumberIfNotNull(currentStep.Item))
                buffer(28 + i * 4) = currentStep.Batch
                buffer(29 + i * 4) = If(currentStep.IsGroup, CByte(3), CByte(1))
                buffer(30 + i * 4) = 0
            Next

            WriteChunk(buffer)
        End Sub

        ''' <summary>
        ''' Writes 100 PFCS parameter names as 4-byte slots at i * 4, covering bytes 0 to 399 of a
        ''' 512-byte record, so ParameterNames must hold at least 100 entries.
        ''' </summary>
        Public Sub WriteMachineNames(pfcs As Model.PfcsSettings)
            If pfcs Is Nothing Then Throw New ArgumentNullException(NameOf(pfcs))
            Dim buffer = New Byte(511) {}

            For i As Integer = 0 To 99
                BitConverter2.WriteString(buffer, i * 4, pfcs.ParameterNames(i), 4)
            Next

            WriteChunk(buffer)
        End Sub

        ''' <summary>
        ''' Stamps DateTime.Now in local time starting 8 bytes before the end, and only then
        ''' checksums, so the checksum is computed over the buffer with its date already in place.
        ''' </summary>
        Private Sub WriteChunk(buffer As Byte())
            BitConverter2.WriteDate(buffer, buffer.Length - 8, DateTime.Now)
            WriteDatelessChunk(buffer)
        End Sub

        ''' <summary>
        ''' Fills the checksum in place and then writes every byte at the stream's current position,
        ''' so all fields must be set before this call.
        ''' </summary>
        Private Sub WriteDatelessChunk(buffer As Byte())
            ChecksumHelper.FillChecksum(buffer)
            _stream.Write(buffer, 0, buffer.Length)
        End Sub
    End Class
End Namespace
