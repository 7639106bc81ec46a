' Adds a fixed number and a length-checked name to ModelBase, and requires derived models to
' define validity and a reset to defaults.
Namespace Model
Public MustInherit Class NamedModelBase
	Inherits ModelBase

	Public MustOverride ReadOnly Property IsValid As Boolean
	Public MustOverride Sub Reset()

	Protected Sub New(number As Integer)
		_number = number
	End Sub

	Public ReadOnly Property Number As Integer
		Get
			Return _number
		End Get
	End Property

	Public Property Name As String
		Get
			Return _name
		End Get
		Set(value As String)
			' The null and length checks run only when the value differs, so assigning Nothing
			' while the name is still Nothing passes as a no-op.
			If Not String.Equals(value, _name, StringComparison.Ordinal) Then
				If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
				If value.Length > 25 Then Throw New ArgumentException("Name cannot be more than 25 characters.", NameOf(value))
				_name = value
				OnPropertyChanged(NameOf(Name))
			End If
		End Set
	End Property

	''' <summary>
	''' Copies only the name, because the number is read-only and stays with each instance.
	''' </summary>
	Protected Sub CopyTo(other As NamedModelBase)
		other.Name = Name
	End Sub

	Public Shared Function NumberIfNotNull(item As NamedModelBase) As Integer
		If item Is Nothing Then Return 0 Else Return item.Number
	End Function

	Private ReadOnly _number As Integer
	Private _name As String
End Class
End Namespace
