Partial Public Class FunzioniCommessa

    ' TIPORIGA of the order rows read back by the job cost report.
    Public Enum ProntoOrdiniTipoRiga
        Livello = TipoRigaCicloAttivo.Prodotto
        Commento = TipoRigaCicloAttivo.Commento
    End Enum

End Class
