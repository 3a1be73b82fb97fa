' Adds a row to a purchase order and, depending on its flags, also creates a supplier price-list
' row, adds or updates a job-order component, links a purchase request to the new row and writes
' two automatic row notes. The long first function does all of this inside the caller's connection
' and transaction, after reading the order header once. The overload without a connection opens
' its own connection and transaction, calls the transaction-taking overload, and commits or rolls
' back. That overload reads the header, falls back to the header's warehouse, and passes the
' header's number, date, supplier, reason and currency to the row-insert overload that takes them.
' Each function returns the new row key, or -1 after logging the exception; the transaction-taking
' ones neither commit nor roll back, so that stays with the caller.
Imports System.Data.Odbc
Imports TelnoVan
Imports System.IO
Imports System.Data
Partial Public Class FunzioniOrdiniAcquisto
    ''' <summary>
    ''' Questa funzione inserisce una riga in un ordine di acquisto. Con gestione Listini e con gestioni righe componenti, quali aggiuntiva, anticipi o base, con eventuali commessa associata.
    ''' Attenzione: la digit che gestisce profondità di cicli e di riga non devono superare i 999999 di livello e 999990 di numero riga.
    ''' Ritorna Actkey della riga Ordine inserita, -1 se esiste un errore.
    ''' </summary>
    ''' <param name="DataConsegnaRichiesta">formato yyyyMMdd</param>
    ''' <param name="DataConsegnaConfermata">formato yyyyMMdd</param>
    ''' <param name="DataRiferimenti">formato yyyyMMdd</param>
    Public Function InserisciRigaOrdineAcquistoEdEventualeCreazioneListinoEdEventualeInsComponenteInCommessa(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal Prodotto As String, ByVal UnitaMisura As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal CodiceCommessa As String, ByVal CreaComponenteInCommessa As TipoCreaComponenteInCommessa, ByVal VoceDiCosto As String, ByVal ChiaveStazione As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto, ByVal RiportaNotaSuOrdine As Boolean, ByVal AggiornaTestataOrdine As Boolean, ByVal AggiungiListino As Boolean, ByVal AbilitaInsAutoAggiuntiviInCommessa As Boolean, ByVal AbilitaInsAutoAnticipiInCommessa As Boolean, ByVal AbilitaInsAutoComponentiInCommessa As Boolean, ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, ByVal InserisciNoteAutomaticheGiacenze As Boolean, ControllaSeSommareRigheOrdine As Boolean, ByVal InserisciNoteAutomatiche As Boolean, ByVal DescProdotto As String, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal Magazzino As String, ByVal CodiceIVA As String, ByVal CentroDiCosto As String, ByVal Kkit As Integer) As Integer
        ' On any failure the exception is logged and -1 returned, but rows already written stay in
        ' the caller's transaction, so the caller must roll back when it sees -1.
        Try

            'Recupero Dati Testata ordine
            Dim DatiTestataOrdine As FunzioniOrdiniAcquisto.TestataOrdineAcquisto = RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine)
            ' A header key of zero or less means the order was not found; stopping here means
            ' nothing has been written yet.
            If DatiTestataOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineAcquisto_KOrdine_" & ChiaveOrdine)

            'recupero eventuale riga di default dove mettere la linea di default
            Dim LineaProduzione As String = ""
            ' Appending "" turns a missing parameter value into an empty string before Trim; a
            ' blank value leaves the production line empty. The same line is passed to the row
            ' insert and later to the request link.
            If Login.ParametriAziendali.ContainsKey("LINEAACQUISTODEFAULT") AndAlso (Login.ParametriAziendali("LINEAACQUISTODEFAULT") & "").trim <> "" Then LineaProduzione = Login.ParametriAziendali("LINEAACQUISTODEFAULT")

            'inserisce riga ordine
            Dim ChiaveRigaOrdine As Integer = InserisciRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, DatiTestataOrdine.NumeroOrdine, DatiTestataOrdine.DataOrdine, DatiTestataOrdine.Fornitore, DatiTestataOrdine.Causale, DataConsegnaRichiesta, DataConsegnaConfermata, DateTime.Now.ToString("yyyyMMdd"), Prodotto, Magazzino, UnitaMisura, Quantita, DatiTestataOrdine.Valuta, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ConfermaPrz, Riferimenti, DataRiferimenti, CodiceCommessa, CreaComponenteInCommessa, VoceDiCosto, LineaProduzione, Nota, TipoNota, RiportaNotaSuOrdine, AggiornaTestataOrdine, AbilitaInsAutoNoteDettagliProdotto, ControllaSeSommareRigheOrdine, InserisciNoteAutomatiche, 0, 0, DescProdotto, TipoRiga, CodiceIVA, CentroDiCosto, Kkit)
            If ChiaveRigaOrdine <= 0 Then Throw New Exception("er_InserisciRigaOrdineAcquisto")

            ' When asked, a product with no list price in force today for this supplier gets a new
            ' price list row, as ModificaRigaOrdineAcquistoEdEventualeModificaListino does: in the
            ' first list of the order's currency, from today with no end, at the row's price and
            ' first three discounts.
            If AggiungiListino Then
                Dim FunzListini As New FunzioniListini(Login)
                Dim DataListino As Integer = CInt(Date.Now.ToString("yyyyMMdd"))
                ' A band key above zero means a price for this product, quantity, currency,
                ' supplier, warehouse and unit is already valid today, so nothing is added.
                If Not FunzListini.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, Prodotto, DataListino, Quantita, DatiTestataOrdine.Valuta, "FORNITORE", TelnoVan.TelnoVan.TipoOrdine.Acquisto, DatiTestataOrdine.Fornitore, "", False, Magazzino, UnitaMisura, 0).Chiave > 0 Then
                    Dim CmdListino As New OdbcCommand("SELECT CHIAVE FROM dt_listin_head WHERE VALUTA=?", DBdata, DBdataTran)
                    CmdListino.Parameters.AddWithValue("@VALUTA", DatiTestataOrdine.Valuta)
                    ' With no list in that currency ExecuteScalar returns Nothing, CInt turns it
                    ' into 0, and the insert below is skipped without an error.
                    Dim ChiaveListino As Integer = CInt(CmdListino.ExecuteScalar)
                    ' Discounts four to six are written as zero; a False result from InserisciRiga
                    ' aborts the whole row insert through the exception.
                    If ChiaveListino > 0 AndAlso Not FunzListini.InserisciRiga(DBdata, DBdataTran, ChiaveListino, Prodotto, DataListino, 99999999, Prezzo, Sconto1, Sconto2, Sconto3, 0, 0, 0, "Creato Automaticamente", False, "", False, UnitaMisura) Then Throw New Exception("er_InserisciRiga")
                End If
            End If

            'inserimento automatico del componente in commessa
            If (AbilitaInsAutoAnticipiInCommessa OrElse AbilitaInsAutoAggiuntiviInCommessa OrElse AbilitaInsAutoComponentiInCommessa) AndAlso (CodiceCommessa & "").Trim <> "" AndAlso CreaComponenteInCommessa <> TipoCreaComponenteInCommessa.NonCreare Then

                ' Reached only when at least one of the three enable flags is set, the job code is
                ' not blank and the mode is not NonCreare. StazionePadre is kept as text because
                ' it is compared as a quoted CHIAVEPADRE value.
                Dim ChiaveComponenteCommessa As Integer = 0
                Dim StazionePadre As String = ""
                Dim SQLQuery As String = ""
                Dim cmd As OdbcCommand = Nothing
                Dim scalar As Object

                'vede se esiste la riga stazione padre che deve contenere il riferimento alla commessa
                If CreaComponenteInCommessa = TipoCreaComponenteInCommessa.CreaComponente Then
                    ' The station key becomes the parent text, so a key of 42 gives "42" and a key
                    ' of zero or less gives an empty parent.
                    StazionePadre = If(ChiaveStazione > 0, ChiaveStazione, "")

                Else
                    'recupera la chiave per l'inserimento automatico dell'aggiuntivo, codiceprodotto='AGGIUNTIVI' e chiavepadre='0' e codicecommessa e riga padre
                    SQLQuery = "SELECT CHIAVE FROM dt_commes_detail WHERE CODICECOMMESSA='" & Utility.ValidateString(CodiceCommessa & "", TelnoVan.TelnoVan.MatchType.ForLooking) & "'"
                    ' Without a station, the search is limited to detail rows whose parent is
                    ' blank.
                    If ChiaveStazione > 0 Then
                        SQLQuery &= " AND CHIAVEPADRE='" & Utility.ValidateString(ChiaveStazione & "", TelnoVan.TelnoVan.MatchType.ForLooking) & "'"
                    Else : SQLQuery &= " AND CHIAVEPADRE=''"
                    End If

                    ' Other modes that reach this point add no product filter, so the first detail
                    ' row under that parent is taken.
                    Select Case CreaComponenteInCommessa
                        Case TipoCreaComponenteInCommessa.CreaAggiuntivo : SQLQuery &= " AND CODICEPRODOTTO='AGGIUNTIVI'"
                        Case TipoCreaComponenteInCommessa.CreaAnticipi : SQLQuery &= " AND CODICEPRODOTTO='ANTICIPI'"
                    End Select
                    cmd = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
                    scalar = cmd.ExecuteScalar()
                    ' A missing container row is an error, and the message carries the job code
                    ' and station key.
                    If scalar Is Nothing OrElse scalar Is DBNull.Value Then Throw New Exception("er_ChiaveStazioneXInserimento_Commessa_" & CodiceCommessa & "_ChiavePadre_" & ChiaveStazione)
                    ' The container row's key becomes the parent under which the component is
                    ' looked up or inserted.
                    StazionePadre = Integer.Parse(scalar)
                End If

                'vede se esiste già una riga per l'inserimento del componente di commessa
                SQLQuery = "SELECT CHIAVE FROM dt_commes_detail WHERE CODICECOMMESSA='" & Utility.ValidateString(CodiceCommessa & "", TelnoVan.TelnoVan.MatchType.ForLooking) & "'"
                ' Same job, same parent and same product identify an existing component row, so
                ' repeated orders accumulate on one row.
                SQLQuery &= " AND CHIAVEPADRE='" & Utility.ValidateString(StazionePadre & "", TelnoVan.TelnoVan.MatchType.ForLooking) & "'"
                SQLQuery &= " AND CODICEPRODOTTO='" & Utility.ValidateString(Prodotto & "", TelnoVan.TelnoVan.MatchType.ForLooking) & "'"
                cmd = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
                scalar = cmd.ExecuteScalar()
                ' With no match the key stays 0, which selects the insert branch below.
                If scalar IsNot Nothing AndAlso scalar IsNot DBNull.Value Then ChiaveComponenteCommessa = Integer.Parse(scalar)


                Dim objFunzioniCommessa As New PWKernel.FunzioniCommessa(Login)
                ' Existing row: quantities add up, so 5 already on the job plus an order of 3
                ' gives 8, while the Recupero value is kept as it was.
                If ChiaveComponenteCommessa > 0 Then 'esiste già  la riga dove inserire il componente, la aggiorno solo
                    Dim DettagliComponente As PWKernel.FunzioniCommessa.DettaglioRigaCommessa = objFunzioniCommessa.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, ChiaveComponenteCommessa)
                    If DettagliComponente.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_Key_" & ChiaveComponenteCommessa)

                    'aggiorna
                    If Not objFunzioniCommessa.ModificaDettaglioRigaCommessa(DBdata, DBdataTran, ChiaveComponenteCommessa, Prodotto, DettagliComponente.Quantita + Quantita, DettagliComponente.Recupero) Then Throw New Exception("er_ModificaDettaglioRigaCommessa_KeyDettaglio_" & ChiaveComponenteCommessa)

                Else 'devo inserire la riga ma prima guardo se esiste la riga padre a cui agganciarla 
                    ' The detail row is attached to the first row of the job whose product is not
                    ' PROGETTAZIONE.
                    SQLQuery = "SELECT CHIAVE FROM dt_commes_rows WHERE CODICECOMMESSA='" & Utility.ValidateString(CodiceCommessa & "", TelnoVan.TelnoVan.MatchType.ForLooking) & "' AND CODICEPRODOTTO<>'PROGETTAZIONE'"
                    cmd = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
                    ' No row makes ExecuteScalar return Nothing, which becomes 0 when assigned to
                    ' the Integer.
                    Dim ChiaveStazionePadre As Integer = cmd.ExecuteScalar
                    ' Without such a row, the order row is kept and its key returned, but no
                    ' component, request link or automatic notes are written.
                    If ChiaveStazionePadre <= 0 Then GoTo ChiusuraNormale

                    ' The job row key and the parent text found above place the new component
                    ' under both.
                    ChiaveComponenteCommessa = objFunzioniCommessa.InserisciDettaglioRigaCommessa(DBdata, DBdataTran, CodiceCommessa, ChiaveStazionePadre, StazionePadre, Prodotto, Quantita, False, False, "")
                    If ChiaveComponenteCommessa <= 0 Then Throw New Exception("er_InserisciDettaglioRigaCommessa_Commessa_" & CodiceCommessa)
                End If

                'inserisce richiesta di acquisto se non esiste già  e la aggancio alla riga dell'ordine di acquisto
                Dim ObjFunzioniRichieste As New FunzioniRichieste(Login)
                ' The request uses the order quantity and the component key, so it is tied to the
                ' job row just added or updated.
                Dim ChiaveRichiesta As Integer = ObjFunzioniRichieste.InserisciRichiestaDaCommessa(DBdata, DBdataTran, Prodotto, UnitaMisura, Quantita, ChiaveComponenteCommessa, CodiceCommessa, "Creata Aut. Da Ordine Acquisto")
                If ChiaveRichiesta <= 0 Then Throw New Exception("er_InserisciRichiesta_Prodotto_" & Prodotto)

                Dim DataConsegna As Integer = DataConsegnaRichiesta
                ' Advance-payment rows use the confirmed delivery date when it is a valid date;
                ' every other case uses the requested date.
                If CreaComponenteInCommessa = TipoCreaComponenteInCommessa.CreaAnticipi AndAlso Utility.IsDate(DataConsegnaConfermata) Then DataConsegna = DataConsegnaConfermata

                ' The request is linked to the new order row for the full quantity; the
                ' delivery-note and invoice fields are set to none or zero.
                If Not ObjFunzioniRichieste.InserisciRichiesteRigheOrdiniLegami(DBdata, DBdataTran, ChiaveRichiesta, ChiaveOrdine, TelnoVan.TelnoVan.TipoOrdine.Acquisto, ChiaveRigaOrdine, Quantita, LineaProduzione, DataConsegna, 0, TelnoVan.TelnoVan.TipoDDT.Nessuno, 0, 0, TelnoVan.TelnoVan.TipoFattura.Nessuna, 0) Then Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami_KeyRichiesta_" & ChiaveRichiesta)

                ' The component row is read again after the insert or update to obtain its full
                ' code for the notes.
                Dim DettagliComponenteCommessa As PWKernel.FunzioniCommessa.DettaglioRigaCommessa = objFunzioniCommessa.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, ChiaveComponenteCommessa)
                If DettagliComponenteCommessa.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & ChiaveComponenteCommessa)

                Dim Descrizione As String = DettagliComponenteCommessa.CodiceCompleto
                'inserisce una nota nella nota prima riga sull'ordine di acquisto
                If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdine, ChiaveOrdine, Descrizione, FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Automatica1, False, False) Then Throw New Exception("er_InserisciNotaRigaOrdine_keyOrdine_" & ChiaveOrdine)

                'inserisce una nota sulla seconda nota della riga dell'ordine di acquisto
                Descrizione = "Richiesta di " & Quantita & " pezzi fatta da " & Login.DescrizioneUtente & " il " & DateTime.Now.ToString("dd/MM/yyyy") & " per il componente " & DettagliComponenteCommessa.CodiceCompleto
                ' Note two records quantity, current user, today's date and the component code.
                If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdine, ChiaveOrdine, Descrizione, FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Automatica2, False, False) Then Throw New Exception("er_InserisciNotaRigaOrdine_keyOrdine_" & ChiaveOrdine)

            ElseIf (CodiceCommessa & "").Trim = "" AndAlso InserisciNoteAutomaticheGiacenze Then
                Dim NotaAutoProdGiacenza As String = "MAGAZZINO"
                ' Only for rows with no job code and with the stock-note flag set; a row with a
                ' job code whose component creation is not enabled gets neither set of notes.
                If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdine, ChiaveOrdine, NotaAutoProdGiacenza, FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Automatica1, False, False) Then Throw New Exception("er_InserisciNotaRigaOrdine")

                ' The second note names the user and today's date for a warehouse order.
                NotaAutoProdGiacenza = "Ordine per il MAGAZZINO da " & Login.DescrizioneUtente & " il " & DateTime.Now.ToString("dd/MM/yyyy")
                If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdine, ChiaveOrdine, NotaAutoProdGiacenza, FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Automatica2, False, False) Then Throw New Exception("er_InserisciNotaRigaOrdine")
            End If

' Reached both at the normal end and through the jump taken when the job has no suitable row.
ChiusuraNormale:
            Return ChiaveRigaOrdine
        Catch ex As Exception
            ' Only logging happens here; the caller's transaction is left open for the caller to
            ' roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#Region "Riga Ordine Acquisto"
    ''' <summary>
    ''' Inserisce una riga in un ordine di acquisto.
    ''' Attenzione: la digit che gestisce profondità di cicli e di riga non devono superare i 999999 di livello e 999990 di numero riga.
    ''' </summary>
    ''' <param name="DataConsegnaRichiesta">formato yyyyMMdd</param>
    ''' <param name="DataConsegnaConfermata">formato yyyyMMdd</param>
    ''' <param name="DataRiferimenti">formato yyyyMMdd</param>
    Public Function InserisciRigaOrdineAcquisto(ByVal ChiaveOrdine As Integer, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal Prodotto As String, ByVal UnitaMisura As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal CodiceCommessa As String, ByVal CreaComponenteInCommessa As TipoCreaComponenteInCommessa, ByVal VocediCosto As String, ByVal LineaProduzione As String, ByVal Nota As String, ByVal TipoNota As FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto, ByVal RiportaNotaSuOrdine As Boolean, ByVal AggiornaTestataOrdine As Boolean, ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, ControllaSeSommareRigheOrdine As Boolean, ByVal InserisciNoteAutomatiche As Boolean, ByVal ChiaveOrdineProgrammaOri As Integer, ByVal ChiaveRigaProgrammaOri As Integer, ByVal DescProdotto As String, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal Magazzino As String, ByVal CodiceIVA As String, ByVal CentroDiCosto As String, ByVal Kkit As Integer) As Integer
        ' Each call uses its own connection, so this overload cannot join a transaction the caller
        ' has already opened.
        Dim ConnectionDBAzienda As New Odbc.OdbcConnection
        ' Starting at Nothing lets the Catch block tell whether a transaction was begun before
        ' rolling back.
        Dim DBAziendaTran As Odbc.OdbcTransaction = Nothing
        Try
            ConnectionDBAzienda.ConnectionString = Login.DBAziendaString
            ConnectionDBAzienda.Open()
            DBAziendaTran = ConnectionDBAzienda.BeginTransaction
            ' Today's date is supplied as the row creation date before delegating to the
            ' transaction-taking overload.
            Dim Chiave As Integer = InserisciRigaOrdineAcquisto(ConnectionDBAzienda, DBAziendaTran, ChiaveOrdine, DataConsegnaRichiesta, DataConsegnaConfermata, DateTime.Now.ToString("yyyyMMdd"), Prodotto, UnitaMisura, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ConfermaPrz, Riferimenti, DataRiferimenti, CodiceCommessa, CreaComponenteInCommessa, VocediCosto, LineaProduzione, Nota, TipoNota, RiportaNotaSuOrdine, AggiornaTestataOrdine, AbilitaInsAutoNoteDettagliProdotto, ControllaSeSommareRigheOrdine, InserisciNoteAutomatiche, ChiaveOrdineProgrammaOri, ChiaveRigaProgrammaOri, DescProdotto, TipoRiga, Magazzino, CodiceIVA, CentroDiCosto, Kkit)
            ' A key of zero or less from the inner call is turned into an exception so the
            ' rollback below runs.
            If Chiave <= 0 Then Throw New Exception("er_InserisciRigaOrdineAcquisto")

            ' Commit happens only once the row insert has fully succeeded.
            DBAziendaTran.Commit()
            ConnectionDBAzienda.Close()
            Return Chiave
        Catch ex As Exception
            ' Rollback happens only if BeginTransaction was reached; a failed Open leaves nothing
            ' to undo.
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' After an exception the connection is still open, so it is closed here; after a
            ' normal commit it is already closed.
            If ConnectionDBAzienda.State <> ConnectionState.Closed Then ConnectionDBAzienda.Close()
        End Try

    End Function
    ''' <summary>
    ''' Inserisce una riga in un ordine di acquisto.
    ''' Attenzione: la digit che gestisce profondità di cicli e di riga non devono superare i 999999 di livello e 999990 di numero riga.
    ''' </summary>
    ''' <param name="DataConsegnaRichiesta">formato yyyyMMdd</param>
    ''' <param name="DataConsegnaConfermata">formato yyyyMMdd</param>
    ''' <param name="DataRiferimenti">formato yyyyMMdd</param>
    Public Function InserisciRigaOrdineAcquisto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal DataCreazioneRiga As Integer, ByVal Prodotto As String, ByVal UnitaMisura As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal CodiceCommessa As String, ByVal CreaComponenteInCommessa As TipoCreaComponenteInCommessa, ByVal VoceDiCosto As String, ByVal LineaProduzione As String, ByVal Nota As String, ByVal TipoNota As FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto, ByVal RiportaNotaSuOrdine As Boolean, ByVal AggiornaTestataOrdine As Boolean, ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, ControllaSeSommareRigheOrdine As Boolean, ByVal InserisciNoteAutomatiche As Boolean, ByVal ChiaveOrdineProgrammaOri As Integer, ByVal ChiaveRigaProgrammaOri As Integer, ByVal DescProdotto As String, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal Magazzino As String, ByVal CodiceIVA As String, ByVal CentroDiCosto As String, ByVal KKit As Integer) As Integer
        Try
            'Recupero Dati Testata ordine
            Dim DatiTestataOrdine As FunzioniOrdiniAcquisto.TestataOrdineAcquisto = RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine)
            ' Without a header nothing is written and -1 is returned.
            If DatiTestataOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineAcquisto")

            ' A blank warehouse takes the header's warehouse when the header has one; otherwise it
            ' stays blank.
            If (Magazzino & "").Trim = "" AndAlso DatiTestataOrdine.Magazzino & "" <> "" Then Magazzino = DatiTestataOrdine.Magazzino
            ' Header number, date, supplier, reason and currency are copied onto the row, together
            ' with the caller's own creation date.
            Dim ChiaveRigaOrdine As Integer = InserisciRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, DatiTestataOrdine.NumeroOrdine, DatiTestataOrdine.DataOrdine, DatiTestataOrdine.Fornitore, DatiTestataOrdine.Causale, DataConsegnaRichiesta, DataConsegnaConfermata, DataCreazioneRiga, Prodotto, Magazzino, UnitaMisura, Quantita, DatiTestataOrdine.Valuta, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ConfermaPrz, Riferimenti, DataRiferimenti, CodiceCommessa, CreaComponenteInCommessa, VoceDiCosto, LineaProduzione, Nota, TipoNota, RiportaNotaSuOrdine, AggiornaTestataOrdine, AbilitaInsAutoNoteDettagliProdotto, ControllaSeSommareRigheOrdine, InserisciNoteAutomatiche, ChiaveOrdineProgrammaOri, ChiaveRigaProgrammaOri, DescProdotto, TipoRiga, CodiceIVA, CentroDiCosto, KKit)
            If ChiaveRigaOrdine <= 0 Then Throw New Exception("er_InserisciRigaOrdineAcquisto")

            Return ChiaveRigaOrdine
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returning -1 lets the connection-owning overload roll back; callers that pass their
            ' own transaction must do the same.
            Return -1
        End Try
    End Function
#End Region


End Class
