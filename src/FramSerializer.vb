' Converts a Device to and from its FRAM image, a stream of sections in a set order. The sections
' are cycle counters, settings, 24 tool slots, parameter slots, machine names, a skipped 4096-byte
' area, input tools, 128 group slots, jobs, an eight-byte time offset, and two sized chunks for IO
' and VIN data. Read uses the file version returned with the settings to skip areas that lower
' versions do not decode. Write emits the current layout. Parsed items are copied into the lists
' the new Device already holds, so file slot counts and list sizes may differ.
Imports ZenroRo
Imports ZenroRo.Collections
Imports WELVANEX.Configurator.Fram.v1_0
Imports WELVANEX.Configurator.Model

Friend Module FramSerializer
    Function Read(stream As System.IO.Stream) As Device
        If stream Is Nothing Then Throw New ArgumentNullException(NameOf(stream))
        If Not stream.CanRead Then Throw New ArgumentException("Stream must be readable.", NameOf(stream))

        Dim framReader As New Reader(stream)

        Dim counters = framReader.ReadCounters()
        Dim settingsAndVersion = framReader.ReadSettings()

        Dim settings = settingsAndVersion.Item1
        Dim fileVersion = settingsAndVersion.Item2

        Dim result As New Device(settings.Qualifier, settings.Acop, settings.Eip, settings.ToolsNet, settings.Pfcs, settings.Profinet)

        ReadItems(framReader, result.Tools, 24, Function(r, i) framReader.ReadTool(i, ToolGroup.PrimaryRadio, fileVersion))

        For Each pair In result.Tools.Zip(counters, Function(t, c) Tuple.Create(t, c))
            pair.Item1.CycleCount = pair.Item2
        Next

        ' Input tools read later are copied into these same objects rather than replacing them, so
        ' the references the parameters take here stay current.
        Dim allTools = New List(Of Tool)(result.Tools.Concat(result.InputTools))

        ' Parameter 0 is read first and its result dropped, matching the Nothing entry that Write
        ' emits ahead of the real parameters.
        framReader.ReadParameter(0, fileVersion, allTools)
        ReadItems(framReader, result.Parameters, 219, Function(r, i) framReader.ReadParameter(i, fileVersion, allTools))

        If (fileVersion.Minor < 12) Then
            stream.Seek(512, System.IO.SeekOrigin.Current)
        Else
            framReader.ReadMachineNames(settings.Pfcs)
        End If

        'Discard 4096 bytes.  This could be the start timer and burst duration (now unused), plus the presets and spares (obsolete).
        stream.Seek(4096, System.IO.SeekOrigin.Current)

        ' Below minor version 12, 512 bytes take the place of machine names. Below minor version
        ' 5, the 1024-byte input area is skipped; otherwise input tools are numbered after the
        ' main tools by adding Device.NumberOfTools, and they are forced to the Input type.
        If (fileVersion.Minor < 5) Then
            stream.Seek(1024, System.IO.SeekOrigin.Current)
        Else
            ReadItems(framReader, result.InputTools, 8, Function(r, i)
                                                            Dim inputTool = r.ReadTool(i + Device.NumberOfTools, ToolGroup.Input, fileVersion)
                                                            inputTool.Type = ToolType.Input
                                                            Return inputTool
                                                        End Function)
        End If

        ReadItems(framReader, result.Groups, 128, Function(r, i) r.ReadGroup(i, result.Parameters))
        ReadItems(framReader, result.Jobs, 100, Function(r, i) r.ReadJob(i, result.Parameters, result.Groups))

        'Unknown bytes - seems to be tied to program mode.
        Dim unknown(7) As Byte
        stream.Read(unknown, 0, unknown.Length)

        'Time offset
        Dim offset As New TimeSpan(BitConverter.ToInt32(unknown, 1), CInt(unknown(5)), CInt(unknown(6)), CInt(unknown(7)))
        ' Byte 0 is the sign, bytes 1 to 4 a day count, and bytes 5 to 7 hours, minutes and
        ' seconds. A nonzero sign byte negates the span.
        If unknown(0) <> 0 Then
            offset = -offset
        End If
        result.Settings.TimeOffset = offset

        ReadIo(stream, result)
        ReadVins(stream, result)

        Return result
    End Function

    ''' <summary>
    ''' Parses count slots with 1-based numbers and copies each result into the element at the same
    ''' position. Slots past the end of items are still parsed so the stream advances, and their
    ''' exceptions are swallowed; a failure on a slot the list holds propagates.
    ''' </summary>
    Private Sub ReadItems(Of T As ICopyable(Of T))(framReader As Reader, items As IList(Of T), count As Integer, parser As Func(Of Reader, Integer, T))
        For i = 0 To count - 1
            Try
                Dim item = parser.Invoke(framReader, i + 1)
                If i < items.Count Then item.CopyTo(items(i))
            Catch When i >= items.Count
            End Try
        Next
    End Sub

    Private Sub ReadIo(stream As System.IO.Stream, target As Device)
        Dim chunk = ReadSizedChunk(stream)
        ' A missing, empty or CRC-failing chunk leaves the device unchanged, so a stream that ends
        ' before this section still loads.
        If chunk Is Nothing OrElse chunk.Length = 0 Then Return

        Dim ioFile = Flash.IO.Reader.Read(chunk)
        target.UpdateIo(ioFile.Inputs, ioFile.Outputs)
    End Sub

    Private Sub ReadVins(stream As System.IO.Stream, target As Device)
        Dim chunk = ReadSizedChunk(stream)
        If chunk Is Nothing OrElse chunk.Length = 0 Then Return

        For Each vin In Flash.VinReader.Read(chunk)
            target.VinSelections.Add(vin)
        Next
    End Sub

    ''' <summary>
    ''' Reads a U32 length, data, and CRC and returns the complete chunk.
    ''' returns Nothing if the stream does not contain a complete chunk.
    ''' </summary>
    Private Function ReadSizedChunk(stream As System.IO.Stream) As Byte()
        'Check the chunk length
        If stream.Position > stream.Length - 4 Then Return Nothing
        Dim header(0 To 3) As Byte
        stream.Read(header, 0, header.Length)
        Dim lengthU = BitConverter.ToUInt32(header, 0)

        'An empty chunk is valid.  Return an empty array.
        If lengthU = 0 Then Return New Byte() {}

        'Make sure the stream has enough data for the rest of the chunk (chunk length + 4 CRC byte).
        If lengthU > stream.Length - stream.Position Then Return Nothing

        'Read the chunk, excluding the size bytes
        Dim chunk(0 To header.Length + lengthU - 1) As Byte
        ' The four length bytes stay at the front of the buffer, so ValidateCrc is given the whole
        ' chunk including its header. A failed check yields Nothing.
        Array.Copy(header, chunk, header.Length)
        stream.Read(chunk, header.Length, lengthU)

        Return If(ChecksumHelper.ValidateCrc(chunk), chunk, Nothing)
    End Function

    Sub Write(device As Device, stream As System.IO.Stream)
        If stream Is Nothing Then Throw New ArgumentNullException(NameOf(stream))
        If Not stream.CanWrite Then Throw New ArgumentException("Stream must be writable.", NameOf(stream))

        Dim framWriter As New Writer(stream)

        framWriter.WriteCounters(device.Tools.Select(Function(t) t.CycleCount).ToList())
        framWriter.WriteSettings(device.Settings, device.AcopSettings, device.EipSettings, device.ToolsNetSettings, device.PfcsSettings, device.ProfinetSettings)

        For Each currentTool In device.Tools
            framWriter.WriteTool(currentTool)
        Next

        ' Unused tool slots are written as Nothing, filling the section out to the 24 slots that
        ' Read parses.
        For i = device.Tools.Count To 23
            framWriter.WriteTool(Nothing)
        Next

        ' For example, 5 parameters give 1 + 5 + 214 = 220 entries, the same 220 that Read
        ' consumes.
        framWriter.WriteParameter(Nothing)
        For Each currentParameter In device.Parameters
            framWriter.WriteParameter(currentParameter)
        Next

        For i = device.Parameters.Count + 1 To 219
            framWriter.WriteParameter(Nothing)
        Next

        framWriter.WriteMachineNames(device.PfcsSettings)

        'Discard 4096 bytes.  This could be the start timer and burst duration (now unused), plus the presets and spares (obsolete).
        stream.Seek(4096, System.IO.SeekOrigin.Current)

        For Each currentTool In device.InputTools
            framWriter.WriteTool(currentTool)
        Next

        For Each currentGroup In device.Groups
            framWriter.WriteGroup(currentGroup)
        Next

        For i = device.Groups.Count To 127
            framWriter.WriteGroup(Nothing)
        Next

        For Each currentJob In device.Jobs
            framWriter.WriteJob(currentJob)
        Next

        'Unknown bytes - seems to be tied to program mode
        Dim unknown(7) As Byte
        Dim offset = device.Settings.TimeOffset
        ' For example, -1.02:30:00 writes sign 1, days 1, hours 2, minutes 30, seconds 0.
        If offset < TimeSpan.Zero Then
            unknown(0) = 1
            offset = -offset
        Else
            unknown(0) = 0
        End If
        Array.Copy(BitConverter.GetBytes(CInt(Math.Floor(offset.TotalDays))), 0, unknown, 1, 4)
        unknown(5) = CByte(offset.Hours)
        unknown(6) = CByte(offset.Minutes)
        unknown(7) = CByte(offset.Seconds)
        stream.Write(unknown, 0, unknown.Length)

        ' Only inputs and outputs with a nonzero Position go into the IO chunk.
        Dim ioData = Flash.IO.Writer.Write(New Flash.IO.IoFile(device.Inputs.Where(Function(i) i.Position <> 0),
                                                               device.Outputs.Where(Function(o) o.Position <> 0)))
        stream.Write(ioData, 0, ioData.Length)

        Dim vinData = Flash.VinWriter.Write(device.VinSelections)
        stream.Write(vinData, 0, vinData.Length)
    End Sub
End Module
