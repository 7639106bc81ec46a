' Wraps an operator model for data binding, exposing its number and collection views over its
' parameter and job lists.
Namespace PELTALIN.ViewModel

   Friend NotInheritable Class OperatorViewModel
      Inherits WELVANEX.Configurator.ViewModel.ViewModelBase

      Private ReadOnly _operator As Model.Operator

      Private ReadOnly _parameters As System.Windows.Data.CollectionView
      Private ReadOnly _jobs As System.Windows.Data.CollectionView

      Public Sub New(ByVal [operator] As Model.Operator)

         _operator = [operator]

         ' The views are built once over the operator's own lists, so every read returns the same
         ' views.
         _parameters = New System.Windows.Data.ListCollectionView([operator].Parameters)
         _jobs = New System.Windows.Data.ListCollectionView([operator].Jobs)

      End Sub

      Public ReadOnly Property Number As Integer
         Get
            ' The number is read from the model on each access and is not stored separately.
            Return _operator.Number
         End Get
      End Property

      ''' <summary>
      ''' The same view instance is returned on every read, so every binding to this property shares
      ''' one current item, sort order and filter.
      ''' </summary>
      Public ReadOnly Property Parameters As System.Windows.Data.CollectionView
         Get
            Return _parameters
         End Get
      End Property

      Public ReadOnly Property Jobs As System.Windows.Data.CollectionView
         Get
            Return _jobs
         End Get
      End Property

   End Class

End Namespace
