' Immutable pair of input and output counts for one device; Writer stores each as a single byte in
' the device section.
Namespace Model.IO

Public Structure IoDevice

    Private ReadOnly _inputs As Byte
    Private ReadOnly _outputs As Byte

    Public Sub New(inputs As Byte, outputs As Byte)
        _inputs = inputs
        _outputs = outputs
    End Sub

    Public ReadOnly Property Inputs() As Byte
        Get
            Return _inputs
        End Get
    End Property

    Public ReadOnly Property Outputs() As Byte
        Get
            Return _outputs
        End Get
    End Property

End Structure

End Namespace
