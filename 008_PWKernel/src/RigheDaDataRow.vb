''' <summary>Overloads of the row-filling functions that take one DataRow or the rows' plain enumerator.</summary>
Friend Module RigheDaDataRow
    ''' <summary>An enumerator standing on Riga, as the filling functions read it with Current.</summary>
    Friend Function RigaCorrente(ByVal Riga As DataRow) As IEnumerator(Of DataRow)
        ' The one-element array is treated as IEnumerable(Of DataRow), which arrays implement, so
        ' the enumerator yields exactly Riga. If Riga is Nothing, the array still has one element,
        ' so Current will be Nothing rather than the enumerator being empty.
        Dim Righe As IEnumerator(Of DataRow) = CType(New DataRow() {Riga}, IEnumerable(Of DataRow)).GetEnumerator()
        ' A new enumerator starts before its first element, where Current is not valid. This
        ' MoveNext returns True for the single element and leaves Current on Riga, the same state
        ' as an enumerator a caller has already advanced inside a While MoveNext loop.
        Righe.MoveNext()
        ' The enumerator is returned already standing on its only row, so any further MoveNext on
        ' it returns False.
        Return Righe
    End Function
End Module

Partial Public Class FunzioniMagazzino
    ''' <summary>
    ''' Only the caller's Current is read and the enumerator is not moved, so Righe must already be
    ''' on a row after a successful MoveNext. That row must also be a DataRow, or CType throws
    ''' InvalidCastException. A new single-row enumerator is passed on in its place, so the caller
    ''' keeps its position: with three rows and Righe on the second, the call sees row 2 alone, and
    ''' the caller's next MoveNext still reaches row 3.
    ''' </summary>
    Public Function RiempiStrutturaMovimentoMagazzino(ByVal Righe As IEnumerator) As PWKernel.FunzioniMagazzino.MovimentoMagazzino
        Return RiempiStrutturaMovimentoMagazzino(RigheDaDataRow.RigaCorrente(CType(Righe.Current, DataRow)))
    End Function
    ''' <summary>
    ''' Lets a caller holding a single DataRow, for example from Rows(i) or a Select result, fill
    ''' the structure without building and advancing an enumerator itself. RigaCorrente wraps the
    ''' row and positions the enumerator before the call.
    ''' </summary>
    Public Function RiempiStrutturaMagazzino(ByVal Riga As DataRow) As PWKernel.FunzioniMagazzino.Magazzino
        Return RiempiStrutturaMagazzino(RigheDaDataRow.RigaCorrente(Riga))
    End Function
    ''' <summary>
    ''' Same conversion as the IEnumerator overload above, but the row arrives already typed, so no
    ''' cast happens here. A Nothing row reaches the delegated call as an enumerator whose Current
    ''' is Nothing.
    ''' </summary>
    Public Function RiempiStrutturaMovimentoMagazzino(ByVal Riga As DataRow) As PWKernel.FunzioniMagazzino.MovimentoMagazzino
        Return RiempiStrutturaMovimentoMagazzino(RigheDaDataRow.RigaCorrente(Riga))
    End Function
    ''' <summary>
    ''' Adds no handling of its own around the delegated call, so whatever that call returns or
    ''' throws reaches the caller unchanged.
    ''' </summary>
    Public Function RiempiStrutturaListaMovimentazione(ByVal Riga As DataRow) As PWKernel.FunzioniMagazzino.ListaMovimentazione
        Return RiempiStrutturaListaMovimentazione(RigheDaDataRow.RigaCorrente(Riga))
    End Function
    ''' <summary>
    ''' Like the other IEnumerator overloads, only Current is read. It can therefore be called
    ''' inside a loop over a DataTable's Rows enumerator without disturbing that loop.
    ''' </summary>
    Public Function RiempiStrutturaRigaListaMovimentazione(ByVal Righe As IEnumerator) As PWKernel.FunzioniMagazzino.RigaListaMovimentazione
        Return RiempiStrutturaRigaListaMovimentazione(RigheDaDataRow.RigaCorrente(CType(Righe.Current, DataRow)))
    End Function
    ''' <summary>
    ''' Paired with the DataRow overload just below: the enumerator's current row and a directly
    ''' supplied row both end up as an equivalent single-row enumerator in the same call.
    ''' </summary>
    Public Function RiempiStrutturaGiacenzaUbicazione(ByVal Righe As IEnumerator) As PWKernel.FunzioniMagazzino.GiacenzaUbicazione
        Return RiempiStrutturaGiacenzaUbicazione(RigheDaDataRow.RigaCorrente(CType(Righe.Current, DataRow)))
    End Function
    ''' <summary>
    ''' Gives the same result as the IEnumerator overload above when it is given the row that
    ''' enumerator is standing on, because both build the same one-row enumerator.
    ''' </summary>
    Public Function RiempiStrutturaGiacenzaUbicazione(ByVal Riga As DataRow) As PWKernel.FunzioniMagazzino.GiacenzaUbicazione
        Return RiempiStrutturaGiacenzaUbicazione(RigheDaDataRow.RigaCorrente(Riga))
    End Function
    Public Function RiempiStrutturaUbicazioneSuggeritaProdotto(ByVal Righe As IEnumerator) As PWKernel.FunzioniMagazzino.UbicazioneSuggeritaProdotto
        Return RiempiStrutturaUbicazioneSuggeritaProdotto(RigheDaDataRow.RigaCorrente(CType(Righe.Current, DataRow)))
    End Function
    ''' <summary>
    ''' The cast to DataRow happens before RigaCorrente is called, so an enumerator over anything
    ''' other than DataRow objects fails here, before the delegated call runs.
    ''' </summary>
    Public Function RiempiStrutturaListaMovimentazione(ByVal Righe As IEnumerator) As PWKernel.FunzioniMagazzino.ListaMovimentazione
        Return RiempiStrutturaListaMovimentazione(RigheDaDataRow.RigaCorrente(CType(Righe.Current, DataRow)))
    End Function
End Class

Partial Public Class FunzioniAllestimentiVendita
    ''' <summary>
    ''' Only the row is wrapped; the result type is whatever the delegated call produces for that
    ''' single row.
    ''' </summary>
    Public Function RiempiStrutturaRigaAllestimentoInTranisto(ByVal Riga As DataRow) As PWKernel.FunzioniAllestimentiVendita.RigaAllestimentoInTransito
        Return RiempiStrutturaRigaAllestimentoInTranisto(RigheDaDataRow.RigaCorrente(Riga))
    End Function
    ''' <summary>
    ''' Reads Current once and hands on a copy of the position, not the caller's enumerator. Moving
    ''' the caller's enumerator after this returns does not affect the structure already produced.
    ''' </summary>
    Public Function RiempiStrutturaTestataAllestimentoVendita(ByVal Righe As IEnumerator) As PWKernel.FunzioniAllestimentiVendita.TestataAllestimentoVendita
        Return RiempiStrutturaTestataAllestimentoVendita(RigheDaDataRow.RigaCorrente(CType(Righe.Current, DataRow)))
    End Function
    ''' <summary>
    ''' ArrayNote is forwarded as the same ArrayList reference, not a copy. Anything the delegated
    ''' call adds to or removes from it is therefore visible to the caller after return.
    ''' </summary>
    Public Function RiempiStrutturaRigaAllestimento(ByVal Righe As IEnumerator, ByVal ArrayNote As System.Collections.ArrayList) As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento
        Return RiempiStrutturaRigaAllestimento(RigheDaDataRow.RigaCorrente(CType(Righe.Current, DataRow)), ArrayNote)
    End Function
End Class

Partial Public Class FunzioniOrdiniVendita
    ''' <summary>
    ''' Only the row is converted; the notes list goes through unchanged in second position, as in
    ''' the other overloads that take ArrayNote.
    ''' </summary>
    Public Function RiempiStrutturaRigaOrdineDaVista(ByVal Riga As DataRow, ByVal ArrayNote As System.Collections.ArrayList) As PWKernel.FunzioniOrdiniVendita.RigaOrdine
        Return RiempiStrutturaRigaOrdineDaVista(RigheDaDataRow.RigaCorrente(Riga), ArrayNote)
    End Function
    ''' <summary>
    ''' Same shape as the overload above but delegates to a different filling call. Choosing between
    ''' the two depends on which call matches the columns of the row supplied.
    ''' </summary>
    Public Function RiempiStrutturaRigaOrdine(ByVal Riga As DataRow, ByVal ArrayNote As System.Collections.ArrayList) As PWKernel.FunzioniOrdiniVendita.RigaOrdine
        Return RiempiStrutturaRigaOrdine(RigheDaDataRow.RigaCorrente(Riga), ArrayNote)
    End Function
    ''' <summary>
    ''' The row is wrapped, and ArrayNote is passed on as the same reference, so notes collected by
    ''' the call stay in the caller's list.
    ''' </summary>
    Public Function RiempiStrutturaRigaOrdineInTransito(ByVal Riga As DataRow, ByVal ArrayNote As System.Collections.ArrayList) As PWKernel.FunzioniOrdiniVendita.RigaOrdineInTransito
        Return RiempiStrutturaRigaOrdineInTransito(RigheDaDataRow.RigaCorrente(Riga), ArrayNote)
    End Function
End Class

Partial Public Class FunzioniAnagrafiche
    ''' <summary>
    ''' Single-row entry point: no enumerator is needed, and nothing beyond the row is forwarded.
    ''' </summary>
    Public Function RiempiStrutturaImpiantoProduzione(ByVal Riga As DataRow) As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione
        Return RiempiStrutturaImpiantoProduzione(RigheDaDataRow.RigaCorrente(Riga))
    End Function
End Class

Partial Public Class FunzioniAnagraficheCoge
    Public Function RiempiStrutturaContoRiepilogo(ByVal Riga As DataRow) As PWKernel.FunzioniAnagraficheCoge.ContoRiepilogo
        Return RiempiStrutturaContoRiepilogo(RigheDaDataRow.RigaCorrente(Riga))
    End Function
End Class

Partial Public Class FunzioniAttrezzature
    Public Function RiempiStrutturaContrManutenAttrezzatura(ByVal Riga As DataRow) As PWKernel.FunzioniAttrezzature.ContrManutenAttrezzatura
        Return RiempiStrutturaContrManutenAttrezzatura(RigheDaDataRow.RigaCorrente(Riga))
    End Function
End Class

Partial Public Class FunzioniCashflow
    ''' <summary>
    ''' Requires Righe to be positioned on a DataRow, as with every IEnumerator overload in this
    ''' file; an enumerator that has not been advanced yet, or has run past the end, gives no valid
    ''' Current.
    ''' </summary>
    Public Function RiempiStrutturaRecordCashflow(ByVal Righe As IEnumerator) As PWKernel.FunzioniCashflow.RecordCashflow
        Return RiempiStrutturaRecordCashflow(RigheDaDataRow.RigaCorrente(CType(Righe.Current, DataRow)))
    End Function
End Class

Partial Public Class FunzioniContabilita
    Public Function RiempiStrutturaRecordGiornaleSave(ByVal Riga As DataRow) As PWKernel.FunzioniContabilita.RecordGiornaleSave
        Return RiempiStrutturaRecordGiornaleSave(RigheDaDataRow.RigaCorrente(Riga))
    End Function
End Class

Partial Public Class FunzioniControlloQualita
    Public Function RiempiStrutturaRilevazioneBarcodeXPrelievo(ByVal Riga As DataRow) As PWKernel.FunzioniControlloQualita.RilevazioneBarcodeXPrelievo
        Return RiempiStrutturaRilevazioneBarcodeXPrelievo(RigheDaDataRow.RigaCorrente(Riga))
    End Function
    Public Function RiempiStrutturaCapitolatoControllo(ByVal Riga As DataRow) As PWKernel.FunzioniControlloQualita.CapitolatoControllo
        Return RiempiStrutturaCapitolatoControllo(RigheDaDataRow.RigaCorrente(Riga))
    End Function
    Public Function RiempiStrutturaRilevazioneCampioneControlloQualitaLotti(ByVal Riga As DataRow) As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
        Return RiempiStrutturaRilevazioneCampioneControlloQualitaLotti(RigheDaDataRow.RigaCorrente(Riga))
    End Function
End Class

Partial Public Class FunzioniDDTFornitore
    Public Function RiempiStrutturaRigaDDTInTransito(ByVal Riga As DataRow, ByVal ArrayNote As System.Collections.ArrayList) As PWKernel.FunzioniDDTFornitore.RigaDDTInTransito
        Return RiempiStrutturaRigaDDTInTransito(RigheDaDataRow.RigaCorrente(Riga), ArrayNote)
    End Function
    ''' <summary>
    ''' Paired with the DataRow overload further down: both forward ArrayNote unchanged and differ
    ''' only in where the row comes from.
    ''' </summary>
    Public Function RiempiStrutturaRigaDDT(ByVal Righe As IEnumerator, ByVal ArrayNote As System.Collections.ArrayList) As PWKernel.FunzioniDDTFornitore.RigaDDT
        Return RiempiStrutturaRigaDDT(RigheDaDataRow.RigaCorrente(CType(Righe.Current, DataRow)), ArrayNote)
    End Function
    Public Function RiempiStrutturaCollegamentiPrebolleDDT(ByVal Righe As IEnumerator) As PWKernel.FunzioniDDTFornitore.CollegamentiPrebolleDDT
        Return RiempiStrutturaCollegamentiPrebolleDDT(RigheDaDataRow.RigaCorrente(CType(Righe.Current, DataRow)))
    End Function
    ''' <summary>
    ''' Matches the IEnumerator overload above for the same row and the same ArrayNote, since both
    ''' reach the same call with an equivalent single-row enumerator.
    ''' </summary>
    Public Function RiempiStrutturaRigaDDT(ByVal Riga As DataRow, ByVal ArrayNote As System.Collections.ArrayList) As PWKernel.FunzioniDDTFornitore.RigaDDT
        Return RiempiStrutturaRigaDDT(RigheDaDataRow.RigaCorrente(Riga), ArrayNote)
    End Function
End Class

Partial Public Class FunzioniDDTTrasporto
    Public Function RiempiStrutturaRigaDDT(ByVal Riga As DataRow, ByVal ArrayNote As System.Collections.ArrayList) As PWKernel.FunzioniDDTTrasporto.RigaDDT
        Return RiempiStrutturaRigaDDT(RigheDaDataRow.RigaCorrente(Riga), ArrayNote)
    End Function
End Class

Partial Public Class FunzioniDDTVendita
    Public Function RiempiStrutturaRigaDDTVendita(ByVal Riga As DataRow, ByVal ArrayNote As System.Collections.ArrayList) As PWKernel.FunzioniDDTVendita.RigaDDT
        Return RiempiStrutturaRigaDDTVendita(RigheDaDataRow.RigaCorrente(Riga), ArrayNote)
    End Function
    Public Function RiempiStrutturaTestataDDTVendita(ByVal Riga As DataRow) As PWKernel.FunzioniDDTVendita.TestataDDTVendita
        Return RiempiStrutturaTestataDDTVendita(RigheDaDataRow.RigaCorrente(Riga))
    End Function
End Class

Partial Public Class FunzioniDistintaBase
    Public Function RiempiStrutturaDistintaBase(ByVal Riga As DataRow) As PWKernel.FunzioniDistintaBase.DistintaBase
        Return RiempiStrutturaDistintaBase(RigheDaDataRow.RigaCorrente(Riga))
    End Function
    ''' <summary>
    ''' Alternativa is forwarded exactly as given, after the wrapped row; this overload neither
    ''' checks nor changes it.
    ''' </summary>
    Public Function RiempiStrutturaDefinizioneDistintaBaseAlternativa(ByVal Riga As DataRow, ByVal Alternativa As Boolean) As PWKernel.FunzioniDistintaBase.DefinizioneDistintaBaseAlternativa
        Return RiempiStrutturaDefinizioneDistintaBaseAlternativa(RigheDaDataRow.RigaCorrente(Riga), Alternativa)
    End Function
End Class

Partial Public Class FunzioniDocumentale
    Public Function RiempiStrutturaTempScanDoc_Page(ByVal Riga As DataRow) As PWKernel.FunzioniDocumentale.TempScanDoc_Page
        Return RiempiStrutturaTempScanDoc_Page(RigheDaDataRow.RigaCorrente(Riga))
    End Function
    Public Function RiempiStrutturaDocumentProperty(ByVal Riga As DataRow) As PWKernel.FunzioniDocumentale.DocumentProperty
        Return RiempiStrutturaDocumentProperty(RigheDaDataRow.RigaCorrente(Riga))
    End Function
End Class

Partial Public Class FunzioniElementi
    Public Function RiempiStrutturaParametriFinanziari(ByVal Riga As DataRow) As PWKernel.FunzioniElementi.ParametriFinanziari
        Return RiempiStrutturaParametriFinanziari(RigheDaDataRow.RigaCorrente(Riga))
    End Function
End Class

Partial Public Class FunzioniFattureFornitore
    Public Function RiempiStrutturaRigaFatturaInTransito(ByVal Riga As DataRow, ByVal ArrayNote As System.Collections.ArrayList) As PWKernel.FunzioniFattureFornitore.RigaFatturaInTransito
        Return RiempiStrutturaRigaFatturaInTransito(RigheDaDataRow.RigaCorrente(Riga), ArrayNote)
    End Function
    Public Function RiempiStrutturaScadFattEleSuppl(ByVal Riga As DataRow) As PWKernel.FunzioniFattureFornitore.ScadFattEleSuppl
        Return RiempiStrutturaScadFattEleSuppl(RigheDaDataRow.RigaCorrente(Riga))
    End Function
    Public Function RiempiStrutturaSuddIvaFattEleSuppl(ByVal Riga As DataRow) As PWKernel.FunzioniFattureFornitore.SuddIvaFattEleSuppl
        Return RiempiStrutturaSuddIvaFattEleSuppl(RigheDaDataRow.RigaCorrente(Riga))
    End Function
    Public Function RiempiStrutturaRateoRiscontoFatFor(ByVal Riga As DataRow) As PWKernel.FunzioniFattureFornitore.RateoRiscontoFatFor
        Return RiempiStrutturaRateoRiscontoFatFor(RigheDaDataRow.RigaCorrente(Riga))
    End Function
End Class

Partial Public Class FunzioniFattureVendita
    Public Function RiempiStrutturaEsenzioneConai(ByVal Riga As DataRow) As PWKernel.FunzioniFattureVendita.EsenzioneConaiFTVE
        Return RiempiStrutturaEsenzioneConai(RigheDaDataRow.RigaCorrente(Riga))
    End Function
End Class

Partial Public Class FunzioniHR
    ''' <summary>
    ''' The caller's enumerator is read but never handed on, so a loop over its rows is not advanced
    ''' by this call.
    ''' </summary>
    Public Function RiempiStrutturaFestivitaTurni(ByVal Righe As IEnumerator) As PWKernel.FunzioniHR.FestivitaTurni
        Return RiempiStrutturaFestivitaTurni(RigheDaDataRow.RigaCorrente(CType(Righe.Current, DataRow)))
    End Function
    Public Function RiempiStrutturaCorsoDipendente(ByVal Riga As DataRow) As PWKernel.FunzioniHR.CorsoDipendente
        Return RiempiStrutturaCorsoDipendente(RigheDaDataRow.RigaCorrente(Riga))
    End Function
End Class

Partial Public Class FunzioniListini
    ''' <summary>
    ''' DBdata and DBdataTran are ByRef here and are forwarded by reference. If the delegated call
    ''' reassigns either variable, the caller's variables change too.
    ''' RecuperaScontiCategorieProdotti passes through unchanged after the wrapped row.
    ''' </summary>
    Public Function RiempiStrutturaScaglione(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Riga As DataRow, ByVal RecuperaScontiCategorieProdotti As Boolean) As PWKernel.FunzioniListini.Scaglione
        Return RiempiStrutturaScaglione(DBdata, DBdataTran, RigheDaDataRow.RigaCorrente(Riga), RecuperaScontiCategorieProdotti)
    End Function
End Class

Partial Public Class FunzioniLogistica
    ''' <summary>
    ''' Each of the two calendar wrappers reads Current from its own argument. When header and
    ''' detail rows come from different tables, each enumerator must already stand on its own row
    ''' before the call.
    ''' </summary>
    Public Function RiempiStrutturaTestataCalendarioLineaCommerciale(ByVal Righe As IEnumerator) As PWKernel.FunzioniLogistica.TestataCalendarioLineaCommerciale
        Return RiempiStrutturaTestataCalendarioLineaCommerciale(RigheDaDataRow.RigaCorrente(CType(Righe.Current, DataRow)))
    End Function
    Public Function RiempiStrutturaRigaCalendarioLineaCommerciale(ByVal Righe As IEnumerator) As PWKernel.FunzioniLogistica.RigaCalendarioLineaCommerciale
        Return RiempiStrutturaRigaCalendarioLineaCommerciale(RigheDaDataRow.RigaCorrente(CType(Righe.Current, DataRow)))
    End Function
End Class

Partial Public Class FunzioniOrdiniAcquisto
    Public Function RiempiStrutturaRateoRiscontoOrdAcq(ByVal Riga As DataRow) As PWKernel.FunzioniOrdiniAcquisto.RateoRiscontoOrdAcq
        Return RiempiStrutturaRateoRiscontoOrdAcq(RigheDaDataRow.RigaCorrente(Riga))
    End Function
    ''' <summary>
    ''' Takes the enumerator's current row, which must be a DataRow; the caller's enumerator is not
    ''' advanced.
    ''' </summary>
    Public Function RiempiStrutturaTestataOrdineAcquisto(ByVal Righe As IEnumerator) As PWKernel.FunzioniOrdiniAcquisto.TestataOrdineAcquisto
        Return RiempiStrutturaTestataOrdineAcquisto(RigheDaDataRow.RigaCorrente(CType(Righe.Current, DataRow)))
    End Function
End Class

Partial Public Class FunzioniOrdiniContoLavoro
    Public Function RiempiStrutturaTestataOrdineContoLavoro(ByVal Righe As IEnumerator) As PWKernel.FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro
        Return RiempiStrutturaTestataOrdineContoLavoro(RigheDaDataRow.RigaCorrente(CType(Righe.Current, DataRow)))
    End Function
    Public Function RiempiStrutturaReferenzaRiga(ByVal Riga As DataRow) As PWKernel.FunzioniOrdiniContoLavoro.ReferenzaRiga
        Return RiempiStrutturaReferenzaRiga(RigheDaDataRow.RigaCorrente(Riga))
    End Function
    ''' <summary>
    ''' DistinteRiga and ArrayNote are both ArrayList, so swapping them would still compile. They
    ''' are forwarded in this order, and each is passed as the same reference the caller gave.
    ''' </summary>
    Public Function RiempiStrutturaRigaOrdineContoLavoro(ByVal Riga As DataRow, ByVal DistinteRiga As System.Collections.ArrayList, ByVal ArrayNote As System.Collections.ArrayList) As PWKernel.FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro
        Return RiempiStrutturaRigaOrdineContoLavoro(RigheDaDataRow.RigaCorrente(Riga), DistinteRiga, ArrayNote)
    End Function
    ''' <summary>
    ''' Same delegated call as the IEnumerator overload above, reached from a row the caller already
    ''' holds.
    ''' </summary>
    Public Function RiempiStrutturaTestataOrdineContoLavoro(ByVal Riga As DataRow) As PWKernel.FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro
        Return RiempiStrutturaTestataOrdineContoLavoro(RigheDaDataRow.RigaCorrente(Riga))
    End Function
End Class

Partial Public Class FunzioniOrdiniProduzione
    Public Function RiempiStrutturaProgrammaProduzione(ByVal Riga As DataRow) As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione
        Return RiempiStrutturaProgrammaProduzione(RigheDaDataRow.RigaCorrente(Riga))
    End Function
    Public Function RiempiStrutturaRigaOrdineProduzione(ByVal Riga As DataRow, ByVal ArrayNote As System.Collections.ArrayList) As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
        Return RiempiStrutturaRigaOrdineProduzione(RigheDaDataRow.RigaCorrente(Riga), ArrayNote)
    End Function
    Public Function RiempiStrutturaVersamentoProduzione(ByVal Riga As DataRow) As PWKernel.FunzioniOrdiniProduzione.VersamentoProduzione
        Return RiempiStrutturaVersamentoProduzione(RigheDaDataRow.RigaCorrente(Riga))
    End Function
    Public Function RiempiStrutturaDifettosita(ByVal Righe As IEnumerator) As PWKernel.FunzioniOrdiniProduzione.Difettosita
        Return RiempiStrutturaDifettosita(RigheDaDataRow.RigaCorrente(CType(Righe.Current, DataRow)))
    End Function
    ''' <summary>
    ''' The four Integer bounds follow the wrapped row in the same order they arrive. None are
    ''' checked or reordered here, so any range rule between start and end values is left to the
    ''' delegated call.
    ''' </summary>
    Public Function RiempiStrutturaCaricoProduzione(ByVal Riga As DataRow, ByVal DataInizioProgr As Integer, ByVal DataFineProgr As Integer, ByVal DataInizioFase As Integer, ByVal DataFineFase As Integer) As PWKernel.FunzioniOrdiniProduzione.CaricoProduzione
        Return RiempiStrutturaCaricoProduzione(RigheDaDataRow.RigaCorrente(Riga), DataInizioProgr, DataFineProgr, DataInizioFase, DataFineFase)
    End Function
    ''' <summary>
    ''' Matches the DataRow overload of the same name above for the row Righe is standing on.
    ''' </summary>
    Public Function RiempiStrutturaProgrammaProduzione(ByVal Righe As IEnumerator) As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione
        Return RiempiStrutturaProgrammaProduzione(RigheDaDataRow.RigaCorrente(CType(Righe.Current, DataRow)))
    End Function
    Public Function RiempiStrutturaRilevazioneOre(ByVal Riga As DataRow) As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre
        Return RiempiStrutturaRilevazioneOre(RigheDaDataRow.RigaCorrente(Riga))
    End Function
    Public Function RiempiStrutturaCombinazionePresseStampiMescoleSuOrdine(ByVal Riga As DataRow) As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine
        Return RiempiStrutturaCombinazionePresseStampiMescoleSuOrdine(RigheDaDataRow.RigaCorrente(Riga))
    End Function
    Public Function RiempiStrutturaCombinazionePresseStampiMescole_Parametro(ByVal Riga As DataRow) As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescole_Parametro
        Return RiempiStrutturaCombinazionePresseStampiMescole_Parametro(RigheDaDataRow.RigaCorrente(Riga))
    End Function
End Class

Partial Public Class FunzioniPackingList
    Public Function RiempiStrutturaDettaglioRigaPackingList(ByVal Riga As DataRow) As PWKernel.FunzioniPackingList.DettaglioRigaPackingList
        Return RiempiStrutturaDettaglioRigaPackingList(RigheDaDataRow.RigaCorrente(Riga))
    End Function
End Class

Partial Public Class FunzioniPegasoWeb
    Public Function RiempiStrutturaAccesso(ByVal Riga As DataRow) As PWKernel.FunzioniPegasoWeb.StrutturaAccesso
        Return RiempiStrutturaAccesso(RigheDaDataRow.RigaCorrente(Riga))
    End Function
End Class

Partial Public Class FunzioniProdotti
    ''' <summary>
    ''' Both language-description lists share the ArrayList type, so their order cannot be checked
    ''' by the compiler. They are forwarded in the order received, each as the caller's own
    ''' reference.
    ''' </summary>
    Public Function RiempiStrutturaProdotto(ByVal Riga As DataRow, ByVal DescrizioniInLingua As System.Collections.ArrayList, ByVal DescrizioniBreviInLingua As System.Collections.ArrayList) As PWKernel.FunzioniProdotti.Prodotto
        Return RiempiStrutturaProdotto(RigheDaDataRow.RigaCorrente(Riga), DescrizioniInLingua, DescrizioniBreviInLingua)
    End Function
    Public Function RiempiStrutturaApprovigionamentoProdotto(ByVal Riga As DataRow) As PWKernel.FunzioniProdotti.ApprovigionamentoProdotto
        Return RiempiStrutturaApprovigionamentoProdotto(RigheDaDataRow.RigaCorrente(Riga))
    End Function
    Public Function RiempiStrutturaImballoProdotto(ByVal Riga As DataRow) As PWKernel.FunzioniProdotti.ImballoProdotto
        Return RiempiStrutturaImballoProdotto(RigheDaDataRow.RigaCorrente(Riga))
    End Function
End Class

Partial Public Class FunzioniReclami
    ''' <summary>
    ''' Reads only Current. A caller that already holds the DataRow can use the overload below
    ''' without first positioning an enumerator.
    ''' </summary>
    Public Function RiempiStrutturaDDTRientroReclamo(ByVal Righe As IEnumerator) As PWKernel.FunzioniReclami.DDTRientroReclamo
        Return RiempiStrutturaDDTRientroReclamo(RigheDaDataRow.RigaCorrente(CType(Righe.Current, DataRow)))
    End Function
    ''' <summary>
    ''' Builds the same one-row enumerator the IEnumerator overload above builds from its Current,
    ''' so both give the same structure for the same row.
    ''' </summary>
    Public Function RiempiStrutturaDDTRientroReclamo(ByVal Riga As DataRow) As PWKernel.FunzioniReclami.DDTRientroReclamo
        Return RiempiStrutturaDDTRientroReclamo(RigheDaDataRow.RigaCorrente(Riga))
    End Function
End Class

Partial Public Class FunzioniScadenziari
    Public Function RiempiStrutturaScadenza(ByVal Riga As DataRow) As PWKernel.FunzioniScadenziari.Scadenza
        Return RiempiStrutturaScadenza(RigheDaDataRow.RigaCorrente(Riga))
    End Function
    ''' <summary>
    ''' ListaTesti is passed through as the same reference, after the wrapped row.
    ''' </summary>
    Public Function RiempiStrutturaConfAvvisoPagamento(ByVal Riga As DataRow, ByVal ListaTesti As System.Collections.ArrayList) As PWKernel.FunzioniScadenziari.ConfAvvisoPagamento
        Return RiempiStrutturaConfAvvisoPagamento(RigheDaDataRow.RigaCorrente(Riga), ListaTesti)
    End Function
    Public Function RiempiStrutturaTestataPagamento(ByVal Riga As DataRow) As PWKernel.FunzioniScadenziari.TestataPagamento
        Return RiempiStrutturaTestataPagamento(RigheDaDataRow.RigaCorrente(Riga))
    End Function
End Class

Partial Public Class FunzioniGestioneAccessiHR
    ''' <summary>
    ''' Wraps the row and nothing else; any exception from the delegated call goes straight back to
    ''' the caller.
    ''' </summary>
    Public Function RiempiStrutturaAnagraficaOspite(ByVal Riga As DataRow) As PWKernel.FunzioniGestioneAccessiHR.AnagraficaOspite
        Return RiempiStrutturaAnagraficaOspite(RigheDaDataRow.RigaCorrente(Riga))
    End Function
    Public Function RiempiStrutturaRegistroOspiti(ByVal Riga As DataRow) As PWKernel.FunzioniGestioneAccessiHR.RegistroAccessiOspiti
        Return RiempiStrutturaRegistroOspiti(RigheDaDataRow.RigaCorrente(Riga))
    End Function
End Class

Partial Public Class FunzioniResiComm
    ''' <summary>
    ''' Like every DataRow overload in this file, this one does nothing but wrap the row through
    ''' RigaCorrente and forward it. Any change to how a single row is presented, such as to its
    ''' enumerator position, is therefore made in RigaCorrente and applies to all of them.
    ''' </summary>
    Public Function RiempiStrutturaResiduoRigaReso(ByVal Riga As DataRow) As PWKernel.FunzioniResiComm.ResiduoRigaReso
        Return RiempiStrutturaResiduoRigaReso(RigheDaDataRow.RigaCorrente(Riga))
    End Function
End Class
