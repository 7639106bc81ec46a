Imports System.Net
Imports System.Net.Sockets
Imports System.Reactive.Linq
Imports System.Text
Imports ZenroRo.Reactive.Communication

''' <summary>
''' Runs stubs/DeviceStandIn with a reply table on free loopback ports and hands out transceivers
''' built the way Application.CreateTransceiver builds them.
''' </summary>
Friend NotInheritable Class StandIn
    Implements IDisposable

    Private ReadOnly _dir As String = Directory.CreateTempSubdirectory("standin-").FullName
    Private ReadOnly _transceivers As New Dictionary(Of Integer, ProtocolTransceiver)
    Private _process As Process

    Public ReadOnly Property Port As Integer

    ''' <summary>
    ''' The constructor writes the table and then tries up to five random ports. A start counts only
    ''' if the process's first stdout line is "ready" within 30 seconds. Otherwise the process is
    ''' killed and another port is tried. After the fifth failure, the last process's stderr goes
    ''' into the exception.
    ''' </summary>
    Public Sub New(rows As IEnumerable(Of String))
        File.WriteAllLines(Path.Combine(_dir, "table.txt"), rows)
        For attempt = 1 To 5
            Port = Random.Shared.Next(20000, 60000)
            ' When DOTNET_HOST_PATH is set, it names the host to run; otherwise "dotnet" is
            ' resolved from PATH.
            Dim info As New ProcessStartInfo(If(Environment.GetEnvironmentVariable("DOTNET_HOST_PATH"), "dotnet")) With {
                .RedirectStandardOutput = True, .RedirectStandardError = True}
            For Each a In {StandInDll(), Path.Combine(_dir, "table.txt"), LogPath, Port.ToString()}
                info.ArgumentList.Add(a)
            Next
            _process = Process.Start(info)
            Dim ready = _process.StandardOutput.ReadLineAsync()
            If ready.Wait(TimeSpan.FromSeconds(30)) AndAlso ready.Result = "ready" Then Return
            If Not _process.HasExited Then _process.Kill(True)
        Next
        Throw New InvalidOperationException("Device stand-in did not start: " & _process.StandardError.ReadToEnd())
    End Sub

    Public Sub New(ParamArray rows As String())
        ' The cast makes this call the IEnumerable overload; passing the array as it is would
        ' resolve back to this constructor.
        Me.New(DirectCast(rows, IEnumerable(Of String)))
    End Sub

    Private ReadOnly Property LogPath As String
        Get
            Return Path.Combine(_dir, "log.txt")
        End Get
    End Property

    ''' <summary>stubs/DeviceStandIn/bin/&lt;configuration of this test build&gt;/net10.0/DeviceStandIn.dll</summary>
    Private Shared Function StandInDll() As String
        Dim dir = New DirectoryInfo(AppContext.BaseDirectory)
        Dim configuration = dir.Parent.Name
        Do Until Directory.Exists(Path.Combine(dir.FullName, "stubs", "DeviceStandIn"))
            dir = dir.Parent
        Loop
        Return Path.Combine(dir.FullName, "stubs", "DeviceStandIn", "bin", configuration, "net10.0", "DeviceStandIn.dll")
    End Function

    Public Function EndPoint(Optional offset As Integer = 0) As IPEndPoint
        Return New IPEndPoint(IPAddress.Loopback, Port + offset)
    End Function

    ''' <summary>One transceiver per operator port (offset 0-3), kept as Application keeps them.</summary>
    Public Function Transceiver(Optional offset As Integer = 0) As ProtocolTransceiver
        ' Transceivers are cached by offset, so repeated calls for one port share a transceiver
        ' until Dispose.
        If Not _transceivers.ContainsKey(offset) Then
            _transceivers(offset) = New ProtocolTransceiver(New SocketIO(
                Function() New Socket(AddressFamily.InterNetwork, SocketType.Stream, Sockets.ProtocolType.Tcp), EndPoint(offset)))
        End If
        Return _transceivers(offset)
    End Function

    ''' <summary>Runs the operation to its end and returns every value it reported; rethrows its error.</summary>
    Public Function Run(Of T)(op As IProtocolOperation(Of T), Optional offset As Integer = 0) As IList(Of T)
        ' ToList gathers every reported value into one list that arrives at completion. Timeout
        ' raises an error if that takes more than 60 seconds, and Wait blocks and rethrows any
        ' error.
        Return Transceiver(offset).PerformOperationAsync(op).ToList().Timeout(TimeSpan.FromSeconds(60)).Wait()
    End Function

    ''' <summary>Logged RCP requests (of one command, if given): command, revision, payload, in order.</summary>
    Public Function Requests(Optional command As RCP.RcpCommand? = Nothing) As List(Of (Cmd As RCP.RcpCommand, Rev As Integer, Data As Byte()))
        ' Log fields are split on spaces. Field 2 is the command in hex, or "OP" for Open Protocol
        ' lines. Field 3 is the revision, and field 4 is the hex payload, with "-" meaning empty.
        ' For example, fields "32 2 -" give command 0x32, revision 2 and no data.
        Return LogLines().Where(Function(p) p(2) <> "OP").
            Select(Function(p) (CType(Convert.ToByte(p(2), 16), RCP.RcpCommand), Integer.Parse(p(3)), If(p(4) = "-", Array.Empty(Of Byte)(), Convert.FromHexString(p(4))))).
            Where(Function(r) Not command.HasValue OrElse r.Item1 = command.Value).ToList()
    End Function

    ''' <summary>Logged Open Protocol requests: MID, header sequence ('-' = blank) and data text.</summary>
    Public Function OpenProtocolRequests() As List(Of (Mid As String, Sequence As String, Data As String))
        ' Fields 3, 5 and 6 are kept and field 4 is skipped; only the first space-separated word
        ' of the data text survives the split.
        Return LogLines().Where(Function(p) p(2) = "OP").Select(Function(p) (p(3), p(5), p(6))).ToList()
    End Function

    Private Function LogLines() As IEnumerable(Of String())
        If Not File.Exists(LogPath) Then Return Enumerable.Empty(Of String())()
        Using reader As New StreamReader(New FileStream(LogPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            ' ToList reads everything before the reader closes, and TrimEnd strips trailing
            ' whitespace such as a carriage return from each line.
            Return reader.ReadToEnd().Split(ControlChars.Lf, StringSplitOptions.RemoveEmptyEntries).
                Select(Function(l) l.TrimEnd().Split(" "c)).ToList()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each t In _transceivers.Values
            t.Dispose()
        Next
        If Not _process.HasExited Then _process.Kill(True)
        _process.WaitForExit()
        Directory.Delete(_dir, True)
    End Sub
End Class

''' <summary>Builds reply-table data and reads back what the program wrote.</summary>
Friend Module Table

    ''' <summary>
    ''' Little-endian bytes of the parts: Integer or Byte (one byte), UShort, UInteger, ULong, Date (the
    ''' 7-byte RCP date), String (ASCII) or Byte().
    ''' </summary>
    Public Function Bytes(ParamArray parts As Object()) As Byte()
        Dim result As New List(Of Byte)
        For Each p In parts
            ' The first matching type wins. Integer and Byte each give one byte, so CByte throws
            ' on an Integer above 255. Anything unmatched must be a Byte() or DirectCast throws.
            Select Case True
                Case TypeOf p Is Integer, TypeOf p Is Byte : result.Add(CByte(p))
                Case TypeOf p Is UShort : result.AddRange(BitConverter.GetBytes(CUShort(p)))
                Case TypeOf p Is UInteger : result.AddRange(BitConverter.GetBytes(CUInt(p)))
                Case TypeOf p Is ULong : result.AddRange(BitConverter.GetBytes(CULng(p)))
                Case TypeOf p Is Date
                    Dim d = CDate(p)
                    ' The year takes two little-endian bytes, followed by one byte each for month,
                    ' day, hour, minute and second; ReadDate reverses this.
                    result.AddRange(BitConverter.GetBytes(CUShort(d.Year)))
                    result.AddRange({CByte(d.Month), CByte(d.Day), CByte(d.Hour), CByte(d.Minute), CByte(d.Second)})
                Case TypeOf p Is String : result.AddRange(Encoding.ASCII.GetBytes(CStr(p)))
                Case Else : result.AddRange(DirectCast(p, Byte()))
            End Select
        Next
        Return result.ToArray()
    End Function

    Public Function Hex(ParamArray parts As Object()) As String
        Dim b = Bytes(parts)
        ' An empty payload is written as "-", the table and log notation for no data; Hex(1,
        ' CUShort(2)) gives "010200".
        Return If(b.Length = 0, "-", Convert.ToHexString(b))
    End Function

    Public Function Zeros(count As Integer) As Byte()
        ' The array holds count zero bytes, and a count of 0 gives an empty array.
        Return New Byte(count - 1) {}
    End Function

    Public Function ReadDate(data As Byte()) As Date
        Return New Date(BitConverter.ToUInt16(data, 0), data(2), data(3), data(4), data(5), data(6))
    End Function

    ''' <summary>R_FileSize and R_File rows (revision 2) serving the image in chunks.</summary>
    Public Function FileRows(type As Integer, image As Byte(), chunk As Integer) As IEnumerable(Of String)
        ' The row count uses ceiling division: a 10-byte image in 4-byte chunks gives (10+3)\4 = 3
        ' rows at offsets 0, 4 and 8, and the last row carries 2 bytes. The prepended size row
        ' reports the length minus 4.
        Return Enumerable.Range(0, (image.Length + chunk - 1) \ chunk).
            Select(Function(i) $"32 2 {Hex(type, CUInt(i * chunk))} -> 00 {Hex(type, CUInt(i * chunk), image.Skip(i * chunk).Take(chunk).ToArray())}").
            Prepend($"30 2 {Hex(type)} -> 00 {Hex(type, CUInt(image.Length - 4))}")
    End Function

    ''' <summary>The file the program stored: WriteFileSize, then consecutive WriteFile chunks.</summary>
    Public Function WrittenFile(s As StandIn, type As Integer) As Byte()
        Dim image As New List(Of Byte)
        For Each r In s.Requests(RCP.RcpCommand.WriteFile)
            ' Each chunk must start with the type and an offset equal to the bytes collected so
            ' far, so chunks must arrive in order with no gap or repeat; the 5-byte header is then
            ' dropped.
            Assert.Equal(Bytes(type, CUInt(image.Count)), r.Data.Take(5))
            image.AddRange(r.Data.Skip(5))
        Next
        ' Exactly one size request is allowed, and it must report the total length minus 4,
        ' matching what FileRows serves.
        Assert.Equal(Bytes(type, CUInt(image.Count - 4)), s.Requests(RCP.RcpCommand.WriteFileSize).Single().Data)
        Return image.ToArray()
    End Function

    ''' <summary>
    ''' The last payloads logged for each command equal the expected ones (earlier requests of a
    ''' command are refused revisions).
    ''' </summary>
    Public Sub AssertWrites(s As StandIn, ParamArray expected As (Cmd As RCP.RcpCommand, Data As Byte())())
        For Each g In expected.GroupBy(Function(e) e.Cmd)
            Dim actual = s.Requests(g.Key).Select(Function(r) Hex(r.Data)).ToList()
            ' Only the last g.Count() logged payloads are compared, in order and as hex text. With
            ' three logged and one expected, only the third is checked.
            Assert.Equal(g.Select(Function(e) Hex(e.Data)), actual.Skip(actual.Count - g.Count()))
        Next
    End Sub

End Module
