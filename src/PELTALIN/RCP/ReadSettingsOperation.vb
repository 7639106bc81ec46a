' Reads a controller's whole configuration from a device as one chain of request and response
' steps, and hands the result to the caller in a single combined settings object. Each
' continuation parses the previous response into settings objects created up front and shared by
' every closure, then sends the next command, so the order is fixed: Settings, date and time, IP,
' ACOP, ToolsNet, PFCS, four PFCS interface pages, then PLC settings. The last three stages pair a
' parse delegate with a next-command delegate through the EvenIfUnsupported helpers. The progress
' callback runs once, in the final step.
Imports ZenroRo.Extensions
Imports WELVANEX.Configurator.RCP

Namespace PELTALIN.RCP
	Friend NotInheritable Class ReadSettingsOperation
		Inherits WELVANEX.Configurator.RCP.RcpOperation(Of WELVANEX.Configurator.PELTALIN.Model.ControllerSettings)

		Public Sub New(context As WELVANEX.Configurator.RCP.RcpDeviceContext)
			MyBase.New(context)
		End Sub

		''' <summary>
		''' Returns the task of the whole chain, so the caller observes completion or failure of
		''' every step through one task.
		''' </summary>
		Protected Overrides Function Execute(methods As ZenroRo.Reactive.Communication.IProtocolOperationMethods, cancellationToken As Threading.CancellationToken, progress As Action(Of WELVANEX.Configurator.PELTALIN.Model.ControllerSettings)) As Threading.Tasks.Task
			Dim qualifier = New WELVANEX.Configurator.Model.QualifierSettings
			Dim acop = New WELVANEX.Configurator.Model.AcopSettings
			Dim eip = New WELVANEX.Configurator.Model.EipSettings
			Dim toolsNet = New WELVANEX.Configurator.PELTALIN.Model.ToolsNetSettings
			Dim pfcs = New WELVANEX.Configurator.PELTALIN.Model.PfcsSettings
			Dim profinet = New WELVANEX.Configurator.Model.ProfinetSettings

			' The Settings request asks for revision 11, the highest revision the offset table
			' below handles.
			Return Context.SendRevisedCommand(methods, cancellationToken, WELVANEX.Configurator.RCP.RcpCommand.Settings, 11).Then(
				Function(resp)
					' The revision is read from byte 6 of the raw response, while every field
					' below comes from the extracted data block.
					Dim pd = WELVANEX.Configurator.RCP.RcpDeviceContext.ExtractCommandData(resp)

					' cbeep, vol, btmh, btml, bt3, ctmh, ctml, ct3, rttmh, rttml, rt2, brc, rfg, br3, bs4, 
					' xch, BP, typ, num
					Dim revision = resp(6)

					' Byte 0 packs three flags. For example, pd(0) = &H5 turns BeepOnBatch and
					' BeepOnCycle on and leaves BeepOnReject off.
					qualifier.BeepOnBatch = (pd(0) And &H1) <> 0
					qualifier.BeepOnReject = (pd(0) And &H2) <> 0
					qualifier.BeepOnCycle = (pd(0) And &H4) <> 0
					qualifier.Volume = pd(1)
					' Each timeout is two bytes read in the platform's byte order and taken as
					' milliseconds. On a little-endian host, bytes E8 03 give 1000 ms.
					qualifier.BatchTimeout = TimeSpan.FromMilliseconds(BitConverter.ToUInt16(pd, 2))
					qualifier.CycleTimeout = TimeSpan.FromMilliseconds(BitConverter.ToUInt16(pd, 4))
					qualifier.RejectTimeout = TimeSpan.FromMilliseconds(BitConverter.ToUInt16(pd, 6))
					qualifier.BarCodeBaudRate = pd(8)
					qualifier.RequireVinToStart = (pd(9) And &H1) <> 0
					qualifier.ClearVinOnComplete = (pd(9) And &H2) <> 0
					qualifier.RadioTransmitCount = pd(10)
					qualifier.RadioBufferSize = pd(11)
					qualifier.XbeeChannel = pd(12)
					' Every guard is "revision greater than n", so fields add up as the revision
					' rises. A revision 1 reply sets only the base fields above.
					If revision > 1 Then
						qualifier.Noks = pd(13)
						qualifier.BatchResetButton = pd(14)
					End If
					If revision > 2 Then
						qualifier.SerialPrintFormat = pd(15)
					End If
					If revision > 3 Then
						' Byte 9 holds flags from several revisions: bits 0 and 1 always, bit 2
						' from revision 4, and bit 5 (&H20) from revision 8.
						qualifier.BypassVerificationInputs = (pd(9) And &H4) <> 0
						qualifier.StartupType = pd(16)
						qualifier.StartupNumber = pd(17)
					End If
					If revision > 7 Then
						qualifier.LockOperationInProgress = (pd(9) And &H20) <> 0
					End If
					If revision > 9 Then
						' Takes eight bytes, 20 to 27, which is why the name starts at &H1C for
						' revision 10.
						qualifier.SerialPrintFields = BitConverter.ToUInt64(pd, 20)
					End If
					If revision > 10 Then
						' Unlike the other qualifier timeouts, this one is counted in minutes,
						' from bytes 28 and 29.
						qualifier.SmartBatteryTimeout = TimeSpan.FromMinutes(BitConverter.ToUInt16(pd, 28))
					End If

					' Offset may change, so we store it here
					Dim offset As Integer
					' The name follows the last revision-dependent field, so its start moves with
					' the revision. Revision 11 gives &H1E = 30, just past the two-byte timeout at
					' 28. Any revision outside 1 to 11 throws here, before another command is
					' sent.
					Select Case revision
						Case 1
							offset = &HD
						Case 2
							offset = &HF
						Case 3
							offset = &H10
						Case 4, 5
							offset = &H12
						Case 6
							offset = &H13
						Case 7, 8, 9
							offset = &H14
						Case 10
							offset = &H1C
						Case 11
							offset = &H1E
						Case Else
							Throw New WELVANEX.Configurator.RCP.RcpCommandFailedException(WELVANEX.Configurator.RCP.RcpCommand.Settings, revision, 2)
					End Select

					' Name
					qualifier.Name = WELVANEX.Configurator.RCP.RcpDeviceContext.ReadFinalString(pd, offset, 25)

					' Date & Time
					Return methods.SendCommand(Context.BuildCommand(WELVANEX.Configurator.RCP.RcpCommand.GetDateTime), cancellationToken)
				End Function).Then(
				Function(resp)
					Dim pd = WELVANEX.Configurator.RCP.RcpDeviceContext.ExtractCommandData(resp)

					' ydh, ydl, ytd, mntd, dd, hrn, mnu, sd
					qualifier.TimeOffset = BitConverter2.ReadDate(pd, &H0) - Date.Now

					' IP settings
					Return methods.SendCommand(Context.BuildCommand(WELVANEX.Configurator.RCP.RcpCommand.GetIpSettings), cancellationToken)
				End Function).Then(
				Function(resp)
					Dim pd = WELVANEX.Configurator.RCP.RcpDeviceContext.ExtractCommandData(resp)
					' Three 4-byte addresses at 0, 4 and 8, followed by a DHCP flag byte at &HC.
					qualifier.IpAddress = BitConverter2.ReadIp(pd, &H0)
					qualifier.SubnetMask = BitConverter2.ReadIp(pd, &H4)
					qualifier.Gateway = BitConverter2.ReadIp(pd, &H8)
					qualifier.UseDhcp = pd(&HC) <> 0

					' ACOP settings
					Return methods.SendCommand(Context.BuildCommand(WELVANEX.Configurator.RCP.RcpCommand.GetAcopSettings), cancellationToken)
				End Function).Then(
				Function(resp)
					Dim pd = WELVANEX.Configurator.RCP.RcpDeviceContext.ExtractCommandData(resp)

					' ACOP intervals are counted in seconds, not the milliseconds used for the
					' qualifier timeouts.
					acop.KeepAlive = TimeSpan.FromSeconds(BitConverter.ToUInt16(pd, &H0))
					acop.AckTimeout = TimeSpan.FromSeconds(BitConverter.ToUInt16(pd, &H2))
					acop.Port = BitConverter.ToUInt16(pd, &H4)
					acop.CellId = BitConverter.ToUInt16(pd, &H6)
					acop.ChannelId = pd(&H8)
					acop.Retries = pd(&H9)
					acop.OPCommandsEnabled = pd(&HA) <> 0
					acop.TransmitRejects = pd(&HB) <> 0
					acop.ProtocolType = pd(&HC)

					' Toolsnet 64001 settings
					Return methods.SendCommand(Context.BuildCommand(WELVANEX.Configurator.RCP.RcpCommand.ToolsNet, 2), cancellationToken)
				End Function).Then(
				Function(resp)
					Dim pd = WELVANEX.Configurator.RCP.RcpDeviceContext.ExtractCommandData(resp)

					toolsNet.PimAddress = BitConverter2.ReadIp(pd, &H0)
					toolsNet.PimPort = BitConverter.ToUInt16(pd, &H4)
					toolsNet.PimRetryInterval = TimeSpan.FromSeconds(BitConverter.ToUInt16(pd, &H6))
					toolsNet.ResultTimeout = TimeSpan.FromSeconds(BitConverter.ToUInt16(pd, &H8))
					toolsNet.KeepAlive = TimeSpan.FromSeconds(BitConverter.ToUInt16(pd, &HA))
					toolsNet.SystemType = BitConverter.ToUInt32(pd, &HC)
					' Four 4-byte system numbers fill &H10 to &H1F, and the station numbers fill
					' &H20 to &H2F. For example, i = 2 reads from &H18 and then &H28.
					For i = 0 To 3
						toolsNet.SystemNumbers(i) = BitConverter.ToUInt32(pd, &H10 + 4 * i)
					Next i
					For i = 0 To 3
						toolsNet.StationNumbers(i) = BitConverter.ToUInt32(pd, &H20 + 4 * i)
					Next i
					toolsNet.Retries = pd(&H30)
					' The low four bits of byte &H31 map to Enabled(0) through Enabled(3). A value
					' of &H5 enables interfaces 0 and 2.
					toolsNet.Enabled(0) = (pd(&H31) And &H1) <> 0
					toolsNet.Enabled(1) = (pd(&H31) And &H2) <> 0
					toolsNet.Enabled(2) = (pd(&H31) And &H4) <> 0
					toolsNet.Enabled(3) = (pd(&H31) And &H8) <> 0

					' PFCS
					Return methods.SendCommand(Context.BuildCommand(WELVANEX.Configurator.RCP.RcpCommand.Pfcs, 1), cancellationToken)
				End Function).ParseAndNextEvenIfUnsupported(
				Sub(pd)

					' Ports are 2 bytes each and machine names 4 bytes each. For i = 3 this reads
					' ports at &HA and &H12, and names at &H20 and &H30.
					pfcs.ServerAddress = BitConverter2.ReadIp(pd, 0)
					For i = 0 To 3
						pfcs.SolicitedPorts(i) = BitConverter.ToUInt16(pd, &H4 + 2 * i)
						pfcs.UnsolicitedPorts(i) = BitConverter.ToUInt16(pd, &HC + 2 * i)
						pfcs.SolicitedMachineNames(i) = BitConverter2.ReadString(pd, &H14 + 4 * i, 4)
						pfcs.UnsolicitedMachineNames(i) = BitConverter2.ReadString(pd, &H24 + 4 * i, 4)
					Next i
					pfcs.AckTimeout = TimeSpan.FromSeconds(BitConverter.ToUInt16(pd, &H34))
					pfcs.KeepAlive = TimeSpan.FromSeconds(BitConverter.ToUInt16(pd, &H36))
					pfcs.Retries = pd(&H38)
					' Six consecutive flag bytes, &H39 to &H3E, are each spread by
					' ReadInterfaceFlags into its own per-interface array.
					BitConverter2.ReadInterfaceFlags(pd, &H39, pfcs.SolicitedEnabled)
					BitConverter2.ReadInterfaceFlags(pd, &H3A, pfcs.UnsolicitedEnabled)
					BitConverter2.ReadInterfaceFlags(pd, &H3B, pfcs.SolicitedAuto)
					BitConverter2.ReadInterfaceFlags(pd, &H3C, pfcs.UnsolicitedAuto)
					BitConverter2.ReadInterfaceFlags(pd, &H3D, pfcs.StoreResultsAcrossDowntime)
					BitConverter2.ReadInterfaceFlags(pd, &H3E, pfcs.SingleSolicitedName)
				End Sub,
				Function()
					' PFCS Interfaces
					Return methods.SendCommand(Context.BuildCommand(WELVANEX.Configurator.RCP.RcpCommand.PfcsInterfaces, 1, {1, 1, 40}), cancellationToken)
				End Function).ParseAndNextEvenIfUnsupported(
				Sub(pd)

					' Forty 4-byte names, matching the 40 in the request, take up bytes 0 to 159.
					For i = 0 To 39
						pfcs.Interface1Names(i) = BitConverter2.ReadString(pd, i * 4, 4)
					Next i
				End Sub,
				Function()
					' PFCS Interfaces
					Return methods.SendCommand(Context.BuildCommand(WELVANEX.Configurator.RCP.RcpCommand.PfcsInterfaces, 1, {2, 1, 40}), cancellationToken)
				End Function).ParseAndNextEvenIfUnsupported(
				Sub(pd)
					For i = 0 To 39
						pfcs.Interface2Names(i) = BitConverter2.ReadString(pd, i * 4, 4)
					Next i
				End Sub,
				Function()
					' PFCS Interfaces
					Return methods.SendCommand(Context.BuildCommand(WELVANEX.Configurator.RCP.RcpCommand.PfcsInterfaces, 1, {3, 1, 40}), cancellationToken)
				End Function).ParseAndNextEvenIfUnsupported(
				Sub(pd)
					For i = 0 To 39
						pfcs.Interface3Names(i) = BitConverter2.ReadString(pd, i * 4, 4)
					Next i
				End Sub,
				Function()
					' PFCS Interfaces
					Return methods.SendCommand(Context.BuildCommand(WELVANEX.Configurator.RCP.RcpCommand.PfcsInterfaces, 1, {4, 1, 40}), cancellationToken)
				End Function).ParseAndNextEvenIfUnsupported(
				Sub(pd)
					For i = 0 To 39
						pfcs.Interface4Names(i) = BitConverter2.ReadString(pd, i * 4, 4)
					Next i
				End Sub,
				Function()
					' PLC settings
					Return methods.SendCommand(Context.BuildCommand(WELVANEX.Configurator.RCP.RcpCommand.PlcSettings, 1), cancellationToken)

				End Function).ParseAndCompleteEvenIfUnsupported(
				Sub(pd)
					' Only the first byte of the PLC reply is used, and any nonzero value means
					' enabled.
					profinet.Enabled = pd(0) <> 0
				End Sub,
				Sub()
					' Builds the combined result from all six objects. This is the only place the
					' progress callback is invoked.
					progress.Invoke(New WELVANEX.Configurator.PELTALIN.Model.ControllerSettings(qualifier, acop, eip, toolsNet, pfcs, profinet))
				End Sub)
		End Function
	End Class
End Namespace
