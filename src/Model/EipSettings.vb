' Holds a single port setting, starting at 44818, that raises a change notification only when the
' value actually changes. CopyTo writes the port to another instance through its setter and throws
' on Nothing.
Namespace Model
    Public NotInheritable Class EipSettings
        Inherits ModelBase

#Region "Members"

        Private _port As UInt16 = 44818

#End Region

#Region "Properties"

        Public Property Port As UInt16
            Get
                Return _port
            End Get
            Set(value As UInt16)
                If value = _port Then Return
                _port = value
                OnPropertyChanged("Port")
            End Set
        End Property

#End Region

#Region "Public Methods"

        Public Sub CopyTo(other As EipSettings)
            If other Is Nothing Then Throw New ArgumentNullException("other")
            other.Port = _port
        End Sub

#End Region

    End Class
End Namespace
