' Supplies value and label pairs for the cross-thread reduction setting in two modes, with byte
' codes as values.
Imports System.Collections.Generic

Namespace ViewModel
    Friend Module CrossThreadReductions
        ''' <summary>
        ''' Each read builds a new array, so callers never share one list.
        ''' </summary>
        Public ReadOnly Property Normal As IList(Of EnumDescription.DescribedEnumerationMember)
            Get
                Return New EnumDescription.DescribedEnumerationMember() _
                            {New EnumDescription.DescribedEnumerationMember(CByte(&H0), "Off"),
                             New EnumDescription.DescribedEnumerationMember(CByte(&H1), "360° reverse")}
            End Get
        End Property

        ''' <summary>
        ''' Codes 0 and 1 mean the same here as under Normal; only code 2, 180° reverse, is added,
        ''' and Normal has no entry for it.
        ''' </summary>
        Public ReadOnly Property Quiet As IList(Of EnumDescription.DescribedEnumerationMember)
            Get
                Return New EnumDescription.DescribedEnumerationMember() _
                            {New EnumDescription.DescribedEnumerationMember(CByte(&H0), "Off"),
                             New EnumDescription.DescribedEnumerationMember(CByte(&H1), "360° reverse"),
                             New EnumDescription.DescribedEnumerationMember(CByte(&H2), "180° reverse")}
            End Get
        End Property
    End Module
End Namespace
