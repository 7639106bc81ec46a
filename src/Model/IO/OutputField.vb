' Models one configurable output of an IO board, whose output type is fixed at construction and
' whose name comes from that type. Duration, Latched and NormallyClosed are change-notified
' settings: each setter returns early on an unchanged value and otherwise raises OnPropertyChanged
' from the base class. AllowMomentary decides from the type alone whether a momentary pulse may be
' configured. A shared factory builds the full catalogue of selectable outputs, and GetName
' supplies the display text the public constructor uses.
Namespace Model.IO

    <DebuggerDisplay("{Name}@{Board}.{Position}")>
    Public Class OutputField
        Inherits IoFieldBase

        ''' <summary>
        ''' Set only in the constructor, so the capabilities reported by AllowMomentary and
        ''' IsMultiOutput never change for an instance.
        ''' </summary>
        Private ReadOnly _type As OutputFieldType

        Private _duration As TimeSpan
        Private _latched As Boolean
        Private _normallyClosed As Boolean

        Public Sub New(type As OutputFieldType)
            ' Names the field through GetName with index 0, so two plain fields of the same type
            ' get the same name.
            MyClass.New(GetName(type, 0), type)
        End Sub

        ''' <summary>
        ''' Lets derived types pass their own name instead of the one GetName returns.
        ''' </summary>
        Protected Sub New(name As String, type As OutputFieldType)
            MyBase.New(name)
            _type = type
        End Sub

        ''' <summary>
        ''' Always False for a plain field; derived types can override it to report more than one
        ''' output.
        ''' </summary>
        Public Overridable ReadOnly Property IsMultiOutput As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property Type As OutputFieldType
            Get
                Return _type
            End Get
        End Property

        ''' <summary>
        ''' Gets a value indicating whether this <see cref="OutputField"/> allows the configuration
        ''' of a momentary output.
        ''' </summary>
        ''' <value>
        ''' <c>true</c> if this instance allows momentary outputs; otherwise, <c>false</c>.
        ''' </value>
        Public ReadOnly Property AllowMomentary As Boolean
            Get
                ' Only the cycle-accept, cycle-reject, batch and operation-complete events return
                ' True. The active-state types, including every binary one, fall through to False.
                Select Case _type
                    Case OutputFieldType.OperationComplete,
                     OutputFieldType.ToolCycleAccept,
                     OutputFieldType.ToolCycleReject,
                     OutputFieldType.ToolBatch,
                     OutputFieldType.ParameterCycleAccept,
                     OutputFieldType.ParameterCycleReject,
                     OutputFieldType.ParameterBatch,
                     OutputFieldType.OperationCycleAccept,
                     OutputFieldType.OperationCycleReject,
                     OutputFieldType.OperationBatch
                        Return True
                    Case Else
                        Return False
                End Select
            End Get
        End Property

        Public Property Duration As TimeSpan
            Get
                Return _duration
            End Get

            Set(value As TimeSpan)
                ' The test uses the raw value, before clamping and rounding. A value that rounds
                ' to the current duration still raises the notification, although the stored value
                ' stays the same.
                If value = _duration Then Return

                ' Caps the duration at 60 seconds. For example, 75 s is stored as 60000 ms.
                If value.TotalSeconds > 60 Then
                    value = TimeSpan.FromSeconds(60)
                End If

                ' Rounds to a 10 ms step. CUInt rounds halves to even, so 1234 ms gives 1230, 1235
                ' ms gives 1240 and 1225 ms gives 1220. A value of -5 ms or less makes CUInt throw
                ' an OverflowException, and nothing is stored.
                _duration = TimeSpan.FromMilliseconds(CUInt(value.TotalMilliseconds / 10) * 10)

                OnPropertyChanged("Duration")
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets a value indicating whether this instance is latched.
        ''' </summary>
        ''' <value>
        '''   <c>true</c> if this instance is latched; otherwise, <c>false</c>.
        ''' </value>
        Public Property Latched As Boolean
            Get
                Return _latched
            End Get

            Set(value As Boolean)
                ' Returning on an unchanged value keeps listeners from getting notifications that
                ' change nothing.
                If value = _latched Then Return

                _latched = value
                OnPropertyChanged("Latched")
            End Set
        End Property


        Public Property NormallyClosed As Boolean
            Get
                Return _normallyClosed
            End Get

            Set(value As Boolean)
                ' Same early return as Latched, so the notification fires only on a real change.
                If value = _normallyClosed Then Return

                _normallyClosed = value
                OnPropertyChanged("NormallyClosed")
            End Set
        End Property

        ''' <summary>
        ''' Builds 772 entries in a fixed order: 3 binary fields, 5 single operation fields, 64 tool
        ''' fields, 400 parameter fields, and then 100 each for group, job and socket. The array is
        ''' built once per call. The indexed parts are deferred queries, so each enumeration of the
        ''' result creates new IndexedOutputField objects.
        ''' </summary>
        Public Shared Function GetAvailableOutputs() As IEnumerable(Of OutputField)
            ' the binary outputs, followed by the single outputs
            Dim outputs As OutputField() = {
                New BinaryOutputField(OutputFieldType.ParameterActiveBinary, 4),
                New BinaryOutputField(OutputFieldType.GroupActiveBinary, 4),
                New BinaryOutputField(OutputFieldType.JobActiveBinary, 4),
                New OutputField(OutputFieldType.QualifierSuspended),
                New OutputField(OutputFieldType.OperationComplete),
                New OutputField(OutputFieldType.OperationCycleAccept),
                New OutputField(OutputFieldType.OperationBatch),
                New OutputField(OutputFieldType.OperationCycleReject)
            }

            ' Indexes start at 1. Tools go up to 16 and the others up to 100. Tool and parameter
            ' entries are grouped by index, with four types in a row per index, for example Tool 1
            ' active, cycle, batch and reject before Tool 2.
            Return outputs.Concat(
                From i In Enumerable.Range(1, 16) From o In {
                New IndexedOutputField(OutputFieldType.ToolActive, i),
                New IndexedOutputField(OutputFieldType.ToolCycleAccept, i),
                New IndexedOutputField(OutputFieldType.ToolBatch, i),
                New IndexedOutputField(OutputFieldType.ToolCycleReject, i)
                } Select o).Concat(
                From i In Enumerable.Range(1, 100) From o In {
                New IndexedOutputField(OutputFieldType.ParameterActiveSingle, i),
                New IndexedOutputField(OutputFieldType.ParameterCycleAccept, i),
                New IndexedOutputField(OutputFieldType.ParameterBatch, i),
                New IndexedOutputField(OutputFieldType.ParameterCycleReject, i)
                } Select o).Concat(
                From i In Enumerable.Range(1, 100) Select New IndexedOutputField(OutputFieldType.GroupActiveSingle, i)).Concat(
                From i In Enumerable.Range(1, 100) Select New IndexedOutputField(OutputFieldType.JobActiveSingle, i)).Concat(
                From i In Enumerable.Range(1, 100) Select New IndexedOutputField(OutputFieldType.SocketActive, i))
        End Function

        ''' <summary>
        ''' Maps each listed type to fixed display text. Any other value becomes its underlying
        ''' number in four hex digits, so an undefined value of 42 gives "Unknown output 002A".
        ''' </summary>
        Friend Shared Function GetName(type As OutputFieldType, index As Integer) As String
            Select Case type
                Case OutputFieldType.ParameterActiveSingle : Return "Parameter active"
                Case OutputFieldType.GroupActiveSingle : Return "Group active"
                Case OutputFieldType.JobActiveSingle : Return "Job active"
                Case OutputFieldType.ParameterActiveBinary : Return "Parameter active (binary)"
                Case OutputFieldType.GroupActiveBinary : Return "Group active (binary)"
                Case OutputFieldType.JobActiveBinary : Return "Job active (binary)"
                Case OutputFieldType.ItemActive : Return "Item active"
                Case OutputFieldType.ItemActiveType : Return "Item active type"
                Case OutputFieldType.ToolActive : Return "Tool active"
                Case OutputFieldType.SocketActive : Return "Socket active"
                Case OutputFieldType.QualifierSuspended : Return "Qualifier Suspended"
                Case OutputFieldType.OperationComplete : Return "Operation Complete"
                Case OutputFieldType.ToolCycleAccept : Return "Tool cycle"
                Case OutputFieldType.ToolCycleReject : Return "Tool reject"
                Case OutputFieldType.ToolBatch : Return "Tool batch"
                Case OutputFieldType.ParameterCycleAccept : Return "Parameter cycle"
                Case OutputFieldType.ParameterCycleReject : Return "Parameter reject"
                Case OutputFieldType.ParameterBatch : Return "Parameter batch"
                Case OutputFieldType.OperationCycleAccept : Return "Cycle"
                Case OutputFieldType.OperationCycleReject : Return "Reject"
                Case OutputFieldType.OperationBatch : Return "Batch"
                Case OutputFieldType.ToolActiveBinary : Return "Tool active (binary)"
                Case OutputFieldType.SocketActiveBinary : Return "Socket active (binary)"
                Case OutputFieldType.AcopControlled : Return "ACOP Controlled"
                Case Else
                    Return String.Format("Unknown output {0:X4}", CUShort(type))
            End Select
        End Function
    End Class
End Namespace
