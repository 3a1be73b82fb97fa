Partial Public Class FunzioniMagazzino

    ' CODICE of an_causalimaga_default for the asset (cespite) movements on the virtual warehouse.
    Public Enum CausaleMovimentoMagazzinoVirtualeDefault
        AssegnazioneCespite = 89
        DisassegnazioneCespite = 90
        AssegnazioneTemporaneaCespite = 91
        DisassegnazioneTemporaneaCespite = 92
    End Enum

    Public Class OrdineDocumentoGenerico
        Public Enum TipoRigaDocumento
            Normale = TipoRigaCicloAttivo.Prodotto
            Commento = TipoRigaCicloAttivo.Commento
        End Enum
    End Class

End Class
