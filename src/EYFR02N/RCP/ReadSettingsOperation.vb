' Reads a controller's full configuration by sending six load commands one after another: all
' settings, time offset, network, ACOP, Ethernet/IP and ToolsNet. Each step decodes its reply into
' one of four settings objects created up front, then sends the next command. The four objects are
' shared by every step of the chain. Only after the last reply is parsed are they wrapped into one
' ControllerSettings and passed to progress. A failure in any step stops the chain before progress
' is called.
Imports ZenroRo.Reactive.Communication
Imports System.Threading
Imports System.Threading.Tasks
Imports ZenroRo.Extensions
Imports WELVANEX.Configurator.RCP
Imports WELVANEX.Configurator.Model

Namespace EYFR02N.RCP
Friend NotInheritable Class ReadSettingsOperation
    Inherits RcpOperation(Of EYFR02N.Model.ControllerSettings)

    Public Sub New(ByVal context As RcpDeviceContext)
        MyBase.New(context)
    End Sub

    Protected Overrides Function Execute(ByVal methods As IProtocolOperationMethods, ByVal cancellationToken As CancellationToken, ByVal progress As Action(Of EYFR02N.Model.ControllerSettings)) As Task
        ' Each of these objects is captured by the steps below, and each step fills in its own
        ' part of them.
        Dim general As New QualifierSettings()
        Dim acop As New AcopSettings()
        Dim eip As New EipSettings()
        Dim toolsNet As New ToolsNetSettings()

        Return Context _
            .SendRevisedCommand(methods, cancellationToken, RcpCommand.LoadAllSettings, 13) _
            .Then(Function(resp)
                      ' The payload has a fixed layout that is decoded by byte offset. Multi-byte
                      ' fields are read with BitConverter, which uses the machine's byte order.
                      Dim data As Byte() = RcpDeviceContext.ExtractCommandData(resp)
                      ' Byte 0 holds flags: bit value 1 is batch, 2 is reject and 4 is cycle.
                      general.BeepOnBatch = (data(0) And 1) <> 0
                      general.BeepOnReject = (data(0) And 2) <> 0
                      general.BeepOnCycle = (data(0) And 4) <> 0
                      general.Volume = data(1)
                      ' Offsets 2, 4 and 6 each hold a two-byte unsigned count of milliseconds. On
                      ' a little-endian machine, bytes E8 03 read as 1000, which gives one second.
                      general.BatchTimeout = TimeSpan.FromMilliseconds(BitConverter.ToUInt16(data, 2))
                      general.CycleTimeout = TimeSpan.FromMilliseconds(BitConverter.ToUInt16(data, 4))
                      general.RejectTimeout = TimeSpan.FromMilliseconds(BitConverter.ToUInt16(data, 6))
                      general.BarCodeBaudRate = data(8)
                      general.RequireVinToStart = (data(9) And 1) <> 0
                      general.ClearVinOnComplete = (data(9) And 2) <> 0
                      general.RadioTransmitCount = data(10)
                      general.RadioBufferSize = data(11)
                      general.XbeeChannel = data(12)

                      ' The revision comes from byte 6 of the raw reply, not from the payload.
                      ' Each field below exists only from a certain revision upward. On older
                      ' replies those properties keep the values they were created with.
                      Dim revision As Byte = resp(6)
                      If revision > 1 Then
                          general.Noks = CType(data(13), NokHandling)
                          general.BatchResetButton = CType(data(14), ButtonVisibility)
                      End If
                      If revision > 2 Then
                          general.SerialPrintFormat = CType(data(15), SerialPrintFormat)
                      End If
                      If revision > 3 Then
                          ' Byte 9 carries more flags: value 4 is bypass here, and value 32 is the
                          ' lock flag further down.
                          general.BypassVerificationInputs = (data(9) And 4) <> 0
                          general.StartupType = data(16)
                          general.StartupNumber = data(17)
                      End If
                      If revision > 7 Then
                          general.LockOperationInProgress = (data(9) And 32) <> 0
                      End If
                      If revision > 9 Then
                          ' An eight-byte flag set is read from offset 20.
                          general.SerialPrintFields = CType(BitConverter.ToUInt64(data, 20), PrintFields)
                      End If
                      If revision > 10 Then
                          ' This timeout is counted in minutes, unlike the millisecond timeouts
                          ' above.
                          general.SmartBatteryTimeout = TimeSpan.FromMinutes(BitConverter.ToUInt16(data, 28))
                      End If
                      If revision > 11 Then
                          general.SerialPortUsage = CType(data(30), SerialPortUsage)
                      End If
                      If revision > 12 Then
                          general.AllowDefaultOffsets = (data(31) And 1) <> 0
                      End If

                      ' The name follows the last field present in each revision, so its offset
                      ' grows as fields are added. For example, revision 10 adds the eight-byte
                      ' field at 20, so its name starts at 28. Revision 11 adds two bytes at 28,
                      ' moving the name to 30. Revisions 0 and above 13 throw.
                      Dim nameOffset As Integer
                      Select Case revision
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
                              Throw New RcpCommandFailedException(RcpCommand.LoadAllSettings, revision, 2)
                      End Select
                      ' The name is read from the offset chosen above, with 25 passed to
                      ' ReadFinalString.
                      general.Name = RcpDeviceContext.ReadFinalString(data, nameOffset, 25)

                      Return methods.SendCommand(Context.BuildCommand(RcpCommand.LoadTimeOffset), cancellationToken)
                  End Function) _
            .Then(Function(resp)
                      Dim data As Byte() = RcpDeviceContext.ExtractCommandData(resp)
                      ' The controller's clock minus the local clock at the time of reading. If
                      ' the controller reports 10:05 while the local time is 10:00, the offset is
                      ' +5 minutes.
                      general.TimeOffset = BitConverter2.ReadDate(data, 0) - DateTime.Now
                      Return methods.SendCommand(Context.BuildCommand(RcpCommand.LoadNetwork), cancellationToken)
                  End Function) _
            .Then(Function(resp)
                      Dim data As Byte() = RcpDeviceContext.ExtractCommandData(resp)
                      ' Three four-byte addresses sit at offsets 0, 4 and 8, followed by the DHCP
                      ' flag at 12.
                      general.IpAddress = BitConverter2.ReadIp(data, 0)
                      general.SubnetMask = BitConverter2.ReadIp(data, 4)
                      general.Gateway = BitConverter2.ReadIp(data, 8)
                      general.UseDhcp = data(12) <> 0
                      Return methods.SendCommand(Context.BuildCommand(RcpCommand.LoadAcop), cancellationToken)
                  End Function) _
            .Then(Function(resp)
                      Dim data As Byte() = RcpDeviceContext.ExtractCommandData(resp)
                      ' These ACOP intervals are counted in seconds.
                      acop.KeepAlive = TimeSpan.FromSeconds(BitConverter.ToUInt16(data, 0))
                      acop.AckTimeout = TimeSpan.FromSeconds(BitConverter.ToUInt16(data, 2))
                      acop.Port = BitConverter.ToUInt16(data, 4)
                      acop.CellId = BitConverter.ToUInt16(data, 6)
                      acop.ChannelId = data(8)
                      acop.Retries = data(9)
                      acop.OPCommandsEnabled = data(10) <> 0
                      acop.TransmitRejects = data(11) <> 0
                      acop.ProtocolType = CType(data(12), ProtocolType)
                      Return methods.SendCommand(Context.BuildCommand(RcpCommand.LoadEthernetIp), cancellationToken)
                  End Function) _
            .Then(Function(resp)
                      Dim data As Byte() = RcpDeviceContext.ExtractCommandData(resp)
                      eip.Port = BitConverter.ToUInt16(data, 0)
                      Return methods.SendCommand(Context.BuildCommand(RcpCommand.LoadToolsNetCommand), cancellationToken)
                  End Function) _
            .Then(Function(resp)
                      Dim data As Byte() = RcpDeviceContext.ExtractCommandData(resp)
                      ' The ToolsNet layout is the PIM address (4 bytes), then two-byte port and
                      ' interval fields, then three four-byte numbers from offset 12, the retries
                      ' count at 24 and the enabled flag at 25.
                      toolsNet.PimAddress = BitConverter2.ReadIp(data, 0)
                      toolsNet.PimPort = BitConverter.ToUInt16(data, 4)
                      toolsNet.PimRetryInterval = TimeSpan.FromSeconds(BitConverter.ToUInt16(data, 6))
                      toolsNet.ResultTimeout = TimeSpan.FromSeconds(BitConverter.ToUInt16(data, 8))
                      toolsNet.KeepAlive = TimeSpan.FromSeconds(BitConverter.ToUInt16(data, 10))
                      toolsNet.SystemType = BitConverter.ToUInt32(data, 12)
                      toolsNet.SystemNumber = BitConverter.ToUInt32(data, 16)
                      toolsNet.StationNumber = BitConverter.ToUInt32(data, 20)
                      toolsNet.Retries = data(24)
                      toolsNet.Enabled = data(25) <> 0
                      ' No command follows the ToolsNet reply, so this step ends the chain.
                      Return ZenroRo.Extensions.TaskExtensions.Return(0)
                  End Function) _
            .ContinueWith(
                Sub(t)
                    ' ContinueWith runs whether the chain completed, faulted or was cancelled.
                    ' When a step fails, its error is raised again here and progress is not
                    ' called.
                    t.Wait()
                    ' The settings are handed over as one object only once all six replies have
                    ' been decoded.
                    progress(New EYFR02N.Model.ControllerSettings(general, acop, eip, toolsNet))
                End Sub)
    End Function
End Class
End Namespace
