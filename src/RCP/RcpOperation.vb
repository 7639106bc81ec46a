' Provides the shared base for RCP operations: it holds the device context, supplies one
' packetizer for all instances, and decides whether a response belongs to the command just sent.
' Error responses go through the overridable ProcessRcpError, whose default makes CheckResponse
' throw RcpCommandFailedException. WriteItemOptions packs item flags into a single byte for
' subclasses.
Imports ZenroRo.Reactive.Communication

Namespace RCP
    ''' <summary>
    ''' Represents generic oprtation targetted to Rotary Communication Protocol. 
    ''' </summary>
    Public MustInherit Class RcpOperation(Of T)
        Inherits ProtocolOperationBase(Of T)

        Private ReadOnly _context As RcpDeviceContext

        ''' <summary>
        ''' Initializes a new instance of the <see cref="RcpOperation"/> class.
        ''' </summary>
        ''' <param name="context">The DeviceContext instance used during command execution. </param>
        Friend Sub New(context As RcpDeviceContext)
            If context Is Nothing Then Throw New ArgumentNullException("context")
            _context = context
        End Sub

        Friend ReadOnly Property Context As RcpDeviceContext
            Get
                Return _context
            End Get
        End Property

        Public Overrides ReadOnly Property Packetizer As Packetizer
            Get
                Return _packetizer
            End Get
        End Property

        Public Overrides Function CheckResponse(command() As Byte, response() As Byte) As Boolean
            ' A response matches when it is at least 8 bytes long, echoes command byte 2, has zero
            ' at byte 3, and repeats the command code from command byte 3 at byte 5 and the
            ' revision from command byte 4 at byte 6.
            Dim match As Boolean = (response.Length >= 8 AndAlso command(2) = response(2) AndAlso response(3) = 0 AndAlso command(3) = response(5) AndAlso command(4) = response(6))

            ' Byte 7 holds the error code; zero means success and leaves match as the result.
            If match AndAlso response(7) <> 0 Then
                Dim data() As Byte = Nothing
                ' Error data is everything from byte 8 up to, but not including, the last byte. A
                ' 12-byte response gives 3 bytes, and 9 bytes or fewer give Nothing.
                If response.Length > 9 Then
                    data = New Byte(response.Length - 9 - 1) {}
                    Array.Copy(response, 8, data, 0, data.Length)
                End If
                Dim failedCommand As RcpCommand = CType(response(5), RcpCommand)

                ' Accept makes the error response count as the answer, Reject makes it count as
                ' unrelated, and Throw ends the command with the exception.
                Select Case ProcessRcpError(failedCommand, response(6), response(7), data)
                    Case ErrorHandling.Throw
                        Throw New RcpCommandFailedException(failedCommand, response(6), response(7), data)
                    Case ErrorHandling.Accept
                        Return True
                    Case ErrorHandling.Reject
                        Return False
                End Select
            End If

            Return match
        End Function

        Protected Enum ErrorHandling
            [Throw]
            Accept
            Reject
        End Enum

        ''' <summary>
        ''' Subclasses override this to tolerate specific errors, as OldTighteningOperation does for
        ''' revision 1 Tightening errors.
        ''' </summary>
        Protected Overridable Function ProcessRcpError(command As RcpCommand, revision As Byte, code As Byte, data As Byte()) As ErrorHandling
            Return ErrorHandling.Throw
        End Function

        Protected Shared Function IsErrorResponse(response As Byte()) As Boolean
            Return response(7) <> 0
        End Function

        ''' <summary>
        ''' One Packetizer built from RcpPacketizer serves every RCP operation through the
        ''' Packetizer property.
        ''' </summary>
        Private Shared ReadOnly _packetizer As Packetizer = Packetizer.FromList(New RcpPacketizer())

        Protected Structure ItemOptions
            Public Repeat As Boolean
            Public BatchOnParameter As Boolean
            Public Free As Boolean
            Public Nok As NokHandling
            Public HasSubItemChanges As Boolean
        End Structure

        ''' <summary>
        ''' Bits 0 to 2 hold repeat, batchOnParam and free, bits 3 and 4 hold the NokHandling value,
        ''' and bit 7 holds hasSubItemChanges. For example, repeat with a nok value of 2 gives 0x01
        ''' Or 0x10 = 0x11.
        ''' </summary>
        Protected Shared Function WriteItemOptions(repeat As Boolean, batchOnParam As Boolean, free As Boolean, nok As NokHandling, hasSubItemChanges As Boolean) As Byte
            Dim options As Byte = Nothing
            If repeat Then options = options Or &H1
            If batchOnParam Then options = options Or &H2
            If free Then options = options Or &H4
            ' Only the low two bits of the NokHandling value survive the mask, so a value of 5 is
            ' stored as 1, that is 0x08.
            options = options Or CByte((CInt(nok) << 3) And &H18)
            If hasSubItemChanges Then options = options Or &H80
            Return options
        End Function
    End Class
End Namespace
