' Reads, checks, inserts, updates and deletes rows of dt_timbr_regarr_fasce, the time bands that
' CHIAVEREGOLA links to a rounding rule, and gives an entry point for working out where a rule
' applies within a period. Most operations come in layers. An outer overload opens its own
' connection from Login.DBAziendaString, and a transaction for writes. A middle overload reuses a
' caller's connection. An inner overload takes a connection and a transaction and holds the SQL.
' Failures are logged with Utility.LogRecord and returned as Nothing, False or stResult.errore
' rather than thrown. The write methods do not test for overlaps; that is done separately by
' ControllaSovrapposizioniFasceRegArr.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.Extensions
Imports TelnoVan.TelnoVan
Imports TelnoVan.PWDateTime
Imports TelnoVan.TelnoVan.MatchType
Imports TelnoVan.TelnoVan.stResult
Imports TelnoVan.TelnoVan.Periodo
Imports FileManager
Imports System.Web.HttpUtility
Imports OfficeOpenXml
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Siberix.ReportWriter

Partial Public Class FunzioniHR

    '=== FASCE ORARIE APPLICAZIONE REGOLE DI ARROTONDAMENTO ===

    '--- Funzioni per gestire regole applicazione regole di arrotondamento --- 

    Public Function RecuperaFasciaOrariaRegArr(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As FasciaOrariaRegArr
        ' Looks up a single band by key, with no company or status filter. When no row matches,
        ' the caller gets an empty FasciaOrariaRegArr rather than Nothing, so Nothing signals only
        ' a query or mapping failure.
        Try
            Dim SQLRegola As String = "SELECT * FROM dt_timbr_regarr_fasce WHERE CHIAVE = " & Chiave
            Dim DrRegola As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQLRegola)
            If DrRegola Is Nothing Then Throw New Exception("er_GetIEnumerator " & SQLRegola)

            Dim ObjRet As New FasciaOrariaRegArr
            ' Only the first returned row is mapped, since CHIAVE is used as the band's
            ' identifier.
            If DrRegola.MoveNext Then
                ObjRet = RiempiStrutturaFasciaOrariaRegArr(DrRegola)
            End If

            Return ObjRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection and delegates to the inner overload with no transaction. The
    ''' Finally block closes the connection on every path, and a Nothing from the inner call is
    ''' turned into an exception so it is logged here with the rule key.
    ''' </summary>
    Public Function RecuperaListaFasceOrariaRegArr(ByVal ChiaveRegArr As Integer, ByVal FiltraStato As Boolean) As List(Of FasciaOrariaRegArr)
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim aRet As List(Of FasciaOrariaRegArr) = RecuperaListaFasceOrariaRegArr(DBData, Nothing, ChiaveRegArr, FiltraStato)
            If aRet Is Nothing Then Throw New Exception("er_RecuperaListaFasceOrariaRegArr_" & ChiaveRegArr)

            DBData.Close()
            Return aRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reuses a connection the caller already opened, without a transaction, and leaves it open for
    ''' the caller to close.
    ''' </summary>
    Public Function RecuperaListaFasceOrariaRegArr(ByRef DBData As OdbcConnection, ByVal ChiaveRegArr As Integer, ByVal FiltraStato As Boolean) As List(Of FasciaOrariaRegArr)
        Try
            Return RecuperaListaFasceOrariaRegArr(DBData, Nothing, ChiaveRegArr, FiltraStato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaFasceOrariaRegArr(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRegArr As Integer, ByVal FiltraStato As Boolean) As List(Of FasciaOrariaRegArr)
        Try
            Dim aRet As New List(Of FasciaOrariaRegArr)

            ' Rows with no DITTA, or with DITTA equal to Login.Azienda, are visible. With
            ' FiltraStato True, only rows with empty or null STATO are kept, which is how
            ' InserisciFasciaOrariaRegArr writes them; with False, rows with any STATO are
            ' returned. Ordering is by ORAINIZIO, so a band crossing midnight such as 22:00-02:00
            ' sorts by its 22:00 start.
            Dim SQL As String = "SELECT * FROM dt_timbr_regarr_fasce" _
                                & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" _
                                & If(FiltraStato, " AND (STATO IS NULL OR STATO = '')", "") _
                                & " AND CHIAVEREGOLA = " & ChiaveRegArr _
                                & " ORDER BY ORAINIZIO"
            Dim DrGruppi As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQL)
            If DrGruppi Is Nothing Then Throw New Exception("er_GetIEnumerator " & SQL)

            ' Each row is mapped by RiempiStrutturaFasciaOrariaRegArr; a rule with no bands gives
            ' an empty list, not Nothing.
            While DrGruppi.MoveNext
                aRet.Add(RiempiStrutturaFasciaOrariaRegArr(DrGruppi))
            End While

            Return aRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns the inner result. An stResult.errore from the inner
    ''' call is re-raised, so it is logged with the rule, times and band key before errore is
    ''' returned.
    ''' </summary>
    Public Function ControllaSovrapposizioniFasceRegArr(ByVal ChiaveRegola As Integer, ByVal OraInizio As TimeSpan, ByVal OraFine As TimeSpan, Optional ByVal ChiaveFascia As Integer = Nothing) As stResult
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Result As stResult = ControllaSovrapposizioniFasceRegArr(DBData, Nothing, ChiaveRegola, OraInizio, OraFine, ChiaveFascia)
            If Result = stResult.errore Then Throw New Exception("er_ControllaSovrapposizioniFasceRegArr_" & ChiaveRegola & "_" & OraInizio.ToSqlString & "_" & OraFine.ToSqlString & "_" & ChiaveFascia)

            DBData.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.errore
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same check on a caller's open connection, with no transaction; the connection stays open.
    ''' </summary>
    Public Function ControllaSovrapposizioniFasceRegArr(ByRef DBData As OdbcConnection, ByVal ChiaveRegola As Integer, ByVal OraInizio As TimeSpan, ByVal OraFine As TimeSpan, Optional ByVal ChiaveFascia As Integer = Nothing) As stResult
        Try
            Return ControllaSovrapposizioniFasceRegArr(DBData, Nothing, ChiaveRegola, OraInizio, OraFine, ChiaveFascia)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.errore
        End Try
    End Function

    Public Function ControllaSovrapposizioniFasceRegArr(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRegola As Integer, ByVal OraInizio As TimeSpan, ByVal OraFine As TimeSpan, Optional ByVal ChiaveFascia As Integer = Nothing) As stResult
        Try
            ' Separiamo le fasce che sforano il cambio di giornata così da gestirle come due fasce separate
            Dim LstOreDaVerificare As New List(Of Tuple(Of TimeSpan, TimeSpan))
            ' For example, 22:00-02:00 becomes 22:00:00-23:59:59 and 00:00:00-02:00:00.
            If OraFine < OraInizio Then
                LstOreDaVerificare.Add(New Tuple(Of TimeSpan, TimeSpan)(OraInizio, New TimeSpan(23, 59, 59)))
                LstOreDaVerificare.Add(New Tuple(Of TimeSpan, TimeSpan)(New TimeSpan(0, 0, 0), OraFine))
            Else
                LstOreDaVerificare.Add(New Tuple(Of TimeSpan, TimeSpan)(OraInizio, OraFine))
            End If

            Dim SQLControllo As String = "SELECT COUNT(*) FROM dt_timbr_regarr_fasce"
            ' Only active bands (empty or null STATO) of the same rule, for no company or the
            ' current company, can conflict.
            SQLControllo &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            SQLControllo &= " AND CHIAVEREGOLA = " & ChiaveRegola
            ' When editing, the band's own key is excluded so it does not collide with its stored
            ' version. The default of Nothing is 0 for an Integer, excludes no row, and is the
            ' insert case.
            If ChiaveFascia > 0 Then SQLControllo &= " AND CHIAVE <> " & ChiaveFascia

            ' Costruiamo le restrizioni sulle fasce orarie da testare
            SQLControllo &= " AND ("
            ' Each piece adds one CASE term, and the terms are joined with OR, so one overlapping
            ' piece is enough to count a stored row. Columns and literals are both passed through
            ' Utility.SQL_StringToTime so they are compared in the same form.
            For Each FrOra In LstOreDaVerificare
                ' The CASE gives 1 when a stored band starts in [a, b) or ends in (a, b]. Failing
                ' that, if the stored band wraps midnight (ORAINIZIO > ORAFINE), a or b falling in
                ' [ORAINIZIO, 23:59:59] or [00:00:00, ORAFINE) counts. Otherwise, a or b strictly
                ' inside (ORAINIZIO, ORAFINE) counts. For example, stored 08:00-12:00 and new
                ' 10:00-11:00 match because 10:00 lies between 08:00 and 12:00. Stored 08:00-10:00
                ' and new 10:00-12:00 give 0 in every branch, so bands that only touch are
                ' allowed.
                SQLControllo &= " 1 = CASE" _
                                & "     WHEN (" _
                                & "             " & Utility.SQL_StringToTime("ORAINIZIO") & " >= " & Utility.SQL_StringToTime("'" & FrOra.Item1.ToSqlString & "'") _
                                & "         AND " & Utility.SQL_StringToTime("ORAINIZIO") & " <  " & Utility.SQL_StringToTime("'" & FrOra.Item2.ToSqlString & "'") _
                                & "       )" _
                                & "       OR (" _
                                & "             " & Utility.SQL_StringToTime("ORAFINE") & "   >  " & Utility.SQL_StringToTime("'" & FrOra.Item1.ToSqlString & "'") _
                                & "         AND " & Utility.SQL_StringToTime("ORAFINE") & "   <= " & Utility.SQL_StringToTime("'" & FrOra.Item2.ToSqlString & "'") _
                                & "       )" _
                                & "     THEN 1" _
                                & "     WHEN " & Utility.SQL_StringToTime("ORAINIZIO") & " > " & Utility.SQL_StringToTime("ORAFINE") & " THEN" _
                                & "         CASE" _
                                & "             WHEN (" & Utility.SQL_StringToTime("'" & FrOra.Item1.ToSqlString & "'") & " BETWEEN " & Utility.SQL_StringToTime("ORAINIZIO") & "  AND " & Utility.SQL_StringToTime("'23:59:59'") & ")" _
                                & "               OR (" _
                                & "                       " & Utility.SQL_StringToTime("'" & FrOra.Item1.ToSqlString & "'") & " >= " & Utility.SQL_StringToTime("'00:00:00'") _
                                & "                   AND " & Utility.SQL_StringToTime("'" & FrOra.Item1.ToSqlString & "'") & " < " & Utility.SQL_StringToTime("ORAFINE") _
                                & "               )" _
                                & "               OR (" & Utility.SQL_StringToTime("'" & FrOra.Item2.ToSqlString & "'") & " BETWEEN " & Utility.SQL_StringToTime("ORAINIZIO") & "  AND " & Utility.SQL_StringToTime("'23:59:59'") & ")" _
                                & "               OR (" _
                                & "                       " & Utility.SQL_StringToTime("'" & FrOra.Item2.ToSqlString & "'") & " >= " & Utility.SQL_StringToTime("'00:00:00'") _
                                & "                   AND " & Utility.SQL_StringToTime("'" & FrOra.Item2.ToSqlString & "'") & " < " & Utility.SQL_StringToTime("ORAFINE") _
                                & "               )" _
                                & "             THEN 1" _
                                & "             ELSE 0" _
                                & "         END" _
                                & "     ELSE" _
                                & "         CASE" _
                                & "             WHEN (" _
                                & "                       " & Utility.SQL_StringToTime("'" & FrOra.Item1.ToSqlString & "'") & " > " & Utility.SQL_StringToTime("ORAINIZIO") _
                                & "                   AND " & Utility.SQL_StringToTime("'" & FrOra.Item1.ToSqlString & "'") & " < " & Utility.SQL_StringToTime("ORAFINE") _
                                & "               )" _
                                & "               OR (" _
                                & "                       " & Utility.SQL_StringToTime("'" & FrOra.Item2.ToSqlString & "'") & " > " & Utility.SQL_StringToTime("ORAINIZIO") _
                                & "                   AND " & Utility.SQL_StringToTime("'" & FrOra.Item2.ToSqlString & "'") & " < " & Utility.SQL_StringToTime("ORAFINE") _
                                & "               )" _
                                & "             THEN 1" _
                                & "             ELSE 0" _
                                & "         END" _
                                & " END OR"
            Next
            ' Drops the trailing " OR" (three characters) left by the last iteration before
            ' closing the parenthesis. The list always holds one or two pieces, so at least one
            ' CASE term remains.
            SQLControllo = SQLControllo.Substring(0, SQLControllo.Length - 3)
            SQLControllo &= " )"
            Dim CmdCntrl As New OdbcCommand(SQLControllo, DBData, DBDataTran)
            Dim NRecMatch As Object = CmdCntrl.ExecuteScalar()

            ' ExecuteScalar returns the COUNT(*) of conflicting rows: any nonzero count means
            ' elementoDuplicato, and zero means NessunErrore.
            Return If(NRecMatch > 0, stResult.elementoDuplicato, stResult.NessunErrore)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.errore
        End Try
    End Function

    ''' <summary>
    ''' Runs the insert in its own transaction. The inner overload reports failure as False rather
    ''' than throwing, so that False is turned into an exception to reach the Rollback. DBDataTran
    ''' starts as Nothing, so no rollback is attempted if the failure comes before BeginTransaction.
    ''' </summary>
    Public Function InserisciFasciaOrariaRegArr(ByVal ChiaveRegola As Integer, ByVal OraInizio As TimeSpan, ByVal OraFine As TimeSpan, ByVal Giustificativo As String, ByVal GiustificativoFe As String) As Boolean
        Dim DBData As New OdbcConnection, DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not InserisciFasciaOrariaRegArr(DBData, DBDataTran, ChiaveRegola, OraInizio, OraFine, Giustificativo, GiustificativoFe) Then Throw New Exception("er_InserisciFasciaOrariaRegArr")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function InserisciFasciaOrariaRegArr(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRegola As Integer, ByVal OraInizio As TimeSpan, ByVal OraFine As TimeSpan, ByVal Giustificativo As String, ByVal GiustificativoFe As String) As Boolean
        Try
            ' CHIAVE is assigned inside the statement as MAX(CHIAVE)+1 over the whole table, or 1
            ' when the table is empty, so this method does not return the new key. The row gets
            ' the current company, an empty STATO and INUSE 0, which makes it visible to the
            ' company and status filters used by the list and overlap queries. Times are written
            ' as text through ToSqlString, and both Giustificativo values pass through
            ' Utility.ValidateString with LikeClause.
            Dim SQL As String = "INSERT INTO dt_timbr_regarr_fasce(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CHIAVEREGOLA, ORAINIZIO, ORAFINE, GIUSTIFICATIVO, GIUSTIFICATIVOFE)" _
                                & " VALUES (0 ,'', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '', " _
                                & " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_timbr_regarr_fasce AS NEWK), " _
                                & ChiaveRegola & ", '" & OraInizio.ToSqlString & "', '" & OraFine.ToSqlString & "'," _
                                & " '" & Utility.ValidateString(Giustificativo, LikeClause) & "','" & Utility.ValidateString(GiustificativoFe, LikeClause) & "')"
            Dim Cmd As New OdbcCommand(SQL, DBData, DBDataTran)

            ' Exactly one inserted row is required; any other count is logged and reported as
            ' False.
            If Cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciFasciaOrariaRegArr")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Same transaction pattern as the insert: a False from the inner overload becomes an exception
    ''' so the Catch rolls back, and Finally closes the connection.
    ''' </summary>
    Public Function ModificaFasciaOrariaRegArr(ByVal Chiave As Integer, ByVal OraInizio As TimeSpan, ByVal OraFine As TimeSpan, ByVal Giustificativo As String, ByVal GiustificativoFe As String) As Boolean
        Dim DBData As New OdbcConnection, DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not ModificaFasciaOrariaRegArr(DBData, DBDataTran, Chiave, OraInizio, OraFine, Giustificativo, GiustificativoFe) Then Throw New Exception("er_ModificaFasciaOrariaRegArr_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function ModificaFasciaOrariaRegArr(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal OraInizio As TimeSpan, ByVal OraFine As TimeSpan, ByVal Giustificativo As String, ByVal GiustificativoFe As String) As Boolean
        Try
            ' Changes only the times, both Giustificativo fields and the audit columns PWDATA,
            ' PWUTENTE and PWPROGRAMMA. CHIAVEREGOLA, DITTA and STATO keep their stored values,
            ' and no overlap check is made here.
            Dim SQL As String = "UPDATE dt_timbr_regarr_fasce SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "', ORAINIZIO = '" & OraInizio.ToSqlString & "', ORAFINE = '" & OraFine.ToSqlString & "', GIUSTIFICATIVO = '" & Utility.ValidateString(Giustificativo, LikeClause) & "', GIUSTIFICATIVOFE = '" & Utility.ValidateString(GiustificativoFe, LikeClause) & "' WHERE CHIAVE = " & Chiave
            Dim Cmd As New OdbcCommand(SQL, DBData, DBDataTran)

            ' Zero rows (an unknown key) and more than one row both count as failure, so the outer
            ' overload rolls back.
            If Cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaFasciaOrariaRegArr_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes inside its own transaction and rolls back when the inner overload returns False or
    ''' throws.
    ''' </summary>
    Public Function EliminaFasciaOrariaRegArr(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection, DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not EliminaFasciaOrariaRegArr(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaFasciaOrariaRegArr_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function EliminaFasciaOrariaRegArr(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            ' The WHERE conditions are handed to Utility.DeleteRecord as a collection. Only a
            ' result of exactly one affected row is accepted, so a missing key returns False.
            Dim SQLWhere As New Collections.Specialized.StringCollection
            SQLWhere.Add("CHIAVE = " & Chiave)
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_timbr_regarr_fasce", SQLWhere, True) <> 1 Then Throw New Exception("er_EliminaFasciaOrariaRegArr_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates to the overload that also takes a transaction, passed
    ''' as Nothing, with the holiday flag, the rule and the Inizio-Fine period. The result is a list
    ''' of (start, end, text) tuples. A Nothing result is re-raised so it is logged with
    ''' ObjRegola.Chiave before Nothing is returned.
    ''' </summary>
    Public Function CalcolaFasceApplicazioneRegArr(ByVal isFestivo As Boolean, ByVal ObjRegola As RegolaArrotondamento, ByVal Inizio As Date, ByVal Fine As Date) As List(Of Tuple(Of Date, Date, String))
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim aRet As List(Of Tuple(Of Date, Date, String)) = CalcolaFasceApplicazioneRegArr(DBData, Nothing, isFestivo, ObjRegola, Inizio, Fine)
            If aRet Is Nothing Then Throw New Exception("er_CalcolaFasceApplicazioneRegArr_" & ObjRegola.Chiave)

            DBData.Close()
            Return aRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same calculation on a caller's open connection, with no transaction; the connection is left
    ''' open.
    ''' </summary>
    Public Function CalcolaFasceApplicazioneRegArr(ByRef DBData As OdbcConnection, ByVal isFestivo As Boolean, ByVal ObjRegola As RegolaArrotondamento, ByVal Inizio As Date, ByVal Fine As Date) As List(Of Tuple(Of Date, Date, String))
        Try
            Return CalcolaFasceApplicazioneRegArr(DBData, Nothing, isFestivo, ObjRegola, Inizio, Fine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


End Class
