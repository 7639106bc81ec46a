' Chooses the XAML data template for a parameter info by its runtime type, returning whichever
' template property matches that type.
Imports System.Windows
Imports System.Windows.Controls

Friend NotInheritable Class ParameterInfoTemplateSelector
    Inherits DataTemplateSelector

    Public Property BatteryTemplate As DataTemplate

    Public Property SmartBatteryTemplate As DataTemplate

    Public Property InputTemplate As DataTemplate

    Public Property NoneTemplate As DataTemplate

    Public Property TorqueBatteryTemplate As DataTemplate

    Public Property HstTemplate As DataTemplate

    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
        ' The tests run in this order and the first match wins. A Nothing item, or any other type,
        ' falls through to the base selector, and a matching property left unset yields Nothing.
        If TypeOf item Is Model.ParameterInfo.Battery Then
            Return BatteryTemplate
        ElseIf TypeOf item Is Model.ParameterInfo.SmartBattery Then
            Return SmartBatteryTemplate
        ElseIf TypeOf item Is Model.ParameterInfo.Input Then
            Return InputTemplate
        ElseIf TypeOf item Is Model.ParameterInfo.None Then
            Return NoneTemplate
        ElseIf TypeOf item Is Model.ParameterInfo.TorqueBattery Then
            Return TorqueBatteryTemplate
        ElseIf TypeOf item Is Model.ParameterInfo.HST Then
            Return HstTemplate
        Else
            Return MyBase.SelectTemplate(item, container)
        End If
    End Function

End Class
