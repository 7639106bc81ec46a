Imports System.Globalization
Imports System.Runtime.Serialization

Namespace RCP
    ''' <summary>
    ''' Describes an Open Protocol error.
    ''' </summary>
    ''' <seealso cref="Exception" />
    <Serializable>
    Public NotInheritable Class AcopException
        Inherits Exception

        ''' <summary>
        ''' Initializes a new instance of the <see cref="AcopException"/> class.
        ''' </summary>
        ''' <param name="errorCode">The Open Protocol error code.</param>
        Public Sub New(errorCode As Byte)
            ' A MID of 0 means the command that caused the error is unknown.
            Me.New(errorCode, 0)
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="AcopException"/> class.
        ''' </summary>
        ''' <param name="errorCode">The Open Protocol error code.</param>
        ''' <param name="commandMid">The MID of the command that caused the error.</param>
        Public Sub New(errorCode As Byte, commandMid As Integer)
            ' The message carries only the error code, e.g. code 5 gives "Open Protocol error
            ' (5)". The MID is available only through CommandMID.
            MyBase.New(GetDefaultMessage(errorCode))
            _errorCode = errorCode
            _commandMid = commandMid
        End Sub

        ''' <summary>
        ''' Deserializes this exception.
        ''' </summary>
        ''' <param name="info">The serialization info.</param>
        ''' <param name="context">The streaming context.</param>
        Private Sub New(info As SerializationInfo, context As StreamingContext)
            ' The serializer calls this private constructor through reflection when the exception
            ' is deserialized.
            MyBase.New(info, context)

            ' Read serialized values.
            _errorCode = info.GetByte("ErrorCode")
            ' These key names must match those written in GetObjectData exactly. Renaming either
            ' side breaks deserialization of existing data.
            _commandMid = info.GetInt32("CommandMID")
        End Sub

        ''' <summary>
        ''' Gets the Open Protocol error code.
        ''' </summary>
        Public ReadOnly Property ErrorCode As Byte

        ''' <summary>
        ''' Gets the MID of the command that caused the error, or 0 if the MID is unknown.
        ''' </summary>
        Public ReadOnly Property CommandMID As Integer

        ''' <summary>
        ''' Sets the System.Runtime.Serialization.SerializationInfo with information about the exception.
        ''' </summary>
        ''' <param name="info">The <see cref="SerializationInfo" /> that holds the serialized object data about the
        ''' exception being thrown.</param>
        ''' <param name="context">The <see cref="StreamingContext" /> that contains contextual information about the
        ''' source or destination.</param>
        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            ' Save the error code and MID.
            MyBase.GetObjectData(info, context)
            ' The base data is written first, then the two extra values under the keys the
            ' deserializing constructor reads.
            info.AddValue("ErrorCode", _errorCode)
            info.AddValue("CommandMID", _commandMid)
        End Sub

        ''' <summary>
        ''' Get the default message for an error code.
        ''' </summary>
        ''' <param name="errorCode">An Open Protocol error code.</param>
        ''' <returns>The default message for the error code.</returns>
        Private Shared Function GetDefaultMessage(errorCode As Byte) As String
            Return String.Format(CultureInfo.InvariantCulture, "Open Protocol error ({0})", errorCode)
        End Function
    End Class
End Namespace
