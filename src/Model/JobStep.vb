' Holds one job step: a reference to a parameter, a group or nothing, plus a batch number. A
' change notification is raised only when one of these values actually changes.
Namespace Model
Public NotInheritable Class JobStep
    Inherits ModelBase

    Public Sub New()
    End Sub

    Public Property Item As NamedModelBase
        Get
            Return _item
        End Get
        Set(value As NamedModelBase)
            ' Nothing is allowed so that a step can be emptied, as Job.Reset does. Any other
            ' NamedModelBase subtype is rejected before the field changes.
            If value IsNot Nothing AndAlso Not TypeOf value Is Parameter AndAlso Not TypeOf value Is Group Then
                Throw New ArgumentException("JobStep item must be a parameter or group.", NameOf(value))
            End If

            If value IsNot _item Then
                _item = value
                OnPropertyChanged(NameOf(Item))
            End If
        End Set
    End Property

	Public ReadOnly Property IsGroup As Boolean
		Get
            Return TypeOf _item Is Group
		End Get
	End Property

	Public Property Batch As Byte
        Get
            Return _batch
        End Get
        Set(value As Byte)
            If value <> _batch Then
                _batch = value
                OnPropertyChanged(NameOf(Batch))
            End If
        End Set
    End Property

    Private _item As NamedModelBase
    Private _batch As Byte
End Class
End Namespace
