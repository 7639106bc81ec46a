' Carries the command byte and the revision recorded for it when RcpDeviceContext raises
' CommandRevisionChanged. Both values are fixed at construction and cannot change afterwards.
Imports ZenroRo

Namespace RCP

    Public NotInheritable Class RcpCommandRevisionEventArgs
        Inherits EventArgs

        Private ReadOnly _command As Byte
        Private ReadOnly _revision As Byte

        Public Sub New(command As Byte, revision As Byte)
            _command = command
            _revision = revision
        End Sub

        Public ReadOnly Property Command As Byte
            Get
                Return _command
            End Get
        End Property

        Public ReadOnly Property Revision As Byte
            Get
                Return _revision
            End Get
        End Property

    End Class

End Namespace
