Imports System.Runtime.CompilerServices

Namespace Extensions
    Public Module DictionaryExtensions

        ''' <summary>Clona una collezione dictionary, sia negli elementi chiave che nei valori</summary>
        ''' <typeparam name="TKey">Tipo della chiave</typeparam>
        ''' <typeparam name="TValue">Tipo del valore</typeparam>
        ''' <param name="origin">Dizionario da Clonare</param>
        ''' <returns>Il dizionario clonato</returns>
        <Extension()>
        Public Function Clone(Of TKey, TValue)(origin As Dictionary(Of TKey, TValue)) As Dictionary(Of TKey, TValue)
            ' The copy uses origin.Comparer. Reference-type values are shared with origin.
            Dim res As New Dictionary(Of TKey, TValue)(origin.Comparer)

            For Each item As KeyValuePair(Of TKey, TValue) In origin
                res.Add(item.Key, item.Value)
            Next

            Return res
        End Function

        ''' <summary>Cerca un elemento nella lista e restituisce un valore predefinito
        ''' se non esiste</summary>
        ''' <param name="origin">Lista da cui cercare</param>
        ''' <param name="key">Chiave da cercare</param>
        ''' <param name="defValue">Valore predefinito da attribuire se il valore non esiste</param>
        ''' <returns>Il valore indicato se esiste nella lista, il valore predefinito defValue altrimenti</returns>
        <Extension()>
        Public Function ElementOrDefault(Of TKey, TValue)(origin As Dictionary(Of TKey, TValue),
                                                          key As TKey, Optional defValue As TValue = Nothing) As TValue

            Dim Valore As TValue = defValue

            ' A null key throws. A key that is present with a Nothing value returns Nothing, not
            ' defValue.
            If origin.ContainsKey(key) Then
                Valore = origin(key)
            End If

            Return Valore

        End Function

        ''' <summary>Restituisce una archietto o una chiave-valore non tradotta se la traduzione non esiste</summary>
        ''' <param name="origin">Lista di traduzioni da ricercare</param>
        ''' <param name="key">Chiave da ricercare per la propria traduzione</param>
        ''' <param name="defValue">Valore predefinito da utilizzare in caso la chiave non sia definita nella lista</param>
        ''' <returns>Il valore preditivo defValue se esiste, il valore di key_tradotto se esiste nella lista,
        ''' il valore di key altrimenti</returns>
        <Extension()>
        Public Function Translate(origin As Dictionary(Of String, String),
                                  key As String, Optional defValue As String = "") As String

            ' The order is: the stored value, then defValue if it is not blank, then the key
            ' itself. A whitespace-only defValue falls through to key.
            Dim Valore As String = key
            If origin.ContainsKey(key) Then
                Valore = origin(key)
            ElseIf defValue.IsNotEmpty Then
                Valore = defValue
            End If
            Return Valore

        End Function

        ''' <summary>Restituisce un valore booleano da un dizionario</summary>
        ''' <param name="Me">Lista di traduzioni da ricercare</param>
        ''' <param name="Key">Chiave da ricercare per la propria traduzione</param>
        ''' <param name="[Default]">Valore predefinito da utilizzare in caso la chiave non sia definita nella lista</param>
        ''' <returns>Il valore preditivo defValue se non esiste, il valore true o false se esiste nella lista</returns>
        <Extension>
        Public Function GetFlag([Me] As Dictionary(Of String, String), Key As String, Optional [Default] As Boolean = Nothing) As Boolean
            Dim value As String = Nothing
            ' A Default left at Nothing means False. A missing key returns Default.
            If (Not [Me].TryGetValue(Key, value)) Then Return [Default]
            Dim parsed As Boolean
            ' Boolean.TryParse accepts only "True" or "False", in any case and with surrounding
            ' spaces. Values such as "1", "0" or "yes" fall back to Default.
            If (Boolean.TryParse(value, parsed)) Then Return parsed Else Return [Default]
        End Function

        ''' <summary>Restituisce true se almeno uno dei flag contenuti nell'elenco fornito è impostato a true</summary>
        ''' <param name="Me">Dizionario contenente i valori da ricercare</param>
        ''' <param name="Keys">Le chiavi da utilizzare per cercare nel dizionario i flag richiesti</param>
        ''' <param name="[Default]">Valore predefinito di un flag se questo non è presente nel dizionario</param>
        ''' <returns>True se almeno uno dei valori richiesti ha il flag impostato</returns>
        <Extension>
        Public Function GetAnyFlag([Me] As Dictionary(Of String, String),
                                   Keys As IEnumerable(Of String),
                               Optional [Default] As Boolean = Nothing) As Boolean
            ' The result starts from False, so empty Keys return False and a missing key counts
            ' as Default. OrElse stops the lookups after the first True.
            Dim result = False
            For Each Key In Keys
                result = result OrElse (GetFlag([Me], Key, [Default]))
            Next
            Return result
        End Function

        ''' <summary>Controlla che tutti i flag dell'elenco passato siano a true</summary>
        ''' <param name="Me">Dizionario contenente i valori da ricercare</param>
        ''' <param name="Keys">Le chiavi da utilizzare per cercare nel dizionario i flag richiesti</param>
        ''' <param name="[Default]">Valore predefinito di un flag se questo non è presente nel dizionario</param>
        ''' <returns>True se tutti i flag specificati nell'array sono a true, False se anche solo uno è false</returns>
        <Extension>
        Public Function GetAllFlag([Me] As Dictionary(Of String, String),
                                   Keys As IEnumerable(Of String),
                               Optional [Default] As Boolean = Nothing) As Boolean
            ' Empty Keys return True whatever Default is. A missing key counts as Default, and
            ' AndAlso stops the lookups after the first False.
            Dim result = True
            For Each Key In Keys
                result = result AndAlso (GetFlag([Me], Key, [Default]))
            Next
            Return result
        End Function

        ''' <summary>Restituisce un valore integer dai dati restituiti da una stored procedure</summary>
        ''' <param name="Me">Lista di traduzioni da ricercare</param>
        ''' <param name="Key">Chiave da ricercare per la propria traduzione</param>
        ''' <param name="[Default]">Valore predefinito da utilizzare in caso la chiave non sia definita nella lista</param>
        ''' <params name="[Min]">Valore minimo da restituire, per default Integer.MinValue</params>
        ''' <params name="[Max]">Valore massimo da restituire, per default Integer.MaxValue</params>
        ''' <returns>Il valore preditivo defValue se non esiste, il valore convertito in intero se esiste</returns>
        <Extension>
        Public Function GetInt([Me] As Dictionary(Of String, String), Key As String, Optional [Default] As Integer = Nothing,
                               Optional [Min] As Integer = Integer.MinValue, Optional [Max] As Integer = Integer.MaxValue) As Integer
            Dim value As String = Nothing
            ' Default is returned as given even when it lies outside Min..Max; only a parsed value
            ' goes through Clamp.
            If (Not [Me].TryGetValue(Key, value)) Then Return [Default]
            Dim parsed As Integer
            ' Parsing follows the current culture with integer style: a sign and surrounding
            ' spaces are accepted, but thousands separators and decimals are not. Numbers beyond
            ' the Integer range fail and give Default.
            If (Integer.TryParse(value, parsed)) Then
                Return Clamp(parsed, [Min], [Max])
            Else
                Return [Default]
            End If
        End Function

        ''' <summary>Restituisce un valore stringa dai dati restituiti da una stored procedure</summary>
        ''' <param name="Me">Lista di traduzioni da ricercare</param>
        ''' <param name="Key">Chiave da ricercare per la propria traduzione</param>
        ''' <param name="[Default]">Valore predefinito da utilizzare in caso la chiave non sia definita nella lista</param>
        ''' <returns>Il valore preditivo defValue se non esiste, il valore se esiste</returns>
        <Extension>
        Public Function GetString([Me] As Dictionary(Of String, String), Key As String, Optional [Default] As String = Nothing) As String
            Dim value As String = Nothing
            If (Not [Me].TryGetValue(Key, value)) Then Return [Default]
            ' A key that is present with an empty or Nothing value returns that value, not
            ' Default.
            Return value
        End Function

    End Module
End Namespace
