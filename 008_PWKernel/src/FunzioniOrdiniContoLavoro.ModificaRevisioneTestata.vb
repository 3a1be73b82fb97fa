Imports System.Data.Odbc
Imports System.Drawing
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniContoLavoro

#Region "TestataOrdineContoLavoro"

    ''' <summary>
    ''' Aggiorna l'ordine
    ''' </summary>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine da aggiornare</param>
    ''' <param name="NumeroOrdine">Numeratore automatico per gli ordini aperti da magazzino che non devono stampare nessun documento</param>
    ''' <param name="DataOrdine">Data del documento</param>
    ''' <param name="Causale">Codice della causale di acquisto utilizzata per il documento</param>
    ''' <param name="ModalitaConsegna">Modalità con cui verrà effettuata la consegna del materiale</param>
    ''' <param name="ModalitaSpedizione">Modalità tramite la quale la merce verrà spedita alla ditta</param>
    ''' <param name="ModalitaPagamento">Modalità di pagamento</param>
    ''' <param name="Vettore">Vettore</param>
    ''' <param name="Vettore2">Secondo Vettore</param>
    ''' <param name="IndirizzoPartenza">Indirizzo di partenza delle merci, nel concreto, non è valorizzato solo nel caso di fatture immediate differite, nel caso di ordini è sempre la nostra azienda</param>
    ''' <param name="IndirizzoAltElementoAssociato">Indirizzo di partenza delle merci, può non coincidere con IndirizzoPartenza</param>
    ''' <param name="IndirizzoAltIndirizzoAssociato">Identificativo dell'indirizzo alternativo su cui verrà effettuata la consegna delle merci (solo nel caso di ordini)</param>
    ''' <param name="FaseLavorazione">Fase in cui si trova il documento acquisizione - approvazione - completato</param>
    ''' <param name="Valuta">Valuta utilizzata nel documento</param>
    ''' <param name="Banca">Banca di appoggio a cui effettuare i pagamenti</param>
    ''' <param name="DataConsegnaRichiesta">Data prevista per la consegna, da modificare - se diversa  - al momento del ricevimento delle merci</param>
    ''' <param name="DataConsegnaConfermata">Data confermata dal fornitore</param>
    ''' <param name="ContattoRifFornitore">Persona a cui va indirizzata la merce presso il fornitore</param>
    ''' <param name="ContattoRifSpedizione">Persona a cui va indirizzata la merce presso la nostra azienda</param>
    ''' <param name="Imballi">Tipologie di imballo utilizzate</param>
    ''' <param name="EsenzioneIVA">Motivo dell'esenzione Iva eventuale</param>
    ''' <param name="Riferimenti">Note, riferimenti o altre prescrizioni a cui attenersi</param>
    ''' <param name="ContrattoRiferimento">Chiave primaria contratto di riferimento per acquisti derivanti da contratto da programmazione.</param>
    ''' <param name="DataDecorrenzaPagamento">Data di decorrenza pagamento identificata per la testata ordine contro lavoro</param>
    ''' <returns>True o false a seconda dell'esito</returns>
    Public Function ModificaTestataOrdineContoLavoro(ByRef DBdata As OdbcConnection, _
                                                ByRef DBdataTran As OdbcTransaction, _
                                                ByVal ChiaveOrdine As Integer, _
                                                ByVal NumeroOrdine As String, _
                                                ByVal DataOrdine As Integer, _
                                                ByVal Causale As String, _
                                                ByVal ModalitaConsegna As String, _
                                                ByVal ModalitaSpedizione As String, _
                                                ByVal ModalitaPagamento As String, _
                                                ByVal Vettore As String, _
                                                ByVal Vettore2 As String, _
                                                ByVal IndirizzoPartenza As String, _
                                                ByVal IndirizzoAltElementoAssociato As String, _
                                                ByVal IndirizzoAltIndirizzoAssociato As Integer, _
                                                ByVal FaseLavorazione As String, _
                                                ByVal Valuta As String, _
                                                ByVal Banca As String, _
                                                ByVal DataConsegnaRichiesta As Integer, _
                                                ByVal DataConsegnaConfermata As Integer, _
                                                ByVal ContattoRifFornitore As Integer, _
                                                ByVal ContattoRifSpedizione As Integer, _
                                                ByVal Imballi As String, _
                                                ByVal EsenzioneIVA As Integer, _
                                                ByVal Riferimenti As String, _
                                                ByVal ContrattoRiferimento As Integer, _
                                                ByVal DataDecorrenzaPagamento As Integer) As Boolean
        Try
            Dim FunzPWeb As New FunzioniPegasoWeb(Login)
            Dim Anag As New FunzioniAnagrafiche(Login)

            ' The stored header is read before any UPDATE. Its old number, date, phase, delivery
            ' dates, currency and VAT exemption drive every comparison below. Moving this read
            ' after the header update would make all of those comparisons see the new values.
            Dim TestataOrdineContoLavoro As TestataOrdineContoLavoro = RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine)
            If TestataOrdineContoLavoro.Chiave <= 0 Then Throw New Exception("er_TestataOrigine_" & ChiaveOrdine)

            Dim ValutaModificata As Boolean
            ' This is computed from the stored header before the update. When it is true, every
            ' row's company-currency amounts are recalculated in the loop below.
            ValutaModificata = (Valuta <> TestataOrdineContoLavoro.Valuta)

            '*************************************************************************************************************
            '* Si aggiorna il DB secondo i nuovi parametri
            '*
            Dim QRY As String = ""
            ' Every update stamps time, user and program into the PWDATA, PWUTENTE and PWPROGRAMMA
            ' columns.
            QRY = "UPDATE dt_ordter_head"
            QRY = QRY & " SET PWDATA=CURRENT_TIMESTAMP,"
            QRY = QRY & " PWUTENTE='" & Login.Utente & "',"
            QRY = QRY & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Causale is not written to the header here. It goes to the rows and drives the
            ' counter and VAT lookups.
            QRY = QRY & " NUMEROORDINE=?,"
            QRY = QRY & " DATAORDINE=" & DataOrdine & ","
            QRY = QRY & " MODALITACONSEGNA='" & Utility.ValidateString(ModalitaConsegna & "") & "',"
            QRY = QRY & " MODALITASPEDIZIONE='" & Utility.ValidateString(ModalitaSpedizione & "") & "',"
            QRY = QRY & " MODALITAPAGAMENTO='" & Utility.ValidateString(ModalitaPagamento & "") & "',"
            QRY = QRY & " VETTORE='" & Utility.ValidateString(Vettore & "") & "',"
            QRY = QRY & " VETTORE2='" & Utility.ValidateString(Vettore2 & "") & "',"
            QRY = QRY & " INDIRIZZOALTELEMENTOASSOCIATO='" & Utility.ValidateString(IndirizzoAltElementoAssociato & "") & "',"
            QRY = QRY & " INDIRIZZOALTINDIRIZZOASSOCIATO=" & IndirizzoAltIndirizzoAssociato & ","
            QRY = QRY & " FASELAVORAZIONE='" & Utility.ValidateString(FaseLavorazione & "") & "',"
            QRY = QRY & " VALUTA='" & Utility.ValidateString(Valuta & "") & "',"
            QRY = QRY & " BANCA='" & Utility.ValidateString(Banca & "") & "',"
            QRY = QRY & " INDIRIZZOPARTENZA='" & Utility.ValidateString(IndirizzoPartenza & "") & "',"
            QRY = QRY & " DATACONSEGNARICHIESTA=" & DataConsegnaRichiesta & ","
            QRY = QRY & " DATACONSEGNACONFERMATA=" & DataConsegnaConfermata & ","
            QRY = QRY & " CONTATTORIFFORNITORE=" & ContattoRifFornitore & ","
            QRY = QRY & " CONTATTORIFSPEDIZIONE=" & ContattoRifSpedizione & ","
            ' Any edit of the header resets the printed flag, so the document must be printed
            ' again.
            QRY = QRY & " STAMPATO=" & 0 & ","
            QRY = QRY & " IMBALLI='" & Utility.ValidateString(Imballi) & "',"
            QRY = QRY & " RIFERIMENTI='" & Utility.ValidateString(Riferimenti & "") & "',"
            QRY = QRY & " ESENZIONEIVA=" & EsenzioneIVA & ","
            QRY = QRY & " CONTRATTORIFERIMENTO=" & ContrattoRiferimento & ","
            QRY = QRY & " DATADECORRENZAPAGAMENTO=" & DataDecorrenzaPagamento
            QRY = QRY & " WHERE CHIAVE=" & ChiaveOrdine
            Dim CMD As New OdbcCommand(QRY, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("@NumeroOrdine", NumeroOrdine & "")
            ' Exactly one header must be updated. Zero rows means the key no longer exists.
            If CMD.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaTestataOrdineContoLavoro")
            '*
            '* Si aggiorna il DB secondo i nuovi parametri
            '*************************************************************************************************************

            '****************************************************************************************************
            '* Aggiornamento delle righe dell'ordine
            '*
            QRY = "UPDATE dt_ordter_rows"
            QRY = QRY & " SET PWDATA=CURRENT_TIMESTAMP,"
            QRY = QRY & " PWUTENTE='" & Login.Utente & "',"
            QRY = QRY & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            QRY = QRY & " NUMEROORDINE=?,"
            ' When DataOrdine is not a valid date, the rows keep their stored order date, even
            ' though the header above receives the value unconditionally.
            If Utility.IsDate(DataOrdine) Then QRY = QRY & " DATAORDINE=" & DataOrdine & ","
            QRY = QRY & " CAUSALE='" & Utility.ValidateString(Causale & "") & "',"
            ' The phase moves to the new value only on rows that were in the header's previous
            ' phase. Rows with a phase of their own keep it. ODBC binds parameters by position,
            ' not by name, so the three values below must stay in the order of the three "?"
            ' markers: number, old phase, new phase.
            QRY = QRY & " FASELAVORAZIONE = CASE WHEN FASELAVORAZIONE = ? THEN ? ELSE FASELAVORAZIONE END"
            QRY = QRY & " WHERE CHIAVEORDINE=" & ChiaveOrdine
            CMD = New OdbcCommand(QRY, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("@NumeroOrdine", NumeroOrdine & "")
            CMD.Parameters.AddWithValue("@FaseOrigine", TestataOrdineContoLavoro.FaseLavorazione & "")
            CMD.Parameters.AddWithValue("@FaseLavorazione", FaseLavorazione & "")
            ' Zero affected rows is accepted, so an order without lines can still be edited. Only
            ' a negative count is treated as a failure.
            If CMD.ExecuteNonQuery() < 0 Then Throw New Exception("Update_dt_ordter_rows")
            '*
            '* Aggiornamento delle righe dell'ordine
            '****************************************************************************************************

            '*******************************************************
            '* Lettura delle righe dell'ordine
            '*
            Dim A_RigheOrdine As ArrayList
            A_RigheOrdine = RecuperaRigheOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")

            For Each _RigaOrdine As RigaOrdineContoLavoro In A_RigheOrdine
                Dim DataConsegnaRichiestaR As Integer
                DataConsegnaRichiestaR = _RigaOrdine.DataConsegnaRichiesta
                ' A row date follows the header only if the row had no date (0) or had the old
                ' header date. For example, with an old header value of 10 and a new one of 20, a
                ' row holding 10 or 0 gets 20, while a row holding 15 keeps 15.
                If (DataConsegnaRichiestaR = 0) OrElse (DataConsegnaRichiestaR = TestataOrdineContoLavoro.DataConsegnaRichiesta) Then
                    DataConsegnaRichiestaR = DataConsegnaRichiesta
                End If

                Dim DataConsegnaConfermataR As Integer
                DataConsegnaConfermataR = _RigaOrdine.DataConsegnaConfermata
                If (DataConsegnaConfermataR = 0) OrElse (DataConsegnaConfermataR = TestataOrdineContoLavoro.DataConsegnaConfermata) Then
                    DataConsegnaConfermataR = DataConsegnaConfermata
                End If

                Dim DataApprovazione As Integer
                ' The approval date is the confirmed date when there is one, otherwise the
                ' requested date. A row with requested 20 and confirmed 0 gets 20. A row with
                ' requested 20 and confirmed 25 gets 25.
                DataApprovazione = DataConsegnaRichiestaR
                If (DataConsegnaConfermataR > 0) Then DataApprovazione = DataConsegnaConfermataR

                If ValutaModificata Then
                    ' A failed recalculation on any row throws, and the whole edit returns False.
                    If Not RicalcolaValutaAziendaRigaOrdine(DBdata, DBdataTran, _RigaOrdine.Chiave) Then Throw New Exception("er_RicalcolaValutaAziendaRigaOrdine_" & _RigaOrdine.Chiave)
                End If

                '* Update righe Ordine
                '*
                QRY = "UPDATE dt_ordter_rows"
                QRY = QRY & " SET PWDATA=CURRENT_TIMESTAMP,"
                QRY = QRY & " PWUTENTE='" & Login.Utente & "',"
                QRY = QRY & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
                QRY = QRY & " DATACONSEGNARICHIESTA=" & DataConsegnaRichiestaR & ","
                QRY = QRY & " DATACONSEGNACONFERMATA=" & DataConsegnaConfermataR & ","
                QRY = QRY & " DATAAPPR=" & DataApprovazione
                QRY = QRY & " WHERE CHIAVE=" & _RigaOrdine.Chiave
                CMD = New OdbcCommand(QRY, DBdata, DBdataTran)
                CMD.ExecuteNonQuery()
                '*
                '* Update righe Ordine
            Next
            '*
            '* Lettura delle righe dell'ordine
            '*******************************************************

            '*****************************************************************************
            '* Modifiche apportate sul documento devono essere applicate anche al documento
            '* archiviato
            '*
            If TestataOrdineContoLavoro.NumeroOrdine <> NumeroOrdine OrElse TestataOrdineContoLavoro.DataOrdine <> DataOrdine Then
                QRY = "UPDATE dt_arch"
                QRY = QRY & " SET PWDATA=CURRENT_TIMESTAMP,"
                QRY = QRY & " PWUTENTE='" & Login.Utente & "',"
                QRY = QRY & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
                QRY = QRY & " NUMERO=?"
                If Utility.IsDate(DataOrdine) Then QRY = QRY & ", DATA=" & DataOrdine
                QRY = QRY & " WHERE ALIAS=" & TestataOrdineContoLavoro.Chiave
                QRY = QRY & " AND TIPORIFERIMENTO='ORDINECONTOLAVORO'"
                CMD = New OdbcCommand(QRY, DBdata, DBdataTran)
                CMD.Parameters.AddWithValue("@NumeroOrdine", NumeroOrdine & "")
                ' Zero affected rows is accepted, so an order with no archived document does not
                ' fail here.
                If CMD.ExecuteNonQuery() < 0 Then Throw New Exception("er_dt_archiviodocumentale")
            End If
            '*
            '* Modifiche apportate sul documento devono essere applicate anche al documento
            '* archiviato
            '*****************************************************************************

            '****************************************************************************************
            '* Se è stato modificato il numeratore, allora ricalcolo del numeratore
            '*
            If TestataOrdineContoLavoro.NumeroOrdine <> NumeroOrdine Then
                Dim _CausaleAcquisto As FunzioniAnagrafiche.CausaleAcquisto
                _CausaleAcquisto = Anag.RecuperaCausaleAcquisto(DBdata, DBdataTran, Causale)
                ' A blank code means the purchase reason was not found. In that case the counter
                ' cannot be set, so the edit aborts.
                If (_CausaleAcquisto.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & Causale)

                Dim A_GruppoNumeratori As ArrayList
                ' Only the first entry of the returned collection is used as the numbering group.
                ' An empty group aborts the edit.
                A_GruppoNumeratori = FunzPWeb.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "ORDTER", FunzioniAnagrafiche.TipoCausale.Acquisto, _CausaleAcquisto.TipoCausale, _CausaleAcquisto.Codice).Values(0)
                If A_GruppoNumeratori.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_ORDTER")

                '* Impostazione contatore numero ordine
                '*
                If Not SettaContatoreNumeroOrdineContoLavoro(DBdata, DBdataTran, NumeroOrdine, DataOrdine.ToString.Substring(0, 4), A_GruppoNumeratori) Then Throw New Exception("er_SettaContatoreNumeroOrdineContoLavoro")
                '*
                '* Impostazione contatore numero ordine
                '******************************************************************************************************
            Else
                '* Sblocco contatore all'uscita dalla maschera
                '*
                If Not SbloccaContatore(DBdata, DBdataTran, False, "SessionID") Then Throw New Exception("er_SbloccaContatore")
                '*
                '* Sblocco contatore all'uscita dalla maschera
            End If
            '*
            '* Se è stato modificato il numeratore, allora ricalcolo del numeratore
            '****************************************************************************************

            '*******************************************************************************************
            '* Si aggiorna l'esenzione IVA sulle righe di tutti gli ordini collegati all'ordine corrente
            '*
            If TestataOrdineContoLavoro.EsenzioneIVA <> EsenzioneIVA Then
                Dim CausaleAcquisto As FunzioniAnagrafiche.CausaleAcquisto = Anag.RecuperaCausaleAcquisto(DBdata, DBdataTran, Causale)
                If CausaleAcquisto.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.ProgrammaAcquisti Then
                    If Not RicalcolaEsenzioneIVA(DBdata, DBdataTran, ChiaveOrdine, EsenzioneIVA) Then Throw New Exception("er_RicalcolaEsenzioneIVA_" & ChiaveOrdine)
                End If
            End If
            '*
            '* Si aggiorna l'esenzione IVA sulle righe di tutti gli ordini collegati all'ordine corrente
            '*******************************************************************************************

            Return True
        Catch EX As Exception
            ' Nothing is rolled back here. The header, rows and archive may already be changed
            ' when this returns False, so the caller that owns the transaction must roll it back.
            Utility.LogRecord(EX, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna il numero di revisione dell'ordine ed imposta il flag stampato 0
    ''' La revisione viene aggiornata in base all'incremento passato come parametro
    ''' </summary>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine</param>
    ''' <param name="IncrementoRevisione">Incremento revisione</param>
    ''' <returns>True o false a seconda dell'esito</returns>
    Public Function RevisioneTestataOrdineContoLavoro(ByVal ChiaveOrdine As Integer, ByVal IncrementoRevisione As Integer) As Boolean
        ' This overload owns the connection and the transaction. It commits only after the inner
        ' update succeeds, and rolls back otherwise.
        Dim DBData As New OdbcConnection
        Dim TRANData As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            TRANData = DBData.BeginTransaction

            ' The inner overload logs its own errors and returns False. Throwing here turns that
            ' into a rollback of this method's transaction.
            If Not RevisioneTestataOrdineContoLavoro(DBData, TRANData, ChiaveOrdine, IncrementoRevisione) Then Throw New Exception("er_RevisioneTestataOrdineContoLavoro")

            TRANData.Commit()
            DBData.Close()

            Return True
        Catch EX As Exception
            If Not TRANData Is Nothing Then TRANData.Rollback()
            Utility.LogRecord(EX, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna il numero di revisione dell'ordine ed imposta il flag stampato a 0
    ''' La revisione viene aggiornata in base all'incremento passato come parametro
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione associata all'operazione</param>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine</param>
    ''' <param name="IncrementoRevisione">Incremento revisione</param>
    ''' <returns>True o false a seconda dell'esito</returns>
    Public Function RevisioneTestataOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal IncrementoRevisione As Integer) As Boolean
        Try
            Dim TestataOrdineContoLavoro As TestataOrdineContoLavoro = RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine)
            ' A key of 0 or less means the order was not found, so there is nothing to revise.
            If TestataOrdineContoLavoro.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineContoLavoro")

            '*************************************************************************************************************
            '* Si aggiorna il DB secondo i nuovi parametri
            '*
            Dim QRY As String = ""
            QRY = "UPDATE dt_ordter_head"
            QRY = QRY & " SET PWDATA=CURRENT_TIMESTAMP,"
            QRY = QRY & " PWUTENTE='" & Login.Utente & "',"
            QRY = QRY & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            QRY = QRY & " STAMPATO=" & 0 & ","
            ' The new revision is the stored revision plus the increment, read in the same
            ' transaction. With an increment of 0, the only effect is resetting the printed flag.
            QRY = QRY & " REVISIONE=" & TestataOrdineContoLavoro.Revisione + IncrementoRevisione
            QRY = QRY & " WHERE CHIAVE=" & ChiaveOrdine
            Dim CMD As New OdbcCommand(QRY, DBdata, DBdataTran)
            If CMD.ExecuteNonQuery() <> 1 Then Throw New Exception("er_RevisioneTestataOrdineContoLavoro")
            '*
            '* Si aggiorna il DB secondo i nuovi parametri
            '*************************************************************************************************************

            Return True
        Catch EX As Exception
            Utility.LogRecord(EX, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modifica l'attributo stato approvazione della testata dell'ordine
    ''' </summary>
    ''' <param name="ChiaveOrdine">Chiave primaria dell'ordine di cui modificare lo stato approvazione</param>
    ''' <param name="StatoApprovazione">Stato approvazione da assegnare alla testata dell'ordine</param>
    ''' <returns>True o False in base all'esito della procedura</returns>
    Public Function ModificaStatoApprovazioneOrdine(ByVal ChiaveOrdine As Integer, _
                                                    ByVal StatoApprovazione As StatoApprovazioneDoc) As Boolean
        Dim DBData As New OdbcConnection
        Dim TRANData As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            TRANData = DBData.BeginTransaction

            ' A False result becomes an exception, so the transaction opened here is rolled back.
            If Not ModificaStatoApprovazioneOrdine(DBData, _
                                                   TRANData, _
                                                   ChiaveOrdine, _
                                                   StatoApprovazione) Then Throw New Exception("er_ModificaStatoApprovazioneOrdine_" & ChiaveOrdine)

            TRANData.Commit()
            DBData.Close()

            Return True
        Catch EX As Exception

            Utility.LogRecord(EX, Login.Utente)
            If Not TRANData Is Nothing Then TRANData.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Modifica l'attributo stato approvazione della testata dell'ordine
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione associata all'operazione</param>
    ''' <param name="ChiaveOrdine">Chiave primaria dell'ordine di cui modificare lo stato approvazione</param>
    ''' <param name="StatoApprovazione">Stato approvazione da assegnare alla testata dell'ordine</param>
    ''' <returns>True o False in base all'esito della procedura</returns>
    Public Function ModificaStatoApprovazioneOrdine(ByRef DBdata As OdbcConnection, _
                                                    ByRef DBdataTran As OdbcTransaction, _
                                                    ByVal ChiaveOrdine As Integer, _
                                                    ByVal StatoApprovazione As StatoApprovazioneDoc) As Boolean
        Try
            Dim QRY As String = ""
            QRY = "UPDATE dt_ordter_head"
            QRY = QRY & " SET PWDATA=CURRENT_TIMESTAMP,"
            QRY = QRY & " PWUTENTE='" & Login.Utente & "',"
            QRY = QRY & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            QRY = QRY & " STATOAPPROVAZIONE=" & StatoApprovazione
            QRY = QRY & " WHERE CHIAVE=" & ChiaveOrdine
            Dim CMD As New OdbcCommand(QRY, DBdata, DBdataTran)
            ' Exactly one header must change. A missing key fails the call.
            If CMD.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaStatoApprovazioneOrdine_" & ChiaveOrdine)

            Return True
        Catch EX As Exception
            Utility.LogRecord(EX, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Aggiunge o rimuove la chiave del DDT di trasporto dalla lista delle chiavi riportata nella testata dell'ordine contro lavoro 
    ''' </summary>
    ''' <param name="ChiaveOrdine">Chiave primaria dell'ordine contro lavoro</param>
    ''' <param name="AggiungiChiaveDDT">Chiave primaria del DDT da aggiungere</param>
    ''' <param name="RimuoviChiaveDDT">Chiave primaria del DDT da rimuovere</param>
    ''' <returns>True o False</returns>
    Public Function AggiornaRiferimentiDDTTrasportoCollegateSuTestataOrdine(ByVal ChiaveOrdine As Integer, _
                                                                            ByVal AggiungiChiaveDDT As Integer, _
                                                                            ByVal RimuoviChiaveDDT As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim TRANData As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            TRANData = DBData.BeginTransaction

            ' A False result becomes an exception, so the transaction opened here is rolled back.
            If Not AggiornaRiferimentiDDTTrasportoCollegateSuTestataOrdine(DBData, TRANData, ChiaveOrdine, AggiungiChiaveDDT, RimuoviChiaveDDT) Then Throw New Exception("er_AggiornaRiferimentiDDTTrasportoCollegateSuTestataOrdine")

            TRANData.Commit()
            DBData.Close()

            Return True
        Catch EX As Exception
            If Not TRANData Is Nothing Then TRANData.Rollback()
            Utility.LogRecord(EX, Login.Utente)

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Aggiunge o rimuove la chiave del DDT di trasporto dalla lista delle chiavi riportata nella testata dell'ordine contro lavoro 
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione associata all'operazione</param>
    ''' <param name="ChiaveOrdine">Chiave primaria dell'ordine contro lavoro</param>
    ''' <param name="AggiungiChiaveDDT">Chiave primaria del DDT da aggiungere</param>
    ''' <param name="RimuoviChiaveDDT">Chiave primaria del DDT da rimuovere</param>
    ''' <returns>True o False</returns>
    Public Function AggiornaRiferimentiDDTTrasportoCollegateSuTestataOrdine(ByRef DBdata As OdbcConnection, _
                                                                            ByRef DBdataTran As OdbcTransaction, _
                                                                            ByVal ChiaveOrdine As Integer, _
                                                                            ByVal AggiungiChiaveDDT As Integer, _
                                                                            ByVal RimuoviChiaveDDT As Integer) As Boolean
        Dim ListaChiaviDDTTrasportoCollegate As String
        Try
            ListaChiaviDDTTrasportoCollegate = RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine).ChiaviDDTTrasportoCollegate & ""

            ' A key of 0 means no change, so either operation can be skipped. Adding does not
            ' check whether the key is already in the list. When both keys are given, the add runs
            ' before the remove.
            If AggiungiChiaveDDT <> 0 Then ListaChiaviDDTTrasportoCollegate &= AggiungiChiaveDDT & ","
            ' The list is stored as keys each followed by a comma, for example "12,34,". A leading
            ' comma is added so the first key also matches as ",key,". The match becomes ",", and
            ' the added comma is then dropped. Removing 12 from "12,34," gives ",12,34,", then
            ' ",34,", then "34,". A key that is not in the list leaves it unchanged. An empty list
            ' stays empty.
            If RimuoviChiaveDDT <> 0 Then ListaChiaviDDTTrasportoCollegate = ("," & ListaChiaviDDTTrasportoCollegate).Replace("," & RimuoviChiaveDDT & ",", ",").Substring(1)

            '*************************************************************************************************************
            '* Si aggiorna il DB secondo i nuovi parametri
            '*
            Dim QRY As String = ""
            QRY = "UPDATE dt_ordter_head"
            QRY = QRY & " SET PWDATA=CURRENT_TIMESTAMP,"
            QRY = QRY & " PWUTENTE='" & Login.Utente & "',"
            QRY = QRY & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            QRY = QRY & " CHIAVIDDTTRASPORTOCOLLEGATE='" & ListaChiaviDDTTrasportoCollegate & "'"
            QRY = QRY & " WHERE CHIAVE=" & ChiaveOrdine
            Dim CMD As New OdbcCommand(QRY, DBdata, DBdataTran)
            If CMD.ExecuteNonQuery() <> 1 Then Throw New Exception("er_AggiornaRiferimentiDDTTrasportoCollegateSuTestataOrdine")
            '*
            '* Si aggiorna il DB secondo i nuovi parametri
            '*************************************************************************************************************

            Return True
        Catch EX As Exception
            Utility.LogRecord(EX, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Imposta il flag stampato dell'ordine
    ''' </summary>
    ''' <param name="ChiaveOrdine">Chiave primaria dell'ordine contro lavoro</param>
    ''' <param name="Flag">Flag stampato</param>
    ''' <returns>True o False in base all'esito della funzione</returns>
    Public Function SettaFlagStampatoTestataOrdineContoLavoro(ByVal ChiaveOrdine As Integer, _
                                                    ByVal Flag As FunzioniDocumentale.StatoStampaDocumento) As Boolean
        Dim DBData As New OdbcConnection
        Dim TRANData As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            TRANData = DBData.BeginTransaction

            ' A False result becomes an exception, so the transaction opened here is rolled back.
            If Not SettaFlagStampatoTestataOrdineContoLavoro(DBData, _
                                                             TRANData, _
                                                             ChiaveOrdine, _
                                                             Flag) Then Throw New Exception("er_SettaFlagStampatoTestataOrdineContoLavoro")

            TRANData.Commit()
            DBData.Close()

            Return True
        Catch EX As Exception
            Utility.LogRecord(EX, Login.Utente)
            If Not TRANData Is Nothing Then TRANData.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Imposta il flag stampato dell'ordine
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione associata all'operazione</param>
    ''' <param name="ChiaveOrdine">Chiave primaria dell'ordine contro lavoro</param>
    ''' <param name="Flag">Flag stampato</param>
    ''' <returns>True o False in base all'esito della funzione</returns>
    Public Function SettaFlagStampatoTestataOrdineContoLavoro(ByRef DBdata As OdbcConnection, _
                                                    ByRef DBdataTran As OdbcTransaction, _
                                                    ByVal ChiaveOrdine As Integer, _
                                                    ByVal Flag As FunzioniDocumentale.StatoStampaDocumento) As Boolean
        Try
            Dim Campi As New Collections.Specialized.StringCollection
            Campi.Add("CHIAVE=" & ChiaveOrdine)
            ' SetFlag must report exactly one affected header. Any other count fails the call.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ordter_head", Flag, "STAMPATO", Campi) <> 1 Then Throw New Exception("er_SetFlag")

            Return True
        Catch EX As Exception
            Utility.LogRecord(EX, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Controlla l'univocità del numero ordine
    ''' </summary>
    ''' <param name="NumeroOrdine">Numero dell'ordine contro lavoro</param>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine in uso</param>
    ''' <returns>True se il numero dell'ordine è univoco, false in caso contrario</returns>
    Public Function ControllaNumeroOrdineContoLavoroUnivoco(ByVal NumeroOrdine As String, ByVal ChiaveOrdine As Integer)
        ' This check is read-only, so it opens a connection without a transaction.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ControllaNumeroOrdineContoLavoroUnivoco = ControllaNumeroOrdineContoLavoroUnivoco(DBData, NumeroOrdine, ChiaveOrdine)

            DBData.Close()
        Catch EX As Exception
            Utility.LogRecord(EX, Login.Utente)
            ControllaNumeroOrdineContoLavoroUnivoco = False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Controlla l'univocità del numero ordine
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="NumeroOrdine">Numero dell'ordine contro lavoro</param>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine in uso</param>
    ''' <returns>True se il numero dell'ordine è univoco, false in caso contrario</returns>
    Public Function ControllaNumeroOrdineContoLavoroUnivoco(ByRef DBdata As OdbcConnection, _
                                                            ByVal NumeroOrdine As String, _
                                                            ByVal ChiaveOrdine As Integer) As Boolean
        Try
            Dim Qry As String
            Qry = "SELECT NUMEROORDINE FROM dt_ordter_head"
            Qry = Qry & " WHERE NUMEROORDINE=?"

            ' A key of 0 means a new order, so the number is checked against every order.
            ' Otherwise the order itself is excluded, so saving it with its own number does not
            ' count as a duplicate.
            If ChiaveOrdine <> 0 Then
                Qry = Qry & " AND CHIAVE<>" & ChiaveOrdine
            End If

            Dim CMDCheckNumeroOrdine As New OdbcCommand(Qry, DBdata)
            CMDCheckNumeroOrdine.Parameters.AddWithValue("@NumeroOrdine", NumeroOrdine & "")
            ' No matching row gives Nothing, which becomes an empty string. A blank or all-space
            ' number therefore always counts as unique, because any rows it matches are blank too.
            If (CMDCheckNumeroOrdine.ExecuteScalar() & "").Trim = "" Then
                Return True
            Else
                Return False
            End If
        Catch EX As Exception
            Utility.LogRecord(EX, Login.Utente)
            ' An error is reported the same way as a duplicate, so False does not tell the two
            ' apart.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina l'ordine contro lavoro, previa verifica che almeno uno degli ordini collegati abbia uno stato
    ''' eliminabile
    ''' </summary>
    ''' <param name="ChiaveOrdine">Chiave primaria dell'ordine contro lavoro da eliminare</param>
    ''' <returns>True o False in base all'esito della procedura</returns>
    Public Function EliminaOrdineContoLavoro(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim TRANData As OdbcTransaction = Nothing
        ' The order data and the document archive live in separate databases. Each one gets its
        ' own connection and its own transaction.
        Dim DBArchivio As New OdbcConnection
        Dim TRANArchivio As OdbcTransaction = Nothing

        Try
            'apertura connessione al database aziendale
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            TRANData = DBData.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            TRANArchivio = DBArchivio.BeginTransaction

            If Not EliminaOrdineContoLavoro(DBData, _
                                            TRANData, _
                                            DBArchivio, _
                                            TRANArchivio, _
                                            ChiaveOrdine) Then Throw New Exception("er_EliminaOrdineContoLavoro")

            ' Both transactions are committed only after the inner delete succeeds, with the
            ' company data committed first.
            TRANData.Commit()
            TRANData = Nothing
            TRANArchivio.Commit()
            DBData.Close()
            DBArchivio.Close()

            Return True
        Catch EX As Exception
            ' On failure, both transactions are rolled back, and the error is logged after the
            ' rollbacks.
            If Not TRANData Is Nothing Then TRANData.Rollback()
            If Not TRANArchivio Is Nothing Then TRANArchivio.Rollback()
            Utility.LogRecord(EX, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

#End Region


End Class
