' Reads and writes guest clock-in records in dt_timbr_ospiti and reads guest access-register rows
' from dt_accessi_regospiti, all over ODBC. Most operations come in layered overloads: one opens
' its own connection from Login.DBAziendaString, one takes an open connection, and one also takes
' a transaction and runs the SQL. The outer overloads own the commit, rollback and close. Session
' values from Login (SessionID, Utente, ApplicazioneDelTab, Azienda) stamp every written row and
' scope the lookups. Every method logs a failure through Utility.LogRecord and returns a failure
' value (False, 0 or Nothing) rather than throwing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Collections.Generic
Imports System.IO
Imports PWPasswordManager.PWPasswordManager
Imports System.Web.HttpUtility
Imports PWKernel.FilesUtility

Partial Public Class FunzioniGestioneAccessiHR

    ''' <summary>
    ''' ODBC binds "?" markers by position, not by name, so each caller must add values in exactly
    ''' the order the markers appear in its SQL. A Nothing value is sent as an empty string, so a
    ''' missing Badge or UUID is stored as '' rather than NULL.
    ''' </summary>
    Private Shared Sub AggiungiParametro(ByVal Comando As OdbcCommand, ByVal Valore As Object)
        Comando.Parameters.AddWithValue("?", If(Valore, CObj(String.Empty)))
    End Sub


#Region "TIMBRATURE OSPITI"


    ''' <summary>
    ''' Inserts one guest clock-in row inside the caller's transaction and then reads back the key
    ''' it was given. It neither commits nor rolls back, so the caller must end the transaction to
    ''' release the row lock and make the row visible.
    ''' </summary>
    Public Function InserisciTimbratureOspiti(ByRef DBdata As OdbcConnection,
                                              ByRef DBdataTran As OdbcTransaction,
                                              ByVal Ospite As String,
                                              ByVal DataOra As Date,
                                              ByVal DataOraTimbr As Date,
                                              ByVal Badge As String,
                                              ByVal UUID As String,
                                              ByVal Gruppo As String,
                                              ByVal Zona As String,
                                              ByVal RiepilogoRegoleAccesso As String,
                                              ByVal TipoTimbratura As FunzioniHR.TipoTimbratura) As Boolean
        Try
            ' Without a valid license nothing is written, and the exception takes the logged
            ' failure path below.
            If Login.validLicense = False Then Throw New Exception("er_validLicense")


            Dim sSQL As String
            ' Fixed values are written inline: INUSE 0, PRGINUSE '', PWDATA from the server clock
            ' and STATO ''. The 13 markers are SessionID, Utente, ApplicazioneDelTab and Azienda,
            ' followed by the nine record fields in column order.
            sSQL = "INSERT INTO dt_timbr_ospiti (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,OSPITE,DATAORA,DATAORATIMBR,BADGE,UUID,"
            sSQL += "GRUPPO,ZONA,RIEPILOGOREGOLAACCESSO,TIPOTIMBRATURA"
            sSQL += ") VALUES"
            sSQL += "(0,?,'',CURRENT_TIMESTAMP,?,?,?,'',"
            ' The new key is the highest existing CHIAVE plus one, and 1 when the table is empty
            ' because MAX returns NULL and COALESCE supplies 1. For example, with keys up to 41
            ' the new row gets 42.
            sSQL += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_timbr_ospiti AS NEWK),"
            sSQL += "?,?,?,?,?,?,?,?,?"

            sSQL += ")"
            ' Concurrent inserts take turns: the row with the highest key is updated first, and its
            ' lock is held until the caller's transaction ends.
            Dim LockCommand As New OdbcCommand("UPDATE dt_timbr_ospiti SET INUSE = INUSE WHERE CHIAVE = (SELECT M FROM (SELECT MAX(CHIAVE) AS M FROM dt_timbr_ospiti) AS NEWK)", DBdata, DBdataTran)
            LockCommand.ExecuteNonQuery()
            Dim DbCommand As OdbcCommand
            ' The command is bound to the same transaction as the lock, so the MAX subquery in the
            ' insert runs while this session holds the lock.
            DbCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' USERINUSE receives the session ID, and the key read-back below relies on that column
            ' to find this session's row.
            AggiungiParametro(DbCommand, Login.SessionID)
            AggiungiParametro(DbCommand, Login.Utente)
            AggiungiParametro(DbCommand, Login.ApplicazioneDelTab)
            AggiungiParametro(DbCommand, Login.Azienda)
            AggiungiParametro(DbCommand, Ospite)
            ' Dates are sent as invariant-culture text with a four-digit year, a 24-hour clock and
            ' no fractional seconds. The result does not depend on the server's regional settings,
            ' but milliseconds are dropped.
            AggiungiParametro(DbCommand, DataOra.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
            AggiungiParametro(DbCommand, DataOraTimbr.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
            AggiungiParametro(DbCommand, Badge)
            AggiungiParametro(DbCommand, UUID)
            AggiungiParametro(DbCommand, Gruppo)
            AggiungiParametro(DbCommand, Zona)
            AggiungiParametro(DbCommand, RiepilogoRegoleAccesso)
            ' The enum is stored as its integer value.
            AggiungiParametro(DbCommand, CInt(TipoTimbratura))
            ' Exactly one affected row is required; any other count is treated as a failed insert.
            If DbCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciAnagraficaOspite")

            ' The row just inserted holds the highest key carrying this session's USERINUSE, so
            ' reading that maximum inside the same transaction returns the new key.
            sSQL = "SELECT MAX(CHIAVE) FROM dt_timbr_ospiti WHERE USERINUSE = ?"
            DbCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            AggiungiParametro(DbCommand, Login.SessionID)
            Dim sNewKey As String
            sNewKey = DbCommand.ExecuteScalar
            Dim NewKey As Integer
            ' The result must be non-null, parse as an integer after trimming, and be positive.
            ' Otherwise the query text and session ID are logged as the error.
            If sNewKey Is DBNull.Value OrElse Not Integer.TryParse(Trim(sNewKey), NewKey) OrElse NewKey <= 0 Then Throw New Exception("er_SELECT MAX(CHIAVE) FROM dt_timbr_ospiti WHERE USERINUSE = '" & Login.SessionID & "'")

            Return NewKey

        Catch ex As Exception
            ' No rollback happens here; the caller owns the transaction and decides whether to
            ' undo it.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection and transaction, delegates the update to the transactional
    ''' overload, and commits only when that overload reports success.
    ''' </summary>
    Public Function ModificaTimbratureOspiti(ByVal Chiave As String,
                                              ByVal Ospite As String,
                                              ByVal DataOra As Date,
                                              ByVal DataOraTimbr As Date,
                                              ByVal Badge As String,
                                              ByVal UUID As String,
                                              ByVal Gruppo As String,
                                              ByVal Zona As String,
                                              ByVal RiepilogoRegoleAccesso As String,
                                              ByVal TipoTimbratura As FunzioniHR.TipoTimbratura) As Boolean


        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' A False result from the inner update is turned into an exception so the catch block
            ' rolls back.
            DBDataTran = DBData.BeginTransaction()
            If Not ModificaTimbratureOspiti(DBData, DBDataTran, Chiave,
                                             Ospite,
                                             DataOra,
                                             DataOraTimbr,
                                             Badge,
                                             UUID,
                                             Gruppo,
                                             Zona,
                                             RiepilogoRegoleAccesso,
                                             TipoTimbratura) Then Throw New Exception("er_ModificaTimbratureOspiti")

            ' The commit must come before the close; closing a connection with an open transaction
            ' leaves nothing committed.
            DBDataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            ' The transaction is Nothing when the connection failed to open, and the check
            ' prevents a second exception inside the catch block.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on every path, including when Close in the try block was
            ' skipped by an exception.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try


    End Function

    ''' <summary>
    ''' Uses the caller's open connection but starts and ends its own transaction on it. The
    ''' connection stays open for the caller.
    ''' </summary>
    Public Function ModificaTimbratureOspiti(ByRef DBdata As OdbcConnection, ByVal Chiave As String,
                                             ByVal Ospite As String,
                                             ByVal DataOra As Date,
                                             ByVal DataOraTimbr As Date,
                                             ByVal Badge As String,
                                             ByVal UUID As String,
                                             ByVal Gruppo As String,
                                             ByVal Zona As String,
                                             ByVal RiepilogoRegoleAccesso As String,
                                             ByVal TipoTimbratura As FunzioniHR.TipoTimbratura) As Boolean

        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBDataTran = DBdata.BeginTransaction()
            If Not ModificaTimbratureOspiti(DBdata, DBDataTran, Chiave,
                                             Ospite,
                                             DataOra,
                                             DataOraTimbr,
                                             Badge,
                                             UUID,
                                             Gruppo,
                                             Zona,
                                             RiepilogoRegoleAccesso,
                                             TipoTimbratura) Then Throw New Exception("er_ModificaTimbratureOspiti")

            DBDataTran.Commit()

            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the row identified by Chiave inside the caller's transaction, with no commit or
    ''' rollback here. The 12 markers are Utente, ApplicazioneDelTab, the nine record fields and
    ''' finally Chiave.
    ''' </summary>
    Public Function ModificaTimbratureOspiti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String,
                                             ByVal Ospite As String,
                                             ByVal DataOra As Date,
                                             ByVal DataOraTimbr As Date,
                                             ByVal Badge As String,
                                             ByVal UUID As String,
                                             ByVal Gruppo As String,
                                             ByVal Zona As String,
                                             ByVal RiepilogoRegoleAccesso As String,
                                             ByVal TipoTimbratura As FunzioniHR.TipoTimbratura) As Boolean

        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")


            Dim sSQL As String
            ' DITTA, STATO, USERINUSE and CHIAVE are not changed; only the audit columns and the
            ' record fields are rewritten.
            sSQL = "UPDATE dt_timbr_ospiti SET"
            sSQL = sSQL & " PWDATA=CURRENT_TIMESTAMP,"
            sSQL = sSQL & " PWUTENTE=?,"
            sSQL = sSQL & " PWPROGRAMMA=?,"
            sSQL = sSQL & " OSPITE = ?,"
            sSQL = sSQL & " DATAORA = ?,"
            sSQL = sSQL & " DATAORATIMBR = ?,"
            sSQL = sSQL & " BADGE = ?,"
            sSQL = sSQL & " UUID = ?,"
            sSQL = sSQL & " GRUPPO = ?,"
            sSQL = sSQL & " ZONA = ?,"
            sSQL = sSQL & " RIEPILOGOREGOLAACCESSO = ?,"

            sSQL = sSQL & " TipoTimbratura = ?"
            sSQL = sSQL & " WHERE CHIAVE = ?"

            Dim DbCommand As OdbcCommand
            DbCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            AggiungiParametro(DbCommand, Login.Utente)
            AggiungiParametro(DbCommand, Login.ApplicazioneDelTab)
            AggiungiParametro(DbCommand, Ospite)
            AggiungiParametro(DbCommand, DataOra.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
            AggiungiParametro(DbCommand, DataOraTimbr.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
            AggiungiParametro(DbCommand, Badge)
            AggiungiParametro(DbCommand, UUID)
            AggiungiParametro(DbCommand, Gruppo)
            AggiungiParametro(DbCommand, Zona)
            AggiungiParametro(DbCommand, RiepilogoRegoleAccesso)
            AggiungiParametro(DbCommand, CInt(TipoTimbratura))
            ' Chiave is added last because its marker is in the WHERE clause, after all the SET
            ' markers.
            AggiungiParametro(DbCommand, Chiave)
            ' A key that matches no row gives 0 affected rows and is reported as failure, with the
            ' key appended to the message.
            If DbCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaTimbratureOspiti_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens a connection, reads the row with key Chiave outside any transaction, and closes the
    ''' connection.
    ''' </summary>
    Public Function PrelevaTimbratureOspiti(ByVal Chiave As Integer) As TimbratureOspiti

        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim TimbratureOspiti As TimbratureOspiti
            TimbratureOspiti = PrelevaTimbratureOspiti(DBdata, Nothing, Chiave)

            DBdata.Close()

            Return TimbratureOspiti

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's open connection with no transaction.
    ''' </summary>
    Public Function PrelevaTimbratureOspiti(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As TimbratureOspiti
        Try


            Return PrelevaTimbratureOspiti(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the row whose CHIAVE equals the given key, inside the transaction when one is passed.
    ''' Unlike the date lookup, this query does not filter on DITTA or STATO.
    ''' </summary>
    Public Function PrelevaTimbratureOspiti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As TimbratureOspiti
        Try


            Dim sSQL As String
            ' The integer key is concatenated into the SQL as a quoted literal instead of being
            ' bound as a parameter.
            sSQL = "SELECT * FROM dt_timbr_ospiti WHERE CHIAVE = '" & Chiave & "'"
            Dim ODBCCommand As OdbcCommand = Nothing
            ' A command built with a Nothing transaction is avoided by choosing the two-argument
            ' constructor when no transaction is given.
            If DBdataTran Is Nothing Then
                ODBCCommand = New OdbcCommand(sSQL, DBdata)
            Else
                ODBCCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            Dim da As OdbcDataAdapter
            da = New OdbcDataAdapter(ODBCCommand)
            Dim RigheDati As DataTable
            RigheDati = New DataTable
            da.Fill(RigheDati)

            ' With no matching row, the caller receives this freshly constructed, unfilled
            ' TimbratureOspiti rather than Nothing.
            Dim TimbratureOspiti As New TimbratureOspiti
            Dim enum1 As IEnumerator
            enum1 = RigheDati.Rows.GetEnumerator()
            ' RiempiStrutturaTimbratureOspiti is called with the enumerator positioned on each row
            ' in turn, so when several rows match, the last one wins.
            While enum1.MoveNext()
                TimbratureOspiti = RiempiStrutturaTimbratureOspiti(enum1)
            End While

            Return TimbratureOspiti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection, looks up the guest's clock-in for an exact time and type, and closes the
    ''' connection.
    ''' </summary>
    Public Function RecuperaTimbraturaOspitiDaData(ByVal Ospite As String,
                                            ByVal Data As Date,
                                            ByVal TipoTimbratura As FunzioniHR.TipoTimbratura) As TimbratureOspiti

        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim TimbratureOspiti As TimbratureOspiti
            TimbratureOspiti = RecuperaTimbraturaOspitiDaData(DBdata, Nothing, Ospite, Data, TipoTimbratura)

            DBdata.Close()

            Return TimbratureOspiti

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaTimbraturaOspitiDaData(ByRef DBdata As OdbcConnection, ByVal Ospite As String, ByVal Data As Date,
                                              ByVal TipoTimbratura As FunzioniHR.TipoTimbratura) As TimbratureOspiti

        Try


            Return RecuperaTimbraturaOspitiDaData(DBdata, Nothing, Ospite, Data, TipoTimbratura)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Finds the active record for this company that matches the guest, the exact DATAORA and the
    ''' clock-in type. It returns an unfilled TimbratureOspiti when nothing matches and the last
    ''' matching row when several do.
    ''' </summary>
    Public Function RecuperaTimbraturaOspitiDaData(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Ospite As String, ByVal Data As Date,
                                              ByVal TipoTimbratura As FunzioniHR.TipoTimbratura) As TimbratureOspiti

        Try
            Dim sSQL As String
            ' Rows count for this company when DITTA is empty, NULL or equal to Login.Azienda.
            ' They count as active when STATO is empty or NULL.
            sSQL = "SELECT * FROM dt_timbr_ospiti WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            sSQL = sSQL & " AND DATAORA = ?"
            sSQL = sSQL & " AND OSPITE = ?"
            sSQL = sSQL & " AND TIPOTIMBRATURA = ?"

            Dim ODBCCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ODBCCommand = New OdbcCommand(sSQL, DBdata)
            Else
                ODBCCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            AggiungiParametro(ODBCCommand, Login.Azienda)
            ' The date is formatted exactly as on insert, so a stored value matches only when it
            ' has the same date and time to the second.
            AggiungiParametro(ODBCCommand, Data.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
            AggiungiParametro(ODBCCommand, Ospite)
            AggiungiParametro(ODBCCommand, CInt(TipoTimbratura))
            Dim da As OdbcDataAdapter
            da = New OdbcDataAdapter(ODBCCommand)
            Dim RigheDati As DataTable
            RigheDati = New DataTable
            da.Fill(RigheDati)

            Dim enum1 As IEnumerator
            enum1 = RigheDati.Rows.GetEnumerator()
            If enum1 Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sSQL)

            Dim TimbratureOspiti As New TimbratureOspiti
            ' The enumerator is positioned before the first row; each MoveNext refills the result,
            ' so only the final row survives.
            While enum1.MoveNext()
                TimbratureOspiti = RiempiStrutturaTimbratureOspiti(enum1)
            End While

            Return TimbratureOspiti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and transaction, inserts a clock-in that has a badge but no guest,
    ''' commits, and returns the new key, or 0 on failure.
    ''' </summary>
    Public Function InserisciTimbraturaNoOspite(ByVal Badge As String, ByVal DataOra As Date,
                                          ByVal DataOraTimbr As Date,
                                         ByVal TipoTimbratura As FunzioniHR.TipoTimbratura) As Integer

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' The transaction spans both the key-row lock and the insert, so the lock is held
            ' until the commit below.
            DBdataTran = DBdata.BeginTransaction()
            Dim nNewKey As Integer = InserisciTimbraturaNoOspite(DBdata, DBdataTran, Badge, DataOra,
                                          DataOraTimbr,
                                          TipoTimbratura)

            DBdataTran.Commit()

            DBdata.Close()

            Return nNewKey

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserts a clock-in with only badge, times and type inside the caller's transaction, and
    ''' returns the new key or 0. Like the guest insert, it leaves commit and rollback to the
    ''' caller.
    ''' </summary>
    Public Function InserisciTimbraturaNoOspite(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                              ByVal Badge As String,
                                              ByVal DataOra As Date,
                                              ByVal DataOraTimbr As Date,
                                              ByVal TipoTimbratura As FunzioniHR.TipoTimbratura) As Integer
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")


            Dim sSQL As String
            ' The column list and key rule are the same as in the guest insert. The only
            ' difference is which values are bound and which are written as empty literals.
            sSQL = "INSERT INTO dt_timbr_ospiti (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,OSPITE,DATAORA,DATAORATIMBR,BADGE,UUID,"
            sSQL += "GRUPPO,ZONA,RIEPILOGOREGOLAACCESSO,TIPOTIMBRATURA"
            sSQL += ") VALUES"
            sSQL += "(0,?,'',CURRENT_TIMESTAMP,?,?,?,'',"
            sSQL += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_timbr_ospiti AS NEWK),"
            ' OSPITE is written as an empty string because the row has no guest.
            sSQL += "'',"
            sSQL += "?,"
            sSQL += "?,"
            sSQL += "?,"
            ' UUID, GRUPPO, ZONA and RIEPILOGOREGOLAACCESSO are all stored as empty strings. This
            ' leaves eight markers: four session values, then DATAORA, DATAORATIMBR, BADGE and
            ' TIPOTIMBRATURA.
            sSQL += "'','','','',"
            sSQL += "?"

            sSQL += ")"
            ' Same turn-taking as the guest insert: lock the row with the highest key first.
            Dim LockCommand As New OdbcCommand("UPDATE dt_timbr_ospiti SET INUSE = INUSE WHERE CHIAVE = (SELECT M FROM (SELECT MAX(CHIAVE) AS M FROM dt_timbr_ospiti) AS NEWK)", DBData, DBDataTran)
            LockCommand.ExecuteNonQuery()
            Dim DbCommand As OdbcCommand
            DbCommand = New OdbcCommand(sSQL, DBData, DBDataTran)
            AggiungiParametro(DbCommand, Login.SessionID)
            AggiungiParametro(DbCommand, Login.Utente)
            AggiungiParametro(DbCommand, Login.ApplicazioneDelTab)
            AggiungiParametro(DbCommand, Login.Azienda)
            AggiungiParametro(DbCommand, DataOra.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
            AggiungiParametro(DbCommand, DataOraTimbr.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
            AggiungiParametro(DbCommand, Badge)
            AggiungiParametro(DbCommand, CInt(TipoTimbratura))
            ' The error code is shared with the guest insert, so the log message alone does not
            ' tell which insert failed.
            If DbCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciAnagraficaOspite")

            ' Reads back the new key by session ID, under the same lock and transaction as the
            ' insert.
            sSQL = "SELECT MAX(CHIAVE) FROM dt_timbr_ospiti WHERE USERINUSE = ?"
            DbCommand = New OdbcCommand(sSQL, DBData, DBDataTran)
            AggiungiParametro(DbCommand, Login.SessionID)
            Dim sNewKey As String
            sNewKey = DbCommand.ExecuteScalar
            Dim NewKey As Integer
            If sNewKey Is DBNull.Value OrElse Not Integer.TryParse(Trim(sNewKey), NewKey) OrElse NewKey <= 0 Then Throw New Exception("er_SELECT MAX(CHIAVE) FROM dt_timbr_ospiti WHERE USERINUSE = '" & Login.SessionID & "'")

            Return NewKey

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try

    End Function

#End Region


#Region "REGISTRO ACCESSI OSPITI"

#Region "RIEMPISTRUTTURA"

    ''' <summary>
    ''' Copies the current row of the enumerator into a RegistroAccessiOspiti; the caller must have
    ''' already moved the enumerator onto a row.
    ''' </summary>
    Private Function RiempiStrutturaRegistroOspiti(ByVal RigheDati As System.Collections.IEnumerator) As RegistroAccessiOspiti
        Try

            Dim RegistroAccessiOspiti As RegistroAccessiOspiti = Nothing
            ' Column values are assigned with late binding and implicit conversion to the field
            ' types.
            RegistroAccessiOspiti.Chiave = RigheDati.Current("CHIAVE")
            RegistroAccessiOspiti.CodiceBadge = RigheDati.Current("CODICEBADGE")
            RegistroAccessiOspiti.CodiceOspite = RigheDati.Current("CODICEOSPITE")
            RegistroAccessiOspiti.CodiceDispositivoIngresso = RigheDati.Current("CODICEDISPOSITIVOINGRESSO")
            RegistroAccessiOspiti.CodiceDispositivoUscita = RigheDati.Current("CODICEDISPOSITIVOUSCITA")
            RegistroAccessiOspiti.DataIngresso = RigheDati.Current("DATAINGRESSO")
            ' An exit time is copied only when present; when DATAUSCITA is NULL, DataUscita keeps
            ' the value it had before this assignment.
            If Not RigheDati.Current("DATAUSCITA") Is DBNull.Value Then
                RegistroAccessiOspiti.DataUscita = RigheDati.Current("DATAUSCITA")
            End If
            RegistroAccessiOspiti.CodiceSede = RigheDati.Current("CODICESEDE")

            Return RegistroAccessiOspiti

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Opens a connection, reads the register entry with key Chiave outside any transaction, and
    ''' closes the connection.
    ''' </summary>
    Public Function RecuperaRegistroAccessiOspiti(ByVal Chiave As Integer) As RegistroAccessiOspiti

        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim RegistroAccessiOspiti As RegistroAccessiOspiti
            RegistroAccessiOspiti = RecuperaRegistroAccessiOspiti(DBdata, Nothing, Chiave)

            DBdata.Close()

            Return RegistroAccessiOspiti

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaRegistroAccessiOspiti(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As RegistroAccessiOspiti
        Try


            Return RecuperaRegistroAccessiOspiti(DBdata, Nothing, Chiave)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the active register entry with the given key for the current company, inside the
    ''' transaction when one is passed.
    ''' </summary>
    Public Function RecuperaRegistroAccessiOspiti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As RegistroAccessiOspiti
        Try
            Dim sSQL As String
            ' The company and status filters are the same as in the clock-in date lookup, applied
            ' to dt_accessi_regospiti with CHIAVE bound as the second marker.
            sSQL = "SELECT * FROM dt_accessi_regospiti WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CHIAVE = ?"
            Dim ODBCCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ODBCCommand = New OdbcCommand(sSQL, DBdata)
            Else
                ODBCCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            AggiungiParametro(ODBCCommand, Login.Azienda)
            AggiungiParametro(ODBCCommand, Chiave)
            Dim da As OdbcDataAdapter
            da = New OdbcDataAdapter(ODBCCommand)
            Dim RigheDati As DataTable
            RigheDati = New DataTable
            da.Fill(RigheDati)

            ' The result starts as Nothing, so a key with no active row returns Nothing rather
            ' than an empty record.
            Dim RegistroAccessiOspiti As RegistroAccessiOspiti = Nothing
            Dim enum1 As IEnumerator
            enum1 = RigheDati.Rows.GetEnumerator()
            ' When several rows match, each one overwrites the last, and the final row is
            ' returned.
            While enum1.MoveNext()
                RegistroAccessiOspiti = RiempiStrutturaRegistroOspiti(enum1)
            End While

            Return RegistroAccessiOspiti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection, delegates to the transactional lookup by guest code and entry time with
    ''' no transaction, and closes the connection in every case.
    ''' </summary>
    Public Function RecuperaRegOspitiDaCodiceDataIngresso(ByVal CodiceOspite As String, ByVal DataIngresso As Date) As RegistroAccessiOspiti

        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim RegistroAccessiOspiti As RegistroAccessiOspiti
            RegistroAccessiOspiti = RecuperaRegOspitiDaCodiceDataIngresso(DBdata, Nothing, CodiceOspite, DataIngresso)

            DBdata.Close()

            Return RegistroAccessiOspiti

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's open connection and passes Nothing as the transaction to the lookup by
    ''' guest code and entry time.
    ''' </summary>
    Public Function RecuperaRegOspitiDaCodiceDataIngresso(ByRef DBdata As OdbcConnection, ByVal CodiceOspite As String, ByVal DataIngresso As Date) As RegistroAccessiOspiti

        Try

            Return RecuperaRegOspitiDaCodiceDataIngresso(DBdata, Nothing, CodiceOspite, DataIngresso)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region


End Class
