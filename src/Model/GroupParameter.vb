' Links one group slot to a Parameter and carries the slot's own batch number. Assigning a
' different Parameter resets the batch: to 0 when the slot is cleared, otherwise to that
' parameter's Batch. Reassigning the same object keeps the current batch.
Namespace Model
    Public NotInheritable Class GroupParameter
        Inherits ModelBase

#Region "Members"

        Private _parameter As Parameter
        Private _batch As Byte

#End Region

#Region "Properties"

        Public Property Parameter As Parameter
            Get
                Return _parameter
            End Get
            Set(value As Parameter)
                If value Is _parameter Then Return
                _parameter = value
                OnPropertyChanged("Parameter")

                If _parameter Is Nothing Then
                    Batch = 0
                Else
                    Batch = _parameter.Batch
                End If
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

#End Region

    End Class
End Namespace
