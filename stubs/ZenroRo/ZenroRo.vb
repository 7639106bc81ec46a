' Stands in for the vendor library ZenroRo (alias CeElectronics): namespace ZenroRo helpers.
Imports System.IO
Imports System.IO.Hashing
Imports System.Reactive.Linq

Namespace ZenroRo

    Public NotInheritable Class ChecksumHelper
        ''' <summary>Sets the last byte so that the byte sum of the whole buffer is 0 modulo 256.</summary>
        Public Shared Sub FillChecksum(buffer As Byte())
            Dim sum = 0
            For i = 0 To buffer.Length - 2
                sum += buffer(i)
            Next
            buffer(buffer.Length - 1) = CByte((256 - (sum And &HFF)) And &HFF)
        End Sub

        ''' <summary>True when the byte sum is 0 modulo 256 (so an all-zero block is valid).</summary>
        Public Shared Function ValidateChecksum(buffer As IList(Of Byte)) As Boolean
            Dim sum = 0
            For Each b In buffer
                sum += b
            Next
            Return (sum And &HFF) = 0
        End Function

        ''' <summary>The last 4 bytes are the little-endian CRC-32 of all bytes before them.</summary>
        Public Shared Function ValidateCrc(chunk As Byte()) As Boolean
            If chunk Is Nothing OrElse chunk.Length < 4 Then Return False
            Dim crc = Crc32.Hash(chunk.Take(chunk.Length - 4).ToArray())
            Return crc.SequenceEqual(chunk.Skip(chunk.Length - 4))
        End Function

        ''' <summary>Hashes the stream from its position to the end and appends the 4 CRC bytes.</summary>
        Public Shared Sub WriteCrc(stream As Stream)
            Dim crc As New Crc32()
            crc.Append(stream)
            Dim hash = crc.GetCurrentHash()
            stream.Seek(0, SeekOrigin.End)
            stream.Write(hash, 0, hash.Length)
        End Sub
    End Class

    Public NotInheritable Class PathHelper
        Public Shared ReadOnly Property MessageBoxTitle As String = "WELVANEX Configurator"

        ''' <summary>Per-user application data folder of the program, created when missing.</summary>
        Public Shared ReadOnly Property UserDirectory As String
            Get
                Dim dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData, Environment.SpecialFolderOption.Create), MessageBoxTitle)
                Directory.CreateDirectory(dir)
                Return dir
            End Get
        End Property
    End Class

    Public NotInheritable Class Either(Of L, R)
        Friend ReadOnly IsLeft As Boolean
        Friend ReadOnly LeftValue As L
        Friend ReadOnly RightValue As R

        Private Sub New(isLeft As Boolean, leftValue As L, rightValue As R)
            Me.IsLeft = isLeft
            Me.LeftValue = leftValue
            Me.RightValue = rightValue
        End Sub

        Public Shared Function Left(value As L) As Either(Of L, R)
            Return New Either(Of L, R)(True, value, Nothing)
        End Function

        Public Shared Function Right(value As R) As Either(Of L, R)
            Return New Either(Of L, R)(False, Nothing, value)
        End Function

        Public Sub Switch(l As Action(Of L), r As Action(Of R))
            If IsLeft Then l(LeftValue) Else r(RightValue)
        End Sub

        Public Function Switch(Of TR)(l As Func(Of L, TR), r As Func(Of R, TR)) As TR
            Return If(IsLeft, l(LeftValue), r(RightValue))
        End Function
    End Class

    Public NotInheritable Class Observable2
        ''' <summary>
        ''' Runs the sources one after another. Values become Left; a TException error becomes one
        ''' Right value and the next source follows; any other error ends the sequence.
        ''' </summary>
        Public Shared Function OnErrorResumeNext(Of T, TException As Exception)(sources As IEnumerable(Of IObservable(Of T))) As IObservable(Of Either(Of T, TException))
            Return sources.Select(Function(s) s.Select(Function(v) Either(Of T, TException).Left(v)) _
                .Catch(Function(ex As TException) Observable.Return(Either(Of T, TException).Right(ex)))).Concat()
        End Function
    End Class

    Public Enum FloorRangeOptions
        None = 0
    End Enum

    Public NotInheritable Class FloorRangeParser
        ''' <summary>"1-3,7" gives "1", "2", "3", "7". Malformed text throws FormatException.</summary>
        Public Shared Function Parse(text As String, options As FloorRangeOptions) As IEnumerable(Of String)
            Dim result As New List(Of String)
            For Each part In If(text, "").Split(","c).Select(Function(p) p.Trim()).Where(Function(p) p.Length > 0)
                Dim bounds = part.Split("-"c)
                If bounds.Length > 2 Then Throw New FormatException($"Invalid range ""{part}"".")
                Dim first = Integer.Parse(bounds(0).Trim(), Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture)
                Dim last = Integer.Parse(bounds(bounds.Length - 1).Trim(), Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture)
                If last < first Then Throw New FormatException($"Invalid range ""{part}"".")
                For n = first To last
                    result.Add(n.ToString(Globalization.CultureInfo.InvariantCulture))
                Next
            Next
            Return result
        End Function
    End Class

End Namespace
