' Subscribes to graph MID 900 from a given start index and turns each reply into a ToolGraph.
' ParseCommand walks the fixed-width ASCII header with a StringReader to collect two scaling
' coefficients, the sample resolution and the sample count. It then computes where the binary
' sample block starts in the raw bytes and decodes that block as big-endian 16-bit values
' multiplied by the coefficient ratio.
Imports WELVANEX.Configurator.Model
Imports System.IO
Imports System.Text

Namespace RCP
    ''' <summary>
    ''' Reads data from graph MID 900.
    ''' </summary>
    Friend NotInheritable Class OldGraphOperation
        Inherits Acop2GenericSubscriptionOperation(Of ToolGraph)

#Region "Public Constructors"

        Public Sub New(startIndex As UInt32)
            _startIndex = startIndex
        End Sub

#End Region

#Region "Protected Properties"

        Protected Overrides ReadOnly Property ValueMid As Integer
            Get
                Return 900
            End Get
        End Property

        ''' <summary>
        ''' Builds a fixed-width request text of 38 characters. The start index is padded to 10
        ''' digits, so 42 becomes 0000000042, and no UInt32 value needs more than 10.
        ''' </summary>
        Protected Overrides ReadOnly Property AdditionalSubscribeData As String
            Get
                Dim builder As New StringBuilder()
                builder.Append("1")
                builder.Append(New String("0"c, 19))
                builder.Append(_startIndex.ToString().PadLeft(10, "0"c))
                builder.Append("02")
                builder.Append("001")
                builder.Append("002")
                Return builder.ToString()
            End Get
        End Property

#End Region

#Region "Protected Methods"

        Protected Overrides Function ParseCommand(command As AcopCommandOverlay) As ToolGraph
            Dim reader As New StringReader(command.GetData()),
                length As Integer = 0,
                index As UInteger = UInteger.Parse(ReadString(reader, 10)),
                source As String = ReadString(reader, 19),
                propCount = ReadInteger(reader, 3),
                probe1Index, probe2Index As Integer

            ' Any property entries are rejected, so propCount is always 0 when it enters the
            ' offset formula below.
            If propCount > 0 Then
                Throw New ArgumentException("Too many PIDs for graph.")
            End If

            ' Unknown?
            ReadInteger(reader, 2)      ' AppCode
            ReadInteger(reader, 2)      ' DrvTypCnt

            Dim unitType = CType(CType(ReadInteger(reader, 3), UShort), AcopUnit),
                coeffCount As Integer = ReadInteger(reader, 3)

            For _i = 1 To coeffCount
                Dim pid As Integer = ReadInteger(reader, 5),
                    dataLength As Integer = ReadInteger(reader, 3)

                length += dataLength

                ' Unknown?
                ReadInteger(reader, 2)      ' DataType
                ReadInteger(reader, 3)      ' XFactor
                ReadInteger(reader, 4)      ' PhysFactor

                Dim value As Integer = ReadInteger(reader, dataLength)
                ' Only PIDs 2214 and 2213 are accepted, and a repeated PID overwrites the earlier
                ' value.
                If pid = 2214 Then
                    probe1Index = value
                ElseIf pid = 2213 Then
                    probe2Index = value
                Else
                    Throw New ArgumentException("Unknown parameter field in graph.")
                End If
            Next

            If probe1Index = 0 OrElse probe2Index = 0 Then
                Throw New ArgumentException("Missing coefficient in graph.")
            End If

            ' Example: coefficients 1000 and 250 give a ratio of 4, turning a raw sample of 100
            ' into 400.
            Dim scaling = CDec(probe1Index) / CDec(probe2Index)

            Dim resCount As Integer = ReadInteger(reader, 3)
            If resCount > 2 Then
                Throw New ArgumentException("Too many resolution fields.")
            End If

            ' Assume resolution value is already converted to milliseconds prior  to being sent
            Dim res As TimeSpan

            ' With no resolution entries res stays TimeSpan.Zero; with two entries, the second
            ' overwrites the first.
            For _i = 1 To resCount
                Dim pid As Integer = ReadInteger(reader, 5),
                    unitIndex As Integer = ReadInteger(reader, 5),
                    dataLength As Integer = ReadInteger(reader, 3)

                length += dataLength

                ' Unknown?
                ReadInteger(reader, 2)      ' DataType

                If CType(ReadInteger(reader, 3), UInt16) <> 202 Then
                    Throw New ArgumentException("Unexpected resolution unit.")
                End If

                res = TimeSpan.FromMilliseconds(ReadInteger(reader, dataLength))
            Next

            Dim count As Integer = ReadInteger(reader, 5)
            ' Assume only \n  left to read at this point
            reader.Read()

            ' Header characters are 10+19+3+2+2+3+3 = 42, then 17 per coefficient entry, 3 for
            ' resCount, 18 per resolution entry, 5 for count and 1 for the newline, which gives
            ' the base of 51 plus each entry's data length. Example: two coefficients of length 5
            ' and one resolution of length 4 give 14 + 51 + 34 + 18 = 117.
            Dim data = command.GetDataBytes(),
                dataOffset As Integer = length + 51 + 17 * (propCount + coeffCount) + 18 * resCount,
                bufferLength As Integer = count * 2

            If dataOffset + bufferLength > data.Length Then
                Throw New ArgumentException("Not enough data for samples.")
            End If

            Dim buffer As New List(Of Decimal)()

            Using input As New MemoryStream(data, dataOffset, bufferLength),
                sampleReader As New BinaryReader(input)

                ' Stops once count samples have been read or fewer than two bytes remain.
                While buffer.Count < count AndAlso input.Position < input.Length - 1
                    Dim sample = New Byte(1) {}
                    ' The swap puts the low byte first for BitConverter.ToInt16 on a little-endian
                    ' host. Example: bytes 0x01 0x02 become 258, and 0xFF 0xFE become -2.
                    sample(1) = sampleReader.ReadByte() ' Big-endian
                    sample(0) = sampleReader.ReadByte()

                    buffer.Add(New Decimal(BitConverter.ToInt16(sample, 0)) * scaling)
                End While
            End Using

            Return New ToolGraph(index, unitType = AcopUnit.degrees, res, buffer.ToArray())
        End Function

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' Throws ArgumentException when fewer than length characters remain, so a truncated header
        ''' fails instead of yielding a partial field.
        ''' </summary>
        Private Function ReadString(reader As StringReader, length As Integer) As String
            Dim buffer = New [Char](length - 1) {}
            If reader.Read(buffer, 0, length) < length Then
                Throw New ArgumentException("Not enough data remaining in string", NameOf(length))
            End If

            Return New String(buffer)
        End Function

        Private Function ReadInteger(reader As StringReader, length As Integer) As Integer
            Return Int32.Parse(ReadString(reader, length))
        End Function

#End Region

#Region "Private Fields"

        Private ReadOnly _startIndex As UInt32

#End Region

    End Class
End Namespace
