Namespace RCP

    ''' <summary>
    ''' Represents error thrown when RCP command fails. 
    ''' </summary>
    Public NotInheritable Class RcpCommandFailedException
        Inherits Exception


        Private ReadOnly _command As RcpCommand
        Private ReadOnly _code As Byte
        ''' <summary>
        ''' Holds response bytes from offset 8 up to but not including the last byte. It is Nothing
        ''' when the response carried no extra data.
        ''' </summary>
        Private ReadOnly _errorData() As Byte


        ''' <summary>
        ''' Initializes a new instance of the <see cref="RcpCommandFailedException"/> class.
        ''' </summary>
        ''' <param name="command">The <see cref="RcpCommand"></see> executed on device. </param>
        ''' <param name="code">The error response code from device. </param>
        Public Sub New(command As RcpCommand, revision As Byte, code As Byte)
            ' This overload leaves ErrorData as Nothing, so the message omits any limit values.
            MyBase.New(GetErrorMessage(command, revision, code, Nothing))
            _command = command
            _code = code
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="RcpCommandFailedException"/> class.
        ''' </summary>
        ''' <param name="command">The <see cref="RcpCommand"></see> executed on device. </param>
        ''' <param name="code">The error response code from device. </param>
        ''' <param name="errorData">Additional data for specific error code. </param>
        Public Sub New(command As RcpCommand, revision As Byte, code As Byte, errorData() As Byte)
            MyBase.New(GetErrorMessage(command, revision, code, errorData))
            _command = command
            _code = code
            _errorData = errorData
        End Sub

        ''' <summary>
        ''' Obtains the command that produced the error. 
        ''' </summary>
        Public ReadOnly Property Command As RcpCommand
            Get
                Return _command
            End Get
        End Property

        ''' <summary>
        ''' Obtains the code in error response. 
        ''' </summary>
        Public ReadOnly Property Code As Byte
            Get
                Return _code
            End Get
        End Property

        ''' <summary>
        ''' Obtains the extra data for a particular error code if available. 
        ''' </summary>
        Public ReadOnly Property ErrorData As Byte()
            Get
                Return _errorData
            End Get
        End Property

        ''' <summary>
        ''' Renders the error object to string. 
        ''' </summary>
        Public Overrides Function ToString() As String
            ' Message already names the command. This adds the enum value and the raw code in hex.
            Return String.Format("RCP Error: {0} ({1:X2}) {2}", Command, Code, Message)
        End Function

        ''' <summary>
        ''' For codes 2 to 4, the first data byte, when present, is reported as the highest revision
        ''' or the byte limit. Being a single byte, such a limit cannot exceed 255. Code 1 shows the
        ''' command as a hex byte, while the other codes show the enum.
        ''' </summary>
        Private Shared Function GetErrorMessage(command As RcpCommand, revision As Byte, code As Byte, errorData() As Byte) As String
            Select Case (code)
                Case &H1
                    Return String.Format("Command 0x{0:X2} not supported", CByte(command))
                Case &H2
                    If errorData IsNot Nothing AndAlso errorData.Length > 0 Then
                        Return String.Format("Revision {1} not supported for command {0}.{2}Max revision is {3}.", command, revision, Environment.NewLine,
                                             errorData(0))
                    Else
                        Return String.Format("Revision {1} not supported for command {0}.", command, revision)
                    End If
                Case &H3
                    If errorData IsNot Nothing AndAlso errorData.Length > 0 Then
                        Return String.Format("Not enough data provided for command {0} revision {1}.{2}Minimum {3} bytes required.", command, revision, Environment.NewLine,
                                             errorData(0))
                    Else
                        Return String.Format("Not enough data provided for command {0} revision {1}.", command, revision)
                    End If
                Case &H4
                    If errorData IsNot Nothing AndAlso errorData.Length > 0 Then
                        Return String.Format("Too much data provided for command {0} revision {1}.{2}Maximum {3} bytes allowed.", command, revision, Environment.NewLine,
                                             errorData(0))
                    Else
                        Return String.Format("Too much data provided for command {0} revision {1}.", command, revision)
                    End If
                Case &H5
                    Return String.Format("Invalid data provided for command {0} revision {1}.", command, revision)
                Case &H6
                    Return String.Format("Internal error{2}Command: {0}; Revision: {1}", command, revision, Environment.NewLine)
                Case Else
                    Return String.Format("Unknown error 0x{0:X2} occured for RCP command {1}", code, command)
            End Select
        End Function
    End Class
End Namespace
