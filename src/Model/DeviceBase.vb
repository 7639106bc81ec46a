' Abstract base for a networked device: subclasses supply its endpoint, name and tool count, while
' its kind is set once by the constructor and never changes.
Imports System.Net

Namespace Model
Public MustInherit Class DeviceBase

    Private ReadOnly _kind As DeviceKind

    Protected Sub New(kind As DeviceKind)
        _kind = kind
    End Sub

    Public MustOverride ReadOnly Property Address As IPEndPoint

    Public MustOverride ReadOnly Property Name As String

    Public ReadOnly Property Kind As DeviceKind
        Get
            Return _kind
        End Get
    End Property

    Public MustOverride ReadOnly Property InstanceNumberOfTools As Integer

End Class
End Namespace
