' Parses the VIN selection buffer: a UInt32 length, a checksum check through ChecksumHelper, a
' UInt32 record count, then records of four bytes, a length byte and that many ASCII bytes, in the
' same order VinWriter uses.
Imports WELVANEX.Configurator.Model.IO
Imports System.IO
Imports ZenroRo

Namespace Model.Flash

Friend Module VinReader

    Public Function Read(buffer As Byte()) As ICollection(Of VinSelection)
        If buffer Is Nothing Then
            Throw New ArgumentNullException("buffer")
        End If

        Using stream = New MemoryStream(buffer, writable:=False)
            Using reader = New BinaryReader(stream)
                Dim length = reader.ReadUInt32()
                ' A lone 4-byte zero buffer is how VinWriter encodes an empty list, and it is
                ' accepted before the size and checksum checks.
                If length = 0UI AndAlso buffer.Length = 4 Then
                    Return New VinSelection() {}
                End If

                ' Here the length field counts the bytes after itself, so a 20-byte buffer must
                ' carry 16.
                If length + 4 <> buffer.Length Then
                    Throw New ArgumentException("Incorrect buffer size.", "buffer")
                End If

                If Not ChecksumHelper.ValidateCrc(buffer) Then
                    Throw New ArgumentException("Incorrect checksum.", "buffer")
                End If

                Dim numVins = reader.ReadUInt32()
                Dim result = New List(Of VinSelection)(CInt(numVins))

                Do While numVins > 0
                    Dim vin = New VinSelection()
                    vin.ItemType = CType(reader.ReadByte(), ItemType)
                    vin.ItemNumber = reader.ReadByte()
                    vin.Batch = reader.ReadByte()
                    vin.MatchIndex = reader.ReadByte()
                    Dim dataLength = reader.ReadByte()
                    ' A length byte of 2 reads the next two bytes as ASCII text. Any padding after
                    ' the last record is never read.
                    vin.MatchValue = Text.Encoding.ASCII.GetString(reader.ReadBytes(dataLength))
                    result.Add(vin)
                    numVins -= 1UI
                Loop

                Return result
            End Using
        End Using
    End Function

End Module

End Namespace
