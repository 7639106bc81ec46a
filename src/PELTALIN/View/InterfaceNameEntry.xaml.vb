' Code-behind for a WPF control that exposes a bindable collection of strings as a dependency
' property. Apart from that property it only loads its markup.
Imports System.Collections.ObjectModel
Imports System.Windows

Namespace PELTALIN.View
Partial Friend Class InterfaceNameEntry
	''' <summary>
	''' The default is Nothing, so each instance starts without a collection until a binding or
	''' caller supplies one. The CLR property below only forwards to GetValue and SetValue.
	''' </summary>
	Public Shared ReadOnly NamesProperty As DependencyProperty = DependencyProperty.Register(NameOf(Names), GetType(ObservableCollection(Of String)), GetType(InterfaceNameEntry), New PropertyMetadata(Nothing))

	Public Property Names As ObservableCollection(Of String)
		Get '---------------------------------------------------------------------------------------
			Return DirectCast(GetValue(NamesProperty), ObservableCollection(Of String))
		End Get
		Set(value As ObservableCollection(Of String))
'---------------------------------------------------------------------------------------
			SetValue(NamesProperty, value)
		End Set
	End Property

	Public Sub New() '-------------------------------------------------------------------------------------------------------------
		InitializeComponent()
		End Sub

End Class
End Namespace
