Imports System.Collections.ObjectModel
Imports WELVANEX.Configurator.Model

Namespace ViewModel
    ''' <summary>
    ''' The tightening results shown by OldTighteningWindow; Operator is used for graphs.
    ''' </summary>
    Friend NotInheritable Class ResultViewModel
        ''' <summary>
        ''' The value is set once at construction and has no setter or change notification.
        ''' </summary>
        Private ReadOnly _operator As Integer
        ''' <summary>
        ''' The collection is created with the model and never replaced, so a binding to Results
        ''' sees items added later through the collection's own notifications.
        ''' </summary>
        Private ReadOnly _results As New ObservableCollection(Of Tightening)

        Public Sub New([operator] As Integer)
            _operator = [operator]
        End Sub

        Public ReadOnly Property [Operator] As Integer
            Get
                Return _operator
            End Get
        End Property

        Public ReadOnly Property Results As ObservableCollection(Of Tightening)
            Get
                Return _results
            End Get
        End Property
    End Class
End Namespace
