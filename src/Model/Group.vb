' Models a numbered, named group of parameter slots together with its handling flags. Each slot is
' a GroupParameter in an observable collection. The group listens to slot and collection changes
' and re-announces HasParameters and IsValid, which are both computed on every read. Reset
' restores the default name and flags and empties each slot without removing it. CopyTo gives the
' target fresh slots that point at the same Parameter objects.
Imports ZenroRo.Collections

Namespace Model
    Public NotInheritable Class Group
        Inherits NamedModelBase
        Implements ICopyable(Of Group)

#Region "Members"

        Public Const MaxNumberOfParameters As Integer = 16

        Private _lockOnDone As Boolean
        Private _batchOnParameter As Boolean
        Private _free As Boolean
        Private _noks As NokHandling

        ''' <summary>
        ''' Not touched by Reset; only its setter and CopyTo change it.
        ''' </summary>
        Private _hasSubItemChanges As Boolean

        Private ReadOnly _parameters As NotifyObservableCollection(Of GroupParameter)

#End Region

#Region "Constructors"

        Public Sub New(number As Integer)
            MyBase.New(number)

            ' The handlers are attached before Reset so that later slot changes reach them. At
            ' construction the collection is still empty, so Reset's loop has nothing to clear.
            _parameters = New NotifyObservableCollection(Of GroupParameter)
            AddHandler _parameters.ItemPropertyChanged, AddressOf OnParameterChanged
            AddHandler _parameters.CollectionChanged, AddressOf OnParametersCollectionChanged

            Reset()
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' A group is valid only if it has at least one assigned parameter, every assigned
        ''' parameter is valid, and no two of them use the same tool. Empty slots are skipped, and a
        ''' tool value of 0 takes no part in the duplicate test.
        ''' </summary>
        Public Overrides ReadOnly Property IsValid As Boolean
            Get
                Dim hasParams As Boolean
                Dim toolsBitfield As UInt32 = 0

                For Each item In _parameters
                    Dim param = item.Parameter
                    If param Is Nothing Then Continue For
                    hasParams = True

                    If Not param.IsValid Then Return False
                    Dim toolValue = NumberIfNotNull(param.Tool)
                    If Not toolValue = 0 Then
                        ' Tool n sets bit n - 1. Tools 3 and 5 give bits 4 and 16, for a bitfield
                        ' of 20. A second tool 3 then finds bit 4 already set, and the group is
                        ' invalid.
                        Dim bit As UInt32 = 1UI << (toolValue - 1)
                        If (toolsBitfield And bit) <> 0 Then Return False
                        toolsBitfield = toolsBitfield Or bit
                    End If
                Next

                ' False when there are no slots or every slot is empty.
                Return hasParams
            End Get
        End Property

        Public Property LockOnDone As Boolean
            Get
                Return _lockOnDone
            End Get
            Set(value As Boolean)
                If value = _lockOnDone Then Return
                _lockOnDone = value
                OnPropertyChanged("LockOnDone")
            End Set
        End Property

        Public Property BatchOnParameter As Boolean
            Get
                Return _batchOnParameter
            End Get
            Set(value As Boolean)
                If value = _batchOnParameter Then Return
                _batchOnParameter = value
                OnPropertyChanged("BatchOnParameter")
            End Set
        End Property

        Public Property Free As Boolean
            Get
                Return _free
            End Get
            Set(value As Boolean)
                If value = _free Then Return
                _free = value
                OnPropertyChanged("Free")
            End Set
        End Property

        Public Property Noks As NokHandling
            Get
                Return _noks
            End Get
            Set(value As NokHandling)
                If value = _noks Then Return
                _noks = value
                OnPropertyChanged("Noks")
            End Set
        End Property

        Public Property HasSubItemChanges As Boolean
            Get
                Return _hasSubItemChanges
            End Get
            Set(value As Boolean)
                If value = _hasSubItemChanges Then Return
                _hasSubItemChanges = value
                OnPropertyChanged("HasSubItemChanges")
            End Set
        End Property

        Public ReadOnly Property Parameters As NotifyObservableCollection(Of GroupParameter)
            Get
                Return _parameters
            End Get
        End Property

        Public ReadOnly Property HasParameters As Boolean
            Get
                ' True as soon as one slot holds a parameter. Empty slots alone give False.
                Return _parameters.Any(Function(gp) gp.Parameter IsNot Nothing)
            End Get
        End Property

#End Region

#Region "NamedModelBase Overrides"

        ''' <summary>
        ''' Clears each slot's Parameter but keeps the slots, so the slot count survives a reset.
        ''' Each slot's Batch drops to 0 through the GroupParameter setter. HasSubItemChanges is
        ''' left as it is.
        ''' </summary>
        Public Overrides Sub Reset()
            Name = String.Format("Group {0}", Number)
            LockOnDone = False
            BatchOnParameter = False
            Free = False
            Noks = NokHandling.Report

            For Each parameter In _parameters
                parameter.Parameter = Nothing
            Next
        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' The target's slots are replaced with new GroupParameter objects that share this group's
        ''' Parameter references. Parameter is set before Batch in the initializer, so the copied
        ''' Batch overrides the value the Parameter setter took from the parameter.
        ''' </summary>
        Public Sub CopyTo(other As Group) Implements ICopyable(Of Group).CopyTo
            If other Is Nothing Then Throw New ArgumentNullException("other")
            MyBase.CopyTo(other)
            other.LockOnDone = _lockOnDone
            other.BatchOnParameter = _batchOnParameter
            other.Free = _free
            other.Noks = _noks
            other.HasSubItemChanges = _hasSubItemChanges

            ' Clear and each Add raise CollectionChanged on the target, so its HasParameters and
            ' IsValid notifications fire during the copy.
            other._parameters.Clear()
            For Each gp In _parameters
                other._parameters.Add(New GroupParameter() With {.Parameter = gp.Parameter, .Batch = gp.Batch})
            Next
        End Sub

#End Region

#Region "Event Handlers"

        ''' <summary>
        ''' Only a change to a slot's Parameter matters here. A Batch change leaves both derived
        ''' values as they were and raises nothing.
        ''' </summary>
        Private Sub OnParameterChanged(sender As Object, e As ItemPropertyChangedEventArgs)
            If String.Equals(e.PropertyName, "Parameter", StringComparison.Ordinal) Then
                OnPropertyChanged("HasParameters")
                OnPropertyChanged("IsValid")
            End If
        End Sub

        Private Sub OnParametersCollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
            OnPropertyChanged("HasParameters")
            OnPropertyChanged("IsValid")
        End Sub

#End Region

    End Class
End Namespace
