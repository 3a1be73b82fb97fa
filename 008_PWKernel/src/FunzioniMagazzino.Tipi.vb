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

    ' Lets For Each walk the rows of Utility.GetIEnumerator (Nothing on error: no rows).
    Private Shared Iterator Function Righe(E As IEnumerator(Of DataRow)) As IEnumerable(Of DataRow)
        If E Is Nothing Then Return
        While E.MoveNext
            Yield E.Current
        End While
    End Function

End Class
