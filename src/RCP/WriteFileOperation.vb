Imports System.Reactive
Imports System.Threading
Imports ZenroRo.Extensions
Imports ZenroRo.Reactive.Communication

Namespace RCP
    ''' <summary>
    ''' Stores a device file, mirroring ReadFileOperation: WriteFileSize [type, size i32 = image
    ''' length - 4], then WriteFile [type, offset u32, chunk] until the whole image is sent.
    ''' </summary>
    Friend MustInherit Class WriteFileOperation
        Inherits RcpWriteOperation

        ''' <summary>
        ''' A WriteFile payload is 5 header bytes plus at most 241 data bytes, so it is 246 bytes at
        ''' most.
        ''' </summary>
        Private Const ChunkSize As Integer = 241
        Private ReadOnly _fileType As Byte

        Protected Sub New(context As RcpDeviceContext, fileType As Byte)
            MyBase.New(context)
            _fileType = fileType
        End Sub

        Protected MustOverride Function GetData() As Byte()

        Protected Overrides Function Execute(methods As IProtocolOperationMethods, cancellationToken As CancellationToken, progress As Action(Of Unit)) As Task
            Dim data = GetData()
            ' VB array bounds are inclusive, so sizeData(4) holds 5 bytes: the type at 0 and the
            ' Int32 at 1..4. For a 100-byte image the size written is 96.
            Dim sizeData(4) As Byte
            sizeData(0) = _fileType
            BitConverter2.WriteInt32(sizeData, 1, data.Length - 4)

            ' The chunk loop is chained after the WriteFileSize reply. It starts at offset 0,
            ' steps by ChunkSize and runs while the offset is below data.Length, so a 500-byte
            ' image goes out as chunks at offsets 0, 241 and 482.
            Return methods.SendCommand(Context.BuildCommand(RcpCommand.WriteFileSize, sizeData), cancellationToken).
                Then(Function(ignore As Byte()) TaskHelper.TaskFor(0,
                                                                   Function(offset) offset < data.Length,
                                                                   Function(offset) offset + ChunkSize,
                                                                   Function(offset) methods.SendCommand(Context.BuildCommand(RcpCommand.WriteFile, BuildChunk(data, offset)), cancellationToken)))
        End Function

        Private Function BuildChunk(data As Byte(), offset As Integer) As Byte()
            ' Only the last chunk can be shorter. At offset 482 of a 500-byte image, length is 18
            ' and buffer(4 + 18) holds 23 bytes.
            Dim length = Math.Min(ChunkSize, data.Length - offset)
            Dim buffer(4 + length) As Byte
            buffer(0) = _fileType
            ' The offset is written as a UInt32 into bytes 1..4, after the type byte.
            BitConverter2.WriteUInt32(buffer, 1, CUInt(offset))
            Array.Copy(data, offset, buffer, 5, length)
            Return buffer
        End Function
    End Class
End Namespace
