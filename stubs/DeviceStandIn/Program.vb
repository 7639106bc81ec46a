' Stand-in for a networked tool controller: answers RCP frames (TCP and UDP) and the Open Protocol
' graph subscription from a reply table, and logs every request.
'
' Usage: DeviceStandIn <reply-table file> <log file> [port P, default 4545]
'   TCP on 127.0.0.1 ports P..P+3, UDP on 127.0.0.1 port P. Prints "ready" once listening.
'
' Reply table: one row per line, '#' starts a comment, blank lines are ignored.
'   command  revision|*  payload-prefix|-  [port]  ->  code  [data]
'     command, code: a byte in hex; revision: decimal or * (any); prefix and data: hex, '-' = none
'     (data may be split by spaces); port: the local port (decimal) or +n for P+n.
'   The first row with the same command, a revision equal or *, a payload starting with the
'   prefix and, when given, the same local port answers. No row for the command -> code 1;
'   rows but none for the revision -> code 2 with data [highest revision]; else unmatched -> 1.
'   MID0900  [seq=NN]  data  : an Open Protocol MID 0900 rev 001 pushed (in file order) after MID
'     0008, with header sequence NN (blank when not given).
'
' Log lines: "time port|udp cmd revision payload" (hex, '-' = empty);
'   "time port OP mid revision sequence|- data".
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program

    Private Class Row
        Public Command As Byte
        Public Revision As Integer? ' Nothing = *
        Public Prefix As Byte()
        Public Port As Integer?
        Public Code As Byte
        Public Data As Byte()
    End Class

    Private ReadOnly _rows As New List(Of Row)
    Private ReadOnly _graphs As New List(Of (Sequence As String, Data As Byte()))
    Private ReadOnly _logLock As New Object
    Private _logFile As String = ""

    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: DeviceStandIn <reply-table file> <log file> [port]")
            Return 2
        End If
        _logFile = args(1)
        Dim port = If(args.Length > 2, Integer.Parse(args(2)), 4545)
        Try
            LoadTable(args(0), port)
        Catch ex As Exception
            Console.Error.WriteLine("reply table: " & ex.Message)
            Return 2
        End Try

        For i = 0 To 3
            Dim listener As New TcpListener(IPAddress.Loopback, port + i)
            listener.Start()
            Dim t As New Thread(Sub() AcceptLoop(listener)) With {.IsBackground = True}
            t.Start()
        Next
        Dim udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, port))
        Dim u As New Thread(Sub() UdpLoop(udp, port)) With {.IsBackground = True}
        u.Start()

        Console.WriteLine("ready")
        Console.Out.Flush()
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function

#Region "Table"

    Private Sub LoadTable(path As String, basePort As Integer)
        Dim lineNo = 0
        For Each raw In File.ReadAllLines(path)
            lineNo += 1
            Dim line = raw
            If line.Contains("#"c) Then line = line.Substring(0, line.IndexOf("#"c))
            Dim parts = line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length = 0 Then Continue For
            Try
                If parts(0).Equals("MID0900", StringComparison.OrdinalIgnoreCase) Then
                    Dim sequence = If(parts.Length > 2 AndAlso parts(1).StartsWith("seq="), parts(1).Substring(4), "")
                    _graphs.Add((sequence, ParseHex(String.Concat(parts.Skip(If(sequence = "", 1, 2))))))
                    Continue For
                End If
                Dim arrow = Array.IndexOf(parts, "->")
                If arrow < 3 OrElse arrow > 4 OrElse parts.Length < arrow + 2 Then Throw New FormatException("bad row")
                Dim r As New Row With {
                    .Command = Convert.ToByte(parts(0), 16),
                    .Revision = If(parts(1) = "*", CType(Nothing, Integer?), Integer.Parse(parts(1))),
                    .Prefix = ParseHex(parts(2)),
                    .Code = Convert.ToByte(parts(arrow + 1), 16),
                    .Data = ParseHex(String.Concat(parts.Skip(arrow + 2)))}
                If arrow = 4 Then
                    r.Port = If(parts(3).StartsWith("+"), basePort + Integer.Parse(parts(3).Substring(1)), Integer.Parse(parts(3)))
                End If
                If r.Data.Length > 246 Then Throw New FormatException("data longer than 246 bytes")
                _rows.Add(r)
            Catch ex As Exception
                Throw New FormatException($"line {lineNo}: {ex.Message}")
            End Try
        Next
    End Sub

    Private Function ParseHex(text As String) As Byte()
        If text = "" OrElse text = "-" Then Return Array.Empty(Of Byte)()
        Return Convert.FromHexString(text)
    End Function

    Private Function Answer(cmd As Byte, rev As Byte, payload As Byte(), localPort As Integer, ByRef data As Byte()) As Byte
        data = Array.Empty(Of Byte)()
        Dim rows = _rows.Where(Function(r) r.Command = cmd).ToList()
        If rows.Count = 0 Then Return 1
        Dim revRows = rows.Where(Function(r) Not r.Revision.HasValue OrElse r.Revision.Value = rev).ToList()
        If revRows.Count = 0 Then
            data = {CByte(rows.Max(Function(r) r.Revision.Value))}
            Return 2
        End If
        For Each r In revRows
            If payload.Length >= r.Prefix.Length AndAlso payload.Take(r.Prefix.Length).SequenceEqual(r.Prefix) AndAlso
               (Not r.Port.HasValue OrElse r.Port.Value = localPort) Then
                data = r.Data
                Return r.Code
            End If
        Next
        Return 1
    End Function

#End Region

#Region "RCP"

    ''' <summary>Reply to a complete, checksum-valid request frame.</summary>
    Private Function Reply(frame As Byte(), localPort As Integer, where As String) As Byte()
        Dim payload = frame.Skip(5).Take(frame.Length - 6).ToArray()
        Log($"{where} {frame(3):X2} {frame(4)} {HexOf(payload)}")
        Dim data As Byte() = Nothing
        Dim code = Answer(frame(3), frame(4), payload, localPort, data)
        Dim res(9 + data.Length - 1) As Byte
        res(0) = &HA1
        res(1) = CByte(res.Length)
        res(2) = frame(2)
        res(4) = 1
        res(5) = frame(3)
        res(6) = frame(4)
        res(7) = code
        data.CopyTo(res, 8)
        res(res.Length - 1) = CByte((256 - res.Sum(Function(b) CInt(b)) Mod 256) Mod 256)
        Return res
    End Function

    Private Function ChecksumOk(frame As IEnumerable(Of Byte)) As Boolean
        Return frame.Sum(Function(b) CInt(b)) Mod 256 = 0
    End Function

    Private Sub UdpLoop(udp As UdpClient, port As Integer)
        Do
            Try
                Dim sender As New IPEndPoint(IPAddress.Any, 0)
                Dim frame = udp.Receive(sender)
                If frame.Length >= 6 AndAlso frame(0) = &HA1 AndAlso frame(1) = frame.Length AndAlso ChecksumOk(frame) Then
                    Dim res = Reply(frame, port, "udp")
                    udp.Send(res, res.Length, sender)
                End If
            Catch ex As SocketException
            End Try
        Loop
    End Sub

#End Region

#Region "TCP"

    Private Sub AcceptLoop(listener As TcpListener)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Dim localPort = CType(client.Client.LocalEndPoint, IPEndPoint).Port
        Dim buffer As New List(Of Byte)
        Dim chunk(4095) As Byte
        Try
            Using client
                Dim stream = client.GetStream()
                Do
                    Dim n = stream.Read(chunk, 0, chunk.Length)
                    If n = 0 Then Exit Do
                    buffer.AddRange(chunk.Take(n))
                    Process(buffer, stream, localPort)
                Loop
            End Using
        Catch ex As IOException
        Catch ex As SocketException
        End Try
    End Sub

    ''' <summary>Consumes every complete message at the start of the buffer.</summary>
    Private Sub Process(buffer As List(Of Byte), stream As NetworkStream, localPort As Integer)
        Do While buffer.Count > 0
            Dim first = buffer(0)
            If first = &HA1 Then
                If buffer.Count < 2 Then Return
                Dim len As Integer = buffer(1)
                If len < 6 Then buffer.RemoveAt(0) : Continue Do
                If buffer.Count < len Then Return
                Dim frame = buffer.GetRange(0, len).ToArray()
                buffer.RemoveRange(0, len)
                If ChecksumOk(frame) Then
                    Dim res = Reply(frame, localPort, localPort.ToString())
                    stream.Write(res, 0, res.Length)
                End If
            ElseIf IsDigit(first) Then
                If buffer.Count < 4 Then Return
                If Not buffer.Take(4).All(AddressOf IsDigit) Then buffer.RemoveAt(0) : Continue Do
                Dim len = Integer.Parse(Encoding.ASCII.GetString(buffer.GetRange(0, 4).ToArray()))
                If len < 20 Then buffer.RemoveAt(0) : Continue Do
                If buffer.Count < len + 1 Then Return
                Dim msg = buffer.GetRange(0, len).ToArray()
                buffer.RemoveRange(0, len + 1)
                OpenProtocol(msg, stream, localPort)
            Else
                buffer.RemoveAt(0)
            End If
        Loop
    End Sub

    Private Function IsDigit(b As Byte) As Boolean
        Return b >= 48 AndAlso b <= 57
    End Function

#End Region

#Region "Open Protocol"

    Private Sub OpenProtocol(msg As Byte(), stream As NetworkStream, localPort As Integer)
        Dim mid = Encoding.ASCII.GetString(msg, 4, 4)
        Dim revText = Encoding.ASCII.GetString(msg, 8, 3)
        Dim rev = If(String.IsNullOrWhiteSpace(revText), 1, Integer.Parse(revText))
        Dim text = Encoding.ASCII.GetString(msg, 20, msg.Length - 20)
        Dim sequence = Encoding.ASCII.GetString(msg, 16, 2).Trim()
        Log($"{localPort} OP {mid} {rev} {If(sequence = "", "-", sequence)} {If(text = "", "-", text)}")
        ' Any MID other than 0001, 0003 and 0008 gets no answer here. An Open Protocol controller
        ' answers a request it cannot serve with MID 0004, command error.
        Select Case mid
            Case "0001"
                ' The MID 0002 sent here carries no data fields. In Open Protocol, the
                ' communication start acknowledge carries data such as cell id, channel id and
                ' controller name.
                Send(stream, OpFrame(2, 6, Array.Empty(Of Byte)()))
            Case "0003", "0008"
                Send(stream, OpFrame(5, 1, Encoding.ASCII.GetBytes(mid)))
                ' Every MID 0008 gets the same answer whatever its data says, and all table graphs
                ' are pushed at once. In Open Protocol, the MID 0008 data names the MID being
                ' subscribed, and trace data follows actual tightenings.
                If mid = "0008" Then
                    For Each g In _graphs
                        Send(stream, OpFrame(900, 1, g.Data, g.Sequence))
                    Next
                End If
        End Select
    End Sub

    ''' <summary>20-character header (length without the NUL, MID, revision, blanks, sequence at 16), data, NUL.</summary>
    Private Function OpFrame(mid As Integer, rev As Integer, data As Byte(), Optional sequence As String = "") As Byte()
        Dim header = Encoding.ASCII.GetBytes($"{20 + data.Length:0000}{mid:0000}{rev:000}     {sequence,2}  ")
        Return header.Concat(data).Concat({CByte(0)}).ToArray()
    End Function

    Private Sub Send(stream As NetworkStream, frame As Byte())
        stream.Write(frame, 0, frame.Length)
    End Sub

#End Region

    Private Function HexOf(bytes As Byte()) As String
        Return If(bytes.Length = 0, "-", Convert.ToHexString(bytes))
    End Function

    Private Sub Log(text As String)
        SyncLock _logLock
            File.AppendAllText(_logFile, $"{Date.Now:HH:mm:ss.fff} {text}{Environment.NewLine}")
        End SyncLock
    End Sub

End Module
