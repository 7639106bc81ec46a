' Reads file type 0 from the device as an IoFile, using Reader.Read for the bytes and a new empty
' IoFile when the device has no file.
Namespace RCP
    Friend NotInheritable Class ReadIoOperation
        Inherits ReadFileOperation(Of Model.Flash.IO.IoFile)

        Public Sub New(context As RcpDeviceContext)
            MyBase.New(context, 0)
        End Sub

        Protected Overrides Function CreateEmpty() As Model.Flash.IO.IoFile
            Return New Model.Flash.IO.IoFile()
        End Function

        Protected Overrides Function ParseData(fileData() As Byte) As Model.Flash.IO.IoFile
            Return Model.Flash.IO.Reader.Read(fileData)
        End Function
    End Class
End Namespace
