Partial Public Class FunzioniFattureFornitore

    ' Row types of a supplier invoice, in the values of TipoRigaCicloAttivo that TIPORIGA holds.
    Public Enum TipoRigaFattura
        Prodotto = TipoRigaCicloAttivo.Prodotto
        Sconto = TipoRigaCicloAttivo.Sconto
        DescrittivaNota = TipoRigaCicloAttivo.DescrittivaNota
        DescrittivaProdotto = TipoRigaCicloAttivo.Descrittiva
    End Enum

End Class
