' Decodes controller memory records read from a stream into configurator model objects: counters,
' controller settings, tools, parameters and jobs. Each public read except the PFCS name lookup
' takes the next fixed-length chunk from the stream's current position through ReadChunk, which
' checks the length and the checksum. Calls must therefore follow the record order in the stream.
' ReadSettings takes a layout version from two bytes of its own chunk and passes it to the section
' parsers, which switch layouts on its minor number; ReadParameter takes a version supplied by the
' caller. Tools and parameters read earlier are passed back in to resolve the one-based references
' stored in parameter and job records.
Imports System.IO
Imports ZenroRo

Namespace PELTALIN.Serialization.Fram.v2
	''' <summary>
	''' Helper to read a record into objects.
	''' </summary>
	Friend NotInheritable Class Reader

		''' <summary>
		''' Every read uses this stream. Each chunk read advances its position, and ReadSettings
		''' also moves it away and back.
		''' </summary>
		Private ReadOnly _stream As Stream

		''' <summary>
		''' Creates a reader.
		''' </summary>
		Public Sub New(
							<Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2213", Justification:="Disposal is handled by the calling component.")> ByVal stream As Stream)
			' Only readability is checked here, but ReadSettings also sets Position, which needs a
			' seekable stream. The Reader never disposes the stream.
			If stream Is Nothing Then
				Throw New ArgumentNullException("stream")
			ElseIf Not stream.CanRead Then
				Throw New ArgumentException("Stream must be readable.", "stream")
			End If
			Me._stream = stream
		End Sub

		''' <summary>
		''' Reads the shared counters.
		''' </summary>
		Public Function ReadSharedCounters() As Counters
			' In the 128-byte chunk, sixteen 32-bit tool cycle counters fill offsets 0 to 63. The
			' eight holding counters start at 68, so the last one (i = 7) sits at 68 + 28 = 96 and
			' ends at byte 99. Bytes 64 to 67 are not read.
			Dim buffer As Byte() = ReadChunk(_stream, &H80)
			Dim result As New Counters
			For i As Integer = 0 To result.ToolCycle.Length - 1
				result.ToolCycle(i) = BitConverter.ToUInt32(buffer, i * 4)
			Next
			For i As Integer = 0 To result.HoldingToolCycle.Length - 1
				result.HoldingToolCycle(i) = BitConverter.ToUInt32(buffer, i * 4 + 68)
			Next
			Return result
		End Function

		''' <summary>
		''' Reads the operation counters.
		''' </summary>
		Public Sub ReadOperationCounters()
			' The 256-byte chunk is read and checksum-checked only to move the stream past it; its
			' contents are discarded.
			ReadChunk(_stream, &H100)
		End Sub

		''' <summary>
		''' Reads the settings.
		''' </summary>
		Public Function ReadSettings() As Tuple(Of WELVANEX.Configurator.PELTALIN.Model.ControllerSettings, Version)
			' Everything except the PFCS machine names comes from this one 896-byte chunk.
			Dim buffer As Byte() = ReadChunk(_stream, &H380)
			' Bytes 886 and 887 give the major and minor layout version; every version check in
			' the parsers below tests only Minor.
			Dim version As New Version(buffer(886), buffer(887))
			' PeekLaterChunkWithoutChecksum runs after the chunk above has been read. It puts the
			' stream back just past that chunk, so the next sequential read is unaffected.
			Return Tuple.Create(New WELVANEX.Configurator.PELTALIN.Model.ControllerSettings(
				ParseQualifier(buffer, version),
				ParseAcop(buffer),
				ParseEip(buffer, version),
				ParseToolsNet(buffer, version),
				ParsePfcs(buffer, PeekLaterChunkWithoutChecksum(_stream, &H9100, &H280), version),
				ParseProfinet(buffer, version)), version)
		End Function

		''' <summary>
		''' Reads the first 0x50 bytes of the settings chunk. Several options share one byte as bit
		''' flags: byte 0x24 = 5 sets BeepOnBatch and BeepOnCycle but not BeepOnReject.
		''' </summary>
		Private Function ParseQualifier(ByVal buffer As Byte(), ByVal version As Version) As WELVANEX.Configurator.Model.QualifierSettings
			Dim result As New WELVANEX.Configurator.Model.QualifierSettings
			result.Name = BitConverter2.ReadString(buffer, &H0, &H19)
			result.Password = BitConverter2.ReadString(buffer, &H19, &HA)
			result.XbeeChannel = buffer(&H23)
			result.BeepOnBatch = (buffer(&H24) And 1) <> 0
			result.BeepOnReject = (buffer(&H24) And 2) <> 0
			result.BeepOnCycle = (buffer(&H24) And 4) <> 0
			result.Volume = buffer(&H25)
			' The three timeouts are 16-bit millisecond counts, so each is capped at 65,535 ms.
			result.BatchTimeout = TimeSpan.FromMilliseconds(BitConverter.ToUInt16(buffer, &H26))
			result.CycleTimeout = TimeSpan.FromMilliseconds(BitConverter.ToUInt16(buffer, &H28))
			result.RejectTimeout = TimeSpan.FromMilliseconds(BitConverter.ToUInt16(buffer, &H2A))
			result.IpAddress = BitConverter2.ReadIp(buffer, &H2C)
			result.SubnetMask = BitConverter2.ReadIp(buffer, &H30)
			result.Gateway = BitConverter2.ReadIp(buffer, &H34)
			result.BarCodeBaudRate = buffer(&H38)
			' Byte 0x39 packs the network and VIN options in bits 0 to 3 and bit 6; bits 4, 5 and
			' 7 are not read.
			result.UseDhcp = (buffer(&H39) And 1) <> 0
			result.RequireVinToStart = (buffer(&H39) And 2) <> 0
			result.ClearVinOnComplete = (buffer(&H39) And 4) <> 0
			result.BypassVerificationInputs = (buffer(&H39) And 8) <> 0
			result.LockOperationInProgress = (buffer(&H39) And &H40) <> 0
			result.RadioTransmitCount = buffer(&H3A)
			result.RadioBufferSize = buffer(&H3B)
			result.Noks = CType(buffer(&H3C), NokHandling)
			result.BatchResetButton = CType(buffer(&H3D), WELVANEX.Configurator.Model.ButtonVisibility)
			result.SerialPrintFormat = CType(buffer(&H3E), WELVANEX.Configurator.Model.SerialPrintFormat)
			result.StartupType = buffer(&H3F)
			result.StartupNumber = buffer(&H40)
			' Before minor 10 the print field mask is not stored, so a fixed mask is applied; from
			' minor 10 on it is the 64-bit value at 0x48.
			If version.Minor < 10 Then
				result.SerialPrintFields = CType(&H1FFFFFFFUL, WELVANEX.Configurator.Model.PrintFields)
			Else
				result.SerialPrintFields = CType(BitConverter.ToUInt64(buffer, &H48), WELVANEX.Configurator.Model.PrintFields)
			End If
			' Before minor 18 AllowDefaultOffsets is True; from minor 18 it is bit 0 of byte 0x41.
			If version.Minor < 18 Then
				result.AllowDefaultOffsets = True
			Else
				result.AllowDefaultOffsets = (buffer(&H41) And &H1) <> &H0
			End If
			Return result
		End Function

		''' <summary>
		''' The ACOP settings occupy 0x80 to 0x8C, and the keep-alive and ack timeout are whole
		''' seconds in 16 bits.
		''' </summary>
		Private Function ParseAcop(ByVal buffer As Byte()) As WELVANEX.Configurator.Model.AcopSettings
			Return New WELVANEX.Configurator.Model.AcopSettings With {
				.KeepAlive = TimeSpan.FromSeconds(BitConverter.ToUInt16(buffer, &H80)),
				.AckTimeout = TimeSpan.FromSeconds(BitConverter.ToUInt16(buffer, &H82)),
				.Port = BitConverter.ToUInt16(buffer, &H84),
				.CellId = BitConverter.ToUInt16(buffer, &H86),
				.ChannelId = buffer(&H88),
				.Retries = buffer(&H89),
				.OPCommandsEnabled = buffer(&H8A) <> 0,
				.TransmitRejects = buffer(&H8B) <> 0,
				.ProtocolType = CType(buffer(&H8C), WELVANEX.Configurator.Model.ProtocolType)
			}
		End Function

		Private Function ParseEip(ByVal buffer As Byte(), ByVal version As Version) As WELVANEX.Configurator.Model.EipSettings
			Return New WELVANEX.Configurator.Model.EipSettings With {
				.Port = BitConverter.ToUInt16(buffer, &HC0)
			}
		End Function

		''' <summary>
		''' The ToolsNet settings start at 0x100. The four system numbers and four station numbers
		''' are consecutive 32-bit values, so StationNumbers(2) comes from 0x120 + 8 = 0x128.
		''' </summary>
		Private Function ParseToolsNet(ByVal buffer As Byte(), ByVal version As Version) As WELVANEX.Configurator.PELTALIN.Model.ToolsNetSettings
			Dim result As New WELVANEX.Configurator.PELTALIN.Model.ToolsNetSettings
			result.PimAddress = BitConverter2.ReadIp(buffer, &H100)
			result.PimPort = BitConverter.ToUInt16(buffer, &H104)
			result.PimRetryInterval = TimeSpan.FromSeconds(BitConverter.ToUInt16(buffer, &H106))
			result.ResultTimeout = TimeSpan.FromSeconds(BitConverter.ToUInt16(buffer, &H108))
			result.KeepAlive = TimeSpan.FromSeconds(BitConverter.ToUInt16(buffer, &H10A))
			result.SystemType = BitConverter.ToUInt32(buffer, &H10C)
			For i As Integer = 0 To 3
				result.SystemNumbers(i) = BitConverter.ToUInt32(buffer, &H110 + 4 * i)
			Next
			For i As Integer = 0 To 3
				result.StationNumbers(i) = BitConverter.ToUInt32(buffer, &H120 + 4 * i)
			Next
			result.Retries = buffer(&H130)
			' Before minor 2 one byte enables all four interfaces together; later versions keep
			' per-interface flags in that byte, decoded by ReadInterfaceFlags.
			If version.Minor < 2 Then
				result.Enabled(0) = buffer(&H131) <> 0
				result.Enabled(1) = buffer(&H131) <> 0
				result.Enabled(2) = buffer(&H131) <> 0
				result.Enabled(3) = buffer(&H131) <> 0
			Else
				BitConverter2.ReadInterfaceFlags(buffer, &H131, result.Enabled)
			End If
			Return result
		End Function

		''' <summary>
		''' Below minor 6 an empty PfcsSettings is returned without reading either buffer. Otherwise
		''' the settings come from 0x140 to 0x17E of the settings chunk and the names from the
		''' separate 640-byte block.
		''' </summary>
		Private Function ParsePfcs(ByVal controllerSettings As Byte(), ByVal names As Byte(), ByVal version As Version) As WELVANEX.Configurator.PELTALIN.Model.PfcsSettings
			If version.Minor < 6 Then
				Return New WELVANEX.Configurator.PELTALIN.Model.PfcsSettings
			End If

			Dim result As New WELVANEX.Configurator.PELTALIN.Model.PfcsSettings
			result.ServerAddress = BitConverter2.ReadIp(controllerSettings, &H140)
			' Each of the four interfaces has a 2-byte solicited port, a 2-byte unsolicited port
			' and two 4-byte names. For i = 3 these are at 0x14A, 0x152, 0x160 and 0x170.
			For i As Integer = 0 To 3
				result.SolicitedPorts(i) = BitConverter.ToUInt16(controllerSettings, &H144 + 2 * i)
				result.UnsolicitedPorts(i) = BitConverter.ToUInt16(controllerSettings, &H14C + 2 * i)
				result.SolicitedMachineNames(i) = BitConverter2.ReadString(controllerSettings, &H154 + 4 * i, 4)
				result.UnsolicitedMachineNames(i) = BitConverter2.ReadString(controllerSettings, &H164 + 4 * i, 4)
			Next
			result.AckTimeout = TimeSpan.FromSeconds(BitConverter.ToUInt16(controllerSettings, &H174))
			result.KeepAlive = TimeSpan.FromSeconds(BitConverter.ToUInt16(controllerSettings, &H176))
			result.Retries = controllerSettings(&H178)
			BitConverter2.ReadInterfaceFlags(controllerSettings, &H179, result.SolicitedEnabled)
			BitConverter2.ReadInterfaceFlags(controllerSettings, &H17A, result.UnsolicitedEnabled)
			BitConverter2.ReadInterfaceFlags(controllerSettings, &H17B, result.SolicitedAuto)
			BitConverter2.ReadInterfaceFlags(controllerSettings, &H17C, result.UnsolicitedAuto)
			BitConverter2.ReadInterfaceFlags(controllerSettings, &H17D, result.StoreResultsAcrossDowntime)
			BitConverter2.ReadInterfaceFlags(controllerSettings, &H17E, result.SingleSolicitedName)
			' The 640-byte name block holds four 160-byte areas, one per interface, at 0x0, 0xA0,
			' 0x140 and 0x1E0.
			ReadMachineNames(names, &H0, result.Interface1Names)
			ReadMachineNames(names, &HA0, result.Interface2Names)
			ReadMachineNames(names, &H140, result.Interface3Names)
			ReadMachineNames(names, &H1E0, result.Interface4Names)
			Return result
		End Function

		''' <summary>
		''' Fills indexes 0 to 39 with 4-byte names, covering 160 bytes from start. The names are
		''' assigned, not added, so the list must already hold at least 40 entries.
		''' </summary>
		Private Sub ReadMachineNames(ByVal buffer As Byte(), ByVal start As Integer, ByVal names As IList(Of String))
			For i As Integer = 0 To &H27
				names(i) = BitConverter2.ReadString(buffer, start + 4 * i, 4)
			Next
		End Sub

		Private Function ParseProfinet(ByVal buffer As Byte(), ByVal version As Version) As WELVANEX.Configurator.Model.ProfinetSettings
			' Profinet uses the same minor-6 cutoff as PFCS, and after it only bit 0 of byte 0x180
			' is used.
			If version.Minor < 6 Then
				Return New WELVANEX.Configurator.Model.ProfinetSettings
			End If
			Return New WELVANEX.Configurator.Model.ProfinetSettings With {
				.Enabled = ((buffer(&H180) And 1) <> 0)
			}
		End Function

		''' <summary>
		''' Reads a tool.
		''' </summary>
		Public Function ReadTool(ByVal number As Integer, ByVal group As WELVANEX.Configurator.Model.ToolGroup) As WELVANEX.Configurator.Model.Tool
			' Each tool is a 128-byte record, and Type is left unset for tools in the input group.
			Dim buffer As Byte() = ReadChunk(_stream, &H80)
			Dim result As New WELVANEX.Configurator.Model.Tool(number, group)
			If group <> WELVANEX.Configurator.Model.ToolGroup.Input Then
				result.Type = CType(buffer(&H0), ToolType)
			End If
			result.Address = BitConverter.ToUInt16(buffer, &H1)
			result.Name = BitConverter2.ReadString(buffer, &H3, &H19)
			result.SerialNumber = BitConverter2.ReadString(buffer, &H1C, &HE)
			' The two dates come from adjacent 7-byte slots at 0x2A and 0x31.
			result.LastCalibrationDate = BitConverter2.ReadDate(buffer, &H2A)
			result.NextCalibrationDate = BitConverter2.ReadDate(buffer, &H31)
			result.MaintenanceInterval = buffer(&H38)
			result.Version = New Version(buffer(&H39), buffer(&H3A))
			result.MaintenanceOptions = CType(buffer(&H3B), ToolMaintenance)
			result.LastPmCycleCount = BitConverter.ToUInt32(buffer, &H3C)
			result.CyclesBetweenPm = BitConverter.ToUInt32(buffer, &H40)
			result.Operator = buffer(&H44)
			result.Model = BitConverter2.ReadString(buffer, &H48, &H4)
			Return result
		End Function

		''' <summary>
		''' Reads a parameter.
		''' </summary>
		Public Function ReadParameter(ByVal number As Integer, ByVal [operator] As Integer, ByVal framVersion As Version, ByVal tools As IList(Of WELVANEX.Configurator.Model.Tool)) As WELVANEX.Configurator.Model.Parameter
			If tools Is Nothing Then
				Throw New ArgumentNullException("tools")
			End If

			' 128 = length of record.
			Dim buffer As Byte() = ReadChunk(_stream, 128)
			Dim result As New WELVANEX.Configurator.Model.Parameter(number, [operator])
			' Byte 0 is a one-based index into tools, and 0 means no tool. A value of 3 selects
			' tools(2), and it throws if tools holds only two entries.
			Dim toolNumber As Byte = buffer(&H0)
			If toolNumber = 0 Then
				result.Tool = Nothing
			Else
				toolNumber -= 1
				If toolNumber < tools.Count Then
					result.Tool = tools(toolNumber)
				Else
					Throw New ArgumentException(String.Format("Invalid tool number for parameter {0}.", number))
				End If
			End If

			result.Name = BitConverter2.ReadString(buffer, &H2, &H19)
			result.Batch = buffer(&H1B)
			' Byte 0x1C packs flags: bit 0 is inverted, bits 3 and 4 hold the NOK handling, and
			' bit 7 marks sub-item changes. For example, 0x18 gives LockOnBatch True and Noks
			' value 3.
			result.LockOnBatch = ((buffer(&H1C) And 1) = 0)
			result.Noks = CType((buffer(&H1C) >> 3) And 3, NokHandling)
			result.HasSubItemChanges = ((buffer(&H1C) And 128) <> 0)
			' Each handler below reads the area from 0x1D onward in the layout of one kind of
			' parameter info. The handlers overlap on the same bytes, so an offset has meaning
			' only inside its own handler.
			result.Info.Match(
				Sub(s)
					s.TimeBetweenCycles = TimeSpan.FromSeconds(BitConverter.ToUInt16(buffer, &H1D))
					s.TimeBetweenBatches = TimeSpan.FromSeconds(BitConverter.ToUInt16(buffer, &H1F))
				End Sub,
				Sub(s)
					s.CrossThreadReduction = buffer(&H1D)
					s.Buzzer = CType(buffer(&H1E), WELVANEX.Configurator.Model.BatteryBuzzer)
					' This field is stored in tenths of a second, so a stored 25 becomes 2.5
					' seconds.
					s.RundownErrorDetection = TimeSpan.FromSeconds(buffer(&H1F) / 10)
					s.Speed = buffer(&H20)
					s.Level = buffer(&H21)
					s.TorqueSetting = buffer(&H22)
					s.Led = CType(buffer(&H23), WELVANEX.Configurator.Model.LedSetting)
					s.MinRundownTime = TimeSpan.FromSeconds(buffer(&H24) / 10)
					' Before minor 10 the value is not stored, and the U member is used.
					If framVersion.Minor < 10 Then
						s.RetighteningPrevention = WELVANEX.Configurator.Model.RetighteningPrevention.U
					Else
						s.RetighteningPrevention = CType(buffer(&H25), WELVANEX.Configurator.Model.RetighteningPrevention)
					End If
					s.SocketExtensionMode = CType(buffer(&H26), WELVANEX.Configurator.Model.SocketExtension)
				End Sub,
				Sub()
				End Sub,
				Sub(i)
					i.TBC = TimeSpan.FromSeconds(BitConverter.ToUInt16(buffer, &H1D))
					i.TBB = TimeSpan.FromSeconds(BitConverter.ToUInt16(buffer, &H1F))
				End Sub,
				Sub(t)
					' Before minor 14 the torque limits are 16-bit values. From minor 14 they are
					' 32-bit, which moves TorqueMin by 2 bytes, moves the angles and later fields
					' by 4, and moves FunctionFlag from 0x27 to 0x4B.
					If framVersion.Minor < 14 Then
						t.NoLoadSpeed = BitConverter.ToUInt16(buffer, &H1D)
						t.RetighteningPrevention = TimeSpan.FromSeconds(buffer(&H1F) / 10)
						t.SoftStartDuration = TimeSpan.FromSeconds(buffer(&H20) / 10)
						t.SnugTorqueDetectionDelay = TimeSpan.FromSeconds(buffer(&H21) / 10)
						t.RundownErrorDetection = TimeSpan.FromSeconds(buffer(&H22) / 10)
						t.MotorSpeedImpacting = BitConverter.ToUInt16(buffer, &H23)
						' Torque values are stored in tenths, so 1234 becomes 123.4.
						t.ShutoffTorque = BitConverter.ToUInt16(buffer, &H25) / 10D
						t.FunctionFlag = buffer(&H27)
						t.TorqueMax = BitConverter.ToUInt16(buffer, &H29) / 10D
						t.TorqueMin = BitConverter.ToUInt16(buffer, &H2B) / 10D
						t.RundownAngleMax = BitConverter.ToUInt32(buffer, &H2D)
						t.AngleMax = BitConverter.ToUInt32(buffer, &H31)
						t.RundownAngleMin = BitConverter.ToUInt32(buffer, &H35)
						t.AngleMin = BitConverter.ToUInt32(buffer, &H39)
						t.TorqueMultiplier = BitConverter.ToUInt16(buffer, &H3D) / 100D
						' TorqueOffset is a signed value in hundredths, so -250 becomes -2.50; the
						' multiplier is an unsigned value in hundredths.
						t.TorqueOffset = BitConverter.ToInt32(buffer, &H41) / 100D
						t.ShutoffImpacts = BitConverter.ToUInt16(buffer, &H45)
						t.SnugDT = BitConverter.ToUInt32(buffer, &H49) / 100D
						t.SnugAngle = BitConverter.ToUInt32(buffer, &H4D)
						t.SeatingDetection = CType(buffer(&H51), WELVANEX.Configurator.Model.SeatingDetection)
						t.SendGraph = CType(buffer(&H52), WELVANEX.Configurator.Model.SendGraph)
					Else
						t.NoLoadSpeed = BitConverter.ToUInt16(buffer, &H1D)
						t.RetighteningPrevention = TimeSpan.FromSeconds(buffer(&H1F) / 10)
						t.SoftStartDuration = TimeSpan.FromSeconds(buffer(&H20) / 10)
						t.SnugTorqueDetectionDelay = TimeSpan.FromSeconds(buffer(&H21) / 10)
						t.RundownErrorDetection = TimeSpan.FromSeconds(buffer(&H22) / 10)
						t.MotorSpeedImpacting = BitConverter.ToUInt16(buffer, &H23)
						' Unit sits at 0x4C, between FunctionFlag at 0x4B and SnugDT at 0x4D.
						t.Unit = CType(buffer(&H4C), WELVANEX.Configurator.Model.TorqueUnit)
						t.ShutoffTorque = BitConverter.ToUInt32(buffer, &H25) / 10D
						t.TorqueMax = BitConverter.ToUInt32(buffer, &H29) / 10D
						t.TorqueMin = BitConverter.ToUInt32(buffer, &H2D) / 10D
						t.RundownAngleMax = BitConverter.ToUInt32(buffer, &H31)
						t.AngleMax = BitConverter.ToUInt32(buffer, &H35)
						t.RundownAngleMin = BitConverter.ToUInt32(buffer, &H39)
						t.AngleMin = BitConverter.ToUInt32(buffer, &H3D)
						t.TorqueMultiplier = BitConverter.ToUInt16(buffer, &H41) / 100D
						t.TorqueOffset = BitConverter.ToInt32(buffer, &H45) / 100D
						t.ShutoffImpacts = BitConverter.ToUInt16(buffer, &H49)
						t.FunctionFlag = buffer(&H4B)
						t.SnugDT = BitConverter.ToUInt32(buffer, &H4D) / 100D
						t.SnugAngle = BitConverter.ToUInt32(buffer, &H51)
						t.SeatingDetection = CType(buffer(&H55), WELVANEX.Configurator.Model.SeatingDetection)
						t.SendGraph = CType(buffer(&H56), WELVANEX.Configurator.Model.SendGraph)

						' The rehit fields are stored from minor 16 on; older records get zero
						' values.
						If framVersion.Minor >= 16 Then
							t.RehitTime = TimeSpan.FromSeconds(buffer(&H57) / 10)
							t.RehitRundownAngle = BitConverter.ToUInt32(buffer, &H59)
							t.RehitTotalAngle = BitConverter.ToUInt32(buffer, &H5D)
						Else
							t.RehitTime = TimeSpan.Zero
							t.RehitRundownAngle = 0UI
							t.RehitTotalAngle = 0UI
						End If

						' From minor 19 the record uses the spare bytes 0x43 and 0x44 (after the
						' 2-byte multiplier) and 0x58 (between RehitTime and RehitRundownAngle).
						If framVersion.Minor >= 19 Then
							t.FunctionFlag2 = buffer(&H43)
							t.SocketLength = CType(buffer(&H44), WELVANEX.Configurator.Model.SocketLength)
							t.SnugTorqueDetectionLevel = buffer(&H58)
						Else
							t.FunctionFlag2 = 0
							' With no stored socket length, the value comes from a lookup on the
							' tool model and the motor speed. The lookup relies on result.Tool,
							' which is why the tool is resolved before Match runs.
							t.SocketLength = WELVANEX.Configurator.Model.ParameterInfo.TorqueBattery.SocketLengthFromMotorSpeed.GetValueFor(
								result.Tool.Model).Invoke(t.MotorSpeedImpacting)
							t.SnugTorqueDetectionLevel = 0
						End If
					End If
				End Sub,
				Sub(h)
					h.ToolParameter = buffer(&H1D)
					h.Reverse = CType(buffer(&H1E), WELVANEX.Configurator.Model.ReverseMode)
					h.SendGraph = buffer(&H1F)
					' AlwaysRejectReverse is stored from minor 17 on; older records read as False.
					If framVersion.Minor >= 17 Then
						h.AlwaysRejectReverse = (buffer(&H20) <> 0)
					Else
						h.AlwaysRejectReverse = False
					End If
				End Sub)
			' Byte 0x76 holds the socket for every kind of parameter, outside the handler-specific
			' area.
			result.Socket = buffer(&H76)

			Return result
		End Function

		''' <summary>
		''' Reads a job.
		''' </summary>
		Public Function ReadJob(ByVal number As Integer, ByVal parameters As IList(Of WELVANEX.Configurator.Model.Parameter)) As WELVANEX.Configurator.Model.Job
			If parameters Is Nothing Then
				Throw New ArgumentNullException("parameters")
			End If

			' Each job is a 256-byte record.
			Dim buffer As Byte() = ReadChunk(_stream, &H100)
			Dim result As New WELVANEX.Configurator.Model.Job(number)
			result.Name = BitConverter2.ReadString(buffer, 0, &H19)
			' Bit 0 is inverted: a cleared bit sets the option. Bits 3 and 4 hold the NOK
			' handling.
			result.LockOnDone = ((buffer(&H19) And 1) = 0)
			result.BatchOnParameter = ((buffer(&H19) And 2) <> 0)
			result.Noks = CType(((buffer(&H19) >> 3) And 3), NokHandling)
			result.HasSubItemChanges = ((buffer(&H19) And 128) <> 0)
			Dim steps As Byte = buffer(&H1A)
			' At most 30 steps, one four-byte slot each. With steps = 30, the last slot starts at
			' 0x1B + 116 = 0x8F, well inside the 256-byte record.
			If steps > WELVANEX.Configurator.Model.Job.MaxNumberOfSteps Then
				Throw New ArgumentException(String.Format("Too many steps in job {0}.", number))
			End If
			' A steps byte of 0 skips the loop. Slot i holds the parameter number at 0x1B + 4i and
			' the batch at 0x1C + 4i, so for i = 2 these are 0x23 and 0x24.
			For i As Integer = 0 To steps - 1
				Dim paramNumber As Byte = buffer(&H1B + i * 4)
				' Slots with parameter 0 are skipped, so result.Steps can end up shorter than the
				' steps count.
				If paramNumber <> 0 Then
					Dim jobStep As New WELVANEX.Configurator.Model.JobStep
					' The reference is one-based, so 1 selects parameters(0). A value past
					' parameters.Count throws and reports the step as i + 1.
					paramNumber -= 1
					Dim unknown As Byte = buffer(&H1D + i * 4)
					If paramNumber < parameters.Count Then
						jobStep.Item = parameters(paramNumber)
					Else
						Throw New ArgumentException(String.Format("Invalid parameter number at step {0} in job {1}.", i + 1, number))
					End If
					jobStep.Batch = buffer(&H1C + i * 4)
					result.Steps.Add(jobStep)
				End If
			Next
			Return result
		End Function

		''' <summary>
		''' Reads exactly length bytes from the current position in a single Read call. The chunk is
		''' rejected if the read is short or if it fails ChecksumHelper.ValidateChecksum. On success
		''' the stream is left just past the chunk.
		''' </summary>
		Private Function ReadChunk(
									ByVal stream As Stream,
		 ByVal length As Integer) As Byte()
			Dim result(length - 1) As Byte
			If stream.Read(result, 0, length) <> length Then
				Throw New IOException("Not enough data available for read.")
			End If
			If Not ChecksumHelper.ValidateChecksum(result) Then
				Throw New IOException("Invalid checksum for chunk.")
			End If
			Return result
		End Function

		''' <summary>
		''' Reads length bytes at an absolute position (0x9100 in ReadSettings) with no checksum
		''' check, then restores the previous position so sequential chunk reads continue where they
		''' were. It needs a seekable stream.
		''' </summary>
		Private Function PeekLaterChunkWithoutChecksum(ByVal stream As Stream, ByVal index As Integer, ByVal length As Integer) As Byte()
			Dim result(length - 1) As Byte
			Dim oldPosition As Long = stream.Position
			stream.Position = index
			If stream.Read(result, 0, length) <> length Then
				Throw New IOException("Not enough data available for read.")
			End If
			stream.Position = oldPosition
			Return result
		End Function

		''' <summary>
		''' Counters from the fram.
		''' </summary>
		Friend NotInheritable Class Counters

			''' <summary>
			''' Tool cycle counters.
			''' </summary>
			Public ToolCycle() As UInt32

			''' <summary>
			''' Holding tool cycle counters.
			''' </summary>
			Public HoldingToolCycle() As UInt32

			''' <summary>
			''' Creates the counters.
			''' </summary>
			Public Sub New()
				' ReDim gives upper bounds, so ToolCycle holds 16 entries and HoldingToolCycle
				' holds 8, matching the loops in ReadSharedCounters.
				ReDim ToolCycle(15)
				ReDim HoldingToolCycle(7)
			End Sub

		End Class

	End Class

End Namespace
