Namespace Extensions
Public Module IEnumerableExtensions

  <Runtime.CompilerServices.Extension()>
  Public Function Concat(Of T)(Value As IEnumerable(Of T), Optional Separator As String = ",") As String
    ' String elements are joined as they are; any other type goes through ToString first, so
    ' {1,2,3} gives "1,2,3".
    If (GetType(T) Is GetType(String)) Then
      Return String.Join(Separator, Value)
    Else
      Return String.Join(Separator, Value.Select(Function(e) e.ToString))
    End If
  End Function


  ''' <summary>
  ''' Selects the minimum and maximum values in a sequence.
  ''' </summary>
  ''' <typeparam name="T">The type of the elements of <paramref name="source"/>.</typeparam>
  ''' <param name="source">A sequence to get the minimum and maximum element of.</param>
  ''' <returns>The minimum and maximum values in the sequence.</returns>
  <System.Runtime.CompilerServices.Extension()> _
  Public Function MinAndMax(Of T As IComparable(Of T))(ByVal source As System.Collections.Generic.IEnumerable(Of T)) As ValueRange(Of T)
    ' A Nothing source and an empty sequence both give a range of two default values.
    If source Is Nothing Then Return New ValueRange(Of T)(Nothing, Nothing)

    Dim minValue As T
    Dim maxValue As T
    ' found marks the first element, so min and max start from a real element rather than from the
    ' default of T. For example, {5,2,9} gives 2 and 9.
    Dim found As Boolean = False
    Dim comparer As Generic.Comparer(Of T) = Generic.Comparer(Of T).Default

    Using e As Generic.IEnumerator(Of T) = source.GetEnumerator
      Do While e.MoveNext
        Dim x As T = e.Current
        If Not found Then
          minValue = x
          maxValue = x
          found = True
        ElseIf comparer.Compare(x, minValue) < 0 Then
          minValue = x
        ElseIf comparer.Compare(x, maxValue) > 0 Then
          maxValue = x
        End If
      Loop
    End Using

    If found Then Return New ValueRange(Of T)(minValue, maxValue)
    Return New ValueRange(Of T)(Nothing, Nothing)

  End Function


End Module
End Namespace
