' Keeps per-user draft notes in tm_reclami_note keyed by complaint key and header key, writes the
' VISETICHCLIE flag and the COMMENTO/NOTAMAGAZZINO fields of dt_reclami, and reads rows of
' dt_reclami_ddtfor into DDTRientroReclamo objects. Most operations come as layered overloads. The
' outermost opens a connection on Login.DBAziendaString, and for the writers also a transaction. A
' middle overload supplies a Nothing transaction, and the innermost runs the SQL on whatever
' connection and transaction it is given. The innermost overloads neither commit nor close, so a
' caller holding a transaction can chain several of them atomically. Errors are logged through
' Utility.LogRecord and reported as False or Nothing rather than rethrown, and the SQL depends on
' the shared Login.Utente, Login.Azienda and UsaDittaNuovo.
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports System.Math
Imports System.Collections.Generic
Imports PWKernel.FunzioniReclami.TipoRicercheAvanzateReclami
Imports PWKernel.DB_Utility
Imports Ionic.Zip
Imports TelnoVan.Extensions
Imports Siberix.ReportWriter
Imports System.Security.Cryptography


Partial Public Class FunzioniReclami

    ''' <summary>
    ''' Funzione che aggiorna il campo "VISETICHCLIE" sulla scheda reclamo.
    ''' Il campo dovrà contenere il 1 o il 2 in base alla scelta dell'utente. Di default è a 0.
    ''' </summary>
    ''' <remarks>
    ''' Questa funzione se utilizzata esternamente dovrebbe usare questa firma..
    ''' </remarks>
    Public Function ImpostaVisEtichClie(ByVal KReclamo As Integer, ByVal Visibile As Boolean) As Boolean
        ' This wrapper opens a connection on Login.DBAziendaString, begins a transaction and
        ' delegates to the overload that takes both, committing only when that overload reports
        ' success. A False result is turned into an exception so that the single Catch logs, rolls
        ' back and closes. The inner overload has already logged its own failure, so one error
        ' produces two log records.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' Throwing here instead of returning False reuses the rollback path in the Catch; the
            ' message only carries the complaint key for the log.
            If ImpostaVisEtichClie(DBdata, DBdataTran, KReclamo, Visibile) = False Then
                Throw New Exception("er_ImpostaVisEtichClie_" & KReclamo)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ' DBdataTran is still Nothing when Open or BeginTransaction failed, so the rollback is
            ' skipped in that case and only the close check runs.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets VISETICHCLIE on the dt_reclami row whose CHIAVE is KReclamo, inside the caller's
    ''' connection and transaction. It never commits or rolls back; that stays with the caller.
    ''' </summary>
    Public Function ImpostaVisEtichClie(ByRef DBdata As OdbcConnection _
                                , ByRef DBdataTran As OdbcTransaction _
                                , ByVal KReclamo As Integer _
                                , ByVal Visibile As Boolean _
                                ) As Boolean

        Try

            Dim Filtro As New Specialized.StringCollection
            Filtro.Add("CHIAVE=" & KReclamo)
            ' With UsaDittaNuovo, rows whose DITTA is NULL or empty are shared by every company
            ' and match alongside those of Login.Azienda; without it the key alone selects the
            ' row.
            If UsaDittaNuovo Then Filtro.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateSQL(Login.Azienda) & "')")

            ' The result of Utility.SetFlag must equal exactly 1, so a key that does not exist or
            ' belongs to another company (result 0) counts as failure. The Boolean is turned into
            ' the stored integer by Utility.Convert_BooleanToInt.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_reclami", Utility.Convert_BooleanToInt(Visibile), "VISETICHCLIE", Filtro) <> 1 Then
                Throw New Exception("er_SetFlag_dt_reclami_VISETICHCLIE_" & KReclamo)
            End If

            Return True

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Salva il commento temporaneo per la coppia chiave reclamo/chiave testata, per utente (Gestisce errori)
    ''' </summary>
    Public Function SalvaCommentoTemp(ByVal ChiaveReclamo As Integer, ByVal ChiaveTestata As Integer, ByVal Nota As String, ByVal Data As DateTime) As Boolean
        ' Same open/transaction/commit wrapper as ImpostaVisEtichClie, so the delete, insert or
        ' update below is applied entirely or rolled back.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If SalvaCommentoTemp(DBdata, DBdataTran, ChiaveReclamo, ChiaveTestata, Nota, Data) = False Then
                Throw New Exception("er_SalvaCommentoTemp_" & ChiaveReclamo)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Salva il commento temporaneo per la coppia chiave reclamo/chiave testata, per utente
    ''' </summary>
    Public Function SalvaCommentoTemp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveReclamo As Integer, ByVal ChiaveTestata As Integer, ByVal Nota As String, ByVal Data As DateTime) As Boolean
        ' The note in tm_reclami_note is identified by the triple CHIAVERECLAMO, KTESTATA and
        ' UTENTECREAZIONE = Login.Utente. Each user therefore keeps a separate note per
        ' complaint/header pair, and other users' notes are never touched.
        Try

            ' An empty note means delete: clearing the text removes the user's row rather than
            ' storing a blank one.
            If Nota.IsEmpty() Then
                Dim SqlString As String = String.Format("DELETE FROM tm_reclami_note WHERE CHIAVERECLAMO = {0} AND KTESTATA = {1} AND UTENTECREAZIONE = '{2}'",
                                                 ChiaveReclamo, ChiaveTestata, Utility.ValidateSQL(Login.Utente))
                Dim DBCommand As New OdbcCommand(SqlString, DBdata, DBdataTran)

                ' ExecuteNonQuery returns 0 when no note existed, which still counts as success;
                ' only a negative count raises.
                If DBCommand.ExecuteNonQuery() < 0 Then
                    Throw New Exception("er_ DELETE tm_reclami_note_" & ChiaveReclamo & "_" & ChiaveTestata & "_" & Login.Utente)
                End If
            Else

                'Controllo per effettuare un UPDATE o un nuovo INSERT nella tabella tm_reclami_note
                Dim SqlString As String = String.Format("SELECT DATACREAZIONE FROM tm_reclami_note WHERE CHIAVERECLAMO = {0} AND KTESTATA = {1} AND UTENTECREAZIONE = '{2}'",
                                             ChiaveReclamo, ChiaveTestata, Utility.ValidateSQL(Login.Utente))

                ' DATACREAZIONE is read first to decide between insert and update, and so that an
                ' older save cannot overwrite a newer one.
                Dim DBCommand As New OdbcCommand(SqlString, DBdata, DBdataTran)
                Dim lastDate As Object = DBCommand.ExecuteScalar()

                ' ExecuteScalar returns Nothing when no row matches the triple, so this branch
                ' creates the note.
                If lastDate Is Nothing Then
                    ' DITTA gets Login.Azienda only under UsaDittaNuovo, while DITTAORIGINE always
                    ' records it. The INUSE, USERINUSE and PRGINUSE columns start cleared and
                    ' STATO empty. PWDATA takes the server's CURRENT_TIMESTAMP, but DATACREAZIONE
                    ' takes the caller's Data, and that is the value later saves are compared
                    ' against.
                    SqlString = String.Format("INSERT INTO tm_reclami_note (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVERECLAMO, NOTA, DATACREAZIONE, UTENTECREAZIONE, DITTAORIGINE, KTESTATA) " &
                                              "VALUES(0, '', '', CURRENT_TIMESTAMP, '{0}', '{1}', '{2}', '', {3}, '{4}', '{5}', '{6}', '{7}', {8}); ",
                                              Utility.ValidateSQL(Login.Utente), Utility.ValidateSQL(Login.ApplicazioneDelTab), If(UsaDittaNuovo, Utility.ValidateSQL(Login.Azienda), ""), ChiaveReclamo,
                                              Utility.ValidateSQL(Nota), Data.ToSQLDateTime(), Utility.ValidateSQL(Login.Utente), Utility.ValidateSQL(Login.Azienda), ChiaveTestata)

                    DBCommand.CommandText = SqlString

                    If DBCommand.ExecuteNonQuery() <> 1 Then
                        Throw New Exception("er_INSERT tm_reclami_note_" & ChiaveReclamo & "_" & ChiaveTestata & "_" & Login.Utente)
                    End If

                ElseIf CDate(lastDate) < Data Then
                    ' Reached only when the incoming Data is strictly later than the stored one.
                    ' With 10:05 stored, a save stamped 10:07 rewrites NOTA and DATACREAZIONE. A
                    ' save stamped 10:05 or 10:03 changes nothing, and the function still returns
                    ' True.
                    SqlString = String.Format("UPDATE tm_reclami_note SET NOTA = '{0}', DATACREAZIONE = '{1}' " &
                                              "WHERE CHIAVERECLAMO = {2} AND KTESTATA = {3} AND UTENTECREAZIONE = '{4}'",
                                              Utility.ValidateSQL(Nota), Data.ToSQLDateTime(), ChiaveReclamo, ChiaveTestata, Utility.ValidateSQL(Login.Utente))

                    DBCommand.CommandText = SqlString

                    ' Exactly one row must change. More than one row for the same triple makes the
                    ' count differ from 1, and the wrapper rolls the whole save back.
                    If DBCommand.ExecuteNonQuery() <> 1 Then
                        Throw New Exception("er_UPDATE tm_reclami_note_" & ChiaveReclamo & "_" & ChiaveTestata & "_" & Login.Utente)
                    End If
                End If
            End If

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Aggiornamento note dei reclami (commento dal client e a cui rispondiamo la nota originale)
    ''' </summary>
    Public Function ModificaNote(ByVal ChiaveReclamo As Integer, ByVal Commento As String, ByVal NotaMagazzino As String) As Boolean
        ' Runs the ModificaNote update in its own transaction, committing only when exactly one
        ' row was changed.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If ModificaNote(DBdata, DBdataTran, ChiaveReclamo, Commento, NotaMagazzino) = False Then
                Throw New Exception("er_SalvaCommentoTemp_" & ChiaveReclamo)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Aggiornamento note dei reclami (commento dal client e a cui rispondiamo la nota originale)
    ''' </summary>
    Public Function ModificaNote(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveReclamo As Integer, ByVal Commento As String, ByVal NotaMagazzino As String) As Boolean
        ' Overwrites COMMENTO and NOTAMAGAZZINO of the dt_reclami row with CHIAVE = ChiaveReclamo
        ' in one statement. It also stamps PWDATA, PWUTENTE and PWPROGRAMMA with the server time,
        ' the current user and Login.ApplicazioneDelTab. Both text fields are always written, so a
        ' caller changing only one must pass the current value of the other.
        Try

            Dim SqlString As String

            ' No DITTA filter is added here, unlike ImpostaVisEtichClie: the key alone selects the
            ' row.
            SqlString = String.Format("UPDATE dt_reclami SET PWDATA=CURRENT_TIMESTAMP, PWUTENTE='{0}', PWPROGRAMMA='{1}', COMMENTO = '{2}', NOTAMAGAZZINO = '{3}' WHERE CHIAVE = {4}",
                                      Utility.ValidateSQL(Login.Utente), Utility.ValidateSQL(Login.ApplicazioneDelTab), Utility.ValidateSQL(Commento), Utility.ValidateSQL(NotaMagazzino), ChiaveReclamo)

            Dim DBCommand As New OdbcCommand(SqlString, DBdata, DBdataTran)

            ' Fails unless exactly one row is updated, for example when ChiaveReclamo does not
            ' exist.
            If DBCommand.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_ModificaNote_" & ChiaveReclamo)
            End If

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Trova l'ultimo commento inserito in almeno un reclamo per la coppia chiave reclamo/chiave testata, per utente (Gestisce errori)
    ''' </summary>
    Public Function RecuperaCommentoTemp(ByVal ChiaveReclamo As Integer, ByVal ChiaveTestata As Integer) As String
        ' The read path is wrapped in a transaction like the writers; the commit only ends it,
        ' since the inner overload changes nothing.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim Value As String = RecuperaCommentoTemp(DBdata, DBdataTran, ChiaveReclamo, ChiaveTestata)

            DBdataTran.Commit()
            DBdata.Close()
            Return Value

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            ' Any failure yields Nothing, which is also what a NULL NOTA produces.
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Trova l'ultimo commento inserito in almeno un reclamo per la coppia chiave reclamo/chiave testata, per utente
    ''' </summary>
    Public Function RecuperaCommentoTemp(ByVal DBdata As OdbcConnection _
                                            , ByVal ChiaveReclamo As Integer _
                                            , ByVal ChiaveTestata As Integer) As String
        ' For callers holding an open connection but no transaction: a Nothing transaction is
        ' handed to the full overload, which builds its command with it. The connection is left
        ' open.
        Try
            Dim DbDataTran As Odbc.OdbcTransaction = Nothing
            Dim Value As String = RecuperaCommentoTemp(DBdata, DbDataTran, ChiaveReclamo, ChiaveTestata)

            Return Value

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Trova l'ultimo commento inserito in almeno un reclamo per la coppia chiave reclamo/chiave testata, per utente
    ''' </summary>
    Public Function RecuperaCommentoTemp(ByRef DBdata As OdbcConnection _
                                            , ByRef DBdataTran As OdbcTransaction _
                                            , ByVal ChiaveReclamo As Integer _
                                            , ByVal ChiaveTestata As Integer) As String
        Try


            ' Matches the same CHIAVERECLAMO/KTESTATA/current-user triple that SalvaCommentoTemp
            ' writes, so each user reads back only their own note.
            Dim SqlString As String = String.Format("SELECT NOTA FROM tm_reclami_note WHERE CHIAVERECLAMO = {0} AND KTESTATA = {1} AND UTENTECREAZIONE = '{2}'",
                                                 ChiaveReclamo, ChiaveTestata, Utility.ValidateSQL(Login.Utente))

            Dim DBCommand As New OdbcCommand(SqlString, DBdata, DBdataTran)

            ' ExecuteScalar gives the first column of the first row; DBNull marks a row that
            ' exists with a NULL NOTA.
            Dim Val As Object = DBCommand.ExecuteScalar()

            ' A NULL NOTA maps to Nothing. Any other value, including the Nothing that
            ' ExecuteScalar returns when no row exists, goes through CStr.
            If Val Is DBNull.Value Then
                Return Nothing
            Else
                Return CStr(Val)
            End If


        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Elimina il commento temporaneo prelevandolo dalla tabella (Gestisce errori)
    ''' </summary>
    Public Function EliminaCommentoTemp(ByVal ChiaveReclamo As Integer, ByVal ChiaveTestata As Integer) As Boolean
        ' Same transaction wrapper; the delete is committed only when the inner overload returns
        ' True.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If EliminaCommentoTemp(DBdata, DBdataTran, ChiaveReclamo, ChiaveTestata) = False Then
                Throw New Exception("er_EliminaCommentoTemp" & ChiaveReclamo & "_" & ChiaveTestata & "_" & Login.Utente)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina il commento temporaneo prelevandolo dalla tabella
    ''' </summary>
    Public Function EliminaCommentoTemp(ByRef DBdata As OdbcConnection _
                                            , ByRef DBdataTran As OdbcTransaction _
                                            , ByVal ChiaveReclamo As Integer _
                                            , ByVal ChiaveTestata As Integer) As Boolean
        ' Removes the current user's note for the pair with the same statement SalvaCommentoTemp
        ' issues for an empty note, so either method clears it.
        Try
            Dim SqlString As String = String.Format("DELETE FROM tm_reclami_note WHERE CHIAVERECLAMO = {0} AND KTESTATA = {1} AND UTENTECREAZIONE = '{2}'",
                                   ChiaveReclamo, ChiaveTestata, Utility.ValidateSQL(Login.Utente))

            Dim DBCommand As New OdbcCommand(SqlString, DBdata, DBdataTran)

            ' Deleting zero rows is success, so removing a note that does not exist returns True.
            If DBCommand.ExecuteNonQuery() < 0 Then
                Throw New Exception("er_DELETE tm_reclami_note_" & ChiaveReclamo & "_" & ChiaveTestata & "_" & Login.Utente)
            End If

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the row the enumerator currently points at onto a DDTRientroReclamo, so MoveNext must
    ''' already have returned True. Every column is converted with CInt, CStr or CDec, and a NULL in
    ''' any of them makes the conversion throw. The method then logs and returns Nothing for that
    ''' row. DATADDT and DATARIC are read as integers, not as dates.
    ''' </summary>
    Public Function RiempiStrutturaDDTRientroReclamo(ByVal RigheDati As IEnumerator(Of DataRow)) As DDTRientroReclamo
        Try
            Dim UnDDTRientroReclamo = New DDTRientroReclamo With {
                .Chiave = CInt(RigheDati.Current("CHIAVE")),
                .ChiaveReclamo = CInt(RigheDati.Current("CHIAVERECLAMO")),
                .ChiaveDDT = CInt(RigheDati.Current("CHIAVEDDT")),
                .ChiaveRigaDDT = CInt(RigheDati.Current("CHIAVERIGADDT")),
                .NumeroDDT = CStr(RigheDati.Current("NUMERODDT")),
                .DataDDT = CInt(RigheDati.Current("DATADDT")),
                .CausaleDDt = CStr(RigheDati.Current("CAUSALE")),
                .MagaDestDDt = CStr(RigheDati.Current("MAGAZZINO")),
                .Lotto = CStr(RigheDati.Current("LOTTO")),
                .QtaRicevuta = CDec(RigheDati.Current("QTA")), 'ho messo "RICEVUTO" siccome così nome in Giacenza alla ricezione
                .ColliRicevuti = CInt(RigheDati.Current("COLLI")),
                .NotaRicezione = CStr(RigheDati.Current("NOTA")),
                .DataRicezione = CInt(RigheDati.Current("DATARIC")),
                .UserRicezione = CStr(RigheDati.Current("USERRIC")),
                .DittaOrigine = CStr(RigheDati.Current("DITTAORIGINE"))
            }
            Return UnDDTRientroReclamo

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one record by CHIAVE on its own connection without a transaction; the Finally closes
    ''' the connection also when the lookup fails.
    ''' </summary>
    Public Function RecuperaDDTRientroReclamo(ByVal Chiave As Integer) As DDTRientroReclamo
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing
            Dim ToReturn = RecuperaDDTRientroReclamo(DBdata, DBdataTran, Chiave)

            DBdata.Close()
            Return ToReturn

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> Data.ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves it open for further
    ''' calls.
    ''' </summary>
    Public Function RecuperaDDTRientroReclamo(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As DDTRientroReclamo
        Try

            Dim DBdataTran As OdbcTransaction = Nothing

            Return RecuperaDDTRientroReclamo(DBdata, DBdataTran, Chiave)

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Loads the dt_reclami_ddtfor row with the given CHIAVE whose STATO is NULL or empty, adding
    ''' the shared DITTA filter under UsaDittaNuovo.
    ''' </summary>
    Public Function RecuperaDDTRientroReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As DDTRientroReclamo
        Try
            Dim DBCommand As OdbcCommand = Nothing
            ' Starts as a blank instance, so a key with no matching row, or whose row has a
            ' non-empty STATO, returns this empty object rather than Nothing. Nothing comes from
            ' an error or from a row that failed conversion.
            Dim UnDDTRientroReclamo As New DDTRientroReclamo


            Dim SqlString As String = "SELECT * FROM dt_reclami_ddtfor WHERE (STATO IS NULL OR STATO='')"
            If UsaDittaNuovo Then
                SqlString = SqlString & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateSQL(Login.Azienda) & "')"
            End If

            SqlString = SqlString & " AND CHIAVE=" & Chiave
            ' The command is built with or without the transaction depending on whether the caller
            ' supplied one, so this method serves all three overloads.
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(SqlString, DBdata)
            Else
                DBCommand = New OdbcCommand(SqlString, DBdata, DBdataTran)
            End If

            Dim DBDataadapter As New OdbcDataAdapter(DBCommand)
            Dim DBdataSet As New DataTable
            DBDataadapter.Fill(DBdataSet)

            ' When several rows match, each one overwrites the previous result and the last row in
            ' the table's order is returned.
            Dim RigheDati As IEnumerator = DBdataSet.Rows.GetEnumerator()
            Do While (RigheDati.MoveNext())
                UnDDTRientroReclamo = RiempiStrutturaDDTRientroReclamo(RigheDati)
            Loop

            Return UnDDTRientroReclamo

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Lists the open dt_reclami_ddtfor rows whose CHIAVEDDT equals ChiaveDDTFor, optionally
    ''' leaving out one complaint. It opens and closes its own connection, and the Finally covers
    ''' the failure path.
    ''' </summary>
    Public Function RecuperaListaDDTRientriReclamiDaDDTFor(ByVal ChiaveDDTFor As Integer, Optional ByVal KReclamoEsclusa As Integer = 0) As ArrayList

        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing
            Dim ToReturn = RecuperaListaDDTRientriReclamiDaDDTFor(DBdata, DBdataTran, ChiaveDDTFor, KReclamoEsclusa)

            DBdata.Close()
            Return ToReturn

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> Data.ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's open connection with a Nothing transaction and leaves the connection open.
    ''' </summary>
    Public Function RecuperaListaDDTRientriReclamiDaDDTFor(ByRef DBdata As Odbc.OdbcConnection _
                               , ByVal ChiaveDDTFor As Integer _
                               , Optional ByVal KReclamoEsclusa As Integer = 0 _
                               ) As ArrayList

        Try

            Dim DBdataTran As OdbcTransaction = Nothing

            Return RecuperaListaDDTRientriReclamiDaDDTFor(DBdata, DBdataTran, ChiaveDDTFor, KReclamoEsclusa)

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' The result is an ArrayList of DDTRientroReclamo. An empty list means no row matched; Nothing
    ''' means the query itself failed.
    ''' </summary>
    Public Function RecuperaListaDDTRientriReclamiDaDDTFor(ByRef DBdata As Odbc.OdbcConnection _
                               , ByRef DBdataTran As Odbc.OdbcTransaction _
                               , ByVal ChiaveDDTFor As Integer _
                               , Optional ByVal KReclamoEsclusa As Integer = 0 _
                               ) As ArrayList

        Try

            Dim DBCommand As Odbc.OdbcCommand = Nothing

            Dim LstDDTRientriR As New ArrayList


            Dim SqlString As String = "SELECT * FROM dt_reclami_ddtfor WHERE (STATO IS NULL OR STATO='') "
            If UsaDittaNuovo Then
                SqlString = SqlString & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateSQL(Login.Azienda) & "')"
            End If
            SqlString = SqlString & " AND CHIAVEDDT=" & ChiaveDDTFor
            ' KReclamoEsclusa of 0 (the default) or less disables the exclusion. A value of 15
            ' appends CHIAVERECLAMO<>15, so rows of complaint 15 are left out.
            If KReclamoEsclusa > 0 Then
                SqlString = SqlString & " AND CHIAVERECLAMO<>" & KReclamoEsclusa
            End If

            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(SqlString, DBdata)
            Else
                DBCommand = New OdbcCommand(SqlString, DBdata, DBdataTran)
            End If

            Dim DBDataadapter As New OdbcDataAdapter(DBCommand)
            Dim DBdataSet As New DataTable
            DBDataadapter.Fill(DBdataSet)


            Dim RigheDati As IEnumerator = DBdataSet.Rows.GetEnumerator()

            Do While (RigheDati.MoveNext())
                ' A row whose conversion fails still adds an element, Nothing, so code iterating
                ' the list may meet Nothing entries.
                LstDDTRientriR.Add(
                    RiempiStrutturaDDTRientroReclamo(RigheDati)
                )
            Loop

            Return LstDDTRientriR

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Works like RecuperaListaDDTRientriReclamiDaDDTFor, but selects by the single document line
    ''' CHIAVERIGADDT on its own connection.
    ''' </summary>
    Public Function RecuperaListaDDTRientriReclamiDaChiaveRigaDDTFor(ByVal ChiaveRigaDDTFor As Integer, Optional ByVal KReclamoEsclusa As Integer = 0) As ArrayList
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing
            Dim ToReturn = RecuperaListaDDTRientriReclamiDaChiaveRigaDDTFor(DBdata, DBdataTran, ChiaveRigaDDTFor, KReclamoEsclusa)

            DBdata.Close()
            Return ToReturn

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> Data.ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's open connection with a Nothing transaction and leaves the connection open.
    ''' </summary>
    Public Function RecuperaListaDDTRientriReclamiDaChiaveRigaDDTFor(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRigaDDTFor As Integer, Optional ByVal KReclamoEsclusa As Integer = 0) As ArrayList

        Try
            Dim DBdataTran As OdbcTransaction = Nothing

            Return RecuperaListaDDTRientriReclamiDaChiaveRigaDDTFor(DBdata, DBdataTran, ChiaveRigaDDTFor, KReclamoEsclusa)

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try

    End Function

    Public Function RecuperaListaDDTRientriReclamiDaChiaveRigaDDTFor(ByRef DBdata As Odbc.OdbcConnection _
                                                                     , ByRef DBdataTran As Odbc.OdbcTransaction _
                                                                     , ByVal ChiaveRigaDDTFor As Integer _
                                                                     , Optional ByVal KReclamoEsclusa As Integer = 0 _
                                                                     ) As ArrayList

        Try

            Dim DBCommand As Odbc.OdbcCommand = Nothing
            Dim LstDDTRientriR As New ArrayList


            Dim SqlString As String = "SELECT * FROM dt_reclami_ddtfor WHERE (STATO IS NULL OR STATO='') "
            If UsaDittaNuovo Then
                SqlString = SqlString & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateSQL(Login.Azienda) & "')"
            End If

            ' Filtering on CHIAVERIGADDT finds rows tied to one line of the document, where the
            ' CHIAVEDDT variant returns every line of the whole document.
            SqlString = SqlString & " AND CHIAVERIGADDT=" & ChiaveRigaDDTFor
            If KReclamoEsclusa > 0 Then
                SqlString = SqlString & " AND CHIAVERECLAMO<>" & KReclamoEsclusa
            End If

            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(SqlString, DBdata)
            Else
                DBCommand = New OdbcCommand(SqlString, DBdata, DBdataTran)
            End If

            Dim DBDataadapter As New OdbcDataAdapter(DBCommand)
            Dim DBdataSet As New DataTable
            DBDataadapter.Fill(DBdataSet)

            Dim RigheDati As IEnumerator = DBdataSet.Rows.GetEnumerator()
            ' Each matching row is converted and appended in table order; as above, a failed
            ' conversion appends Nothing.
            Do While (RigheDati.MoveNext())
                LstDDTRientriR.Add(
                 RiempiStrutturaDDTRientroReclamo(RigheDati)
                )
            Loop

            Return LstDDTRientriR

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Opens its own connection and calls the overload taking a connection, a Nothing transaction
    ''' and KReclamo. The Finally closes the connection on both the success and failure paths.
    ''' </summary>
    Public Function RecuperaListaDDTRientroDaReclamo(ByVal KReclamo As Integer) As ArrayList


        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing
            Dim ToReturn = RecuperaListaDDTRientroDaReclamo(DBdata, DBdataTran, KReclamo)

            DBdata.Close()
            Return ToReturn

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> Data.ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

End Class
