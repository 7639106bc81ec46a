Imports System.Net
Imports System.Reactive.Linq
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.RCP

''' <summary>
''' Each device job runs the program's own operations against the device stand-in, constructed the
''' way the views construct them, and checks the model they fill and the bytes they write.
''' </summary>
Public Class DeviceJobTests

    ''' <summary>
    ''' Each kind answers Connect at a single revision, so the test also checks how far the request
    ''' steps down.
    ''' </summary>
    <Fact>
    Public Sub ConnectIdentifiesEachDeviceKind()
        ' Kind n answers Connect only at revision 4 - n; the request starts at 4 and steps down.
        For code = 0 To 3
            Dim rev = 4 - code
            ' The version takes 4 bytes at revision 4, 2 at revision 1 and 3 otherwise. Two extra
            ' zero bytes appear only from revision 3 up.
            Dim data = Bytes(code, Bytes(1, 2, 3, 4).Take(If(rev = 4, 4, If(rev = 1, 2, 3))).ToArray(), 513US,
                             Zeros(If(rev >= 3, 2, 0)), "SN-0042", Zeros(7), $"Station {code}")
            Using s As New StandIn($"01 {rev} - -> 00 {Hex(data)}")
                ' A new context per pass, so no revision remembered from an earlier kind affects
                ' the search.
                Dim info = s.Run(New ConnectOperation(New RcpDeviceContext(), s.EndPoint())).Single()
                Assert.Equal((CType(code, DeviceKind), $"Station {code}", "SN-0042", 513US, s.EndPoint()),
                             (info.Kind, info.Name, info.SerialNumber, info.XbeeAddress, info.Address))
                ' ToString(n) prints as many fields as the reply had version bytes. For code 2,
                ' revision 2 gives "1.2.3".
                Assert.Equal(New Version(1, 2, 3, 4).ToString(If(rev = 4, 4, If(rev = 1, 2, 3))), info.Version.ToString())
                ' For code 2 (revision 2), Range(2, 3) gives 2, 3, 4, and reversed 4, 3, 2: the
                ' request starts at 4 and steps down to 2.
                Assert.Equal(Enumerable.Range(rev, 5 - rev).Reverse(), s.Requests(RcpCommand.Connect).Select(Function(r) r.Rev))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub SearchFindsTheStandInOverUdp()
        ' Kind byte 1 maps to PELTALIN, matching the CType(code, DeviceKind) cast in the test
        ' above.
        Using s As New StandIn($"01 4 - -> 00 {Hex(1, 2, 0, 0, 7, 5US, 0US, "SERIAL", Zeros(8), "Line 3")}")
            Dim search As New SearchOperation(New RcpDeviceContext()) With {.Target = s.EndPoint()}
            ' ToList collects everything up to completion, and Assert.Single requires exactly one
            ' device.
            Dim found = Assert.Single(search.Execute().ToList().Wait())
            Assert.Equal((DeviceKind.PELTALIN, "Line 3", s.EndPoint()), (found.Kind, found.Name, found.Address))
        End Using
    End Sub

    <Fact>
    Public Sub ToolReadAndWrite()
        ' The revision 6 write payload; the read reply is the same with CycleCount after the options.
        Dim head = Bytes(3, &H13A200409A1B2CUL, 19, 30, 2, 5, 3)
        ' The second UInteger, 5000, is checked as CyclesBetweenPm. The second date is checked as
        ' NextCalibrationDate.
        Dim tail = Bytes(1000UI, 5000UI, #5/6/2024 7:08:09 AM#, #5/6/2025 7:08:09 AM#, "TB-123456", Zeros(5), 2, Zeros(6), "MH13", Zeros(9), "Left nut")
        ' The read row matches only the request whose data is 03, so Tools(2) must be asked for as
        ' 03.
        Using s As New StandIn($"20 6 03 -> 00 {Hex(head, 12345UI, tail)}", "21 6 - -> 00")
            Dim device As New Device(), context As New RcpDeviceContext(), tool = device.Tools(2)
            s.Run(New ReadToolOperation(context, tool.Number, tool.Group)).Single().CopyTo(tool)
            Assert.Equal((ToolType.TorqueBattery, &H13A200409A1B2CUL, New Version(2, 5), 12345UI, 5000UI, "TB-123456", 2UI, "MH13", "Left nut"),
                         (tool.Type, tool.Address, tool.Version, tool.CycleCount, tool.CyclesBetweenPm, tool.SerialNumber, tool.Operator, tool.Model, tool.Name))
            Assert.Equal(#5/6/2025 7:08:09 AM#, tool.NextCalibrationDate)

            ' The tool just filled by the read is written back unchanged.
            s.Run(New WriteToolOperation(context, tool))
            Dim written = s.Requests(RcpCommand.WriteTool).Single()
            ' The write keeps revision 6 and sends head and tail only, which is the read reply
            ' without CycleCount.
            Assert.Equal((6, Hex(head, tail)), (written.Rev, Hex(written.Data)))
        End Using
    End Sub

    <Fact>
    Public Sub ParameterReadAndWrite()
        ' Write payloads: TorqueBattery revision 3 (parameter 1 on tool 1) and HST (parameter 2 on
        ' tool 2). A read reply is [tool type, layout revision] + the write payload.
        Dim torque = Bytes(1, &H11, 1, 0, 4, 0, 5, 9000US, 5, 3, 2, 20, 11500US, 123UI, 150UI, 100UI, 360UI, 720UI, 10UI, 20UI,
                           105US, BitConverter.GetBytes(-25), 3US, 1, 2, 250UI, 30UI, 2, 1, 15, 1000UI, 2000UI, 1, 40, 1, "Wheel")
        Dim hst = Bytes(2, 1, 2, 0, 0, 0, 3, 1, 2, 2, "HST p2")
        ' Each read reply is the write payload with the two-byte prefix [19, 3] or [20, 1] in
        ' front.
        Using s As New StandIn($"16 3 01 -> 00 {Hex(19, 3, torque)}", $"16 3 02 -> 00 {Hex(20, 1, hst)}", "19 3 - -> 00", "73 1 - -> 00")
            Dim device As New Device(), context As New RcpDeviceContext()
            ' Tools 1 and 2 get the types of the parameters that refer to them, before anything is
            ' read.
            device.Tools(0).Type = ToolType.TorqueBattery
            device.Tools(1).Type = ToolType.HST
            For n = 1 To 2
                ' Parameters is zero-based, so parameter n lands in Parameters(n - 1).
                s.Run(New ReadParameterOperation(context, n, device)).Single().CopyTo(device.Parameters(n - 1))
            Next
            Dim p1 = device.Parameters(0), tb = DirectCast(p1.Info, ParameterInfo.TorqueBattery)
            Assert.Equal((device.Tools(0), False, NokHandling.Report, CByte(4), CByte(5), "Wheel"), (p1.Tool, p1.LockOnBatch, p1.Noks, p1.Socket, p1.Batch, p1.Name))
            ' The reply's integer fields are checked as decoded model values, including decimals
            ' and a time span.
            Assert.Equal((12.3D, 15D, 10D, -0.25D, 2.5D, 11500US, SocketLength.Medium, TimeSpan.FromSeconds(1.5)),
                         (tb.ShutoffTorque, tb.TorqueMax, tb.TorqueMin, tb.TorqueOffset, tb.SnugDT, tb.MotorSpeedImpacting, tb.SocketLength, tb.RehitTime))
            Dim h = DirectCast(device.Parameters(1).Info, ParameterInfo.HST)
            Assert.Equal((CByte(1), ReverseMode.OkOrNok, "HST p2"), (h.ToolParameter, h.Reverse, device.Parameters(1).Name))

            For Each p In device.Parameters.Take(2)
                ' Validation must pass before writing. The message joins both error texts so a
                ' failure shows them.
                Assert.False(p.HasError OrElse p.Info.HasError, p.Error & p.Info.Error)
                s.Run(New WriteParameterOperation(context, p))
            Next
            ' Each write must equal its payload without the two-byte prefix, and each goes out
            ' under the command for its tool type.
            AssertWrites(s, (RcpCommand.WriteTb10, torque), (RcpCommand.WriteHst, hst))
        End Using
    End Sub

    <Fact>
    Public Sub GroupReadAndWrite()
        ' Group 4: flags 0x0A, parameters 1 (batch 2) and 5 (batch 3); the reply equals the write payload.
        Dim record = Bytes(4, &HA, 1, 2, 5, 3, Zeros(28), "Door")
        ' The reply and the expected write are the same record, so the test is a round trip.
        Using s As New StandIn($"24 1 04 -> 00 {Hex(record)}", "25 1 - -> 00")
            Dim device As New Device(), context As New RcpDeviceContext(), group = device.Groups(3)
            s.Run(New ReadGroupOperation(context, 4, device)).Single().CopyTo(group)
            Assert.Equal((True, True, False, NokHandling.Display, "Door"), (group.LockOnDone, group.BatchOnParameter, group.Free, group.Noks, group.Name))
            ' Parameter numbers 1 and 5 resolve to Parameters(0) and Parameters(4) of the same
            ' device.
            Assert.Equal({(device.Parameters(0), CByte(2)), (device.Parameters(4), CByte(3))}, group.Parameters.Select(Function(p) (p.Parameter, p.Batch)))

            s.Run(New WriteGroupOperation(context, group))
            AssertWrites(s, (RcpCommand.WriteGroup, record))
        End Using
    End Sub

    <Fact>
    Public Sub JobWithStepsReadAndWriteWithSubItems()
        ' Job 2: group 4 (batch 1), parameter 1 (batch 2), group 4 again (batch 3).
        Dim record = Bytes(2, &H12, 3, 4, 1, 1, 1, 2, 0, 4, 3, 1, "Body")
        ' Rows 17, 25 and 27 answer the parameter, group and job writes. Without them the "write
        ' and save" run has nothing to succeed against.
        Using s As New StandIn($"26 1 02 -> 00 {Hex(record)}", "17 1 - -> 00", "25 1 - -> 00", "27 1 - -> 00")
            Dim device As New Device(), context As New RcpDeviceContext(), job = device.Jobs(1)
            s.Run(New ReadJobOperation(context, 2, device)).Single().CopyTo(job)
            Assert.Equal((True, True, NokHandling.Report, "Body"), (job.LockOnDone, job.BatchOnParameter, job.Noks, job.Name))
            ' Both group steps give the same Groups(3) instance, and the parameter step gives
            ' Parameters(0).
            Assert.Equal(New NamedModelBase() {device.Groups(3), device.Parameters(0), device.Groups(3)}, job.Steps.Select(Function(js) js.Item))
            Assert.Equal(New Byte() {1, 2, 3}, job.Steps.Select(Function(js) js.Batch))

            ' "Write and save": each distinct parameter, then each distinct group, then the job.
            s.Run(New WriteJobOperation(context, job, True))
            ' Skip(1) drops the read request. Group 4 is written once although it fills two steps.
            ' Parameter 1's write goes out as WriteNone, on a device where no tool type was set.
            Assert.Equal({RcpCommand.WriteNone, RcpCommand.WriteGroup, RcpCommand.WriteJob}, s.Requests().Skip(1).Select(Function(r) r.Cmd))
            ' The first data byte of each write is the item number: 1 for the parameter, 4 for the
            ' group.
            Assert.Equal({1, 4}, {s.Requests(RcpCommand.WriteNone).Single().Data(0), s.Requests(RcpCommand.WriteGroup).Single().Data(0)}.Select(Function(b) CInt(b)))
            AssertWrites(s, (RcpCommand.WriteJob, record))
        End Using
    End Sub

#Region "Controller settings"

    ''' <summary>
    ''' The controller clock the reads return. AssertTimeWritten expects the written time within 10
    ''' seconds of it.
    ''' </summary>
    Private Shared ReadOnly Clock As Date = #1/2/2030 3:04:05 AM#
    ''' <summary>
    ''' These blocks are both read replies and expected write payloads, so each setting is checked
    ''' as a round trip.
    ''' </summary>
    Private Shared ReadOnly Enet As Byte() = Bytes(10, 1, 2, 3, 255, 255, 0, 0, 10, 1, 0, 1, 0)
    Private Shared ReadOnly Acop As Byte() = Bytes(30US, 5US, 4546US, 7US, 2, 3, 1, 1, 1)
    Private Shared ReadOnly Eip As Byte() = Bytes(44818US)
    Private Shared ReadOnly ToolsNet26 As Byte() = Bytes(10, 1, 2, 9, 6575US, 10US, 20US, 30US, 1UI, 2UI, 3UI, 4, 1)

    ''' <summary>The qualifier block of revision 11, 12 or 13 (= its WriteQualifier payload).</summary>
    Private Shared Function Qualifier(rev As Integer) As Byte()
        ' Take(19 + rev) keeps the first 30 bytes at revision 11, 31 at 12 and 32 at 13, so each
        ' newer revision adds one byte before the name.
        Return Bytes(Bytes(5, 3, 1500US, 2000US, 2500US, 4, &H27, 3, 8, 12, 2, 1, 1, 1, 7, 0US, &HFUL, 30US, 1, 1).Take(19 + rev).ToArray(), "Cell 12")
    End Function

    Private Shared Function Names(first As Integer, count As Integer) As String
        ' Names(1, 3) gives "N001N002N003". Each name is four characters, so 50 names make 200.
        Return String.Concat(Enumerable.Range(first, count).Select(Function(i) $"N{i:000}"))
    End Function

    ''' <summary>Rows shared by the three families; the qualifier is answered at revision qualifierRev only.</summary>
    Private Shared Function SettingsRows(qualifierRev As Integer, ParamArray more As String()) As String()
        ' Both the qualifier read (50) and its write (51) are answered at qualifierRev only. "5B
        ' *" answers any revision.
        Return {$"50 {qualifierRev} - -> 00 {Hex(Qualifier(qualifierRev))}", $"51 {qualifierRev} - -> 00", $"52 1 - -> 00 {Hex(Clock)}",
                $"54 1 - -> 00 {Hex(Enet)}", $"56 1 - -> 00 {Hex(Acop)}", $"58 1 - -> 00 {Hex(Eip)}",
                "53 1 - -> 00", "55 1 - -> 00", "57 1 - -> 00", "59 1 - -> 00", "5B * - -> 00", "5D 1 - -> 00", "5F 1 - -> 00", "63 1 - -> 00"}.Concat(more).ToArray()
    End Function

    Private Shared Sub AssertTimeWritten(s As StandIn)
        ' Allows ±10 seconds for time passing between the read and the write.
        Assert.InRange(ReadDate(s.Requests(RcpCommand.WriteTime).Single().Data), Clock.AddSeconds(-10), Clock.AddSeconds(10))
    End Sub

    <Fact>
    Public Sub SettingsReadAndWrite_WELVANEX()
        Dim pfcs = Bytes(10, 1, 2, 7, 16101US, Zeros(6), 16102US, Zeros(6), "SOLI", Zeros(12), "UNSO", Zeros(12), 20US, 40US, 3, 1, 0, 1, 0, 1, 1)
        ' Names are read in blocks of 50. Data 010132 asks for names from 1, count 0x32 = 50, and
        ' 013332 from 0x33 = 51, count 50.
        Using s As New StandIn(SettingsRows(13, $"5A 1 - -> 00 {Hex(ToolsNet26)}", $"5C 1 - -> 00 {Hex(pfcs)}",
                                            $"5E 1 010132 -> 00 {Hex(Names(1, 50))}", $"5E 1 013332 -> 00 {Hex(Names(51, 50))}", "62 1 - -> 00 01"))
            Dim context As New RcpDeviceContext()
            Dim c = s.Run(New ReadSettingsOperation(context)).Single()
            ' ParameterNames(99) is the hundredth name, the last of the second block, so "N100".
            Assert.Equal(("Cell 12", TimeSpan.FromMinutes(30), True, IPAddress.Parse("10.1.2.3"), 4546US, 44818US, 3UI, "UNSO", "N100", True),
                         (c.Qualifier.Name, c.Qualifier.SmartBatteryTimeout, c.Qualifier.AllowDefaultOffsets, c.Qualifier.IpAddress, c.Acop.Port,
                          c.Eip.Port, c.ToolsNet.StationNumber, c.Pfcs.UnsolicitedName, c.Pfcs.ParameterNames(99), c.Profinet.Enabled))

            s.Run(New WriteSettingsOperation(context, c))
            ' AssertWrites lists the expected writes with their payloads. The names go back in the
            ' same two blocks of 50 with [1, start, 50] in front.
            AssertWrites(s, (RcpCommand.WriteQualifier, Qualifier(13)), (RcpCommand.WriteNetworkGeneral, Enet), (RcpCommand.WriteAcop, Acop),
                         (RcpCommand.WriteEip, Eip), (RcpCommand.WriteToolsNet, ToolsNet26), (RcpCommand.WritePfcs, pfcs),
                         (RcpCommand.WritePfcsName, Bytes(1, 1, 50, Names(1, 50))), (RcpCommand.WritePfcsName, Bytes(1, 51, 50, Names(51, 50))),
                         (RcpCommand.WriteProfinet, Bytes(1)))
            AssertTimeWritten(s)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsReadAndWrite_PELTALIN()
        Dim toolsNet = Bytes(10, 1, 2, 9, 6575US, 10US, 20US, 30US, 1UI, 11UI, 12UI, 13UI, 14UI, 21UI, 22UI, 23UI, 24UI, 4, &HB)
        Dim pfcs = Bytes(10, 1, 2, 7, 16101US, 16103US, 16105US, 16107US, 16102US, 16104US, 16106US, 16108US,
                         "SOL1SOL2SOL3SOL4UNS1UNS2UNS3UNS4", 20US, 40US, 3, &HF, 5, 0, 3, 1, 8)
        ' Four name blocks of 40. Data 0i0128 asks interface i for names from 1, count 0x28 = 40.
        ' Interface 4 gets N121 to N160.
        Dim interfaces = Enumerable.Range(1, 4).Select(Function(i) $"5E 1 {i:X2}0128 -> 00 {Hex(Names(40 * i - 39, 40))}")
        Using s As New StandIn(SettingsRows(11, $"5A 2 - -> 00 {Hex(toolsNet)}", $"5C 1 - -> 00 {Hex(pfcs)}", "62 1 - -> 00 01").Concat(interfaces))
            Dim context As New RcpDeviceContext()
            Dim c = s.Run(New PELTALIN.RCP.ReadSettingsOperation(context)).Single()
            ' Enabled(2) is False, consistent with 0x0B = binary 1011 having bit 2 clear.
            ' StationNumbers(3) is the fourth number, 24.
            Assert.Equal(("Cell 12", TimeSpan.FromMinutes(30), 4546US, 24UI, False, 16107US, "UNS4", "N160", True),
                         (c.Qualifier.Name, c.Qualifier.SmartBatteryTimeout, c.Acop.Port, c.ToolsNet.StationNumbers(3), c.ToolsNet.Enabled(2),
                          c.Pfcs.SolicitedPorts(3), c.Pfcs.UnsolicitedMachineNames(3), c.Pfcs.Interface4Names(39), c.Profinet.Enabled))

            s.Run(New PELTALIN.RCP.WriteSettingsOperation(context, c))
            ' This family writes with the Set commands and qualifier revision 11. Each interface's
            ' names follow as one SetPfcsName of [i, 1, 40] plus its names.
            AssertWrites(s, {(RcpCommand.SetQualifierSettings, Qualifier(11)), (RcpCommand.SetNetworkGeneral, Enet), (RcpCommand.SetAcop, Acop),
                             (RcpCommand.SetToolsNet, toolsNet), (RcpCommand.SetPfcs, pfcs), (RcpCommand.SetProfinet, Bytes(1))}.
                         Concat(Enumerable.Range(1, 4).Select(Function(i) (RcpCommand.SetPfcsName, Bytes(i, 1, 40, Names(40 * i - 39, 40))))).ToArray())
            ' Although row 58 answers the EIP read, this family's write sends no WriteEip.
            Assert.Empty(s.Requests(RcpCommand.WriteEip))
            AssertTimeWritten(s)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsReadAndWrite_EYFR02N()
        ' The qualifier is answered at revision 12 only, for reading and writing.
        Using s As New StandIn(SettingsRows(12, $"5A 1 - -> 00 {Hex(ToolsNet26)}"))
            Dim context As New RcpDeviceContext()
            Dim c = s.Run(New EYFR02N.RCP.ReadSettingsOperation(context)).Single()
            Assert.Equal(("Cell 12", SerialPortUsage.Toyota, 44818US, 3UI), (c.Qualifier.Name, c.Qualifier.SerialPortUsage, c.Eip.Port, c.ToolsNet.StationNumber))

            s.Run(New EYFR02N.RCP.WriteSettingsOperation(context, c))
            ' The qualifier write also steps down from 13 to 12, the only revision the rows
            ' answer.
            Assert.Equal({13, 12}, s.Requests(RcpCommand.SetQualifier).Select(Function(r) r.Rev))
            AssertWrites(s, (RcpCommand.SetQualifier, Qualifier(12)), (RcpCommand.SetNetworkGeneral, Enet), (RcpCommand.SetAcopNetwork, Acop),
                         (RcpCommand.SetEip, Eip), (RcpCommand.SetToolsnetNetwork, ToolsNet26))
            AssertTimeWritten(s)
        End Using
        ' Without the ToolsNet command the read fails instead of reporting the settings read so far.
        Using s As New StandIn(SettingsRows(12))
            ' The rows here lack 5A, so the ToolsNet read fails with code 1.
            Dim ex = Assert.Throws(Of RcpCommandFailedException)(Sub() s.Run(New EYFR02N.RCP.ReadSettingsOperation(New RcpDeviceContext())))
            Assert.Equal((RcpCommand.LoadToolsNetCommand, CByte(1)), (ex.Command, ex.Code))
        End Using
    End Sub

#End Region

    <Fact>
    Public Sub IoFileReadAndWrite()
        Dim inputs As New List(Of Model.IO.InputField) From {
            New Model.IO.InputField(Model.IO.InputFieldType.StopOperation) With {.Board = 0, .Position = 1, .ActiveLow = True, .MinActiveTime = TimeSpan.FromMilliseconds(50)},
            New Model.IO.IndexedInputField(Model.IO.InputFieldType.ToolAccept, 18) With {.Board = 0, .Position = 2}}
        Dim outputs As New List(Of Model.IO.OutputField) From {
            New Model.IO.IndexedOutputField(Model.IO.OutputFieldType.ParameterActiveSingle, 7) With {.Board = 1, .Position = 3},
            New Model.IO.OutputField(Model.IO.OutputFieldType.OperationComplete) With {.Board = 0, .Position = 4, .Duration = TimeSpan.FromMilliseconds(500)}}
        ' The image made by the program's own writer is served as file 0, and the write must
        ' reproduce it.
        Dim image = Model.Flash.IO.Writer.Write(New Model.Flash.IO.IoFile(inputs, outputs))
        Using s As New StandIn(FileRows(0, image, 40).Append("31 1 - -> 00").Append("33 1 - -> 00"))
            Dim device As New Device(), context As New RcpDeviceContext()
            Dim file = s.Run(New ReadIoOperation(context)).Single()
            ' UpdateIo moves the parsed fields into the device, and the assertions then read them
            ' from the device.
            device.UpdateIo(file.Inputs, file.Outputs)
            Assert.Equal({(Model.IO.InputFieldType.StopOperation, 1, True, 50.0), (Model.IO.InputFieldType.ToolAccept, 2, False, 0.0)},
                         device.Inputs.Select(Function(i) (i.Type, i.Position, i.ActiveLow, i.MinActiveTime.TotalMilliseconds)))
            ' The indexed input keeps its index, 18, through reading and copying.
            Assert.Equal(18, DirectCast(device.Inputs(1), Model.IO.IndexedInputField).Index)
            Assert.Equal({(Model.IO.OutputFieldType.ParameterActiveSingle, 1, 3, 0.0), (Model.IO.OutputFieldType.OperationComplete, 0, 4, 500.0)},
                         device.Outputs.Select(Function(o) (o.Type, o.Board, o.Position, o.Duration.TotalMilliseconds)))

            s.Run(New WriteIoOperation(context, New Model.Flash.IO.IoFile(device.Inputs, device.Outputs)))
            ' The written file must match the served image byte for byte, so the input → model →
            ' output round trip loses nothing.
            Assert.Equal(image, WrittenFile(s, 0))
        End Using
    End Sub

    <Fact>
    Public Sub VinSelectionsReadAndWrite()
        Dim vins = {New VinSelection With {.ItemType = ItemType.Job, .ItemNumber = 3, .Batch = 1, .MatchIndex = 1, .MatchValue = "1FT"},
                    New VinSelection With {.ItemType = ItemType.Parameter, .ItemNumber = 12, .Batch = 2, .MatchIndex = 4, .MatchValue = "WDB9"}}
        Dim image = Model.Flash.VinWriter.Write(vins)
        ' The VIN settings block, returned by the 60 row and expected again as the WriteVin
        ' payload.
        Dim settings = Bytes(10, 1, 1, 17, 0)
        Using s As New StandIn(FileRows(1, image, 40).Concat({$"60 1 - -> 00 {Hex(settings)}", "61 1 - -> 00", "31 1 - -> 00", "33 1 - -> 00"}))
            Dim context As New RcpDeviceContext()
            Dim read = s.Run(New ReadVinOperation(context)).Single()
            ' read.Item1 holds the settings and read.Item2 the selections from file 1.
            Assert.Equal((TimeSpan.FromSeconds(10), VinNoMatchBehavior.Stop, VinSelectionMode.DoubleScan), (read.Item1.SecondScanTimeout, read.Item1.VinNoMatchBehavior, read.Item1.VinSelectionMode))
            Assert.Equal({(ItemType.Job, CByte(3), "1FT"), (ItemType.Parameter, CByte(12), "WDB9")}, read.Item2.Select(Function(v) (v.ItemType, v.ItemNumber, v.MatchValue)))

            s.Run(New WriteVinOperation(context, read.Item1, read.Item2))
            AssertWrites(s, (RcpCommand.WriteVin, settings))
            ' The VIN file written back must equal the image served as file 1.
            Assert.Equal(image, WrittenFile(s, 1))
        End Using
    End Sub

    <Fact>
    Public Sub EventLogIsReadNewestFirstSkippingErrors()
        Dim powerUp = Bytes(14UI, #3/4/2024 5:06:07 AM#, 1, 0, 7UI, 2US, 5, 1, 1, 2, 3)
        Dim passwordChanged = Bytes(12UI, #3/4/2024 5:00:00 AM#, 4, 1)
        ' 45 is requested with the index as a little-endian UInt16: 0300 is index 3. Index 2 is
        ' answered with status 05 and is skipped.
        Using s As New StandIn($"44 1 - -> 00 {Hex(3US, 1US)}", $"45 1 0300 -> 00 {Hex(powerUp)}", "45 1 0200 -> 05", $"45 1 0100 -> 00 {Hex(passwordChanged)}")
            Dim results = s.Run(New EventOperation(New RcpDeviceContext()))
            ' The first result is the count, 3. It includes the failed index, although only two
            ' events follow.
            Assert.Equal(3, results(0).Switch(Function(count) count, Function(e) -1))
            Dim events = results.Skip(1).Select(Function(r) r.Switch(Of Model.Events.LoggedEvent)(Function(count) Nothing, Function(e) e)).ToList()
            Dim p = Assert.IsType(Of Model.Events.PowerUp)(events(0))
            Assert.Equal((#3/4/2024 5:06:07 AM#, Model.Events.EventSource.Controller, New Version(2, 5, 1)), (p.Timestamp, p.Source, p.Version))
            Dim pw = Assert.IsType(Of Model.Events.PasswordChanged)(events(1))
            Assert.Equal((Model.Events.EventSource.Input, False), (pw.Source, pw.IsDefault))
            ' The indices are read from 3 down to 1, newest first.
            Assert.Equal({3, 2, 1}, s.Requests(RcpCommand.Event).Select(Function(r) CInt(BitConverter.ToUInt16(r.Data, 0))))
        End Using
        ' An event too short to parse fails every read: one retry from the top, then the read fails.
        Using s As New StandIn($"44 1 - -> 00 {Hex(3US, 1US)}", "45 1 - -> 00 0E000000")
            ' ThrowsAny also accepts subclasses of ArgumentException.
            Assert.ThrowsAny(Of ArgumentException)(Sub() s.Run(New EventOperation(New RcpDeviceContext())))
            ' Index 3 is requested twice: once in the first pass and once in the retry from the
            ' top. Indices 2 and 1 are never reached.
            Assert.Equal({3, 3}, s.Requests(RcpCommand.Event).Select(Function(r) CInt(BitConverter.ToUInt16(r.Data, 0))))
        End Using
    End Sub

    ''' <summary>A tightening record of revision 7.</summary>
    Private Shared Function TighteningRecord(id As UInteger) As Byte()
        Return Bytes(id, 9US, #6/7/2024 8:09:10 AM#, &H85, 2, "Wheel nut", Zeros(16), #6/1/2024 8:00:00 AM#, "TS-77", Zeros(9),
                     1, 0, 0, 2, 4, 1, 2, 1000UI, 2000UI, 1534UI, 10UI, 90UI, 45UI, 0, 1, 1, Zeros(21),
                     7UI, 25, 0, 1, Zeros(4), 100UI, 900UI, 500UI, 42US, "VIN123")
    End Function

    <Fact>
    Public Sub TighteningsAreReadOverTheReportedRange()
        ' The range comes as error 0x80 with [lower, upper]; index 6 fails and is skipped.
        Using s As New StandIn($"41 1 00000000 -> 80 {Hex(5UI, 7UI)}", $"40 7 05000000 -> 00 {Hex(TighteningRecord(5))}",
                               "40 7 06000000 -> 05", $"40 7 07000000 -> 00 {Hex(TighteningRecord(7))}")
            Dim results = s.Run(New OldTighteningOperation(New RcpDeviceContext()))
            ' The count is 7 - 5 + 1 = 3 and includes the skipped index 6. It is a Long, hence 3L.
            Assert.Equal(3L, results(0).Switch(Function(count) count, Function(t) -1L))
            Dim read = results.Skip(1).Select(Function(r) r.Switch(Of Tightening)(Function(count) Nothing, Function(t) t)).ToList()
            ' Only the answered indices 5 and 7 give tightenings, in ascending order.
            Assert.Equal({5UI, 7UI}, read.Select(Function(t) t.TighteningId))
            Dim t7 = read(1)
            Assert.Equal((305, "Wheel nut", "TS-77", True, 15.34D, 45UI, TimeSpan.FromSeconds(2.5), True, 500UI, CUShort(42), "VIN123"),
                         (t7.JobNumber, t7.ParameterName, t7.ToolSerialNumber, t7.Ok, t7.Torque, t7.Angle, t7.RunDuration, t7.HasGraph, t7.RundownAngle, t7.NumberOfPulses, t7.VIN))
        End Using
        ' Failures at the first and at the last index: reading goes on at 6 and then completes.
        Using s As New StandIn($"41 1 00000000 -> 80 {Hex(5UI, 7UI)}", "40 7 05000000 -> 05", $"40 7 06000000 -> 00 {Hex(TighteningRecord(6))}", "40 7 07000000 -> 05")
            Dim results = s.Run(New OldTighteningOperation(New RcpDeviceContext()))
            ' Only index 6 yields a tightening, since the first and last reads fail.
            Assert.Equal(6UI, results.Skip(1).Single().Switch(Function(count) 0UI, Function(t) t.TighteningId))
            ' All three indices are requested: failing at 5 does not stop the read, and failing at
            ' 7 still lets it complete.
            Assert.Equal({5UI, 6UI, 7UI}, s.Requests(RcpCommand.Tightening).Select(Function(r) BitConverter.ToUInt32(r.Data, 0)))
        End Using
    End Sub

    ''' <summary>A MID 0900 row with a header sequence: coefficients 2214 = 5 and 2213 = 2 (scale 2.5), one 10 ms resolution, samples 1, 2, -2.</summary>
    Private Shared Function Graph(id As Integer, unit As AcopUnit, sequence As Integer) As String
        ' The spaces only separate fields for reading here and are removed below before the text
        ' is sent.
        Dim text = String.Concat($"{id:0000000000}", "2024-06-07:08:09:10", "000 00 00", $"{CInt(unit):000}", "002",
                                 "02214 003 02 001 0001 005", "02213 003 02 001 0001 002", "001", "00001 00001 002 02 202 10", "00003", vbLf)
        ' The trailing bytes are the samples as 16-bit big-endian values: 0 1 → 1, 0 2 → 2, 255
        ' 254 → -2. At scale 2.5 they become 2.5, 5 and -5.
        Return $"MID0900 seq={sequence} " & Hex(text.Replace(" ", ""), Bytes(0, 1, 0, 2, 255, 254))
    End Function

    <Fact>
    Public Sub GraphIsReadOverOpenProtocol()
        ' The same tightening twice, once in newton metres and once in degrees, with sequence
        ' numbers 98 and 99.
        Using s As New StandIn(Graph(5, AcopUnit.newtonMeters, 98), Graph(5, AcopUnit.degrees, 99))
            ' Where keeps only tightening 5, Take(2) ends the sequence after both graphs, and
            ' Timeout keeps a missing graph from hanging the test.
            Dim graphs = s.Transceiver().PerformOperationAsync(New OldGraphOperation(5UI)).
                Where(Function(g) g.TighteningId = 5UI).Take(2).ToList().Timeout(TimeSpan.FromSeconds(30)).Wait()
            ' The newton-metre graph is not an angle graph; the degree graph is.
            Assert.Equal({False, True}, graphs.Select(Function(g) g.IsAngle))
            Assert.All(graphs, Sub(g) Assert.Equal(New Decimal() {2.5D, 5D, -5D}, g.Samples))
            Assert.All(graphs, Sub(g) Assert.Equal(TimeSpan.FromMilliseconds(10), g.SampleRate))
            ' Each MID 0900 is acknowledged with MID 9997 and the next sequence number, 99 wrapping to 1.
            Threading.SpinWait.SpinUntil(Function() s.OpenProtocolRequests().Count >= 4, 5000)
            Dim requests = s.OpenProtocolRequests()
            Assert.Equal(("0008", "-", "0900001381" & New String("0"c, 19) & "000000000502001002"), requests(1))
            ' The ack to 98 carries 99, and the ack to 99 carries 01, not 00 or 100.
            Assert.Equal({"0001 -", "0008 -", "9997 99", "9997 01"}, requests.Select(Function(r) $"{r.Mid} {r.Sequence}").Take(4))
        End Using
    End Sub

End Class
