Imports WELVANEX.Configurator.Model.IO

Namespace ViewModel
    ''' <summary>
    ''' One input or output field on a board. Position is the field's 1-based grid row and Size
    ''' the number of rows it spans.
    ''' </summary>
    Friend NotInheritable Class IoViewModel
        Inherits ViewModelBase

        Private ReadOnly _board As BoardViewModel
        Private ReadOnly _field As IoFieldBase
        Private ReadOnly _type As IoType
        ''' <summary>
        ''' Code is read from field.Type once, at construction. Position, Size, Text and BoardNumber
        ''' read _field or _board each time they are asked.
        ''' </summary>
        Private ReadOnly _code As Integer

        Public Sub New(board As BoardViewModel, field As InputField)
            Me.New(board, field, IoType.Input, field.Type)
        End Sub

        Public Sub New(board As BoardViewModel, field As OutputField)
            Me.New(board, field, IoType.Output, field.Type)
        End Sub

        ''' <summary>
        ''' Both public constructors end here. field.Type has already been read in their Me.New
        ''' call, so a null field throws before this line runs.
        ''' </summary>
        Private Sub New(board As BoardViewModel, field As IoFieldBase, type As IoType, code As Integer)
            _board = board
            _field = field
            _type = type
            _code = code
        End Sub

        ''' <summary>
        ''' None of these properties raises PropertyChanged, so a binding keeps the value it read
        ''' first.
        ''' </summary>
        Public ReadOnly Property Type As IoType
            Get
                Return _type
            End Get
        End Property

        ''' <summary>
        ''' The numeric InputFieldType or OutputFieldType, depending on Type.
        ''' </summary>
        Public ReadOnly Property Code As Integer
            Get
                Return _code
            End Get
        End Property

        Public ReadOnly Property BoardNumber As Integer
            Get
                Return _board.Number
            End Get
        End Property

        Public ReadOnly Property Position As Integer
            Get
                Return _field.Position
            End Get
        End Property

        Public ReadOnly Property Size As Integer
            Get
                Return _field.Size
            End Get
        End Property

        ''' <summary>
        ''' IsIndexed and IsBinary test the field's runtime class, not Code. A field of neither
        ''' class gives False for both.
        ''' </summary>
        Public ReadOnly Property IsIndexed As Boolean
            Get
                Return TypeOf _field Is IndexedInputField OrElse TypeOf _field Is IndexedOutputField
            End Get
        End Property

        Public ReadOnly Property IsBinary As Boolean
            Get
                Return TypeOf _field Is BinaryInputField OrElse TypeOf _field Is BinaryOutputField
            End Get
        End Property

        ''' <summary>
        ''' Text and ToString both return the field's Name, so a list that shows items by ToString
        ''' shows the same text as a binding to Text.
        ''' </summary>
        Public ReadOnly Property Text As String
            Get
                Return _field.Name
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return _field.Name
        End Function
    End Class
End Namespace
