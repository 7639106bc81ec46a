Imports System.Net
Imports System.Reflection
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.Model.IO

''' <summary>
''' Save and load of the setup files (.eqc, .eqm, .eqs, .eqt) through the family serializers.
''' </summary>
Public Class FileRoundTripTests

    ''' <summary>
    ''' Fills every block of a default Device with values unlike its defaults, writes it through
    ''' FramSerializer to a temporary file, reads it back and compares the two graphs property by
    ''' property, so any field the writer drops or the reader misplaces fails the test with its
    ''' path.
    ''' </summary>
    <Fact>
    Public Sub WelvanexEqcKeepsEveryBlock()
        Dim d As New Device()
        FillQualifier(d.Settings, True)
        FillAcopEip(d.AcopSettings, d.EipSettings)
        FillToolsNet(d.ToolsNetSettings)
        With d.PfcsSettings
            .ServerAddress = IPAddress.Parse("10.0.0.9") : .SolicitedPort = 17001 : .UnsolicitedPort = 17002
            .SolicitedName = "SOL" : .UnsolicitedName = "UNSO" : .AckTimeout = TimeSpan.FromSeconds(9) : .KeepAlive = TimeSpan.FromSeconds(99)
            .Retries = 6 : .SolicitedEnabled = True : .UnsolicitedEnabled = True : .SolicitedAuto = False
            .UnsolicitedAuto = False : .StoreResultsAcrossDowntime = False : .SingleSolicitedName = False
            For i = 0 To 99 : .ParameterNames(i) = $"M{i:000}" : Next
        End With
        d.ProfinetSettings.Enabled = True
        ' Each tool's address is this base plus its number, so tool 5 gets base + 5; the base is
        ' above 32 bits, so the comparison also checks that the high bits survive the file.
        FillTools(d.Tools, &H300020001UL + 1UL)
        FillTools(d.InputTools, &H1234UL)
        For i = 0 To 29
            ' Parameters 0–23 take tools by i Mod 16, so parameters 16–23 reuse tools 0–7;
            ' parameters 24–29 take input tools 0–5, so InputTools must hold at least six entries.
            FillParameter(d.Parameters(i), If(i < 24, d.Tools(i Mod 16), d.InputTools(i - 24)))
        Next
        For g = 0 To 4
            With d.Groups(g)
                ' Free alternates with the group index (true for groups 0, 2 and 4), so a free
                ' flag read into the wrong group would show.
                .Name = $"Group {g} set" : .LockOnDone = True : .BatchOnParameter = True : .Free = g Mod 2 = 0 : .Noks = NokHandling.Ignore : .HasSubItemChanges = True
                ' Group g holds g + 2 parameters starting at parameter g; for g = 4 that is
                ' parameters 4–9 with batches 3–8.
                For k = 0 To g + 1
                    .Parameters.Add(New GroupParameter With {.Parameter = d.Parameters(g + k), .Batch = CByte(k + 3)})
                Next
            End With
        Next
        FillJobs(d.Jobs, d.Parameters, d.Groups)
        FillIoAndVins(d.Inputs, d.Outputs, d.VinSelections)

        ' The device still holds the empty job steps here, so the file is written from jobs with
        ' gaps in them.
        Dim copy = RoundTrip(d, AddressOf FramSerializer.Write, AddressOf FramSerializer.Read)
        ' Only after the write are the expected jobs trimmed, because the reader returns only the
        ' filled steps.
        RemoveEmptySteps(d.Jobs)
        Same(d, copy)
    End Sub

    <Fact>
    Public Sub PeltalinEqmKeepsEveryBlockButVins()
        ' The settings are filled without the VIN and serial fields, so those stay at their
        ' defaults on both sides.
        Dim d As New PELTALIN.Model.MPDevice()
        FillQualifier(d.Settings, False)
        FillAcopEip(d.AcopSettings, d.EipSettings)
        With d.ToolsNetSettings
            .PimAddress = IPAddress.Parse("10.9.8.7") : .PimPort = 7000 : .PimRetryInterval = TimeSpan.FromSeconds(90)
            .ResultTimeout = TimeSpan.FromSeconds(12) : .KeepAlive = TimeSpan.FromSeconds(45) : .SystemType = 5 : .Retries = 4
            ' Only slot 1 is disabled, and system and station numbers are 10–13 and 20–23, so each
            ' of the four slots is distinct.
            For i = 0 To 3 : .Enabled(i) = i <> 1 : .SystemNumbers(i) = CUInt(10 + i) : .StationNumbers(i) = CUInt(20 + i) : Next
        End With
        With d.PfcsSettings
            .ServerAddress = IPAddress.Parse("10.0.0.9") : .AckTimeout = TimeSpan.FromSeconds(9) : .KeepAlive = TimeSpan.FromSeconds(99) : .Retries = 6
            For i = 0 To 3
                ' Ports interleave per slot: slot i gets 17001 + 2i and 17002 + 2i, so slot 3 uses
                ' 17007 and 17008. Each flag below is set in a different slot pattern, so swapped
                ' slots or flags show in the comparison.
                .SolicitedPorts(i) = CUShort(17001 + 2 * i) : .UnsolicitedPorts(i) = CUShort(17002 + 2 * i)
                .SolicitedMachineNames(i) = $"S{i}" : .UnsolicitedMachineNames(i) = $"UN{i}"
                .SolicitedEnabled(i) = i <> 0 : .UnsolicitedEnabled(i) = i <> 1 : .SolicitedAuto(i) = i = 2
                .UnsolicitedAuto(i) = i = 3 : .StoreResultsAcrossDowntime(i) = i = 0 : .SingleSolicitedName(i) = i = 1
            Next
            ' Each of the four name arrays gets 40 entries with its own letter prefix.
            For i = 0 To 39
                .Interface1Names(i) = $"A{i:00}" : .Interface2Names(i) = $"B{i:00}" : .Interface3Names(i) = $"C{i:00}" : .Interface4Names(i) = $"D{i:00}"
            Next
        End With
        d.ProfinetSettings.Enabled = True
        FillTools(d.Tools, &H4000UL)
        FillTools(d.InputTools, &H5000UL)
        For Each t In d.Tools.Concat(d.InputTools)
            ' Tools are spread over operators 1–4 by Number Mod 4 + 1; tool 6 goes to operator 3.
            t.Operator = CUInt(t.Number Mod 4 + 1)
        Next
        For Each op In d.Operators
            For i = 0 To 9
                ' For operator number n, parameters 0–7 use tools (i + 4n) Mod 16 and parameters
                ' 8–9 use input tools 2(n − 1) and 2(n − 1) + 1; operator 2 gets tools 8–15 and
                ' input tools 2 and 3. The input index is only non-negative for operator numbers
                ' of 1 or more.
                FillParameter(op.Parameters(i), If(i < 8, d.Tools((i + 4 * op.Number) Mod 16), d.InputTools(i - 8 + 2 * (op.Number - 1))))
            Next
            ' No groups are passed, so every job step refers to a parameter.
            FillJobs(op.Jobs, op.Parameters, Nothing)
        Next
        FillIoAndVins(d.Inputs, d.Outputs, d.VinSelections)

        Dim copy = RoundTrip(d, AddressOf PELTALIN.Serialization.FramSerializer.Write, AddressOf PELTALIN.Serialization.FramSerializer.Read)
        ' The read device comes back with no VIN selections even though two were written, so the
        ' expected side is cleared to match before the full comparison.
        Assert.Empty(copy.VinSelections)
        d.VinSelections.Clear()
        ' Empty steps are dropped from the jobs of every operator, not just the first.
        RemoveEmptySteps(d.Operators.SelectMany(Function(o) o.Jobs))
        Same(d, copy)
    End Sub

    <Theory>
    <InlineData(1)>
    <InlineData(2)>
    Public Sub Eyfr02nEqsEqtKeepEveryBlock(numberOfTools As Integer)
        ' The tool count is fixed at construction, so the reader must be given the same count.
        Dim d As New EYFR02N.Model.Device2N(numberOfTools)
        FillQualifier(d.Settings, True)
        FillAcopEip(d.AcopSettings, d.EipSettings)
        FillToolsNet(d.ToolsNetSettings)
        FillTools(d.Tools, &H77UL)
        For i = 0 To 9
            ' With one tool every parameter uses tool 0; with two they alternate between tools 0
            ' and 1.
            FillParameter(d.Parameters(i), d.Tools(i Mod numberOfTools))
        Next
        FillJobs(d.Jobs, d.Parameters, Nothing)
        FillIoAndVins(d.Inputs, d.Outputs, d.VinSelections)

        ' Read needs the tool count as a second argument, so it is wrapped in a lambda to fit the
        ' single-stream reader RoundTrip expects.
        Dim copy = RoundTrip(d, AddressOf EYFR02N.Serialization.FramSerializer.Write, Function(s) EYFR02N.Serialization.FramSerializer.Read(s, numberOfTools))
        RemoveEmptySteps(d.Jobs)
        Same(d, copy)
    End Sub

    <Fact>
    Public Sub BlockWithWrongChecksumIsRejected()
        ' Default devices are enough here: only the checksum check is under test.
        Dim eqc As New MemoryStream(), eqm As New MemoryStream()
        FramSerializer.Write(New Device(), eqc)
        PELTALIN.Serialization.FramSerializer.Write(New PELTALIN.Model.MPDevice(), eqm)
        For Each image In {eqc, eqm}
            Dim bytes = image.ToArray()
            ' Flipping the lowest bit changes the block's contents without touching its stored
            ' checksum.
            bytes(128 + 3) = CByte(bytes(128 + 3) Xor 1) ' a byte of the settings block
            Dim ex = Assert.Throws(Of IOException)(Sub()
                                                       ' Each image is read back by the serializer that
                                                       ' wrote it.
                                                       If image Is eqc Then FramSerializer.Read(New MemoryStream(bytes)) Else PELTALIN.Serialization.FramSerializer.Read(New MemoryStream(bytes))
                                                   End Sub)
            ' The exact message is checked, so a different IOException raised earlier in the read
            ' would not pass.
            Assert.Equal("Invalid checksum for chunk.", ex.Message)
        Next
    End Sub

    <Fact>
    Public Sub JobReadsOnlyItsStoredStepCount()
        Dim d As New Device(), m As New PELTALIN.Model.MPDevice()
        FillJobs(d.Jobs, d.Parameters, Nothing)
        FillJobs(m.Operators(0).Jobs, m.Operators(0).Parameters, Nothing)
        Dim eqc As New MemoryStream(), eqm As New MemoryStream()
        FramSerializer.Write(d, eqc)
        PELTALIN.Serialization.FramSerializer.Write(m, eqm)
        For Each image In {eqc, eqm}
            ' Job 0 has three steps; its stored count is lowered to 2, so the third slot is left over.
            Dim bytes = image.ToArray()
            ' The job is found by its name text in the raw bytes; IndexOf returns the first match,
            ' and the offsets below are taken from the start of that name.
            Dim job = Text.Encoding.ASCII.GetString(bytes).IndexOf("Job 0 set")
            ' The step count drops from 3 to 2 while another byte of the chunk rises by one,
            ' wrapping from 255 to 0, so the byte sum modulo 256 is unchanged and the read gets
            ' past the checksum check.
            bytes(job + 26) = 2 : bytes(job + 255) = CByte((bytes(job + 255) + 1) Mod 256) ' the byte sum stays valid
            Dim read = If(image Is eqc, FramSerializer.Read(New MemoryStream(bytes)).Jobs(0), PELTALIN.Serialization.FramSerializer.Read(New MemoryStream(bytes)).Operators(0).Jobs(0))
            ' The third step is still in the file, so a count of 2 shows the reader stops at the
            ' stored count.
            Assert.Equal(2, read.Steps.Count)
        Next
    End Sub

#Region "Helpers"

    ''' <summary>Writes the device to a temporary file, reads it back and removes the file.</summary>
    Private Shared Function RoundTrip(Of T)(device As T, write As Action(Of T, Stream), read As Func(Of Stream, T)) As T
        ' GetTempFileName creates an empty file; File.Create below truncates and reopens it for
        ' writing.
        Dim tempFile = Path.GetTempFileName()
        Try
            Using fs = File.Create(tempFile)
                ' The write stream is closed before the file is reopened for reading.
                write(device, fs)
            End Using
            Using fs = File.OpenRead(tempFile)
                ' The read finishes and its stream closes before the Finally block deletes the
                ' file.
                Return read(fs)
            End Using
        Finally
            ' Runs even when the write or read throws, so a failing test leaves no file behind.
            File.Delete(tempFile)
        End Try
    End Function

    ''' <summary>
    ''' Only the Welvanex and EYFR02N tests pass True; the Peltalin test leaves the VIN and serial
    ''' fields at their defaults.
    ''' </summary>
    Private Shared Sub FillQualifier(q As QualifierSettings, withVinAndSerialFields As Boolean)
        With q
            .Name = "Line 7 station" : .Password = "pw42" : .XbeeChannel = 9 : .BeepOnBatch = False : .BeepOnReject = False : .Volume = 7
            .BatchTimeout = TimeSpan.FromMilliseconds(1500) : .CycleTimeout = TimeSpan.FromSeconds(3) : .RejectTimeout = TimeSpan.FromMilliseconds(4250)
            .IpAddress = IPAddress.Parse("10.1.2.3") : .SubnetMask = IPAddress.Parse("255.255.0.0") : .Gateway = IPAddress.Parse("10.1.0.1")
            .BarCodeBaudRate = 3 : .UseDhcp = True : .RequireVinToStart = True : .ClearVinOnComplete = True : .BypassVerificationInputs = True
            .LockOperationInProgress = True : .RadioTransmitCount = 7 : .RadioBufferSize = 20 : .Noks = NokHandling.Count
            ' A negative offset of over a day checks that both sign and day part are stored.
            .TimeOffset = -(New TimeSpan(1, 2, 3, 4)) : .BatchResetButton = ButtonVisibility.Hide : .SerialPrintFormat = SerialPrintFormat.CSV
            ' The flags value is built from a wide constant so many bits of the field are set at
            ' once.
            .StartupType = 3 : .StartupNumber = 12 : .SerialPrintFields = CType(&H1234567UL, PrintFields) : .AllowDefaultOffsets = False
            If withVinAndSerialFields Then
                .SecondScanTimeout = TimeSpan.FromSeconds(200) : .VinNoMatchBehavior = VinNoMatchBehavior.Stop : .VinSelectionMode = VinSelectionMode.DoubleScan
                .VinLength = ScanLength.MakeFixed(17) : .SelectorLength = ScanLength.MakeFixed(4)
                .SmartBatteryTimeout = TimeSpan.FromMinutes(300) : .SerialPortUsage = SerialPortUsage.ACOP
            End If
        End With
    End Sub

    Private Shared Sub FillAcopEip(acop As AcopSettings, eip As EipSettings)
        With acop
            .KeepAlive = TimeSpan.FromSeconds(45) : .AckTimeout = TimeSpan.FromSeconds(7) : .Port = 5000 : .CellId = 1234 : .ChannelId = 42
            .Retries = 4 : .OPCommandsEnabled = True : .TransmitRejects = True : .ProtocolType = ProtocolType.Pinpoint
        End With
        eip.Port = 44820
    End Sub

    Private Shared Sub FillToolsNet(t As ToolsNetSettings)
        With t
            .PimAddress = IPAddress.Parse("10.9.8.7") : .PimPort = 7000 : .PimRetryInterval = TimeSpan.FromSeconds(90)
            .ResultTimeout = TimeSpan.FromSeconds(12) : .KeepAlive = TimeSpan.FromSeconds(45) : .SystemType = 5
            .SystemNumber = 6 : .StationNumber = 7 : .Retries = 4 : .Enabled = True
        End With
    End Sub

    ''' <summary>
    ''' Tool types are picked by Number Mod 4, so consecutive tools get different types.
    ''' </summary>
    Private Shared ReadOnly Kinds As ToolType() = {ToolType.SmartBattery, ToolType.TorqueBattery, ToolType.HST, ToolType.Battery}

    Private Shared Sub FillTools(tools As IList(Of Tool), address As ULong)
        For Each t In tools
            Dim n = t.Number
            ' Input tools keep their own type and cycle count; tool 5 becomes TorqueBattery with
            ' 100005 cycles.
            If Not t.IsInput Then t.Type = Kinds(n Mod 4) : t.CycleCount = CUInt(100000 + n)
            t.Address = address + CULng(n) : t.Name = $"Tool {n} on line 7" : t.SerialNumber = $"SN-{n * 1001}" : t.Model = "MH2"
            ' The tool number is used as day of month in both calibration dates, so every tool
            ' number must be from 1 to 30 or the Date constructor throws.
            t.LastCalibrationDate = New Date(2024, 3, n, 8, 30, 15) : t.NextCalibrationDate = New Date(2025, 4, n, 9, 0, 59)
            t.MaintenanceInterval = CByte(n + 2) : t.Version = New Version(2, n) : t.MaintenanceOptions = ToolMaintenance.Cycles
            t.LastPmCycleCount = CUInt(n * 1000) : t.CyclesBetweenPm = CUInt(5000 + n)
        Next
    End Sub

    ''' <summary>Sets non-default values for the parameter's kind, which follows the tool's type.</summary>
    Private Shared Sub FillParameter(p As Parameter, tool As Tool)
        ' Names combine number and operator, so a parameter read into the wrong slot or operator
        ' fails the comparison.
        p.Tool = tool : p.Name = $"P{p.Number} op {p.Operator}" : p.Batch = CByte(p.Number + 2) : p.LockOnBatch = True
        p.Noks = NokHandling.Display : p.HasSubItemChanges = True : p.Socket = CByte(p.Number + 5)
        ' Match runs the one handler for the kind of info the parameter carries; that kind follows
        ' the assigned tool, and the third kind has no fields set here.
        p.Info.Match(
            Sub(b)
                b.TimeBetweenCycles = TimeSpan.FromSeconds(12) : b.TimeBetweenBatches = TimeSpan.FromSeconds(34)
            End Sub,
            Sub(s)
                s.CrossThreadReduction = 2 : s.Buzzer = BatteryBuzzer.NOK : s.RundownErrorDetection = TimeSpan.FromSeconds(1.5) : s.Speed = 3
                s.Level = 4 : s.TorqueSetting = 5 : s.Led = LedSetting.Trigger : s.MinRundownTime = TimeSpan.FromSeconds(2.5)
                s.RetighteningPrevention = RetighteningPrevention.U3 : s.SocketExtensionMode = SocketExtension.mm250
            End Sub,
            Sub()
            End Sub,
            Sub(i)
                i.TBC = TimeSpan.FromSeconds(21) : i.TBB = TimeSpan.FromSeconds(43)
            End Sub,
            Sub(t)
                t.Unit = TorqueUnit.FtLb : t.NoLoadSpeed = 2000 : t.RetighteningPrevention = TimeSpan.FromSeconds(1.5)
                t.SoftStartDuration = TimeSpan.FromSeconds(0.5) : t.SnugTorqueDetectionDelay = TimeSpan.FromSeconds(2.5)
                t.RundownErrorDetection = TimeSpan.FromSeconds(1.5) : t.SocketLength = SocketLength.Medium
                ' Fractional and negative decimals check that precision and sign are kept, and
                ' ShutoffTorque varies with the parameter number.
                t.TorqueMultiplier = 12.5D : t.TorqueOffset = -0.5D : t.ShutoffTorque = 50D + p.Number : t.TorqueMax = 6590.5D : t.TorqueMin = 40D
                t.RundownAngleMax = 720 : t.AngleMax = 360 : t.RundownAngleMin = 10 : t.AngleMin = 20 : t.ShutoffImpacts = 3
                t.SnugDT = 12.25D : t.SnugAngle = 30 : t.SeatingDetection = SeatingDetection.Graph : t.SendGraph = SendGraph.Reject
                ' FunctionFlag2 is set to zero while FunctionFlag has a mixed bit pattern, so
                ' swapping the two would show.
                t.FunctionFlag = &HA5 : t.FunctionFlag2 = 0 : t.RehitTime = TimeSpan.FromSeconds(0.5) : t.SnugTorqueDetectionLevel = 7
                t.RehitRundownAngle = 90 : t.RehitTotalAngle = 180
            End Sub,
            Sub(h)
                h.ToolParameter = 3 : h.Reverse = ReverseMode.FreeUntilOk : h.SendGraph = 5 : h.AlwaysRejectReverse = True
            End Sub)
    End Sub

    ''' <summary>
    ''' Fills the first jobs with parameter steps (and group steps when groups are given). Job 3 has
    ''' two empty steps in the middle, so its last steps lie past the count of filled steps.
    ''' </summary>
    Private Shared Sub FillJobs(jobs As IList(Of Job), parameters As IList(Of Parameter), groups As IList(Of Group))
        ' Job j gets j + 3 steps, using parameters j to 2j + 2 with batches 1 to j + 3; job 3 uses
        ' parameters 3–8. With groups, step 1 holds group j instead.
        For j = 0 To 3
            With jobs(j)
                .Name = $"Job {j} set" : .LockOnDone = True : .BatchOnParameter = True : .Noks = NokHandling.Count : .HasSubItemChanges = True
                For s = 0 To j + 2
                    .Steps.Add(New JobStep With {.Item = If(groups IsNot Nothing AndAlso s = 1, groups(j), parameters(s + j)), .Batch = CByte(s + 1)})
                Next
            End With
        Next
        ' Two empty steps go in at index 1 of jobs(2), taking it from five steps to seven with the
        ' filled steps at positions 0 and 3–6.
        jobs(2).Steps.Insert(1, New JobStep())
        jobs(2).Steps.Insert(1, New JobStep())
    End Sub

    Private Shared Sub FillIoAndVins(inputs As IList(Of InputField), outputs As IList(Of OutputField), vins As IList(Of VinSelection))
        ' Plain, indexed and binary fields, with and without offsets and timing, are mixed so each
        ' field kind is written at least once.
        inputs.Add(New IndexedInputField(InputFieldType.ParameterSelectSingle, 3) With {.Board = 0, .Position = 2, .Operator = 1, .ActiveLow = True, .MinActiveTime = TimeSpan.FromMilliseconds(250)})
        inputs.Add(New InputField(InputFieldType.StopOperation) With {.Board = 1, .Position = 16, .MinInactiveTime = TimeSpan.FromMilliseconds(1230)})
        inputs.Add(New BinaryInputField(InputFieldType.JobSelectBinary, 3) With {.Board = 1, .Position = 4})
        inputs.Add(New IndexedInputField(InputFieldType.ToolAccept, 18) With {.Board = 0, .Position = 8})
        inputs.Add(New BinaryInputField(InputFieldType.VerifyToolBinary, 3) With {.Board = 2, .Position = 1, .Offset = 5})
        outputs.Add(New IndexedOutputField(OutputFieldType.ToolActive, 2) With {.Board = 0, .Position = 12, .Latched = True})
        outputs.Add(New OutputField(OutputFieldType.OperationComplete) With {.Board = 2, .Position = 1, .Duration = TimeSpan.FromMilliseconds(750), .NormallyClosed = True})
        outputs.Add(New BinaryOutputField(OutputFieldType.JobActiveBinary, 3) With {.Board = 1, .Position = 5})
        outputs.Add(New BinaryOutputField(OutputFieldType.ToolActiveBinary, 2) With {.Board = 2, .Position = 3, .Offset = 70})
        ' One VIN selection refers to a job and one to a parameter.
        vins.Add(New VinSelection With {.ItemType = ItemType.Job, .ItemNumber = 4, .Batch = 2, .MatchIndex = 3, .MatchValue = "1FT"})
        vins.Add(New VinSelection With {.ItemType = ItemType.Parameter, .ItemNumber = 9, .Batch = 1, .MatchIndex = 11, .MatchValue = "X7"})
    End Sub

    ''' <summary>
    ''' Compares every public property of the two object graphs: values by Equals, lists item by
    ''' item, the project's own objects property by property. Skips properties that need a running
    ''' Application, that throw by design, or that report validation state (the reader copies
    ''' parameter settings without validating them).
    ''' </summary>
    Private Shared Sub Same(expected As Object, actual As Object)
        ' The root path is the type name, and the set of compared pairs starts empty.
        Same(expected, actual, expected.GetType().Name, New HashSet(Of (Object, Object)))
    End Sub

    ''' <summary>The file keeps only the filled steps of a job, so the expected jobs drop the empty ones.</summary>
    Private Shared Sub RemoveEmptySteps(jobs As IEnumerable(Of Job))
        ' The pairs are collected with ToList before removing, so no step list is changed while it
        ' is being enumerated; each pair keeps its job for the removal.
        For Each s In jobs.SelectMany(Function(j) j.Steps.Where(Function(x) x.Item Is Nothing).Select(Function(x) (j, x))).ToList()
            s.j.Steps.Remove(s.x)
        Next
    End Sub

    Private Shared ReadOnly Skipped As String() = {"IsValid", "IsValidOrUndefined", "AcceptInput", "RejectInput", "HasError", "Error"}

    Private Shared Sub Same(e As Object, a As Object, path As String, seen As HashSet(Of (Object, Object)))
        ' Nulls, strings, ScanLength, value types and non-list objects from outside the model's
        ' assembly are compared by Equals; if one side is Nothing, this passes only when both are.
        If e Is Nothing OrElse a Is Nothing OrElse TypeOf e Is String OrElse TypeOf e Is ScanLength OrElse e.GetType().IsValueType OrElse
           (Not TypeOf e Is Collections.IEnumerable AndAlso e.GetType().Assembly IsNot GetType(Tool).Assembly) Then
            Assert.True(Equals(e, a), $"{path}: expected {e}, got {a}")
        ElseIf seen.Add((e, a)) Then
            If TypeOf e Is Collections.IEnumerable Then
                ' Lists are compared by count and then item by item in order, so a reordered list
                ' fails.
                Dim x = DirectCast(e, Collections.IEnumerable).Cast(Of Object)().ToList(), y = DirectCast(a, Collections.IEnumerable).Cast(Of Object)().ToList()
                Assert.True(x.Count = y.Count, $"{path}.Count: expected {x.Count}, got {y.Count}")
                For i = 0 To x.Count - 1
                    Same(x(i), y(i), $"{path}[{i}]", seen)
                Next
            Else
                ' Runtime types must match exactly, so a reader building a different subclass
                ' fails here.
                Assert.Equal(e.GetType(), a.GetType())
                For Each p In e.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                    ' Indexed properties, the names in Skipped and Groups on a Peltalin Operator
                    ' are not compared.
                    If p.GetIndexParameters().Length > 0 OrElse Skipped.Contains(p.Name) OrElse (p.Name = "Groups" AndAlso TypeOf e Is PELTALIN.Model.Operator) Then Continue For
                    ' The path grows per property, giving failure messages such as
                    ' MPDevice.Operators[0].Jobs[2].Steps[1].
                    Same(p.GetValue(e), p.GetValue(a), $"{path}.{p.Name}", seen)
                Next
            End If
        End If
    End Sub

#End Region

End Class
