' Holds the input and output field view models of one I/O board, identified by a number.
Imports System.Collections.ObjectModel
Imports WELVANEX.Configurator.Model.IO

Namespace ViewModel
	Friend NotInheritable Class BoardViewModel
		Inherits ViewModelBase

		Private ReadOnly _number As Integer
		Private ReadOnly _items As New ObservableCollection(Of IoViewModel)()

		Public Sub New(number As Integer)
			_number = number
		End Sub

		Public ReadOnly Property Number As Integer
			Get
				Return _number
			End Get
		End Property

		Public ReadOnly Property Items As ObservableCollection(Of IoViewModel)
			Get
				Return _items
			End Get
		End Property

		''' <summary>
		''' Each field is wrapped in an IoViewModel that is handed this board, and the observable
		''' collection notifies bound views of each addition.
		''' </summary>
		Public Sub AddItem([field] As InputField)
			_items.Add(New IoViewModel(Me, [field]))
		End Sub

		Public Sub AddItem([field] As OutputField)
			_items.Add(New IoViewModel(Me, [field]))
		End Sub

		Public Overrides Function ToString() As String
			' Number 0 is labelled as the internal board; any other number, for example 3, gives
			' "External I/O Address 3".
			If _number = 0 Then
				Return "Internal I/O"
			Else
				Return String.Format("External I/O Address {0}", _number)
			End If
		End Function
	End Class
End Namespace
