Namespace ViewModel
    ''' <summary>
    ''' A 1-based character position that can be marked.
    ''' </summary>
    Friend NotInheritable Class SelectableIndex
        Inherits ViewModelBase

        Private ReadOnly _index As Integer
        Private _selected As Boolean

        ''' <summary>
        ''' Index is fixed at construction; only Selected can change.
        ''' </summary>
        Public Sub New(index As Integer)
            _index = index
        End Sub

        Public ReadOnly Property Index As Integer
            Get
                Return _index
            End Get
        End Property

        Public Property Selected As Boolean
            Get
                Return _selected
            End Get
            Set(value As Boolean)
                ' Assigning the current value returns early, so setting True twice raises
                ' PropertyChanged only once.
                If value = _selected Then Return
                _selected = value
                OnPropertyChanged("Selected")
            End Set
        End Property
    End Class
End Namespace
