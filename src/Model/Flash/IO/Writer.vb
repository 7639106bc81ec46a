' Serializes an IoFile into a byte image: a header with a size field and version 1000, then a
' device, an input and an output section, each prefixed by its own byte length and each opening
' with a UInt32 item count. Write fixes the order of the sections. WriteSizedSection wraps each
' section writer, and WriteArray writes the count and hands each item to a per-record lambda. Size
' fields start as zero placeholders and are patched by seeking back, so every section writer must
' append at the end of the stream. Inputs and outputs whose Position is 0 are left out, and the
' finished stream is rewound and passed to ChecksumHelper.WriteCrc.
Imports WELVANEX.Configurator.Model.IO
Imports System.IO
Imports ZenroRo

Namespace Model.Flash.IO

    Friend Module Writer

        ''' <summary>
        ''' Returns the finished image. The 4-byte size field at offset 0 holds the whole stream
        ''' length with the header included, and the version follows at offset 4.
        ''' </summary>
        Public Function Write([file] As IoFile) As Byte()
            If [file] Is Nothing Then Throw New ArgumentNullException("file")

            Using stream = New MemoryStream()
                Using writer = New BinaryWriter(stream)
                    'IO file - header
                    'Size (set later)
                    writer.Write(0UI)
                    'Version
                    writer.Write(1000UI)

                    'IO file - sections
                    WriteSizedSection([file], writer, AddressOf WriteDeviceSection)
                    ' Sections are written back to back with no padding, so each one starts right
                    ' after the previous section's data.
                    WriteSizedSection([file], writer, AddressOf WriteInputSection)
                    WriteSizedSection([file], writer, AddressOf WriteOutputSection)

                    'Set size
                    writer.Seek(0, SeekOrigin.Begin)
                    ' This must run after every section is written, because the size is the final
                    ' stream length; afterwards the position is 4, hence the second seek to 0.
                    writer.Write(CUInt(stream.Length))
                    'Set checksum
                    writer.Seek(0, SeekOrigin.Begin)
                    ' Called only after the size is patched, so that field already holds its final
                    ' value when the helper gets the stream at position 0.
                    ChecksumHelper.WriteCrc(stream)
                    writer.Flush()

                    ' ToArray copies the whole buffer regardless of the current stream position.
                    Return stream.ToArray()
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Writes a UInt32 placeholder, lets writeData append the section, then patches the
        ''' placeholder with the number of data bytes, which leaves out the 4-byte prefix itself.
        ''' Example: a placeholder at offset 8 with data running from 12 to 40 gets 28 written at
        ''' offset 8.
        ''' </summary>
        Private Sub WriteSizedSection([file] As IoFile, writer As BinaryWriter, writeData As Action(Of IoFile, BinaryWriter))
            writer.Write(0UI)
            Dim lengthPosition = writer.BaseStream.Position
            writeData([file], writer)
            Dim afterPosition = writer.BaseStream.Position
            writer.BaseStream.Seek(lengthPosition - 4, SeekOrigin.Begin)
            writer.Write(CUInt(afterPosition - lengthPosition))
            ' Goes back to the end so the next section appends instead of overwriting the bytes
            ' after the patched length.
            writer.Seek(0, SeekOrigin.End)
        End Sub

        Private Sub WriteDeviceSection([file] As IoFile, writer As BinaryWriter)
            ' Each device record is 4 bytes: the input count, the output count and a zero UInt16.
            WriteArray(Of IoDevice)(writer, [file].Devices, Sub(w, d)
                                                                w.Write(d.Inputs)
                                                                w.Write(d.Outputs)
                                                                w.Write(CType(0, UInt16))
                                                            End Sub)
        End Sub

        Private Sub WriteInputSection([file] As IoFile, writer As BinaryWriter)
            ' Unconnected inputs (Position 0) are dropped before WriteArray counts them, so the
            ' written count matches the records that follow.
            Dim connectedInputs = [file].Inputs.Where(Function(i) i.Position <> 0).ToList()

            ' Each input record is 12 bytes: board, zero-based pin, type, operator, one data byte,
            ' options, two times and a reserved word.
            WriteArray(Of InputField)(writer, connectedInputs, Sub(w, i)
                                                                   w.Write(CType(i.Board, Byte))
                                                                   ' Position is 1-based in the model, so pin 1 is
                                                                   ' stored as 0.
                                                                   w.Write(CType(i.Position - 1, Byte))
                                                                   w.Write(CType(i.Type, Byte))
                                                                   w.Write(CType(i.Operator, Byte))


                                                                   ' The data byte depends on the concrete field type:
                                                                   ' an index for indexed fields, a width plus part of
                                                                   ' the offset for binary fields, and 0 for anything
                                                                   ' else.
                                                                   Dim indexed = TryCast(i, IndexedInputField)
                                                                   Dim options As Byte = 0

                                                                   If indexed IsNot Nothing Then
                                                                       ' Tool accept/reject indexes are shifted down by 16
                                                                       ' and clamped at 0, so index 20 is written as 4 and
                                                                       ' any index below 17 as 0.
                                                                       If indexed.Type = InputFieldType.ToolAccept OrElse indexed.Type = InputFieldType.ToolReject Then
                                                                           'Tool numbers 17 - 24 are for acopmonitored tools 1 -  8
                                                                           w.Write(CType(Math.Max(indexed.Index - 16, 0), Byte))
                                                                       Else
                                                                           w.Write(CType(indexed.Index, Byte))
                                                                       End If
                                                                   Else
                                                                       Dim binary = TryCast(i, BinaryInputField)
                                                                       If binary IsNot Nothing Then
                                                                           If HasOffset(binary) Then
                                                                               'The lowest five offset bits are encoded together with the size (three bits), the remaining bits go into the flags
                                                                               options = CType((binary.Offset And &H60) >> 4, Byte)
                                                                               ' Example: NumberOfInputs 3 and Offset 37 (binary
                                                                               ' 0100101). The low five bits give 5 << 3 = 40, so
                                                                               ' the data byte is 3 Or 40 = 43. Offset bits 5-6
                                                                               ' give 32 >> 4 = 2, which sets options bit 1. Only
                                                                               ' three size bits and seven offset bits survive.
                                                                               w.Write(CType((binary.NumberOfInputs And &H7) Or ((binary.Offset And &H1F) << 3), Byte))
                                                                           Else
                                                                               ' Without an offset the whole width goes into the
                                                                               ' byte, so it has to fit in 0-255.
                                                                               w.Write(CType(binary.NumberOfInputs, Byte))
                                                                           End If
                                                                       Else
                                                                           w.Write(CType(0, Byte))
                                                                       End If
                                                                   End If

                                                                   ' ActiveLow is bit 0 of options, and the shifted
                                                                   ' offset bits sit in bits 1-2, so the two do not
                                                                   ' collide.
                                                                   If i.ActiveLow Then options = options Or CType(1, Byte)
                                                                   w.Write(options)
                                                                   ' Times are stored in 10 ms units. The division
                                                                   ' gives a Double that VB rounds to the nearest even
                                                                   ' integer, so 250 ms becomes 25 and 125 ms becomes
                                                                   ' 12. Anything above about 655 s does not fit the
                                                                   ' UInt16.
                                                                   w.Write(CType(i.MinActiveTime.TotalMilliseconds / 10, UInt16))
                                                                   w.Write(CType(i.MinInactiveTime.TotalMilliseconds / 10, UInt16))
                                                                   w.Write(CType(0, UInt16)) 'reserved
                                                               End Sub)
        End Sub

        ''' <summary>
        ''' Only VerifySocketBinary and VerifyToolBinary carry an offset. Other binary inputs write their full width in
        ''' the size byte.
        ''' </summary>
        Private Function HasOffset(field As BinaryInputField) As Boolean
            Return field.Type = InputFieldType.VerifySocketBinary OrElse field.Type = InputFieldType.VerifyToolBinary
        End Function

        Private Sub WriteOutputSection([file] As IoFile, writer As BinaryWriter)
            ' Same filtering as for inputs: outputs with Position 0 are neither counted nor
            ' written.
            Dim connectedOutputs = [file].Outputs.Where(Function(o) o.Position <> 0).ToList()

            ' Each output record is 8 bytes: board, zero-based pin, type, operator, data byte,
            ' options and a duration in 10 ms units.
            WriteArray(Of OutputField)(writer, connectedOutputs, Sub(w, o)
                                                                     w.Write(CType(o.Board, Byte))
                                                                     w.Write(CType(o.Position - 1, Byte))
                                                                     w.Write(CType(o.Type, Byte))
                                                                     w.Write(CType(o.Operator, Byte))

                                                                     Dim indexed = TryCast(o, IndexedOutputField)
                                                                     Dim options As Byte = 0
                                                                     If indexed IsNot Nothing Then
                                                                         ' Indexed outputs write their index unchanged, with
                                                                         ' no tool shift as on the input side.
                                                                         w.Write(CType(indexed.Index, Byte))
                                                                     Else
                                                                         Dim binary = TryCast(o, BinaryOutputField)
                                                                         If binary IsNot Nothing Then
                                                                             If HasOffset(binary) Then
                                                                                 'The lowest five offset bits are encoded together with the size (three bits), the remaining bits go into the flags
                                                                                 options = CType((binary.Offset And &H60) >> 3, Byte)
                                                                                 ' Packed the same way as inputs, but the high offset
                                                                                 ' bits shift right by 3 into options bits 2-3,
                                                                                 ' because bits 0 and 1 hold NormallyClosed and
                                                                                 ' Latched. Example: Offset 64 gives 64 >> 3 = 8 in
                                                                                 ' options and 0 in the offset part of the data byte.
                                                                                 w.Write(CType((binary.NumberOfOutputs And &H7) Or ((binary.Offset And &H1F) << 3), Byte))
                                                                             Else
                                                                                 w.Write(CType(binary.NumberOfOutputs, Byte))
                                                                             End If
                                                                         Else
                                                                             w.Write(CType(0, Byte))
                                                                         End If
                                                                     End If

                                                                     If o.NormallyClosed Then options = options Or CType(1, Byte)
                                                                     ' Options layout: bit 0 is normally closed, bit 1 is
                                                                     ' latched, and bits 2-3 are the offset's high bits.
                                                                     If o.Latched Then options = options Or CType(2, Byte)

                                                                     w.Write(options)
                                                                     ' Duration uses the same 10 ms unit and rounding as
                                                                     ' the input times.
                                                                     w.Write(CType(o.Duration.TotalMilliseconds / 10, UInt16))
                                                                 End Sub)
        End Sub

        ''' <summary>
        ''' Only SocketActiveBinary and ToolActiveBinary carry an offset.
        ''' </summary>
        Private Function HasOffset(field As BinaryOutputField) As Boolean
            Return field.Type = OutputFieldType.SocketActiveBinary OrElse field.Type = OutputFieldType.ToolActiveBinary
        End Function

        ''' <summary>
        ''' Writes a UInt32 item count followed by each item through itemWriter, so an empty list
        ''' yields only a 4-byte zero count.
        ''' </summary>
        Private Sub WriteArray(Of T)(writer As BinaryWriter, items As IList(Of T), itemWriter As Action(Of BinaryWriter, T))
            writer.Write(CType(items.Count, UInt32))

            For Each item In items
                itemWriter(writer, item)
            Next
        End Sub

    End Module

End Namespace
