' Sets order-row priorities and reads three company-scoped lookup tables: shipping methods,
' delivery methods and customs tariffs. Most operations come as overloads. A variant without a
' connection opens its own from Login.DBAziendaString, a variant with only a connection passes
' Nothing as transaction, and the full variant builds the command, enlisting it in the caller's
' transaction when one is given. Lookups fill a DataTable, walk it with a data reader and convert
' each row through a private Riempi... mapper. Every method here catches its own exceptions and
' logs them with the current user through Utility.LogRecord, reporting failure only as False or
' Nothing, so callers must test the returned value.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.PWConversioni
Imports TelnoVan.DBUtility
Partial Public Class FunzioniAnagrafiche

#Region "Funzioni Generiche Anagrafiche"

    ''' <summary>
    ''' Applies one priority to every row of an order. It fetches the rows with the retriever for
    ''' the given order type, then updates each one through the transaction-aware
    ''' SettaPrioritaRigaOrdine on the caller's connection and transaction. It never commits or
    ''' rolls back. On the first failing row it returns False, and rows already updated stay pending
    ''' in the caller's transaction, which the caller must roll back to undo them.
    ''' </summary>
    Public Function SettaPriorita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                          ByVal TipoOrdine As String, ByVal ChiaveOrdine As Integer,
                          ByVal Priorita As Priorita) As Boolean

        Try
            Dim RigheOrdine As ArrayList = Nothing
            ' Appending an empty string turns Nothing into "", and trimming plus lowercasing lets
            ' " Vendita" match "vendita". An unrecognised type matches no case and leaves
            ' RigheOrdine at Nothing, so the loop below fails into the Catch and the function
            ' returns False.
            Select Case (TipoOrdine & "").Trim.ToLower
                Case "vendita"
                    ' RECUPERO LE RIGHE DELL'ORDINE ------------------------------------
                    Dim FunzioniOrdineVendita As New FunzioniOrdiniVendita(Me.Login)
                    ' Only the Chiave of each returned row is read below; the filter and note
                    ' arguments here are fixed constants, and the HTML notes they produce are not
                    ' used by this method.
                    RigheOrdine = FunzioniOrdineVendita.RecuperaRigheOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "", "", "", 0, 0)
                Case "acquisto"
                    ' RECUPERO LE RIGHE DELL'ORDINE ------------------------------------
                    Dim FunzioniOrdiniAcquisto As New FunzioniOrdiniAcquisto(Me.Login)
                    RigheOrdine = FunzioniOrdiniAcquisto.RecuperaRigheOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")
                Case "terzista"
                    ' RECUPERO LE RIGHE DELL'ORDINE ------------------------------------
                    Dim FunzioniOrdiniTerzisti As New FunzioniOrdiniContoLavoro(Me.Login)
                    ' Subcontractor ("terzista") rows come from the FunzioniOrdiniContoLavoro
                    ' retriever; as with the other types, only their Chiave matters here.
                    RigheOrdine = FunzioniOrdiniTerzisti.RecuperaRigheOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")
                Case "produzione"
                    ' RECUPERO LE RIGHE DELL'ORDINE ------------------------------------
                    Dim FunzioniOrdiniProduzione As New FunzioniOrdiniProduzione(Me.Login)
                    Dim OrdineProduzione As FunzioniOrdiniProduzione.OrdineProduzione
                    ' A production order is fetched as a single record rather than a list of rows,
                    ' so its own key is the row key used for the update.
                    OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBdata, DBdataTran, ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    ' A key of zero or less means the record was not found or could not be read;
                    ' the message carries that key, e.g. er_RecuperaRigaOrdineProduzione_0.
                    If OrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & OrdineProduzione.Chiave)
                    ' Wrapping the single record in a one-item ArrayList lets the loop below treat
                    ' all four order types alike.
                    RigheOrdine = New ArrayList
                    RigheOrdine.Add(OrdineProduzione)
            End Select
            ' -------------------------------------------------------------------------

            ' CICLO SU TUTTE LE RIGHE DELL'ORDINE CHE MI SONO STATE RESTITUITE -------
            ' PER ASSEGNARE LO STESSO VALORE DI PRIORITA A TUTTE.
            For Each RigaOrdine In RigheOrdine
                ' RigaOrdine is typed Object here, so Chiave is resolved late-bound at run time,
                ' and every row type returned above must expose a Chiave member. TipoOrdine is
                ' passed through so the update targets the table that matches the type used for
                ' the fetch.
                If Not SettaPrioritaRigaOrdine(DBdata, DBdataTran,
                                               TipoOrdine, RigaOrdine.Chiave,
                                               Priorita _
                                               ) Then

                    ' Stops at the first failed row; the message names the row key and is logged
                    ' by the Catch.
                    Throw New Exception("er_settaPrioritaRiga_" & RigaOrdine.Chiave)

                End If
            Next
            ' -------------------------------------------------------------------------


            Return True
        Catch ex As Exception
            ' No rollback here: the transaction belongs to the caller, who decides what happens to
            ' rows already updated.
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Imposta un valore di priorità alla riga dell'ordine indicato.
    ''' </summary>
    Public Function SettaPrioritaRigaOrdine(ByVal TipoOrdine As String, ByVal ChiaveRigaOrdine As Integer,
                      ByVal Priorita As Priorita) As Boolean
        ' DICHIARAZIONI
        Dim DbDatOpen As New odbcConnection
        ' Starts as Nothing so the Catch can tell whether BeginTransaction was reached and roll
        ' back only in that case.
        Dim DbDatTran As odbcTransaction = Nothing

        Try
            'apro il database
            DbDatOpen.ConnectionString() = Me.Login.DBAziendaString

            ' If opening fails, control goes to the Catch with no transaction, and the Finally
            ' finds nothing open to close.
            DbDatOpen.Open()
            'imposto la transazione
            DbDatTran = DbDatOpen.BeginTransaction()

            ' The inner overload already logs its own exception and returns False. Throwing here
            ' routes the failure to the rollback path and adds a second, generic log entry.
            If Not SettaPrioritaRigaOrdine(DbDatOpen, DbDatTran, TipoOrdine, ChiaveRigaOrdine, Priorita) Then

                Throw New Exception("er_SettaPrioritaRigaOrdine")

            End If



            ' Commit is reached only when the inner UPDATE reported exactly one affected row.
            DbDatTran.Commit()
            DbDatOpen.Close()
            Return True
        Catch ex As Exception
            ' Rolling back undoes the pending UPDATE when the inner call failed; the Finally then
            ' closes the connection.
            If Not DbDatTran Is Nothing Then DbDatTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            ' controllo la chisura senza errori
            If DbDatOpen.State <> ConnectionState.Closed Then DbDatOpen.Close()

        End Try

    End Function

    ''' <summary>
    ''' Imposta un valore di priorità alla riga dell'ordine indicato.
    ''' </summary>
    Public Function SettaPrioritaRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                            ByVal TipoOrdine As String, ByVal ChiaveRigaOrdine As Integer,
                          ByVal Priorita As Priorita) As Boolean

        ' Runs a single UPDATE on the caller's connection and transaction, stamping the audit
        ' columns and the new priority on the row whose CHIAVE matches. It neither commits nor
        ' rolls back, and it reports success only when exactly one row changed.
        Try
            Dim Sql As String
            Dim CmdSql As OdbcCommand

            ' COMPO E LANCIO LA QUERY DI AGGIORNAMENTO DELLE INFO -------------------
            Sql = "UPDATE "
            ' The table follows the order type: the row tables for sales, purchase and
            ' subcontractor orders, and the production order table itself, whose records are their
            ' own rows. An unknown type leaves only "UPDATE " before SET, so the statement fails
            ' to execute and the method returns False.
            Select Case (TipoOrdine & "").Trim.ToLower
                Case "vendita"
                    Sql = Sql & "dt_ordven_rows"
                Case "acquisto"
                    Sql = Sql & "dt_ordacq_rows"
                Case "terzista"
                    Sql = Sql & "dt_ordter_rows"
                Case "produzione"
                    Sql = Sql & "dt_ordprz"
            End Select

            ' PWDATA takes the database server's CURRENT_TIMESTAMP rather than the client clock;
            ' PWUTENTE and PWPROGRAMMA record which user and which application made the change.
            Sql = Sql & " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWUTENTE=?,"
            Sql = Sql & " PWPROGRAMMA=?,"
            ' Priority and row key are concatenated into the SQL text; for example, key 42 gives "
            ' WHERE CHIAVE=42". Only the two audit values travel as parameters.
            Sql = Sql & " PRIORITA=" & Priorita
            Sql = Sql & " WHERE CHIAVE=" & ChiaveRigaOrdine
            CmdSql = New OdbcCommand(Sql, DBdata, DBdataTran)
            ' ODBC binds parameters by position, not by name, so these two AddWithValue calls must
            ' stay in the same order as the ? markers for PWUTENTE and PWPROGRAMMA. Appending ""
            ' turns a Nothing value into an empty string.
            CmdSql.Parameters.AddWithValue("@PWUTENTE", Me.Login.Utente & "")
            CmdSql.Parameters.AddWithValue("@PWPROGRAMMA", Me.Login.ApplicazioneDelTab & "")
            ' Exactly one affected row is required. 0 means no row has that key and more than one
            ' would mean duplicate keys; both count as failure.
            If CmdSql.ExecuteNonQuery <> 1 Then Throw New Exception("er_SettaPrioritaRigaOrdine")
            ' --------------------------------------------------------------------------

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "ModSpedizione"
    ''' <summary>
    ''' Copies the current reader row into a new ModSpedizione by column name. A missing column, or
    ''' a value that cannot be converted to the field's type, throws. The error is then logged and
    ''' Nothing is returned, and the callers store that Nothing as their result.
    ''' </summary>
    Private Function RiempiStrutturaModSpedizione(DBRead As IDataReader) As ModSpedizione
        Try
            Dim T As New ModSpedizione
            T.Stato = DBRead("STATO")
            T.Codice = DBRead("CODICE")
            T.Descrizione = DBRead("DESCRIZIONE")
            T.MagazzinoDefault = DBRead("MAGAZZINODEFAULT")
            T.ModoTrasporto = DBRead("MODOTRASPORTO")
            Return T
        Catch EX As Exception
            Me.Utility.LogRecord(EX, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Restituisce una struttura di tipo ModSpedizione, identificata dal codice passato
    ''' </summary>
    Public Function RecuperaModSpedizione(ByVal Codice As String) As ModSpedizione
        ' The connection is created before the Try so the Finally can close it on every path,
        ' including when Open or the lookup throws.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            Dim Risposta As ModSpedizione
            ' Passing Nothing as the transaction makes the full overload build its command without
            ' one.
            Risposta = RecuperaModSpedizione(DBData, Nothing, Codice)
            DBData.Close()
            Return Risposta
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            ' controllo la chisura senza errori
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Recupera la struttura della tabella an_modsped identificata dal codice
    ''' </summary>
    ''' <param name="Codice">Codice della tabella</param>
    ''' <returns>La struttura di tipo ModSpedizione. Nothing altrimenti</returns>
    Public Function RecuperaModSpedizione(ByRef DBdata As OdbcConnection, ByVal Codice As String) As ModSpedizione
        ' Reuses the caller's open connection without a transaction; the full overload does the
        ' work and already returns Nothing on error.
        Try
            Return Me.RecuperaModSpedizione(DBdata, Nothing, Codice)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up a shipping method by code for the current company, optionally inside the caller's
    ''' transaction. It returns an empty ModSpedizione when no row matches and Nothing only on an
    ''' error, so a not-found result must be recognised from the returned fields.
    ''' </summary>
    Public Function RecuperaModSpedizione(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Codice As String) As ModSpedizione
        Try
            ' *********************************************************************
            ' DICHIARAZIONI
            Dim DbComm As OdbcCommand
            Dim DbRead As IDataReader
            ' *********************************************************************

            Dim ModSpedizione As New ModSpedizione

            Dim SQL As String
            ' COMPONGO LA QUERY DI RICERCA ----------------------------------------------
            SQL = "SELECT * FROM an_modsped" _
                & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            ' Rows whose DITTA is NULL or empty are shared by all companies and match together
            ' with rows of the current company (Login.Azienda), which is bound to the first ?.
            ' CODICE is the second ?.
            SQL = SQL & " AND CODICE=?"
            ' ---------------------------------------------------------------------------

            ' Eseguo la ricerca ottenendo un data set
            If Not DBTran Is Nothing Then
                ' When the connection has an active transaction, the command must be enlisted in
                ' it, otherwise the provider refuses to execute it.
                DbComm = New OdbcCommand(SQL, DBdata, DBTran)
            Else
                DbComm = New OdbcCommand(SQL, DBdata)
            End If
            DbComm.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            ' The code passes through Utility.ValidateString with the AlfaNumericoMN rule before
            ' binding, and the parameter order must match the two ? markers.
            DbComm.Parameters.AddWithValue("@CODICE", Me.Utility.ValidateString(Codice & "", MatchType.AlfaNumericoMN) & "")

            ' The adapter loads every match into an in-memory DataTable, and CreateDataReader then
            ' walks those rows with no open database cursor.
            Dim DBDa As New OdbcDataAdapter(DbComm)
            Dim DBDs As New DataTable
            Call DBDa.Fill(DBDs)
            DbRead = DBDs.CreateDataReader

            ' scorro le righe restituite dalla query
            While DbRead.Read
                ' Each matching row overwrites the previous result, so when a shared row and a
                ' company-specific row have the same code, the one read last wins; the query sets
                ' no order. A mapping error leaves Nothing as the result for that row.
                ModSpedizione = RiempiStrutturaModSpedizione(DbRead)
            End While
            ' HO FINITO: CHIUDO IL DATAREADER
            DbRead.Close()
            Return ModSpedizione
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Opens a private connection and returns every shipping method visible to the current company
    ''' in a SortedList keyed by code, or Nothing on error; the Finally closes the connection in
    ''' either case.
    ''' </summary>
    Public Function RecuperaHashModSpedizione() As SortedList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            Dim Risposta As SortedList
            Risposta = RecuperaHashModSpedizione(DBData, Nothing)
            DBData.Close()
            Return Risposta
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            ' controllo la chisura senza errori
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs the same list lookup on the caller's connection, with no transaction.
    ''' </summary>
    Public Function RecuperaHashModSpedizione(ByRef DBdata As OdbcConnection) As SortedList
        Try
            Return Me.RecuperaHashModSpedizione(DBdata, Nothing)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the full code-to-ModSpedizione list for the current company, using the same DITTA
    ''' filter as the single lookup but no code filter.
    ''' </summary>
    Public Function RecuperaHashModSpedizione(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction) As SortedList
        Try
            ' *********************************************************************
            ' DICHIARAZIONI
            Dim DbComm As OdbcCommand
            Dim Hash As New SortedList
            Dim DbRead As IDataReader
            ' *********************************************************************


            Dim SQL As String
            ' COMPONGO LA QUERY DI RICERCA ----------------------------------------------
            SQL = "SELECT * FROM an_modsped" _
                & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"

            ' ---------------------------------------------------------------------------

            ' Eseguo la ricerca ottenendo un data set
            If Not DBTran Is Nothing Then
                DbComm = New OdbcCommand(SQL, DBdata, DBTran)
            Else
                DbComm = New OdbcCommand(SQL, DBdata)
            End If
            DbComm.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")

            Dim DBDa As New OdbcDataAdapter(DbComm)
            Dim DBDs As New DataTable
            Call DBDa.Fill(DBDs)
            DbRead = DBDs.CreateDataReader

            ' scorro le righe restituite dalla query e le inserisco nella lista
            While DbRead.Read
                ' Rows with a NULL or blank CODICE are skipped, because appending "" turns DBNull
                ' into an empty string before the trim.
                If (DbRead("CODICE") & "").Trim <> "" Then
                    ' The key is the raw CODICE value, untrimmed, so lookups must match it
                    ' exactly. SortedList.Add throws on a duplicate key, for example a shared row
                    ' and a company row with the same code, and the whole call then returns
                    ' Nothing. A row whose mapping fails is still added, with Nothing as its
                    ' value.
                    Hash.Add(DbRead("CODICE"), RiempiStrutturaModSpedizione(DbRead))
                End If
            End While

            ' HO FINITO: CHIUDO IL DATAREADER
            DbRead.Close()
            Return Hash
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

#Region "ModConsegna"
    ''' <summary>
    ''' Copies STATO, CODICE, DESCRIZIONE and CONDIZIONECONSEGNA of the current row into a new
    ''' ModConsegna; any read or conversion error is logged and yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaModConsegna(DBRead As IDataReader) As ModConsegna
        Try
            Dim T As New ModConsegna
            T.Stato = DBRead("STATO")
            T.Codice = DBRead("CODICE")
            T.Descrizione = DBRead("DESCRIZIONE")
            T.CondizioneConsegna = DBRead("CONDIZIONECONSEGNA")
            Return T
        Catch EX As Exception
            Me.Utility.LogRecord(EX, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Restituisce una struttura di tipo ModConsegna, identificata dal codice passato
    ''' </summary>
    Public Function RecuperaModConsegna(ByVal Codice As String) As ModConsegna
        ' Created outside the Try so the Finally can close it on every path.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            Dim Risposta As ModConsegna
            ' Delegates to the full overload with no transaction and returns its result as is,
            ' including Nothing on error.
            Risposta = RecuperaModConsegna(DBData, Nothing, Codice)
            DBData.Close()
            Return Risposta
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            ' controllo la chisura senza errori
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Recupera la struttura della tabella an_modcons identificata dal codice
    ''' </summary>
    ''' <param name="Codice">Codice della tabella</param>
    ''' <returns>La struttura di tipo ModConsegna. Nothing altrimenti</returns>
    Public Function RecuperaModConsegna(ByRef DBdata As OdbcConnection, ByVal Codice As String) As ModConsegna
        ' Uses the caller's open connection with no transaction.
        Try
            Return Me.RecuperaModConsegna(DBdata, Nothing, Codice)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Works like the shipping lookup, but for delivery methods. An empty ModConsegna means no
    ''' match, Nothing means an error, and the last matching row wins.
    ''' </summary>
    Public Function RecuperaModConsegna(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Codice As String) As ModConsegna
        Try
            ' *********************************************************************
            ' DICHIARAZIONI
            Dim DbComm As OdbcCommand
            Dim DbRead As IDataReader
            ' *********************************************************************

            Dim ModConsegna As New ModConsegna

            Dim SQL As String
            ' COMPONGO LA QUERY DI RICERCA ----------------------------------------------
            SQL = "SELECT * FROM an_modcons" _
                & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            ' The code is the second positional parameter, after DITTA, so the binding order below
            ' must not change.
            SQL = SQL & " AND CODICE=?"
            ' ---------------------------------------------------------------------------

            ' Eseguo la ricerca ottenendo un data set
            If Not DBTran Is Nothing Then
                DbComm = New OdbcCommand(SQL, DBdata, DBTran)
            Else
                DbComm = New OdbcCommand(SQL, DBdata)
            End If
            DbComm.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            DbComm.Parameters.AddWithValue("@CODICE", Me.Utility.ValidateString(Codice & "", MatchType.AlfaNumericoMN) & "")

            Dim DBDa As New OdbcDataAdapter(DbComm)
            Dim DBDs As New DataTable
            Call DBDa.Fill(DBDs)
            DbRead = DBDs.CreateDataReader

            ' scorro le righe restituite dalla query
            While DbRead.Read
                ' Overwrites the result for each matching row; with no rows, the empty structure
                ' created before the query is returned.
                ModConsegna = RiempiStrutturaModConsegna(DbRead)
            End While
            ' HO FINITO: CHIUDO IL DATAREADER
            DbRead.Close()
            Return ModConsegna
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Wraps the full list lookup with a private connection and returns Nothing on any error.
    ''' </summary>
    Public Function RecuperaHashModConsegna() As SortedList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            Dim Risposta As SortedList
            Risposta = RecuperaHashModConsegna(DBData, Nothing)
            DBData.Close()
            Return Risposta
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            ' controllo la chisura senza errori
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaHashModConsegna(ByRef DBdata As OdbcConnection) As SortedList
        Try
            Return Me.RecuperaHashModConsegna(DBdata, Nothing)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns a SortedList mapping code to ModConsegna for all delivery methods that are shared or
    ''' owned by the current company.
    ''' </summary>
    Public Function RecuperaHashModConsegna(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction) As SortedList
        Try
            ' *********************************************************************
            ' DICHIARAZIONI
            Dim DbComm As OdbcCommand
            Dim Hash As New SortedList
            Dim DbRead As IDataReader
            ' *********************************************************************


            Dim SQL As String
            ' COMPONGO LA QUERY DI RICERCA ----------------------------------------------
            SQL = "SELECT * FROM an_modcons" _
                & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"

            ' ---------------------------------------------------------------------------

            ' Eseguo la ricerca ottenendo un data set
            If Not DBTran Is Nothing Then
                DbComm = New OdbcCommand(SQL, DBdata, DBTran)
            Else
                DbComm = New OdbcCommand(SQL, DBdata)
            End If
            DbComm.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")

            Dim DBDa As New OdbcDataAdapter(DbComm)
            Dim DBDs As New DataTable
            Call DBDa.Fill(DBDs)
            DbRead = DBDs.CreateDataReader

            ' scorro le righe restituite dalla query e le inserisco nella lista
            While DbRead.Read
                ' Blank or NULL codes are not added.
                If (DbRead("CODICE") & "").Trim <> "" Then
                    ' A duplicate CODICE makes SortedList.Add throw, so the call returns Nothing
                    ' instead of a partial list.
                    Hash.Add(DbRead("CODICE"), RiempiStrutturaModConsegna(DbRead))
                End If
            End While

            ' HO FINITO: CHIUDO IL DATAREADER
            DbRead.Close()
            Return Hash
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

#Region "TariffaDoganale"

    ''' <summary>
    ''' Riempe una struttura di tipo TariffaDoganale con i dati presenti nel datareader
    ''' che segna lo riga corrente della tabella an_tarifdogana
    ''' </summary>
    ''' <param name="RigheDati">Il datareader posizionato sulla riga da trasferire</param>
    ''' <returns>Nothing in caso di errore</returns>
    Private Function RiempiStrutturaTariffaDoganale(ByRef RigheDati As IDataReader) As TariffaDoganale
        ' Created before the Try, but on error the method returns Nothing rather than the partly
        ' filled structure.
        Dim Struttura As New TariffaDoganale
        Try

            ' Each assignment reads by column name, and the first missing or unconvertible column
            ' aborts the whole mapping.
            Struttura.Codice = RigheDati("CODICE")
            Struttura.Descrizione = RigheDati("DESCRIZIONE")
            Struttura.CodUMSuppl = RigheDati("CODICEUMSUPP")
            Struttura.ObbligoUmSupp = RigheDati("OBBLIGOUMSUPP")
            Struttura.ObbligoPeso = RigheDati("OBBLIGOPESO")
            Struttura.Dazio = RigheDati("DAZIO")
            Struttura.CBAM = RigheDati("CBAM")

            Return Struttura
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Looks up one customs tariff by code on a private connection, which the Finally closes
    ''' whatever the outcome.
    ''' </summary>
    Public Function RecuperaTariffaDoganaleDaCodice(ByVal Codice As String) As TariffaDoganale
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            Dim Risposta As TariffaDoganale
            ' Passing Nothing as the transaction means the command is created without one.
            Risposta = RecuperaTariffaDoganaleDaCodice(DBData, Nothing, Codice)
            DBData.Close()
            Return Risposta
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            ' chiudo la connessione se ancora aperta
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Recupera la struttura della tabella an_tarifdogana identificata dal codice
    ''' </summary>
    ''' <param name="Codice">Codice della tabella</param>
    ''' <returns>La struttura di tipo TariffaDoganale. Nothing altrimenti</returns>
    Public Function RecuperaTariffaDoganaleDaCodice(ByRef DBdata As OdbcConnection, ByVal Codice As String) As TariffaDoganale
        ' Uses the caller's connection with no transaction; errors come back as Nothing.
        Try
            Return Me.RecuperaTariffaDoganaleDaCodice(DBdata, Nothing, Codice)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Follows the same rules as the shipping and delivery lookups: shared or current-company rows,
    ''' the code validated and bound second, the last match wins, an empty TariffaDoganale when
    ''' nothing matches and Nothing on error.
    ''' </summary>
    Public Function RecuperaTariffaDoganaleDaCodice(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Codice As String) As TariffaDoganale
        Try
            ' *********************************************************************
            ' DICHIARAZIONI
            Dim DbComm As OdbcCommand
            Dim DbRead As IDataReader
            ' *********************************************************************

            Dim TariffeDogana As New TariffaDoganale

            Dim SQL As String
            ' COMPONGO LA QUERY DI RICERCA ----------------------------------------------
            SQL = "SELECT * FROM an_tarifdogana" _
                & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            SQL = SQL & " AND CODICE=?"
            ' ---------------------------------------------------------------------------

            ' Eseguo la ricerca ottenendo un data set
            If Not DBTran Is Nothing Then
                DbComm = New OdbcCommand(SQL, DBdata, DBTran)
            Else
                DbComm = New OdbcCommand(SQL, DBdata)
            End If
            DbComm.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            DbComm.Parameters.AddWithValue("@CODICE", Me.Utility.ValidateString(Codice & "", MatchType.AlfaNumericoMN) & "")

            Dim DBDa As New OdbcDataAdapter(DbComm)
            Dim DBDs As New DataTable
            Call DBDa.Fill(DBDs)
            DbRead = DBDs.CreateDataReader

            ' scorro le righe restituite dalla query
            While DbRead.Read
                ' If mapping fails on the last row read, the result is left as Nothing.
                TariffeDogana = RiempiStrutturaTariffaDoganale(DbRead)
            End While
            ' HO FINITO: CHIUDO IL DATAREADER
            DbRead.Close()
            Return TariffeDogana
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Funzione che mi crea tutta la tabella delle tariffe doganali
    ''' in un hashtable utilizzando come chiave il codice doganale.
    ''' Ciascuna riga della tabella hash è a sua volta una struttura
    ''' di tipo TariffaDoganale
    ''' </summary>
    Public Function RecuperaHashTariffaDoganale() As Hashtable
        ' The connection is declared outside the Try so the Finally can close it even when the
        ' list lookup throws.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            Dim Risposta As Hashtable
            ' Goes through the single-connection overload, which in turn supplies a Nothing
            ' transaction.
            Risposta = RecuperaHashTariffaDoganale(DBData)
            DBData.Close()
            Return Risposta
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            ' controllo la chisura senza errori
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function
    ''' <summary>
    ''' Funzione che mi crea tutta la tabella delle tariffe doganali
    ''' in un hashtable utilizzando come chiave il codice doganale.
    ''' Ciascuna riga della tabella hash è a sua volta una struttura
    ''' di tipo TariffaDoganale
    ''' </summary>
    ''' <param name="DBData">Connessione al database dati</param>
    ''' <returns>Un hashtable o Nulla in caso di errore</returns>
    Public Function RecuperaHashTariffaDoganale(ByRef DBData As OdbcConnection) As Hashtable
        Try
            ' Delegates with Nothing as the transaction, so the lookup runs outside any
            ' transaction on this connection, and errors surface as Nothing.
            Return RecuperaHashTariffaDoganale(DBData, Nothing)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
