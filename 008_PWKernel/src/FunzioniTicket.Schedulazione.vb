' Reads and writes ticket scheduling records through ODBC. Most lookups come in three overloads:
' one opens and closes its own connection from Login.DBAziendaString, one takes an open
' connection, and one also takes a transaction. The shorter ones pass Nothing as the transaction
' to the fullest one, which builds the SQL and does the work. Single records are mapped from the
' current row of an enumerator by RiempiStrutturaTicketSchedulazione, and the tree routine
' combines a root lookup, a child-count check and a descent that is handed the list to extend.
' Errors are logged with Login.Utente and reported by a sentinel value (-1, Nothing, an empty
' TicketSched or ERRORE) rather than thrown.
Imports System.Data.Odbc

Partial Public Class FunzioniTicket


#Region "Inserimento"

    ''' <summary>
    ''' Inserisce le referenze alle classi di importazione del singolo ticket nella dt_fattele_rifimport_allticket al momento dell'importazione dell'intero file XML di PA relativi a tutti i ticket.
    ''' </summary>
    ''' <param name="ChiaveTicket">Chiave del nuovo ticket creato a partire dal file XML di fatture elettroniche ricevuto da Sistemi Informativi
    ''' </param>
    ''' <param name="ChiaveNotificaFatteEle">Chiave del record generale di importazione contenuto nella dt_fattele_rifimport_allticket
    ''' </param>
    ''' <returns>ID del nuovo record inserito nella dt_fattele_rifimport_allticket, -1 in caso di errore</returns>
    Public Function InserisciRifImportazioneXMLFattEle(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTicket As Integer, ByVal ChiaveNotificaFatteEle As Integer) As Integer
        ' The caller owns DBdata and DBdataTran, and this method neither commits nor rolls back,
        ' so after a -1 the caller decides what happens to the transaction.
        Try
            ' The column list and VALUES must stay aligned: INUSE=0, USERINUSE=?, PRGINUSE='',
            ' PWDATA=CURRENT_TIMESTAMP, PWUTENTE=?, PWPROGRAMMA=?, DITTA=?, STATO='', then CHIAVE,
            ' CHIAVETICKET, KNOTIFICA and ELABORATO=0.
            Dim mySQL As String = "INSERT INTO dt_fattele_rifimport_allticket (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVETICKET,KNOTIFICA,ELABORATO)"
            mySQL &= " VALUES(0,?,'',"
            mySQL &= "CURRENT_TIMESTAMP,?,?,"
            mySQL &= "?,"
            mySQL &= "'',"
            ' The new CHIAVE is computed in the database as one more than the current maximum, or
            ' 1 when the table is empty; for example, with keys up to 41 the row gets 42.
            mySQL &= "(SELECT COALESCE(MAX(CHIAVE) + 1, 1) FROM dt_fattele_rifimport_allticket AS NEWK),"
            mySQL &= ChiaveTicket & ","
            mySQL &= ChiaveNotificaFatteEle & "," & 0 & ")"

            Dim myCMD As New OdbcCommand(mySQL, DBdata, DBdataTran)
            ' ODBC markers are positional, so the four AddWithValue calls must follow the order of
            ' the ? in the SQL: session to USERINUSE, user to PWUTENTE, application tab to
            ' PWPROGRAMMA, company to DITTA.
            myCMD.Parameters.AddWithValue("?", Login.SessionID)
            myCMD.Parameters.AddWithValue("?", Login.Utente)
            myCMD.Parameters.AddWithValue("?", Login.ApplicazioneDelTab)
            myCMD.Parameters.AddWithValue("?", Login.Azienda)
            ' Any count other than exactly one affected row is turned into an exception, so the
            ' method returns -1 instead of a key.
            If myCMD.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_inseriscirifimportallfatteleticket")
            End If

            Dim rit As Integer = 0
            ' The key is read back as the highest CHIAVE stamped with this session in USERINUSE;
            ' because it runs on the same transaction it sees the row just inserted, so in the
            ' example above it returns 42.
            mySQL = "SELECT MAX(CHIAVE) FROM dt_fattele_rifimport_allticket WHERE USERINUSE=?"
            myCMD = New OdbcCommand(mySQL, DBdata, DBdataTran)
            myCMD.Parameters.AddWithValue("?", Login.SessionID)
            ' Concatenating with "" turns an empty scalar result into "", which leaves rit at 0
            ' instead of reaching Integer.Parse.
            Dim ritsql As String = myCMD.ExecuteScalar & ""
            If ritsql <> "" Then
                rit = Integer.Parse(ritsql)
            End If

            Return rit

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' -1 marks failure, while 0 means the insert went through but no key was read back.
            Return -1
        End Try
    End Function

#End Region

#Region "Lettura dell'ultimo task_schedulazione"

    ''' <summary>
    ''' Copies the row under the enumerator's cursor into a new TicketSched column by column. The
    ''' caller must already have called MoveNext, and a missing column or failed conversion yields
    ''' an empty TicketSched instead of a partly filled one.
    ''' </summary>
    Private Function RiempiStrutturaTicketSchedulazione(ByVal RigheDati As IEnumerator) As TicketSched
        Try
            Dim TicketSchedAppoggio As New TicketSched
            TicketSchedAppoggio.Azione = RigheDati.Current("AZIONE")
            TicketSchedAppoggio.Chiave = RigheDati.Current("CHIAVE")
            TicketSchedAppoggio.ChiavePadre = RigheDati.Current("CHIAVEPADRE")
            TicketSchedAppoggio.ChiaveTicket = RigheDati.Current("CHIAVETICKET")
            TicketSchedAppoggio.ChiaveTicketPadre = RigheDati.Current("CHIAVETICKETPADRE")
            ' STATOTICKET is looked up in StatiTicket; on a miss TryGetValue writes the default
            ' value, so an unknown code leaves StatoTicket at its default instead of throwing.
            StatiTicket.TryGetValue(RigheDati.Current("STATOTICKET"), TicketSchedAppoggio.StatoTicket)
            TicketSchedAppoggio.Avanzamento = RigheDati.Current("AVANZAMENTO")
            TicketSchedAppoggio.Priorita = RigheDati.Current("PRIORITA")
            TicketSchedAppoggio.Argomento = RigheDati.Current("ARGOMENTO")
            TicketSchedAppoggio.Tipo = RigheDati.Current("TIPO")
            TicketSchedAppoggio.Numero = RigheDati.Current("NUMERO")
            TicketSchedAppoggio.Oggetto = RigheDati.Current("OGGETTO")
            TicketSchedAppoggio.Descrizione = RigheDati.Current("DESCRIZIONE")
            TicketSchedAppoggio.UtenteAssegnato = RigheDati.Current("UTENTEASSEGNATO")
            TicketSchedAppoggio.UtenteImmissione = RigheDati.Current("UTENTEIMMISSIONE")
            TicketSchedAppoggio.UtentiCoinvolti_OLD = RigheDati.Current("UTENTICOINVOLTI_OLD")
            TicketSchedAppoggio.UtentiCoinvolti_ERED = RigheDati.Current("UTENTICOINVOLTI_ERED")
            TicketSchedAppoggio.UtentiCoinvolti_FORZ = RigheDati.Current("UTENTICOINVOLTI_FORZ")
            TicketSchedAppoggio.DataInizioPrevista = RigheDati.Current("DATAINIZIOPREVISTA")
            TicketSchedAppoggio.DataFinePrevista = RigheDati.Current("DATAFINEPREVISTA")
            TicketSchedAppoggio.CanUpdate = RigheDati.Current("CANUPDATE")
            TicketSchedAppoggio.CanDelete = RigheDati.Current("CANDELETE")
            TicketSchedAppoggio.CanAssign = RigheDati.Current("CANASSIGN")
            TicketSchedAppoggio.CanAddSub = RigheDati.Current("CANADDSUB")
            ' Ordine is filled from ORDINECOMPLETAMENTO, the same column the child list is sorted
            ' by first.
            TicketSchedAppoggio.Ordine = RigheDati.Current("ORDINECOMPLETAMENTO")

            Return TicketSchedAppoggio

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New TicketSched
        End Try
    End Function

    ''' <summary>
    ''' Uses a connection of its own for the single lookup and closes it in Finally, also when the
    ''' inner call fails.
    ''' </summary>
    Public Function RecuperaTicketSched(ByVal Chiave As Integer) As TicketSched
        Dim DBData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()
            Dim rit As TicketSched = RecuperaTicketSched(DBData, Nothing, Chiave)
            DBData.Close()

            Return rit

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New TicketSched
        Finally
            'libero le risorse
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the lookup on the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaTicketSched(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As TicketSched
        Try
            Return RecuperaTicketSched(DBData, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New TicketSched
        End Try
    End Function

    Public Function RecuperaTicketSched(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As TicketSched
        Try
            Dim strSQL As String

            ' The row is matched on the sched key CHIAVE, not on the ticket key.
            strSQL = "SELECT * FROM tm_ticket_sched WHERE CHIAVE = " & Chiave
            ' With UsaDittaNuovo set, rows with no company (NULL or '') match any company, while
            ' rows of another company are filtered out.
            If UsaDittaNuovo Then strSQL &= " AND (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "' )"

            Dim DatiReader As System.Collections.IEnumerator = Utility.GetIEnumerator(DBData, DBDataTran, strSQL)
            Dim rit As New TicketSched
            ' If several rows match, the last one read is returned. If none match, rit stays the
            ' empty TicketSched, which callers such as RecuperaAlberoTaskSchedulazione detect
            ' through its Chiave.
            While DatiReader.MoveNext
                rit = RiempiStrutturaTicketSchedulazione(DatiReader)
            End While
            Return rit

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New TicketSched
        End Try
    End Function

    ''' <summary>
    ''' Same as RecuperaTicketSched with its own connection, but the record is found by ticket key.
    ''' </summary>
    Public Function RecuperaTicketSchedDaChiaveTicket(ByVal ChiaveTicket As Integer) As TicketSched
        Dim DBData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()
            Dim rit As TicketSched = RecuperaTicketSchedDaChiaveTicket(DBData, Nothing, ChiaveTicket)
            DBData.Close()

            Return rit

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New TicketSched
        Finally
            'libero le risorse
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the ticket-key lookup on the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaTicketSchedDaChiaveTicket(ByRef DBData As OdbcConnection, ByVal ChiaveTicket As Integer) As TicketSched
        Try
            Return RecuperaTicketSchedDaChiaveTicket(DBData, Nothing, ChiaveTicket)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New TicketSched
        End Try
    End Function

    Public Function RecuperaTicketSchedDaChiaveTicket(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveTicket As Integer) As TicketSched
        Try
            Dim strSQL As String

            ' Unlike RecuperaTicketSched, this query has no company filter and matches on
            ' CHIAVETICKET.
            strSQL = "SELECT * FROM tm_ticket_sched WHERE CHIAVETICKET = " & ChiaveTicket

            Dim DatiReader As System.Collections.IEnumerator = Utility.GetIEnumerator(DBData, DBDataTran, strSQL)
            Dim rit As New TicketSched
            ' No ORDER BY is given, so when a ticket has more than one sched row, the one returned
            ' depends on the order the database yields them.
            While DatiReader.MoveNext
                rit = RiempiStrutturaTicketSchedulazione(DatiReader)
            End While
            Return rit

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New TicketSched
        End Try
    End Function

    ''' <summary>
    ''' Returns the sched key for a ticket, 0 when none exists and -1 on error, using a connection
    ''' opened just for this call.
    ''' </summary>
    Public Function RecuperaChiaveTicketSchedDaChiaveTicket(ByVal ChiaveTicket As Integer) As Integer
        Dim DBData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()
            Dim rit As Integer = RecuperaChiaveTicketSchedDaChiaveTicket(DBData, Nothing, ChiaveTicket)
            DBData.Close()

            Return rit

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            'libero le risorse
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates with no transaction; -1 still marks an error.
    ''' </summary>
    Public Function RecuperaChiaveTicketSchedDaChiaveTicket(ByRef DBData As OdbcConnection, ByVal ChiaveTicket As Integer) As Integer
        Try
            Return RecuperaChiaveTicketSchedDaChiaveTicket(DBData, Nothing, ChiaveTicket)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    Public Function RecuperaChiaveTicketSchedDaChiaveTicket(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveTicket As Integer) As Integer
        Try
            ' COALESCE turns a NULL CHIAVE into 0. When no row matches, ExecuteScalar returns
            ' Nothing, which becomes 0 in the Integer, so 0 means no sched record.
            Dim strSQL As String = "SELECT COALESCE(CHIAVE, 0) FROM tm_ticket_sched WHERE CHIAVETICKET = " & ChiaveTicket
            Dim myCMD As New Odbc.OdbcCommand(strSQL, DBData, DBDataTran)
            Dim rit As Integer = myCMD.ExecuteScalar

            Return rit
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region

#Region "Albero dei task di schedulazione non completati"


    ''' <summary>
    ''' Recupera lista dei task di schedulazione figli di un task padre (esclusi gli eventuali task NEW in stato <> Archiviato)
    ''' </summary>
    ''' <param name="ChiavePadreSched">Chiave del task di schedulazione padre</param>
    ''' <param name="SoloAperti">Se True recupera solo gli sched non ancora completati al 100%</param>
    ''' <param name="RecuperaObsoleti">Se =True recupera anche gli sched identificati come Obsoleti impostando il campo PWSTATO='S'</param>
    ''' <returns>ArrayList di Tasksched</returns>
    ''' <history>
    ''' 06/09/2019 - Modificato il filtro degli stati di avanzamento, aggiunta gestione tickets obsoleti.
    ''' </history>
    Public Function RecuperaListaTicketSchedDerivati(ByVal ChiavePadreSched As Integer, ByVal SoloAperti As Boolean, Optional ByVal RecuperaObsoleti As Boolean = False) As ArrayList
        ' Returns Nothing on error, whereas a parent with no children gives an empty list, so
        ' callers can tell the two apart.
        Dim DBData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()
            Dim rit As ArrayList = RecuperaListaTicketSchedDerivati(DBData, Nothing, ChiavePadreSched, SoloAperti, RecuperaObsoleti)
            DBData.Close()

            Return rit

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            'libero le risorse
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs on the caller's connection with no transaction and keeps the same Nothing-on-error
    ''' contract.
    ''' </summary>
    Public Function RecuperaListaTicketSchedDerivati(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiavePadreSched As Integer, ByVal SoloAperti As Boolean, Optional ByVal RecuperaObsoleti As Boolean = False) As ArrayList
        Try
            Dim rit As ArrayList = RecuperaListaTicketSchedDerivati(DBdata, Nothing, ChiavePadreSched, SoloAperti, RecuperaObsoleti)
            Return rit
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Recupera lista dei task di schedulazione figli di un task padre (esclusi gli eventuali task NEW in stato <> Archiviato)
    ''' </summary>
    ''' <param name="ChiavePadreSched">Chiave del task di schedulazione padre</param>
    ''' <param name="SoloAperti">Se =True Recupera solo gli sched non ancora completati al 100%</param>
    ''' <param name="RecuperaObsoleti">Se =True recupera anche gli sched identificati come Obsoleti impostando il campo PWSTATO='S'</param>
    ''' <returns>ArrayList di Tasksched</returns>
    ''' <history>
    ''' 06/09/2019 - Modificato il filtro degli stati di avanzamento, aggiunta gestione tickets obsoleti.
    ''' </history>
    Public Function RecuperaListaTicketSchedDerivati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiavePadreSched As Integer, ByVal SoloAperti As Boolean, Optional ByVal RecuperaObsoleti As Boolean = False) As ArrayList
        Try
            Dim strSQL As String
            Dim rit As New ArrayList

            ' Children are read from the view vl_ticket_sched by CHIAVEPADRE, which holds the
            ' parent's sched key, not its ticket key.
            strSQL = "SELECT * FROM vl_ticket_sched WHERE CHIAVEPADRE=" & ChiavePadreSched

            If UsaDittaNuovo Then
                strSQL &= " AND (DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')"
            End If

            'Specifica che non prende quelli obsoleti, equivale a Left(PWSTATO,2)<>"S"
            If Not RecuperaObsoleti Then strSQL &= " AND (STATO='' OR STATO IS NULL)"

            ' When SoloAperti is set, rows whose STATOBASE is 4 are excluded.
            ' ControllaPresenzaTicketSchedDerivati applies the same company, STATO and STATOBASE
            ' filters, so its count agrees with the length of this list.
            If SoloAperti Then
                strSQL &= " AND STATOBASE <> " & 4
            End If

            'Per i task non di tipo Folder, seguo l'ordine dei "task da completare". Questi sono definiti dalla data_inizio, dalla data_fine e dalla priorita al loro livello, nell'ordine.
            strSQL &= " ORDER BY ORDINECOMPLETAMENTO ASC,DATAINIZIOPREVISTA ASC, DATAFINEPREVISTA ASC, PRIORITA DESC"
            ' Rows are added in the ORDER BY order: first by ORDINECOMPLETAMENTO, then planned
            ' start, planned end and descending priority.
            Dim DatiReader As System.Collections.IEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL)
            'riempio la struttura
            While DatiReader.MoveNext
                ' Each row becomes a TicketSched; a row that fails to map is still added, as an
                ' empty TicketSched.
                rit.Add(RiempiStrutturaTicketSchedulazione(DatiReader))
            End While

            'ritorno la struttura
            Return rit

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' An ERRORE from the inner call is raised as an exception so that the parent key is logged,
    ''' and ERRORE is then returned from the Catch.
    ''' </summary>
    Public Function ControllaPresenzaTicketSchedDerivati(ByVal ChiavePadreSched As Integer, ByVal SoloAperti As Boolean, Optional ByVal RecuperaObsoleti As Boolean = False) As TelnoVan.TelnoVan.stResult
        Dim DBData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()
            Dim rit As TelnoVan.TelnoVan.stResult = ControllaPresenzaTicketSchedDerivati(DBData, Nothing, ChiavePadreSched, SoloAperti, RecuperaObsoleti)
            If rit = TelnoVan.TelnoVan.stResult.ERRORE Then
                Throw New Exception("er_ControllaPresenzaTicketSchedDerivati_" & ChiavePadreSched)
            End If
            DBData.Close()

            Return rit

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ERRORE
        Finally
            'libero le risorse
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates with no transaction, returning ERRORE if the call itself throws.
    ''' </summary>
    Public Function ControllaPresenzaTicketSchedDerivati(ByRef DBdata As OdbcConnection, ByVal ChiavePadreSched As Integer, ByVal SoloAperti As Boolean, Optional ByVal RecuperaObsoleti As Boolean = False) As TelnoVan.TelnoVan.stResult
        Try
            Return ControllaPresenzaTicketSchedDerivati(DBdata, Nothing, ChiavePadreSched, SoloAperti, RecuperaObsoleti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ERRORE
        End Try
    End Function

    Public Function ControllaPresenzaTicketSchedDerivati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePadreSched As Integer, ByVal SoloAperti As Boolean, Optional ByVal RecuperaObsoleti As Boolean = False) As TelnoVan.TelnoVan.stResult
        Try
            Dim strSQL As String
            ' Counts the same children the list query would return; here the company is bound as a
            ' parameter instead of being concatenated.
            strSQL = "SELECT COUNT(*) FROM vl_ticket_sched WHERE CHIAVEPADRE=" & ChiavePadreSched
            If UsaDittaNuovo Then strSQL &= " AND (DITTA IS NULL OR DITTA = '' OR DITTA=?)"
            If Not RecuperaObsoleti Then strSQL &= " AND (STATO='' OR STATO IS NULL)" 'Specifica che non prende quelli obsoleti, equivale a Left(PWSTATO,2)<>"S"
            If SoloAperti Then strSQL &= " AND STATOBASE <> " & 4
            Dim myCMD As New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            ' Added only when UsaDittaNuovo is set, matching the single ? that the company filter
            ' puts into the SQL.
            If UsaDittaNuovo Then myCMD.Parameters.AddWithValue("?", Login.Azienda)

            ' Any positive count gives TROVATO and zero gives NONTROVATO.
            If myCMD.ExecuteScalar > 0 Then Return TelnoVan.TelnoVan.stResult.TROVATO
            Return TelnoVan.TelnoVan.stResult.NONTROVATO

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On failure this returns ERRORE, so a failed count is kept apart from having no
            ' children.
            Return TelnoVan.TelnoVan.stResult.ERRORE
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection; the list it returns starts with the root task.
    ''' </summary>
    Public Function RecuperaAlberoTaskSchedulazione(ByVal Chiave As Integer, ByVal SoloAperti As Boolean, Optional ByVal RecuperaObsoleti As Boolean = False) As ArrayList
        Dim DBData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()
            Dim rit As ArrayList = RecuperaAlberoTaskSchedulazione(DBData, Nothing, Chiave, SoloAperti, RecuperaObsoleti)
            DBData.Close()

            Return rit

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            'libero le risorse
            If DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates with no transaction; Nothing signals failure.
    ''' </summary>
    Public Function RecuperaAlberoTaskSchedulazione(ByRef DBData As OdbcConnection, ByVal Chiave As Integer, ByVal SoloAperti As Boolean, Optional ByVal RecuperaObsoleti As Boolean = False) As ArrayList
        Try
            Return RecuperaAlberoTaskSchedulazione(DBData, Nothing, Chiave, SoloAperti, RecuperaObsoleti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera i task schedulazione non completati al 100% a partire da un task schedulazione detto "Root". 
    ''' N.B.: le condizioni di filtro sono passate per argomento, se un task è ad esempio CANCELLATO o ARCHIVIATO può non essere restituito.
    ''' </summary>
    ''' <param name="Chiave">Chiave del task schedulazione da cui partire a recuperare la gerarchia di sottotasks.</param>
    ''' <returns>Arraylist di TaskSched</returns>
    ''' <remarks>
    ''' E' propedeutico a RecuperaAlberoTaskSchedulazioneDaChiaveTicket (senza passare una chiave di TASK_ROOT)
    ''' </remarks>
    Public Function RecuperaAlberoTaskSchedulazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal SoloAperti As Boolean, Optional ByVal RecuperaObsoleti As Boolean = False) As ArrayList
        Try
            Dim ArrRit As New ArrayList()

            ' The root is looked up by sched key. A missing row comes back as an empty TicketSched
            ' and is rejected by the Chiave <= 0 test.
            Dim TaskRoot As FunzioniTicket.TicketSched = RecuperaTicketSched(DBData, DBDataTran, Chiave)
            If TaskRoot.Chiave <= 0 Then Throw New Exception("er_RecuperaTicketSchedDaChiaveTicket_" & Chiave)

            ' Children are counted with the caller's SoloAperti and RecuperaObsoleti. An ERRORE
            ' count aborts the whole tree with Nothing instead of returning the root alone.
            Dim esito As TelnoVan.TelnoVan.stResult = ControllaPresenzaTicketSchedDerivati(DBData, DBDataTran, TaskRoot.Chiave, SoloAperti, RecuperaObsoleti)
            If esito = TelnoVan.TelnoVan.stResult.ERRORE Then Throw New Exception("er_ControllaPresenzaTicketSchedDerivati_" & TaskRoot.Chiave)

            ' The root is always at index 0, even when no children pass the filters.
            ArrRit.Add(TaskRoot)
            ' Only when children exist is the overload taking ArrRit called, with the list to
            ' extend and the root's sched key as its starting point.
            If esito = TelnoVan.TelnoVan.stResult.TROVATO Then RecuperaAlberoTaskSchedulazioneDaChiaveTicket(DBData, DBDataTran, ArrRit, TaskRoot.Chiave, SoloAperti, RecuperaObsoleti)

            Return ArrRit

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and passes a ticket key, not a sched key, to the overload that
    ''' takes a transaction, returning Nothing on failure.
    ''' </summary>
    Public Function RecuperaAlberoTaskSchedulazioneDaChiaveTicket(ByVal ChiaveTicket As Integer, ByVal SoloAperti As Boolean, Optional ByVal RecuperaObsoleti As Boolean = False) As ArrayList
        Dim DBData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()
            Dim rit As ArrayList = RecuperaAlberoTaskSchedulazioneDaChiaveTicket(DBData, Nothing, ChiaveTicket, SoloAperti, RecuperaObsoleti)
            DBData.Close()

            Return rit

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            'libero le risorse
            If DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region

End Class
