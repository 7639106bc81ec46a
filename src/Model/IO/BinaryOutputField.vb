' Output field spanning more than one output. NumberOfOutputs is kept above 1 and also serves as
' Size, and IsMultiOutput is always true. Offset has no range check here; Writer packs only its
' low seven bits, and only for the socket- and tool-active binary types.
Imports System.Diagnostics

Namespace Model.IO

<DebuggerDisplay("{Name}:{NumberOfOutputs}@{Board}.{Position}")>
Public NotInheritable Class BinaryOutputField
    Inherits OutputField

    Private _numberOfOutputs As Integer
    Private _offset As Integer

    Public Sub New(type As OutputFieldType, numberOfOutputs As Integer)
        MyBase.New(type)

        ' The constructor and the setter apply the same rule, so no instance ever has fewer than 2
        ' outputs.
        If numberOfOutputs <= 1 Then
            Throw New ArgumentOutOfRangeException("numberOfOutputs", "Number of outputs must be greater than 1.")
        End If

        _numberOfOutputs = numberOfOutputs
    End Sub

    Public Overrides ReadOnly Property Size() As Integer
        Get
            Return NumberOfOutputs
        End Get
    End Property

    Public Overrides ReadOnly Property IsMultiOutput() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Property NumberOfOutputs() As Integer
        Get
            Return _numberOfOutputs
        End Get
        Set(value As Integer)
            If value <= 1 Then
                Throw New ArgumentOutOfRangeException("value", "Number of outputs must be greater than 1.")
            End If

            If value <> _numberOfOutputs Then
                _numberOfOutputs = value
                OnPropertyChanged("NumberOfOutputs")
                ' Size mirrors NumberOfOutputs, so both change notifications are raised, and only
                ' for a real change.
                OnPropertyChanged("Size")
            End If
        End Set
    End Property

    Public Property Offset() As Integer
        Get
            Return _offset
        End Get
        Set(value As Integer)
            If value <> _offset Then
                _offset = value
                OnPropertyChanged("Offset")
            End If
        End Set
    End Property

End Class

End Namespace
