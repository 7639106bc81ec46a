Namespace RCP
    ''' <summary>
    ''' Writes the I/O file (file type 0).
    ''' </summary>
    Friend NotInheritable Class WriteIoOperation
        Inherits WriteFileOperation

        Private ReadOnly _file As Model.Flash.IO.IoFile

        Public Sub New(context As RcpDeviceContext, file As Model.Flash.IO.IoFile)
            ' File type 0 goes into the WriteFileSize payload and into every WriteFile chunk that
            ' the base class builds.
            MyBase.New(context, 0)
            If file Is Nothing Then Throw New ArgumentNullException(NameOf(file))
            _file = file
        End Sub

        Protected Overrides Function GetData() As Byte()
            ' The base class splits this serialized image into chunks of at most 241 bytes.
            Return Model.Flash.IO.Writer.Write(_file)
        End Function
    End Class
End Namespace
