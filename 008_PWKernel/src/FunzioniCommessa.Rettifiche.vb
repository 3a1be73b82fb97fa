' Two value records, each holding a key, a commessa code, an Integer date, a Decimal value and a
' description; ValAggCommessa adds a TipoCosto string.
Partial Public Class FunzioniCommessa

    Public Structure ValAggCommessa
        Dim Chiave As Integer
        Dim Commessa As String
        Dim TipoCosto As String
        Dim Data As Integer
        Dim Valore As Decimal
        Dim Descrizione As String
    End Structure

    Public Structure RettificaCommessa
        Dim Chiave As Integer
        Dim Commessa As String
        Dim Valore As Decimal
        Dim Data As Integer
        Dim Descrizione As String
    End Structure

End Class
