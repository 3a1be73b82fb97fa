' Stores warehouse movement reasons in an_causalimaga and reads warehouse movements from
' dt_maga_mov, always filtered by the company in Login.Azienda. The public change methods that
' take only data open their own connection from Login.DBAziendaString and start a transaction.
' They then call the overload that takes a connection and transaction, committing only when it
' reports success and rolling back otherwise. The read overloads all lead to one worker, which
' runs the query with or without a transaction and turns each row into a MovimentoMagazzino
' through a shared mapping function. Every method catches its own exceptions, logs them with
' Utility.LogRecord and returns False or Nothing instead of throwing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Collections.Specialized

Partial Public Class FunzioniMagazzino

#Region "Causali movimento di magazzino"

    ''' <summary>
    ''' Inserts one reason row on the caller's connection and transaction, which it neither commits
    ''' nor closes. The row starts with INUSE 0, empty USERINUSE, PRGINUSE and STATO, and audit
    ''' columns filled from Login. Returns True only when exactly one row is written; any error,
    ''' including another row count, is logged and reported as False, and rolling back is left to
    ''' the caller.
    ''' </summary>
    Private Function InserisciCausaleMovimentoMagazzino_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal TipoCausale As String, ByVal Segno As String, ByVal AggiornaUltimoMovimento As Boolean, ByVal NecessitaBolla As Boolean, ByVal NecessitaOrdine As Boolean, ByVal Utilizzabile As Boolean, ByVal ControlloCoerenzaQuantita As Boolean, ByVal MovimentoContabile As Boolean, ByVal Valorizzazione As Boolean, ByVal AggQuantita As String, ByVal AggQuantitaTrasportoInUscita As String, ByVal AggQuantitaTrasportoInIngresso As String, ByVal AggQuantitaInAllestimento As String, ByVal AggQuantitaInLavorazione As String, ByVal AggQuantitaInOrdineAcquisto As String, ByVal AggQuantitaInOrdineContoLavoro As String, ByVal AggQuantitaImpegnataPerContoLavoro As String, ByVal AggQuantitaImpegnataPerProduzione As String, ByVal AggQuantitaImpegnataPerOrdineCliente As String, ByVal AggMovimentiDisponibili As String, ByVal CausaleCollegata As String, ByVal NaturaTransazione As String, ByVal CondizioneConsegna As String) As Boolean
        Try
            Dim MySQL As String
            ' Componi la stringa SQL di inserimento
            MySQL = "INSERT INTO an_causalimaga (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,DESCRIZIONE,TIPOCAUSALE,SEGNO,AGGIORNADATAULTIMOMOVIMENTO,NECESSITABOLLA,NECESSITAORDINE,UTILIZZABILI,CONTROLLOCOERENZAQUANTITA,MOVIMENTOCONTABILE,VALORIZZAZIONE,AGGQUANTITA,AGGQUANTITATRASPORTOINUSCITA,AGGQUANTITATRASPORTOININGRESSO,AGGQUANTITAINALLESTIMENTO,AGGQUANTITAINLAVORAZIONE,AGGQUANTITAINORDINEACQUISTO,AGGQUANTITAINORDINECONTOLAVORO,AGGQUANTITAIMPEGNATAPERCONTOLAVORO,AGGQUANTITAIMPEGNATAPERPRODUZIONE,AGGQUANTITAIMPEGNATAPERORDINECLIENTE,AGGMOVIMENTIDISPONIBILI,CAUSALECOLLEGATA,NATURATRANSAZIONE,CONDIZIONECONSEGNA)"
            ' The VALUES list must stay aligned, column for column, with the 33 names above.
            ' Entries written as ? are filled by the parameters added below; the others are
            ' written inline in the text.
            MySQL = MySQL & " VALUES(0,'','',"
            ' PWDATA takes the database server's clock. The ? markers here and on the next two
            ' lines are PWUTENTE, PWPROGRAMMA, DITTA and CODICE, with STATO written as an empty
            ' literal between them.
            MySQL = MySQL & "CURRENT_TIMESTAMP,?,?,"
            MySQL = MySQL & "?,'',"
            MySQL = MySQL & "?,"
            ' Descrizione is embedded as a quoted literal after Utility.ValidateString rather than
            ' bound, so it takes no ? and has no entry in the parameter list.
            MySQL = MySQL & "'" & Utility.ValidateString(Descrizione, MatchType.PartialText) & "',"
            MySQL = MySQL & "?,"
            MySQL = MySQL & "?,"
            ' Each flag is stored as the text 'true' or 'false': Boolean.ToString gives True or
            ' False and ToLower lowercases it, so NecessitaBolla = True writes 'true'.
            MySQL = MySQL & "'" & AggiornaUltimoMovimento.ToString.ToLower & "',"
            MySQL = MySQL & "'" & NecessitaBolla.ToString.ToLower & "',"
            MySQL = MySQL & "'" & NecessitaOrdine.ToString.ToLower & "',"
            MySQL = MySQL & "'" & Utilizzabile.ToString.ToLower & "',"
            MySQL = MySQL & "'" & ControlloCoerenzaQuantita.ToString.ToLower & "',"
            MySQL = MySQL & "'" & MovimentoContabile.ToString.ToLower & "',"
            MySQL = MySQL & "'" & Valorizzazione.ToString.ToLower & "',"
            ' These eleven placeholders take the quantity settings in column-list order, from
            ' AggQuantita through AggMovimentiDisponibili.
            MySQL = MySQL & "?,"
            MySQL = MySQL & "?,"
            MySQL = MySQL & "?,"
            MySQL = MySQL & "?,"
            MySQL = MySQL & "?,"
            MySQL = MySQL & "?,"
            MySQL = MySQL & "?,"
            MySQL = MySQL & "?,"
            MySQL = MySQL & "?,"
            MySQL = MySQL & "?,"
            MySQL = MySQL & "?,"
            ' The last three columns are inline literals, so the parameter list ends with
            ' AggMovimentiDisponibili.
            MySQL = MySQL & "'" & Utility.ValidateString(CausaleCollegata, MatchType.PartialText) & "',"
            MySQL = MySQL & "'" & Utility.ValidateString(NaturaTransazione, MatchType.PartialText) & "',"
            MySQL = MySQL & "'" & Utility.ValidateString(CondizioneConsegna, MatchType.PartialText) & "')"
            ' Esegui la query
            Dim CMD As OdbcCommand = New OdbcCommand(MySQL, DBdata, DBdataTran)
            ' ODBC binds ? markers by position and ignores these names, so the 17 additions must
            ' keep the order of the ? in the SQL text. Appending & "" turns a Nothing argument
            ' into an empty string.
            CMD.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            CMD.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            CMD.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            CMD.Parameters.AddWithValue("@CODICE", Codice & "")
            CMD.Parameters.AddWithValue("@TIPOCAUSALE", TipoCausale & "")
            CMD.Parameters.AddWithValue("@SEGNO", Segno & "")
            CMD.Parameters.AddWithValue("@AGGQUANTITA", AggQuantita & "")
            CMD.Parameters.AddWithValue("@AGGQUANTITATRASPORTOINUSCITA", AggQuantitaTrasportoInUscita & "")
            CMD.Parameters.AddWithValue("@AGGQUANTITATRASPORTOININGRESSO", AggQuantitaTrasportoInIngresso & "")
            CMD.Parameters.AddWithValue("@AGGQUANTITAINALLESTIMENTO", AggQuantitaInAllestimento & "")
            CMD.Parameters.AddWithValue("@AGGQUANTITAINLAVORAZIONE", AggQuantitaInLavorazione & "")
            CMD.Parameters.AddWithValue("@AGGQUANTITAINORDINEACQUISTO", AggQuantitaInOrdineAcquisto & "")
            CMD.Parameters.AddWithValue("@AGGQUANTITAINORDINECONTOLAVORO", AggQuantitaInOrdineContoLavoro & "")
            CMD.Parameters.AddWithValue("@AGGQUANTITAIMPEGNATAPERCONTOLAVORO", AggQuantitaImpegnataPerContoLavoro & "")
            CMD.Parameters.AddWithValue("@AGGQUANTITAIMPEGNATAPERPRODUZIONE", AggQuantitaImpegnataPerProduzione & "")
            CMD.Parameters.AddWithValue("@AGGQUANTITAIMPEGNATAPERORDINECLIENTE", AggQuantitaImpegnataPerOrdineCliente & "")
            CMD.Parameters.AddWithValue("@AGGMOVIMENTIDISPONIBILI", AggMovimentiDisponibili & "")
            Dim numRec As Integer
            numRec = CMD.ExecuteNonQuery()
            ' ExecuteNonQuery returns the number of rows written; any count other than 1 is
            ' treated as failure and goes to the Catch.
            If numRec <> 1 Then Throw New Exception("er_InserisciCausaleMovimentoMagazzino")
            ' Tutto OK
            Return True
        Catch ex As Exception
            ' The error is logged under the current user and not rethrown; the False return is the
            ' only signal the caller gets.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates one reason in its own transaction. It runs the transactional overload and commits
    ''' only when that overload returns True. A False result is turned into an exception so that the
    ''' Catch block rolls back.
    ''' </summary>
    Public Function ModificaCausaleMovimentoMagazzino(ByVal Codice As String, ByVal Descrizione As String, ByVal TipoCausale As String, ByVal Segno As String, ByVal AggiornaUltimoMovimento As Boolean, ByVal NecessitaBolla As Boolean, ByVal NecessitaOrdine As Boolean, ByVal Utilizzabile As Boolean, ByVal ControlloCoerenzaQuantita As Boolean, ByVal MovimentoContabile As Boolean, ByVal Valorizzazione As Boolean, ByVal AggQuantita As String, ByVal AggQuantitaTrasportoInUscita As String, ByVal AggQuantitaTrasportoInIngresso As String, ByVal AggQuantitaInAllestimento As String, ByVal AggQuantitaInLavorazione As String, ByVal AggQuantitaInOrdineAcquisto As String, ByVal AggQuantitaInOrdineContoLavoro As String, ByVal AggQuantitaImpegnataPerContoLavoro As String, ByVal AggQuantitaImpegnataPerProduzione As String, ByVal AggQuantitaImpegnataPerOrdineCliente As String, ByVal AggMovimentiDisponibili As String, ByVal CausaleCollegata As String) As Boolean
        ' Crea gli oggetti per la gestione dei dati
        Dim DBdata As OdbcConnection = New OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            ' Apri la connessione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            ' Richiama la sub per modificare i dati di un elemento su base dati
            Dim Result As Boolean
            Result = ModificaCausaleMovimentoMagazzino(DBdata, DBdataTran, Codice, Descrizione, TipoCausale, Segno, AggiornaUltimoMovimento, NecessitaBolla, NecessitaOrdine, Utilizzabile, ControlloCoerenzaQuantita, MovimentoContabile, Valorizzazione, AggQuantita, AggQuantitaTrasportoInUscita, AggQuantitaTrasportoInIngresso, AggQuantitaInAllestimento, AggQuantitaInLavorazione, AggQuantitaInOrdineAcquisto, AggQuantitaInOrdineContoLavoro, AggQuantitaImpegnataPerContoLavoro, AggQuantitaImpegnataPerProduzione, AggQuantitaImpegnataPerOrdineCliente, AggMovimentiDisponibili, CausaleCollegata)
            ' Ripristina i dati se la procedura è fallita
            If Result = False Then Throw New Exception("er_ModificaCausaleMovimentoMagazzino")
            ' Only the commit makes the update permanent, so it must come before the connection is
            ' closed.
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on every path and closes the connection when an exception left it open; on
            ' success it is already closed.
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the editable columns of the reason identified by Codice on the caller's
    ''' transaction. Unlike the insert, NATURATRANSAZIONE and CONDIZIONECONSEGNA are not in the SET
    ''' list, so their stored values are kept. Returns True only when exactly one row changed;
    ''' errors are logged and returned as False, leaving rollback to the caller.
    ''' </summary>
    Public Function ModificaCausaleMovimentoMagazzino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal TipoCausale As String, ByVal Segno As String, ByVal AggiornaUltimoMovimento As Boolean, ByVal NecessitaBolla As Boolean, ByVal NecessitaOrdine As Boolean, ByVal Utilizzabile As Boolean, ByVal ControlloCoerenzaQuantita As Boolean, ByVal MovimentoContabile As Boolean, ByVal Valorizzazione As Boolean, ByVal AggQuantita As String, ByVal AggQuantitaTrasportoInUscita As String, ByVal AggQuantitaTrasportoInIngresso As String, ByVal AggQuantitaInAllestimento As String, ByVal AggQuantitaInLavorazione As String, ByVal AggQuantitaInOrdineAcquisto As String, ByVal AggQuantitaInOrdineContoLavoro As String, ByVal AggQuantitaImpegnataPerContoLavoro As String, ByVal AggQuantitaImpegnataPerProduzione As String, ByVal AggQuantitaImpegnataPerOrdineCliente As String, ByVal AggMovimentiDisponibili As String, ByVal CausaleCollegata As String) As Boolean
        Try
            Dim MySQL As String
            ' Componi la stringa SQL di modifica
            MySQL = "UPDATE an_causalimaga"
            MySQL = MySQL & " SET PWDATA=CURRENT_TIMESTAMP,"
            MySQL = MySQL & " PWUTENTE=?,"
            MySQL = MySQL & " PWPROGRAMMA=?,"
            ' DITTA is set to the current company, so a matched shared row, one with an empty or
            ' NULL DITTA, carries Login.Azienda after the update. STATO is reset to empty on every
            ' update.
            MySQL = MySQL & " DITTA=?,"
            MySQL = MySQL & " STATO='',"
            ' Descrizione and, further down, CausaleCollegata are inline literals, so they take no
            ' slot in the positional parameter list.
            MySQL = MySQL & " DESCRIZIONE='" & Utility.ValidateString(Descrizione, MatchType.PartialText) & "',"
            MySQL = MySQL & " TIPOCAUSALE=?,"
            MySQL = MySQL & " SEGNO=?,"
            ' Flags are written as 'true' or 'false' text, the same form the insert uses.
            MySQL = MySQL & " AGGIORNADATAULTIMOMOVIMENTO='" & AggiornaUltimoMovimento.ToString.ToLower & "',"
            MySQL = MySQL & " NECESSITABOLLA='" & NecessitaBolla.ToString.ToLower & "',"
            MySQL = MySQL & " NECESSITAORDINE='" & NecessitaOrdine.ToString.ToLower & "',"
            MySQL = MySQL & " UTILIZZABILI='" & Utilizzabile.ToString.ToLower & "',"
            MySQL = MySQL & " CONTROLLOCOERENZAQUANTITA='" & ControlloCoerenzaQuantita.ToString.ToLower & "',"
            MySQL = MySQL & " MOVIMENTOCONTABILE='" & MovimentoContabile.ToString.ToLower & "',"
            MySQL = MySQL & " VALORIZZAZIONE='" & Valorizzazione.ToString.ToLower & "',"
            MySQL = MySQL & " AGGQUANTITA=?,"
            MySQL = MySQL & " AGGQUANTITATRASPORTOINUSCITA=?,"
            MySQL = MySQL & " AGGQUANTITATRASPORTOININGRESSO=?,"
            MySQL = MySQL & " AGGQUANTITAINALLESTIMENTO=?,"
            MySQL = MySQL & " AGGQUANTITAINLAVORAZIONE=?,"
            MySQL = MySQL & " AGGQUANTITAINORDINEACQUISTO=?,"
            MySQL = MySQL & " AGGQUANTITAINORDINECONTOLAVORO=?,"
            MySQL = MySQL & " AGGQUANTITAIMPEGNATAPERCONTOLAVORO=?,"
            MySQL = MySQL & " AGGQUANTITAIMPEGNATAPERPRODUZIONE=?,"
            MySQL = MySQL & " AGGQUANTITAIMPEGNATAPERORDINECLIENTE=?,"
            MySQL = MySQL & " AGGMOVIMENTIDISPONIBILI=?,"
            MySQL = MySQL & " CAUSALECOLLEGATA='" & Utility.ValidateString(CausaleCollegata, MatchType.PartialText) & "'"
            ' Rows are matched on CODICE among the shared rows and those of the DITTA taken from
            ' Login. If more or fewer than one row matches, the count check below fails the call.
            MySQL = MySQL & " WHERE (DITTA='' OR DITTA IS NULL OR DITTA=?) AND CODICE=?"
            ' Esegui la query di aggiornamento
            Dim CMD As OdbcCommand = New OdbcCommand(MySQL, DBdata, DBdataTran)
            ' The 18 values must follow the ? order: the 16 SET placeholders first, then
            ' Login.Azienda again and Codice for the WHERE clause. ODBC ignores the names, so
            ' @DITTA and @WHEREDITTA each simply fill their own position.
            CMD.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            CMD.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            CMD.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            CMD.Parameters.AddWithValue("@TIPOCAUSALE", TipoCausale & "")
            CMD.Parameters.AddWithValue("@SEGNO", Segno & "")
            CMD.Parameters.AddWithValue("@AGGQUANTITA", AggQuantita & "")
            CMD.Parameters.AddWithValue("@AGGQUANTITATRASPORTOINUSCITA", AggQuantitaTrasportoInUscita & "")
            CMD.Parameters.AddWithValue("@AGGQUANTITATRASPORTOININGRESSO", AggQuantitaTrasportoInIngresso & "")
            CMD.Parameters.AddWithValue("@AGGQUANTITAINALLESTIMENTO", AggQuantitaInAllestimento & "")
            CMD.Parameters.AddWithValue("@AGGQUANTITAINLAVORAZIONE", AggQuantitaInLavorazione & "")
            CMD.Parameters.AddWithValue("@AGGQUANTITAINORDINEACQUISTO", AggQuantitaInOrdineAcquisto & "")
            CMD.Parameters.AddWithValue("@AGGQUANTITAINORDINECONTOLAVORO", AggQuantitaInOrdineContoLavoro & "")
            CMD.Parameters.AddWithValue("@AGGQUANTITAIMPEGNATAPERCONTOLAVORO", AggQuantitaImpegnataPerContoLavoro & "")
            CMD.Parameters.AddWithValue("@AGGQUANTITAIMPEGNATAPERPRODUZIONE", AggQuantitaImpegnataPerProduzione & "")
            CMD.Parameters.AddWithValue("@AGGQUANTITAIMPEGNATAPERORDINECLIENTE", AggQuantitaImpegnataPerOrdineCliente & "")
            CMD.Parameters.AddWithValue("@AGGMOVIMENTIDISPONIBILI", AggMovimentiDisponibili & "")
            CMD.Parameters.AddWithValue("@WHEREDITTA", Login.Azienda & "")
            CMD.Parameters.AddWithValue("@CODICE", Codice & "")
            Dim numRec As Integer
            numRec = CMD.ExecuteNonQuery()
            ' When two rows matched, both are already changed at this point. Only a rollback by
            ' the caller undoes them, as the public overload does.
            If numRec <> 1 Then Throw New Exception("er_ModificaCausaleMovimentoMagazzino")
            ' Tutto OK
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one reason in its own transaction, with the same open, call, commit or roll back
    ''' sequence as ModificaCausaleMovimentoMagazzino.
    ''' </summary>
    Public Function EliminaCausaleMovimentoMagazzino(ByVal Codice As String) As Boolean
        ' Crea gli oggetti per la gestione dei dati
        Dim DBdata As OdbcConnection = New OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            ' Apri la connessione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            ' Richiama la sub per eliminare i dati di un elemento su base dati
            Dim Result As Boolean
            Result = EliminaCausaleMovimentoMagazzino(DBdata, DBdataTran, Codice)
            ' Ripristina i dati se la procedura è fallita
            If Result = False Then Throw New Exception("er_EliminaCausaleMovimentoMagazzino")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing when Open or BeginTransaction threw, and in that case
            ' there is nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Removes the reason whose CODICE equals Codice through Utility.DeleteRecord, on the caller's
    ''' connection and transaction. Codice passes through Utility.ValidateString and is quoted into
    ''' the condition text, because the conditions are handed over as strings rather than
    ''' parameters.
    ''' </summary>
    Public Function EliminaCausaleMovimentoMagazzino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Try
            ' Crea la stringa delle condizioni
            Dim MyWhere As StringCollection = New StringCollection
            MyWhere.Add("CODICE='" & Utility.ValidateString(Codice, MatchType.PartialText) & "'")
            ' Esegui la cancellazione del record
            Dim numRec As Integer
            numRec = Utility.DeleteRecord(DBdata, DBdataTran, "an_causalimaga", MyWhere, True)
            ' The value returned by DeleteRecord must be exactly 1; anything else fails the call
            ' so that the caller can roll back.
            If numRec <> 1 Then Throw New Exception("er_EliminaCausaleMovimentoMagazzino")
            ' Tutto OK
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Movimenti di magazzino"

    ''' <summary>
    ''' Copies the row currently under RigheDati into a new MovimentoMagazzino, so the caller must
    ''' already have called MoveNext. Columns are converted with CStr, CInt, CDec and CBool, which
    ''' throw on a database NULL or a missing column. In that case the whole function logs the error
    ''' and returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaMovimentoMagazzino(ByVal RigheDati As IEnumerator(Of System.Data.DataRow)) As MovimentoMagazzino
        Try

            ' Carica i dati dei movimenti
            Dim Movimento As MovimentoMagazzino
            Movimento = Nothing
            Movimento.Stato = CStr(RigheDati.Current.Item("STATO"))
            ' Key columns go through CInt, so a stored value outside the Integer range throws
            ' OverflowException and ends in the Catch below.
            Movimento.Chiave = CInt(RigheDati.Current.Item("CHIAVE"))
            Movimento.Magazzino = CStr(RigheDati.Current.Item("MAGAZZINO"))
            Movimento.Prodotto = CStr(RigheDati.Current.Item("PRODOTTO"))
            Movimento.Causale = CStr(RigheDati.Current.Item("CAUSALE"))
            Movimento.Segno = CStr(RigheDati.Current.Item("SEGNO"))
            Movimento.UnitaMisura = CStr(RigheDati.Current.Item("UM"))
            Movimento.Quantita = CDec(RigheDati.Current.Item("QUANTITA"))
            Movimento.Prezzo = CDec(RigheDati.Current.Item("PREZZO"))
            ' DATA and the other date columns are read as Integer values, not as DateTime.
            Movimento.Data = CInt(RigheDati.Current.Item("DATA"))
            Movimento.TipoElemento = CStr(RigheDati.Current.Item("TIPOELEMENTO"))
            Movimento.CodiceElemento = CStr(RigheDati.Current.Item("CODICEELEMENTO"))
            Movimento.ChiaveDDT = CInt(RigheDati.Current.Item("CHIAVEDDT"))
            Movimento.ChiaveRigaDDT = CInt(RigheDati.Current.Item("CHIAVERIGADDT"))
            Movimento.NumeroDDT = CStr(RigheDati.Current.Item("NUMERODDT"))
            Movimento.DataDDT = CInt(RigheDati.Current.Item("DATADDT"))
            ' The code is read with & "" so a NULL becomes an empty string, then trimmed and
            ' uppercased. A stored ' t' maps to Trasferimento, while an empty or unknown code
            ' falls to Nessuno.
            Select Case (RigheDati.Current.Item("TIPODDT") & "").ToString.Trim.ToUpper
                Case "T"
                    Movimento.TipoDDT = TelnoVan.TelnoVan.TipoDDT.Trasferimento
                Case "F"
                    Movimento.TipoDDT = TelnoVan.TelnoVan.TipoDDT.Fornitore
                Case "V"
                    Movimento.TipoDDT = TelnoVan.TelnoVan.TipoDDT.Lavorazione
                Case Else
                    Movimento.TipoDDT = TelnoVan.TelnoVan.TipoDDT.Nessuno
            End Select
            Movimento.ChiaveFattura = CInt(RigheDati.Current.Item("CHIAVEFATTURA"))
            Movimento.ChiaveRigaFattura = CInt(RigheDati.Current.Item("CHIAVERIGAFATTURA"))
            ' The invoice code gets the same normalisation; only 'F', 'V' and 'N' are recognised,
            ' and anything else, NULL included, gives Nessuno.
            Select Case (RigheDati.Current.Item("TIPOFATTURA") & "").ToString.Trim.ToUpper
                Case "F"
                    Movimento.TipoFattura = TelnoVan.TelnoVan.TipoFattura.FatturaFornitore
                Case "V"
                    Movimento.TipoFattura = TelnoVan.TelnoVan.TipoFattura.FatturaLavorazione
                Case "N"
                    Movimento.TipoFattura = TelnoVan.TelnoVan.TipoFattura.NotaCredito
                Case Else
                    Movimento.TipoFattura = TelnoVan.TelnoVan.TipoFattura.Nessuno
            End Select
            Movimento.NumeroFattura = CStr(RigheDati.Current.Item("NUMEROFATTURA"))
            Movimento.DataFattura = CInt(RigheDati.Current.Item("DATAFATTURA"))
            Movimento.ChiaveOrdine = CInt(RigheDati.Current.Item("CHIAVEORDINE"))
            Movimento.ChiaveRigaOrdine = CInt(RigheDati.Current.Item("CHIAVERIGAORDINE"))
            Movimento.NumeroOrdine = CStr(RigheDati.Current.Item("NUMEROORDINE"))
            Movimento.DataOrdine = CInt(RigheDati.Current.Item("DATAORDINE"))
            ' Order codes A, C, P and V are recognised after trimming and uppercasing; any other
            ' value, NULL included, gives Nessuno.
            Select Case (RigheDati.Current.Item("TIPOORDINE") & "").ToString.Trim.ToUpper
                Case "A"
                    Movimento.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Acquisto
                Case "C"
                    Movimento.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
                Case "P"
                    Movimento.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.clientePap
                Case "V"
                    Movimento.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Vendita
                Case Else
                    Movimento.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Nessuno
            End Select
            Movimento.RiferimentoNumeroMovimentoContabile = CStr(RigheDati.Current.Item("RIFNUMMOVCONTABILE"))
            Movimento.RiferimentoChiaveDettaglioCommessa = CStr(RigheDati.Current.Item("RIFCHIAVEDETTAGLIOCOMMESSA"))
            Movimento.CodiceCommessa = CStr(RigheDati.Current.Item("CODICECOMMESSA"))
            Movimento.ChiaveDettaglioRigaCommessa = CInt(RigheDati.Current.Item("CHIAVEDETTAGLIORIGACOMMESSA"))
            Movimento.ChiaveMovimentoOrigine = CInt(RigheDati.Current.Item("CHIAVEMOVIMENTOORIGINE"))
            Movimento.VoceDiCosto = CStr(RigheDati.Current.Item("VOCEDICOSTO"))
            Movimento.ChiaveCollegamentoMovimenti = CInt(RigheDati.Current.Item("CHIAVECOLLEGAMENTOMOVIMENTI"))
            Movimento.ChiaveLotto = CInt(RigheDati.Current.Item("CHIAVELOTTO"))
            Movimento.ChiaveTestataLotto = CInt(RigheDati.Current.Item("CHIAVETESTATALOTTO"))
            Movimento.ChiavePrelievo = CInt(RigheDati.Current.Item("CHIAVEPRELIEVO"))
            Movimento.ChiaveControlloQ = CInt(RigheDati.Current.Item("CHIAVECONTROLLOQ"))
            Movimento.Analizzato = CBool(RigheDati.Current.Item("ANALIZZATO"))
            Movimento.Nota = CStr(RigheDati.Current.Item("NOTA"))
            Movimento.VaAg1 = CDec(RigheDati.Current.Item("VAAG1"))
            Movimento.VaAg2 = CDec(RigheDati.Current.Item("VAAG2"))
            Movimento.VaAg3 = CDec(RigheDati.Current.Item("VAAG3"))
            Movimento.VaTot = CDec(RigheDati.Current.Item("VATOT"))
            Movimento.PwInsUsr = CStr(RigheDati.Current.Item("PWINUSER"))
            Movimento.PwInsDate = CInt(RigheDati.Current.Item("PWINDATE"))
            Movimento.ChiaveRigaLista = CInt(RigheDati.Current.Item("CHIAVERIGALISTA"))
            Return Movimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returning Nothing instead of throwing lets the caller's row loop carry on, so the
            ' failed row shows up as a Nothing result.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one movement by key on a connection opened just for this call and closed before
    ''' returning, without a transaction.
    ''' </summary>
    Public Function RecuperaMovimentoMagazzino(ByVal Chiave As Integer) As MovimentoMagazzino
        Dim DBdata As OdbcConnection = New OdbcConnection()
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Result As MovimentoMagazzino
            ' Passing a Nothing transaction makes the worker build its command without one.
            Dim DBdataTran As OdbcTransaction = Nothing
            Result = RecuperaMovimentoMagazzino(DBdata, DBdataTran, Chiave)
            DBdata.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reads on a connection that the caller has already opened and still owns; this overload
    ''' neither opens nor closes it, and uses no transaction.
    ''' </summary>
    Public Function RecuperaMovimentoMagazzino(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As MovimentoMagazzino
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim Result As MovimentoMagazzino
            Result = RecuperaMovimentoMagazzino(DBdata, DBdataTran, Chiave)
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads the movement with the given CHIAVE that belongs to the current company and has an
    ''' empty STATO. It works inside DBdataTran when one is given and otherwise directly on the
    ''' connection, which is left open.
    ''' </summary>
    Public Function RecuperaMovimentoMagazzino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As MovimentoMagazzino
        Try
            Dim Movimento As MovimentoMagazzino
            Movimento = Nothing
            ' Componi la stringa SQL di lettura dal database
            Dim MySQL As String
            ' Chiave is an Integer, so concatenating it adds only digits; for Chiave 42 the text
            ' ends with CHIAVE=42. Login.Azienda fills the single ? for DITTA.
            MySQL = "SELECT * FROM dt_maga_mov WHERE DITTA=? AND STATO='' AND CHIAVE=" & Chiave
            ' Crea gli oggetti per la gestione dei dati e recupera i dati
            Dim CMD As OdbcCommand = Nothing
            ' A command on a connection with a pending transaction must be given that transaction,
            ' so the constructor is chosen by whether DBdataTran is Nothing.
            If DBdataTran Is Nothing Then
                CMD = New OdbcCommand(MySQL, DBdata)
            Else
                CMD = New OdbcCommand(MySQL, DBdata, DBdataTran)
            End If
            CMD.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim DB_Adapter As OdbcDataAdapter = New OdbcDataAdapter(CMD)
            Dim DT_Data As DataTable = New DataTable()
            DB_Adapter.Fill(DT_Data)
            ' Cicla sui dati letti
            Dim RigheDati As System.Collections.IEnumerator
            ' The row enumerator is advanced here and handed to the mapping function, which reads
            ' its Current row.
            RigheDati = DT_Data.Rows.GetEnumerator
            ' When several rows match, each is mapped and the last one overwrites the earlier
            ' ones. When none matches, the Nothing assigned at the start is returned.
            Do While RigheDati.MoveNext
                Movimento = RiempiStrutturaMovimentoMagazzino(RigheDati)
            Loop
            ' Esci dalla function
            Return Movimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ' Recupera il movimento di magazzino associato
    Public Function RecuperaMovimentoMagazzinoDaPrelievo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePrelievo As Integer) As MovimentoMagazzino
        ' Uses the same query pattern as RecuperaMovimentoMagazzino but selects by CHIAVEPRELIEVO
        ' on the caller's connection and optional transaction, and returns only one movement.
        Try
            Dim Movimento As MovimentoMagazzino
            Movimento = Nothing
            ' Componi la stringa SQL di lettura dal database
            Dim MySQL As String
            ' ChiavePrelievo is an Integer concatenated into the text, and Login.Azienda fills the
            ' only parameter.
            MySQL = "SELECT * FROM dt_maga_mov WHERE DITTA=? AND STATO='' AND CHIAVEPRELIEVO=" & ChiavePrelievo
            ' Crea gli oggetti per la gestione dei dati e recupera i dati
            Dim CMD As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                CMD = New OdbcCommand(MySQL, DBdata)
            Else
                CMD = New OdbcCommand(MySQL, DBdata, DBdataTran)
            End If
            CMD.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim DB_Adapter As OdbcDataAdapter = New OdbcDataAdapter(CMD)
            Dim DT_Data As DataTable = New DataTable()
            DB_Adapter.Fill(DT_Data)
            ' Cicla sui dati letti
            Dim RigheDati As System.Collections.IEnumerator
            RigheDati = DT_Data.Rows.GetEnumerator
            ' Each match overwrites Movimento, so the last row read is the one returned. The query
            ' has no ORDER BY, so the order in which the database delivers the rows decides which
            ' one that is.
            Do While RigheDati.MoveNext
                Movimento = RiempiStrutturaMovimentoMagazzino(RigheDati)
            Loop
            ' Esci dalla function
            Return Movimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaMovimentiMagazzinoDaPrelievo(ByVal ChiavePrelievo As Integer) As ArrayList
        ' The connection is declared outside the Try so that the Finally block can close it
        ' whichever step threw.
        Dim DBdata As OdbcConnection = New OdbcConnection()
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Elenco As New ArrayList

            DBdata.Close()
            Return Elenco
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


#End Region

End Class
