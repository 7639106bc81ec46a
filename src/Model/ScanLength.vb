' Represents a scan length that is either fixed at a non-zero length or variable, as a closed set
' of two nested types behind a private constructor. Callers create values through MakeFixed and
' MakeVariable and branch with Switch, which Equals, ToStorage and the nested types also use. A
' single byte stores the value: 0 means variable, and any other byte is that fixed length.
Namespace Model
    Public MustInherit Class ScanLength
        Implements IEquatable(Of ScanLength)

#Region "Constructors"

        ' restrict creation only from MakeX methods without yet forcing our own numeric/enumeration values
        Private Sub New()
        End Sub

#End Region

#Region "Public Methods"

        Public Shared Function MakeFixed(length As Integer) As ScanLength
            Return New FixedScanLength(length)
        End Function

        Public Shared Function MakeVariable() As ScanLength
            Return VariableScanLength.Instance
        End Function

        ''' <summary>
        ''' A fixed length is stored as its own value and variable as 0. CByte throws
        ''' OverflowException for fixed lengths outside 0–255, such as 300.
        ''' </summary>
        Public Function ToStorage() As Byte
            Return Switch(Function(f) CByte(f), Function() CByte(0))
        End Function

        ''' <summary>
        ''' The inverse of ToStorage: 0 returns the shared variable instance, and 12 returns a fixed
        ''' length of 12, which ToStorage turns back into 12.
        ''' </summary>
        Public Shared Function FromStorage(value As Byte) As ScanLength
            If value = 0 Then
                Return MakeVariable()
            Else
                Return MakeFixed(value)
            End If
        End Function

#End Region

#Region "Object Overrides"

        Public MustOverride Overloads Function Equals(other As ScanLength) As Boolean Implements IEquatable(Of ScanLength).Equals
        ''' <summary>
        ''' Sealed so that every comparison goes through the typed Equals. Anything that is not a
        ''' ScanLength casts to Nothing and compares unequal.
        ''' </summary>
        Public NotOverridable Overrides Overloads Function Equals(obj As Object) As Boolean
            Return [Equals](TryCast(obj, ScanLength))
        End Function
        ''' <summary>
        ''' Two Nothing values are equal, and Nothing against a value is not. Otherwise the typed
        ''' Equals decides, so two separately made fixed lengths of 8 compare equal.
        ''' </summary>
        Public Shared Overloads Operator =(left As ScanLength, right As ScanLength) As Boolean
            Return If(left Is Nothing, right Is Nothing, left.Equals(right))
        End Operator
        Public Shared Overloads Operator <>(left As ScanLength, right As ScanLength) As Boolean
            Return Not (left = right)
        End Operator

#End Region

#Region "Visitor"

        ''' <summary>
        ''' Calls fixed with the length, or variable with no argument. Only the two nested classes
        ''' can derive and the variable type has a single instance, so the exception branch is not
        ''' reached through these types.
        ''' </summary>
        Public Function [Switch](Of T)([fixed] As Func(Of Integer, T), [variable] As Func(Of T)) As T
            Dim f = TryCast(Me, FixedScanLength)
            If f IsNot Nothing Then
                Return [fixed](f.Length)
            ElseIf Me Is VariableScanLength.Instance Then
                Return [variable]()
            Else
                Throw New InvalidOperationException("Unknown ScanLength type.")
            End If
        End Function

#End Region

#Region "Fixed"

        <DebuggerDisplay("Fixed({Length})")>
        Private NotInheritable Class FixedScanLength
            Inherits ScanLength

            Private ReadOnly _length As Integer

            Public Sub New(length As Integer)
                ' Storage uses 0 for variable, so a fixed length of 0 is refused.
                If length = 0 Then Throw New ArgumentException("Fixed scan length cannot be 0.", "length")
                _length = length
            End Sub

            Public ReadOnly Property Length As Integer
                Get
                    Return _length
                End Get
            End Property

            Public Overrides Overloads Function Equals(other As ScanLength) As Boolean
                If other Is Nothing Then Return False
                Return other.Switch(Function(ol) ol = _length, Function() False)
            End Function

        End Class

#End Region

#Region "Variable"

        <DebuggerDisplay("Variable")>
        Private NotInheritable Class VariableScanLength
            Inherits ScanLength

            ''' <summary>
            ''' There is a single instance, so Switch can recognise the variable case by reference.
            ''' </summary>
            Private Shared ReadOnly _instance As New VariableScanLength
            Private Sub New()
            End Sub

            Public Shared ReadOnly Property Instance As VariableScanLength
                Get
                    Return _instance
                End Get
            End Property

            Public Overrides Overloads Function Equals(other As ScanLength) As Boolean
                If other Is Nothing Then Return False
                Return other.Switch(Function(l) False, Function() True)
            End Function

        End Class

#End Region

    End Class
End Namespace
