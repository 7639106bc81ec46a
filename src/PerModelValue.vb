' Picks one of seven values by a tool model string, for direct use or from WPF bindings.
' PerModelConverter exposes the seven values as settable properties and accepts a Tool or a model
' string. It builds a PerModelValue from its current properties on each conversion, so later
' property changes apply on the next conversion. PerModelValue chooses by the first and third
' characters of the model.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public NotInheritable Class PerModelConverter
	Implements IValueConverter

	Private _mh1 As Object
	Private _mh2 As Object
	Private _mh3 As Object
	Private _mh4 As Object
	Private _nh1 As Object
	Private _nh2 As Object
	Private _other As Object

	Public Property MH1 As Object
		Get
			Return _mh1
		End Get
		Set
			_mh1 = Value
		End Set
	End Property

	Public Property MH2 As Object
		Get
			Return _mh2
		End Get
		Set
			_mh2 = Value
		End Set
	End Property

	Public Property MH3 As Object
		Get
			Return _mh3
		End Get
		Set
			_mh3 = Value
		End Set
	End Property

	Public Property MH4 As Object
		Get
			Return _mh4
		End Get
		Set
			_mh4 = Value
		End Set
	End Property

	Public Property NH1 As Object
		Get
			Return _nh1
		End Get
		Set
			_nh1 = Value
		End Set
	End Property

	Public Property NH2 As Object
		Get
			Return _nh2
		End Get
		Set
			_nh2 = Value
		End Set
	End Property

	Public Property Other As Object
		Get
			Return _other
		End Get
		Set
			_other = Value
		End Set
	End Property

	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
		Dim tool = TryCast(value, Model.Tool)
		If tool IsNot Nothing Then Return GetValueFor(tool.Model)
		Dim modelName = TryCast(value, String)
		If modelName IsNot Nothing Then Return GetValueFor(modelName)
		' Anything else, including Nothing, returns UnsetValue so WPF treats the binding as having
		' no value and uses its fallback.
		Return DependencyProperty.UnsetValue
	End Function

	Private Function GetValueFor(model As String) As Object
		Dim pmv As New PerModelValue(Of Object)(_mh1, _mh2, _mh3, _mh4, _nh1, _nh2, _other)
		Return pmv.GetValueFor(model)
	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		' Conversion is one-way; a two-way binding using this converter throws when it writes
		' back.
		Throw New NotSupportedException("Cannot convert back")
	End Function
End Class

Public Class PerModelValue(Of T)
	Private ReadOnly _mh1 As T
	Private ReadOnly _mh2 As T
	Private ReadOnly _mh3 As T
	Private ReadOnly _mh4 As T
	Private ReadOnly _nh1 As T
	Private ReadOnly _nh2 As T
	Private ReadOnly _other As T

	''' <summary>
	''' Shorter form: the first value serves MH1 and MH3, the second MH2 and MH4, the third both NH
	''' values.
	''' </summary>
	Public Sub New(mh1_3 As T, mh2_4 As T, nh1_2 As T, other As T)
		_mh1 = mh1_3
		_mh2 = mh2_4
		_mh3 = mh1_3
		_mh4 = mh2_4
		_nh1 = nh1_2
		_nh2 = nh1_2
		_other = other
	End Sub

	Public Sub New(mh1 As T, mh2 As T, mh3 As T, mh4 As T, nh1 As T, nh2 As T, other As T)
		_mh1 = mh1
		_mh2 = mh2
		_mh3 = mh3
		_mh4 = mh4
		_nh1 = nh1
		_nh2 = nh2
		_other = other
	End Sub

	Public Function GetValueFor(model As String) As T
		' Strings shorter than 3 characters can't be indexed at position 2, so they get the
		' fallback value.
		If String.IsNullOrEmpty(model) OrElse model.Length < 3 Then Return _other
		' Only characters 0 and 2 are read: MH3 and MX3 both give the MH3 value and NH2 gives the
		' NH2 value, while MH5 or NH3 fall through to Other.
		Select Case model(0)
			Case "M"
				Select Case model(2)
					Case "1" : Return _mh1
					Case "2" : Return _mh2
					Case "3" : Return _mh3
					Case "4" : Return _mh4
				End Select
			Case "N"
				Select Case model(2)
					Case "1" : Return _nh1
					Case "2" : Return _nh2
				End Select
		End Select
		Return _other
	End Function
End Class
