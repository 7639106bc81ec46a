' Reads a controller memory image from a stream in fixed-size chunks and turns each chunk into
' configuration model objects. Every chunk except the machine-name block goes through ReadChunk,
' which requires a full read and a passing checksum before any field is decoded. The settings
' chunk holds a version at bytes 886-887, and its minor number decides which fields exist; older
' images get fixed defaults instead. The caller feeds that version into ReadTool and
' ReadParameter, and passes lists already read as references: tools into parameters, parameters
' into groups, and parameters and groups into jobs. Each call consumes the next bytes of the
' shared stream, so the calls must follow the image layout in order. ListSegment is a nested
' window over an array, used only by two private offset helpers.
Imports System.IO
Imports ZenroRo
Imports WELVANEX.Configurator.Model

Namespace Fram.v1_0
    Friend NotInheritable Class Reader

        ''' <summary>
        ''' Shared by every Read method; each call moves the stream position forward, so the order
        ''' of calls decides which region of the image a method parses.
        ''' </summary>
        Private ReadOnly _stream As Stream

        ''' <summary>
        ''' Rejects null and write-only streams at construction, so the later Read calls can assume
        ''' a readable stream.
        ''' </summary>
        Public Sub New(ByVal stream As Stream)
            If stream Is Nothing Then Throw New ArgumentNullException("stream")
            If Not stream.CanRead Then Throw New ArgumentException("Stream must be readable.", "stream")

            _stream = stream
        End Sub

        ''' <summary>
        ''' Decodes the first 64 bytes of a 128-byte chunk as sixteen UInt32 values in
        ''' BitConverter's platform byte order. Counter 3, for example, comes from bytes 12-15. The
        ''' other 64 bytes are only part of the checksummed chunk and are not decoded.
        ''' </summary>
        Public Function ReadCounters() As IList(Of UInt32)
            Dim buffer() As Byte = ReadChunk(_stream, 128)
            ' The VB upper bound 15 gives 16 elements, which is 64 bytes at 4 bytes each.
            Dim counters(15) As UInt32
            For i = 0 To counters.Length - 1
                counters(i) = BitConverter.ToUInt32(buffer, i * 4)
            Next

            Return counters
        End Function

        ''' <summary>
        ''' Reads one 896-byte chunk and hands the same buffer to every section parser, each of
        ''' which reads its own fixed range: qualifier from 0, ACOP from 128, EIP at 192, ToolsNet
        ''' from 256, PFCS from 320 and Profinet at 384. The version is returned with the settings
        ''' because later ReadTool and ReadParameter calls need it as framVersion.
        ''' </summary>
        Public Function ReadSettings() As Tuple(Of ControllerSettings, Version)
            Dim buffer() As Byte = ReadChunk(_stream, 896)

            ' Byte 886 becomes the major number and byte 887 the minor. The parsers compare only
            ' Minor, so the major byte has no effect on layout here.
            Dim version As New Version(buffer(886), buffer(887))
            Dim qualifier As QualifierSettings = ParseQualifier(buffer, version)
            Dim acop As AcopSettings = ParseAcop(buffer)
            Dim eip As EipSettings = ParseEip(buffer, version)
            Dim toolsNet As ToolsNetSettings = ParseToolsNet(buffer)
            Dim pfcs As PfcsSettings = ParsePfcs(buffer, version)
            Dim profinet = ParseProfinet(buffer, version)

            Dim controllerSettings As ControllerSettings =
                    New ControllerSettings(qualifier, acop, eip, toolsNet, pfcs, profinet)

            Return Tuple.Create(controllerSettings, version)
        End Function

        ''' <summary>
        ''' Fields that appeared in later image versions are read only when Minor is high enough,
        ''' and are filled with fixed defaults otherwise. For example, an image with minor 6 reads
        ''' its scan settings from bytes 65-69 but gets the 20-minute SmartBatteryTimeout default
        ''' because 6 &lt; 9.
        ''' </summary>
        Private Function ParseQualifier(buffer() As Byte, version As Version) As QualifierSettings
            Dim settings = New Model.QualifierSettings()
            settings.Name = BitConverter2.ReadString(buffer, 0, 25)
            settings.Password = BitConverter2.ReadString(buffer, 25, 10)
            settings.XbeeChannel = buffer(35)

            ' Byte 36 is a flag byte: bit 0 is batch, bit 1 is reject and bit 2 is cycle.
            settings.BeepOnBatch = (buffer(36) And (1 << 0)) <> 0
            settings.BeepOnReject = (buffer(36) And (1 << 1)) <> 0
            settings.BeepOnCycle = (buffer(36) And (1 << 2)) <> 0
            settings.Volume = buffer(37)
            ' Each timeout is a UInt16 count of milliseconds, so the largest is 65535 ms, about
            ' 65.5 s. On a little-endian platform, bytes E8 03 at 38-39 give 1000 ms.
            settings.BatchTimeout = TimeSpan.FromMilliseconds(BitConverter.ToUInt16(buffer, 38))
            settings.CycleTimeout = TimeSpan.FromMilliseconds(BitConverter.ToUInt16(buffer, 40))
            settings.RejectTimeout = TimeSpan.FromMilliseconds(BitConverter.ToUInt16(buffer, 42))

            settings.IpAddress = BitConverter2.ReadIp(buffer, 44)
            settings.SubnetMask = BitConverter2.ReadIp(buffer, 48)
            settings.Gateway = BitConverter2.ReadIp(buffer, 52)

            settings.BarCodeBaudRate = buffer(56)
            ' Byte 57 is a shared flag byte. Bits 0-2 are read for every version, bit 3 from minor
            ' 3 and bit 6 from minor 13, so newer flags reuse spare bits of the same byte.
            settings.UseDhcp = (buffer(57) And (1 << 0)) <> 0
            settings.RequireVinToStart = (buffer(57) And (1 << 1)) <> 0
            settings.ClearVinOnComplete = (buffer(57) And (1 << 2)) <> 0
            settings.RadioTransmitCount = buffer(58)
            settings.RadioBufferSize = buffer(59)
            settings.Noks = CType(buffer(60), NokHandling)

            ' Byte 61 and byte 62 are trusted only from minor 2 on. Below that the button is shown
            ' and no serial print format is used.
            If version.Minor < 2 Then
                settings.BatchResetButton = Model.ButtonVisibility.Show
                settings.SerialPrintFormat = Model.SerialPrintFormat.None
            Else
                settings.BatchResetButton = CType(buffer(61), Model.ButtonVisibility)
                settings.SerialPrintFormat = CType(buffer(62), Model.SerialPrintFormat)
            End If

            If version.Minor < 3 Then
                settings.BypassVerificationInputs = False
                settings.StartupType = &HFE
                settings.StartupNumber = 0
            Else
                settings.BypassVerificationInputs = (buffer(57) And (1 << 3)) <> 0
                settings.StartupType = buffer(63)
                settings.StartupNumber = buffer(64)
            End If

            If version.Minor < 6 Then
                settings.SecondScanTimeout = TimeSpan.FromSeconds(5)
                settings.VinNoMatchBehavior = Model.VinNoMatchBehavior.Continue
                settings.VinSelectionMode = Model.VinSelectionMode.SingleScan

                ' Images before minor 6 have no stored scan lengths, so both lengths default to
                ' variable instead of being decoded from bytes 68-69.
                settings.VinLength = ScanLength.MakeVariable()
                settings.SelectorLength = ScanLength.MakeVariable()
            Else
                settings.SecondScanTimeout = TimeSpan.FromSeconds(buffer(65))
                settings.VinNoMatchBehavior = CType(buffer(66), Model.VinNoMatchBehavior)
                settings.VinSelectionMode = CType(buffer(67), Model.VinSelectionMode)

                settings.VinLength = ScanLength.FromStorage(buffer(68))
                settings.SelectorLength = ScanLength.FromStorage(buffer(69))
            End If

            If version.Minor < 9 Then
                settings.SmartBatteryTimeout = TimeSpan.FromMinutes(20)
            Else
                ' From minor 9 on, bytes 72-73 hold the timeout as a UInt16 count of minutes
                ' rather than milliseconds.
                settings.SmartBatteryTimeout = TimeSpan.FromMinutes(BitConverter.ToUInt16(buffer, 72))
            End If

            If version.Minor < 13 Then
                settings.LockOperationInProgress = False
            Else
                settings.LockOperationInProgress = (buffer(57) And (1 << 6)) <> 0
            End If

            If version.Minor < 17 Then
                ' Shifting 1 left by 29 and subtracting 1 sets bits 0-28, which is 2^29 - 1 =
                ' 536870911. Older images therefore get the 29 lowest print fields switched on.
                settings.SerialPrintFields = CType(((CType(1, ULong)) << 29) - 1, PrintFields)
            Else
                ' From minor 17 on, the full 64-bit mask is read from bytes 80-87.
                settings.SerialPrintFields = CType(BitConverter.ToUInt64(buffer, 80), PrintFields)
            End If

            If version.Minor < 20 Then
                settings.SerialPortUsage = SerialPortUsage.Barcode
            Else
                settings.SerialPortUsage = CType(buffer(75), SerialPortUsage)
            End If

            If version.Minor < 26 Then
                settings.AllowDefaultOffsets = True
            Else
                settings.AllowDefaultOffsets = (buffer(76) And (1 << 0)) <> 0
            End If

            Return settings
        End Function

        ''' <summary>
        ''' Not gated by version: the ACOP block always occupies bytes 128-140. Both of its times
        ''' are UInt16 counts of seconds, not milliseconds.
        ''' </summary>
        Private Function ParseAcop(buffer() As Byte) As AcopSettings
            Return New AcopSettings() With {
                    .KeepAlive = TimeSpan.FromSeconds(BitConverter.ToUInt16(buffer, 128)),
                    .AckTimeout = TimeSpan.FromSeconds(BitConverter.ToUInt16(buffer, 130)),
                    .Port = BitConverter.ToUInt16(buffer, 132),
                    .CellId = BitConverter.ToUInt16(buffer, 134),
                    .ChannelId = buffer(136),
                    .Retries = buffer(137),
                    .OPCommandsEnabled = buffer(138) <> 0,
                    .TransmitRejects = buffer(139) <> 0,
                    .ProtocolType = CType(buffer(140), ProtocolType)
                }
        End Function

        ''' <summary>
        ''' Decodes only the UInt16 port at bytes 192-193. The rest of the EIP range is not read.
        ''' </summary>
        Private Function ParseEip(buffer() As Byte, version As Version) As EipSettings
            Dim settings = New EipSettings() With {
                .Port = BitConverter.ToUInt16(buffer, 192)
            }

            Return settings
        End Function

        ''' <summary>
        ''' Reads the ToolsNet block at bytes 256-281 with no version check. The three times are
        ''' UInt16 seconds and the three numbers are UInt32.
        ''' </summary>
        Private Function ParseToolsNet(buffer() As Byte) As ToolsNetSettings
            Return New ToolsNetSettings() With {
                    .PimAddress = BitConverter2.ReadIp(buffer, 256),
                    .PimPort = BitConverter.ToUInt16(buffer, 260),
                    .PimRetryInterval = TimeSpan.FromSeconds(BitConverter.ToUInt16(buffer, 262)),
                    .ResultTimeout = TimeSpan.FromSeconds(BitConverter.ToUInt16(buffer, 264)),
                    .KeepAlive = TimeSpan.FromSeconds(BitConverter.ToUInt16(buffer, 266)),
                    .SystemType = BitConverter.ToUInt32(buffer, 268),
                    .SystemNumber = BitConverter.ToUInt32(buffer, 272),
                    .StationNumber = BitConverter.ToUInt32(buffer, 276),
                    .Retries = buffer(280),
                    .Enabled = buffer(281) <> 0
                }
        End Function

        ''' <summary>
        ''' Before minor 12 the PFCS bytes are ignored and a default-constructed object is returned,
        ''' so its properties keep whatever defaults PfcsSettings gives them.
        ''' </summary>
        Private Function ParsePfcs(buffer() As Byte, version As Version) As PfcsSettings
            If version.Minor < 12 Then
                Return New PfcsSettings()
            Else
                Dim settings = New PfcsSettings() With {
                    .ServerAddress = BitConverter2.ReadIp(buffer, 320),
                    .SolicitedPort = BitConverter.ToUInt16(buffer, 324),
                    .UnsolicitedPort = BitConverter.ToUInt16(buffer, 326),
                    .SolicitedName = BitConverter2.ReadString(buffer, 328, 4),
                    .UnsolicitedName = BitConverter2.ReadString(buffer, 332, 4),
                    .AckTimeout = TimeSpan.FromSeconds(BitConverter.ToUInt16(buffer, 336)),
                    .KeepAlive = TimeSpan.FromSeconds(BitConverter.ToUInt16(buffer, 338)),
                    .Retries = buffer(340)
                }

                ' Byte 341 packs six enable flags, bits 0-5. A value of 0x05, for example, sets
                ' SolicitedEnabled and SolicitedAuto.
                Dim bits As Byte = buffer(341)
                settings.SolicitedEnabled = (bits And (CByte(1) << 0)) <> 0
                settings.UnsolicitedEnabled = (bits And (CByte(1) << 1)) <> 0
                settings.SolicitedAuto = (bits And (CByte(1) << 2)) <> 0
                settings.UnsolicitedAuto = (bits And (CByte(1) << 3)) <> 0
                settings.StoreResultsAcrossDowntime = (bits And (CByte(1) << 4)) <> 0
                settings.SingleSolicitedName = (bits And (CByte(1) << 5)) <> 0
                Return settings
            End If
        End Function

        ''' <summary>
        ''' Profinet, like PFCS, is read only from minor 12 on, and only bit 0 of byte 384 is used.
        ''' </summary>
        Private Function ParseProfinet(buffer() As Byte, version As Version) As ProfinetSettings
            If version.Minor < 12 Then
                Return New ProfinetSettings()
            Else
                Dim settings = New ProfinetSettings() With {
                    .Enabled = (buffer(384) And (CByte(1) << 0)) <> 0
                }
                Return settings
            End If
        End Function


        ''' <summary>
        ''' Each tool takes one 128-byte chunk. framVersion should be the version returned by
        ''' ReadSettings. Tools in the Input group keep their default Type because byte 0 is not
        ''' decoded for them.
        ''' </summary>
        Public Function ReadTool(number As Integer, group As ToolGroup, framVersion As Version) As Tool
            Dim buffer() As Byte = ReadChunk(_stream, 128)
            Dim tool As New Tool(number, group)
            If group <> ToolGroup.Input Then tool.Type = CType(buffer(0), ToolType)
            ' The address starts as the 16-bit value at bytes 1-2. For minor 18 and later it is
            ' widened further down.
            tool.Address = BitConverter.ToUInt16(buffer, 1)
            tool.Name = BitConverter2.ReadString(buffer, 3, 25)
            tool.SerialNumber = BitConverter2.ReadString(buffer, 28, 14)

            ' Each date takes 7 bytes, from 42 to 48 and from 49 to 55, because the next field
            ' starts 7 bytes later.
            tool.LastCalibrationDate = BitConverter2.ReadDate(buffer, 42)
            tool.NextCalibrationDate = BitConverter2.ReadDate(buffer, 49)
            tool.MaintenanceInterval = buffer(56)
            tool.Version = New Version(buffer(57), buffer(58))
            tool.MaintenanceOptions = CType(buffer(59), ToolMaintenance)
            tool.LastPmCycleCount = BitConverter.ToUInt32(buffer, 60)
            tool.CyclesBetweenPm = BitConverter.ToUInt32(buffer, 64)
            tool.Model = BitConverter2.ReadString(buffer, 68, 4)

            If framVersion.Minor >= 18 Then
                ' From minor 18 on, bytes 86-87 supply bits 16-31 and bytes 88-91 supply bits
                ' 32-63, ORed onto the low 16 bits. For example, low 0x0001, word 0x0002 and dword
                ' 0x00000003 combine into 0x0000000300020001.
                tool.Address = tool.Address Or (CULng(BitConverter.ToUInt16(buffer, 86)) << 16) Or (CULng(BitConverter.ToUInt32(buffer, 88)) << 32)
            End If

            Return tool
        End Function

        ''' <summary>
        ''' tools must be the full list read earlier, indexed from zero. Byte 0 holds a one-based
        ''' tool number with 0 meaning no tool, so byte 0 = 3 selects tools(2), and with only two
        ''' tools it throws ArgumentException.
        ''' </summary>
        Public Function ReadParameter(number As Integer, framVersion As Version, tools As IList(Of Tool)) As Parameter
            If tools Is Nothing Then Throw New ArgumentNullException("tools")

            Dim buffer() As Byte = ReadChunk(_stream, 128)
            Dim parameter = New Parameter(number, 1)

            Dim toolNumber As Byte = buffer(0)
            If toolNumber = 0 Then
                parameter.Tool = Nothing
            Else
                ' The subtraction cannot underflow, because zero was handled in the branch above.
                toolNumber = CByte(toolNumber - 1)
                If toolNumber < tools.Count Then
                    parameter.Tool = tools(toolNumber)
                Else
                    Throw New ArgumentException(String.Format("Invalid tool number for parameter {0}.", number))
                End If
            End If

            parameter.Name = BitConverter2.ReadString(buffer, 2, 25)
            parameter.Batch = buffer(27)
            ' Byte 28 packs three things. Bit 0 is inverted, so a clear bit means lock. Bits 3-4
            ' hold the NOK handling mode. Bit 7 marks sub-item changes. For example, 0x18 gives
            ' LockOnBatch True and Noks 3.
            parameter.LockOnBatch = (buffer(28) And (1 << 0)) = 0
            parameter.Noks = CType((buffer(28) >> 3) And &H3, NokHandling)
            parameter.HasSubItemChanges = (buffer(28) And (1 << 7)) <> 0

            ' Passes one lambda for each info kind. They all decode the same buffer from byte 29
            ' onward with different layouts, so the offsets in one lambda say nothing about
            ' another kind. The third lambda takes no argument and reads no bytes.
            parameter.Info.Match(
                Sub(b As ParameterInfo.Battery)
                    b.TimeBetweenCycles = TimeSpan.FromSeconds(BitConverter.ToUInt16(buffer, 29))
                    b.TimeBetweenBatches = TimeSpan.FromSeconds(BitConverter.ToUInt16(buffer, 31))
                End Sub,
                Sub(s As ParameterInfo.SmartBattery)
                    s.CrossThreadReduction = buffer(29)
                    s.Buzzer = CType(buffer(30), BatteryBuzzer)
                    ' Stored in tenths of a second, so a byte of 25 gives 2.5 s. The same scaling
                    ' applies to MinRundownTime.
                    s.RundownErrorDetection = TimeSpan.FromSeconds(buffer(31) / 10.0)
                    s.Speed = buffer(32)
                    s.Level = buffer(33)
                    s.TorqueSetting = buffer(34)
                    s.Led = CType(buffer(35), Model.LedSetting)
                    s.MinRundownTime = TimeSpan.FromSeconds(buffer(36) / 10.0)

                    ' Images before minor 10 have no value at byte 37, so the fixed default is
                    ' used.
                    If framVersion.Minor < 10 Then
                        s.RetighteningPrevention = RetighteningPrevention.U
                    Else
                        s.RetighteningPrevention = CType(buffer(37), RetighteningPrevention)
                    End If

                    s.SocketExtensionMode = CType(buffer(38), SocketExtension)
                End Sub,
                Sub()
                End Sub,
                Sub(i As ParameterInfo.Input)
                    i.TBC = TimeSpan.FromSeconds(BitConverter.ToUInt16(buffer, 29))
                    i.TBB = TimeSpan.FromSeconds(BitConverter.ToUInt16(buffer, 31))
                End Sub,
                Sub(t As ParameterInfo.TorqueBattery)
                    ' Before minor 21 the torque values are UInt16 tenths and FunctionFlag sits at
                    ' byte 39. From minor 21 they are UInt32 tenths, which moves every later field
                    ' and adds Unit at byte 76. A stored 125 decodes as 12.5 in either layout.
                    If framVersion.Minor < 21 Then
                        'Old data format
                        t.NoLoadSpeed = BitConverter.ToUInt16(buffer, 29)
                        t.RetighteningPrevention = TimeSpan.FromSeconds(buffer(31) / 10.0)
                        t.SoftStartDuration = TimeSpan.FromSeconds(buffer(32) / 10.0)
                        t.SnugTorqueDetectionDelay = TimeSpan.FromSeconds(buffer(33) / 10.0)
                        t.RundownErrorDetection = TimeSpan.FromSeconds(buffer(34) / 10.0)
                        t.MotorSpeedImpacting = BitConverter.ToUInt16(buffer, 35)
                        t.ShutoffTorque = BitConverter.ToUInt16(buffer, 37) / 10.0D
                        t.FunctionFlag = buffer(39)
                        t.TorqueMax = BitConverter.ToUInt16(buffer, 41) / 10.0D
                        t.TorqueMin = BitConverter.ToUInt16(buffer, 43) / 10.0D
                        t.RundownAngleMax = BitConverter.ToUInt32(buffer, 45)
                        t.AngleMax = BitConverter.ToUInt32(buffer, 49)
                        t.RundownAngleMin = BitConverter.ToUInt32(buffer, 53)
                        t.AngleMin = BitConverter.ToUInt32(buffer, 57)
                        ' Stored in hundredths, so a raw 150 becomes 1.50.
                        t.TorqueMultiplier = BitConverter.ToUInt16(buffer, 61) / 100.0D
                        ' Unlike the other numeric fields, the offset is a signed Int32, so
                        ' negative offsets survive, such as -250 becoming -2.50.
                        t.TorqueOffset = BitConverter.ToInt32(buffer, 65) / 100.0D
                        t.ShutoffImpacts = BitConverter.ToUInt16(buffer, 69)
                        t.SnugDT = BitConverter.ToUInt32(buffer, 73) / 100.0D
                        t.SnugAngle = BitConverter.ToUInt32(buffer, 77)
                        t.SeatingDetection = CType(buffer(81), SeatingDetection)
                        t.SendGraph = CType(buffer(82), SendGraph)
                    Else
                        'New data format
                        t.NoLoadSpeed = BitConverter.ToUInt16(buffer, 29)
                        t.RetighteningPrevention = TimeSpan.FromSeconds(buffer(31) / 10.0)
                        t.SoftStartDuration = TimeSpan.FromSeconds(buffer(32) / 10.0)
                        t.SnugTorqueDetectionDelay = TimeSpan.FromSeconds(buffer(33) / 10.0)
                        t.RundownErrorDetection = TimeSpan.FromSeconds(buffer(34) / 10.0)
                        t.MotorSpeedImpacting = BitConverter.ToUInt16(buffer, 35)
                        ' In the new layout the unit byte sits at 76, between ShutoffImpacts and
                        ' SnugDT, so it is read early but is stored out of field order.
                        t.Unit = CType(buffer(76), TorqueUnit)
                        t.ShutoffTorque = BitConverter.ToUInt32(buffer, 37) / 10.0D
                        t.TorqueMax = BitConverter.ToUInt32(buffer, 41) / 10.0D
                        t.TorqueMin = BitConverter.ToUInt32(buffer, 45) / 10.0D
                        t.RundownAngleMax = BitConverter.ToUInt32(buffer, 49)
                        t.AngleMax = BitConverter.ToUInt32(buffer, 53)
                        t.RundownAngleMin = BitConverter.ToUInt32(buffer, 57)
                        t.AngleMin = BitConverter.ToUInt32(buffer, 61)
                        t.TorqueMultiplier = BitConverter.ToUInt16(buffer, 65) / 100.0D
                        t.TorqueOffset = BitConverter.ToInt32(buffer, 69) / 100.0D
                        t.ShutoffImpacts = BitConverter.ToUInt16(buffer, 73)
                        t.FunctionFlag = buffer(75)
                        t.SnugDT = BitConverter.ToUInt32(buffer, 77) / 100.0D
                        t.SnugAngle = BitConverter.ToUInt32(buffer, 81)
                        t.SeatingDetection = CType(buffer(85), SeatingDetection)
                        t.SendGraph = CType(buffer(86), SendGraph)

                        ' The rehit fields exist only from minor 22 on. Older images assign
                        ' Nothing, which gives each property its type's default value.
                        If framVersion.Minor >= 22 Then
                            t.RehitTime = TimeSpan.FromSeconds(buffer(87) / 10.0)
                            t.RehitRundownAngle = BitConverter.ToUInt32(buffer, 89)
                            t.RehitTotalAngle = BitConverter.ToUInt32(buffer, 93)
                        Else
                            t.RehitTime = Nothing
                            t.RehitRundownAngle = Nothing
                            t.RehitTotalAngle = Nothing
                        End If

                        ' Minor 27 adds the bytes at 67, 68 and 88. For older images SocketLength
                        ' is worked out from MotorSpeedImpacting through a lookup chosen by the
                        ' tool's model. It is set only when a tool is assigned, and otherwise
                        ' keeps its prior value.
                        If framVersion.Minor >= 27 Then
                            'have new fields
                            t.FunctionFlag2 = buffer(67)
                            t.SocketLength = CType(buffer(68), SocketLength)
                            t.SnugTorqueDetectionLevel = buffer(88)
                        Else
                            'set new values to their defaults
                            t.FunctionFlag2 = 0
                            If parameter.Tool IsNot Nothing Then
                                t.SocketLength = ParameterInfo.TorqueBattery.SocketLengthFromMotorSpeed.GetValueFor(parameter.Tool.Model).Invoke(t.MotorSpeedImpacting)
                            End If
                            t.SnugTorqueDetectionLevel = 0
                        End If
                    End If
                End Sub,
                Sub(h As ParameterInfo.HST)
                    ' Heads of type HST use just bytes 29-32, and byte 32 is read only from minor
                    ' 25 on.
                    h.ToolParameter = buffer(29)
                    h.Reverse = CType(buffer(30), ReverseMode)
                    h.SendGraph = buffer(31)
                    If framVersion.Minor >= 25 Then
                        h.AlwaysRejectReverse = buffer(32) <> 0
                    Else
                        h.AlwaysRejectReverse = False
                    End If
                End Sub)

            ' Byte 118 is read for every info kind, after and apart from the kind-specific layouts
            ' above.
            parameter.Socket = buffer(118)

            Return parameter
        End Function

        ''' <summary>
        ''' parameters must be the full list read earlier. The group data is a 25-byte name, a flag
        ''' byte at 25, then pairs from byte 26 of a one-based parameter number followed by a batch
        ''' count.
        ''' </summary>
        Public Function ReadGroup(number As Integer, parameters As IList(Of Parameter)) As Group
            If parameters Is Nothing Then Throw New ArgumentNullException("parameters")

            Dim buffer() As Byte = ReadChunk(_stream, 128)
            Dim group = New Group(number)

            group.Name = BitConverter2.ReadString(buffer, 0, 25)
            ' Bit 0 is inverted, so a clear bit means true.
            group.LockOnDone = (buffer(25) And (1 << 0)) = 0
            group.BatchOnParameter = (buffer(25) And (1 << 1)) <> 0
            group.Free = (buffer(25) And (1 << 2)) <> 0
            group.Noks = CType(((buffer(25) >> 3) And &H3), NokHandling)
            group.HasSubItemChanges = (buffer(25) And (1 << 7)) <> 0

            For i = 0 To Model.Group.MaxNumberOfParameters - 1
                Dim parameter = New GroupParameter()
                ' Slot i takes two bytes, so for i = 2 the parameter number comes from byte 30 and
                ' the batch from byte 31.
                Dim parameterNumber As Byte = buffer(26 + i * 2)
                If parameterNumber = 0 Then
                    parameter.Parameter = Nothing
                Else
                    parameterNumber = CByte(parameterNumber - 1)
                    If parameterNumber < parameters.Count Then
                        parameter.Parameter = parameters(parameterNumber)
                    Else
                        ' The message uses the zero-based slot index i, while the job messages
                        ' below use a one-based step number.
                        Throw New ArgumentException(String.Format("Invalid parameter number for parameter {0} in group {1}.", i, number))
                    End If
                End If

                parameter.Batch = buffer(27 + i * 2)

                ' Empty slots are dropped rather than kept as placeholders, so positions in
                ' group.Parameters do not match the stored slot numbers once any slot is empty.
                If parameter.Parameter IsNot Nothing Then group.Parameters.Add(parameter)
            Next

            Return group
        End Function

        ''' <summary>
        ''' Uses a 256-byte chunk. Byte 26 is the step count, and each step takes 4 bytes from byte
        ''' 27: item number at +0, batch at +1 and a flag byte at +2. Step i = 1, for example, uses
        ''' bytes 31, 32 and 33.
        ''' </summary>
        Public Function ReadJob(number As Integer, parameters As IList(Of Parameter), groups As IList(Of Group)) As Job
            If parameters Is Nothing Then Throw New ArgumentNullException("parameters")
            If groups Is Nothing Then Throw New ArgumentNullException("groups")

            Dim buffer() As Byte = ReadChunk(_stream, 256)
            Dim job = New Job(number)

            job.Name = BitConverter2.ReadString(buffer, 0, 25)
            job.LockOnDone = ((buffer(25) And (&H1)) = 0)
            job.BatchOnParameter = ((buffer(25) And (1 << 1)) <> 0)
            job.Noks = CType((buffer(25) >> 3) And &H3, NokHandling)
            job.HasSubItemChanges = (buffer(25) And (1 << 7)) <> 0

            ' The count is checked against the maximum before the loop, so a corrupt count cannot
            ' index past the chunk.
            Dim stepTotal As Integer = buffer(26)
            ' With the cap of 30, the highest i is 29. Its flag byte is at 29 + 116 = 145, inside
            ' the 256-byte chunk.
            If stepTotal > Model.Job.MaxNumberOfSteps Then Throw New ArgumentException(String.Format("Too many steps in job {0}.", number))
            For i = 0 To stepTotal - 1
                Dim itemIndex As Byte = buffer(27 + i * 4)
                Dim [step] = New JobStep()

                If itemIndex = 0 Then
                    [step].Item = Nothing
                Else
                    itemIndex = CByte(itemIndex - 1)
                    ' Bit 1 of the step's flag byte decides the lookup: when set, the one-based
                    ' item number indexes groups; when clear, it indexes parameters.
                    If (buffer(29 + i * 4) And (1 << 1)) <> 0 Then
                        If itemIndex < groups.Count Then
                            [step].Item = groups(itemIndex)
                        Else
                            ' The step number in the message is i + 1, which makes it one-based.
                            Throw New ArgumentNullException(String.Format("Invalid group number at step {0} in job {1}.", i + 1, number))
                        End If
                    Else
                        If itemIndex < parameters.Count Then
                            [step].Item = parameters(itemIndex)
                        Else
                            Throw New ArgumentNullException(String.Format("Invalid parameter number at step {0} in job {1}.", i + 1, number))
                        End If
                    End If
                End If

                [step].Batch = buffer(28 + i * 4)
                ' Steps whose item number is 0 are left out, so job.Steps can be shorter than the
                ' stored step count.
                If [step].Item IsNot Nothing Then job.Steps.Add([step])
            Next

            Return job
        End Function

        ''' <summary>
        ''' Fills a 512-byte buffer straight from the stream, without ReadChunk or any checksum. It
        ''' then decodes the first 400 bytes as 100 four-byte names into pfcs.ParameterNames, which
        ''' must therefore have at least 100 slots.
        ''' </summary>
        Public Sub ReadMachineNames(pfcs As PfcsSettings)
            Dim buffer(511) As Byte
            Dim total As Integer = 0
            ' Keeps calling Read until 512 bytes arrive or Read returns 0. If the stream ends
            ' early, the unfilled bytes stay zero and are still decoded as names.
            Do While total < buffer.Length
                Dim count As Integer = _stream.Read(buffer, total, buffer.Length - total)
                If count = 0 Then Exit Do
                total += count
            Loop

            For i = 0 To 99
                pfcs.ParameterNames(i) = BitConverter2.ReadString(buffer, i * 4, 4)
            Next

        End Sub

        ''' <summary>
        ''' Needs one Read call to return the whole chunk; any shorter count raises IOException. The
        ''' checksum check then covers the whole buffer, so callers only ever decode chunks that
        ''' passed it.
        ''' </summary>
        Private Function ReadChunk(stream As Stream, length As Integer) As Byte()
            Dim buffer(length - 1) As Byte
            If stream.Read(buffer, 0, length) <> length Then Throw New IOException("Not enough data available for read.")
            If Not ChecksumHelper.ValidateChecksum(buffer) Then Throw New IOException("Invalid checksum for chunk.")

            Return buffer
        End Function

        ''' <summary>
        ''' Turns a segment-relative index into an index of the underlying array before delegating,
        ''' so offset 0 of the segment maps to buffer.Offset.
        ''' </summary>
        Private Function ReadString(buffer As ListSegment(Of Byte), index As Integer, count As Integer) As String
            Return BitConverter2.ReadString(buffer.Array, buffer.Offset + index, count)
        End Function

        ''' <summary>
        ''' Applies the same relative-to-absolute offset translation as ReadString, for a UInt16
        ''' value.
        ''' </summary>
        Private Function ToUInt16(buffer As ListSegment(Of Byte), startIndex As Integer) As UInt16
            Return BitConverter.ToUInt16(buffer.Array, buffer.Offset + startIndex)
        End Function

        ''' <summary>
        ''' A fixed window over the range from offset to offset + count of an array. Items can be
        ''' read and written through the indexer, and writes go straight to the base array, but
        ''' every operation that changes the size throws NotSupportedException.
        ''' </summary>
        Private NotInheritable Class ListSegment(Of T)
            Implements IList(Of T)

            Private ReadOnly _base() As T
            Private ReadOnly _offset As Integer
            Private ReadOnly _count As Integer

            ''' <summary>
            ''' Covers the whole array, from offset 0 with its full length.
            ''' </summary>
            Public Sub New(ByVal base() As T)
                If base Is Nothing Then Throw New ArgumentNullException("base")
                _base = base
                _offset = 0
                _count = base.Length
            End Sub

            ''' <summary>
            ''' Accepts only windows that fit inside the array. With a 10-element base, offset 8 and
            ''' count 2 are accepted, while offset 8 and count 3 throw because 11 &gt; 10.
            ''' </summary>
            Public Sub New(ByVal base() As T, ByVal offset As Integer, ByVal count As Integer)
                If base Is Nothing Then Throw New ArgumentNullException("base")
                If offset < 0 Then Throw New ArgumentException("Offset cannot be negative.", "offset")
                If offset > base.Count Then Throw New ArgumentException("Offset must be less than the size of the collection.", "offset")
                If count > base.Count Then Throw New ArgumentException("Count must be less than the size of the collection.", "count")
                If offset + count > base.Count Then Throw New ArgumentException("Offset and Count refer do not refer to a valid range in the collection.")

                _base = base
                _offset = offset
                _count = count
            End Sub

            Public ReadOnly Property Array() As T()
                Get
                    Return _base
                End Get
            End Property

            Public ReadOnly Property Offset() As Integer
                Get
                    Return _offset
                End Get
            End Property

            Public Sub Add(item As T) Implements ICollection(Of T).Add
                Throw New NotSupportedException("Cannot add items to a ListSegment.")
            End Sub

            Public Sub Clear() Implements ICollection(Of T).Clear
                Throw New NotSupportedException("Cannot clear items in a ListSegment.")
            End Sub

            ''' <summary>
            ''' Searches from _offset onward and then checks that the match lies before the window's
            ''' end. A miss returns -1, which is below any non-negative _offset, so it yields False.
            ''' </summary>
            Public Function Contains(item As T) As Boolean Implements ICollection(Of T).Contains
                Dim index = System.Array.IndexOf(_base, item, _offset)
                Return index >= _offset AndAlso index < _offset + _count
            End Function

            ''' <summary>
            ''' Copies just the window's elements, in order, into array starting at arrayIndex,
            ''' after checking that they all fit.
            ''' </summary>
            Public Sub CopyTo(array() As T, arrayIndex As Integer) Implements ICollection(Of T).CopyTo
                If array Is Nothing Then Throw New ArgumentNullException("array")
                If arrayIndex < 0 Then Throw New ArgumentOutOfRangeException("Index cannot be negative.", "arrayIndex")
                If arrayIndex + _count > array.Length Then Throw New ArgumentOutOfRangeException("Not enough space is available in the array from the specified index.")

                For i = 0 To _count - 1
                    array(arrayIndex + i) = _base(_offset + i)
                Next
            End Sub

            Public ReadOnly Property Count() As Integer Implements ICollection(Of T).Count
                Get
                    Return _count
                End Get
            End Property

            ''' <summary>
            ''' Reports the base array's flag rather than the segment's own behaviour, even though
            ''' Add, Insert and Remove always throw.
            ''' </summary>
            Public ReadOnly Property IsReadOnly() As Boolean Implements ICollection(Of T).IsReadOnly
                Get
                    Return _base.IsReadOnly
                End Get
            End Property

            Public Function Remove(item As T) As Boolean Implements ICollection(Of T).Remove
                Throw New NotSupportedException("Cannot remove items from a ListSegment.")
            End Function

            ''' <summary>
            ''' Returns a window-relative position. With offset 4, a match at base index 6 returns
            ''' 2, and a match past the window returns -1.
            ''' </summary>
            Public Function IndexOf(item As T) As Integer Implements IList(Of T).IndexOf
                Dim index = System.Array.IndexOf(_base, item, _offset)
                If index < _offset OrElse index >= _offset + _count Then
                    Return -1
                Else
                    Return index - _offset
                End If
            End Function

            Public Sub Insert(index As Integer, item As T) Implements IList(Of T).Insert
                Throw New NotSupportedException("Cannot add items to a ListSegment.")
            End Sub

            ''' <summary>
            ''' Bounds are checked against the window, not the base array, so index 0 is always the
            ''' element at _offset.
            ''' </summary>
            Default Public Property Item(index As Integer) As T Implements IList(Of T).Item
                Get
                    If index < 0 OrElse index >= _count Then Throw New ArgumentException("Index must be non-negative and less than the size of the collection.", "index")

                    Return _base(_offset + index)
                End Get
                Set(value As T)
                    If index < 0 OrElse index >= _count Then Throw New ArgumentException("Index must be non-negative and less than the size of the collection.", "index")

                    _base(_offset + index) = value
                End Set
            End Property

            Public Sub RemoveAt(index As Integer) Implements IList(Of T).RemoveAt
                Throw New NotSupportedException("Cannot remove items from a ListSegment.")
            End Sub

            Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
                Return New SegmentEnumerator(Me)
            End Function

            Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
                Return GetEnumerator()
            End Function

            ''' <summary>
            ''' Starts before the first element at index -1. Each MoveNext advances by one, and
            ''' Current reads through the owner's indexer, so reading Current before the first
            ''' MoveNext or after the last one throws ArgumentException.
            ''' </summary>
            Private NotInheritable Class SegmentEnumerator
                Implements IEnumerator(Of T)

                Private ReadOnly _owner As ListSegment(Of T)
                Private _currentIndex As Integer

                Public Sub New(owner As ListSegment(Of T))
                    _owner = owner
                    Reset()
                End Sub

                Public ReadOnly Property Current() As T Implements IEnumerator(Of T).Current
                    Get
                        Return _owner.Item(_currentIndex)
                    End Get
                End Property

                Private ReadOnly Property IEnumerator_Current() As Object Implements IEnumerator.Current
                    Get
                        Return Current
                    End Get
                End Property

                ''' <summary>
                ''' Once the index reaches the count it stays there, so further MoveNext calls keep
                ''' returning False until Reset.
                ''' </summary>
                Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                    If _currentIndex >= _owner._count Then
                        Return False
                    Else
                        _currentIndex += 1
                        Return _currentIndex < _owner._count
                    End If
                End Function

                Public Sub Reset() Implements IEnumerator.Reset
                    _currentIndex = -1
                End Sub

                Public Sub Dispose() Implements IDisposable.Dispose
                    'Nothing to dispose
                End Sub

            End Class

        End Class
    End Class

End Namespace
