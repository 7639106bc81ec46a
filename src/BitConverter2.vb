' Reads and writes fixed-layout fields in byte buffers: integers in the machine's byte order
' through BitConverter, seven-byte dates, four-byte IPv4 addresses, zero-terminated UTF-8 strings
' and single-byte bit flags. Each reader has a writer using the same layout, so a buffer written
' by one side decodes with the other. Only ReadString, ReadInterfaceFlags and WriteInterfaceFlags
' check their buffer and index first; the other methods let a bad index throw from the array or
' BitConverter.
Imports System.Net
Imports System.Text

Friend Module BitConverter2
    Public Function ReadDate(buffer() As Byte, startIndex As Integer) As DateTime
        Dim y = BitConverter.ToUInt16(buffer, startIndex)
        Dim m = buffer(startIndex + 2)
        Dim d = buffer(startIndex + 3)
        ' The layout is a two-byte year followed by month, day, hour, minute and second in one
        ' byte each. An all-zero date returns Nothing, which for DateTime is DateTime.MinValue.
        If y = 0 AndAlso m = 0 AndAlso d = 0 Then Return Nothing

        ' Only partly zero dates are patched, so year 0, month 3, day 0 reads as 1 March 2000.
        If y = 0 Then y = 2000
        If m = 0 Then m = 1
        If d = 0 Then d = 1

        Return New Date(y, m, d, buffer(startIndex + 4), buffer(startIndex + 5), buffer(startIndex + 6))
    End Function

    Public Function ReadIp(buffer() As Byte, startIndex As Integer) As IPAddress
        Return New IPAddress(New Byte() {buffer(startIndex), buffer(startIndex + 1), buffer(startIndex + 2), buffer(startIndex + 3)})
    End Function

    Public Function ReadUInt16(buffer() As Byte, index As Integer) As UInt16
        Return BitConverter.ToUInt16(buffer, index)
    End Function

    Public Function ReadUInt32(buffer() As Byte, index As Integer) As UInt32
        Return BitConverter.ToUInt32(buffer, index)
    End Function

    Public Function ReadString(buffer() As Byte, index As Integer, count As Integer) As String
        If buffer Is Nothing Then Throw New ArgumentNullException(NameOf(buffer))
        If index < 0 Then Throw New ArgumentException("Index cannot be negative.", NameOf(index))
        If index > buffer.Length Then Throw New ArgumentException("Index must be less than the length of the array.", NameOf(index))
        If count > buffer.Length Then Throw New ArgumentException("Count must be less than the length of the array.", NameOf(count))
        If index + count > buffer.Length Then Throw New ArgumentException("Index and Count refer do not refer to a valid range in the array.")

        ' The text ends at the first zero byte within count. For example, bytes 'A', 'B', 0, 'C'
        ' with count 4 yield "AB".
        For i = 0 To count - 1
            If buffer(index + i) = 0 Then
                count = i
                Exit For
            End If
        Next

        Return Encoding.UTF8.GetString(buffer, index, count).Trim()
    End Function

    Sub ReadInterfaceFlags(buffer() As Byte, index As Integer, flags As IList(Of Boolean))
        If buffer Is Nothing Then Throw New ArgumentNullException(NameOf(buffer))
        If index < 0 Then Throw New ArgumentException("Index cannot be negative.", NameOf(index))
        If index > buffer.Length Then Throw New ArgumentException("Index must be less than the length of the array.", NameOf(index))
        If flags Is Nothing Then Throw New ArgumentNullException(NameOf(flags))

        Dim b = buffer(index)
        ' Only the low four bits are used, bit 0 going to flags(0) through bit 3 to flags(3).
        ' Flags must already hold at least four elements, because items are assigned rather than
        ' added.
        flags(0) = (b And &H1) <> 0
        flags(1) = (b And &H2) <> 0
        flags(2) = (b And &H4) <> 0
        flags(3) = (b And &H8) <> 0
    End Sub

    Sub WriteBool(buffer() As Byte, offset As Integer, value As Boolean)
        buffer(offset) = If(value, CByte(1), CByte(0))
    End Sub

    Sub WriteBools(buffer() As Byte, offset As Integer, ParamArray values() As Boolean)
        If values.Length > 8 Then Throw New ArgumentException("Too many flags for a single byte.", NameOf(values))

        Dim b As Byte = 0, mask As Byte = 1
        ' The first value lands in bit 0, so (True, False, True) gives binary 101, the byte value
        ' 5.
        For i = 0 To values.Length - 1
            If values(i) Then b = b Or mask
            mask <<= 1
        Next

        buffer(offset) = b
    End Sub

    Sub WriteDate(buffer() As Byte, startIndex As Integer, value As DateTime)
        ' Writes the seven-byte layout that ReadDate reads. DateTime.MinValue is stored as year 1,
        ' month 1, day 1, not as the all-zero empty date.
        WriteUInt16(buffer, startIndex, CUShort(value.Year))
        buffer(startIndex + 2) = CByte(value.Month)
        buffer(startIndex + 3) = CByte(value.Day)
        buffer(startIndex + 4) = CByte(value.Hour)
        buffer(startIndex + 5) = CByte(value.Minute)
        buffer(startIndex + 6) = CByte(value.Second)
    End Sub

    Sub WriteIp(buffer() As Byte, startIndex As Integer, value As IPAddress)
        ' Copies only the first four address bytes, matching the four bytes ReadIp reads.
        Array.Copy(value.GetAddressBytes(), 0, buffer, startIndex, 4)
    End Sub

    Sub WriteString(buffer() As Byte, startIndex As Integer, value As String, maxLength As Integer)
        Dim sourceBuffer = Encoding.UTF8.GetBytes(value)

        ' A value that reaches maxLength bytes is cut to exactly maxLength with no terminator,
        ' leaving the reader's count to end it. Shorter values get a single zero byte after them.
        ' With maxLength 8, "abc" writes 61 62 63 00 and leaves the remaining four bytes of the
        ' field as they were.
        If sourceBuffer.Length >= maxLength Then
            Array.Copy(sourceBuffer, 0, buffer, startIndex, maxLength)
            Return
        End If

        Array.Copy(sourceBuffer, 0, buffer, startIndex, sourceBuffer.Length)
        buffer(startIndex + sourceBuffer.Length) = 0
    End Sub

    Sub WriteUInt16(buffer() As Byte, startIndex As Integer, value As UInt16)
        ' The byte order follows the machine's endianness as BitConverter reports it, matching
        ' ReadUInt16 and ReadUInt32.
        Dim bytes = BitConverter.GetBytes(value)
        buffer(startIndex) = bytes(0)
        buffer(startIndex + 1) = bytes(1)
    End Sub

    Sub WriteUInt32(buffer() As Byte, startIndex As Integer, value As UInt32)
        Dim bytes = BitConverter.GetBytes(value)
        buffer(startIndex) = bytes(0)
        buffer(startIndex + 1) = bytes(1)
        buffer(startIndex + 2) = bytes(2)
        buffer(startIndex + 3) = bytes(3)
    End Sub

    Sub WriteInt32(buffer() As Byte, startIndex As Integer, value As Int32)
        Dim bytes = BitConverter.GetBytes(value)
        buffer(startIndex) = bytes(0)
        buffer(startIndex + 1) = bytes(1)
        buffer(startIndex + 2) = bytes(2)
        buffer(startIndex + 3) = bytes(3)
    End Sub

    Sub WriteUInt64(buffer() As Byte, startIndex As Integer, value As UInt64)
        Dim bytes = BitConverter.GetBytes(value)
        buffer(startIndex) = bytes(0)
        buffer(startIndex + 1) = bytes(1)
        buffer(startIndex + 2) = bytes(2)
        buffer(startIndex + 3) = bytes(3)
        buffer(startIndex + 4) = bytes(4)
        buffer(startIndex + 5) = bytes(5)
        buffer(startIndex + 6) = bytes(6)
        buffer(startIndex + 7) = bytes(7)
    End Sub

    Sub WriteInterfaceFlags(buffer() As Byte, index As Integer, flags As IList(Of Boolean))
        If buffer Is Nothing Then Throw New ArgumentNullException(NameOf(buffer))
        If index < 0 Then Throw New ArgumentException("Index cannot be negative.", NameOf(index))
        If index > buffer.Length Then Throw New ArgumentException("Index must be less than the length of the array.", NameOf(index))
        If flags Is Nothing Then Throw New ArgumentNullException(NameOf(flags))

        Dim b As Byte = 0
        If flags(0) Then b = b Or &H1
        If flags(1) Then b = b Or &H2
        If flags(2) Then b = b Or &H4
        If flags(3) Then b = b Or &H8

        buffer(index) = b
    End Sub
End Module
