Imports System.Windows.Data

Namespace ViewModel
    ''' <summary>
    ''' A device view model whose I/O is shown board by board.
    ''' </summary>
    Friend Interface IBoardListViewModel
        ReadOnly Property Boards As CollectionView
        Sub AddInternalBoard()
        Sub AddBoard()
        Sub DeleteBoard(board As BoardViewModel)
    End Interface
End Namespace
