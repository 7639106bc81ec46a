' Converts between a Device2N and a fixed-layout binary image. The image holds counters, settings,
' 24 tool slots, 220 parameter slots, a block of machine names, gap, spare tools and groups, 100
' job slots, an 8-byte time offset, and then length-prefixed I/O and VIN chunks. Read and Write
' walk this layout in the same order: Write pads missing entries with empty slots, and Read
' ignores surplus slots. Any change to slot counts or block sizes therefore has to be made on both
' sides.
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.EYFR02N.Model

Namespace EYFR02N.Serialization

    ''' <summary>
    ''' Reader/writer for configuration files.
    ''' </summary>
    Friend Module FramSerializer

        ''' <summary>
        ''' Decodes the specified configuration file.
        ''' </summary>
        ''' <param name="stream">The stream to read from.</param>
        ''' <param name="numberOfTools">Number of tools to use for this type of device.</param>
        Public Function Read(stream As System.IO.Stream, numberOfTools As Integer) As Device2N
            If stream Is Nothing Then Throw New ArgumentNullException(NameOf(stream))
            If Not stream.CanRead Then Throw New ArgumentException("Stream must be readable.", NameOf(stream))

            Dim reader As New WELVANEX.Configurator.Fram.v1_0.Reader(stream)
            Dim counters = reader.ReadCounters()
            Dim settingsAndVersion = reader.ReadSettings()
            Dim settings = settingsAndVersion.Item1
            Dim version = settingsAndVersion.Item2

            Dim device = New Device2N(numberOfTools, settings.Qualifier, settings.Acop, settings.Eip, settings.ToolsNet)

            ' All 24 tool slots, numbered from 1, are read even when the device has fewer tools,
            ' so the stream moves past the whole tool area.
            ReadItems(reader, device.Tools, 24, Function(r, i) reader.ReadTool(i, ToolGroup.PrimaryRadio, version))
            ' Zip stops at the shorter sequence. Extra counters (Write pads them to 16) are
            ' dropped, and any tool beyond the counter count keeps its current value.
            For Each item In device.Tools.Zip(counters, Function(t, c) Tuple.Create(t, c))
                item.Item1.CycleCount = item.Item2
            Next
            Dim tools = device.Tools
            ' Slot 0 is read and discarded because Write always leaves it empty; real parameters
            ' are numbered from 1.
            reader.ReadParameter(0, version, tools)
            ReadItems(reader, device.Parameters, 219, Function(r, i) reader.ReadParameter(i, version, tools))

            ' Jumps over the machine names, gap, spare tools and groups that Write puts
            ' here. The size Write produces for that block must equal this fixed skip, or the time
            ' offset, I/O and VIN data are read from the wrong place.
            stream.Seek(22016, System.IO.SeekOrigin.Current)
            ReadItems(reader, device.Jobs, 100, Function(r, i) r.ReadJob(i, device.Parameters, New List(Of Group)()))
            Dim offsetBytes = New Byte(8 - 1) {}
            stream.Read(offsetBytes, 0, offsetBytes.Length)
            ' Byte 0 is a sign flag, bytes 1 to 4 hold whole days, and bytes 5 to 7 hold hours,
            ' minutes and seconds. Example: Write stores -1 day 2:30:00 as flag 1, days 1, then 2,
            ' 30, 0; here that becomes TimeSpan(1, 2, 30, 0), which is then negated.
            Dim timeOffset = New TimeSpan(BitConverter.ToInt32(offsetBytes, 1), offsetBytes(5), offsetBytes(6), offsetBytes(7))
            If Not offsetBytes(0) = 0 Then timeOffset = -timeOffset
            device.Settings.TimeOffset = timeOffset

            ReadIo(stream, device)

            ReadVins(stream, device)

            Return device
        End Function

        ''' <summary>
        ''' Runs the parser for count slots with 1-based indexes and copies each result onto the
        ''' existing item at the same position, adding nothing. A parse failure is swallowed only
        ''' for slots past the end of items; a failure in a slot that fills a real item propagates.
        ''' </summary>
        Private Sub ReadItems(Of T As ICopyable(Of T))(reader As Fram.v1_0.Reader, items As IList(Of T), count As Integer, parser As Func(Of Fram.v1_0.Reader, Integer, T))
            For i = 0 To count - 1
                Try
                    Dim loadedItem = parser(reader, i + 1)
                    If i < items.Count Then loadedItem.CopyTo(items(i))
                Catch ex As Exception When Not i < items.Count
                End Try
            Next
        End Sub

        Private Sub ReadIo(stream As System.IO.Stream, device As Device2N)
            ' A missing, truncated or CRC-failing chunk gives Nothing, and an empty chunk gives no
            ' bytes; either way the device's I/O lists stay unchanged.
            Dim ioRaw = ReadSizedChunk(stream)
            If ioRaw Is Nothing OrElse ioRaw.Length = 0 Then Return

            Dim ioFile = Configurator.Model.Flash.IO.Reader.Read(ioRaw)
            device.UpdateIo(ioFile.Inputs, ioFile.Outputs)
        End Sub

        Private Sub ReadVins(stream As System.IO.Stream, device As Device2N)
            Dim vinRaw = ReadSizedChunk(stream)
            If vinRaw Is Nothing OrElse vinRaw.Length = 0 Then Return

            For Each selection In Configurator.Model.Flash.VinReader.Read(vinRaw)
                device.VinSelections.Add(selection)
            Next
        End Sub

        Private Function ReadSizedChunk(stream As System.IO.Stream) As Byte()
            ' The chunk is a 4-byte length followed by that many bytes. The returned array keeps
            ' the prefix, so a 10-byte body gives 14 bytes, and the CRC check and the flash
            ' readers see the whole chunk. A length of 0 returns an empty array.
            If stream.Position > (stream.Length - 4) Then Return Nothing

            Dim lengthField(4 - 1) As Byte
            stream.Read(lengthField, 0, 4)
            Dim length = BitConverter.ToUInt32(lengthField, 0)
            If length = 0UL Then Return {}
            If length > stream.Length - stream.Position Then Return Nothing

            Dim chunk(CInt(length) - 1 + 4) As Byte
            Array.Copy(lengthField, chunk, 4)
            stream.Read(chunk, 4, CInt(length))
            If Not ZenroRo.ChecksumHelper.ValidateCrc(chunk) Then Return Nothing
            Return chunk
        End Function

        ''' <summary>
        ''' Writes the specified device into a flash image.
        ''' </summary>
        ''' <param name="device">The device to write.</param>
        ''' <param name="stream">The stream for output.</param>
        Public Sub Write(device As Device2N, stream As System.IO.Stream)
            If stream Is Nothing Then Throw New ArgumentNullException(NameOf(stream))
            If Not stream.CanWrite Then Throw New ArgumentException("Stream must be writable.", NameOf(stream))

            Dim writer As New Fram.v1_0.Writer(stream)

            ' The counter area holds at least 16 entries; with fewer tools, zeros fill the rest.
            Dim counters = device.Tools.Select(Function(t) t.CycleCount).ToList()
            While counters.Count < 16
                counters.Add(0)
            End While
            writer.WriteCounters(counters)

            writer.WriteSettings(device.Settings, device.AcopSettings, device.EipSettings, device.ToolsNetSettings, New Configurator.Model.PfcsSettings(), New Configurator.Model.ProfinetSettings())
            For Each tool In device.Tools
                writer.WriteTool(tool)
            Next
            For i = device.Tools.Count To 23
                writer.WriteTool(Nothing)
            Next
            ' Slot 0 is always empty, which is why Read discards it.
            writer.WriteParameter(Nothing)
            For Each parameter In device.Parameters
                writer.WriteParameter(parameter)
            Next
            For i = device.Parameters.Count + 1 To 219
                writer.WriteParameter(Nothing)
            Next
            ' Everything from here up to the first job must add up to exactly the 22016 bytes that
            ' Read skips.
            writer.WriteMachineNames(New Configurator.Model.PfcsSettings())

            stream.Seek(4096, System.IO.SeekOrigin.Current)

            For i = 1 To 8
                writer.WriteTool(Nothing)
            Next

            For i = 0 To 128 - 1
                writer.WriteGroup(Nothing)
            Next

            For Each job In device.Jobs
                writer.WriteJob(job)
            Next
            For i = device.Jobs.Count To 99
                writer.WriteJob(Nothing)
            Next

            Dim offsetBytes(8 - 1) As Byte
            Dim timeOffset = device.Settings.TimeOffset
            If timeOffset < TimeSpan.Zero Then
                offsetBytes(0) = 1
                timeOffset = -timeOffset
            Else
                offsetBytes(0) = 0
            End If
            ' Days are floored to an Int32, and fractional seconds are lost because only whole
            ' Hours, Minutes and Seconds are stored.
            Array.Copy(BitConverter.GetBytes(CInt(Math.Floor(timeOffset.TotalDays))), 0, offsetBytes, 1, 4)
            offsetBytes(5) = CByte(timeOffset.Hours)
            offsetBytes(6) = CByte(timeOffset.Minutes)
            offsetBytes(7) = CByte(timeOffset.Seconds)
            stream.Write(offsetBytes, 0, offsetBytes.Length)

            Dim io = Configurator.Model.Flash.IO.Writer.Write(New Configurator.Model.Flash.IO.IoFile(device.Inputs.Where(Function(i) i.Position <> 0),
                                                                                                 device.Outputs.Where(Function(o) o.Position <> 0)))
            stream.Write(io, 0, io.Length)

            ' Read takes this back through ReadSizedChunk, directly after the I/O chunk.
            Dim vins = Configurator.Model.Flash.VinWriter.Write(device.VinSelections)
            stream.Write(vins, 0, vins.Length)
        End Sub
    End Module
End Namespace
