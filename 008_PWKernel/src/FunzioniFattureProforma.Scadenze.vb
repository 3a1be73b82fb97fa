Partial Public Class FunzioniFattureProforma

    ' Chi salda la scadenza della proforma (passato come ordine della rata).
    Public Enum ScadenzaPagata
        Cliente = 0
        Fornitore = 1
    End Enum

End Class
