Partial Public Class FunzioniAllestimentiVendita

    'Tipi riga (TIPORIGA) delle righe ordine/allestimento che entrano in bollettazione: gli stessi di RecuperaRigheOrdinePerAllestimentoNiU.
    Public Class RigaDocumento
        Public Enum TipoRiga
            Normale = TipoRigaCicloAttivo.RigaProdotto
            ClfoStacca = TipoRigaCicloAttivo.ManodoperaPura
            ClfoAcconto = TipoRigaCicloAttivo.ProdottoNonGestito
        End Enum
    End Class

End Class
