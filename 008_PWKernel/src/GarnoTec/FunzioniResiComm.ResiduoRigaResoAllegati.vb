Imports PWKernel
Imports System.Data.Odbc

Namespace Global.PWKernel
''' <summary>
''' Funzioni di gestione comuni a tutti gli ambienti per la gestione dei Resi Commerciali
''' </summary>
''' <remarks></remarks>
Partial Public Class FunzioniResiComm


    ''' <summary>
    ''' Funzione che recupera l'elenco dei collegamenti tra righe ordine e resi commerciali
    ''' </summary>
    ''' <param name="DBdata">Oggetto di connessione al DB dati</param>
    ''' <param name="ChiaveRigaReso">Chiave della riga reso</param>
    ''' <returns>Collection contenente i dati richiesti, NULL in caso di errore</returns>
    ''' <remarks>La funzione utilizza una connessione DB precedentemente aperta</remarks>
    Public Function RecuperaListaResiduoDaChiaveReso(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaReso As Integer) As ArrayList
        Try
            Return Me.RecuperaListaResiduoDaChiaveReso(DBdata, Nothing, ChiaveRigaReso)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione che recupera l'elenco dei collegamenti tra righe ordine e resi commerciali
    ''' </summary>
    ''' <param name="DBdata">Oggetto di connessione al DB dati</param>
    ''' <param name="ChiaveRigaReso">Chiave della riga reso</param>
    ''' <returns>Collection contenente i dati richiesti, NULL in caso di errore</returns>
    ''' <remarks>La funzione utilizza una connessione DB precedentemente aperta</remarks>
    Public Function RecuperaListaResiduoDaChiaveReso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaReso As Integer) As ArrayList
        Try
            Dim ListaOrdini As New ArrayList
            ' Unlike the count check, this reads every link for the return line with no DITTA or
            ' STATO filter. No rows gives an empty list; Nothing means an error.
            Dim SQLStr As String = "SELECT * FROM dt_resi_rows_giarim WHERE CHIAVERIGARESO=" & ChiaveRigaReso
            Dim DBCmd As OdbcCommand = Nothing
            Dim DBData2 As OdbcDataAdapter
            Dim DBTable As DataTable
            ' A command on a connection with a pending local transaction must carry that
            ' transaction, so it is attached only when one is given.
            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(SQLStr, DBdata)
            Else
                DBCmd = New OdbcCommand(SQLStr, DBdata, DBdataTran)
            End If
            DBData2 = New OdbcDataAdapter(DBCmd)
            DBTable = New DataTable
            DBData2.Fill(DBTable)
            For Each row As DataRow In DBTable.Rows
                ListaOrdini.Add(RiempiStrutturaResiduoRigaReso(row))
            Next

            Return ListaOrdini
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Funzione per l'inserimento di un record sulla tabella di collegamento tra ordini fornitori righe ordine, resi e righe resi
    ''' </summary>
    ''' <param name="ChiaveReso">Chiave del reso</param>
    ''' <param name="ChiaveRigaReso">Chiave della riga reso cliente</param>
    ''' <param name="ChiaveRigaDDTFor">Chiave della riga ordine fornitore</param>
    ''' <param name="CodiceProdotto">Codice prodotto</param>
    ''' <param name="Quantita">Quantità resa</param>
    ''' <returns>TRUE se l'inserimento è andato a buon fine, FALSE in caso di errore</returns>
    ''' <remarks>La funzione si collega autonomamente al DB e utilizza le transazioni</remarks>
    Public Function InserisciResiduoRigaReso(ByVal ChiaveReso As Integer, ByVal ChiaveRigaReso As Integer, ByVal ChiaveRigaDDTFor As Integer, ByVal CodiceProdotto As String, ByVal Quantita As Decimal, ByVal ChiaveTestataLotto As Integer) As Boolean
        Dim DBdata = New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not Me.InserisciResiduoRigaReso(DBdata, DBdataTran, ChiaveReso, ChiaveRigaReso, ChiaveRigaDDTFor, CodiceProdotto, Quantita, ChiaveTestataLotto) Then
                ' The inner overload has already logged its own exception, so a failure produces
                ' two log records. Throwing here routes execution to the rollback.
                Throw New Exception("Er_Insert_" & ChiaveRigaReso & "_" & ChiaveRigaDDTFor)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so there is nothing
            ' to roll back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            ' Runs on every path. The success path has already closed the connection, so this only
            ' closes it after a failure.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Funzione per l'inserimento di un record sulla tabella di collegamento tra ordini fornitori righe ordine, resi e righe resi
    ''' </summary>
    ''' <param name="DBdata">Oggetto di connessione al DB dati</param>
    ''' <param name="ChiaveReso">Chiave del reso</param>
    ''' <param name="ChiaveRigaReso">Chiave della riga reso cliente</param>
    ''' <param name="ChiaveRigaDDTFor">Chiave della riga ordine fornitore</param>
    ''' <param name="CodiceProdotto">Codice prodotto</param>
    ''' <param name="Quantita">Quantità resa</param>
    ''' <returns>TRUE se l'inserimento è andato a buon fine, FALSE in caso di errore</returns>
    ''' <remarks>La funzione utilizza una connessione DB precedentemente aperta, e non utilizza transazioni</remarks>
    Public Function InserisciResiduoRigaReso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveReso As Integer, ByVal ChiaveRigaReso As Integer, ByVal ChiaveRigaDDTFor As Integer, _
                                             ByVal CodiceProdotto As String, ByVal Quantita As Decimal, ByVal ChiaveTestataLotto As Integer) As Boolean
        Try
            Dim sqlstr As String
            sqlstr = "INSERT INTO dt_resi_rows_giarim (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            sqlstr = sqlstr & "CHIAVERESO,CHIAVERIGARESO,CHIAVERIGADDTFOR,CODICEPRODOTTO,CHIAVETESTATALOTTO,QUANTITA)"
            sqlstr = sqlstr & " VALUES"
            ' USERINUSE holds the session ID and DITTA the logged-in company. STATO is written as
            ' '', which the count check treats as active.
            sqlstr = sqlstr & "(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Me.Login.Utente & "','" & Me.Login.ApplicazioneDelTab & "','" & Me.Login.Azienda & "','',"
            sqlstr = sqlstr & ChiaveReso & ","
            sqlstr = sqlstr & ChiaveRigaReso & ","
            sqlstr = sqlstr & ChiaveRigaDDTFor & ","
            sqlstr = sqlstr & "'" & Me.Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.Intero) & "',"
            sqlstr = sqlstr & ChiaveTestataLotto & ","
            ' Decimal.ToString follows the current culture. Under a comma-decimal culture,
            ' 12.3456789 rounds to 12.345679, prints as "12,345679" and becomes the SQL literal
            ' 12.345679. Six decimals is the most precision written here.
            sqlstr = sqlstr & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ")"
            Dim DBCmd = New OdbcCommand(sqlstr, DBdata, DBdataTran)
            ' Exactly one row must be inserted; any other count is treated as failure. This
            ' overload never commits or rolls back, so on False the caller must roll back its own
            ' transaction.
            If DBCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_insert_dt_resi_rows_giarim")
            End If
            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Funzione per la modifica di un record sulla tabella di collegamento tra ordini fornitori righe ordine, resi e righe resi
    ''' </summary>
    ''' <param name="ChiaveReso">Chiave del reso</param>
    ''' <param name="ChiaveRigaReso">Chiave della riga reso cliente</param>
    ''' <param name="ChiaveRigaDDTFor">Chiave della riga ordine fornitore</param>
    ''' <param name="CodiceProdotto">Codice prodotto</param>
    ''' <param name="Quantita">Quantità resa</param>
    ''' <returns>TRUE se l'inserimento è andato a buon fine, FALSE in caso di errore</returns>
    ''' <remarks>La funzione si collega autonomamente al DB e utilizza le transazioni</remarks>
    Public Function ModificaResiduoRigaReso(ByVal ChiaveReso As Integer, ByVal ChiaveRigaReso As Integer, ByVal ChiaveRigaDDTFor As Integer, ByVal CodiceProdotto As String, ByVal Quantita As Decimal, ByVal ChiaveTestataLotto As Integer) As Boolean
        Dim DBdata = New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not Me.ModificaResiduoRigaReso(DBdata, DBdataTran, ChiaveReso, ChiaveRigaReso, ChiaveRigaDDTFor, CodiceProdotto, Quantita, ChiaveTestataLotto) Then
                Throw New Exception("Er_Insert_" & ChiaveRigaReso & "_" & ChiaveRigaDDTFor)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Funzione per la modifica di un record sulla tabella di collegamento tra ordini fornitori righe ordine e resi
    ''' </summary>
    ''' <param name="DBdata">Oggetto di connessione al DB dati</param>
    ''' <param name="ChiaveReso">Chiave del reso</param>
    ''' <param name="ChiaveRigaReso">Chiave della riga reso cliente</param>
    ''' <param name="ChiaveRigaDDTFor">Chiave della riga ordine fornitore</param>
    ''' <param name="CodiceProdotto">Codice prodotto</param>
    ''' <param name="Quantita">Quantità resa</param>
    ''' <returns>TRUE se l'inserimento è andato a buon fine, FALSE in caso di errore</returns>
    ''' <remarks>La funzione utilizza una connessione DB precedentemente aperta, e non utilizza transazioni</remarks>
    Public Function ModificaResiduoRigaReso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveReso As Integer, ByVal ChiaveRigaReso As Integer, ByVal ChiaveRigaDDTFor As Integer, _
                                             ByVal CodiceProdotto As String, ByVal Quantita As Decimal, ByVal ChiaveTestataLotto As Integer) As Boolean
        Try
            Dim sqlstr As String
            sqlstr = "UPDATE dt_resi_rows_giarim SET"
            sqlstr = sqlstr & " PWDATA=CURRENT_TIMESTAMP,"
            sqlstr = sqlstr & " PWUTENTE='" & Me.Login.Utente & "',"
            sqlstr = sqlstr & " PWPROGRAMMA='" & Me.Login.ApplicazioneDelTab & "',"
            ' Resetting STATO to '' makes the row count as active again in
            ' ControllaResiduoRigaReso, which only counts rows with STATO null or empty.
            sqlstr = sqlstr & " STATO='',"
            sqlstr = sqlstr & " CHIAVERESO=" & ChiaveReso & ","
            sqlstr = sqlstr & " CODICEPRODOTTO='" & Me.Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.Intero) & "',"
            sqlstr = sqlstr & " CHIAVETESTATALOTTO=" & ChiaveTestataLotto & ","
            ' Same rounding and separator rule as the insert. Keep the two in step so an updated
            ' quantity matches what an insert would store.
            sqlstr = sqlstr & " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".")
            ' The row is matched only by return line and delivery-note line. The lot key is
            ' overwritten, not matched.
            sqlstr = sqlstr & " WHERE CHIAVERIGARESO=" & ChiaveRigaReso & " AND CHIAVERIGADDTFOR=" & ChiaveRigaDDTFor
            Dim DBCmd = New OdbcCommand(sqlstr, DBdata, DBdataTran)
            ' The update must touch exactly one row for the pair CHIAVERIGARESO/CHIAVERIGADDTFOR.
            ' Zero rows and several rows both return False, but the UPDATE has already run in the
            ' caller's transaction, which the caller must roll back.
            If DBCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_update_dt_resi_rows_giarim")
            End If
            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Funzione per l'eliminazione di un alla tabella di collegamento tra ordini fornitori righe ordine e resi
    ''' </summary>
    ''' <param name="ChiaveRigaReso">Chiave della riga reso cliente</param>
    ''' <param name="ChiaveRigaDDTFor">Chiave della testata ordine fornitore</param>
    ''' <returns>TRUE se l'inserimento è andato a buon fine, FALSE in caso di errore</returns>
    ''' <remarks>La funzione si collega autonomamente al DB e utilizza le transazioni</remarks>
    Public Function EliminaResiduoRigaReso(ByVal ChiaveRigaReso As Integer, ByVal ChiaveRigaDDTFor As Integer) As Boolean
        Dim DBdata = New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not Me.EliminaResiduoRigaReso(DBdata, DBdataTran, ChiaveRigaReso, ChiaveRigaDDTFor) Then
                Throw New Exception("Er_delete_" & ChiaveRigaReso & "_" & ChiaveRigaDDTFor)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    ''' Funzione per l'eliminazione di un alla tabella di collegamento tra ordini fornitori righe ordine e resi
    ''' </summary>
    ''' <param name="DBdata">Oggetto di connessione al DB dati</param>
    ''' <param name="DBdataTran">Oggetto di transazione al DB dati</param>
    ''' <param name="ChiaveRigaReso">Chiave della riga reso cliente</param>
    ''' <param name="ChiaveRigaDDTFor">chiave della riga ordine fornitore</param>
    ''' <returns>TRUE se l'inserimento è andato a buon fine, FALSE in caso di errore</returns>
    ''' <remarks>La funzione utilizza una connessione DB precedentemente aperta, e non utilizza transazioni</remarks>
    Public Function EliminaResiduoRigaReso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaReso As Integer, ByVal ChiaveRigaDDTFor As Integer) As Boolean
        Try
            Dim sqlstr As String
            sqlstr = "DELETE FROM dt_resi_rows_giarim WHERE CHIAVERIGARESO=" & ChiaveRigaReso & " AND CHIAVERIGADDTFOR=" & ChiaveRigaDDTFor & ""
            Dim DBCmd = New OdbcCommand(sqlstr, DBdata, DBdataTran)
            ' Same exactly-one-row rule as the update, so deleting a pair that doesn't exist
            ' returns False.
            If DBCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_update_dt_resi_rows_giarim")
            End If
            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Funzione per controllare se la riga ordine ha del resitente collegato ad un reso
    ''' </summary>
    ''' <param name="ChiaveRigaReso">Chiave della riga ordine cliente</param>
    ''' <param name="ChiaveRigaDDT">Chiave della riga ddt fornitore da controllare</param>
    ''' <returns>TRUE se ci sono righe, FALSE in caso di errore o in caso non ci siano righe</returns>
    ''' <remarks>La funzione si collega autonomamente al DB e utilizza le transazioni</remarks>
    Public Function ControllaResiduoRigaReso(ByVal ChiaveRigaReso As Integer, ByVal ChiaveRigaDDT As Integer, ByVal ChiaveTestataLotto As Integer) As Boolean
        Dim DBdata = New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' A missing link is turned into an exception, so a plain "no rows" result is logged as
            ' an error and rolls back a transaction that only read.
            If Not Me.ControllaResiduoRigaReso(DBdata, DBdataTran, ChiaveRigaReso, ChiaveRigaDDT, ChiaveTestataLotto) Then
                Throw New Exception("Er_ControllaResiduoRigaReso_" & ChiaveRigaReso & "_" & ChiaveRigaDDT)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Funzione per controllare se la riga ordine ha del resitente collegato ad un reso
    ''' </summary>
    ''' <param name="DBdata">Oggetto di connessione al DB dati</param>
    ''' <param name="ChiaveRigaReso">Chiave della riga ordine cliente</param>
    ''' <param name="ChiaveRigaDDT">Chiave della riga ddt fornitore da controllare</param>
    ''' <returns>TRUE se ci sono righe, FALSE in caso di errore o in caso non ci siano righe</returns>
    ''' <remarks>La funzione utilizza una connessione DB precedentemente aperta</remarks>
    Public Function ControllaResiduoRigaReso(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaReso As Integer, ByVal ChiaveRigaDDT As Integer, ByVal ChiaveTestataLotto As Integer) As Boolean
        Try
            ' No transaction is passed, so the connection must not have a pending local
            ' transaction, or the command fails and this returns False.
            If Not Me.ControllaResiduoRigaReso(DBdata, Nothing, ChiaveRigaReso, ChiaveRigaDDT, ChiaveTestataLotto) Then
                Throw New Exception("er_ControllaResiduoRigaReso_" & ChiaveRigaReso & "_" & ChiaveRigaDDT)
            End If
            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Funzione per controllare se la riga ordine ha del resitente collegato ad un reso
    ''' </summary>
    ''' <param name="DBdata">Oggetto di connessione al DB dati</param>
    ''' <param name="ChiaveRigaReso">Chiave della riga ordine cliente</param>
    ''' <param name="ChiaveRigaDDT">Chiave della riga ddt fornitore da controllare</param>
    ''' <returns>TRUE se ci sono righe, FALSE in caso di errore o in caso non ci siano righe</returns>
    ''' <remarks>La funzione utilizza una connessione DB precedentemente aperta</remarks>
    Public Function ControllaResiduoRigaReso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaReso As Integer, ByVal ChiaveRigaDDT As Integer, ByVal ChiaveTestataLotto As Integer) As Boolean
        Try
            Dim SQLStr As String
            Dim DBCmd As OdbcCommand
            ' Rows with DITTA null or empty match every company, and only rows with STATO null or
            ' empty are counted. The lot key is part of the match here, unlike in the update.
            SQLStr = "SELECT COUNT(*) FROM dt_resi_rows_giarim WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Me.Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            SQLStr = SQLStr & " AND CHIAVERIGARESO = " & ChiaveRigaReso & " AND CHIAVERIGADDTFOR = " & ChiaveRigaDDT & " AND CHIAVETESTATALOTTO = " & ChiaveTestataLotto
            DBCmd = New OdbcCommand(SQLStr, DBdata, DBdataTran)
            ' True only when at least one matching row exists. Zero rows and any error both give
            ' False.
            If DBCmd.ExecuteScalar > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Funzione per popolare la struttura Allegato Reso
    ''' </summary>
    ''' <param name="DBRead">Recordset da trasformare in struttura</param>
    ''' <returns>Struttura Allegato Reso, Nothing in casodi errore</returns>
    ''' <remarks>La funzione utilizza dei dati già letti da DB</remarks>
    Private Function RiempiStrutturaAllegatoReso(ByRef DBRead As OdbcDataReader) As AllegatoReso
        Try
            Dim Allegato = New AllegatoReso
            Allegato.Chiave = DBRead.Item("CHIAVE")
            Allegato.ChiaveReso = DBRead.Item("CHIAVERESO")
            Allegato.CodiceDocumento = DBRead.Item("CODICEDOCUMENTO")
            Allegato.Descrizione = DBRead.Item("DESCRIZIONE")
            Allegato.TipoDocumento = DBRead.Item("TIPODOCUMENTO")
            Return Allegato

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Funzione per recuperare le informazioni di un Allegato Reso a partire dalla sua chiave tabella
    ''' </summary>
    ''' <param name="Chiave">Chiave dell'Allegato Reso da leggere</param>
    ''' <returns>Struttura Allegato Reso, Nothing in casodi errore</returns>
    ''' <remarks>La funzione si collega autonomamente al DB</remarks>
    Public Function RecuperaAllegato(ByVal Chiave As Integer) As AllegatoReso
        Dim DBData = New OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            Dim Risultato As AllegatoReso = RecuperaAllegato(DBData, Nothing, Chiave)
            DBData.Close()

            Return Risultato
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Funzione per recuperare le informazioni di un Allegato Reso a partire dalla sua chiave tabella
    ''' </summary>
    ''' <param name="DBdata">Oggetto di connessione al DB dati</param>
    ''' <param name="Chiave">Chiave dell'Allegato Reso da leggere</param>
    ''' <returns>Struttura Allegato Reso, Nothing in casodi errore</returns>
    ''' <remarks>La funzione utilizza una connessione DB precedentemente aperta, e non utilizza le transazioni</remarks>
    Public Function RecuperaAllegato(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As AllegatoReso
        Try
            Return RecuperaAllegato(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione per recuperare le informazioni di un Allegato Reso a partire dalla sua chiave tabella
    ''' </summary>
    ''' <param name="DBdata">Oggetto di connessione al DB dati</param>
    ''' <param name="Chiave">Chiave dell'Allegato Reso da leggere</param>
    ''' <returns>Struttura Allegato Reso, Nothing in casodi errore</returns>
    ''' <remarks>La funzione utilizza una connessione DB precedentemente aperta, e non utilizza le transazioni</remarks>
    Public Function RecuperaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As AllegatoReso
        Try
            Dim Risultato As New AllegatoReso
            Dim SQLStr As String = "SELECT * FROM dt_resi_head_all WHERE CHIAVE=" & Chiave
            Dim DBRead As OdbcDataReader
            Dim DBCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(SQLStr, DBdata)
            Else
                DBCmd = New OdbcCommand(SQLStr, DBdata, DBdataTran)
            End If
            DBRead = DBCmd.ExecuteReader()

            ' With several rows the last one read wins. With no row, the unfilled AllegatoReso
            ' created above is returned rather than Nothing, so callers can't use Nothing to
            ' detect a missing key. Unlike RecuperaAllegati there is no DITTA filter.
            While DBRead.Read()
                ' If filling fails this returns Nothing, which replaces the previous result.
                Risultato = Me.RiempiStrutturaAllegatoReso(DBRead)
            End While
            DBRead.Close()

            Return Risultato
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione per recuperare le informazioni di un Allegato Reso a partire dalla sua chiave tabella
    ''' </summary>
    ''' <param name="ChiaveReso">Chiave dell'Allegato Reso da leggere</param>
    ''' <param name="TipoDocumento">Tipo del documento dell'Allegato Reso da leggere</param>
    ''' <returns>Elenco di Struttura Allegato Reso, Nothing in casodi errore</returns>
    ''' <remarks>La funzione si collega autonomamente al DB</remarks>
    Public Function RecuperaAllegati(ByVal ChiaveReso As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Dim DBData = New OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            Dim Risultato As ArrayList = RecuperaAllegati(DBData, ChiaveReso, TipoDocumento)
            DBData.Close()

            Return Risultato
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Funzione per recuperare le informazioni di un Allegato Reso a partire dalla sua chiave tabella
    ''' </summary>
    ''' <param name="DBdata">Oggetto di connessione al DB dati</param>
    ''' <param name="ChiaveReso">Chiave dell'Allegato Reso da leggere</param>
    ''' <param name="TipoDocumento">Tipo del documento dell'Allegato Reso da leggere</param>
    ''' <returns>Elenco di Struttura Allegato Reso, Nothing in casodi errore</returns>
    ''' <remarks>La funzione utilizza una connessione DB precedentemente aperta, e non utilizza le transazioni</remarks>
    Public Function RecuperaAllegati(ByRef DBdata As OdbcConnection, ByVal ChiaveReso As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Return RecuperaAllegati(DBdata, Nothing, ChiaveReso, TipoDocumento)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione per recuperare le informazioni di un Allegato Reso a partire dalla sua chiave tabella
    ''' </summary>
    ''' <param name="DBdata">Oggetto di connessione al DB dati</param>
    ''' <param name="DBdataTran">Transazione del DB Dati in cui eseguire le query</param>
    ''' <param name="ChiaveReso">Chiave dell'Allegato Reso da leggere</param>
    ''' <param name="TipoDocumento">Tipo del documento dell'Allegato Reso da leggere</param>
    ''' <returns>Elenco di Struttura Allegato Reso, Nothing in casodi errore</returns>
    ''' <remarks>La funzione utilizza una connessione DB precedentemente aperta, e non utilizza le transazioni</remarks>
    Public Function RecuperaAllegati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveReso As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Dim Risultato As New ArrayList
            Dim SQLStr As String = "SELECT * FROM dt_resi_head_all WHERE DITTA='" & Me.Login.Azienda & "' AND CHIAVERESO=" & ChiaveReso
            ' Nothing and "" both mean no type filter. The type goes in as an ODBC positional "?"
            ' parameter, so the parameter added below must match the marker's position. The name
            ' given to AddWithValue is not used for binding.
            If (If(TipoDocumento, "")) <> "" Then
                SQLStr = SQLStr & " AND TIPODOCUMENTO=?"
            End If
            Dim DBRead As OdbcDataReader
            Dim DBCmd As OdbcCommand
            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(SQLStr, DBdata)
            Else
                DBCmd = New OdbcCommand(SQLStr, DBdata, DBdataTran)
            End If
            If (If(TipoDocumento, "")) <> "" Then
                DBCmd.Parameters.AddWithValue("TIPODOCUMENTO", TipoDocumento)
            End If
            DBRead = DBCmd.ExecuteReader()

            While DBRead.Read()
                ' A row that fails to convert is added as Nothing, so the list can hold Nothing
                ' entries.
                Risultato.Add(Me.RiempiStrutturaAllegatoReso(DBRead))
            End While
            DBRead.Close()

            Return Risultato
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connections to the company database and the archive, each with a transaction,
    ''' and commits both only if every step of the overload below succeeds. Returns True on success,
    ''' or False after rollback and logging.
    ''' </summary>
    Public Function InserisciAllegato(ByVal ChiaveReso As Integer, ByVal DescrizioneAllegato As String, _
                                      ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, _
                                      ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        Dim DBdata = New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio = New Odbc.OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBArchivio.ConnectionString = Me.Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not Me.InserisciAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, ChiaveReso, DescrizioneAllegato, _
                                        NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo) Then
                Throw New Exception("er_InserisciAllegato")
            End If

            ' The company data is committed first, then the archive. They are separate
            ' transactions on separate connections, so once the first commit succeeds a failure on
            ' the second cannot undo it.
            DBdataTran.Commit()
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()
            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            ' Each transaction is rolled back on its own. Either may be Nothing if its connection
            ' never opened.
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Checks the return header, saves the file in the archive, sets its search filters and adds
    ''' the link row, in that order, since each step needs the one before it. It never commits or
    ''' rolls back: on False the caller must roll back both transactions.
    ''' </summary>
    Public Function InserisciAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                      ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, _
                                      ByVal ChiaveReso As Integer, ByVal DescrizioneAllegato As String, _
                                      ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, _
                                      ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        Try
            Dim DatiReso As TestataReso = RecuperaTestataReso(DBdata, DBdataTran, ChiaveReso)

            ' A header key of zero or less means the return was not found, and nothing is
            ' archived.
            If DatiReso.Chiave <= 0 Then
                Throw New Exception("er_TestataReso_" & ChiaveReso)
            End If

            Dim DocLib As FunzioniDocumentale = New FunzioniDocumentale(Login)

            Dim TmpOriginalFile As String = OriginalUploadedFile
            If TmpOriginalFile Is Nothing Then TmpOriginalFile = ""
            ' The extension runs from the last dot to the end, so "C:\Temp\foto.jpg" gives ".jpg".
            ' A name with no dot after the last backslash, including Nothing turned into "" above,
            ' gets an empty extension.
            Dim FileExtension As String = If(TmpOriginalFile.LastIndexOf(".") > TmpOriginalFile.LastIndexOf("\"), TmpOriginalFile.Substring(TmpOriginalFile.LastIndexOf("."), TmpOriginalFile.Length - TmpOriginalFile.LastIndexOf(".")), "")
            ' With no backslash LastIndexOf gives -1, so the +1 starts at 0 and the whole string
            ' is kept. "foto.jpg" stays "foto.jpg", and "C:\Temp\foto.jpg" becomes "foto.jpg".
            Dim FileNameWEx As String = TmpOriginalFile.ToString.Substring(TmpOriginalFile.LastIndexOf("\") + 1)
            ' FileTemporaneo arrives in the form Utility.DecryptData reads. Only the decrypted
            ' value reaches SalvaFile.
            Dim TmpFileImmagine As String = Utility.DecryptData(FileTemporaneo)

            Dim thisDescription = "Allegato Reso Commerciale"
            ' The default text only goes to the archive. InserisciRigaAllegato below still
            ' receives the original DescrizioneAllegato, which may be empty or Nothing.
            If (If(DescrizioneAllegato, "")).Trim <> "" Then
                thisDescription = DescrizioneAllegato
            End If

            'Inserimento su gestione documentale
            Dim IdentificativoArchivio As Long
            IdentificativoArchivio = DocLib.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, FileNameWEx, TmpFileImmagine, 0, _
                                                      thisDescription, If(TipoDocumento, ""), NumeroDocumento, _
                                                      "RESO", ChiaveReso, Login.Utente, 0, _
                                                      FileExtension.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, DatiReso.Cliente, 0)
            ' An archive identifier of 0 means SalvaFile failed.
            If IdentificativoArchivio = 0 Then
                Throw New Exception("er_SalvaFile")
            End If

            If Not DocLib.SettaFiltriRicercaDocumento(DBdata, DBdataTran, IdentificativoArchivio, DatiReso.Cliente, "", 0, "", "", "", "", "", "", "", "", "", "", 0, "", 0D, Nothing) Then
                Throw New Exception("er_SettaFiltriRicercaDocumento")
            End If

            ' The link row stores the archive identifier as CODICEDOCUMENTO. A result of 0 or less
            ' is failure.
            If Me.InserisciRigaAllegato(DBdata, DBdataTran, ChiaveReso, IdentificativoArchivio, DescrizioneAllegato, TipoDocumento) <= 0 Then
                Throw New Exception("er_inserisciallegato")
            End If

            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds a row to dt_resi_head_all linking the return to an archive document. Returns the new
    ''' CHIAVE, or -1 on error; callers treat any value of 0 or less as failure.
    ''' </summary>
    Public Function InserisciRigaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                          ByVal ChiaveReso As Integer, ByVal CodiceDocumento As Integer, _
                                          ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String) As Integer
        Try
            Dim SQLStr As String
            Dim DBCmd As OdbcCommand
            Dim AreaTmp As String
            Dim NewKey = 1

            'Calcolo chiavi di tabella
            SQLStr = "SELECT MAX(CHIAVE) FROM dt_resi_head_all"
            DBCmd = New OdbcCommand(SQLStr, DBdata, DBdataTran)
            AreaTmp = (DBCmd.ExecuteScalar) & ""
            If AreaTmp.Trim <> "" Then
                NewKey = Integer.Parse(AreaTmp) + 1
            End If

            SQLStr = "INSERT INTO dt_resi_head_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVERESO,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            SQLStr = SQLStr & " VALUES(0,'','',"
            SQLStr = SQLStr & "CURRENT_TIMESTAMP,'" & Me.Login.Utente & "','" & Me.Login.ApplicazioneDelTab & "',"
            SQLStr = SQLStr & "'" & Me.Login.Azienda & "','',"
            SQLStr = SQLStr & NewKey & ","
            SQLStr = SQLStr & ChiaveReso & ","
            SQLStr = SQLStr & CodiceDocumento & ","
            SQLStr = SQLStr & "'" & Me.Utility.ValidateString(DescrizioneAllegato, TelnoVan.TelnoVan.MatchType.Intero) & "',"
            SQLStr = SQLStr & "'" & Me.Utility.ValidateString(TipoDocumento, TelnoVan.TelnoVan.MatchType.Intero) & "')"
            DBCmd = New OdbcCommand(SQLStr, DBdata, DBdataTran)
            If DBCmd.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_inseriscirigaallegato")
            End If

            Return NewKey

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        End Try
    End Function


End Class
End Namespace
