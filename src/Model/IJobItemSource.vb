' Read-only access to the parameter, group and job lists, with HasGroups reported separately from
' Groups.
Namespace Model
    Public Interface IJobItemSource
        ReadOnly Property Parameters As IList(Of Parameter)
        ReadOnly Property HasGroups As Boolean
        ReadOnly Property Groups As IList(Of Group)
        ReadOnly Property Jobs As IList(Of Job)
    End Interface
End Namespace
