Imports System.ComponentModel

Namespace ViewModel
    ''' <summary>
    ''' Change notification for all view models. IDataErrorInfo asks the Validators table, whose
    ''' functions return Nothing for a valid property.
    ''' </summary>
    Friend MustInherit Class ViewModelBase
        Implements INotifyPropertyChanged, IDataErrorInfo

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub OnPropertyChanged(name As String)
            ' The event is raised at once, on the calling thread.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub

        ''' <summary>
        ''' Raises the listed property names again when the source raises them.
        ''' </summary>
        Protected Sub ForwardPropertyChanges(source As INotifyPropertyChanged, names As String())
            ' No reference to the handler is kept, so it cannot be removed. The source holds this
            ' model through the lambda for as long as the source lives.
            AddHandler source.PropertyChanged, Sub(sender, e)
                                                   ' The match is case-sensitive: an event for
                                                   ' "progress" does not forward "Progress".
                                                   If names.Contains(e.PropertyName) Then OnPropertyChanged(e.PropertyName)
                                               End Sub
        End Sub

        ''' <summary>
        ''' Derived models override this to map a property name to a validating function. The base
        ''' returns Nothing, which means no property is validated.
        ''' </summary>
        Public Overridable ReadOnly Property Validators As Dictionary(Of String, Func(Of ViewModelBase, String))
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property DataErrorInfoItem(name As String) As String Implements IDataErrorInfo.Item
            Get
                Dim validator As Func(Of ViewModelBase, String) = Nothing
                ' A name with no entry gives Nothing, which WPF treats as no error. An override
                ' that builds a new dictionary on each get builds it twice per lookup here.
                If Validators IsNot Nothing AndAlso Validators.TryGetValue(name, validator) Then Return validator(Me)
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property DataErrorInfoError As String Implements IDataErrorInfo.Error
            Get
                ' The object-level error is always Nothing; only per-property errors are reported.
                Return Nothing
            End Get
        End Property
    End Class
End Namespace
