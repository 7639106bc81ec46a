' Supplies value and label pairs for the speed setting, with byte codes as values: Normal offers
' two choices, and Quiet offers those plus three soft-start times.
Imports System.Collections.Generic

Namespace ViewModel
    Friend Module Speeds
        ''' <summary>
        ''' A fresh array is returned on every read, so no list is shared between callers.
        ''' </summary>
        Public ReadOnly Property Normal As IList(Of EnumDescription.DescribedEnumerationMember)
            Get
                Return New EnumDescription.DescribedEnumerationMember() _
                            {New EnumDescription.DescribedEnumerationMember(CByte(&H0), "Variable"),
                             New EnumDescription.DescribedEnumerationMember(CByte(&H1), "Single")}
            End Get
        End Property

        ''' <summary>
        ''' Codes 0 and 1 keep their Normal meaning; for example, a stored code 3 is labelled Soft
        ''' Start 0.3s here but has no entry in Normal.
        ''' </summary>
        Public ReadOnly Property Quiet As IList(Of EnumDescription.DescribedEnumerationMember)
            Get
                Return New EnumDescription.DescribedEnumerationMember() _
                            {New EnumDescription.DescribedEnumerationMember(CByte(&H0), "Variable"),
                             New EnumDescription.DescribedEnumerationMember(CByte(&H1), "Single"),
                             New EnumDescription.DescribedEnumerationMember(CByte(&H2), "Soft Start 0.2s"),
                             New EnumDescription.DescribedEnumerationMember(CByte(&H3), "Soft Start 0.3s"),
                             New EnumDescription.DescribedEnumerationMember(CByte(&H4), "Soft Start 0.4s")}
            End Get
        End Property
    End Module
End Namespace
