' Turns a torque stored in Nm into its value in the unit named by a second bound value, for a WPF
' multi-binding. Input that cannot be cast yields DependencyProperty.UnsetValue, so the binding
' falls back instead of failing.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports WELVANEX.Configurator.Model

''' <summary>
''' Auf- and Abrundungsverluste vermeiden, indem das Drehmoment in der bevorzugten Einheit anstatt in Nm (Newtonmeter) angegeben wird.
''' </summary>
Friend NotInheritable Class TorqueUnitConverter
	Implements IMultiValueConverter


	Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
		' The binding must supply exactly two values: the torque in Nm first, then the target unit
		' code.
		If values Is Nothing OrElse values.Length <> 2 Then
			Return DependencyProperty.UnsetValue
		End If

		Dim torque As Decimal
		Dim targetUnit As TorqueUnit
		Try
			torque = CDec(values(0))
			targetUnit = CType(CByte(values(1)), TorqueUnit)
		Catch ex As InvalidCastException
			Return DependencyProperty.UnsetValue
		End Try

		Return ParameterInfo.TorqueBattery.ConvertTorqueUnit(torque, TorqueUnit.Nm, targetUnit)
	End Function

	Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
		Throw New NotImplementedException("Cannot convert back.")
	End Function
End Class
