Imports System.Net
Imports System.Net.Sockets
Imports System.Reactive.Linq
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.RCP
Imports ZenroRo.Reactive.Communication

''' <summary>How the operations treat error replies and replies that are not theirs.</summary>
Public Class DeviceErrorTests

    <Fact>
    Public Sub RevisionErrorStepsDownAndIsRememberedPerCommand()
        ' Tool 1 is answered at revision 2 only (reply = revision 2 write payload with CycleCount).
        Dim tool = Bytes(1, 291US, 4, 0, 1, 0, 0, 10UI, 0UI, 250UI, #1/1/2024#, #1/1/2025#, "S1", Zeros(12), 3, "T1")
        ' The Connect row answers at revision 4, where Connect starts, so the later Connect needs
        ' just one request.
        Using s As New StandIn($"20 2 01 -> 00 {Hex(tool)}", $"01 4 - -> 00 {Hex(0, 1, 0, 0, 0, 0US, 0US, Zeros(14), "X")}")
            Dim context As New RcpDeviceContext()
            ' Both passes share the context, so only the first has to search for a revision.
            For i = 1 To 2
                Dim t = s.Run(New ReadToolOperation(context, 1, ToolGroup.PrimaryRadio)).Single()
                Assert.Equal((ToolType.Battery, 291UL, 3UI, "T1"), (t.Type, t.Address, t.Operator, t.Name))
            Next
            ' The first read steps down from 6 and only succeeds at 2. The second read starts at
            ' the remembered 2, which gives 6, 5, 4, 3, 2, 2.
            Assert.Equal({6, 5, 4, 3, 2, 2}, s.Requests(RcpCommand.R_Tool).Select(Function(r) r.Rev))
            ' GetMaxRevision gives a nullable byte, so the expected value is converted to Byte? to
            ' compare like types.
            Assert.Equal(CType(2, Byte?), context.GetMaxRevision(RcpCommand.R_Tool))
            ' Another command on the same context still starts at its own highest revision.
            s.Run(New ConnectOperation(context, s.EndPoint()))
            ' Single shows that Connect did not take R_Tool's remembered 2: one request at 4 was
            ' enough.
            Assert.Equal(4, s.Requests(RcpCommand.Connect).Single().Rev)
        End Using
    End Sub

    ''' <summary>
    ''' Each read gets a status byte and no payload, and must still yield an item with its number
    ''' and default values.
    ''' </summary>
    <Fact>
    Public Sub EmptySlotRepliesGiveEmptyItems()
        ' 0x81 (129) answers an empty tool, parameter, group or job; 0x80 on the file size means no I/O file.
        Using s As New StandIn("20 * - -> 81", "16 * - -> 81", "24 1 - -> 81", "26 1 - -> 81", "30 * - -> 80")
            Dim device As New Device(), context As New RcpDeviceContext(), tool = device.Tools(1)
            ' Non-empty values are set first, so the assertion shows that CopyTo overwrites them
            ' rather than leaving them.
            tool.SerialNumber = "OLD"
            tool.Type = ToolType.HST
            s.Run(New ReadToolOperation(context, tool.Number, tool.Group)).Single().CopyTo(tool)
            ' Tools is zero-based, so Tools(1) carries the default name of tool 2.
            Assert.Equal(("Tool 2", "", ToolType.None), (tool.Name, tool.SerialNumber, tool.Type))
            Dim p = s.Run(New ReadParameterOperation(context, 7, device)).Single()
            ' Nothing is cast to Tool so the tuple's element types match.
            Assert.Equal((7, "Parameter 7", CType(Nothing, Tool)), (p.Number, p.Name, p.Tool))
            Dim g = s.Run(New ReadGroupOperation(context, 3, device)).Single()
            Assert.Equal((3, False), (g.Number, g.HasParameters))
            Dim j = s.Run(New ReadJobOperation(context, 5, device)).Single()
            Assert.Equal((5, 0), (j.Number, j.Steps.Count))
            Dim io = s.Run(New ReadIoOperation(context)).Single()
            Assert.Equal((0, 0), (io.Inputs.Count, io.Outputs.Count))
        End Using
    End Sub

    ''' <summary>
    ''' The write rows 51 to 5B are answered, but no row answers the PFCS, machine-name and Profinet
    ''' commands or R_Tool.
    ''' </summary>
    <Fact>
    Public Sub UnsupportedCommandIsSkippedOnlyWhereTheCodeAllowsIt()
        ' WELVANEX settings without the PFCS, machine-name and Profinet commands; WriteEip only on
        ' operator port 1, no R_Tool at all.
        Dim rows = {$"50 1 - -> 00 {Hex(5, 3, 1500US, 2000US, 2500US, 4, 3, 3, 8, 12, "Q")}", $"52 1 - -> 00 {Hex(#1/2/2030#)}",
                    $"54 1 - -> 00 {Hex(Zeros(13))}", $"56 1 - -> 00 {Hex(Zeros(13))}", $"58 1 - -> 00 {Hex(44818US)}", $"5A 1 - -> 00 {Hex(Zeros(26))}",
                    "51 1 - -> 00", "53 1 - -> 00", "55 1 - -> 00", "57 1 - -> 00", "59 1 - +0 -> 00", "5B 1 - -> 00"}
        Using s As New StandIn(rows)
            Dim context As New RcpDeviceContext()
            Dim c = s.Run(New ReadSettingsOperation(context)).Single()
            ' 44818 comes from row 58. The PFCS port 16101 and the disabled Profinet are defaults,
            ' because their reads got no answer.
            Assert.Equal(("Q", 44818US, 16101US, False), (c.Qualifier.Name, c.Eip.Port, c.Pfcs.SolicitedPort, c.Profinet.Enabled))
            s.Run(New WriteSettingsOperation(context, c))
            ' SkipWhile drops every request before WritePfcs. The four writes left were all sent
            ' although none is answered, and Run still returned normally.
            Assert.Equal({RcpCommand.WritePfcs, RcpCommand.WritePfcsName, RcpCommand.WritePfcsName, RcpCommand.WriteProfinet},
                         s.Requests().Select(Function(r) r.Cmd).SkipWhile(Function(cmd) cmd <> RcpCommand.WritePfcs))

            ' With Run's second argument WriteEip fails with code 1, the same code R_Tool gets
            ' below with no row at all. Unlike the PFCS writes, this failure is thrown rather than
            ' skipped.
            Dim ex = Assert.Throws(Of RcpCommandFailedException)(Sub() s.Run(New WriteSettingsOperation(context, c), 1))
            Assert.Equal((RcpCommand.WriteEip, CByte(1)), (ex.Command, ex.Code))
            ex = Assert.Throws(Of RcpCommandFailedException)(Sub() s.Run(New ReadToolOperation(context, 1, ToolGroup.PrimaryRadio)))
            Assert.Equal((RcpCommand.R_Tool, CByte(1)), (ex.Command, ex.Code))
        End Using
    End Sub

    <Fact>
    Public Sub ReplyWithAnotherSequenceNumberIsNotTakenAsTheAnswer()
        ' Port 0 lets the system choose a free port, which LocalEndpoint reports below.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim device = Task.Run(Sub()
                                  Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                                      ' VB array bounds are inclusive, so this is a 6-byte buffer.
                                      Dim request(5) As Byte
                                      stream.ReadExactly(request)
                                      ' This first frame's sequence number is one past the
                                      ' request's, so it must not complete the operation.
                                      stream.Write(ConnectReply(request, 1, "WRONG"))
                                      stream.Write(ConnectReply(request, 0, "RIGHT"))
                                      ' Blocks until the client sends more or closes, so the
                                      ' socket stays open while the transceiver waits.
                                      stream.ReadByte()
                                  End Using
                              End Sub)
        Dim address = CType(listener.LocalEndpoint, IPEndPoint)
        Using transceiver As New ProtocolTransceiver(New SocketIO(Function() New Socket(AddressFamily.InterNetwork, SocketType.Stream, Sockets.ProtocolType.Tcp), address))
            ' Timeout turns a hang, where both replies are ignored, into a failure after 30
            ' seconds.
            Dim info = transceiver.PerformOperationAsync(New ConnectOperation(New RcpDeviceContext(), address)).Timeout(TimeSpan.FromSeconds(30)).Wait()
            Assert.Equal("RIGHT", info.Name)
        End Using
        listener.Stop()
    End Sub

    ''' <summary>A Connect revision 4 reply to the request, its sequence number moved by seqOffset.</summary>
    Private Shared Function ConnectReply(request As Byte(), seqOffset As Integer, name As String) As Byte()
        ' The length byte and the final checksum byte start as 0. The sequence is computed as
        ' Integer, so request(2) = 255 with offset 1 gives 256 Mod 256 = 0.
        Dim frame = Bytes(&HA1, 0, (request(2) + seqOffset) Mod 256, 0, 1, request(3), request(4), 0, 0, 1, 0, 0, 0, 0US, 0US, Zeros(14), name, 0)
        ' This must come before the checksum, which includes the length byte.
        frame(1) = CByte(frame.Length)
        ' Makes the byte sum 0 modulo 256. With other bytes summing to 300: 300 Mod 256 = 44, 256
        ' - 44 = 212, and 300 + 212 = 512. The outer Mod turns 256 into 0, which CByte can hold.
        frame(frame.Length - 1) = CByte((256 - frame.Sum(Function(b) CInt(b)) Mod 256) Mod 256)
        Return frame
    End Function

End Class
