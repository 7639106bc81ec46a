Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Reflection
Imports System.Text

Namespace RCP
    ''' <summary>
    ''' Provides access to various portions of an Open Protocol command.
    ''' </summary>
    Public Structure AcopCommandOverlay

        ''' <summary>
        ''' The underlying data for this structure instance.
        ''' </summary>
        Private ReadOnly _data As Byte()

        ''' <summary>
        ''' Initializes a new instance of the <see cref="AcopCommandOverlay"/> structure.
        ''' </summary>
        ''' <param name="data">The command data to examine.</param>
        Public Sub New(data As Byte())
            ' The array is stored, not copied, and not validated. Header properties index into it
            ' directly, so data shorter than the header throws on access.
            _data = data
        End Sub

        ''' <summary>
        ''' Gets the length of the command (the number of bytes, including the first four).
        ''' </summary>
        Public ReadOnly Property Length As Integer
            Get
                ' Positions 0 to 3. FromData writes this value without counting the trailing NUL,
                ' so it is one less than the array length for such frames.
                Return GetNumber(0, 4, False)
            End Get
        End Property

        ''' <summary>
        ''' Gets the command MID.
        ''' </summary>
        Public ReadOnly Property Mid As Integer
            Get
                ' Positions 4 to 7; blanks are not accepted here.
                Return GetNumber(4, 4, False)
            End Get
        End Property

        ''' <summary>
        ''' Gets the command revision number.
        ''' </summary>
        Public ReadOnly Property Revision As Integer
            Get
                ' Positions 8 to 10; an all-blank revision reads as 1.
                Return GetNumber(8, 3, True)
            End Get
        End Property

        ''' <summary>
        ''' Does the command require acknowledgement?
        ''' </summary>
        Public ReadOnly Property AcknowledgeRequired As Boolean
            Get
                ' Only the character "1" at position 11 means no acknowledgement is needed. A
                ' blank, as FromData writes, means acknowledgement is required.
                Return _data(11) <> AscW("1"c)
            End Get
        End Property

        ''' <summary>
        ''' Gets the command's sequence number.
        ''' </summary>
        Public ReadOnly Property SequenceNumber As Integer
            Get
                ' Positions 16 and 17; a blank sequence reads as 0, matching how FromData encodes
                ' sequence 0.
                Return GetNumber(16, 2, True, 0)
            End Get
        End Property

        ''' <summary>
        ''' Reads a data value as a number.
        ''' </summary>
        ''' <param name="index">The zero-based index of the first data byte to read.</param>
        ''' <param name="count">The number of data bytes to read.</param>
        ''' <returns>The data value.</returns>
        Public Function GetDataNumber(index As Integer, count As Integer) As Integer
            ' Check parameters.
            If index < 0 OrElse index + 20 >= _data.Length _
                Then Throw New ArgumentException("Index must be non-negative and less than the number of data bytes.",
                                                 NameOf(index))
            ' Data begins at position 20, so the index is relative to the data. Example: a 30-byte
            ' frame accepts data indexes 0 to 9.
            If count < 1 Then Throw New ArgumentException("Count must be positive.", NameOf(count))
            ' The range must end within the array; the trailing NUL position counts as part of the
            ' array for this check.
            If index + count + 20 > _data.Length _
                Then Throw New ArgumentException("Specified data range is invalid.")

            ' Read the integer data.
            Return GetNumber(index + 20, count, False)
        End Function

        ''' <summary>
        ''' Gets the command data (the remainder of the command) for legacy purposes.
        ''' </summary>
        Public Function GetData() As String
            ' The returned text includes the trailing NUL character when the frame has one.
            Return Encoding.ASCII.GetString(_data, 20, _data.Length - 20)
        End Function

        ''' <summary>
        ''' Gets the command data portion of the command as bytes.
        ''' </summary>
        Public Function GetDataBytes() As Byte()
            ' The array holds length − 20 elements, so a frame with a header and no data gives an
            ' empty array.
            Dim res As Byte() = New Byte(_data.Length - 20 - 1) {}
            Array.Copy(_data, 20, res, 0, res.Length)
            Return res
        End Function

        ''' <summary>
        ''' Reads an ASCII integer.
        ''' </summary>
        ''' <param name="index">The zero-based index of the integer.</param>
        ''' <param name="count">The number of characters in the integer.</param>
        ''' <param name="allowSpaces">Are spaces to be accepted as a positive integer placeholder?</param>
        ''' <returns>The integer value.</returns>
        Private Function GetNumber(index As Integer, count As Integer, allowSpaces As Boolean) As Integer
            ' Blank fields read through this overload count as 1; this gives the revision its
            ' default of 1.
            Return GetNumber(index, count, allowSpaces, 1)
        End Function

        ''' <summary>
        ''' Reads an ASCII integer.
        ''' </summary>
        ''' <param name="index">The zero-based index of the integer.</param>
        ''' <param name="count">The number of characters in the integer.</param>
        ''' <param name="allowSpaces">Are spaces to be accepted as a placeholder?</param>
        ''' <param name="spaceValue">The value to consider spaces to represent, if <paramref name="allowSpaces"/> is
        ''' <c>True</c>.</param>
        ''' <returns>The integer value.</returns>
        Private Function GetNumber(index As Integer, count As Integer, allowSpaces As Boolean, spaceValue As Integer) _
            As Integer
            ' Extract the raw data.
            Dim str As String = Encoding.ASCII.GetString(_data, index, count)

            ' Is is optional white space?
            If allowSpaces AndAlso String.IsNullOrWhiteSpace(str) Then Return spaceValue

            ' It is not; convert the string.
            Return Integer.Parse(str, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Parses the command using the given field definitions.
        ''' </summary>
        ''' <typeparam name="T">The type to construct the command data into.</typeparam>
        ''' <param name="fields">A list of fields describing the command data, in order. These should represent field
        ''' 1 on the first list element, field 2 on the second, etc. Any fields missing (skipped) in the command must
        ''' be represented by <c>Nothing</c> elements in the list.</param>
        ''' <returns>An instance of the type <typeparamref name="T"/>, initialized using the command data.</returns>
        ''' <remarks>
        ''' <para>The command's sequence number and other header data are not read.</para>
        ''' <para>The type <typeparamref name="T"/> must have a constructor with parameters that match the sequence of
        ''' fields read by the method.</para>
        ''' </remarks>
        ''' <exception cref="ArgumentNullException"><paramref name="fields"/> is <c>Nothing</c>.</exception>
        ''' <exception cref="ArgumentException">An unknown field type is referred to.</exception>
        Public Function Parse(Of T)(fields As IList(Of AcopField)) As T
            ' Check the parameter.
            If fields Is Nothing Then Throw New ArgumentNullException(NameOf(fields))

            ' Find the constructor to be used.
            Dim ctor As ConstructorInfo = GetType(T).GetConstructor(GetFieldTypes(fields).ToArray())
            ' The constructor is chosen by the field types in list order, so the order of the list
            ' must match the constructor's parameter order.
            If ctor Is Nothing _
                Then Throw New ArgumentException("No constructor with the specified field types was found.",
                                                 NameOf(fields))

            ' Parse the command into a parameter array.
            Dim cons As Object() = New Object(0 To fields.Count - 1) {}
            ' Tracks which fields were seen, so a missing field can be reported by its 1-based
            ' number.
            Dim init As Boolean() = New Boolean(0 To fields.Count - 1) {}
            Dim reader As New AcopFieldReader(_data)
            ' The loop stops before the last byte, so a trailing NUL is never read as a field.
            While reader.Index < _data.Length - 1
                ' Read the index of the next field and validate it.
                Dim fieldIndex As Integer = reader.ReadIndex()
                ' Field indexes in the command are 1-based; field n fills list entry n and
                ' constructor parameter n.
                If fieldIndex > fields.Count _
                    Then Throw New Exception(String.Format(CultureInfo.InvariantCulture, _
                                                           "No parser specified for field {0}.", fieldIndex))

                ' Parse the field data accordingly.
                cons(fieldIndex - 1) = reader.Read(fields(fieldIndex - 1))
                ' If an index appears twice, the later value overwrites the earlier one without
                ' error.
                init(fieldIndex - 1) = True
            End While

            ' Check that all fields were present and invoke the constructor.
            For i As Integer = 0 To init.Length - 1
                ' Every field in the list must appear in the command at least once. Example: a
                ' missing field 2 reports "Field 2 not found in command."
                If Not init(i) _
                    Then Throw New Exception(String.Format(CultureInfo.InvariantCulture, "Field {0} not found in command.", _
                                                           i + 1))
            Next
            ' Arguments are passed in list order no matter what order the fields arrived in.
            Return CType(ctor.Invoke(cons), T)
        End Function

        ''' <summary>
        ''' Parses the command using the given field definitions.
        ''' </summary>
        ''' <typeparam name="T">The type to construct the command data into.</typeparam>
        ''' <param name="fields">A sequence describing the fields to read.</param>
        ''' <returns>An instance of the type <typeparamref name="T"/>, initialized using the command data.</returns>
        ''' <remarks>
        ''' The type <typeparamref name="T"/> must have a constructor with parameters that match the sequence of fields
        ''' read by the method.
        ''' </remarks>
        ''' <exception cref="ArgumentNullException"><paramref name="fields"/> is <c>Nothing</c>.</exception>
        ''' <exception cref="ArgumentException">An unknown field type is referred to.</exception>
        Public Function ParseWithoutIndex(Of T)(fields As IEnumerable(Of AcopField)) As T
            ' Check parameters.
            If fields Is Nothing Then Throw New ArgumentNullException(NameOf(fields))

            ' Find the constructor to be used.
            Dim ctor As ConstructorInfo = GetType(T).GetConstructor(GetFieldTypes(fields).ToArray())
            ' Uses the same type mapping as Parse, so the constructor parameter order must follow
            ' the sequence order.
            If ctor Is Nothing _
                Then Throw New ArgumentException("No constructor with the specified field types was found.",
                                                 NameOf(fields))

            ' Parse the command into a parameter array.
            Dim cons As New List(Of Object)
            ' Fields are read back-to-back with no index prefix, in sequence order.
            Dim reader As New AcopFieldReader(_data)
            For Each field In fields
                ' The check runs before each field, so running out of data fails at the first
                ' field that cannot be read. Data left over after the last field is ignored.
                If reader.Index >= _data.Length - 1 _
                    Then Throw New Exception("Not enough data for all fields.")
                cons.Add(reader.Read(field))
            Next

            ' Invoke the constructor.
            Return CType(ctor.Invoke(cons.ToArray()), T)
        End Function

        ''' <summary>
        ''' Gets a sequence containing the CLR types corresponding to a collection of fields.
        ''' </summary>
        ''' <param name="fields">The fields to return the types of.</param>
        ''' <returns>A <see cref="IEnumerable{T}" /> of the field types.</returns>
        ''' <exception cref="ArgumentNullException"><paramref name="fields"/> is <c>null</c>.</exception>
        ''' <exception cref="ArgumentException"><paramref name="fields"/> contains a null element.</exception>
        Private Shared Function GetFieldTypes(fields As IEnumerable(Of AcopField)) As IEnumerable(Of Type)
            ' Check the parameter.
            If fields Is Nothing Then Throw New ArgumentNullException(NameOf(fields))

            ' Map the fields back to types.
            Return fields.Select(Function(f)
                                     ' Does the element exist?
                                     If f Is Nothing Then Throw New ArgumentException("Null fields are not allowed.",
                                                                                      NameOf(fields))

                                     ' Identity the field types.
                                     If f Is AcopField.Boolean.Instance Then Return GetType(Boolean)
                                     ' Any Boolean3State instance maps to Boolean?, whatever its
                                     ' numeric values are.
                                     If TypeOf f Is AcopField.Boolean3State Then Return GetType(Boolean?)
                                     ' DateTime is compared by reference to its single instance;
                                     ' Boolean is handled the same way.
                                     If f Is AcopField.DateTime.Instance Then Return GetType(Date)
                                     If TypeOf f Is AcopField.Decimal Then Return GetType(Decimal)
                                     ' An Enum field maps to its own enum type instead of a shared
                                     ' type, so it is checked separately.
                                     Dim fe = TryCast(f, AcopField.Enum)
                                     If fe IsNot Nothing Then Return fe.Type
                                     ' Int32 maps to Integer and UInt32 maps to UInteger. The
                                     ' field length plays no part in choosing the constructor.
                                     If TypeOf f Is AcopField.Int32 Then Return GetType(Integer)
                                     If TypeOf f Is AcopField.String Then Return GetType(String)
                                     If TypeOf f Is AcopField.UInt32 Then Return GetType(UInteger)

                                     ' This point should never be reached.
                                     Throw New ArgumentException("Unknown field type.", NameOf(fields))
                                 End Function)
        End Function

    End Structure
End Namespace
