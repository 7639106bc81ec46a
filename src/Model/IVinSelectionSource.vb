' Pairs qualifier settings with an observable VIN selection collection that raises change
' notifications.
Imports System.Collections.ObjectModel

Namespace Model
    Public Interface IVinSelectionSource
        ReadOnly Property Settings As QualifierSettings
        ReadOnly Property VinSelections As ObservableCollection(Of VinSelection)
    End Interface
End Namespace
