' Builds the buffer that VinReader parses. An empty collection becomes four zero bytes. Otherwise
' it writes a size placeholder, the record count, one record per VIN and zero padding to a 4-byte
' boundary, then fills in the size and passes the stream to the checksum helper.
Imports WELVANEX.Configurator.Model.IO
Imports System.IO
Imports ZenroRo

Namespace Model.Flash

Friend Module VinWriter

    Public Function Write(vins As ICollection(Of VinSelection)) As Byte()
        If vins Is Nothing Then
            Throw New ArgumentNullException("vins")
        End If

        If vins.Count = 0 Then
            Return BitConverter.GetBytes(0)
        End If

        Using stream = New MemoryStream()
            Using writer = New BinaryWriter(stream)
                writer.Write(0UI)
                writer.Write(CUInt(vins.Count))

                For Each vin In vins
                    writer.Write(CType(vin.ItemType, Byte))
                    writer.Write(vin.ItemNumber)
                    writer.Write(vin.Batch)
                    writer.Write(vin.MatchIndex)

                    ' ASCII encoding turns characters outside ASCII into '?', and the single
                    ' length byte limits a value to 255 bytes.
                    Dim data = Text.Encoding.ASCII.GetBytes(vin.MatchValue)
                    writer.Write(CType(data.Length, Byte))
                    writer.Write(data)
                Next

                'Make sure the stream is a multiple of 4 bytes
                Do Until stream.Length Mod 4 = 0
                    ' Example: 8 header bytes plus one record with a 4-character value make 17
                    ' bytes, so 3 zero bytes bring the total to 20.
                    writer.Write(CType(0, Byte))
                Loop

                writer.Seek(0, SeekOrigin.Begin)
                writer.Write(CUInt(stream.Length))
                writer.Seek(0, SeekOrigin.Begin)
                ChecksumHelper.WriteCrc(stream)
                writer.Flush()

                Return stream.ToArray()
            End Using
        End Using
    End Function

End Module

End Namespace
