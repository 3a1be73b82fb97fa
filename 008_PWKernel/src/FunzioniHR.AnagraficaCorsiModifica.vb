Imports TelnoVan.TelnoVan
Imports System.IO
Imports Ionic.Zip

Partial Public Class FunzioniHR

#Region "Anagrafica Corsi"

#Region "Gestione Lista Corsi"

    ''' <summary>
    ''' RecuperaListaCorsiObbligatoriDaListaMansioni
    ''' Metodo per recuperare tutti i corsi obbligatori così come richiesti dalla lista categorie mansioni
    ''' </summary>
    ''' <param name="DBdata">OdbcConnection: connessione al DB</param>
    ''' <param name="DBdataTran">OdbcTransaction: transazione sul DB</param>
    ''' <param name="ListaCategMansioni">List(Of String): lista categorie mansioni dalla quale recuperare la lista dei corsi obbligatori (non iniziali)</param>
    ''' <returns>List(Of AnagraficaCorso)</returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaCorsiObbligatoriDaListaMansioni(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ListaCategMansioni As List(Of String)) As List(Of AnagraficaCorso)

        Try
            ' Filtro sulle categorie mansioni
            Dim strCategMansioni As String = ""
            For Each item As String In ListaCategMansioni
                ' Each side is wrapped in commas so only whole items of the comma-separated
                ' CATEGMANSIONE list match. For example, "A1,B2" becomes ",A1,B2,", which matches
                ' item "B2" through "%,B2,%" but not item "B". Single quotes are doubled so the
                ' item stays a literal inside the SQL string.
                strCategMansioni += " CONCAT(',', CATEGMANSIONE, ',') LIKE '%," & (item & "").Replace("'", "''") & ",%' OR"
            Next
            ' This closes the trailing OR left by the loop. Courses with an empty category list
            ' are always included. With an empty ListaCategMansioni, only those courses are
            ' returned.
            strCategMansioni += " CATEGMANSIONE = ''"

            Dim listaCorsi As New List(Of AnagraficaCorso)

            ' Rows with an empty or NULL DITTA are shared by every company and are returned
            ' together with the logged-in company's own rows. Only TIPOLOGIA 1 and non-initial
            ' courses (CORSOINIZIALE = 0) are read.
            Dim strSql As String = "SELECT * FROM an_hr_corsi" _
                                   & " WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "')" _
                                   & " AND (" & strCategMansioni & ")" _
                                   & " AND TIPOLOGIA = " & 1 _
                                   & " AND CORSOINIZIALE = 0"
            Dim righeDati As IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, strSql)
            If righeDati Is Nothing Then
                ' A Nothing enumerator means the query failed. The SQL text goes into the error
                ' message so it appears in the log.
                Throw New Exception("er_GetIEnumerator_" & strSql)
            End If
            While righeDati.MoveNext
                listaCorsi.Add(RiempiStrutturaAnagraficaCorso(righeDati))
            End While

            Return listaCorsi

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' Nothing means failure. A query that finds no courses returns an empty list instead.
            Return Nothing

        End Try

    End Function

#End Region


#Region "Gestione corso"

    ''' <summary>
    ''' InserisciAnagraficaCorso: metodo per inserire un nuovo corso nell'anagrafica dei corsi
    ''' </summary>
    ''' <param name="DBdata">OdbcConnection: connessione al DB</param>
    ''' <param name="DBdataTran">OdbcTransaction: transazione</param>
    ''' <param name="Tipologia">TipologiaCorso: enum che definisce se il corso è effettivo o previsto</param>
    ''' <param name="Oggetto">String: oggetto del corso</param>
    ''' <param name="Validita">Integer: durata di validità del corso</param>
    ''' <param name="TipoValidita">TipoPeriodo: unità di misura della durata di validità del corso</param>
    ''' <param name="ScadenzaAss">Integer: durata del periodo di scadenza dell'assunzione</param>
    ''' <param name="TipoScadenzaAss">TipoPeriodo: unità di misura della durata del periodo di scadenza dell'assunzione</param>
    ''' <param name="DurataTotale">Decimal: durata totale del corso</param>
    ''' <param name="Categoria">Integer: chiave categoria del corso</param>
    ''' <param name="Note">String: note riferite al corso</param>
    ''' <param name="CategorieMansioni">String: lista categorie mansioni correlate al corso</param>
    ''' <param name="ValutazioneCorso">String: valutazione espressa dell'azienda rispetto al corso omologo erogato</param>
    ''' <returns>Integer: restituisce la chiave del corso appena creato, -1 in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function InserisciAnagraficaCorso(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                             ByVal Tipologia As TipologiaCorso, ByVal Oggetto As String, ByVal Validita As Integer, ByVal TipoValidita As TipoPeriodo, ByVal CorsoIniziale As Integer, _
                                             ByVal ScadenzaAss As Integer, ByVal TipoScadenzaAss As TipoPeriodo, ByVal DurataTotale As Decimal, _
                                             ByVal Categoria As Integer, ByVal Note As String, ByVal CategorieMansioni As String, ByVal ValutazioneCorso As String) As Integer

        Try

            Dim strSql As String = "INSERT INTO an_hr_corsi"
            strSql += " (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, OGGETTO, TIPOLOGIA, DURATATOTALE, PERIODOVALIDITA, TIPOPERIODOVALIDITA, VALUTAZIONECORSOAZ, CORSOINIZIALE, NOTE, PRIMASCADENZAASSUNZIONE, TIPOPRIMASCADENZAASSUNZIONE, CATEGORIA, MODGESTIONE, CATEGMANSIONE) VALUES "
            ' The key is computed inside the same INSERT as MAX(CHIAVE)+1, or 1 when the table is
            ' empty. USERINUSE receives the session ID so the read-back below can find the new
            ' row. STATO starts as '', the value that RipristinaAnagraficaCorso restores.
            strSql += " (0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', ''," _
                      & " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_hr_corsi AS NEWK)," _
                      & " '" & Utility.ValidateString((Oggetto & "").Trim, MatchType.NormalText) & "'," _
                      & " " & [Enum].Format(GetType(TipologiaCorso), Tipologia, "d") & "," _
                      & " " & Math.Round(DurataTotale, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & "," _
                      & " " & Validita & "," _
                      & " " & [Enum].Format(GetType(TipoPeriodo), TipoValidita, "d") & "," _
                      & " '" & Utility.ValidateString((ValutazioneCorso & "").Trim, MatchType.NormalText) & "'," _
                      & " " & CorsoIniziale & "," _
                      & " '" & Utility.ValidateString(System.Uri.UnescapeDataString(Note), MatchType.NormalText) & "'," _
                      & " " & ScadenzaAss & "," _
                      & " " & [Enum].Format(GetType(TipoPeriodo), TipoScadenzaAss, "d") & "," _
                      & " " & Categoria & "," _
                      & " " & 1 & "," _
                      & " '" & Utility.ValidateString((CategorieMansioni & "").Trim, MatchType.NormalText) & "'" _
                      & ");"
            Dim SQLcmd As New Odbc.OdbcCommand(strSql, DBdata, DBdataTran)
            ' Exactly one inserted row is expected. Any other count is treated as an error and
            ' ends in -1.
            If SQLcmd.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_InserisciAnagraficaCorso")
            End If

            Dim Chiave As Integer = 0
            ' This reads, within the same transaction, the highest key among the rows carrying
            ' this session ID, which is the row just inserted by this session.
            strSql = "SELECT MAX(CHIAVE) FROM an_hr_corsi WHERE USERINUSE = '" & Login.SessionID & "'"
            SQLcmd = New Odbc.OdbcCommand(strSql, DBdata, DBdataTran)
            ' ExecuteScalar returns Object, which is converted implicitly to Integer.
            Chiave = SQLcmd.ExecuteScalar
            Return Chiave

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' -1 is the failure value. Keys produced by the insert start at 1.
            Return -1

        End Try

    End Function

    ''' <summary>
    ''' ModificaAnagraficaCorso: metodo per modificare un corso nell'anagrafica dei corsi
    ''' </summary>
    ''' <param name="DBdata">OdbcConnection: connessione al DB</param>
    ''' <param name="DBdataTran">OdbcTransaction: transazione</param>
    ''' <param name="ChiaveCorso">Integer: chiave del corso da modificare</param>
    ''' <param name="Tipologia">TipologiaCorso: enum che definisce se il corso è effettivo o previsto</param>
    ''' <param name="Oggetto">String: oggetto del corso</param>
    ''' <param name="Validita">Integer: durata di validità del corso</param>
    ''' <param name="TipoValidita">TipoPeriodo: unità di misura della durata di validità del corso</param>
    ''' <param name="ScadenzaAss">Integer: durata del periodo di scadenza dell'assunzione</param>
    ''' <param name="TipoScadenzaAss">TipoPeriodo: unità di misura della durata del periodo di scadenza dell'assunzione</param>
    ''' <param name="DurataTotale">Decimal: durata totale del corso</param>
    ''' <param name="Categoria">Integer: chiave categoria del corso</param>
    ''' <param name="Note">String: note riferite al corso</param>
    ''' <param name="CategorieMansioni">String: lista categorie mansioni correlate al corso</param>
    ''' <param name="ValutazioneCorso">String: valutazione espressa dell'azienda rispetto al corso omologo erogato</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function ModificaAnagraficaCorso(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveCorso As Integer, _
                                            ByVal Tipologia As TipologiaCorso, ByVal Oggetto As String, ByVal Validita As Integer, ByVal TipoValidita As TipoPeriodo, ByVal CorsoIniziale As Integer, _
                                            ByVal ScadenzaAss As Integer, ByVal TipoScadenzaAss As TipoPeriodo, ByVal DurataTotale As Decimal, _
                                            ByVal Categoria As Integer, ByVal Note As String, ByVal CategorieMansioni As String, ByVal ValutazioneCorso As String) As Boolean

        Try

            ' Among the audit columns only PWDATA is refreshed. USERINUSE and PWUTENTE keep the
            ' values written at insert time.
            Dim strSql As String = "UPDATE an_hr_corsi SET"
            strSql += " PWDATA=CURRENT_TIMESTAMP,"
            strSql += " OGGETTO='" & Utility.ValidateString((Oggetto & "").Trim, MatchType.NormalText) & "',"
            strSql += " TIPOLOGIA=" & [Enum].Format(GetType(TipologiaCorso), Tipologia, "d") & ","
            strSql += " DURATATOTALE=" & Math.Round(DurataTotale, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & ","
            strSql += " PERIODOVALIDITA=" & Validita & ","
            strSql += " TIPOPERIODOVALIDITA=" & [Enum].Format(GetType(TipoPeriodo), TipoValidita, "d") & ","
            strSql += " CORSOINIZIALE=" & CorsoIniziale & ","
            strSql += " PRIMASCADENZAASSUNZIONE=" & ScadenzaAss & ","
            strSql += " TIPOPRIMASCADENZAASSUNZIONE=" & [Enum].Format(GetType(TipoPeriodo), TipoScadenzaAss, "d") & ","
            strSql += " CATEGORIA=" & Categoria & ","
            ' The same URL-unescaping as on insert applies, and a Nothing Note makes the method
            ' return False.
            strSql += " NOTE='" & Utility.ValidateString(System.Uri.UnescapeDataString(Note), MatchType.NormalText) & "',"
            strSql += " VALUTAZIONECORSOAZ='" & Utility.ValidateString((ValutazioneCorso & "").Trim, MatchType.Text) & "',"
            strSql += " CATEGMANSIONE='" & Utility.ValidateString((CategorieMansioni & "").Trim, MatchType.NormalText) & "'"
            strSql += " WHERE CHIAVE=" & ChiaveCorso
            Dim SQLcmd As New Odbc.OdbcCommand(strSql, DBdata, DBdataTran)
            ' A key that matches no row updates 0 rows and returns False.
            If SQLcmd.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_ModificaAnagraficaCorso_" & ChiaveCorso)
            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' AnnullaAnagraficaCorso: metodo per annullare un corso nell'anagrafica dei corsi
    ''' </summary>
    ''' <param name="Chiave">Integer: chiave del corso da annullare</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function AnnullaAnagraficaCorso(ByVal Chiave As Integer) As Boolean

        Dim Conn As New Odbc.OdbcConnection
        Dim ConnTran As Odbc.OdbcTransaction = Nothing

        Try

            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            ' The single-row change runs in a transaction that is committed only if the inner
            ' overload succeeds. Otherwise it is rolled back in the catch block.
            ConnTran = Conn.BeginTransaction

            If AnnullaAnagraficaCorso(Conn, ConnTran, Chiave) = False Then
                Throw New Exception("er_AnnullaAnagraficaCorso_" & Chiave)
            End If

            ConnTran.Commit()
            ' The connection is closed only after Commit. Closing first would leave the
            ' transaction uncommitted.
            Conn.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' ConnTran is still Nothing if opening the connection or beginning the transaction
            ' failed, and then there is nothing to roll back.
            If Not ConnTran Is Nothing Then ConnTran.Rollback()
            Return False

        Finally
            ' State 0 is ConnectionState.Closed. After the normal Close above this check is false,
            ' so the connection is closed only on the error path.
            If Conn.State <> 0 Then
                Conn.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' AnnullaAnagraficaCorso: metodo per annullare un corso nell'anagrafica dei corsi
    ''' </summary>
    ''' <param name="DBData">OdbcConnection: connessione al DB</param>
    ''' <param name="DBDataTran">OdbcTransaction: transazione</param>
    ''' <param name="Chiave">Integer: chiave del corso da annullare</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function AnnullaAnagraficaCorso(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try

            Dim ArrSql As New System.Collections.Specialized.StringCollection
            ArrSql.Add("CHIAVE=" & Chiave)
            ' "A" in STATO marks the course as cancelled. Exactly one row must change, so a
            ' missing key returns False.
            If Utility.SetFlag(DBData, DBDataTran, "an_hr_corsi", "A", "STATO", ArrSql) <> 1 Then
                Throw New Exception("er_AnnullaAnagraficaCorso_" & Chiave)
            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' RipristinaAnagraficaCorso: metodo per ripristinare un corso nell'anagrafica dei corsi
    ''' </summary>
    ''' <param name="Chiave">Integer: chiave del corso da ripristinare</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function RipristinaAnagraficaCorso(ByVal Chiave As Integer) As Boolean

        Dim Conn As New Odbc.OdbcConnection
        Dim ConnTran As Odbc.OdbcTransaction = Nothing

        Try

            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            ConnTran = Conn.BeginTransaction

            If RipristinaAnagraficaCorso(Conn, ConnTran, Chiave) = False Then
                Throw New Exception("er_RipristinaAnagraficaCorso_" & Chiave)
            End If

            ConnTran.Commit()
            Conn.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            If Not ConnTran Is Nothing Then ConnTran.Rollback()
            Return False

        Finally
            If Conn.State <> 0 Then
                Conn.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' RipristinaAnagraficaCorso: metodo per ripristinare un corso nell'anagrafica dei corsi
    ''' </summary>
    ''' <param name="DBData">OdbcConnection: connessione al DB</param>
    ''' <param name="DBDataTran">OdbcTransaction: transazione</param>
    ''' <param name="Chiave">Integer: chiave del corso da ripristinare</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function RipristinaAnagraficaCorso(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try

            Dim ArrSql As New System.Collections.Specialized.StringCollection
            ArrSql.Add("CHIAVE=" & Chiave)
            ' STATO goes back to '', the value written by InserisciAnagraficaCorso for a new
            ' course.
            If Utility.SetFlag(DBData, DBDataTran, "an_hr_corsi", "", "STATO", ArrSql) <> 1 Then
                Throw New Exception("er_RipristinaAnagraficaCorso_" & Chiave)
            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' EliminaAnagraficaCorso: metodo per eliminare un corso dall'anagrafica dei corsi
    ''' </summary>
    ''' <param name="Chiave">Integer: chiave del corso da eliminare</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function EliminaAnagraficaCorso(ByVal Chiave As Integer) As Boolean

        Dim Conn As New Odbc.OdbcConnection
        Dim ConnTran As Odbc.OdbcTransaction = Nothing

        Try

            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            ConnTran = Conn.BeginTransaction

            If EliminaAnagraficaCorso(Conn, ConnTran, Chiave) = False Then
                Throw New Exception("er_EliminaAnagraficaCorso_" & Chiave)
            End If

            ConnTran.Commit()
            Conn.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            If Not ConnTran Is Nothing Then ConnTran.Rollback()
            Return False

        Finally
            If Conn.State <> 0 Then
                Conn.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' EliminaAnagraficaCorso: metodo per eliminare un corso dall'anagrafica dei corsi
    ''' </summary>
    ''' <param name="DBData">OdbcConnection: connessione al DB</param>
    ''' <param name="DBDataTran">OdbcTransaction: transazione</param>
    ''' <param name="Chiave">Integer: chiave del corso da eliminare</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function EliminaAnagraficaCorso(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try

            Dim ArrSql As New System.Collections.Specialized.StringCollection
            ArrSql.Add("CHIAVE = " & Chiave)
            ' More than one affected row, or the error value -1, counts as failure. A key that
            ' matches nothing deletes 0 rows and still returns True. No usage check is made here;
            ' AnagraficaCorsoEliminabile is the separate check.
            Dim Righe As Integer = Utility.DeleteRecord(DBData, DBDataTran, "an_hr_corsi", ArrSql, True)
            If Righe > 1 OrElse Righe < 0 Then
                Throw New System.Exception("er_EliminaEnteFormazione_" & Chiave)
            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' AnagraficaCorsoEliminabile: metodo per determinare se un corso può essere eliminato dall'anagrafica dei corsi
    ''' </summary>
    ''' <param name="Chiave">Integer: chiave del corso </param>
    ''' <returns>stResult</returns>
    ''' <remarks></remarks>
    Public Function AnagraficaCorsoEliminabile(ByVal Chiave As Integer) As stResult

        Dim Conn As New Odbc.OdbcConnection
        Dim ConnTran As Odbc.OdbcTransaction = Nothing

        Try

            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            ConnTran = Conn.BeginTransaction

            Dim Canc As stResult = AnagraficaCorsoEliminabile(Conn, ConnTran, Chiave)

            ' Errato is turned into an exception so the transaction is rolled back. NonCorretto is
            ' a valid answer and is committed and returned.
            If Canc = stResult.Errato Then
                Throw New Exception("er_AnagraficaCorsoEliminabile_" & Chiave)
            End If

            ConnTran.Commit()
            Conn.Close()

            Return Canc

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            If Not ConnTran Is Nothing Then ConnTran.Rollback()
            Return stResult.Errato

        Finally
            If Conn.State <> 0 Then
                Conn.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' AnagraficaCorsoEliminabile: metodo per determinare se un corso può essere eliminato dall'anagrafica dei corsi
    ''' </summary>
    ''' <param name="DBData">OdbcConnection: connessione al DB</param>
    ''' <param name="DBDataTran">OdbcTransaction: transazione</param>
    ''' <param name="Chiave">Integer: chiave del corso </param>
    ''' <returns>stResult</returns>
    ''' <remarks></remarks>
    Public Function AnagraficaCorsoEliminabile(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As stResult
        Try

            ' Keys of 0 or less are rejected before any query and give Errato.
            If Chiave <= 0 Then Throw New Exception("er_ChiaveCorsoInput")

            ' Recupero tutti i corsi iniziali che riferiscono a questo
            Dim ListaChiaviCorsi As New List(Of Integer)
            RecuperaListaChiaviCorsiDaCorsoIniziale(DBData, DBDataTran, ListaChiaviCorsi, Chiave)

            ' This counts the employee course rows of this company (or shared ones) that reference
            ' this course or the courses collected above. Zero references means the course can be
            ' deleted (Corretto); any reference gives NonCorretto.
            Dim strSql As String = "SELECT COUNT(*) FROM dt_hr_dip_corsi WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "')"
            strSql += " AND CHIAVEANAGRAFICA IN (" & SQL_ChiaviCorsiIniziali(ListaChiaviCorsi, Chiave) & ")"
            Dim SQLcmd As New Odbc.OdbcCommand(strSql, DBData, DBDataTran)
            Dim Totale As Integer = SQLcmd.ExecuteScalar()
            Return If(Totale = 0, stResult.Corretto, stResult.NonCorretto)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errato

        End Try

    End Function

#End Region

#End Region

#Region "Dipendente Corsi"

#Region "Gestione Corso"

    ''' <summary>
    ''' The enumerator must already be positioned on a row. Fields are read by late-bound column
    ''' name, so a missing column or a value that cannot convert to its property makes the whole row
    ''' return Nothing.
    ''' </summary>
    Private Function RiempiStrutturaCorsoDipendente(ByVal RigheDati As IEnumerator) As CorsoDipendente

        Try

            Return New CorsoDipendente With {.Inuse = RigheDati.Current("INUSE"), .UserInuse = RigheDati.Current("USERINUSE"), .PrgInuse = RigheDati.Current("PRGINUSE"), .PWData = RigheDati.Current("PWDATA"), _
                                             .PWUtente = RigheDati.Current("PWUTENTE"), .PWProgramma = RigheDati.Current("PWPROGRAMMA"), .Stato = RigheDati.Current("STATO"), _
                                             .Ditta = RigheDati.Current("DITTA"), .Chiave = RigheDati.Current("CHIAVE"), .CodiceDipendente = RigheDati.Current("CODDIPENDENTE"), .ChiaveAnagrafica = RigheDati.Current("CHIAVEANAGRAFICA"), _
                                             .OggettoCorso = RigheDati.Current("OGGETTOCORSO"), .DataInizio = RigheDati.Current("DATAINIZIO"), .DataFine = RigheDati.Current("DATAFINE"), .EnteErogatore = RigheDati.Current("ENTEEROGATORE"), _
                                             .ModalitaErogazione = RigheDati.Current("MODEROGAZIONE"), .ModalitaFinanziamento = RigheDati.Current("MODFINANZIAMENTO"), .DurataTotale = RigheDati.Current("DURATATOTALE"), .TotaleOreEffettive = RigheDati.Current("TOTOREEFFETTIVE"), _
                                             .Completato = CType(RigheDati.Current("COMPLETATO"), CompletamentoCorso), .PeriodoValidita = RigheDati.Current("PERIODOVALIDITA"), .TipoPeriodoValidita = CType(RigheDati.Current("TIPOPERIODOVALIDITA"), TipoPeriodo), _
                                             .DataScadenza = RigheDati.Current("DATASCADENZA"), .Esito = RigheDati.Current("ESITO"), .ValutazioneCorso = RigheDati.Current("VALUTAZIONECORSO"), .ValutazioneEnte = RigheDati.Current("VALUTAZIONEENTE"), .CorsoIniziale = RigheDati.Current("CORSOINIZIALE"), _
                                             .Note = RigheDati.Current("NOTE"), .ChiaveAttestato = RigheDati.Current("KDOCATTESTATO")}

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' RecuperaCorsoDipendente: metodo per recuperare una struttura con i dati di un corso legato ad un dipendente
    ''' </summary>
    ''' <param name="Chiave">Integer: chiave del corso da ricercare</param>
    ''' <returns>CorsoDipendente</returns>
    ''' <remarks></remarks>
    Public Function RecuperaCorsoDipendente(ByVal Chiave As Integer) As CorsoDipendente

        Dim Conn As New Odbc.OdbcConnection

        Try

            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            ' Passing Nothing as the transaction makes the read run outside any transaction on
            ' this connection.
            Dim RetVal As CorsoDipendente = RecuperaCorsoDipendente(Conn, Nothing, Chiave)
            Conn.Close()

            Return RetVal

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If Conn.State <> 0 Then
                Conn.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' RecuperaCorsoDipendente: metodo per recuperare una struttura con i dati di un corso legato ad un dipendente
    ''' </summary>
    ''' <param name="DBdata">OdbcConnection: connessione al DB</param>
    ''' <param name="Chiave">Integer: chiave del corso da ricercare</param>
    ''' <returns>CorsoDipendente</returns>
    ''' <remarks></remarks>
    Public Function RecuperaCorsoDipendente(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As CorsoDipendente
        Try

            ' This overload has no transaction of its own and reads outside any transaction.
            Return RecuperaCorsoDipendente(DBdata, Nothing, Chiave)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' RecuperaCorsoDipendente: metodo per recuperare una struttura con i dati di un corso legato ad un dipendente
    ''' </summary>
    ''' <param name="DBdata">OdbcConnection: connessione al DB</param>
    ''' <param name="DBdataTran">OdbcTransaction: transazione</param>
    ''' <param name="Chiave">Integer: chiave del corso da ricercare</param>
    ''' <returns>CorsoDipendente</returns>
    ''' <remarks></remarks>
    Public Function RecuperaCorsoDipendente(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As CorsoDipendente
        Try

            Dim strSql As String = "SELECT * FROM dt_hr_dip_corsi" _
                                    & " WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "')" _
                                    & " AND CHIAVE=" & Chiave
            Dim righeDati As IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, strSql)
            If righeDati Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & strSql)
            End If

            ' When no row matches, an empty CorsoDipendente is returned rather than Nothing.
            ' Nothing means an error or a row that failed to convert.
            Dim structCorsoDipendente As New CorsoDipendente
            ' CHIAVE is expected to be unique. If several rows matched, the last one read would be
            ' returned.
            While righeDati.MoveNext
                structCorsoDipendente = RiempiStrutturaCorsoDipendente(righeDati)
            End While

            Return structCorsoDipendente

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

#End Region

    ''' <summary>
    ''' RecuperaListaCorsiDipendente: metodo per recuperare la lista dei corsi seguiti da un dipendente
    ''' </summary>
    ''' <param name="Dipendente">String: codice dipendente</param>
    ''' <param name="Anagrafica">Integer: chiave del corso in anagrafica</param>
    ''' <returns>List(Of CorsoDipendente)</returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaCorsiDipendente(ByVal Dipendente As String, ByVal Anagrafica As Integer) As List(Of CorsoDipendente)

        Dim Conn As New Odbc.OdbcConnection

        Try

            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            ' The read uses a connection opened here, with no transaction.
            Dim RetVal As List(Of CorsoDipendente) = RecuperaListaCorsiDipendente(Conn, Nothing, Dipendente, Anagrafica)
            Conn.Close()

            Return RetVal

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If Conn.State <> 0 Then
                Conn.Close()
            End If

        End Try

    End Function

#End Region

End Class
