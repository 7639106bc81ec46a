Imports ZenroRo.Reactive
Imports ZenroRo.Reactive.Communication
Imports System.Reactive.Linq
Imports System.Reactive.Threading.Tasks
Imports System.Threading
Imports System.Text

Namespace RCP
    ''' <summary>
    ''' Provides a base upon which all abstract ACOP operations are implemented.
    ''' </summary>
    ''' <typeparam name="T">The type produced by <see cref="Execute"/>.</typeparam>
    Public MustInherit Class AcopOperation(Of T)
        Implements IProtocolOperation(Of T)

#Region "Public Properties"

        ''' <inheritdoc />
        Public ReadOnly Property Packetizer As Packetizer Implements IProtocolOperation(Of T).Packetizer
            Get
                Return _packetizer
            End Get
        End Property

        ''' <inheritdoc />
        Public ReadOnly Property MaxTries As Integer Implements IProtocolOperation(Of T).MaxTries
            Get
                ' Each operation is tried once, with no retry.
                Return 1
            End Get
        End Property

        ''' <inheritdoc />
        Public ReadOnly Property Timeout As TimeSpan Implements IProtocolOperation(Of T).Timeout
            Get
                Return TimeSpan.FromSeconds(5)
            End Get
        End Property

#End Region

#Region "Public Methods"

        ''' <inheritdoc />
        Public MustOverride Function Execute(methods As IProtocolOperationMethods) As IObservable(Of T) _
            Implements IProtocolOperation(Of T).Execute

        ''' <inheritdoc />
        Public Overridable Function CheckResponse(command As Byte(), response As Byte()) As Boolean _
            Implements IProtocolOperation(Of T).CheckResponse
            ' The error reply (MID 4) is checked first, so it throws whatever the command was. Any
            ' reply not matched below returns False.
            Dim cmd = New AcopCommandOverlay(command),
                rsp = New AcopCommandOverlay(response)

            If rsp.Mid = 4 Then
                ' The error code comes from two digits at data offset 4. The second argument is
                ' the four digits at offset 0, the same position that holds the acknowledged MID
                ' in a MID 5 reply.
                Throw New AcopException(CByte(rsp.GetDataNumber(4, 2)), rsp.GetDataNumber(0, 4))
            End If

            If cmd.Mid = 1 Then
                ' A MID 1 command needs a MID 2 reply that carries the same revision.
                Return rsp.Mid = 2 AndAlso cmd.Revision = rsp.Revision
            End If
            If rsp.Mid = 5 Then
                ' A MID 5 reply is accepted only when its data repeats this command's MID.
                Return cmd.Mid = rsp.GetDataNumber(0, 4)
            End If

            Return False
        End Function

        ''' <summary>
        ''' Observes asynchronous completion of a system reset by the device.
        ''' </summary>
        ''' <param name="send">The callback that will be used to send <see cref="Shutdown"/> command.</param>
        ''' <returns>An observable which will send the shutdown command and complete when the reset has been executed.</returns>
        ''' <remarks>
        ''' Specific implementations of <see cref="AcopOperation(Of T)"/> have the option of supporting a device
        ''' shutdown sequence that is initiated by the server (usually the result of a simultaneous client/server
        ''' process shutdown).
        ''' </remarks>
        Public Overridable Function Shutdown(
            send As Func(Of Byte(), CancellationToken, Task(Of Byte()))
        ) As IObservable(Of T)
            ' The send cannot be cancelled. IgnoreElements drops the reply bytes, so the
            ' observable only completes or fails. The Select only changes the element type to T.
            Return send(AcopCommand.FromCommand(&H3, 1), CancellationToken.None) _
                .ToObservable _
                .IgnoreElements _
                .Select(Of T)(Function(b) Nothing)
        End Function

#End Region

        ' "Stateless" packetizer - re-use the same object for all operations
        Private Shared ReadOnly _packetizer As Packetizer = Packetizer.FromList(New AcopPacketizer)
    End Class

    ''' <summary>
    ''' Frames start with a four-digit decimal length and run to that length. After it comes one
    ''' more byte, which must be NUL unless the MID is 900.
    ''' </summary>
    Friend NotInheritable Class AcopPacketizer
        Implements IPacketizer

#Region "Private Fields"

        Private Const Ascii0 As Byte = 48, Ascii9 As Byte = 57
        Private Const AsciiPrintMax As Byte = 126, AsciiPrintMin As Byte = 32

#End Region

        Public Function IsPacketStart(value As Byte) As Boolean Implements IPacketizer.IsPacketStart
            ' Only an ASCII digit can start a packet, because the first four bytes are the decimal
            ' length.
            Return value >= Ascii0 AndAlso value <= Ascii9
        End Function

        Public Function PacketState(buffer As IList(Of Byte)) As WindowState Implements IPacketizer.PacketState
            ' The buffer must hold at least one byte. Only the newest byte is checked, because the
            ' earlier ones were checked when they arrived.
            Dim lastByte As Byte = buffer(buffer.Count - 1)
            If buffer.Count <= 4 Then
                ' Length field not complete - every byte must be ASCII 0-9
                If lastByte >= Ascii0 AndAlso lastByte <= Ascii9 Then
                    Return ZenroRo.Reactive.WindowState.InProgress
                Else
                    Return ZenroRo.Reactive.WindowState.Error
                End If

            ElseIf buffer.Count <= GetAcopLength(buffer) Then
                ' MID / Revision field, likewise every byte liekwise ASCII 0-9 until last header char
                If lastByte >= AsciiPrintMin Then
                    Return ZenroRo.Reactive.WindowState.InProgress
                Else
                    Return ZenroRo.Reactive.WindowState.InProgress
                End If
            Else
                ' Body of packet
                Dim cmdData As Byte() = buffer.ToArray()
                If cmdData.Length < 8 Then
                    Return ZenroRo.Reactive.WindowState.Error
                End If
                ' The MID is the four characters right after the length field.
                Dim mid As String = Encoding.ASCII.GetString(cmdData, 4, 4)
                ' This branch is reached at byte length+1. Example: with "0020" the 21st byte
                ' decides. For MID 900 that byte completes the packet whatever its value.
                If lastByte = &H0 OrElse MidHasBinaryData(mid) Then
                    Return ZenroRo.Reactive.WindowState.Completed
                Else
                    Return ZenroRo.Reactive.WindowState.Error
                End If
            End If
        End Function

        ''' <summary>
        ''' Example: "0123" gives 123. This does no validation of its own and relies on the digit
        ''' checks made while the length field arrived.
        ''' </summary>
        Private Shared Function GetAcopLength(buffer As IList(Of Byte)) As Integer
            Dim length As Integer
            For i = 0 To 3
                length *= 10
                length += buffer(i) - Ascii0
            Next
            Return length
        End Function

        Private Shared Function MidHasBinaryData(mid As String) As Boolean
            ' Only the graph MID has binary data
            Dim value As Integer
            Return Int32.TryParse(mid, value) AndAlso value = 900
        End Function

    End Class
End Namespace
