' Turns enum values into DescribedEnumerationMember pairs, each holding the boxed value and a
' display text taken from the member's DescriptionAttribute or else its name. Every public entry
' point validates its input, then routes each value through GetDescription, which finds the member
' by reflection on its field. DescribeAll and the generic Describe return deferred LINQ sequences,
' so the reflection runs each time the result is enumerated, not when the function is called.
Imports System.ComponentModel

''' <summary>
''' Enables discovery of the description attached to an enum value, and
''' indeed the enum values themselves, with emphasis on the EnumExtension.
''' </summary>
Module EnumDescription
    ''' <summary>
    ''' Discovers all the enum values of the given type and describes
    ''' them using their attached DescriptionAttribute or, in the absence
    ''' of one, their literal name.
    ''' </summary>
    Public Function DescribeAll(type As Type) As IEnumerable(Of DescribedEnumerationMember)
        If type Is Nothing Then Throw New ArgumentNullException(NameOf(type))
        If Not type.IsEnum Then Throw New ArgumentException("Type must be an enum type.", NameOf(type))

        ' Members that share a value come back from GetValues as that same value, and ToString
        ' gives a single name for it, so they all receive the same description.
        Return System.Enum.GetValues(type).Cast(Of Object)().Select(Function(value) New DescribedEnumerationMember(value, GetDescription(value, type)))
    End Function

    Public Function Describe(value As Object) As DescribedEnumerationMember
        If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
        If Not value.GetType.IsEnum Then Throw New ArgumentException("Value is not of an enum type.", NameOf(value))
        Return New DescribedEnumerationMember(value, GetDescription(value, value.GetType()))
    End Function

    Public Function Describe(Of T)(values As IEnumerable(Of T)) As IEnumerable(Of DescribedEnumerationMember)
        If values Is Nothing Then Throw New ArgumentNullException(NameOf(values))
        Dim enumType As Type = GetType(T)
        ' The check is on T itself, so a Nullable enum type argument fails here even though its
        ' values are enums; the check runs at call time, before any enumeration.
        If Not enumType.IsEnum Then Throw New InvalidOperationException("This method is only valid for enum types.")

        Return values.Select(Function(value) New DescribedEnumerationMember(value, GetDescription(value, enumType)))
    End Function

    Private Function GetDescription(value As Object, type As Type) As String
        ' The lookup goes through the member name: value.ToString() gives, say, "Fast",
        ' type.GetField("Fast") finds that field, and its first DescriptionAttribute (not
        ' inherited) supplies the text; with no attribute, "Fast" itself is returned.
        Dim name As String = value.ToString()
        Dim description As DescriptionAttribute = TryCast(type.GetField(name).
            GetCustomAttributes(GetType(DescriptionAttribute), inherit:=False).
            FirstOrDefault(), DescriptionAttribute)
        If description Is Nothing Then
            Return name
        Else
            Return description.Description
        End If
    End Function

    ''' <summary>
    ''' Pairs the boxed enum value with its display text; Value is typed as Object so one list can
    ''' carry members of any enum.
    ''' </summary>
    Public Class DescribedEnumerationMember
        Private ReadOnly _value As Object
        Private ReadOnly _description As String

        Public Sub New(value As Object, description As String)
            _value = value
            _description = description
        End Sub

        Public ReadOnly Property Value As Object
            Get
                Return _value
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return _description
            End Get
        End Property
    End Class
End Module
