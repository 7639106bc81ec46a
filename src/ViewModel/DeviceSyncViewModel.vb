' Holds a sync direction that is fixed at construction and only read afterwards, so it never
' raises a change notification.
Namespace ViewModel
    Friend NotInheritable Class DeviceSyncViewModel
        Inherits ViewModelBase

        Private ReadOnly _direction As SyncDirection

        Public Sub New(direction As SyncDirection)
            _direction = direction
        End Sub

        Public ReadOnly Property Direction As SyncDirection
            Get
                Return _direction
            End Get
        End Property
    End Class
End Namespace
