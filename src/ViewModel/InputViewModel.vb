Imports System.Windows.Data

Namespace ViewModel
    ''' <summary>
    ''' The boards of a device as the input view shows them.
    ''' </summary>
    Friend NotInheritable Class InputViewModel
        Private ReadOnly _boards As IBoardListViewModel

        Public Sub New(boards As IBoardListViewModel)
            If boards Is Nothing Then Throw New ArgumentNullException("boards")
            _boards = boards
        End Sub

        Public ReadOnly Property Boards As CollectionView
            Get
                Return _boards.Boards
            End Get
        End Property
    End Class
End Namespace
