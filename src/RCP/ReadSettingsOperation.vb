' Reads a controller's whole configuration as one chain of request and reply exchanges and reports
' it as a single ControllerSettings. Execute creates six empty settings objects up front, and
' every lambda in the chain captures them. Each step decodes the previous reply into one of those
' objects by fixed byte offsets, then sends the next command, so each command must stay paired
' with the step that parses its reply. The first reply is revision-dependent: its revision byte
' decides which optional qualifier fields exist and where the name starts. The combined result is
' reported through progress only in the final completion step.
Imports System.Threading
Imports ZenroRo.Common.Interfaces.Communication
Imports ZenroRo.Reactive.Communication
Imports ZenroRo.Common.Extensions
Imports ZenroRo.Reactive.Extensions
Imports WELVANEX.Configurator.Model
Imports System.Threading.Tasks
Imports ZenroRo.Extensions
Imports WELVANEX.Configurator.Model.Flash

Namespace RCP
    Friend NotInheritable Class ReadSettingsOperation
        Inherits RcpOperation(Of ControllerSettings)

        Public Sub New(context As RcpDeviceContext)
            MyBase.New(context)
        End Sub

        Protected Overrides Function Execute(
                                            methods As IProtocolOperationMethods,
                                            cancellationToken As CancellationToken, progress As Action(Of ControllerSettings)) As Task
            ' These six objects are filled piece by piece across the chained lambdas, which is why
            ' they are declared here rather than inside any one step; ControllerSettings is only
            ' built from them at the very end.
            Dim qual As New QualifierSettings
            Dim acop As New AcopSettings
            Dim eip As New EipSettings
            Dim toolsnet As New ToolsNetSettings
            Dim pfcs As New PfcsSettings
            Dim profinet As New ProfinetSettings

            ' The 13 passed here matches the highest revision the Select Case below can place the
            ' name for, so any revision that can reach the parser has a known layout.
            Return Context.SendRevisedCommand(methods, cancellationToken, RcpCommand.R_Qual, 13) _
                            .Then(Function(resp)
                                      Dim data = RcpDeviceContext.ExtractCommandData(resp)
                                      ' Byte 0 packs three beep flags as bits 0, 1 and 2; for
                                      ' example, a value of 5 turns on BeepOnBatch and BeepOnCycle
                                      ' but not BeepOnReject.
                                      qual.BeepOnBatch = (data(0) And 1) <> 0
                                      qual.BeepOnReject = (data(0) And 2) <> 0
                                      qual.BeepOnCycle = (data(0) And 4) <> 0
                                      qual.Volume = data(1)
                                      ' The three timeouts are 16-bit millisecond counts at bytes
                                      ' 2, 4 and 6, so each is capped at 65535 ms, just over 65
                                      ' seconds.
                                      qual.BatchTimeout = TimeSpan.FromMilliseconds(BitConverter2.ReadUInt16(data, 2))
                                      qual.CycleTimeout = TimeSpan.FromMilliseconds(BitConverter2.ReadUInt16(data, 4))
                                      qual.RejectTimeout = TimeSpan.FromMilliseconds(BitConverter2.ReadUInt16(data, 6))
                                      qual.BarCodeBaudRate = data(8)
                                      ' Byte 9 is a flag byte shared across revisions: bits 0 and
                                      ' 1 are read for every revision, bit 2 (value 4) only from
                                      ' revision 4 and bit 5 (value 32) only from revision 8.
                                      qual.RequireVinToStart = (data(9) And 1) <> 0
                                      qual.ClearVinOnComplete = (data(9) And 2) <> 0
                                      qual.RadioTransmitCount = data(10)
                                      qual.RadioBufferSize = data(11)
                                      qual.XbeeChannel = data(12)

                                      ' The revision that answered sits at index 6 of the reply.
                                      Dim rev = resp(6)
                                      ' Each test adds the fields a later revision appended, so
                                      ' "rev > 1" means revision 2 and up; older replies leave
                                      ' these properties at their defaults.
                                      If rev > 1 Then
                                          qual.Noks = CType(data(13), NokHandling)
                                          qual.BatchResetButton = CType(data(14), ButtonVisibility)
                                      End If
                                      If rev > 2 Then
                                          qual.SerialPrintFormat = CType(data(15), SerialPrintFormat)
                                      End If
                                      If rev > 3 Then
                                          qual.BypassVerificationInputs = (data(9) And 4) <> 0
                                          qual.StartupType = data(16)
                                          qual.StartupNumber = data(17)
                                      End If
                                      If rev > 7 Then
                                          qual.LockOperationInProgress = (data(9) And 32) <> 0
                                      End If
                                      If rev > 9 Then
                                          ' From revision 10 the print field mask is a 64-bit
                                          ' value taking bytes 20 to 27, which is why the smart
                                          ' battery timeout after it starts at byte 28.
                                          qual.SerialPrintFields = CType(BitConverter.ToUInt64(data, 20), PrintFields)
                                      End If
                                      If rev > 10 Then
                                          ' This timeout is stored in whole minutes, unlike the
                                          ' millisecond timeouts above; a stored 30 becomes 30
                                          ' minutes.
                                          qual.SmartBatteryTimeout = TimeSpan.FromMinutes(BitConverter2.ReadUInt16(data, 28))
                                      End If
                                      If rev > 11 Then
                                          qual.SerialPortUsage = CType(data(30), SerialPortUsage)
                                      End If
                                      If rev > 12 Then
                                          qual.AllowDefaultOffsets = (data(31) And 1) <> 0
                                      End If

                                      ' The name always follows the last field its revision
                                      ' defines. Revision 1 ends with XbeeChannel at byte 12, so
                                      ' the name starts at 13; revision 10 ends with the mask at
                                      ' bytes 20 to 27, so it starts at 28; revision 13 ends with
                                      ' byte 31, so it starts at 32.
                                      Dim nameOffset As Integer
                                      Select Case rev
                                          Case 1
                                              nameOffset = 13
                                          Case 2
                                              nameOffset = 15
                                          Case 3
                                              nameOffset = 16
                                          Case 4, 5
                                              nameOffset = 18
                                          Case 6
                                              nameOffset = 19
                                          ' Revisions 6 to 9 push the name past byte 18 or 19
                                          ' although those bytes are not parsed here, so these
                                          ' offsets cannot be derived from the fields read above.
                                          Case 7, 8, 9
                                              nameOffset = 20
                                          Case 10
                                              nameOffset = 28
                                          Case 11
                                              nameOffset = 30
                                          Case 12
                                              nameOffset = 31
                                          Case 13
                                              nameOffset = 32
                                          Case Else
                                              ' Revision 0 and anything above 13 have no known
                                              ' name position, so the operation fails here, before
                                              ' the clock command is sent.
                                              Throw New RcpCommandFailedException(RcpCommand.R_Qual, rev, 2)
                                      End Select
                                      ' The name is read from the computed offset with a length of
                                      ' 25.
                                      qual.Name = RcpDeviceContext.ReadFinalString(data, nameOffset, 25)
                                      Return methods.SendCommand(Context.BuildCommand(RcpCommand.R_Clock), cancellationToken)
                                  End Function) _
                            .Then(Function(resp)
                                      Dim data = RcpDeviceContext.ExtractCommandData(resp)
                                      ' The offset is the controller's clock minus the local clock
                                      ' at the moment the reply is parsed; if the controller reads
                                      ' 10:00:05 while the PC reads 10:00:00, TimeOffset is +5
                                      ' seconds.
                                      qual.TimeOffset = BitConverter2.ReadDate(data, 0) - Date.Now
                                      Return methods.SendCommand(Context.BuildCommand(RcpCommand.R_Enet), cancellationToken)
                                  End Function) _
                            .Then(Function(resp)
                                      Dim data = RcpDeviceContext.ExtractCommandData(resp)
                                      ' Address, mask and gateway are four bytes each at offsets
                                      ' 0, 4 and 8, with the DHCP flag right after at byte 12.
                                      qual.IpAddress = BitConverter2.ReadIp(data, 0)
                                      qual.SubnetMask = BitConverter2.ReadIp(data, 4)
                                      qual.Gateway = BitConverter2.ReadIp(data, 8)
                                      ' Any nonzero byte counts as DHCP on, not just 1.
                                      qual.UseDhcp = Not data(12) = 0
                                      Return methods.SendCommand(Context.BuildCommand(RcpCommand.R_Comp_Server), cancellationToken)
                                  End Function) _
                            .Then(Function(resp)
                                      Dim response = RcpDeviceContext.ExtractCommandData(resp)
                                      ' Unlike the qualifier timeouts, these two are 16-bit counts
                                      ' of whole seconds.
                                      acop.KeepAlive = TimeSpan.FromSeconds(BitConverter2.ReadUInt16(response, 0))
                                      acop.AckTimeout = TimeSpan.FromSeconds(BitConverter2.ReadUInt16(response, 2))
                                      acop.Port = BitConverter2.ReadUInt16(response, 4)
                                      acop.CellId = BitConverter2.ReadUInt16(response, 6)
                                      acop.ChannelId = response(8)
                                      acop.Retries = response(9)
                                      acop.OPCommandsEnabled = response(10) <> 0
                                      acop.TransmitRejects = response(11) <> 0
                                      acop.ProtocolType = CType(response(12), ProtocolType)
                                      Return methods.SendCommand(Context.BuildCommand(RcpCommand.R_Comp_Net), cancellationToken)
                                  End Function) _
                            .Then(Function(resp)
                                      Dim response = RcpDeviceContext.ExtractCommandData(resp)
                                      eip.Port = BitConverter2.ReadUInt16(response, 0)
                                      Return methods.SendCommand(Context.BuildCommand(RcpCommand.R_Ethernet_Address), cancellationToken)
                                  End Function) _
                            .Then(Function(resp)
                                      Dim response = RcpDeviceContext.ExtractCommandData(resp)
                                      ' The PIM address takes bytes 0 to 3 and the port bytes 4
                                      ' and 5. Three 16-bit second counts follow, then three
                                      ' 32-bit numbers from byte 12 to 23, and finally the retry
                                      ' count and enabled flag.
                                      toolsnet.PimAddress = BitConverter2.ReadIp(response, 0)
                                      toolsnet.PimPort = BitConverter2.ReadUInt16(response, 4)
                                      toolsnet.PimRetryInterval = TimeSpan.FromSeconds(BitConverter2.ReadUInt16(response, 6))
                                      toolsnet.ResultTimeout = TimeSpan.FromSeconds(BitConverter2.ReadUInt16(response, 8))
                                      toolsnet.KeepAlive = TimeSpan.FromSeconds(BitConverter2.ReadUInt16(response, 10))
                                      toolsnet.SystemType = BitConverter2.ReadUInt32(response, 12)
                                      toolsnet.SystemNumber = BitConverter2.ReadUInt32(response, 16)
                                      toolsnet.StationNumber = BitConverter2.ReadUInt32(response, 20)
                                      toolsnet.Retries = response(24)
                                      toolsnet.Enabled = response(25) <> 0
                                      ' The reply to this command is parsed by the next step into
                                      ' the PFCS settings (pfcs).
                                      Return methods.SendCommand(Context.BuildCommand(RcpCommand.R_ToolsNetTcpIp, 1), cancellationToken)
                                  End Function) _
                            .ParseAndNextEvenIfUnsupported(
                                                                  Sub(pd As Byte())
                                                                      ' Both ports are 16-bit values, read here with
                                                                      ' BitConverter rather than BitConverter2. The two
                                                                      ' names are 4 characters each at bytes 20 and 36,
                                                                      ' and the flags from byte 57 to 62 use only bit 0.
                                                                      pfcs.ServerAddress = BitConverter2.ReadIp(pd, 0)
                                                                      pfcs.SolicitedPort = BitConverter.ToUInt16(pd, 4)
                                                                      pfcs.UnsolicitedPort = BitConverter.ToUInt16(pd, 12)
                                                                      pfcs.SolicitedName = BitConverter2.ReadString(pd, 20, 4)
                                                                      pfcs.UnsolicitedName = BitConverter2.ReadString(pd, 36, 4)
                                                                      pfcs.AckTimeout = TimeSpan.FromSeconds(BitConverter.ToUInt16(pd, 52))
                                                                      pfcs.KeepAlive = TimeSpan.FromSeconds(BitConverter.ToUInt16(pd, 54))
                                                                      pfcs.Retries = pd(56)
                                                                      pfcs.SolicitedEnabled = (pd(57) And &H1) <> 0
                                                                      pfcs.UnsolicitedEnabled = (pd(58) And &H1) <> 0
                                                                      pfcs.SolicitedAuto = (pd(59) And &H1) <> 0
                                                                      pfcs.UnsolicitedAuto = (pd(60) And &H1) <> 0
                                                                      pfcs.StoreResultsAcrossDowntime = (pd(61) And &H1) <> 0
                                                                      pfcs.SingleSolicitedName = (pd(62) And &H1) <> 0
                                                                  End Sub,
                                                                  Function() As Task(Of Byte())
                                                                      ' The two R_Profinet requests differ only in their
                                                                      ' second data byte (1 and then 51). Their replies
                                                                      ' fill ParameterNames 0 to 49 and 50 to 99
                                                                      ' respectively.
                                                                      Return methods.SendCommand(Context.BuildCommand(RcpCommand.R_Profinet, 1, {1, 1, 50}), cancellationToken)
                                                                  End Function) _
                            .ParseAndNextEvenIfUnsupported(
                                                                  Sub(resp As Byte())
                                                                      For i = 0 To 49
                                                                          ' Each reply holds 50 four-byte names packed back to
                                                                          ' back; name i starts at byte i * 4, so the last one
                                                                          ' (i = 49) takes bytes 196 to 199.
                                                                          pfcs.ParameterNames(i) = BitConverter2.ReadString(resp, i * 4, 4)
                                                                      Next
                                                                  End Sub,
                                                                  Function() As Task(Of Byte())
                                                                      Return methods.SendCommand(Context.BuildCommand(RcpCommand.R_Profinet, 1, {1, 51, 50}), cancellationToken)
                                                                  End Function) _
                            .ParseAndNextEvenIfUnsupported(
                                                                  Sub(resp As Byte())
                                                                      For i = 0 To 49
                                                                          pfcs.ParameterNames(i + 50) = BitConverter2.ReadString(resp, i * 4, 4)
                                                                      Next
                                                                  End Sub,
                                                                  Function() As Task(Of Byte())
                                                                      Return methods.SendCommand(Context.BuildCommand(RcpCommand.R_ProfinetEnable, 1), cancellationToken)
                                                                  End Function) _
                            .ParseAndCompleteEvenIfUnsupported(
                                                                  Sub(pd As Byte())
                                                                      ' This stage takes an action for completion instead
                                                                      ' of a next command, so it ends the chain.
                                                                      profinet.Enabled = pd(0) <> 0
                                                                  End Sub,
                                                                  Sub()
                                                                      ' This is the only place progress is reported. It
                                                                      ' runs after every earlier step, so the settings
                                                                      ' objects hold whatever those steps were able to
                                                                      ' fill in.
                                                                      progress.Invoke(New ControllerSettings(qual, acop, eip, toolsnet, pfcs, profinet))
                                                                  End Sub)

        End Function
    End Class
End Namespace
