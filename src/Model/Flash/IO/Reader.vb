' Parses a binary I/O configuration image into an IoFile. Read checks the checksum, total size and
' version from the header. It then reads three sections in a fixed order (devices, inputs,
' outputs), each through ReadArraySection with its own record parser. Each section starts with its
' byte size and record count. A section whose records don't consume exactly that size aborts the
' read.
Imports ZenroRo
Imports WELVANEX.Configurator.Model.IO
Imports System.IO

Namespace Model.Flash.IO
Friend Module Reader

    Public Function Read(buffer As Byte()) As IoFile
        If (buffer Is Nothing) Then Throw New ArgumentNullException("buffer")
        If Not ChecksumHelper.ValidateCrc(buffer) Then Throw New ArgumentException("Incorrect checksum.", "buffer")
        Using stream As New MemoryStream(buffer, False)
            Using binaryReader As New BinaryReader(stream)
                ' The leading UInt32 counts the bytes after itself, so a 200-byte buffer must
                ' start with 196. Adding 4L makes the sum a Long, so it cannot overflow.
                If ((binaryReader.ReadUInt32() + 4L) <> buffer.Length) Then Throw New ArgumentException("Incorrect buffer size.", "buffer")
                If (binaryReader.ReadUInt32() >= 2000) Then Throw New ArgumentException("Unsupported file version.", "buffer")
                Dim file As New IoFile()
                ' The order matters: each section starts where the previous one ended.
                ReadArraySection(file.Devices, binaryReader, AddressOf ReadDevice)
                ReadArraySection(file.Inputs, binaryReader, AddressOf ReadInput)
                ReadArraySection(file.Outputs, binaryReader, AddressOf ReadOutput)
                Return file
            End Using
        End Using
    End Function

    Private Sub ReadArraySection(Of T)(collection As ICollection(Of T), binaryReader As BinaryReader, parser As Func(Of BinaryReader, T))
        Dim sectionSize As UInt32 = binaryReader.ReadUInt32()
        ' The end position is taken before the count is read, so the section size includes the
        ' 4-byte count. For example, two 4-byte device records need a size of 12.
        Dim endPosition As Long = (binaryReader.BaseStream.Position + sectionSize)
        Dim count As UInt32 = binaryReader.ReadUInt32()
        For i As UInt32 = 1 To count
            collection.Add(parser.Invoke(binaryReader))
        Next i
        ' Catches any mismatch between the declared size and what the parser consumed, whether
        ' short or long.
        If (binaryReader.BaseStream.Position <> endPosition) Then Throw New InvalidOperationException("Section did not end at the expected position.")
    End Sub

    ''' <summary>
    ''' Each device record is 4 bytes: inputs, outputs, and 2 ignored bytes.
    ''' </summary>
    Private Function ReadDevice(binaryReader As BinaryReader) As IoDevice
        Dim inputs As Byte = binaryReader.ReadByte()
        Dim outputs As Byte = binaryReader.ReadByte()
        Call binaryReader.ReadInt16() ' unused
        Return New IoDevice(inputs, outputs)
    End Function

    ''' <summary>
    ''' Each input record is 12 bytes: six single bytes, two 16-bit times in 10 ms units and two
    ''' ignored bytes.
    ''' </summary>
    Private Function ReadInput(binaryReader As BinaryReader) As InputField
        Dim board As Byte = binaryReader.ReadByte()
        Dim position As Byte = binaryReader.ReadByte()
        Dim type As InputFieldType = CType(binaryReader.ReadByte(), InputFieldType)
        Dim operatr As Byte = binaryReader.ReadByte()
        Dim function_ As Byte = binaryReader.ReadByte()
        Dim options As Byte = binaryReader.ReadByte()
        Dim minActiveTime As UInt16 = binaryReader.ReadUInt16()
        Dim minInactiveTime As UInt16 = binaryReader.ReadUInt16()
        Call binaryReader.ReadInt16() ' unused
        ' Board 0 allows input positions up to 8 and any other board up to 16. Position 0 passes
        ' this check.
        Dim positionCount As Integer = If(board = 0, 8, 16)
        If (position > positionCount) Then Throw New ArgumentException(String.Format("Input number {0} is greater than the allowed maximum for board {1}.", position, board))
        Dim field As InputField
        Select Case type
            Case InputFieldType.ParameterSelectBinary, InputFieldType.GroupSelectBinary, InputFieldType.JobSelectBinary
                field = New BinaryInputField(type, function_)
            Case InputFieldType.VerifySocketBinary, InputFieldType.VerifyToolBinary
                ' The low 3 bits of the function byte go to the constructor. The offset takes the
                ' top 5 bits of the function byte plus options bits 1 and 2, moved to bits 5 and
                ' 6. For example, function 0x2B with options 0x04 gives 3 and an offset of 5 + 64
                ' = 69.
                field = New BinaryInputField(type, function_ And &H7) With {.Offset = (function_ And &HF8) >> 3 Or (options And &H6) << 4}
            Case InputFieldType.ParameterSelectSingle, InputFieldType.GroupSelectSingle, InputFieldType.JobSelectSingle, InputFieldType.VerifyTool, InputFieldType.VerifySocket, InputFieldType.SuspendTool
                field = New IndexedInputField(type, function_)
            Case InputFieldType.ToolAccept, InputFieldType.ToolReject
                ' Accept and reject inputs add 16 to the stored index, so function 3 becomes 19.
                field = New IndexedInputField(type, function_ + 16)
            Case Else
                field = New InputField(type)
        End Select
        field.Board = board
        field.Position = position
        field.Operator = operatr
        If ((options And &H1) <> 0) Then field.ActiveLow = True
        ' Times are stored in 10 ms units, so a raw 50 becomes 500 ms. The product is an Integer,
        ' so 65535 × 10 still fits.
        field.MinActiveTime = TimeSpan.FromMilliseconds(minActiveTime * 10)
        field.MinInactiveTime = TimeSpan.FromMilliseconds(minInactiveTime * 10)
        Return field
    End Function

    Private Function ReadOutput(binaryReader As BinaryReader) As OutputField
        Dim board As Byte = binaryReader.ReadByte()
        Dim position As Byte = binaryReader.ReadByte()
        Dim type As OutputFieldType = CType(binaryReader.ReadByte(), OutputFieldType)
        Dim operatr As Byte = binaryReader.ReadByte()
        Dim function_ As Byte = binaryReader.ReadByte()
        Dim options As Byte = binaryReader.ReadByte()
        Dim duration As UInt16 = binaryReader.ReadUInt16()
        ' Output records are 8 bytes with no padding. Board 0 allows positions up to 12 and other
        ' boards up to 16.
        Dim positionCount As Integer = If(board = 0, 12, 16)
        If (position > positionCount) Then Throw New ArgumentException(String.Format("Output number {0} is greater than the allowed maximum for board {1}.", position, board))
        Dim field As OutputField
        Select Case type
            Case OutputFieldType.ParameterActiveBinary, OutputFieldType.GroupActiveBinary, OutputFieldType.JobActiveBinary
                field = New BinaryOutputField(type, function_)
            Case OutputFieldType.ToolActiveBinary, OutputFieldType.SocketActiveBinary
                ' Packed like binary inputs, except the high offset bits come from options bits 2
                ' and 3 shifted by 3. For example, function 0x11 with options 0x08 gives 1 and an
                ' offset of 2 + 64 = 66.
                field = New BinaryOutputField(type, function_ And &H7) With {.Offset = (function_ And &HF8) >> 3 Or (options And &HC) << 3}
            Case OutputFieldType.ToolActive, OutputFieldType.SocketActive, OutputFieldType.ToolCycleAccept, OutputFieldType.ToolCycleReject, OutputFieldType.ToolBatch, OutputFieldType.ParameterActiveSingle, OutputFieldType.ParameterCycleAccept, OutputFieldType.ParameterCycleReject, OutputFieldType.ParameterBatch, OutputFieldType.GroupActiveSingle, OutputFieldType.JobActiveSingle
                field = New IndexedOutputField(type, function_)
            Case Else
                field = New OutputField(type)
        End Select
        field.Board = board
        field.Position = position
        field.Operator = operatr
        field.Duration = TimeSpan.FromMilliseconds(duration * 10)
        If ((options And &H1) <> 0) Then field.NormallyClosed = True
        If ((options And &H2) <> 0) Then field.Latched = True
        Return field
    End Function

End Module
End Namespace
