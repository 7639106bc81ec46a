' XAML markup extension that hands a list of described enum members, built by EnumDescription, to
' the property it is used on. EnumType selects the enum. When Order holds values, only those
' values are described, in the order given, instead of every member of the type.
Imports System.Windows.Markup

''' <summary>
''' Enables the description attached to an enum value to
''' be used as the content.
''' </summary>
Friend NotInheritable Class EnumExtension
    Inherits MarkupExtension

    Private _type As Type
    ''' <summary>
    ''' Optional explicit list; any element that is not an enum value makes ProvideValue throw from
    ''' EnumDescription.Describe.
    ''' </summary>
    Private _order As Array

    ''' <summary>
    ''' The constructor strips Nullable but stores the type unchecked; only the EnumType setter
    ''' validates it.
    ''' </summary>
    Public Sub New(enumType As Type)
        If enumType Is Nothing Then Throw New ArgumentNullException(NameOf(enumType))
        _type = If(Nullable.GetUnderlyingType(enumType), enumType)
    End Sub

    Public Property EnumType As Type
        Get
            Return _type
        End Get
        Set(value As Type)
            If Not Object.ReferenceEquals(value, _type) Then
                ' Nullable(Of T) is unwrapped first, so a nullable enum type is accepted and
                ' stored as its plain enum.
                Dim underlyingType As Type = If(Nullable.GetUnderlyingType(value), value)
                If Not underlyingType.IsEnum Then Throw New ArgumentException("Type must be an enum.", NameOf(value))
                _type = underlyingType
            End If
        End Set
    End Property

    Public Property Order As Array
        Get
            Return _order
        End Get
        Set(value As Array)
            If Not Object.ReferenceEquals(value, _order) Then
                _order = value
            End If
        End Set
    End Property

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        If _order Is Nothing OrElse _order.Length = 0 Then
            ' With no Order, all members come back as a lazy sequence; a non-enum type stored by
            ' the constructor is only caught here, as DescribeAll's ArgumentException.
            Return EnumDescription.DescribeAll(_type)
        Else
            ' Order is described eagerly into an array, keeping its order and any repeats; its
            ' elements are not checked against EnumType.
            Dim descriptions As New List(Of EnumDescription.DescribedEnumerationMember)()
            For Each value In _order
                descriptions.Add(EnumDescription.Describe(value))
            Next
            Return descriptions.ToArray()
        End If
    End Function
End Class
