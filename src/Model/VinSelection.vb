' Holds one VIN selection entry as a bindable model: an item type and number, a batch, and a match
' index and value. Each setter compares first and raises a change notification only for a real
' change. The constructor starts ItemNumber and MatchIndex at 1 and MatchValue at an empty string,
' while ItemType and Batch keep their type defaults.
Namespace Model
    Public NotInheritable Class VinSelection
        Inherits ModelBase

#Region "Members"

        Private _itemType As ItemType
        Private _itemNumber As Byte
        Private _batch As Byte

        Private _matchIndex As Byte
        Private _matchValue As String

#End Region

#Region "Constructors"

        Public Sub New()
            _itemNumber = 1
            _matchIndex = 1
            _matchValue = String.Empty
        End Sub

#End Region

#Region "Properties"

        Public Property ItemType As ItemType
            Get
                Return _itemType
            End Get
            Set(value As ItemType)
                If value = _itemType Then Return
                _itemType = value
                OnPropertyChanged("ItemType")
            End Set
        End Property

        Public Property ItemNumber As Byte
            Get
                Return _itemNumber
            End Get
            Set(value As Byte)
                If value = _itemNumber Then Return
                _itemNumber = value
                OnPropertyChanged("ItemNumber")
            End Set
        End Property

        Public Property Batch As Byte
            Get
                Return _batch
            End Get
            Set(value As Byte)
                If value = _batch Then Return
                _batch = value
                OnPropertyChanged("Batch")
            End Set
        End Property

        Public Property MatchIndex As Byte
            Get
                Return _matchIndex
            End Get
            Set(value As Byte)
                If value = _matchIndex Then Return
                _matchIndex = value
                OnPropertyChanged("MatchIndex")
            End Set
        End Property

        Public Property MatchValue As String
            Get
                Return _matchValue
            End Get
            Set(value As String)
                ' Nothing is stored as an empty string, so MatchValue never returns Nothing.
                ' Assigning Nothing when the value is already empty raises no notification.
                If value Is Nothing Then value = String.Empty
                ' Ordinal comparison is case-sensitive, so changing abc to ABC counts as a change
                ' and notifies.
                If String.Equals(value, _matchValue, StringComparison.Ordinal) Then Return
                _matchValue = value
                OnPropertyChanged("MatchValue")
            End Set
        End Property

#End Region

    End Class
End Namespace
