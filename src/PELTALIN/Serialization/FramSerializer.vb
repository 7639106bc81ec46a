' Loads and saves a device configuration as a fixed-layout binary image (major version 2). Read
' pulls shared counters and settings, then tools, per-operator parameters, input tools, jobs, a
' time offset and CRC-checked trailing chunks, seeking to fixed kilobyte offsets between sections.
' Write emits the same sections in the same order and pads with reserved records and zero blocks.
' ReadItems copies parsed records into the device's existing lists instead of replacing them.
Imports System.IO
Imports ZenroRo
Imports ZenroRo.Collections
Imports WELVANEX.Configurator.PELTALIN.Model
Imports WELVANEX.Configurator.PELTALIN.Serialization.Fram.v2
Imports WELVANEX.Configurator.Model

Namespace PELTALIN.Serialization
Friend Module FramSerializer
    Public Function Read(ByVal stream As Stream) As MPDevice
        If stream Is Nothing Then Throw New ArgumentNullException("stream")
        If Not stream.CanRead Then Throw New ArgumentException("Stream must be readable.", "stream")
        Dim reader As New Reader(stream)
        Dim counters = reader.ReadSharedCounters()
        Dim settingsAndVersion = reader.ReadSettings()
        Dim settings = settingsAndVersion.Item1
        Dim version = settingsAndVersion.Item2
        ' The version comes back with the settings, so the settings record is decoded before the
        ' version is checked.
        If version.Major <> 2 Then Throw New ArgumentException("Invalid saved data version.")
        Dim result As New MPDevice(settings.Qualifier, settings.Acop, settings.Eip, settings.ToolsNet, settings.Pfcs, settings.Profinet)
        ReadItems(reader, result.Tools, 16, Function(r, i) reader.ReadTool(i, ToolGroup.PrimaryRadio))
        ' Zip stops at the shorter sequence, so extra counters or tools are ignored.
        For Each z In result.Tools.Zip(counters.ToolCycle, Function(t, c) Tuple.Create(t, c))
            z.Item1.CycleCount = z.Item2
        Next
        stream.Position += 1024 'RESERVED
        Dim toolsList As List(Of Tool) = result.Tools.Concat(result.InputTools).ToList()
        ' Parameter slot 0 is reserved; it is parsed only to move past it, and the result is
        ' discarded.
        reader.ReadParameter(0, 1, version, result.Tools)
        For opNum As Int32 = 0 To 3
            ' A fresh local per iteration gives each lambda its own 1-based operator number.
            Dim opNumber As Int32 = opNum + 1
            ReadItems(reader, result.Operators(opNum).Parameters, 40, Function(r, pNum) r.ReadParameter(pNum, opNumber, version, toolsList))
        Next
        stream.Seek(1024 * 12, SeekOrigin.Current) 'NO TOOL INDICATOR TIME
        stream.Seek(1024 * 37, SeekOrigin.Begin)
        ReadItems(reader, result.InputTools, 8, Function(r, i)
                                                    ' Input tools are numbered after the fixed tools, so
                                                    ' input 1 gets index NumberOfTools + 1.
                                                    Dim t = reader.ReadTool(i + MPDevice.NumberOfTools, ToolGroup.Input)
                                                    t.Type = ToolType.Input
                                                    Return t
                                                End Function)

        stream.Seek(1024 * 53, SeekOrigin.Begin)

        For opNum As Int32 = 0 To 3
            Dim op = result.Operators(opNum)
            ' Jobs are resolved against the operator's parameters, so parameters must be read
            ' before jobs.
            ReadItems(reader, op.Jobs, 20, Function(r, jn) r.ReadJob(jn, op.Parameters))
        Next

        stream.Seek(1024 * 78, SeekOrigin.Begin)
        Dim buff As Byte() = New Byte(7) {}
        stream.Read(buff, 0, buff.Length)
        ' Layout is a sign byte, 4-byte day count, hours, minutes and seconds; bytes
        ' [1,1,0,0,0,2,3,4] give -1.02:03:04.
        Dim timeOffset As New TimeSpan(BitConverter.ToInt32(buff, 1), CInt(buff(5)), CInt(buff(6)), CInt(buff(7)))
        If buff(0) <> 0 Then timeOffset = -timeOffset
        result.Settings.TimeOffset = timeOffset

        ReadIo(stream, result)
        ReadVins(stream, result)

        Return result
    End Function

    ''' <summary>
    ''' The parser runs count times with 1-based indexes even past the list's end, so the stream
    ''' advances over every stored record. Records beyond items.Count are dropped, and their parse
    ''' errors are swallowed; errors on records that have a target still propagate.
    ''' </summary>
    Private Sub ReadItems(Of T As {Class, ICopyable(Of T)})(ByVal reader As Reader, ByVal items As IList(Of T), ByVal count As Int32, ByVal parser As Func(Of Reader, Int32, T))
        For i As Int32 = 0 To count - 1
            Try
                Dim val = parser(reader, i + 1)
                If i < items.Count Then val.CopyTo(items(i))
            Catch ex As Exception When Not (i < items.Count)
            End Try
        Next
    End Sub

    Private Sub ReadIo(ByVal stream As Stream, ByVal device As MPDevice)
        Dim chunk As Byte() = ReadSizedChunk(stream)
        If chunk Is Nothing OrElse chunk.Length = 0 Then Return
        Dim io = Flash.IO.Reader.Read(chunk)
        device.UpdateIo(io.Inputs, io.Outputs)
    End Sub
    Private Sub ReadVins(ByVal stream As Stream, ByVal device As MPDevice)
        Dim vin As Int32
        ' Each of the four chunks is read only to advance the stream.
        For vin = 0 To 3
            Dim chunk As Byte() = ReadSizedChunk(stream)
            If chunk Is Nothing Then
                Continue For
            End If
            'Don't parse for now.
        Next
    End Sub
    ''' <summary>
    ''' Returns Nothing when fewer than 4 bytes remain, when the size exceeds the remaining bytes,
    ''' or when the CRC fails, and an empty array for size 0. The result keeps the 4-byte prefix, so
    ''' size 10 yields 14 bytes and the CRC covers the prefix.
    ''' </summary>
    Private Function ReadSizedChunk(ByVal stream As Stream) As Byte()
        If stream.Position > stream.Length - 4 Then Return Nothing
        Dim length As Byte() = New Byte(3) {}
        stream.Read(length, 0, 4)
        Dim size As UInt32 = BitConverter.ToUInt32(length, 0)
        If size = 0 Then Return New Byte() {}
        If size > stream.Length - stream.Position Then Return Nothing
        Dim chunk As Byte() = New Byte((CInt(size) + 4) - 1) {}
        Array.Copy(length, chunk, 4)
        stream.Read(chunk, 4, CInt(size))
        If Not ChecksumHelper.ValidateCrc(chunk) Then Return Nothing
        Return chunk
    End Function

    Public Sub Write(ByVal device As MPDevice, ByVal stream As Stream)
        If stream Is Nothing Then Throw New ArgumentNullException("stream")
        If Not stream.CanWrite Then Throw New ArgumentException("Stream must be writable.", "stream")

        Dim writer As New Writer(stream)
        writer.WriteSharedCounters(device.Tools.Select(Function(t) t.CycleCount).ToList())
        writer.WriteSettings(device.Settings, device.AcopSettings, device.EipSettings, device.ToolsNetSettings, device.PfcsSettings, device.ProfinetSettings)
        For Each tool In device.Tools
            writer.WriteTool(tool)
        Next

        stream.Position += 1024 'RESERVED
        ' The reserved slot matches parameter 0 that Read skips.
        writer.WriteParameter(Nothing) 'Reserved param.
        For Each op In device.Operators
            For Each param In op.Parameters
                writer.WriteParameter(param)
            Next
        Next

        ' With the reserved slot and 4×40 operator parameters at 40 per operator, these 95 empty
        ' records make 256 parameter slots.
        For i As Int32 = 161 To 255 'extra param storage
            writer.WriteParameter(Nothing)
        Next

        writer.WriteOperationCounters()
        writer.WritePfcsMachineNames(device.PfcsSettings)

        ' The reader seeks to fixed offsets for input tools, jobs and the time offset, so every
        ' byte written before those sections decides where they land.
        Dim cbuf As Byte() = New Byte(127) {}
        stream.Write(cbuf, 0, cbuf.Count)

        For Each tool In device.InputTools
            writer.WriteTool(tool)
        Next

        Dim buf As Byte() = New Byte(1023) {}
        For i As Int32 = 1 To 15
            stream.Write(buf, 0, buf.Count)
        Next


        'Write job data for all four operators
        For Each op In device.Operators
            For Each job In op.Jobs
                writer.WriteJob(job)
            Next
        Next

        ' 4 operators × 20 jobs plus these 20 empty jobs fill 100 job slots.
        For i As Int32 = 81 To 100
            writer.WriteJob(Nothing)
        Next


        'Write time offset
        Dim toBuf As Byte() = New Byte(7) {}
        Dim [to] As TimeSpan = device.Settings.TimeOffset
        If [to] < TimeSpan.Zero Then
            toBuf(0) = 1
            [to] = -[to]
        Else
            toBuf(0) = 0
        End If
        ' Days are floored after taking the absolute value, so 1.085 days is stored as 1, with the
        ' remainder in hours, minutes and seconds.
        Array.Copy(BitConverter.GetBytes(CInt(Math.Floor([to].TotalDays))), 0, toBuf, 1, 4)
        toBuf(5) = CByte([to].Hours)
        toBuf(6) = CByte([to].Minutes)
        toBuf(7) = CByte([to].Seconds)
        stream.Write(toBuf, 0, toBuf.Length)

        'Write IO

        Dim io = Flash.IO.Writer.Write(New Flash.IO.IoFile(device.Inputs.Where(Function(i) i.Position <> 0), device.Outputs.Where(Function(o) o.Position <> 0)))
        stream.Write(io, 0, io.Length)
    End Sub
End Module
End Namespace
