' Holds one sampled trace for a tightening: its ID, the IsAngle flag, the interval between samples
' and the sample values. The constructor sets all of them once and validates none.
Namespace Model
Public NotInheritable Class ToolGraph

    Private ReadOnly _tighteningId As UInt32
    Private ReadOnly _isAngle As Boolean
    Private ReadOnly _sampleRate As TimeSpan
    Private ReadOnly _samples As Decimal()

    Public Sub New(tighteningId As UInt32, isAngle As Boolean, sampleRate As TimeSpan, samples As Decimal())
        _tighteningId = tighteningId
        _isAngle = isAngle
        _sampleRate = sampleRate
        ' The array is stored and returned exactly as passed, so later changes by the caller show
        ' through Samples. Nothing is also accepted.
        _samples = samples
    End Sub

    Public ReadOnly Property TighteningId As UInt32
        Get
            Return _tighteningId
        End Get
    End Property

    Public ReadOnly Property IsAngle As Boolean
        Get
            Return _isAngle
        End Get
    End Property

    Public ReadOnly Property SampleRate As TimeSpan
        Get
            Return _sampleRate
        End Get
    End Property

    Public ReadOnly Property Samples As Decimal()
        Get
            Return _samples
        End Get
    End Property

End Class
End Namespace
