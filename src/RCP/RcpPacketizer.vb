Imports ZenroRo.Reactive
Imports ZenroRo.Reactive.Communication

Namespace RCP
    ''' <summary>
    ''' Implements the packetization mechanism for RCP communication. 
    ''' </summary>
    ''' <remarks>Runs of characters without start or end markers are discarded. Raw data is treated
    ''' as erratic if search for beginning marker fails. End marker is bound to length field
    ''' value, so the raw data lengths that do not correspond to the value of length field
    ''' are considered erratic. 
    ''' The utility class <see cref="ChecksumHelper">ChecksumHelper</see> is used to 
    ''' check checksum of raw data packets. </remarks>
    ''' <seealso cref="ChecksumHelper"/>
    Friend NotInheritable Class RcpPacketizer
        Implements IPacketizer
        ''' <summary>
        ''' Every packet begins with the marker byte 0xA1.
        ''' </summary>
        Public Function IsPacketStart(value As Byte) As Boolean Implements IPacketizer.IsPacketStart
            Return value = &HA1
        End Function

        ''' <summary>
        ''' Byte 1 is the total packet length, so a length below 6 is rejected as soon as two bytes
        ''' arrive. With length 10, counts 3 to 9 stay pending, count 10 is checked against the
        ''' checksum, and anything longer is erratic.
        ''' </summary>
        Public Function PacketState(buffer As IList(Of Byte)) As WindowState Implements IPacketizer.PacketState
            If buffer.Count = 2 Then
                If buffer(1) < 6 Then
                    Return WindowState.Erratic
                Else
                    Return WindowState.Pending
                End If
            ElseIf buffer.Count = buffer(1) Then
                If ZenroRo.ChecksumHelper.ValidateChecksum(buffer) Then
                    Return WindowState.Complete
                Else
                    Return WindowState.Erratic
                End If
            ElseIf buffer.Count > buffer(1) Then
                Return WindowState.Erratic
            Else
                Return WindowState.Pending
            End If
        End Function
    End Class
End Namespace
