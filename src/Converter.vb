' Two one-way WPF value converters used by IO bindings. The first reads the Type of an IoViewModel
' to decide whether its Code is an input or an output field type, then maps that enumeration value
' to Visible or Hidden. The second rewrites a bound label by swapping the word "Qualifier" for
' "Interface". Neither converter supports writing a value back to the source.
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Returns <see cref="Visibility.Visible"/> depending on the <see cref="Model.IO.OutputFieldType"/> or <see cref="Model.IO.InputFieldType"/> in the <see cref="ViewModel.IoViewModel"/>.
''' <see cref="Visibility.Hidden"/> if no visibility is defined by the respective enumeration value (no answer or selection possible).
''' </summary>
Public NotInheritable Class IoOperatorVisibilityConverter
    Implements IValueConverter

    ''' <inheritdoc />
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Any value that is not an IoViewModel returns UnsetValue, so WPF uses the binding's
        ' fallback value instead of choosing a visibility here.
        Dim ioItem = TryCast(value, ViewModel.IoViewModel)
        If ioItem Is Nothing Then Return DependencyProperty.UnsetValue
        Dim interfaceUsed As Boolean
        ' Code holds one number for both directions, and Type decides which enumeration it is read
        ' as; any Type other than Input is read as an output field type.
        If ioItem.Type = ViewModel.IoType.Input Then
            interfaceUsed = UsesInterface(CType(ioItem.Code, Model.IO.InputFieldType))
        Else
            interfaceUsed = UsesInterface(CType(ioItem.Code, Model.IO.OutputFieldType))
        End If
        ' Hidden, not Collapsed, keeps the element's layout space, so neighbouring controls do not
        ' shift when it disappears.
        Return If(interfaceUsed, Visibility.Visible, Visibility.Hidden)
    End Function

    ''' <summary>
    ''' The explicit False group and Case Else give the same result, so a new input field type stays
    ''' hidden until it is added to the True group.
    ''' </summary>
    Private Shared Function UsesInterface(ByVal input As Model.IO.InputFieldType) As Boolean
        Select Case input
            Case Model.IO.InputFieldType.ClearAllIdentifiers,
Model.IO.InputFieldType.ClearIdPart2,
Model.IO.InputFieldType.ClearIdPart3,
Model.IO.InputFieldType.ClearIdPart4,
Model.IO.InputFieldType.ClearVin,
Model.IO.InputFieldType.BatchReset,
Model.IO.InputFieldType.OperationReset,
Model.IO.InputFieldType.NextJobStep,
Model.IO.InputFieldType.SelectParameterBinary,
Model.IO.InputFieldType.SelectJobBinary,
Model.IO.InputFieldType.SelectItem,
Model.IO.InputFieldType.SelectItemType,
Model.IO.InputFieldType.SelectParameterSingle,
Model.IO.InputFieldType.SelectJobSingle,
Model.IO.InputFieldType.VerifySocket,
Model.IO.InputFieldType.VerifyToolBinary,
Model.IO.InputFieldType.VerifySocketBinary,
Model.IO.InputFieldType.StopOperation,
Model.IO.InputFieldType.SuspendQualifier
                Return True
            Case Model.IO.InputFieldType.ToolReject,
Model.IO.InputFieldType.ToolAccept,
Model.IO.InputFieldType.BypassVerify,
Model.IO.InputFieldType.SuspendTool,
Model.IO.InputFieldType.VerifyTool,
Model.IO.InputFieldType.DeactivateLatchedOutputs,
Model.IO.InputFieldType.BypassVin
                Return False
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' The output rule matches the input rule: only the listed values are visible, and the
    ''' tool-related values and any unlisted value are hidden.
    ''' </summary>
    Private Shared Function UsesInterface(ByVal output As Model.IO.OutputFieldType) As Boolean
        Select Case output
            Case Model.IO.OutputFieldType.ParameterCycleAccept,
Model.IO.OutputFieldType.ParameterCycleReject,
Model.IO.OutputFieldType.OperationCycleAccept,
Model.IO.OutputFieldType.OperationCycleReject,
Model.IO.OutputFieldType.ToolActiveBinary,
Model.IO.OutputFieldType.SocketActiveBinary,
Model.IO.OutputFieldType.ParameterActiveSingle,
Model.IO.OutputFieldType.ParameterActiveBinary,
Model.IO.OutputFieldType.JobActiveSingle,
Model.IO.OutputFieldType.JobActiveBinary,
Model.IO.OutputFieldType.ItemActiveType,
Model.IO.OutputFieldType.ItemActive,
Model.IO.OutputFieldType.SocketActive,
Model.IO.OutputFieldType.QualifierSuspended,
Model.IO.OutputFieldType.OperationComplete,
Model.IO.OutputFieldType.ParameterBatch,
Model.IO.OutputFieldType.OperationBatch
                Return True
            Case Model.IO.OutputFieldType.ToolCycleReject,
Model.IO.OutputFieldType.ToolCycleAccept,
Model.IO.OutputFieldType.ToolBatch,
Model.IO.OutputFieldType.ToolActive
                Return False
            Case Else
                Return False
        End Select
    End Function

    ''' <inheritdoc />
    ''' <exception cref="NotSupportedException">This method always throws, because no back conversion is supported.</exception>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' The binding is one-way, so WPF must never ask for a value to be written back.
        Throw New NotSupportedException("Cannot convert back")
    End Function
End Class

''' <summary>
''' Declared as string to string, but Convert accepts any object and works on its ToString text.
''' </summary>
<ValueConversion(GetType(String), GetType(String))>
Public NotInheritable Class QualifierInterfaceConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Nothing becomes an empty string, so the target shows blank text instead of the binding's
        ' fallback.
        If value Is Nothing Then Return String.Empty
        ' Replace is case-sensitive and changes every match, so "Suspend Qualifier" becomes
        ' "Suspend Interface", while "qualifier" is left as it is.
        Return value.ToString().Replace("Qualifier", "Interface")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' The label text is display-only, so writing it back is not supported.
        Throw New NotSupportedException("Cannot convert back")
    End Function
End Class
