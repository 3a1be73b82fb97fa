Partial Public Class FunzioniCommessa

    ' TIPORIGA of the order rows read back by the job cost report.
    Public Enum ProntoOrdiniTipoRiga
        Livello = TipoRigaCicloAttivo.Prodotto
        Commento = TipoRigaCicloAttivo.Commento
    End Enum

    ' dt_maga_list_rows.TIPO of the reservation rows that tie a job detail to a preparation; numbered after TipoListaMovimentazione so they match no list type.
    Public Enum TipoRiferimentoRigheListeMovimentazione
        PrenotatoRigaAllestimento = FunzioniMagazzino.TipoListaMovimentazione.SpostaAttivazioneOrdineProduzione + 1
        PrenotatoPadreRigaAllestimento
    End Enum

    ' dt_maga_list_rows.TIPOLISTACHIAVIORIGINE: what the origin keys of a list row point to.
    Public Enum TipoRiferimentoListeMovimentazione
        Nessuno = FunzioniMagazzino.TipoListaChiaviOrigine.Nessuna
        Commessa = FunzioniMagazzino.TipoListaChiaviOrigine.Commessa
    End Enum

End Class
