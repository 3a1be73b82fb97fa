Imports System.Runtime.CompilerServices

Namespace Extensions
    Public Module StringExtensions

        ''' <summary>Controlla che il valore passato non sia neanche formato da spazi</summary>
        ''' <param name="Value">Valore da controllare</param>
        ''' <returns>True se lato vuoto</returns>
        <Extension>
        Public Function IsEmpty(Value As String) As Boolean
            ' Null, empty and whitespace-only strings all count as empty.
            Return String.IsNullOrWhiteSpace(Value)
        End Function

        ''' <summary>Controlla che il valore passato abbia almeno un carattere diverso da spazio</summary>
        ''' <param name="Value">Valore da controlla</param>
        ''' <returns>False se lato vuoto</returns>
        <Extension>
        Public Function IsNotEmpty(Value As String) As Boolean
            Return (Not String.IsNullOrWhiteSpace(Value))
        End Function

      <Runtime.CompilerServices.Extension()>
      Public Function IsEmpty(Of T)(Value As IEnumerable(Of T)) As Boolean
        ' A Nothing sequence counts as empty, the same as a sequence with no elements.
        Return Value Is Nothing OrElse Not Value.Any
      End Function

      <Runtime.CompilerServices.Extension()>
      Public Function IsNotEmpty(Of T)(Value As IEnumerable(Of T)) As Boolean
        Return Value IsNot Nothing AndAlso Value.Any
      End Function

        ''' <summary>True when the string has a character other than white space.</summary>
        <Extension>
        Public Function SafeTrim(Value As String) As String
            Return If(Value, "").Trim()
        End Function

        Public Function StringIsNotNullOrWhiteSpace(Value As String) As Boolean
            Return Not String.IsNullOrWhiteSpace(Value)
        End Function

        ''' <summary>Replaces the first occurrence of the OldText by NewText.</summary>
        ''' <param name="Value">The source text.</param>
        ''' <param name="oldValue">The old text to be replaced.</param>
        ''' <param name="newValue">The new text to replace the old text by.</param>
        ''' <returns>A System.String equivalent to Value but with the first instance of OldText replaced by NewText.</returns>
        <Extension>
        Public Function ReplaceFirst(Value As String, oldValue As String, newValue As String) As String
            ' The search is culture-sensitive. An empty oldValue matches at index 0, so newValue
            ' is prepended. A null Value throws.
            Dim strindex As Integer = Value.IndexOf(oldValue)
            Return If(strindex < 0, Value, Value.Substring(0, strindex) & newValue & Value.Substring(strindex + oldValue.Length))
        End Function

        ''' <summary>Indica se il testo indicato è contenuto nella stringa in esame</summary>
        ''' <param name="Value">Stringa in cui cercare</param>
        ''' <param name="toCheck">Valore da cercare</param>
        ''' <returns>True se la stringa contiene il valore cercato</returns>
        <Extension>
        Public Function ContainsIgnoreCase(Value As String, toCheck As String) As Boolean
            ' An empty toCheck always returns True. A null Value throws.
            Return (Value.IndexOf(toCheck, StringComparison.CurrentCultureIgnoreCase) > -1)
        End Function

        ''' <summary>Trasforma la prima lettera in maiuscola</summary>
        ''' <param name="value">Valore da convertire</param>
        ''' <returns>Stringa con la prima lettera in maiuscolo</returns>
        <Extension>
        Public Function Capitalize(value As String) As String
            ' Null and whitespace-only strings come back unchanged.
            If value.IsEmpty Then Return value
            ' This branch uppercases with the current culture, while longer strings use the
            ' invariant culture for their first letter.
            If value.Length = 1 Then Return value.ToUpper
            Dim result As New Text.StringBuilder(Char.ToUpperInvariant(value(0)))
            ' The rest is copied unchanged: "cIAO" becomes "CIAO" and "ciao mondo" becomes "Ciao
            ' mondo".
            result.Append(value.ToCharArray(), 1, value.Length - 1)
            Return result.ToString()
        End Function

        ''' <summary>Esegue l'Hash di un valore stringa</summary>
        ''' <param name="value">Il valore da cui trarre l'Hash</param>
        ''' <returns>Il valore in formato hexadecimal rappresentante l'Hash in SHA256</returns>
        <Extension>
        Public Function Hash(value As String) As String
            Return SHA256Hash(value)
        End Function

        ''' <summary>Controlla se il valore passato è contenuto in una lista</summary>
        ''' <param name="value">La lista in cui cercare</param>
        ''' <param name="search">Il valore da cercare</param>
        ''' <param name="Separator">Il valore che separa gli elementi della lista</param>
        ''' <returns>True se l'elemento desiderato è contenuto nella lista, false altrimento</returns>
        <Extension>
        Public Function ListContains(value As String, search As String,
                                     Optional Separator As String = ",") As Boolean

            ' Only the whole list is trimmed, not each item, so in "a, b" the second item is " b"
            ' and searching for "b" fails. Only the first character of Separator is used, and
            ' matching is case-sensitive.
            Dim List As New HashSet(Of String)((If(value, "").Trim).Split(CChar(Separator)))

            ' A null or blank search matches a null or empty list, because both reduce to an empty
            ' item.
            Return List.Contains(If(search, "").Trim())

        End Function

    End Module
End Namespace
