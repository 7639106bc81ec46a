Namespace ViewModel
    ''' <summary>
    ''' Tells IoViewModel whether Code holds an InputFieldType or an OutputFieldType.
    ''' </summary>
    Public Enum IoType
        Input = 0
        Output = 1
    End Enum
End Namespace
