Partial Public Class FunzioniFattureFornitore

    ' Row types of a supplier invoice, in the values of TipoRigaCicloAttivo that TIPORIGA holds.
    Public Enum TipoRigaFattura
        Prodotto = TipoRigaCicloAttivo.Prodotto
        Sconto = TipoRigaCicloAttivo.Sconto
        DescrittivaNota = TipoRigaCicloAttivo.DescrittivaNota
        DescrittivaProdotto = TipoRigaCicloAttivo.Descrittiva
    End Enum

    ' Names of the supplier-invoice tables the delete helpers address.
    Public NotInheritable Class DBTable
        Public Const CoAnFattura As String = "dt_fatfor_coan", CespFattura As String = "dt_fatfor_cesp"
    End Class

End Class
