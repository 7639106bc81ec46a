' Base for operations whose result is Unit. Its helper builds a payload with baseLength leading
' zero bytes for the caller to fill, followed by the UTF-8 form of a string cut to at most
' maxStringLength bytes.
Imports System.Text
Imports ZenroRo
Imports ZenroRo.Extensions.TaskExtensions

Namespace RCP

    Friend MustInherit Class RcpWriteOperation
        Inherits RcpOperation(Of System.Reactive.Unit)

#Region "Constructors"

        Protected Sub New(context As RcpDeviceContext)
            MyBase.New(context)
        End Sub

#End Region

#Region "Utilities"

        Protected Shared Function CreateBufferWithFinalString(baseLength As Integer, final As String, maxStringLength As Integer) As Byte()
            Dim finalBytes() = Encoding.UTF8.GetBytes(final)
            Dim dataLength = Math.Min(finalBytes.Length, maxStringLength)
            Dim buffer(baseLength + dataLength - 1) As Byte
            Array.Copy(finalBytes, 0, buffer, baseLength, dataLength)
            Return buffer
        End Function

#End Region

    End Class
End Namespace
