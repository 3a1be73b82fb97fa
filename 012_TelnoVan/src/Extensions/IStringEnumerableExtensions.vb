' String-sequence helpers that drop empty entries, quote values into an SQL list, and build the
' Cartesian product of several sequences.
Imports System.Runtime.CompilerServices

Namespace Extensions
Public Module IStringEnumerableExtensions

  <Extension()>
  Public Function WhereNotEmpty(Value As IEnumerable(Of String)) As IEnumerable(Of String)
    Return Value.Where(AddressOf StringExtensions.IsNotEmpty)
  End Function

  <Extension()>
  Public Function ToSqList(Value As IEnumerable(Of String), Login As StrutturaLogin) As String
    ' Each value passes through ValidateSQL for the login's database type, or MySQL without a
    ' login. {"a","b"} gives "'a','b'", and an empty sequence gives "''".
    Return "'" & String.Join("','", Value.Select(Function(S) TelnoVan.ValidateSQL(S, If(Login Is Nothing, TelnoVan.DBType.MySQL, Login.DBType)))) & "'"
  End Function

  <Extension()>
  Public Function CartesianProduct(Of T)(sequences As IEnumerable(Of IEnumerable(Of T))) As IEnumerable(Of IEnumerable(Of T))
    ' The seed holds one empty sequence. With no input sequences the result is one empty
    ' combination, and any empty input sequence makes the result empty.
    Dim emptyProduct As IEnumerable(Of IEnumerable(Of T)) = New IEnumerable(Of T)() {Enumerable.Empty(Of T)()}
    Return sequences.Aggregate(emptyProduct,
      Function(accumulator As IEnumerable(Of IEnumerable(Of T)), sequence As IEnumerable(Of T))
        ' Each step appends every item to every partial combination: {1,2} with {x,y} gives
        ' (1,x),(1,y),(2,x),(2,y).
        Return accumulator.SelectMany(Function(accseq As IEnumerable(Of T)) sequence,
                                      Function(accseq As IEnumerable(Of T), item As T) Enumerable.Concat(accseq, New T() {item}))
      End Function)
  End Function

End Module
End Namespace
