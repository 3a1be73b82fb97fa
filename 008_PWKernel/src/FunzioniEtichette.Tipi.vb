Partial Public Class FunzioniEtichette

    ' Value of tiporiferimento in the label pages' links (same numbers as TipoRiferimento).
    Enum TipoRiferimentoEtichette
        Nessuno = TipoRiferimento.Nessuno
        RiferimentoDDTFornitore = TipoRiferimento.DDTFornitore
        RiferimentoDDTVendita = TipoRiferimento.DDTVendita
        RiferimentoFatturaVendita = TipoRiferimento.FatturaVendita
        RiferimentoOrdineProduzione = TipoRiferimento.ProduzioneInterna
    End Enum

End Class
