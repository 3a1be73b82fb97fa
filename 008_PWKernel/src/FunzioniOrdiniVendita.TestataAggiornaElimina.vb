' Keeps a sales order header in step with its rows, deletes an order with everything hanging off
' it, and wraps header edits in their own transaction. AggiornaTestataOrdineVendita sums the row
' amounts into the header totals, applies the payment discount and writes them with the highest
' variation level and an optional reset of the printed flag. It then refreshes preparation and
' delivery-note progress. The transactional overloads work inside a connection and transaction
' owned by the caller. They throw internally, log in their catch and return False, so the caller
' decides whether to commit or roll back. The public overloads without a connection open their own
' connections, call the transactional overload, and commit only when it returns True.
Imports System
Imports System.Collections
Imports System.Data
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.HttpServerUtility
Imports TelnoVan.TelnoVan.StringCode
Imports TelnoVan.TelnoVan.DataInCode
Imports TelnoVan.TelnoVan
Imports System.Globalization.CultureInfo
Imports TelnoVan.Framework
Imports PWKernel.FunzioniPegasoWeb
Imports PWKernel.FunzioniObiettivi


Partial Public Class FunzioniOrdiniVendita

    ''' <summary>
    ''' Runs inside the caller's transaction and never commits or rolls back. On any failure it logs
    ''' and returns False, leaving the rollback of the partial work to the caller.
    ''' </summary>
    Public Function AggiornaTestataOrdineVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal aggFlagStampato As Boolean) As Boolean
        AggiornaTestataOrdineVendita = False
        ' Declared outside the Try so the catch block can log whatever statement had been built
        ' when the failure happened.
        Dim SqlString As String = ""
        Try
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim Ordine As TestataOrdineVendita = RecuperaTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine)
            ' A header key of zero or less is treated as order not found and aborts before any row
            ' is read.
            If Ordine.Chiave <= 0 Then Throw New Exception("er_objOrdVenOri_" & ChiaveOrdine)

            Dim ListaOfferte As New ArrayList
            Dim ListaCommesse As New ArrayList
            Dim ListaChiaviOrdiniProgramma As New ArrayList
            ' Totals are kept twice, in base and in VA currency. The DaPagare pair only
            ' accumulates rows that form the base for the payment discount.
            Dim TotaleOrdine As Decimal = 0
            Dim TotaleOrdineDaPagare As Decimal = 0
            Dim TotaleOrdineVA As Decimal = 0
            Dim TotaleOrdineDaPagareVA As Decimal = 0
            ' Starts from the header's own variation level; the loop raises it to the highest
            ' value found on any row.
            Dim Variazioni As VariazioniOrdine = Ordine.Variazioni
            Dim IncludiInTotale As Boolean = False

            Dim ListaRigheOrdine As ArrayList = RecuperaRigheOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "", "", "", "", 0, 0)

            For Each Riga As RigaOrdine In ListaRigheOrdine
                ' Reset on each row so a discountable row does not carry its flag over to the next
                ' one.
                IncludiInTotale = False
                If Riga.ChiaveOfferta <> 0 Then
                    If Not ListaOfferte.Contains(Riga.ChiaveOfferta) Then ListaOfferte.Add(Riga.ChiaveOfferta)
                End If

                If Riga.Commessa <> "" Then
                    If Not ListaCommesse.Contains(Riga.Commessa) Then ListaCommesse.Add(Riga.Commessa)
                End If

                ' Note rows carry no amount and are left out of both the gross total and the
                ' discount base.
                If Riga.TipoRiga <> TipoRigaCicloAttivo.Note Then
                    ' Each row amount is rounded to 2 decimals away from zero before summing, e.g.
                    ' 10.005 becomes 10.01. The header total therefore equals the sum of the row
                    ' amounts as shown.
                    TotaleOrdine = TotaleOrdine + Math.Round(Riga.VaTot, 2, MidpointRounding.AwayFromZero)
                    TotaleOrdineVA = TotaleOrdineVA + Math.Round(Riga.VaTotVA, 2, MidpointRounding.AwayFromZero)
                    ' Grouping rows, whether plain or delivery-note, always count toward the
                    ' discount base.
                    If Riga.TipoRiga = TipoRigaCicloAttivo.Raggruppamento OrElse Riga.TipoRiga = TipoRigaCicloAttivo.RaggruppamentoBolla Then
                        IncludiInTotale = True
                    ElseIf Riga.TipoRiga = TipoRigaCicloAttivo.SpeseAccessorie Then
                        ' Ancillary expense rows count only when their expense item has
                        ' appScontoPag set. An expense item that cannot be found aborts the whole
                        ' update.
                        Dim VoceDiSpesa As FunzioniAnagrafiche.VoceDiSpesa = FunzioniAnagrafiche.RecuperaVoceDiSpesa(DBdata, DBdataTran, Riga.Prodotto)
                        If If(VoceDiSpesa.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaVoceDiSpesa_" & Riga.Prodotto)
                        If VoceDiSpesa.appScontoPag Then IncludiInTotale = True
                    End If
                    If IncludiInTotale Then
                        TotaleOrdineDaPagare = TotaleOrdineDaPagare + Math.Round(Riga.VaTot, 2, MidpointRounding.AwayFromZero)
                        TotaleOrdineDaPagareVA = TotaleOrdineDaPagareVA + Math.Round(Riga.VaTotVA, 2, MidpointRounding.AwayFromZero)
                    End If
                End If

                ' Only positive program-order keys are kept, each once, to be passed to the
                ' program-order list call after the loop.
                If Riga.ChiaveOrdPrgOri > 0 Then
                    If Not ListaChiaviOrdiniProgramma.Contains(Riga.ChiaveOrdPrgOri) Then ListaChiaviOrdiniProgramma.Add(Riga.ChiaveOrdPrgOri)
                End If
                'ricavo maggiore variazione sulle righe
                If Riga.Variazioni > Variazioni Then Variazioni = Riga.Variazioni
            Next

            'Aggiorno la lista degli ordini di vendita da programma della testata
            If Not RecuperaListaChiaviOrdiniVenditaProgramma(DBdata, DBdataTran, Ordine.Chiave, ListaChiaviOrdiniProgramma) Then _
                    Throw New Exception("Er_RecuperaListaChiaviOrdiniVenditaProgramma_" & ChiaveOrdine)

            ' The percentage is taken only from the discountable part. For example, a total of
            ' 1000 with 800 discountable and a 2% discount gives 1000 - 16 = 984.
            If Ordine.ScontoPagamento <> 0 Then
                TotaleOrdine = TotaleOrdine - (TotaleOrdineDaPagare * Ordine.ScontoPagamento / 100)
                TotaleOrdineVA = TotaleOrdineVA - (TotaleOrdineDaPagareVA * Ordine.ScontoPagamento / 100)
            End If

            ' User and program are bound as positional ? parameters, so their AddWithValue calls
            ' must stay in the same order as the placeholders. Totals, variations and key are
            ' concatenated into the text.
            SqlString = "UPDATE dt_ordven_head"
            SqlString += " SET PWDATA=CURRENT_TIMESTAMP,"
            SqlString += " PWUTENTE=?,"
            ' When the order total is forced by hand, the stored totals are left untouched and
            ' only the other columns change.
            If Not Ordine.TotaleOrdineForzato Then
                ' Rounded to 4 decimals, and any comma is replaced by a dot so a culture with a
                ' comma separator still yields a valid SQL literal, e.g. 984,5 becomes 984.5.
                SqlString += " TOTALEORDINE=" & Math.Round(TotaleOrdine, 4).ToString.Replace(",", ".") & ","
                SqlString += " TOTALEORDINEVA=" & Math.Round(TotaleOrdineVA, 4).ToString.Replace(",", ".") & ","
            End If
            If aggFlagStampato Then
                SqlString += " STAMPATO=" & "'false',"
            End If
            SqlString += " VARIAZIONI=" & Variazioni & ","
            SqlString += " PWPROGRAMMA=?"
            SqlString += " WHERE CHIAVE=" & ChiaveOrdine
            Dim Comando As New OdbcCommand(SqlString, DBdata, DBdataTran)
            ' A null user or program is stored as an empty string rather than NULL.
            Comando.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            Comando.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Exactly one row must change; zero means the key no longer exists and aborts the
            ' update.
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaTestataOrdineVendita")

            If aggFlagStampato Then
                'aggiorno il flag OBSOLETO a TRUE sulla tabella dt_documenti
                If Ordine.Stampato Then
                    Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
                    If Not FunzioniDocumentale.SettaObsoletoTutteVersioni(DBdata, DBdataTran, "ORDINEVENDITA", ChiaveOrdine) Then _
                        Throw New Exception("er_SettaObsoletoTutteVersioni_ORDVEN_" & ChiaveOrdine)
                End If
            End If


            Dim CausaleVendita As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBdata, DBdataTran, Ordine.Causale)
            ' A missing sale reason aborts the update even though the header row has already been
            ' written; the caller's rollback undoes it.
            If If(CausaleVendita.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & Ordine.Chiave)

            ''aggiorno l'avanzamento dell'ordine (se necessario lo chiudo)
            If Not AggiornaAvanzamentoAllestimentoTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine) Then _
                        Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineVendita")

            'Aggiorno l'avanzamento di bollettazione dell'ordine
            If Not AggiornaAvanzamentoBollettazioneTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine) Then _
                        Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineVendita")

            ' Reached only after the header write and both progress updates succeed. Committing is
            ' left to the caller.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Logs the SQL built so far next to the exception. It is empty when the failure came
            ' before the UPDATE was composed.
            Utility.LogRecord("IO", SqlString, TelnoVan.TelnoVan.LogLevel.ERROR, "PWNET")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens its own company and archive connections, each with its own transaction, and delegates
    ''' the whole deletion to the transactional overload.
    ''' </summary>
    Public Function EliminaOrdineVendita(ByVal ChiaveOrdine As Integer) As Boolean
        EliminaOrdineVendita = False
        'Variabile di connessione ai dati
        Dim DBdata As New OdbcConnection
        'Transazione
        Dim DBdataTran As OdbcTransaction = Nothing
        ' The archive database is opened as well because attachments and stored files are deleted
        ' there.
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            'Apro la connessione ai dati
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            ' False from the overload is turned into an exception so both transactions are rolled
            ' back in the catch.
            If Not EliminaOrdineVendita(DBdata, DBdataTran, DBArchivio, DBArchivioTran, ChiaveOrdine) Then _
                Throw New Exception("er_EliminaOrdineVendita")

            ' The company transaction commits first and is then set to Nothing. If the archive
            ' commit fails, the catch will not try to roll back a transaction that has already
            ' been committed.
            DBdataTran.Commit()
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Each rollback is guarded separately because a failure can occur before either
            ' transaction has been started.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()
            Return False
        Finally
            'Chiudo connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            ' The Finally block closes any connection still open after a failure, whatever state
            ' the transactions were left in.
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes every dependent record first (rows, header notes, attachments, documents, pickup
    ''' slot, approval states, complaint links) and then the header. It finishes with the offer
    ''' outcomes and the parent and child links.
    ''' </summary>
    Public Function EliminaOrdineVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean
        EliminaOrdineVendita = False
        Try
            Dim Lx As New FunzioniLegami(Login)
            'Variabile per gestire le modifiche attraverso la classe utility che gestisce il log automatico
            Dim myWhereString As System.Collections.Specialized.StringCollection = Nothing
            Dim ListaOfferte As New ArrayList
            Dim Righe As ArrayList = RecuperaRigheOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, "", True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "", "", "", "", 0, 0)
            ' Offer keys are collected before each row is deleted so the offers can be
            ' re-evaluated once the order is gone.
            For Each Riga As RigaOrdine In Righe
                If Riga.ChiaveOfferta <> 0 Then
                    If Not ListaOfferte.Contains(Riga.ChiaveOfferta) Then ListaOfferte.Add(Riga.ChiaveOfferta)
                End If

                'Elimino le singole righe
                If Not EliminaRigaOrdineVendita(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Riga, False, False) Then _
                    Throw New Exception("er_AnnullaRigaOrdineAcquisto")
            Next

            'Recupero tutte le note della testata
            Dim ListaNoteTestata As ArrayList = RecuperaNoteTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, FunzioniCommenti.NoteDaRecuperare.Tutte)
            ' A null note list is allowed and simply skips note deletion.
            If Not ListaNoteTestata Is Nothing Then
                For Each Nota As FunzioniCommenti.Nota In ListaNoteTestata
                    If Not EliminaNotaTestataOrdineVendita(DBdata, DBdataTran, Nota, False) Then _
                        Throw New Exception("er_EliminaNotaTestataOrdineVendita_" & Nota.Chiave)
                Next
            End If

            'Recupero gli allegati
            Dim ListaAllegati As ArrayList = RecuperaAllegati(DBdata, DBdataTran, ChiaveOrdine, Nothing)
            ' Each attachment is deleted through both connections because its content lives in the
            ' archive database.
            For Each Allegato As AllegatoOrdine In ListaAllegati
                If Not EliminaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Allegato.Chiave) Then _
                    Throw New Exception("er_EliminaAllegato")
            Next


            Dim GestDocumentale As New FunzioniDocumentale(Login)
            ' Documents are looked up by the order key and the type ORDINEVENDITA.
            Dim ListaDoc As ArrayList = GestDocumentale.RecuperaListaDocumentoDaChiaveDoc(DBdata, DBdataTran, ChiaveOrdine, "ORDINEVENDITA")
            'Non elimino eventuali documenti collegati al PWDoc ma scollego l'ordine
            For Each Documento As FunzioniDocumentale.DocumentProperty In ListaDoc
                ' Only a document with a positive code and version -1 is deleted together with its
                ' file. Every other linked document is kept and merely detached from the order.
                If Documento.Codice > 0 AndAlso Documento.Versione = -1 Then
                    If Not GestDocumentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Documento.Codice) Then _
                    Throw New Exception("er_EliminaFile")
                Else
                    If Not GestDocumentale.SlegaDocumentoDaChiaveDoc(DBdata, DBdataTran, Documento.Codice) Then _
                        Throw New Exception("er_SlegaDocumentoDaChiaveDoc")
                End If
            Next

            'Elimino dalla tabella l'eventuale fascia di ritiro legata
            If Not EliminaFasciaRitiroDaKOrdine(DBdata, DBdataTran, ChiaveOrdine) Then _
                Throw New Exception("er_EliminaFasciaRitiroDaKOrdine_" & ChiaveOrdine)

            'Elimino dalla tabella gli eventuali stati di approvazione
            If Not EliminaStatiApprovazioneOrdineDaKOrdine(DBdata, DBdataTran, ChiaveOrdine) Then _
                Throw New Exception("er_EliminaStatiApprovazioneOrdineDaKOrdine_" & ChiaveOrdine)

            'Controllo se ci sono reclami collegati all'ordine di vendita
            Dim FunzioniReclami As New FunzioniReclami(Login, Nothing)
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            ' Complaints are looked up by this order's key, as the replacement order recorded on
            ' them.
            Dim listaReclami As ArrayList = FunzioniReclami.RecuperaListaReclamiDaOrdVenSost(DBdata, DBdataTran, ChiaveOrdine)
            Dim tipoReclamo As New FunzioniReclami.TipologiaReclamo
            ' A null or empty list skips the whole complaint section.
            If Not listaReclami Is Nothing AndAlso listaReclami.Count > 0 Then
                For Each ReclamoAperto As FunzioniReclami.Reclamo In listaReclami
                    ' The complaint type is needed to reopen the complaint, and a type that cannot
                    ' be found aborts the deletion.
                    tipoReclamo = FunzioniReclami.RecuperaTipologiaReclamo(DBdata, DBdataTran, ReclamoAperto.TipologiaReclamo, False)
                    If tipoReclamo.Chiave <= 0 Then
                        Throw New Exception("er_recuperaTipologiaReclamo_" & ReclamoAperto.TipologiaReclamo)
                    End If
                    myWhereString = New System.Collections.Specialized.StringCollection
                    myWhereString.Add("CHIAVE=" & ReclamoAperto.Chiave)
                    If FunzioniReclami.UsaDittaNuovo Then
                        ' Limits the update to the current company or to rows with no company,
                        ' with single quotes doubled so the name cannot break the literal.
                        myWhereString.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & If(Login.Azienda, "").Replace("'", "''") & "')")
                    End If
                    'elimino il riferimento al nuovo ordine di vendita dal reclamo aperto
                    If Utility.SetFlag(DBdata, DBdataTran, "dt_reclami", 0, "KORDINESOST", myWhereString) <> 1 Then
                        ' Clearing KORDINESOST must touch exactly one complaint row; any other
                        ' count aborts.
                        Throw New Exception("er_EliminaRifOrdineVenditaReclamo_" & ReclamoAperto.Chiave)
                    End If
                    'elimino il legame tra gli ordini di vendita e il reclamo sostituito 
                    If Lx.EliminaLegame(DBdata, DBdataTran, "dt_legami", ChiaveOrdine, "ORDINEVENDITA", FunzioniLegami.TipiLegami.Figlio, "", "RECLAMO", FunzioniLegami.FiltroLegame.Uguaglianza, False) < 0 Then _
                        Throw New Exception("Er_EliminaLegameReclamo_" & ChiaveOrdine)
                    'riapro il reclamo
                    If Not FunzioniReclami.RiapriReclamo(DBdata, DBdataTran, ReclamoAperto, tipoReclamo) Then
                        ' Reopening runs after the reference and the link have been removed, so
                        ' the complaint no longer points at the deleted order.
                        Throw New Exception("er_RiapriReclamo_" & ReclamoAperto.Chiave)
                    End If
                Next
            End If

            'Elimino testata ordine
            myWhereString = New System.Collections.Specialized.StringCollection
            myWhereString.Add("CHIAVE=" & ChiaveOrdine)
            ' Exactly one header row must be deleted. The True flag is passed on to
            ' Utility.DeleteRecord.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordven_head", myWhereString, True) <> 1 Then _
                    Throw New Exception("er_EliminaOrdineVendita_" & ChiaveOrdine)

            'Aggiorno dati sulla tabella delle offerte
            If ListaOfferte.Count > 0 Then
                ' Offer outcomes are recomputed only after the rows and header are gone, so they
                ' no longer see this order.
                Dim GestOfferteVendita As New FunzioniOfferteVendita(Login)
                For Each ChiaveOfferta As Integer In ListaOfferte
                    If Not GestOfferteVendita.AggiornaEsitoOffertaVendita(DBdata, DBdataTran, ChiaveOfferta) Then _
                        Throw New Exception("er_AggiornaEsitoOffertaVendita")
                Next
            End If

            'elimino il legame tra l'ordine di vendita e il documento padre
            If Lx.EliminaLegame(DBdata, DBdataTran, "dt_legami", ChiaveOrdine, "ORDINEVENDITA", FunzioniLegami.TipiLegami.Padre, "", "", FunzioniLegami.FiltroLegame.Uguaglianza, False) < 0 Then _
                Throw New Exception("Er_EliminaLegame_" & ChiaveOrdine)

            'elimino il legame tra l'ordine di vendita e il documento figlio
            If Lx.EliminaLegame(DBdata, DBdataTran, "dt_legami", ChiaveOrdine, "ORDINEVENDITA", FunzioniLegami.TipiLegami.Figlio, "", "ORDINEVENDITA", FunzioniLegami.FiltroLegame.Uguaglianza, False) < 0 Then _
                Throw New Exception("Er_EliminaLegame2_" & ChiaveOrdine)

            ' The negative-result checks on EliminaLegame accept zero removed links, since an
            ' order may have no parent or child.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any failure is logged and reported as False; the calling overload then rolls back
            ' both transactions.
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Opens a company connection and transaction and passes every argument unchanged to the
    ''' overload that takes them. It commits only if that overload returns True.
    ''' </summary>
    Public Function ModificaTestataOrdineVendita(ByVal ChiaveOrdine As Integer, _
                                                  ByVal NumeroOrdine As String, _
                                                  ByVal DataOrdine As Integer, _
                                                  ByVal Intestatario As String, _
                                                  ByVal Descrizione As String, _
                                                  ByVal Causale As String, _
                                                  ByVal Valuta As String, _
                                                  ByVal IndirizzoAlternativo As String, _
                                                  ByVal ModalitaPagamento As String, _
                                                  ByVal Pagato As Boolean, _
                                                  ByVal ModalitaConsegna As String, _
                                                  ByVal ModalitaSpedizione As String, _
                                                  ByVal Magazzino As String, _
                                                  ByVal DataConsegnaRichiesta As Integer, _
                                                  ByVal DataConsegnaConfermata As Integer, _
                                                  ByVal Vettore As String, _
                                                  ByVal Vettore2 As String, _
                                                  ByVal ForzaTotaleOrdine As Boolean, _
                                                  ByVal TotaleForzato As Decimal, _
                                                  ByVal ContattoRifFatturazione As Integer, _
                                                  ByVal ContattoRifSpedizione As Integer, _
                                                  ByVal BancaAppoggio As String, _
                                                  ByVal OrigineMerce As String, _
                                                  ByVal ScontoPagamento As Decimal, _
                                                  ByVal BancaCliente As String, _
                                                  ByVal DettagliRitiro As String, _
                                                  ByVal DataOraSpedizione As DateTime, _
                                                  ByVal AspettoBeni1 As String, _
                                                  ByVal AspettoBeni2 As String, _
                                                  ByVal ChiaveListino As Integer, _
                                                  ByVal BlkOrdInDDT As TelnoVan.TelnoVan.TipoBloccoMov, _
                                                  ByVal BlkDDTInFat As TelnoVan.TelnoVan.TipoBloccoMov) As Boolean
        ModificaTestataOrdineVendita = False
        'Variabile di connessione ai dati
        Dim DBdata As New OdbcConnection
        'Transazione
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            'Apro la connessione ai dati
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction is started right after opening so every change in the delegated call
            ' can be undone together.
            DBdataTran = DBdata.BeginTransaction

            If Not ModificaTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, NumeroOrdine, DataOrdine, Intestatario, Descrizione, Causale, _
                                                         Valuta, IndirizzoAlternativo, ModalitaPagamento, Pagato, ModalitaConsegna, ModalitaSpedizione, _
                                                         Magazzino, DataConsegnaRichiesta, DataConsegnaConfermata, Vettore, Vettore2, ForzaTotaleOrdine, _
                                                         TotaleForzato, ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, OrigineMerce, _
                                                         ScontoPagamento, BancaCliente, DettagliRitiro, DataOraSpedizione, AspettoBeni1, AspettoBeni2, _
                                                         ChiaveListino, BlkOrdInDDT, BlkDDTInFat) Then _
                                                            Throw New Exception("er_ModificaTestataOrdineVendita")
            ' The connection is closed explicitly on success; the Finally block covers the failure
            ' path.
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Guarded because the failure may happen before BeginTransaction has run.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            'Chiudo connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

End Class
