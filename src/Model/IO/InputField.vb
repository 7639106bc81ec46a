Imports System.Diagnostics

Namespace Model.IO

''' <summary>
''' A single-pin input. Derived classes add a width or an index to it.
''' </summary>
<DebuggerDisplay("{Name}@{Board}.{Position}")>
Public Class InputField
    Inherits IoFieldBase

    ''' <summary>
    ''' Set once by the constructor and never changed afterwards, so Type has no setter and raises
    ''' no change notification.
    ''' </summary>
    Private ReadOnly _type As InputFieldType
    ''' <summary>
    ''' These three fields start at TimeSpan.Zero, TimeSpan.Zero and False until a setter changes
    ''' them.
    ''' </summary>
    Private _minActiveTime As TimeSpan
    Private _minInactiveTime As TimeSpan
    Private _activeLow As Boolean

    ''' <summary>
    ''' GetName ignores the index, so passing 0 has no effect on the name.
    ''' </summary>
    Public Sub New(type As InputFieldType)
        ' Builds a plain single input whose name comes only from its type, so every InputField
        ' made from the same type gets the same name.
        Me.New(InputField.GetName(type, 0), type)
    End Sub

    ''' <summary>
    ''' Protected, so only this class and derived classes can pass a name that GetName did not
    ''' produce.
    ''' </summary>
    Protected Sub New(name As String, type As InputFieldType)
        MyBase.New(name)
        _type = type
    End Sub

    ''' <summary>
    ''' This base returns False, and derived classes may override it.
    ''' </summary>
    Public Overridable ReadOnly Property IsMultiInput() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property Type() As InputFieldType
        Get
            Return _type
        End Get
    End Property

    ''' <summary>
    ''' Writer stores this in 10 ms units, so finer values are rounded.
    ''' </summary>
    Public Property MinActiveTime() As TimeSpan
        Get
            Return _minActiveTime
        End Get
        Set(value As TimeSpan)
            ' The notification is raised only when the value really changes, so setting the same
            ' value twice fires one event at most. OnPropertyChanged receives the property name as
            ' a plain string, so renaming the property means changing this string by hand.
            If Not value = _minActiveTime Then
                _minActiveTime = value
                OnPropertyChanged("MinActiveTime")
            End If
        End Set
    End Property

    Public Property MinInactiveTime() As TimeSpan
        Get
            Return _minInactiveTime
        End Get
        Set(value As TimeSpan)
            ' Like MinActiveTime, this compares before assigning, so setting an equal value raises
            ' nothing.
            If Not value = _minInactiveTime Then
                _minInactiveTime = value
                OnPropertyChanged("MinInactiveTime")
            End If
        End Set
    End Property

    Public Property ActiveLow() As Boolean
        Get
            Return _activeLow
        End Get
        Set(value As Boolean)
            ' Raises ActiveLow only on an actual flip between True and False.
            If value <> _activeLow Then
                _activeLow = value
                OnPropertyChanged("ActiveLow")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Catalogue of every selectable input: 17 single entries plus 448 indexed ones, 465 in all.
    ''' The Concat/Select chain is deferred, so each enumeration creates new field instances.
    ''' </summary>
    Public Shared Function GetAvailableInputs() As IEnumerable(Of InputField)
        ' Four pins stay within the 3-bit width that Writer keeps when a binary field also carries
        ' an offset.
        Const BinaryWidth = 4

        ' The 17 objects in this array are made once per call and come back again on every
        ' enumeration of the result; only the indexed fields in the Select lambdas are rebuilt
        ' each time. Order is fixed by the Concat chain. For example, Select Parameter index 1 is
        ' the 34th element, after the 17 singles and the 16 Suspend Tool entries.
        Dim singleInputs As InputField() = {
            New BinaryInputField(InputFieldType.SelectParameterBinary, BinaryWidth),
            New BinaryInputField(InputFieldType.SelectGroupBinary, BinaryWidth),
            New BinaryInputField(InputFieldType.SelectJobBinary, BinaryWidth),
            New InputField(InputFieldType.StopOperation),
            New InputField(InputFieldType.SuspendQualifier),
            New InputField(InputFieldType.BatchReset),
            New InputField(InputFieldType.OperationReset),
            New InputField(InputFieldType.ClearVin),
            New InputField(InputFieldType.ClearIdPart2),
            New InputField(InputFieldType.ClearIdPart3),
            New InputField(InputFieldType.ClearIdPart4),
            New InputField(InputFieldType.ClearAllIdentifiers),
            New InputField(InputFieldType.BypassVin),
            New InputField(InputFieldType.DeactivateLatchedOutputs),
            New BinaryInputField(InputFieldType.VerifyToolBinary, BinaryWidth),
            New BinaryInputField(InputFieldType.VerifySocketBinary, BinaryWidth),
            New InputField(InputFieldType.NextJobStep)
        }

        ' Indexed ranges start at 1. Tool Accept and Tool Reject use 1 to 8.
        Return singleInputs.
            Concat(Enumerable.Range(1, 16).Select(Function(i) New IndexedInputField(InputFieldType.SuspendTool, i))).
            Concat(Enumerable.Range(1, 100).Select(Function(i) New IndexedInputField(InputFieldType.SelectParameterSingle, i))).
            Concat(Enumerable.Range(1, 100).Select(Function(i) New IndexedInputField(InputFieldType.SelectGroupSingle, i))).
            Concat(Enumerable.Range(1, 100).Select(Function(i) New IndexedInputField(InputFieldType.SelectJobSingle, i))).
            Concat(Enumerable.Range(1, 16).Select(Function(i) New IndexedInputField(InputFieldType.VerifyTool, i))).
            Concat(Enumerable.Range(1, 100).Select(Function(i) New IndexedInputField(InputFieldType.VerifySocket, i))).
            Concat(Enumerable.Range(1, 8).Select(Function(i) New IndexedInputField(InputFieldType.ToolAccept, i))).
            Concat(Enumerable.Range(1, 8).Select(Function(i) New IndexedInputField(InputFieldType.ToolReject, i)))
    End Function

    ''' <summary>
    ''' The index is not used, and any type not listed is named by its value in four hex digits,
    ''' such as "Unknown input 002A".
    ''' </summary>
    Protected Shared Function GetName(type As InputFieldType, index As Integer) As String
        ' Every branch returns at once, so the order of the cases does not affect the result. The
        ' single, binary and indexed variants of a function get different texts here, but all the
        ' indexed entries of one type share a single name.
        Select Case type
            Case InputFieldType.SelectParameterSingle : Return "Select Parameter"
            Case InputFieldType.SelectGroupSingle : Return "Select Group"
            Case InputFieldType.SelectJobSingle : Return "Select Job"
            Case InputFieldType.SelectParameterBinary : Return "Select Parameter (binary)"
            Case InputFieldType.SelectGroupBinary : Return "Select Group (binary)"
            Case InputFieldType.SelectJobBinary : Return "Select Job (binary)"
            ' Select Item, Select Item type, Bypass Verify and ACOP Monitored have names here, but
            ' GetAvailableInputs creates none of them. They are named only when an InputField of
            ' that type is built elsewhere.
            Case InputFieldType.SelectItem : Return "Select Item"
            Case InputFieldType.SelectItemType : Return "Select Item type"
            Case InputFieldType.StopOperation : Return "Stop Operation"
            Case InputFieldType.SuspendQualifier : Return "Suspend Qualifier"
            Case InputFieldType.BatchReset : Return "Batch Reset"
            Case InputFieldType.OperationReset : Return "Operation Reset"
            Case InputFieldType.ClearVin : Return "Clear VIN"
            Case InputFieldType.ClearIdPart2 : Return "Clear ID Part 2"
            Case InputFieldType.ClearIdPart3 : Return "Clear ID Part 3"
            Case InputFieldType.ClearIdPart4 : Return "Clear ID Part 4"
            Case InputFieldType.ClearAllIdentifiers : Return "Clear all identifiers"
            Case InputFieldType.BypassVin : Return "Bypass VIN"
            Case InputFieldType.DeactivateLatchedOutputs : Return "Deactivate latched outputs"
            Case InputFieldType.BypassVerify : Return "Bypass Verify inputs"
            Case InputFieldType.NextJobStep : Return "Go to next job step"
            Case InputFieldType.VerifyTool : Return "Verify Tool"
            Case InputFieldType.VerifySocket : Return "Verify Socket"
            Case InputFieldType.SuspendTool : Return "Suspend Tool"
            Case InputFieldType.VerifyToolBinary : Return "Verify Tool (binary)"
            Case InputFieldType.VerifySocketBinary : Return "Verify Socket (binary)"
            Case InputFieldType.ToolAccept : Return "Tool Accept"
            Case InputFieldType.ToolReject : Return "Tool Reject"
            Case InputFieldType.AcopMonitored : Return "ACOP Monitored"
            Case Else
                ' X4 pads to at least four hex digits and does not cut longer values. A value of
                ' &H12345 gives "Unknown input 12345", and a value of 5 gives "Unknown input
                ' 0005".
                Return String.Format("Unknown input {0:X4}", CUInt(type))
        End Select
    End Function

End Class

End Namespace
