Imports System.Globalization
Imports System.Text

Namespace RCP
    ''' <summary>
    ''' Provides convenient methods for reading field values int the ACOP Program Data Information (PDI).
    ''' </summary>
    Public NotInheritable Class AcopFieldReader
#Region "Public Constructors"

        ''' <summary>
        ''' Initializes a new instance of the <see cref="AcopFieldReader"/> class.
        ''' </summary>
        ''' <param name="data">The data to parse.</param>
        ''' <exception cref="ArgumentNullException">data</exception>
        Public Sub New(data As Byte())
            ' The array is kept by reference and not copied, so changes the caller makes
            ' afterwards are seen by later reads.
            If data Is Nothing Then
                Throw New ArgumentNullException(NameOf(data))
            End If

            _data = data
        End Sub

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' Gets the current read index within the data.
        ''' </summary>
        ''' <value>
        ''' The value will be an exact index within the <see cref="Byte"/> array passed to the
        ''' <see cref="AcopFieldReader(Byte[])">constructor</see>, so care should be taken to ensure that
        ''' it is in-bounds.
        ''' </value>
        Public ReadOnly Property Index As Integer
            Get
                ' Reading starts at offset 20, not 0, and this stays an absolute offset into the
                ' constructor's array.
                Return _index
            End Get
        End Property

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Reads a date value formatted in ACOP format (<c>yyyy-MM-dd:HH:mm:ss</c>).
        ''' </summary>
        ''' <returns>A <see cref="DateTime"/> value.</returns>
        ''' <exception cref="FormatException">Data is not formatted correctly</exception>
        ''' <exception cref="IndexOutOfRangeException"><see cref="Index"/> is out of bounds</exception>
        Public Function ReadDate() As DateTime
            ' The pattern is exactly 19 characters: 10 for the date, a colon, then 8 for the time.
            ' The invariant culture keeps the separators fixed.
            Return DateTime.ParseExact(ReadString(19), "yyyy-MM-dd:HH:mm:ss", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Reads a standard ACOP index field, beginning at <see cref="Index"/>.
        ''' </summary>
        ''' <returns>An <see cref="Int32"/> index.</returns>
        ''' <exception cref="FormatException">Data is not formatted correctly</exception>
        ''' <exception cref="IndexOutOfRangeException"><see cref="Index"/> is out of bounds</exception>
        ''' <seealso cref="AcopField.Index"/>
        Public Function ReadIndex() As Integer
            ' Index fields are two digits wide, so values run 0 to 99.
            Return ReadInt32(2)
        End Function

        ''' <summary>
        ''' Reads a decimal integer, beginning at <see cref="Index"/>.
        ''' </summary>
        ''' <param name="length">Read length.</param>
        ''' <returns>An <see cref="Int32"/> value.</returns>
        ''' <exception cref="ArgumentOutOfRangeException">length</exception>
        ''' <exception cref="DecoderFallbackException">Invalid character(s) detected.</exception>
        ''' <exception cref="FormatException">Data is not formatted correctly</exception>
        ''' <exception cref="IndexOutOfRangeException"><see cref="Index"/> is out of bounds</exception>
        Public Function ReadInt32(length As Integer) As Integer
            ' Int32.Parse with its default style accepts a leading sign and surrounding spaces, so
            ' a space-padded field such as " 42" parses. A value outside the Int32 range throws
            ' OverflowException.
            Return Int32.Parse(ReadString(length), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Reads an ASCII string of known length from the device data, beginning at <see cref="Index"/>.
        ''' </summary>
        ''' <param name="length">Read length.</param>
        ''' <returns>A <see cref="String"/>.</returns>
        ''' <exception cref="DecoderFallbackException">Invalid character(s) detected.</exception>
        ''' <exception cref="IndexOutOfRangeException"><see cref="Index"/> is out of bounds</exception>
        Public Function ReadString(length As Integer) As String
            ' If decoding throws, Index is not advanced. A parse failure in a caller happens after
            ' this point, by which time Index has already moved past the field.
            Dim value = Encoding.ASCII.GetString(_data, _index, length)
            _index += length

            Return value
        End Function

        ''' <summary>
        ''' Reads a decimal unsigned integer, beginning at <see cref="Index"/>.
        ''' </summary>
        ''' <param name="length">Read length.</param>
        ''' <returns>A <see cref="UInt32"/> value.</returns>
        ''' <exception cref="ArgumentOutOfRangeException">length</exception>
        ''' <exception cref="DecoderFallbackException">Invalid character(s) detected.</exception>
        ''' <exception cref="FormatException">Data is not formatted correctly</exception>
        ''' <exception cref="IndexOutOfRangeException"><see cref="Index"/> is out of bounds</exception>
        Public Function ReadUInt32(length As Integer) As UInt32
            ' A value above 4294967295 throws OverflowException.
            Return UInt32.Parse(ReadString(length), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Reads an abstract field value, beginning at <see cref="Index"/>.
        ''' </summary>
        ''' <param name="field">The field <see cref="AcopField.Type">type</see>.</param>
        ''' <returns>An object of the appropriate CLR type corresponding to the field type, and containing memory fully
        ''' independent from the original <see cref="Byte"/> array.</returns>
        ''' <remarks>
        ''' Values returned for each concrete <see cref="AcopField"/> type by this method are explicitly documented on
        ''' that type.
        ''' In-place reads are limited to value types, since PDI strings may not contain binary data, and it is assumed
        ''' that bytes <c>255</c> and above are <em>always</em> invalid characters.
        ''' </remarks>
        ''' <exception cref="ArgumentException">field</exception>
        ''' <exception cref="ArgumentNullException">field</exception>
        ''' <exception cref="DecoderFallbackException">Invalid character(s) detected.</exception>
        ''' <exception cref="FormatException">Data is not formatted correctly</exception>
        ''' <exception cref="IndexOutOfRangeException"><see cref="Index"/> is out of bounds</exception>
        Public Function Read(field As AcopField) As Object
            If field Is Nothing Then
                Throw New ArgumentNullException(NameOf(field))
            End If

            ' Cases are tested in order and the first match wins. Boolean and DateTime match only
            ' their shared Instance objects by reference, so any other instance of those types
            ' reaches Case Else.
            Select Case True
                Case field Is AcopField.Boolean.Instance
                    ' One digit: only "1" gives True. Every other digit, including 2 to 9, gives
                    ' False.
                    Return ReadInt32(1) = 1

                Case TypeOf field Is AcopField.Boolean3State
                    Dim bool3State = DirectCast(field, AcopField.Boolean3State),
                        value = ReadInt32(1)

                    ' True is checked first, then False, then Null. If two of these configured
                    ' values are equal, the earlier check wins.
                    If value = bool3State.True Then
                        Return True
                    End If
                    If value = bool3State.False Then
                        Return False
                    End If
                    If value = bool3State.Null Then
                        Return Nothing
                    End If

                    ' The digit has already been consumed when this throws.
                    Throw New ArgumentException("Field value at this location did not match any of the provided values.")

                Case field Is AcopField.DateTime.Instance
                    Return ReadDate()

                Case TypeOf field Is AcopField.Decimal
                    Dim dec = DirectCast(field, AcopField.Decimal)
                    ' The raw integer is multiplied by Scale. Example: Length 4 reading "0125"
                    ' with Scale 0.01 gives 1.25.
                    Return CDec(ReadInt32(dec.Length)) * dec.Scale

                Case TypeOf field Is AcopField.Enum
                    Dim enu = DirectCast(field, AcopField.Enum)
                    ' Enum.ToObject does not check that the number is a defined member, so an
                    ' unlisted value still comes back as that enum type.
                    Return [Enum].ToObject(enu.Type, ReadInt32(enu.Length))

                Case TypeOf field Is AcopField.Int32
                    Return ReadInt32(DirectCast(field, AcopField.Int32).Length)

                Case TypeOf field Is AcopField.String
                    Return ReadString(DirectCast(field, AcopField.String).Length)

                Case TypeOf field Is AcopField.UInt32
                    Return ReadUInt32(DirectCast(field, AcopField.UInt32).Length)

                Case Else
                    Throw New ArgumentException("Invalid field type.", NameOf(field))
            End Select
        End Function

#End Region

#Region "Private Fields"

        Private ReadOnly _data As Byte()
        ''' <summary>
        ''' This is the offset where reading begins.
        ''' </summary>
        Private _index As Integer = 20

#End Region
    End Class
End Namespace
