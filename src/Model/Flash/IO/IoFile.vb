' In-memory form of an I/O configuration: a list of I/O devices plus the input and output field
' mappings. The reader fills the three collections after using the empty constructor. The other
' constructor derives the device list from the boards its fields use.
Imports System.Collections.ObjectModel
Imports WELVANEX.Configurator.Model.IO

Namespace Model.Flash.IO
Public NotInheritable Class IoFile

    Private ReadOnly _devices As New Collection(Of IoDevice)
    Private ReadOnly _inputs As New Collection(Of InputField)
    Private ReadOnly _outputs As New Collection(Of OutputField)

    ''' <summary>
    ''' Leaves all three collections empty for the caller to fill.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(inputs As IEnumerable(Of InputField), outputs As IEnumerable(Of OutputField))
        If (inputs Is Nothing) Then Throw New ArgumentNullException("inputs")
        If (outputs Is Nothing) Then Throw New ArgumentNullException("outputs")
        For Each i As InputField In inputs
            _inputs.Add(i)
        Next i
        For Each o As OutputField In outputs
            _outputs.Add(o)
        Next o
        If (_inputs.Count > 0 OrElse _outputs.Count > 0) Then
            ' The highest board number across all fields sets the device count. Board 0 gets an
            ' 8-input, 12-output device and each board from 1 to the maximum gets a 16 by 16 one,
            ' so a maximum board of 2 yields three devices.
            Dim maxBoard As Integer = inputs.Select(Function(i) i.Board).Concat(outputs.Select(Function(o) o.Board)).Max()
            _devices.Add(New IoDevice(8, 12))
            For i As Integer = 1 To maxBoard
                _devices.Add(New IoDevice(16, 16))
            Next i
        End If
    End Sub

    Public ReadOnly Property Devices As Collection(Of IoDevice)
        Get
            Return _devices
        End Get
    End Property

    Public ReadOnly Property Inputs As Collection(Of InputField)
        Get
            Return _inputs
        End Get
    End Property

    Public ReadOnly Property Outputs As Collection(Of OutputField)
        Get
            Return _outputs
        End Get
    End Property

End Class
End Namespace
