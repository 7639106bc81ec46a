Namespace RCP
    ''' <summary>
    ''' Describes the next field to be read from an Open Protocol command.
    ''' </summary>
    Public MustInherit Class AcopField

        ''' <summary>
        ''' Prevent instantiation outside the concrete field types.
        ''' </summary>
        Private Sub New()
        End Sub

        '/////////////////////////////////////////////////////////////////////////////////////////////////////////////
        ' Concrete field types.

        ''' <summary>
        ''' Represents a boolean field.
        ''' </summary>
        Public NotInheritable Class [Boolean]

            Inherits AcopField

            ''' <summary>
            ''' Gets the single instance of this type.
            ''' </summary>
            Public Shared ReadOnly Property Instance As New [Boolean]()

            ''' <summary>
            ''' Prevent instantiation.
            ''' </summary>
            Private Sub New()
            End Sub
        End Class

        ''' <summary>
        ''' Represents a boolean field that supports a 3rd "null" state.
        ''' </summary>
        Public NotInheritable Class Boolean3State

            Inherits AcopField

            ''' <summary>
            ''' Initializes a new instance of the <see cref="Boolean3State"/> class.
            ''' </summary>
            ''' <param name="true">The numeric value for a true state.</param>
            ''' <param name="false">The numeric value for a false state.</param>
            ''' <param name="null">The numeric value for a null state.</param>
            Public Sub New([true] As Integer, [false] As Integer, null As Integer)
                ' The three values are not checked for distinctness. GetFieldTypes maps this field
                ' to a nullable Boolean constructor parameter.
                _true = [true]
                _false = [false]
                _null = null
            End Sub

            ''' <summary>
            ''' Gets the numeric value for a true state.
            ''' </summary>
            Public ReadOnly Property [True] As Integer

            ''' <summary>
            ''' Gets the numeric value for a false state.
            ''' </summary>
            Public ReadOnly Property [False] As Integer

            ''' <summary>
            ''' Gets the numeric value for a null state.
            ''' </summary>
            Public ReadOnly Property [Null] As Integer
        End Class

        ''' <summary>
        ''' Represents a date/time field.
        ''' </summary>
        Public NotInheritable Class DateTime
            Inherits AcopField

            ''' <summary>
            ''' Gets the single instance of this type.
            ''' </summary>
            Public Shared ReadOnly Property Instance As New DateTime()

            ''' <summary>
            ''' Prevent instantiation.
            ''' </summary>
            Private Sub New()
            End Sub
        End Class

        ''' <summary>
        ''' Represents a decimal field.
        ''' </summary>
        Public NotInheritable Class [Decimal]
            Inherits AcopField

            ''' <summary>
            ''' Initializes a new instance of the <see cref="Decimal"/> class.
            ''' </summary>
            ''' <param name="length">The length of the field, in bytes.</param>
            ''' <param name="scale">The scale to apply to the decimal, such as 0.01 to shift 2 digits to the right of
            ''' the decimal point.</param>
            Public Sub New(length As Integer, scale As Decimal)
                ' Length is checked here so that a zero or negative width fails when the field
                ' list is built rather than while parsing. Scale is not checked, so zero or
                ' negative values are accepted.
                If length <= 0 Then Throw New ArgumentException("Length must be positive.", NameOf(length))
                _length = length
                _scale = scale
            End Sub

            ''' <summary>
            ''' Gets the field length, in bytes.
            ''' </summary>
            Public ReadOnly Property Length As Integer

            ''' <summary>
            ''' Gets the scale to apply to the decimal, such as 0.01 to shift 2 digits to the right of the decimal
            ''' point.
            ''' </summary>
            Public ReadOnly Property Scale As Decimal
        End Class

        ''' <summary>
        ''' Represents an integer-based enumerated type field.
        ''' </summary>
        Public NotInheritable Class [Enum]
            Inherits AcopField

            ''' <summary>
            ''' Initializes a new instance of the <see cref="[Enum]"/> class.
            ''' </summary>
            ''' <param name="length">The length of the field, in bytes.</param>
            ''' <param name="type">The type of the field data.</param>
            Public Sub New(length As Integer, type As Type)
                ' Length and type are validated in the order they appear, so an invalid length is
                ' reported before a missing type.
                If length <= 0 Then Throw New ArgumentException("Length must be positive.", NameOf(length))
                If type Is Nothing Then Throw New ArgumentNullException(NameOf(type))
                ' Only enums with Integer as the underlying type are accepted; for example, an
                ' enum based on Byte is rejected. GetFieldTypes returns this exact enum type, so
                ' the target constructor must take the enum type, not Integer.
                If Not type.IsEnum OrElse type.GetEnumUnderlyingType() IsNot GetType(Integer) _
                    Then Throw New ArgumentException("Type must be an integral enum.", NameOf(type))
                _length = length
                _type = type
            End Sub

            ''' <summary>
            ''' Gets the field length, in bytes.
            ''' </summary>
            Public ReadOnly Property Length As Integer

            ''' <summary>
            ''' Gets the type of the field data.
            ''' </summary>
            Public ReadOnly Property Type As Type
        End Class

        ''' <summary>
        ''' Represents a signed integer field.
        ''' </summary>
        Public NotInheritable Class [Int32]
            Inherits AcopField

            ''' <summary>
            ''' Initializes a new instance of the <see cref="Int32"/> class.
            ''' </summary>
            ''' <param name="length">The length of the field, in bytes.</param>
            Public Sub New(length As Integer)
                ' A zero or negative width is rejected when the field list is built rather than
                ' while parsing.
                If length <= 0 Then Throw New ArgumentException("Length must be positive.", NameOf(length))
                _length = length
            End Sub

            ''' <summary>
            ''' Gets the field length, in bytes.
            ''' </summary>
            Public ReadOnly Property Length As Integer
        End Class

        ''' <summary>
        ''' Represents a string field.
        ''' </summary>
        Public NotInheritable Class [String]
            Inherits AcopField

            ''' <summary>
            ''' Initializes a new instance of the <see cref="[String]"/> class.
            ''' </summary>
            ''' <param name="length">The length of the field, in characters.</param>
            Public Sub New(length As Integer)
                ' The length counts characters, not bytes. A zero or negative value is rejected
                ' here.
                If length <= 0 Then Throw New ArgumentException("Length must be positive.", NameOf(length))
                _length = length
            End Sub

            ''' <summary>
            ''' Gets the field length, in characters.
            ''' </summary>
            Public ReadOnly Property Length As Integer
        End Class

        ''' <summary>
        ''' Represents an unsigned integer field.
        ''' </summary>
        Public NotInheritable Class UInt32
            Inherits AcopField

            ''' <summary>
            ''' Initializes a new instance of the <see cref="UInt32"/> class.
            ''' </summary>
            ''' <param name="length">The length of the field, in bytes.</param>
            Public Sub New(length As Integer)
                ' A zero or negative width is rejected when the field list is built.
                If length <= 0 Then Throw New ArgumentException("Length must be positive.", NameOf(length))
                _length = length
            End Sub

            ''' <summary>
            ''' Gets the field length, in bytes.
            ''' </summary>
            Public ReadOnly Property Length As Integer
        End Class
    End Class
End Namespace
