' Input field spanning more than one input. NumberOfInputs is kept above 1 and also serves as
' Size, and IsMultiInput is always true. Offset has no range check here; Writer packs only its low
' seven bits, and only for the verify-binary types.
Imports System.Diagnostics

Namespace Model.IO

<DebuggerDisplay("{Name}:{NumberOfInputs}@{Board}.{Position}")>
Public NotInheritable Class BinaryInputField
    Inherits InputField

    Private _numberOfInputs As Integer
    Private _offset As Integer

    Public Sub New(type As InputFieldType, numberOfInputs As Integer)
        MyBase.New(type)

        ' A width of 1 or less is rejected both here and in the setter, so every instance spans at
        ' least 2 inputs.
        If numberOfInputs <= 1 Then
            Throw New ArgumentOutOfRangeException("numberOfInputs", "Number of inputs must be greater than 1.")
        End If

        _numberOfInputs = numberOfInputs
    End Sub

    Public Overrides ReadOnly Property Size() As Integer
        Get
            Return NumberOfInputs
        End Get
    End Property

    Public Overrides ReadOnly Property IsMultiInput() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Property NumberOfInputs() As Integer
        Get
            Return _numberOfInputs
        End Get
        Set(value As Integer)
            If value <= 1 Then
                Throw New ArgumentOutOfRangeException("value", "Number of inputs must be greater than 1.")
            End If

            If value <> _numberOfInputs Then
                _numberOfInputs = value
                OnPropertyChanged("NumberOfInputs")
                ' Size derives from NumberOfInputs, so listeners bound to Size are notified too;
                ' nothing is raised when the value is unchanged.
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
