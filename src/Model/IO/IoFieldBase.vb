Namespace Model.IO

''' <summary>
''' Board, pin and operator shared by inputs and outputs. The setters raise a change only when the
''' value actually changes.
''' </summary>
Public MustInherit Class IoFieldBase
    Inherits ModelBase

    Private ReadOnly _name As String
    Private _operator As Integer
    Private _board As Integer
    Private _position As Integer

    Protected Sub New(name As String)
        ' An empty name is also rejected with ArgumentNullException.
        If String.IsNullOrEmpty(name) Then Throw New ArgumentNullException("name")

        _name = name
    End Sub

    ''' <summary>
    ''' The number of pins the field occupies. It is 1 unless a derived class overrides it.
    ''' </summary>
    Public Overridable ReadOnly Property Size() As Integer
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property

    ''' <summary>
    ''' The operator of the IO field.
    ''' </summary>
    Public Property [Operator]() As Integer
        Get
            Return _operator
        End Get
        Set(value As Integer)
            If value <> _operator Then
                _operator = value
                OnPropertyChanged("Operator")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The IO board that the field is attached to.
    ''' </summary>
    Public Property Board() As Integer
        Get
            Return _board
        End Get
        Set(value As Integer)
            ' Not range-checked here. Writer narrows it to a byte.
            If value <> _board Then
                _board = value
                OnPropertyChanged("Board")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The physical IO pin that the field is attached to (can be 0 when not connected).
    ''' </summary>
    Public Property Position() As Integer
        Get
            Return _position
        End Get
        Set(value As Integer)
            ' The negative check runs only when the value differs, so re-assigning the current
            ' value is a no-op. Position 0 means not connected, and such fields are left out of
            ' the flash image.
            If value <> _position Then
                If value < 0 Then
                    Throw New ArgumentOutOfRangeException("value", "Position cannot be negative.")
                End If

                _position = value
                OnPropertyChanged("Position")
            End If
        End Set
    End Property

End Class

End Namespace
