' Adds a StartWith extension that yields a given item first and then each item of the source. It
' runs lazily, so the source is not read until the result is enumerated.
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices

Friend Module EnumerableExtensions
    <Extension()>
    Public Iterator Function StartWith(Of T)(ByVal source As IEnumerable(Of T), ByVal start As T) As IEnumerable(Of T)
        Yield start
        For Each item In source
            Yield item
        Next
    End Function
End Module
