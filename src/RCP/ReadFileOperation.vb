' Downloads a file of type 0 or 1 from the device in two phases and turns it into a T through the
' subclass. The size request goes through SendRevisedCommand with one payload per revision. The
' revision byte of the reply then picks the matching chunked download, which requests data at the
' current offset and appends each chunk to a MemoryStream until the reported size plus four bytes
' is collected. ParseData receives the collected bytes, and its result reaches progress once; for
' a zero-size or missing file, CreateEmpty's result does instead.
Imports System.IO
Imports System.Threading
Imports ZenroRo
Imports ZenroRo.Extensions
Imports ZenroRo.Reactive.Communication

Namespace RCP
    Friend MustInherit Class ReadFileOperation(Of T)
        Inherits RcpOperation(Of T)

        ''' <summary>
        ''' Holds 0 or 1, as checked in the constructor.
        ''' </summary>
        Private ReadOnly _fileType As Byte

        ''' <summary>
        ''' Subclasses supply the value for an empty or absent file and the parser for the
        ''' downloaded bytes.
        ''' </summary>
        Protected MustOverride Function CreateEmpty() As T
        Protected MustOverride Function ParseData(fileData As Byte()) As T

        Protected Sub New(context As RcpDeviceContext, fileType As Byte)
            MyBase.New(context)
            If fileType > 1 Then Throw New ArgumentOutOfRangeException(NameOf(fileType), "Invalid file type")
            _fileType = fileType
        End Sub

        ''' <summary>
        ''' The revision 1 size request has no payload; revision 2 adds the file type byte.
        ''' </summary>
        Private Function BuildSizeRevision1Data() As Byte()
            Return New Byte(-1) {}
        End Function

        Private Function BuildSizeRevision2Data() As Byte()
            Return New Byte(0) {_fileType}
        End Function

        ''' <summary>
        ''' Unlike the size builders, these return a complete frame: the offset in the machine's
        ''' byte order followed by a mode byte, with revision 2 putting the file type first.
        ''' </summary>
        Private Function BuildDataRevision1Data(offset As UInt32) As Byte()
            Dim data(4) As Byte
            Array.Copy(BitConverter.GetBytes(offset), data, 4)
            data(4) = &HC8 'uncompressed
            Return Context.BuildCommand(RcpCommand.R_File, 1, data)
        End Function

        Private Function BuildDataRevision2Data(offset As UInt32) As Byte()
            Dim data(5) As Byte
            data(0) = _fileType
            Array.Copy(BitConverter.GetBytes(offset), 0, data, 1, 4)
            data(5) = &HC8 'uncompressed
            Return Context.BuildCommand(RcpCommand.R_File, 2, data)
        End Function

        Protected Overrides Function Execute(methods As IProtocolOperationMethods,
                                             cancellationToken As CancellationToken,
                                             progress As Action(Of T)) As Threading.Tasks.Task

            ' The returned task is completed by hand so that a fault with code 0x80 can end in
            ' success instead of failure.
            Dim tsc As New Threading.Tasks.TaskCompletionSource(Of Object)()

            Context.SendRevisedCommand(methods, cancellationToken, RcpCommand.R_FileSize,
                                       New Func(Of Byte())() {AddressOf BuildSizeRevision1Data,
                                                              AddressOf BuildSizeRevision2Data
                                                             }).Then(
                  Function(sizeResponse As Byte())
                      ' Index 6 of the response holds the revision the device answered with, which
                      ' decides the payload layout.
                      Dim revision = sizeResponse(6)
                      Dim sizeData = RcpDeviceContext.ExtractCommandData(sizeResponse)

                      If revision = 1 Then
                          Return PerformRevision1Download(sizeResponse, methods, cancellationToken)
                      Else
                          Return PerformRevision2Download(sizeResponse, methods, cancellationToken)
                      End If
                  End Function).ContinueWith(
                  Sub(t As Threading.Tasks.Task(Of T))
                      If t.IsFaulted Then
                          ' Flatten unwraps nested AggregateExceptions from the chained
                          ' continuations before the first inner exception is examined.
                          Dim commandFailed = TryCast(t.Exception.Flatten().InnerException, RcpCommandFailedException)
                          If commandFailed IsNot Nothing AndAlso commandFailed.Code = &H80 Then
                              ' device says that it has no config file (responds with error 0x80).
                              ' send empty file
                              progress(CreateEmpty())
                              tsc.TrySetResult(Nothing)
                          Else
                              tsc.TrySetException(t.Exception)
                          End If
                      ElseIf t.IsCanceled Then
                          tsc.TrySetCanceled()
                      Else
                          progress(t.Result)
                          tsc.TrySetResult(Nothing)
                      End If
                  End Sub)

            Return tsc.Task
        End Function

        Private Function PerformRevision1Download(sizeResponse As Byte(),
                                                  methods As IProtocolOperationMethods,
                                                  cancellationToken As CancellationToken) As Threading.Tasks.Task(Of T)

            ' Revision 1 requests carry no file type field, so only type 0 can be requested.
            If _fileType > 0 Then
                Return TaskExtensions.Faulted(Of T)(New InvalidOperationException("File type not supported by the device."))
            End If

            Dim sizeData = RcpDeviceContext.ExtractCommandData(sizeResponse)
            ' Revision 1 puts the size at payload byte 0; revision 2 puts it at byte 1, after one
            ' leading byte.
            Dim fileSize = BitConverter.ToInt32(sizeData, 0)

            If fileSize <= 0 Then
                Return TaskExtensions.Return(CreateEmpty())
            ElseIf fileSize > Int32.MaxValue - 4 Then
                Return TaskExtensions.Faulted(Of T)(New InvalidDataException("The device reported an invalid file size."))
            Else
                ' The download covers four bytes more than fileSize, and all of them go to
                ' ParseData. For example, fileSize 100 gives 104; with 60 content bytes per reply,
                ' the first chunk is 60, the second is min(60, 104 - 60) = 44, and the offset
                ' reaches 104.
                Dim dataSize = fileSize + 4
                Dim fileData As New MemoryStream()

                ' The offset starts at 0 and becomes the stream length after each reply; requests
                ' continue while it is below dataSize.
                Return TaskHelper.TaskFor(CUInt(0),
                     Function(offset As UInt32) offset < dataSize,
                     Function(offset As UInt32, response As Byte())
                         Dim responseData = RcpDeviceContext.ExtractCommandData(response)
                         ' Each reply's payload begins with four bytes that are skipped, and the
                         ' chunk is clipped to what is still missing.
                         Dim chunkLength = Math.Min(responseData.Length - 4, dataSize - CInt(offset))
                         ' Without this check, a reply with no content would leave the offset
                         ' unchanged and repeat the same request forever.
                         If chunkLength <= 0 Then Throw New InvalidDataException("The device sent no file data.")
                         fileData.Write(responseData, 4, chunkLength)
                         Return CUInt(fileData.Length)
                     End Function,
                     Function(offset As UInteger) methods.SendCommand(BuildDataRevision1Data(offset), cancellationToken),
                     Function() ParseData(fileData.ToArray()))
            End If
        End Function

        Private Function PerformRevision2Download(sizeResponse As Byte(),
                                                  methods As IProtocolOperationMethods,
                                                  cancellationToken As CancellationToken) As Threading.Tasks.Task(Of T)

            Dim sizeData = RcpDeviceContext.ExtractCommandData(sizeResponse)
            Dim fileSize = BitConverter.ToInt32(sizeData, 1)

            If fileSize <= 0 Then
                Return TaskExtensions.Return(CreateEmpty())
            ElseIf fileSize > Int32.MaxValue - 4 Then
                Return TaskExtensions.Faulted(Of T)(New InvalidDataException("The device reported an invalid file size."))
            Else
                Dim dataSize = fileSize + 4
                Dim fileData As New MemoryStream()

                Return TaskHelper.TaskFor(CUInt(0),
                     Function(offset As UInt32) offset < dataSize,
                     Function(offset As UInt32, response As Byte())
                         Dim responseData = RcpDeviceContext.ExtractCommandData(response)
                         ' Revision 2 replies carry five bytes before the content.
                         Dim chunkLength = Math.Min(responseData.Length - 5, dataSize - CInt(offset))
                         If chunkLength <= 0 Then Throw New InvalidDataException("The device sent no file data.")
                         fileData.Write(responseData, 5, chunkLength)
                         Return CType(fileData.Length, UInt32)
                     End Function,
                     Function(offset As UInt32) methods.SendCommand(BuildDataRevision2Data(offset), cancellationToken),
                     Function() ParseData(fileData.ToArray()))
            End If
        End Function

    End Class
End Namespace
