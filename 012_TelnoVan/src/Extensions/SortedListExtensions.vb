Imports System.Runtime.CompilerServices

Namespace Extensions
    Public Module SortedListExtensions

        ''' <summary>Clona una collezione dictionary, sia negli elementi chiave che nei valori</summary>
        ''' <typeparam name="TKey">Tipo della chiave</typeparam>
        ''' <typeparam name="TValue">Tipo del valore</typeparam>
        ''' <param name="origin">Dizionario da Clonare</param>
        ''' <returns>Il dizionario clonato</returns>
        <Extension()>
        Public Function Clone(Of TKey, TValue)(origin As SortedList(Of TKey, TValue)) As SortedList(Of TKey, TValue)
            ' The copy uses origin.Comparer. Reference-type keys and
            ' values are shared with origin.
            Dim res As New SortedList(Of TKey, TValue)(origin.Comparer)

            For Each item As KeyValuePair(Of TKey, TValue) In origin
                res.Add(item.Key, item.Value)
            Next

            Return res
        End Function
    End Module
End Namespace
