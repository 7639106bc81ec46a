' Input field identified by a non-negative index, whose name is built once from the type and index
' at construction.
Imports System.Diagnostics

Namespace Model.IO

<DebuggerDisplay("{Name}:{Index}@{Board}.{Position}")>
Public NotInheritable Class IndexedInputField
    Inherits InputField

    Private _index As Integer

    Public Sub New(type As InputFieldType, index As Integer)
        MyBase.New(InputField.GetName(type, index), type)

        If index < 0 Then
            Throw New ArgumentOutOfRangeException("index", "Index cannot be negative.")
        End If

        _index = index
    End Sub

    Public Property Index() As Integer
        Get
            Return _index
        End Get
        Set(value As Integer)
            ' Unlike the constructor, this accepts any value, raises the notification even when
            ' the value is unchanged, and leaves the name as it was built.
            _index = value
            OnPropertyChanged("Index")
        End Set
    End Property

End Class

End Namespace
