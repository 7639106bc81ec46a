' An exception that carries several underlying exceptions next to its message. The constructor
' copies the given sequence into an array, so later changes to the caller's collection do not show
' through InnerExceptions.
Namespace RCP

    Public NotInheritable Class RcpOperationFailedException
        Inherits Exception

        Private ReadOnly _innerExceptions As IEnumerable(Of Exception)

        Public Sub New(message As String, innerExceptions As IEnumerable(Of Exception))
            MyBase.New(message)
            If innerExceptions Is Nothing Then Throw New ArgumentNullException(NameOf(innerExceptions))
            _innerExceptions = innerExceptions.ToArray()
        End Sub

        Public ReadOnly Property InnerExceptions As IEnumerable(Of Exception)
            Get
                Return _innerExceptions
            End Get
        End Property

    End Class

End Namespace
