' Deletes a supplier invoice with everything attached to it, and files a supplier invoice document
' into the archive as a new version. Deletion runs inside transactions the caller owns, on both
' the company database and the archive database. On any failure it logs the error and returns
' False, leaving rollback to the caller. Archiving comes as a pair: an outer overload opens both
' connections and transactions, calls the inner overload, and commits or rolls back both together
' depending on the returned document key. A last helper reads header notes on its own connection,
' with no transaction.
Imports System.Data
Imports System.Data.Odbc
Imports System.IO
Imports PWKernel.FunzioniFatture
Imports TelnoVan
Imports PWKernel.FunzioniScadenziari
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniDocumentale
Imports PWKernel.FunzioniGestioneWorkFlow

Partial Public Class FunzioniFattureFornitore


    ''' <summary>
    ''' Works on the caller's open connections and transactions and never commits or rolls back, so
    ''' a False return must be followed by a rollback of both transactions. Steps run in a fixed
    ''' order: rows, then dependent data, then the header row. Only after that come the progress
    ''' recalculation of the orders and DDTs the rows came from, the cost distribution, the linked
    ''' proposals and the premium links.
    ''' </summary>
    Public Function EliminaFatturaFornitore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveFattura As Integer) As Boolean

        Try

            Dim FunzScad As New FunzioniAnagrafiche(Login)
            ' Keys of purchase orders, subcontracting orders and DDTs referenced by the deleted
            ' rows. Each key is stored once, so each header is recalculated once: three rows of
            ' order 40 give a single entry.
            Dim OrdiniEvasi, OrdiniContoLavoroEvasi As New ArrayList
            Dim DDTevasi As New ArrayList
            Dim ChiaveDocumento As New ArrayList
            Dim Causale As New FunzioniAnagrafiche.CausaleAcquisto

            ' Header read before anything is deleted. Its notification key and invoice key are
            ' used again near the end, after the header row is gone.
            Dim FatturaTestata As TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura)
            Causale = FunzScad.RecuperaCausaleAcquisto(DBdata, DBdataTran, FatturaTestata.Causale)
            ' If() turns a Nothing code into an empty string, so a causal that cannot be found
            ' stops the deletion, with the causal code in the message, before any row is touched.
            If If(Causale.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & FatturaTestata.Causale)

            'NORMALE----------------------------------------------------------------------------------------------------
            If FatturaTestata.TipoFattura = FunzioniFattureFornitore.TipoFatturaFornitore.FatturaFornitore Then
                ' For plain invoices each row is deleted through EliminaRigaFatturaFornitore. The
                ' order type, order key and DDT key are then read from the row object still in
                ' memory, so the documents to recalculate are collected after the row is gone.
                Dim ListaDettagli As ArrayList = RecuperaRigheFatturaFornitore(DBdata, DBdataTran, ChiaveFattura, True, ModalitaRestituzioneNota.TextBox, "")
                For Each RigaDettaglio As RigaFattura In ListaDettagli
                    'chiavi da elaborare per ricalcolare giacenze
                    If EliminaRigaFatturaFornitore(DBdata, DBdataTran, RigaDettaglio, False, False, False, False, ChiaveDocumento) = False Then Throw New Exception("er_EliminaRigaFatturaFornitore")

                    'ORDINI DI ACQUISTO-----------------------------------------
                    If RigaDettaglio.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineDiAcquisto Then
                        'Aggiornamento avanzamento della fatturazione testata ordine di acquisto
                        If OrdiniEvasi.Contains(RigaDettaglio.ChiaveOrdine) = False Then OrdiniEvasi.Add(RigaDettaglio.ChiaveOrdine)

                        'ORDINI DI CONTO LAVORO
                    ElseIf RigaDettaglio.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineDiLavorazione Then
                        'Aggiornamento avanzamento della fatturazione testata ordine di contoDL
                        If OrdiniContoLavoroEvasi.Contains(RigaDettaglio.ChiaveOrdine) = False Then OrdiniContoLavoroEvasi.Add(RigaDettaglio.ChiaveOrdine)
                    End If

                    'fatture su DDT Fornitore
                    If RigaDettaglio.ChiaveDDT > 0 Then
                        ' Rows with a DDT key of zero or below are not collected.
                        If DDTevasi.Contains(RigaDettaglio.ChiaveDDT) = False Then
                            DDTevasi.Add(RigaDettaglio.ChiaveDDT)
                        End If
                    End If
                Next

                'Cancello le righe stornate, ma non faccio ricalcolo della fattura.
                Dim ListaRigheAccontoStornato As ArrayList = RecuperaRigheFatturaAccontoStornate(DBdata, DBdataTran, ChiaveFattura, False, ModalitaRestituzioneNota.TextBox)
                ' Reversed advance rows are deleted one by one, and any failure aborts the whole
                ' deletion.
                For Each RigaDettaglio As RigaFatturaAccontoStornata In ListaRigheAccontoStornato
                    If EliminaRigaFatturaAccontoStornata(DBdata, DBdataTran, RigaDettaglio.Chiave, False, True, True) = False Then Throw New Exception("er_EliminaRigaFatturaAccontoStornata")
                Next
            ElseIf FatturaTestata.TipoFattura = FunzioniFattureFornitore.TipoFatturaFornitore.FatturaAcconto Then
                ' Advance invoices have their own row set, deleted through
                ' EliminaRigaFatturaAcconto. Any other invoice type skips row deletion and goes
                ' straight to the schedules.
                Dim ListaDettagli As ArrayList = RecuperaRigheFatturaAcconto(DBdata, DBdataTran, ChiaveFattura, False, ModalitaRestituzioneNota.TextBox)
                For Each RigaDettaglio As RigaFatturaAcconto In ListaDettagli
                    If EliminaRigaFatturaAcconto(DBdata, DBdataTran, RigaDettaglio.Chiave, False, True) = False Then Throw New Exception("er_EliminaRigaFatturaAcconto")
                Next
            End If

            'Cancello le scadenze
            If EliminaScadenzeFatturaFornitore(DBdata, DBdataTran, ChiaveFattura) = False Then Throw New Exception("er_EliminaScadenzeFatturaFornitore_" & ChiaveFattura)

            'cancello la distribuzione personalizzata delle scadenze e della banca
            Dim FunzScadenziario As New FunzioniScadenziari(Login)
            ' Schedules are cleared twice: first the invoice's own schedules, then the per-invoice
            ' custom split of schedules and bank kept by the schedule functions for the supplier
            ' side.
            If FunzScadenziario.EliminaScadenzeDaChiaveFattura(DBdata, DBdataTran, ChiaveFattura, FunzioniScadenziari.TipoScadenziario.Fornitore) = False Then Throw New Exception("er_EliminaScadenzeDaChiaveFattura")

            'cancello eventuali tariffe doganali inserite nella fattura
            If EliminaTariffaDoganaleDaKFattura(DBdata, DBdataTran, ChiaveFattura) = False Then Throw New Exception("er_EliminaTariffaDoganaleDaKFattura_" & ChiaveFattura)

            'uso i dati di testata della fattura
            Dim TestataAggiornata As TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura)
            ' Header re-read after rows, schedules and tariffs are removed, so the exemption
            ' adjustment below uses the header as it now stands. A key of zero or below means it
            ' could not be read.
            If TestataAggiornata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore_" & ChiaveFattura)
            ' Only an invoice tied to an exemption declaration changes that declaration's used
            ' amount.
            If TestataAggiornata.EsenzioneIva > 0 Then
                Dim FunzElem As New FunzioniElementi(Login)

                'DICHIARAZIONI D'INTENTO
                Dim Dichiarazione As FunzioniElementi.DichiarazioneEsenzione = FunzElem.PrelevaDichiarazioneEsenzione(DBdata, DBdataTran, TestataAggiornata.EsenzioneIva)
                If Dichiarazione.Codice <= 0 Then Throw New Exception("er_PrelevaDichiarazioneEsenzione_" & TestataAggiornata.EsenzioneIva)

                ' Deleting a credit note adds its exempt total back; deleting any other invoice
                ' subtracts it. With ValoreUtilizzato 10000 and TotEsenzione 2500, the new value
                ' is 12500 for a credit note and 7500 otherwise.
                Dim NuovoValoreUtilizzato As Decimal = 0
                'NUOVO ALGORITMO 07/02/2014------------------------------------------------
                If Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore OrElse Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi Then
                    NuovoValoreUtilizzato = Dichiarazione.ValoreUtilizzato + TestataAggiornata.TotEsenzione
                Else
                    NuovoValoreUtilizzato = Dichiarazione.ValoreUtilizzato - TestataAggiornata.TotEsenzione
                End If
                ' Every other field of the declaration is passed back as it was read, so only the
                ' used value changes.
                If FunzElem.ModificaDichiarazioneEsenzione(DBdata, DBdataTran, Dichiarazione.Codice, Dichiarazione.NumeroEsenzione, Dichiarazione.Protocollo, Dichiarazione.RilasciatoDa, Dichiarazione.AssoggettamentoFiscale, Dichiarazione.DataInizio, Dichiarazione.DataFine, Dichiarazione.Nota, Dichiarazione.ValorePlafond, NuovoValoreUtilizzato, Dichiarazione.DataRilascio) = False Then
                    Throw New Exception("er_ModificaDichiarazioneEsenzione_" & Dichiarazione.Codice)
                End If
            End If

            'Recupero lista note: funzione migliorata, recupera le note anche se cancellate
            Dim ListaNote As ArrayList = RecuperaNoteTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura, ModalitaRestituzioneNota.TextBox, NoteDaRecuperare.Tutte)
            ' A Nothing list skips the loop without error. The list includes deleted notes too, so
            ' every stored note row of the header is removed.
            If ListaNote Is Nothing = False Then
                For Each Nota As Nota In ListaNote
                    If Not EliminaNotaTestataFatturaFornitore(DBdata, DBdataTran, Nota.Chiave) Then Throw New Exception("er_EliminaNotaTestataFatturaFornitore_" & Nota.Chiave)
                Next
            End If

            'cancello gli allegati
            Dim ListaAllegati As ArrayList = RecuperaListaAllegati(DBdata, DBdataTran, ChiaveFattura)
            If ListaAllegati Is Nothing = False Then
                For Each Allegato As AllegatoFattura In ListaAllegati
                    ' Attachments take the archive connection and transaction as well, so their
                    ' removal is undone together with the rest when the caller rolls back both.
                    If EliminaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Allegato.Chiave) = False Then Throw New Exception("er_EliminaAllegato")
                Next
            End If

            'testo se c'era associazione con una fattura imposta e se sì ri-abilito il documento al download
            If FatturaTestata.ChiaveNotifica > 0 Then
                ' Clears the notification document fields to zero, calls LegaFatturaNotifica with
                ' True on the same invoice and notification pair, and sets the e-invoice back to
                ' not viewed. The keys come from the header read at the start.
                If AggiornaDocNotifica(DBdata, DBdataTran, FatturaTestata.ChiaveNotifica, 0, 0, 0) = False Then Throw New Exception("er_AggiornaDocNotifica_" & FatturaTestata.ChiaveNotifica)
                If LegaFatturaNotifica(DBdata, DBdataTran, FatturaTestata.Chiave, FatturaTestata.ChiaveNotifica, True) = False Then Throw New Exception("er_LegaFatturaNotifica_" & FatturaTestata.ChiaveNotifica)
                'IMPOSTO DI NUOVO IL DOCUMENTO A "NON VISUALIZZATO"
                If AggiornaStatoFatturaElettronica(DBdata, DBdataTran, FatturaTestata.ChiaveNotifica, FunzioniFattureFornitore.StatoFattura.NonVisualizzata) = False Then Throw New Exception("er_AggiornaStatoFatturaElettronica_" & FatturaTestata.ChiaveNotifica)
            End If

            'COGE
            '-----------------------------------------------------------------------------
            'Controllo se ci sono righe legate in COGE, PER ORA cancello
            'in questa funzione DEVO controllare SOLO la presenza di proposte legate per Fattura Fornitore
            If EliminaCOGEDaKFattura(DBdata, DBdataTran, ChiaveFattura) = False Then Throw New Exception("er_EliminaCOGEDaKFattura_" & ChiaveFattura)
            '-----------------------------------------------------------------------------

            'COANAL
            If EliminaCoAnDaKFattura(DBdata, DBdataTran, ChiaveFattura) = False Then Throw New Exception("er_EliminaCOanDaKFattura_" & ChiaveFattura)
            'COIMMO
            If EliminaCoImDaKFattura(DBdata, DBdataTran, ChiaveFattura) = False Then Throw New Exception("er_EliminaCoImDaKFattura_" & ChiaveFattura)
            'CESP
            If EliminaCespDaKFattura(DBdata, DBdataTran, ChiaveFattura) = False Then Throw New Exception("er_EliminaCespDaKFattura_" & ChiaveFattura)
            'RATEO - RISCONTO
            If EliminaRateoRiscontroDaKFatt(DBdata, DBdataTran, ChiaveFattura) = False Then Throw New Exception("er_EliminaRateoRiscontroDaKFatt_" & ChiaveFattura)

            Dim Chiave As New Collections.Specialized.StringCollection
            Chiave.Add("CHIAVE=" & ChiaveFattura)
            ' The header row of dt_fatfor_head is removed only after every dependent record above.
            ' Any result other than Ok aborts.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatfor_head", Chiave, True) <> TelnoVan.TelnoVan.stResult.Ok Then Throw New Exception("er_EliminaFatturaFornitore")

            'aggiorno testata ordine (avanzamento fatturazione)
            If OrdiniEvasi.Count > 0 Then
                ' Progress recalculation runs after the header delete, so orders, subcontracting
                ' orders and DDTs are reassessed with this invoice already removed.
                Dim Ordini As New FunzioniOrdiniAcquisto(Login)
                For Each Ordine As Integer In OrdiniEvasi
                    If Ordini.AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto(DBdata, DBdataTran, Ordine) = False Then Throw New Exception("er_AggiornaTestataOrdineAcquisto")
                Next
            End If

            'aggiorno testata ordine di lavorazione (avanzamento fatturazione)
            If OrdiniContoLavoroEvasi.Count > 0 Then
                Dim OrdiniDL As New FunzioniOrdiniContoLavoro(Login)
                For Each Ordine As Integer In OrdiniContoLavoroEvasi
                    If OrdiniDL.AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro(DBdata, DBdataTran, Ordine) = False Then Throw New Exception("er_AggiornaTestataOrdineAcquisto")
                Next
            End If

            'aggiorno testata DDT Fornitore (avanzamento fatturazione)
            If DDTevasi.Count > 0 Then
                Dim Funzdocumento As New FunzioniDDTFornitore(Login)
                For Each DDT As Integer In DDTevasi
                    If Funzdocumento.AggiornaAvanzamentoFatturazioneTestataDDTFornitore(DBdata, DBdataTran, DDT) = False Then Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataDDTFornitore")
                Next
            End If

            ' The invoice is checked first as the origin of a cost distribution (key in the first
            ' position). Only if that finds nothing is it checked as a destination (key in the
            ' third position). An invoice that is both is handled only as an origin.
            If ControllaPresenzaDistribuzione(DBdata, DBdataTran, FatturaTestata.Chiave, 0, 0, 0) = True Then
                'devo annullare la distribuzione
                Dim DatiDistribuzione As List(Of Distribuzione) = RecuperaListaDatiDistribuzioniDaOrigine(DBdata, DBdataTran, FatturaTestata.Chiave, 0)
                ' Distribution data is read before the cancellation, so the row lists, method and
                ' column are still at hand for redistributing afterwards. A Nothing list aborts.
                If DatiDistribuzione Is Nothing = True Then Throw New Exception("er_RecuperaListaDatiDistribuzioniDaOrigine_" & FatturaTestata.Chiave)

                ' After cancelling, each stored distribution is run again through
                ' DistribuisciCosti, with True as the last argument, on its own origin and
                ' destination row lists.
                If AnnullaDistribuzioneCosti(DBdata, DBdataTran, FatturaTestata.Chiave, 0, 0, 0) = False Then Throw New Exception("er_AnnullaDistribuzioneCosti_" & FatturaTestata.Chiave)

                'annullata la distribuzione, devo ricalcolare la ListaRigheDestinazione nel caso sia un ddt, ma solo in fase di eliminazione del DDT
                For Each ListaCostiDistribuiti As Distribuzione In DatiDistribuzione
                    'SE LA DISTRIBUZIONE PROVIENE DA UN DOCUMENTO G&C DEVO RICALCOLARE LE FATTURE G&C
                    If DistribuisciCosti(DBdata, DBdataTran, ListaCostiDistribuiti.ListaRigheFattOrigine, ListaCostiDistribuiti.ListaRigheFattDestinazione, ListaCostiDistribuiti.Metodo, ListaCostiDistribuiti.Colonna, True) = False Then Throw New Exception("er_DistribuisciCosti_" & ListaCostiDistribuiti.ListaRigheFattOrigine & "_" & ListaCostiDistribuiti.ListaRigheFattDestinazione)
                Next
            ElseIf ControllaPresenzaDistribuzione(DBdata, DBdataTran, 0, 0, FatturaTestata.Chiave, 0) = True Then
                'devo annullare la distribuzione
                Dim DatiDistribuzione As List(Of Distribuzione) = RecuperaListaDatiDistribuzioniDaDestinazione(DBdata, DBdataTran, FatturaTestata.Chiave, 0)
                ' Same sequence as the origin branch, with the invoice key in the destination
                ' position.
                If DatiDistribuzione Is Nothing = True Then Throw New Exception("er_RecuperaListaDatiDistribuzioniDaDestinazione_" & FatturaTestata.Chiave)

                If AnnullaDistribuzioneCosti(DBdata, DBdataTran, 0, 0, FatturaTestata.Chiave, 0) = False Then Throw New Exception("er_AnnullaDistribuzioneCosti_" & FatturaTestata.Chiave)

                'annullata la distribuzione, devo ricalcolare la ListaRigheDestinazione nel caso sia un ddt, ma solo in fase di eliminazione del DDT
                For Each ListaCostiDistribuiti As Distribuzione In DatiDistribuzione
                    'SE LA DISTRIBUZIONE PROVIENE DA UN DOCUMENTO G&C DEVO RICALCOLARE LE FATTURE G&C
                    If DistribuisciCosti(DBdata, DBdataTran, ListaCostiDistribuiti.ListaRigheFattOrigine, ListaCostiDistribuiti.ListaRigheFattDestinazione, ListaCostiDistribuiti.Metodo, ListaCostiDistribuiti.Colonna, True) = False Then Throw New Exception("er_DistribuisciCosti_" & ListaCostiDistribuiti.ListaRigheFattOrigine & "_" & ListaCostiDistribuiti.ListaRigheFattDestinazione)
                Next
            End If

            Dim FunzioniContabilita As New FunzioniContabilita(Login)
            ' Ok means linked proposals exist, so the esterometro proposals of this invoice are
            ' deleted. Err aborts. Any other result leaves nothing to do.
            Select Case FunzioniContabilita.ControllaPresenzaProposteLegate(DBdata, DBdataTran, FatturaTestata.Chiave, 0)
                Case TelnoVan.TelnoVan.stResult.Ok
                    If FunzioniContabilita.EliminaProposteEsterometroDaChiaveFattForn(DBdata, DBdataTran, FatturaTestata.Chiave) = False Then Throw New Exception("er_EliminaProposteEsterometroDaChiaveFattForn_" & FatturaTestata.Chiave)
                Case TelnoVan.TelnoVan.stResult.Err
                    Throw New Exception("er_ControllaPresenzaProposteLegate_" & FatturaTestata.Chiave)
            End Select

            'EFFETTUATE LE CANCELLAZIONI DELLE RIGHE E DELLA TESTATA PER LA GESTIONE DEL PREMIO SCONTO DEVO FARE ANCHE L'AGGIORNAMENTO DELLE FATTURE
            'COLLEGATE ALL'EVENTUALE PREMIO COLLEGATO A QUESTA FATTURA.
            Dim FPremio As New FunzioniPremi(Login)
            ' Each premium that lists this invoice has it excluded from its linked invoices. An
            ' empty list skips the loop.
            Dim lstChiaviPremio As ArrayList = FPremio.RecuperaListaPremiDaFattura(DBdata, DBdataTran, ChiaveFattura, FunzioniAnagrafiche.TipoCausale.Acquisto)
            For Each ChiaveP As Integer In lstChiaviPremio
                'vado ad aggiornare la lista delle chiavi delle fatture collegate al premio
                If Not FPremio.ModificaListaFattureCollegate(DBdata, DBdataTran, ChiaveP, ChiaveFattura, FunzioniPremi.Modalita.Escludi, FunzioniAnagrafiche.TipoCausale.Acquisto) Then Throw New Exception("er_ModificaListaFattureCollegate_" & ChiaveP)
            Next
            ' Reached only when every step above succeeded.
            Return True

        Catch ex As Exception
            ' Any failure, thrown here or by a callee, is logged with the current user and turned
            ' into False. Nothing is rolled back here.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#Region "FATTURE FORNITORE"

    ''' <summary>
    ''' Self-contained entry point: opens the company database and the archive database, each with
    ''' its own transaction, and archives through the overload that takes connections. Returns the
    ''' new document key, or 0 on any failure, in which case both transactions are rolled back.
    ''' </summary>
    Public Function ArchiviaDocFatturaFornitore(ByVal ChiaveFattura As String, ByVal IndirizzoFileTemporaneo As String, ByVal InsertAllegato As Boolean, ByVal OriginalUploadedFile As String, Optional ByVal DataDocumento As Integer = 0, Optional ByVal AggiunteFileName As String = "") As Integer
        Dim DBX As New OdbcConnection
        Dim DBXTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            DBX.ConnectionString = Login.DBAziendaString
            DBX.Open()
            DBXTran = DBX.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            ' A key of zero or below from the inner call is turned into an exception, so both
            ' transactions roll back.
            Dim NewChiave As Integer = ArchiviaDocFatturaFornitore(DBX, DBXTran, DBArchivio, DBArchivioTran, ChiaveFattura, IndirizzoFileTemporaneo, InsertAllegato, OriginalUploadedFile, DataDocumento, AggiunteFileName)
            If NewChiave <= 0 Then Throw New Exception("er_ArchiviaDocOrdineAcquisto")

            ' The company transaction is committed first and then cleared. If the archive commit
            ' then fails, the catch does not try to roll back a transaction already committed.
            DBXTran.Commit()
            DBXTran = Nothing
            DBArchivioTran.Commit()

            DBX.Close()
            DBArchivio.Close()
            Return NewChiave
        Catch ex As Exception
            ' Only transactions still set are rolled back.
            If DBXTran IsNot Nothing Then DBXTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            ' Closes any connection still open, which covers the exception path; on success both
            ' are already closed.
            If DBX.State <> Data.ConnectionState.Closed Then
                DBX.Close()
            End If
            If DBArchivio.State <> Data.ConnectionState.Closed Then
                DBArchivio.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Works inside the caller's transactions on both databases and returns the new document key,
    ''' or 0 on failure, without rolling back. It first clears what depends on an existing archived
    ''' document and builds the file name and description. It then saves the file, sets search
    ''' filters, marks older versions obsolete, flags the header as printed and, if asked, records
    ''' the file as an attachment.
    ''' </summary>
    Public Function ArchiviaDocFatturaFornitore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveFattura As String, ByVal IndirizzoFileTemporaneo As String, ByVal InsertAllegato As Boolean, ByVal OriginalUploadedFile As String, Optional ByVal DataDocumento As Integer = 0, Optional ByVal AggiunteFileName As String = "") As Integer
        Try
            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
            Dim FunzioniInvioDocumenti As New FunzioniInvioDocumenti(Login)
            Dim FatturaTestata As TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura)
            If FatturaTestata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore")

            'controllo che non ci siano già documenti associati
            Dim DocumentoAssociato As DocumentProperty = FunzioniDocumentale.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, FatturaTestata.Chiave, "FATTURAFORNITORE")
            ' An existing document with Versione -1 is deleted outright. With any other version it
            ' stays in the archive but is removed from the mail sending area and the transit area.
            If DocumentoAssociato.Codice > 0 Then
                If DocumentoAssociato.Versione = -1 Then
                    If Not FunzioniDocumentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, DocumentoAssociato) Then Throw New Exception("er_EliminaFile_" & DocumentoAssociato.Codice)
                Else
                    If FunzioniInvioDocumenti.EliminaListaDocumentiDaAreaDiInvioMail(DBdata, DBdataTran, CStr(DocumentoAssociato.Codice), False) = False Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiInvioMail_" & DocumentoAssociato.Codice)
                    If FunzioniInvioDocumenti.EliminaListaDocumentiDaAreaDiTransito(DBdata, DBdataTran, CStr(DocumentoAssociato.Codice), False) = False Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiTransito_" & DocumentoAssociato.Codice)
                End If

            End If

            'prepara parametri chiamata archiviazione
            Dim NewVersione As Integer = 0
            ' Existing version 2 gives 3; existing version -1, deleted just above, gives 0; no
            ' existing document gives 0.
            If DocumentoAssociato.Codice > 0 Then 'archiviazione documento esistente, incremento versione
                NewVersione = DocumentoAssociato.Versione + 1
            Else 'primo archiviazione doc associato a testata in crea o edit documento
                NewVersione = 0
            End If
            ' The name is built as FATFOR_number, then _additions if any, then _version if above
            ' zero, then the extension. Invoice 125 with additions REV, version 3 and an uploaded
            ' scan.png gives FATFOR_125_REV_3.png.
            Dim FileName As String = "FATFOR_" & FatturaTestata.Numero
            Dim NomeFileAggiunte As String = ""
            Dim AllegatoEstensione As String = ""
            'se devo aggiungere info al nome del file sistemo la variabile FileName e NomeFileAggiunte
            If If(AggiunteFileName, "").Trim <> "" Then
                'il file attuale ha già delle aggiunte al nome file che devono essere consevate
                NomeFileAggiunte = AggiunteFileName
                FileName &= "_" & NomeFileAggiunte
            End If
            'se modifico il documento allora devo aggiornare il nome del file
            If NewVersione > 0 Then
                FileName &= "_" & NewVersione
            End If

            If InsertAllegato = True AndAlso OriginalUploadedFile <> "" Then
                ' The extension is everything after the last dot of the uploaded name, so
                ' report.v2.pdf gives pdf; a name with no dot gives the whole name. Without an
                ' uploaded attachment the file is treated as pdf.
                AllegatoEstensione = OriginalUploadedFile.Substring(OriginalUploadedFile.LastIndexOf(".") + 1, OriginalUploadedFile.Length - OriginalUploadedFile.LastIndexOf(".") - 1)
                FileName &= "." & AllegatoEstensione
            Else
                AllegatoEstensione = "pdf"
                FileName &= ".pdf"
            End If

            'se DataDocumento è uguale a 0 oppure null allora imposto della data  a quando la fattura è stata creata, 
            'cosi facendo la data documento non cambierà e manterrà quella inziale
            If Utility.IsDate(DataDocumento) = False Then DataDocumento = FatturaTestata.Data

            Dim NoteDocumento As String = ""
            If Login.Lingua.ToUpper = "IT" Then
                ' The description stored with the document reads the header date as yyyyMMdd and
                ' shows it as dd/MM/yyyy. The text is Italian when the user language is IT in any
                ' letter case, English otherwise.
                NoteDocumento = "Fattura fornitore " & FatturaTestata.Numero & " del " & Date.ParseExact(FatturaTestata.Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Else
                NoteDocumento = "Supplier invoice note " & FatturaTestata.Numero & " date " & Date.ParseExact(FatturaTestata.Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If
            ' The document type is looked up from the FATFOR code with no causal. Nothing or an
            ' empty result stops archiving.
            Dim TipoDocumentoFatturaFornitore As String = FunzioniDocumentale.RecuperaTipoDoc_DaCausale(DBdata, DBdataTran, "FATFOR", FunzioniAnagrafiche.TipoCausale.Nessuno, "", "")
            If TipoDocumentoFatturaFornitore Is Nothing OrElse TipoDocumentoFatturaFornitore = "" Then Throw New Exception("Er_RecuperaTipoDoc_DaCausale_FATFOR_")

            Dim TipoDocumento As String = "FATTURAFORNITORE"
            ' The file name goes through Utility.ValidateString with the FILE match type before
            ' saving, along with version, extension, document date and supplier element code. A
            ' returned key of zero or below means the save failed.
            Dim NewChiaveDoc As Integer = FunzioniDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Utility.ValidateString(FileName, TelnoVan.TelnoVan.MatchType.FILE), IndirizzoFileTemporaneo, FatturaTestata.Chiave, NoteDocumento, TipoDocumentoFatturaFornitore, FatturaTestata.Numero, TipoDocumento, FatturaTestata.Chiave, Login.Utente, NewVersione, AllegatoEstensione, DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, FatturaTestata.CodiceElemento, 0)
            If NewChiaveDoc <= 0 Then Throw New Exception("er_SalvaFile")

            ' Search filters store supplier, causal, protocol, currency and the gross total:
            ' taxable 1000 plus tax 220 is stored as 1220.
            If FunzioniDocumentale.SettaFiltriRicercaDocumento(DBdata, DBdataTran, NewChiaveDoc, FatturaTestata.CodiceElemento, "", 0, "", "", "", "", "", "", "", "", FatturaTestata.Causale, FatturaTestata.Protocollo, 0, FatturaTestata.Valuta, FatturaTestata.ImponibileTotale + FatturaTestata.ImpostaTotale, Nothing) = False Then Throw New Exception("er_SettaFiltriRicercaDocumento")

            If NewVersione > 0 Then
                ' From the second archived version on, earlier documents of this invoice are
                ' marked obsolete in favour of the new key.
                If FunzioniDocumentale.SettaObsoletoXNewVersione(DBdata, DBdataTran, "FATTURAFORNITORE", FatturaTestata.Chiave, NewChiaveDoc) = False Then Throw New Exception("er_SettaObsoletoXNewVersione_" & NewChiaveDoc)
            End If

            If NewVersione > -1 Then
                ' The printed flag is set whenever the version is not negative, which covers both
                ' a first archive (0) and any later one.
                If SettaFlagStampatoTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura, True) = False Then Throw New Exception("er_SettaFlagStampatoTestataFatturaFornitore")
            End If

            If InsertAllegato = True Then
                ' With InsertAllegato, the new document is also recorded as an attachment row of
                ' the invoice, with the description as its text.
                Dim NewChiaveElAll As Integer = InserisciRigaAllegato(DBdata, DBdataTran, FatturaTestata.Chiave, NewChiaveDoc, NoteDocumento, "FATTURAFORNITORE")
                If NewChiaveElAll <= 0 Then Throw New Exception("er_InserisciRigaAllegato")
            End If

            Return NewChiaveDoc
        Catch ex As Exception
            ' Errors are logged and reported as 0. Rollback is left to the caller, as the outer
            ' overload does.
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

#End Region


#Region "NOTE INTEST FATTURA FORNITORE"

    ''' <summary>
    ''' Convenience overload with its own connection and Nothing in place of a transaction; defaults
    ''' are HTML text and all notes. Errors are logged and give Nothing instead of an exception, so
    ''' callers must check for Nothing.
    ''' </summary>
    Public Function RecuperaNoteTestataFatturaFornitore(ByVal ChiaveFattura As Integer, Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html, Optional ByVal NoteDaRecuperare As NoteDaRecuperare = NoteDaRecuperare.Tutte) As ArrayList
        Dim DbTSQL As New OdbcConnection

        Try
            DbTSQL.ConnectionString = Login.DBAziendaString
            DbTSQL.Open()
            Dim lista As ArrayList = RecuperaNoteTestataFatturaFornitore(DbTSQL, Nothing, ChiaveFattura, ModalitaRestituzione, NoteDaRecuperare)

            DbTSQL.Close()
            Return lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection on the error path; on success it is already closed.
            If DbTSQL.State <> Data.ConnectionState.Closed Then
                DbTSQL.Close()
            End If
        End Try
    End Function

#End Region

End Class
