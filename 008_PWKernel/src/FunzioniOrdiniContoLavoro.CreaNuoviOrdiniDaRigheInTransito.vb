' Converts pending in-transit rows into conto-lavoro order rows, either by appending them to an
' existing order or by creating one new order per row. The overload that takes no connections
' opens a write connection with a transaction and a separate read connection, passes them to the
' overload that takes connections, and then commits or rolls back. The methods that take
' connections never commit or roll back; they log any error and return False, so the caller that
' owns the transaction must undo the work. For each order the steps are: create the header,
' transform the row, refresh the header, optionally mark it for approval and send notifications,
' recalculate VAT exemption, and advance the number counter.
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniMagazzino
Imports PWKernel.FunzioniMail
Imports PWKernel.FunzioniPartiteContabili
Imports System.Drawing.Imaging
Imports PWKernel.FunzioniOrdini
Imports PWKernel.FunzioniPegasoWeb.FunzioniOrari

Imports TelnoVan.Extensions

Partial Public Class FunzioniOrdiniContoLavoro

    ''' <summary>
    ''' Appends the selected in-transit rows to the existing order Ordine inside the caller's
    ''' transaction. Any failing step throws, and the catch turns that into a logged False without
    ''' rolling back.
    ''' </summary>
    Public Function DaRigheInTranstitoARigheOrdine(ByRef dbDataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Ordine As TestataOrdineContoLavoro, MagazzinoImpegnoForzato As String, ListaChiaviRigheOrdineInTransito As String, AbilitaInserimentoComponenteInCommessa As Boolean, AggiornaTestataOrdine As Boolean, UtilizzaSegnalazioni As Boolean, AbilitaInsAutoNoteDettagliProdotto As Boolean, InserisciNoteAutomatiche As Boolean, InserisciNoteAutomaticheFasiLavorazione As Boolean) As Boolean
        Dim Esito As Boolean
        Try
            ' The USAAPPROVAZIONEDOC key in this parameter set decides below whether the order
            ' must be approved.
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters("GestionePegasoweb", "CICLOPASSIVO", True)
            ' ListaChiaviRigheOrdineInTransito is the key list handed to the retrieval function;
            ' the rows are read through the write connection and transaction, so rows written
            ' earlier in the same transaction are visible.
            Dim RigheTransito As ArrayList = RecuperaRigheOrdineContoLavoroInTransitoDaChiaviRighe(DBdata, DBdataTran, ListaChiaviRigheOrdineInTransito, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            Dim RigheInserite As New ArrayList
            Dim MagazzinoImpegno As String = ""

            ' With no matching rows the loop is skipped, nothing is inserted, and approval
            ' therefore stays False.
            If RigheTransito IsNot Nothing AndAlso RigheTransito.Count > 0 Then
                For Each Riga As RigaOrdineInTransito In RigheTransito
                    ' A non-empty forced warehouse overrides every row's own commitment warehouse;
                    ' an empty one lets each row keep its own.
                    MagazzinoImpegno = If(MagazzinoImpegnoForzato.IsEmpty(), Riga.MagazzinoImpegnoComponenti, MagazzinoImpegnoForzato)
                    ' RigheInserite builds up across all rows and is later used to decide whether
                    ' anything was actually added to the order.
                    If Not TrasformaSingolaRigaTransitoaRigaOrdine(dbDataRead, DBdata, DBdataTran, Ordine, MagazzinoImpegno, Riga, AbilitaInserimentoComponenteInCommessa, False, AbilitaInsAutoNoteDettagliProdotto, InserisciNoteAutomatiche, InserisciNoteAutomaticheFasiLavorazione, RigheInserite) Then Throw New Exception("er_TrasformaSingolaRigatrasitoaRigaOrdine_" & Riga.Chiave)
                Next
            End If

            ' The header refresh is optional here, so a caller adding several batches can refresh
            ' once at the end.
            If AggiornaTestataOrdine Then
                If Not AggiornaTestataOrdineContoLavoro(DBdata, DBdataTran, Ordine.Chiave, True, True, True) Then Throw New Exception("er_AggiornaTestataOrdineContoLavoro")
            End If

            Dim RichiediApprovazione As Boolean
            If RigheInserite.Count > 0 Then
                ' A missing or blank parameter means no approval. A value that Boolean.Parse
                ' rejects, such as "1", throws, and the whole method then returns False.
                If Parametri.ContainsKey("USAAPPROVAZIONEDOC") AndAlso Trim(Parametri("USAAPPROVAZIONEDOC")) <> "" Then
                    RichiediApprovazione = Boolean.Parse(Parametri("USAAPPROVAZIONEDOC"))
                Else
                    RichiediApprovazione = False
                End If
            Else
                RichiediApprovazione = False
            End If

            ' The order is set to DaApprovare only when rows were inserted and the parameter is
            ' true, so an unchanged order keeps its approval state.
            If RichiediApprovazione Then
                If Not ModificaStatoApprovazioneOrdine(DBdata, DBdataTran, Ordine.Chiave, TelnoVan.TelnoVan.StatoApprovazioneDoc.DaApprovare) Then Throw New Exception("er_ModificaStatoApprovazioneOrdine_" & Ordine.Chiave)
            End If

            ' This call receives only the order's key, number and date, and no connection or
            ' transaction arguments.
            If UtilizzaSegnalazioni Then
                If Not TrasformaRigheOrdineInTransito_SegnalazioniOrdiniContoLavoro(Ordine.Chiave, Ordine.NumeroOrdine, Ordine.DataOrdine) Then Throw New Exception("er_TrasformaRigheOrdineInTransito_SegnalazioniOrdiniContoLavoro")
            End If

            Esito = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Esito = False
        End Try
        Return Esito
    End Function

    ''' <summary>
    ''' Entry point that owns the transaction. It runs all of the creation inside one transaction on
    ''' DBdata, so either every generated order is committed or none is.
    ''' </summary>
    Public Function CreaNuoviOrdiniDaRigheInTransito(NumeroOrdine As String, DataOrdine As Integer, TipoOrdine As TipoOrdineContoLavoroAAA, Fornitore As String, ModalitaConsegna As String, ModalitaSpedizione As String, ModalitaPagamento As String, Causale As String, Valuta As String, Vettore As String, Vettore2 As String, IndirizzoPartenza As Integer, IndirizzoAltElementoAssociato As String, IndirizzoAltIndirizzoAssociato As Integer, Banca As String, FaseLavorazione As String, Magazzino As String, MagazzinoImpegnoComponenti As String, DataConsegnaRichiesta As Integer, DataConsegnaConfermata As Integer, ContattoRifFornitore As Integer, ContattoRifSpedizione As Integer, ListaChiaviRigheOrdineInTransito As String, AbilitaInserimentoComponenteInCommessa As Boolean, UtilizzaSegnalazioni As Boolean, AbilitaInsAutoNoteDettagliProdotto As Boolean, InserisciNoteAutomaticheFasiLavorazione As Boolean, Imballi As String, Riferimenti As String, ContrattoRiferimento As Integer, StatoApprDoc As TelnoVan.TelnoVan.StatoApprovazioneDoc, DataDecorrenzaPagamento As Integer) As Boolean
        Dim Esito As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBdataRead As New Odbc.OdbcConnection
        ' If Open throws before BeginTransaction, DBdataTran stays Nothing and the catch skips the
        ' rollback.
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            ' The second connection is opened outside the transaction and is only passed on for
            ' reads, such as the purchase reason lookup.
            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            ' The inner method reports failure by returning False rather than throwing, so the
            ' failure is turned into an exception here to reach the rollback.
            If Not CreaNuoviOrdiniDaRigheInTransito(DBdataRead, DBdata, DBdataTran, NumeroOrdine, DataOrdine, TipoOrdine, Fornitore, ModalitaConsegna, ModalitaSpedizione, ModalitaPagamento, Causale, Valuta, Vettore, Vettore2, IndirizzoPartenza, IndirizzoAltElementoAssociato, IndirizzoAltIndirizzoAssociato, Banca, FaseLavorazione, Magazzino, MagazzinoImpegnoComponenti, DataConsegnaRichiesta, DataConsegnaConfermata, ContattoRifFornitore, ContattoRifSpedizione, ListaChiaviRigheOrdineInTransito, AbilitaInserimentoComponenteInCommessa, UtilizzaSegnalazioni, AbilitaInsAutoNoteDettagliProdotto, InserisciNoteAutomaticheFasiLavorazione, Imballi, Riferimenti, ContrattoRiferimento, StatoApprDoc, DataDecorrenzaPagamento) Then Throw New Exception("er_CreaNuoviOrdiniDaRigheInTransito")

            ' The commit comes before the connections are closed, because closing first would lose
            ' the pending work.
            DBdataTran.Commit()
            DBdata.Close()
            DBdataRead.Close()
            Esito = True
        Catch ex As Exception
            ' This rollback is the only point where the work of a failed inner call is undone.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Esito = False
        Finally
            ' The Finally block closes whatever is still open after either path; closing twice is
            ' avoided by checking State.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBdataRead.State <> ConnectionState.Closed Then DBdataRead.Close()
        End Try
        Return Esito
    End Function

    ''' <summary>
    ''' Creates one new order header per in-transit row, each with exactly one transformed row. If
    ''' no rows match, it creates a single empty header. It works inside the caller's transaction
    ''' and returns False on any failure.
    ''' </summary>
    Public Function CreaNuoviOrdiniDaRigheInTransito(ByRef DBdataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, NumeroOrdine As String, DataOrdine As Integer, TipoOrdine As TipoOrdineContoLavoroAAA, Fornitore As String, ModalitaConsegna As String, ModalitaSpedizione As String, ModalitaPagamento As String, Causale As String, Valuta As String, Vettore As String, Vettore2 As String, IndirizzoPartenza As Integer, IndirizzoAltElementoAssociato As String, IndirizzoAltIndirizzoAssociato As Integer, Banca As String, FaseLavorazione As String, Magazzino As String, MagazzinoImpegnoComponenti As String, DataConsegnaRichiesta As Integer, DataConsegnaConfermata As Integer, ContattoRifFornitore As Integer, ContattoRifSpedizione As Integer, ListaChiaviRigheOrdineInTransito As String, AbilitaInserimentoComponenteInCommessa As Boolean, UtilizzaSegnalazioni As Boolean, AbilitaInsAutoNoteDettagliProdotto As Boolean, InserisciNoteAutomaticheFasiLavorazione As Boolean, Imballi As String, Riferimenti As String, ContrattoRiferimento As Integer, StatoApprDoc As TelnoVan.TelnoVan.StatoApprovazioneDoc, DataDecorrenzaPagamento As Integer) As Boolean
        Dim Esito As Boolean
        Try
            Dim Elementi As New FunzioniElementi(Login)
            Dim Anagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters("GestionePegasoweb", "CICLOPASSIVO", True)
            Dim ChiaveOrdine As Integer = 0
            Dim Testata As TestataOrdineContoLavoro = Nothing
            ' PrimoOrdine makes the caller's NumeroOrdine apply only to the first order created;
            ' every later order gets a generated number.
            Dim PrimoOrdine As Boolean = True

            ' The purchase reason is read through the non-transactional connection. A blank code
            ' means the reason was not found, and the method aborts before anything is written.
            Dim CausaleAcq As FunzioniAnagrafiche.CausaleAcquisto = Anagrafiche.RecuperaCausaleAcquisto(DBdataRead, Causale)
            If Trim(CausaleAcq.Codice) = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & Causale)

            Dim ConfNumDoc As ArrayList = Nothing
            Dim NumOrdine As String = ""
            Dim RigheTransito As ArrayList = RecuperaRigheOrdineContoLavoroInTransitoDaChiaviRighe(DBdata, DBdataTran, ListaChiaviRigheOrdineInTransito, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            Dim RigheInserite As ArrayList = Nothing

            If RigheTransito IsNot Nothing AndAlso RigheTransito.Count > 0 Then
                For Each Riga As RigaOrdineInTransito In RigheTransito
                    ' The list is reset for each row, so the approval check below counts only the
                    ' rows inserted into the current order.
                    RigheInserite = New ArrayList

                    If PrimoOrdine Then
                        NumOrdine = NumeroOrdine
                    Else
                        ' Subsequent numbers come from calcolaNumDoc using ConfNumDoc, which was
                        ' set at the end of the previous iteration after the counter had been
                        ' advanced. On the first pass ConfNumDoc is still Nothing, but this branch
                        ' is not taken then.
                        NumOrdine = FunzPegasoWeb.calcolaNumDoc(DBdata, DBdataTran, "ORDTER", FunzioniAnagrafiche.TipoCausale.Acquisto, CStr(CInt(CausaleAcq.TipoCausale)), CausaleAcq.Codice, CStr(DataOrdine), "", 0, "", "", ConfNumDoc, True, False)
                    End If

                    ' A key of zero or less means the header insert failed.
                    ChiaveOrdine = CreaTestataOrdineContoLavoro(DBdata, DBdataTran, NumOrdine, DataOrdine, TipoOrdine, Fornitore, CausaleAcq.Codice, Valuta, ModalitaSpedizione, ModalitaConsegna, ModalitaPagamento, Vettore, Vettore2, IndirizzoPartenza, IndirizzoAltElementoAssociato, IndirizzoAltIndirizzoAssociato, Riferimenti, True, Banca, FaseLavorazione, Magazzino, DataConsegnaRichiesta, DataConsegnaConfermata, ContattoRifFornitore, ContattoRifSpedizione, Imballi, ContrattoRiferimento, StatoApprDoc, DataDecorrenzaPagamento)
                    If Not ChiaveOrdine > 0 Then Throw New Exception("er_CreaTestataOrdineContoLavoro")

                    ' The header is read back so that the full object, not just its key, can be
                    ' passed to the row transformation.
                    Testata = RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine)
                    If Not Testata.Chiave > 0 Then Throw New Exception("er_RecuperaTestataOrdineContoLavoro_" & ChiaveOrdine)

                    ' Automatic notes are passed as False here, unlike the append method, which
                    ' forwards InserisciNoteAutomatiche; the detail and phase note flags are still
                    ' honoured.
                    If Not TrasformaSingolaRigaTransitoaRigaOrdine(DBdataRead, DBdata, DBdataTran, Testata, MagazzinoImpegnoComponenti, Riga, AbilitaInserimentoComponenteInCommessa, False, AbilitaInsAutoNoteDettagliProdotto, False, InserisciNoteAutomaticheFasiLavorazione, RigheInserite) Then Throw New Exception("er_TrasformaSingolaRigatrasitoaRigaOrdine_" & Riga.Chiave)

                    ' Unlike the append method, each new order always gets its header refreshed
                    ' after its row is added.
                    If Not AggiornaTestataOrdineContoLavoro(DBdata, DBdataTran, Testata.Chiave, True, True, True) Then Throw New Exception("er_AggiornaTestataOrdineContoLavoro")

                    Dim RichiediApprovazione As Boolean
                    ' This uses the same approval rule as the append method, applied per order.
                    ' Rows that produce no inserted line leave that order without approval.
                    If RigheInserite.Count > 0 Then
                        If Parametri.ContainsKey("USAAPPROVAZIONEDOC") AndAlso Trim(Parametri("USAAPPROVAZIONEDOC")) <> "" Then
                            RichiediApprovazione = Boolean.Parse(Parametri("USAAPPROVAZIONEDOC"))
                        Else
                            RichiediApprovazione = False
                        End If
                    Else
                        RichiediApprovazione = False
                    End If

                    If RichiediApprovazione Then
                        If Not ModificaStatoApprovazioneOrdine(DBdata, DBdataTran, Testata.Chiave, TelnoVan.TelnoVan.StatoApprovazioneDoc.DaApprovare) Then Throw New Exception("er_ModificaStatoApprovazioneOrdine_" & Testata.Chiave)
                    End If

                    If UtilizzaSegnalazioni Then
                        If Not TrasformaRigheOrdineInTransito_SegnalazioniOrdiniContoLavoro(Testata.Chiave, Testata.NumeroOrdine, Testata.DataOrdine) Then Throw New Exception("er_TrasformaRigheOrdineInTransito_SegnalazioniOrdiniContoLavoro")
                    End If

                    ' VAT exemption is recalculated after the row is added, so it reflects the
                    ' final content of the order.
                    If Not RicalcolaEsenzioneIVA(DBdata, DBdataTran, Testata.Chiave) Then Throw New Exception("er_RicalcolaEsenzioneIVA_" & Testata.Chiave)

                    ' The first entry of the Values returned for the reason's ORDTER configuration
                    ' is taken as the numbering configuration. An empty list aborts the whole
                    ' operation.
                    ConfNumDoc = CType(FunzPegasoWeb.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "ORDTER", FunzioniAnagrafiche.TipoCausale.Acquisto, CStr(CInt(CausaleAcq.TipoCausale)), CausaleAcq.Codice).Values.Cast(Of Object)().ElementAtOrDefault(0), ArrayList)
                    If Not ConfNumDoc.Count > 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_ORDTER")

                    ' The year passed to the counter is the first four characters of DataOrdine's
                    ' decimal text; for example, 12345678 gives 1234. Updating the counter after
                    ' every order keeps the next calcolaNumDoc result moving forward.
                    If Not SettaContatoreNumeroOrdineContoLavoro(DBdata, DBdataTran, NumOrdine, CInt(DataOrdine.ToString().Substring(0, 4)), ConfNumDoc) Then Throw New Exception("er_SettaContatoreNumeroOrdineContoLavoro")

                    ' This is cleared only after the counter update succeeds, so every order after
                    ' the first is numbered by calcolaNumDoc.
                    PrimoOrdine = False
                Next
            Else
                ' When there are no rows, a single header without rows is still created under the
                ' caller's NumeroOrdine.
                ChiaveOrdine = CreaTestataOrdineContoLavoro(DBdata, DBdataTran, NumeroOrdine, DataOrdine, TipoOrdine, Fornitore, CausaleAcq.Codice, Valuta, ModalitaSpedizione, ModalitaConsegna, ModalitaPagamento, Vettore, Vettore2, IndirizzoPartenza, IndirizzoAltElementoAssociato, IndirizzoAltIndirizzoAssociato, Riferimenti, True, Banca, FaseLavorazione, Magazzino, DataConsegnaRichiesta, DataConsegnaConfermata, ContattoRifFornitore, ContattoRifSpedizione, Imballi, ContrattoRiferimento, StatoApprDoc, DataDecorrenzaPagamento)
                If Not ChiaveOrdine > 0 Then Throw New Exception("er_CreaTestataOrdineContoLavoro")

                If Not RicalcolaEsenzioneIVA(DBdata, DBdataTran, ChiaveOrdine) Then Throw New Exception("er_RicalcolaEsenzioneIVA_" & ChiaveOrdine)

                ConfNumDoc = CType(FunzPegasoWeb.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "ORDTER", FunzioniAnagrafiche.TipoCausale.Acquisto, CStr(CInt(CausaleAcq.TipoCausale)), CausaleAcq.Codice).Values.Cast(Of Object)().ElementAtOrDefault(0), ArrayList)
                If Not ConfNumDoc.Count > 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_ORDTER")

                ' The counter is advanced here too, so the number used for the empty order is not
                ' handed out again.
                If Not SettaContatoreNumeroOrdineContoLavoro(DBdata, DBdataTran, NumeroOrdine, CInt(DataOrdine.ToString().Substring(0, 4)), ConfNumDoc) Then Throw New Exception("er_SettaContatoreNumeroOrdineContoLavoro")
            End If

            Esito = True
        Catch ex As Exception
            ' The error is logged and False is returned; rolling back is left to the caller.
            Utility.LogRecord(ex, Login.Utente)
            Esito = False
        End Try
        Return Esito
    End Function

End Class
