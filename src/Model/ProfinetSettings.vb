' Holds a single enabled flag with change notification. Reset turns it off and runs from the
' constructor. CopyTo sets the flag through the target's setter, so the target notifies only on a
' real change.
Imports ZenroRo

Namespace Model
Public NotInheritable Class ProfinetSettings
    Inherits ModelBase

    Private _enabled As Boolean

    Public Sub New()
        Reset()
    End Sub

    Public Property Enabled As Boolean
        Get
            Return _enabled
        End Get
        Set
            If (Value = _enabled) Then Return
            _enabled = Value
            OnPropertyChanged("Enabled")
        End Set
    End Property

    Public Sub Reset()
        Enabled = False
    End Sub

    Public Sub CopyTo(other As ProfinetSettings)
        If (other Is Nothing) Then Throw New ArgumentNullException("other")
        other.Enabled = _enabled
    End Sub

End Class
End Namespace
