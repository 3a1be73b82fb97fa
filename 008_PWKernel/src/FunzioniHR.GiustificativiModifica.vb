' Maintains HR absence-justification records in dt_giustif. It finds the keys of unused records
' for an employee in a day range, checks whether one day holds both justification types 1 and 2,
' and reports whether a month has approved records. It also inserts, edits, approves or rejects,
' and deletes records. Most operations come as layered overloads: an outer one opens its own ODBC
' connection (and, for writes, a transaction it commits or rolls back), a middle one supplies a
' null transaction, and the innermost builds and runs the SQL. Errors are logged through
' Utility.LogRecord and turned into sentinel returns (Nothing, False, -1 or err_), so callers must
' check results; company and audit values come from the shared Login state.
Imports System.Data.Odbc
Imports TelnoVan

Imports System.Web

Imports System.IO
Imports System.Linq

Imports TelnoVan.Extensions

Imports Siberix.ReportWriter
Imports Siberix.ReportWriter.ReportWriter.Chart
Imports OfficeOpenXml
Imports System.Drawing.Color

Partial Public Class FunzioniHR

#Region "Giustificativi"

#Region "Compensazione"

#Region "chiavi disponibili"
    ''' <summary>
    ''' Opens a private connection on the company database and runs the lookup with no transaction.
    ''' It returns Nothing if opening or the query fails, and closes the connection in Finally
    ''' whatever happens.
    ''' </summary>
    Public Function RecuperaChiaviGiustificativiInutilizzati(ByVal Dipendente As String, ByVal DataDa As Integer, ByVal DataA As Integer) As ArrayList
        Dim ArrChiaviRET As ArrayList
        Dim DBDataHR As New OdbcConnection
        Try
            DBDataHR.ConnectionString = Login.DBAziendaString
            DBDataHR.Open()
            Dim DBDataHRTran As OdbcTransaction = Nothing
            ' DBDataHRTran stays Nothing, so the query runs outside any transaction.
            ArrChiaviRET = RecuperaChiaviGiustificativiInutilizzati(DBDataHR, DBDataHRTran, Dipendente, DataDa, DataA)
            DBDataHR.Close()
            Return ArrChiaviRET
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        Finally
            If DBDataHR.State <> ConnectionState.Closed Then DBDataHR.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but no transaction; it forwards Nothing as
    ''' the transaction.
    ''' </summary>
    Public Function RecuperaChiaviGiustificativiInutilizzati(ByRef DBData As OdbcConnection, ByVal Dipendente As String, ByVal DataDa As Integer, ByVal DataA As Integer) As ArrayList
        Try
            Return RecuperaChiaviGiustificativiInutilizzati(DBData, Nothing, Dipendente, DataDa, DataA)
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the distinct CHIAVE values of active records for the employee in the current company
    ''' (or with no company) whose day lies in the range. It skips records already referenced by
    ''' dt_timbr_eff.KGIUSTIF and records with any of the three excluded origins. The result is an
    ''' empty list when nothing matches and Nothing on any error.
    ''' </summary>
    Public Function RecuperaChiaviGiustificativiInutilizzati(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Dipendente As String, ByVal DataDa As Integer, ByVal DataA As Integer) As ArrayList
        Try
            Dim CMD As String = "SELECT CHIAVE FROM dt_giustif AS G"
            ' Rows with a null or blank DITTA count as shared by every company, so they match
            ' alongside the logged-in company's rows.
            CMD &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            CMD &= " AND (STATO IS NULL OR STATO = '')"
            ' Both bounds are inclusive and compared as integers against GIORNOLAV, which the Date
            ' overload of InserisciGiustificativo fills in yyyyMMdd form.
            CMD &= " AND GIORNOLAV >= " & DataDa & " AND GIORNOLAV <= " & DataA
            CMD &= " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Standard) & "'"
            ' A record counts as unused only while no row in dt_timbr_eff points at it through
            ' KGIUSTIF.
            CMD &= " AND NOT EXISTS (SELECT CHIAVE FROM dt_timbr_eff WHERE KGIUSTIF = G.CHIAVE)"
            CMD &= " AND ORIGINE NOT IN (" & OrigineGiustif.ResidoInizialeFerie & "," & OrigineGiustif.ResidoInizialeRol & ", " & OrigineGiustif.FerieNelMese & ")" ' le chiavi delle richieste di ferie-rol non si possono toccare/spostare
            Dim dr As IEnumerator(Of DataRow)
            dr = Utility.GetIEnumerator(DBData, DBDataTran, CMD)
            If dr Is Nothing Then Throw New Exception("er_GetIEnumerator_" & CMD)
            Dim ArrChiaviRET As New ArrayList
            ' The Contains check keeps each key once even if the enumerator yields the same CHIAVE
            ' twice; the list keeps the order the rows arrive in.
            While dr.MoveNext = True
                If Not ArrChiaviRET.Contains(dr.Current("CHIAVE")) Then ArrChiaviRET.Add(dr.Current("CHIAVE"))
            End While
            Return ArrChiaviRET
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "compensabilità"
    ''' <summary>
    ''' Opens its own company-database connection, delegates with a null transaction and returns
    ''' False on any failure. Callers therefore cannot tell "not compensable" apart from an error.
    ''' </summary>
    Public Function ControllaPossibileCompensazioneGiustificativiGiorno(ByVal Dipendente As String, ByVal DataGiorno As Integer) As Boolean
        Dim DBDataHR As New OdbcConnection
        Try
            DBDataHR.ConnectionString = Login.DBAziendaString
            DBDataHR.Open()
            Dim DBDataHRTran As OdbcTransaction = Nothing
            Dim Ret As Boolean = ControllaPossibileCompensazioneGiustificativiGiorno(DBDataHR, DBDataHRTran, Dipendente, DataGiorno)
            DBDataHR.Close()
            Return Ret
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return False
        Finally
            If DBDataHR.State <> ConnectionState.Closed Then DBDataHR.Close()
        End Try
    End Function

    Public Function ControllaPossibileCompensazioneGiustificativiGiorno(ByRef DBData As OdbcConnection, ByVal Dipendente As String, ByVal DataGiorno As Integer) As Boolean
        Try
            Return ControllaPossibileCompensazioneGiustificativiGiorno(DBData, Nothing, Dipendente, DataGiorno)
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Counts how many of the two justification types 1 and 2 occur among the employee's active
    ''' records on one day. Compensation is possible only when both are present. For example, a day
    ''' with one type-1 and two type-2 records gives COUNT(DISTINCT) = 2 and returns True; a day
    ''' with only type-1 records gives 1 and returns False.
    ''' </summary>
    Public Function ControllaPossibileCompensazioneGiustificativiGiorno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Dipendente As String, ByVal DataGiorno As Integer) As Boolean
        Try

            ' The query reads the view vl_giustif, not dt_giustif, because TIPOGIUST is filtered
            ' here.
            Dim CMD As String = "SELECT COUNT(DISTINCT TIPOGIUST) FROM vl_giustif WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            CMD &= " AND (STATO IS NULL OR STATO = '')"
            CMD &= " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Standard) & "'"
            CMD &= " AND GIORNOLAV = " & DataGiorno
            ' Restricting to types 1 and 2 caps the distinct count at 2, so "greater than 1" means
            ' exactly "both types present".
            CMD &= " AND TIPOGIUST IN (1,2)"
            Dim Conta As Integer = 0
            Dim DBCmd As OdbcCommand = Nothing
            ' The command is bound to the transaction only when one was passed, so the count sees
            ' the caller's uncommitted rows.
            If DBDataTran Is Nothing Then
                DBCmd = New OdbcCommand(CMD, DBData)
            Else
                DBCmd = New OdbcCommand(CMD, DBData, DBDataTran)
            End If
            ' A null result is treated as an error rather than as zero, so the method ends in the
            ' catch block and returns False.
            Dim Respns As Object = DBCmd.ExecuteScalar
            If Respns Is DBNull.Value OrElse Respns Is Nothing Then Throw New Exception("er_ControllaPossibileCompensazioneGiustificativiGiorno")
            ' The scalar goes through CStr before parsing; a value that does not parse as an
            ' integer is also treated as an error.
            If Not Integer.TryParse(CStr(Respns), Conta) Then Throw New Exception("er_er_ControllaPossibileCompensazioneGiustificativiGiorno")

            Return Conta > 1 ' true: posso compensare un giustificativo attraverso l'altro. false: sono già compensati o manca un giustificativo

        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return False
        End Try
    End Function
#End Region
#End Region

    ''' <summary>
    ''' Opens a company-database connection and delegates. An err_ from the inner overload is
    ''' rethrown with all arguments in the message, so the failure is logged here as well before
    ''' err_ is returned.
    ''' </summary>
    Public Function ControlloPresenzaGiustificativiDaApprovare(ByVal anno As Integer, ByVal mese As Integer, ByVal dipendente As String, ByVal dipendentiEsclusi As String, ByVal squadra As String) As TelnoVan.TelnoVan.stResult
        Dim dbHR As New OdbcConnection(Login.DBAziendaString)
        Try
            dbHR.Open()
            Dim Ret As TelnoVan.TelnoVan.stResult = ControlloPresenzaGiustificativiDaApprovare(dbHR, anno, mese, dipendente, dipendentiEsclusi, squadra)
            If Ret = TelnoVan.TelnoVan.stResult.err_ Then
                Throw New Exception("er_ControlloPresenzaGiustificativiDaApprovare_" & anno & "_" & mese & "_" & dipendente & "_" & dipendentiEsclusi & "_" & squadra)
            End If
            dbHR.Close()
            Return Ret
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.err_
        Finally
            If dbHR.State <> ConnectionState.Closed Then dbHR.Close()
        End Try

    End Function

    ''' <summary>
    ''' Counts the records of vl_giustif for the given year and month with APPROVATO = 1, optionally
    ''' narrowed by included employees, excluded employees and a team. It returns true_ when at
    ''' least one exists, false_ when none exist, and err_ on failure.
    ''' </summary>
    Public Function ControlloPresenzaGiustificativiDaApprovare(ByRef DBDataRead As OdbcConnection, ByVal anno As Integer, ByVal mese As Integer, ByVal dipendente As String, ByVal dipendentiEsclusi As String, ByVal squadra As String) As TelnoVan.TelnoVan.stResult
        Try
            ' SQL_DittaStato supplies the company and status filter on the DITTA column, in the
            ' same way for both the main query and the team subquery.
            Dim CMD As String = "SELECT COUNT(*) FROM vl_giustif WHERE " & Utility.SQL_DittaStato(True, True, "DITTA")
            CMD &= " AND ANNO = " & anno & " AND MESE = " & mese
            CMD &= " AND APPROVATO = 1"
            ' Employee codes and the team are passed as positional ODBC parameters. They must be
            ' appended in the same order as their "?" markers appear in CMD: included codes, then
            ' excluded codes, then the team.
            Dim Parametri As New List(Of String)
            If (dipendente & "").Trim <> "" Then
                Dim codiciInclusi As String() = dipendente.Split(","c)
                ' Each comma-separated code gets one "?" marker, so "A,B" becomes "IN (?,?)" with
                ' two parameters. The codes are bound as split, without trimming each one.
                CMD &= " AND DIPENDENTE IN (" & String.Join(",", Enumerable.Repeat("?", codiciInclusi.Length)) & ")"
                Parametri.AddRange(codiciInclusi)
            End If
            If (dipendentiEsclusi & "").Trim <> "" Then
                Dim codiciEsclusi As String() = dipendentiEsclusi.Split(","c)
                CMD &= " AND DIPENDENTE NOT IN (" & String.Join(",", Enumerable.Repeat("?", codiciEsclusi.Length)) & ")"
                Parametri.AddRange(codiciEsclusi)
            End If
            ' The team filter keeps only employees listed in an_hr_dip_coac for that SQUADRA; the
            ' team value is trimmed before binding.
            If (squadra & "").Trim <> "" Then
                CMD &= " AND DIPENDENTE IN ( SELECT CODDIPENDENTE FROM an_hr_dip_coac WHERE " & Utility.SQL_DittaStato(True, True, "DITTA") & " AND SQUADRA = ? )"
                Parametri.Add((squadra & "").Trim)
            End If

            ' This command is created without a transaction, so it runs directly on the given
            ' connection.
            Dim Conta As New OdbcCommand(CMD, DBDataRead)
            For Each valore As String In Parametri
                Conta.Parameters.AddWithValue("?", valore)
            Next
            ' ExecuteScalar returns an Object that VB compares to 0 through late-bound conversion;
            ' any count above zero gives true_.
            Return If(Conta.ExecuteScalar > 0, TelnoVan.TelnoVan.stResult.true_, TelnoVan.TelnoVan.stResult.false_)
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.err_
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection on the archive database, not the company database, and wraps the insert
    ''' in a transaction. It commits only when a positive key comes back, rolls back on any failure
    ''' or non-positive key, and returns the new key or -1.
    ''' </summary>
    Public Function InserisciGiustificativo(ByVal Dipendente As String,
                                            ByVal GiornoLav As Integer,
                                            ByVal DataInizio As Date,
                                            ByVal DataFine As Date,
                                            ByVal Giustificativo As String,
                                            ByVal Note As String,
                                            ByVal ValiditaMM As Integer,
                                            ByVal Origine As FunzioniHR.OrigineGiustif,
                                            ByVal Abbuono As Boolean,
                                            ByVal Approvato As FunzioniHR.Approvazione,
                                            ByVal UtenteApprovazione As String,
                                            ByVal DataApprovazione As Date) As Integer
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            ' Writes go through DBArchivioString, while the read-only checks above use
            ' DBAziendaString.
            DBData.ConnectionString = Login.DBArchivioString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim Chiave As Integer = InserisciGiustificativo(DBData, DBDataTran, Dipendente, GiornoLav, DataInizio, DataFine, Giustificativo, Note, ValiditaMM, Origine, Abbuono, Approvato, UtenteApprovazione, DataApprovazione)
            ' The inner overload signals failure with -1 instead of throwing. This check turns
            ' that into an exception so the catch block rolls the transaction back.
            If Chiave <= 0 Then Throw New Exception("er_InserisciGiustificativo_" & Dipendente & "_" & DataInizio.ToString & "_" & DataFine.ToString)
            DBDataTran.Commit()
            DBData.Close()
            Return Chiave
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Accepts the working day as a Date and converts it to the yyyyMMdd integer stored in
    ''' GIORNOLAV before delegating to the integer overload. The caller's transaction is passed
    ''' through untouched, and this overload never commits.
    ''' </summary>
    Public Function InserisciGiustificativo(ByRef DBData As OdbcConnection,
                                            ByRef DBDataTran As OdbcTransaction,
                                            ByVal Dipendente As String,
                                            ByVal GiornoLav As Date,
                                            ByVal DataInizio As Date,
                                            ByVal DataFine As Date,
                                            ByVal Giustificativo As String,
                                            ByVal Note As String,
                                            ByVal ValiditaMM As Integer,
                                            ByVal Origine As FunzioniHR.OrigineGiustif,
                                            ByVal Abbuono As Boolean,
                                            ByVal Approvato As FunzioniHR.Approvazione,
                                            ByVal UtenteApprovazione As String,
                                            ByVal DataApprovazione As Date) As Integer
        Try
            ' Formatting with "yyyyMMdd" and parsing yields an eight-digit integer whose numeric
            ' order matches calendar order, which the range query in
            ' RecuperaChiaviGiustificativiInutilizzati relies on.
            Dim chiave As Integer = InserisciGiustificativo(DBData, DBDataTran, Dipendente, Integer.Parse(GiornoLav.ToString("yyyyMMdd")), DataInizio, DataFine, Giustificativo, Note, ValiditaMM, Origine, Abbuono, Approvato, UtenteApprovazione, DataApprovazione)
            If chiave <= 0 Then Throw New Exception("er_InserisciGiustificativo_" & Dipendente & "_" & DataInizio.ToString & "_" & DataFine.ToString)
            Return chiave
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row and returns its key, or -1 on failure. When a justification code is given,
    ''' it first resolves the code's master data to decide whether an approver must be recorded in
    ''' RESPONSABILE. It then reads the new key back by session id.
    ''' </summary>
    Public Function InserisciGiustificativo(ByRef DBData As OdbcConnection,
                                            ByRef DBDataTran As OdbcTransaction,
                                            ByVal Dipendente As String,
                                            ByVal GiornoLav As Integer,
                                            ByVal DataInizio As Date,
                                            ByVal DataFine As Date,
                                            ByVal Giustificativo As String,
                                            ByVal Note As String,
                                            ByVal ValiditaMM As Integer,
                                            ByVal Origine As FunzioniHR.OrigineGiustif,
                                            ByVal Abbuono As Boolean,
                                            ByVal Approvato As FunzioniHR.Approvazione,
                                            ByVal UtenteApprovazione As String,
                                            ByVal DataApprovazione As Date) As Integer
        Try
            Dim CMD As String
            Dim ResponsabileApprovazione As String = ""
            Dim Anagr As New FunzioniHR.AnagraficaGiustif
            ' A blank code skips the master-data lookup, so RESPONSABILE stays empty and the row
            ' is inserted with an empty GIUSTIFICATIVO.
            If (Giustificativo & "").Trim <> "" Then
                Anagr = RecuperaAnagraficaGiustif(DBData, DBDataTran, Giustificativo)
                ' An unknown code returns master data with an empty Codice; this is treated as an
                ' error, so no row is inserted.
                If (Anagr.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaAnagraficaGiustif_" & Giustificativo)
                ' An approver is looked up only for justification types other than Nessuno. The
                ' employee code is passed in both person arguments.
                If Anagr.TipoGiust <> TelnoVan.TelnoVan.TipoGiust.Nessuno Then
                    ResponsabileApprovazione = RecuperaPrimoResponsabilePerApprovazione(DBData, DBDataTran, Dipendente, Dipendente, Anagr.TipoGiust)
                End If
            End If
            CMD = "INSERT INTO dt_giustif(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, DIPENDENTE, DATAINIZIO, DATAFINE, GIUSTIFICATIVO, NOTE, VALIDITAMM, ORIGINE, GIORNOLAV, ABBUONO, APPROVATO, UTENTEAPPROVAZIONE, DATAAPPROVAZIONE, RESPONSABILE) VALUES "
            ' INUSE is written as 0, USERINUSE carries the session id and STATO is empty. The
            ' read-back query below depends on USERINUSE holding the session id.
            CMD &= "(0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            ' The key is computed inside the INSERT as the current maximum plus one; on an empty
            ' table COALESCE gives 1.
            CMD &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_giustif AS NEWK),"
            CMD &= "'" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Standard) & "',"
            CMD &= "'" & Utility.FormatDateTime(DataInizio, "yyyy-MM-dd HH:mm:ss") & "',"
            CMD &= "'" & Utility.FormatDateTime(DataFine, "yyyy-MM-dd HH:mm:ss") & "',"
            CMD &= "'" & Utility.ValidateString((Giustificativo & "").Trim, TelnoVan.TelnoVan.MatchType.Standard) & "',"
            CMD &= "'" & Utility.ValidateString((Note & "").Trim, TelnoVan.TelnoVan.MatchType.VarcharLike) & "',"
            CMD &= ValiditaMM & ","
            CMD &= Origine & ","
            CMD &= GiornoLav & ","
            CMD &= Utility.Convert_BooleanToInt(Abbuono) & ","
            CMD &= Approvato & ","
            CMD &= "'" & Utility.ValidateString((UtenteApprovazione & "").Trim, TelnoVan.TelnoVan.MatchType.Standard) & "',"
            ' A DataApprovazione equal to Nothing (the default Date) is stored as SQL NULL; any
            ' other value is written as a quoted SQL datetime.
            CMD &= If(DataApprovazione = Nothing, "NULL", "'" & DataApprovazione.ToSQLDateTime & "'") & ","
            CMD &= "'" & Utility.ValidateString((ResponsabileApprovazione & "").Trim, TelnoVan.TelnoVan.MatchType.Standard) & "'"
            CMD &= ");"
            Dim DBCmd As New OdbcCommand(CMD, DBData, DBDataTran)
            ' Anything other than exactly one affected row counts as failure.
            If DBCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciGiustificativo_" & Dipendente & "_" & DataInizio.ToString & "_" & DataFine.ToString)

            ' Takes the highest key ever written under this session id. Within the caller's
            ' transaction, this is the row just inserted.
            CMD = "SELECT MAX(CHIAVE) FROM dt_giustif WHERE USERINUSE = '" & Login.SessionID & "'"
            DBCmd = New OdbcCommand(CMD, DBData, DBDataTran)
            Dim sChiave As String = (DBCmd.ExecuteScalar & "").Trim
            Dim Chiave As Integer = 0
            ' Any result that is missing, non-numeric or not positive makes the method fail with
            ' -1.
            If (sChiave & "").Trim Is DBNull.Value OrElse Not Integer.TryParse((sChiave & "").Trim, Chiave) OrElse Chiave <= 0 Then Throw New Exception("er_SELECT MAX(CHIAVE) FROM dt_giustif WHERE USERINUSE = '" & Login.SessionID & "'")

            Return Chiave
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Opens an archive-database transaction around the edit. It commits only when the inner
    ''' overload reports success, and otherwise rolls back and returns False.
    ''' </summary>
    Public Function ModificaGiustificativo(ByVal Chiave As Integer, ByVal Giustificativo As String, ByVal Note As String, ByVal ValiditaMM As Integer, ByVal Abbuono As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBArchivioString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not ModificaGiustificativo(DBData, DBDataTran, Chiave, Giustificativo, Note, ValiditaMM, Abbuono) Then Throw New Exception("er_ModificaGiustificativo_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites only the justification code, note, validity and ABBUONO flag, plus the audit
    ''' columns. Dates, origin, day and approval fields are left unchanged.
    ''' </summary>
    Public Function ModificaGiustificativo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Giustificativo As String, ByVal Note As String, ByVal ValiditaMM As Integer, ByVal Abbuono As Boolean) As Boolean
        Try
            Dim CMD As String = "UPDATE dt_giustif SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            CMD &= " GIUSTIFICATIVO = '" & Utility.ValidateString((Giustificativo & "").Trim, TelnoVan.TelnoVan.MatchType.Standard) & "',"
            CMD &= " NOTE = '" & Utility.ValidateString((Note & "").Trim, TelnoVan.TelnoVan.MatchType.VarcharLike) & "',"
            CMD &= " VALIDITAMM = " & ValiditaMM & ","
            CMD &= " ABBUONO = " & Utility.Convert_BooleanToInt(Abbuono)
            ' The update is keyed on CHIAVE alone, with no company or status filter.
            CMD &= " WHERE CHIAVE = " & Chiave
            Dim DBCmd As New OdbcCommand(CMD, DBData, DBDataTran)
            ' A missing key affects zero rows and is reported as failure, so the outer overload
            ' rolls back.
            If DBCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaGiustificativo_" & Chiave)
            Return True
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Like ModificaGiustificativo, but it also rewrites DATAINIZIO, DATAFINE and ORIGINE while
    ''' leaving ABBUONO untouched. Its error message reuses the ModificaGiustificativo prefix.
    ''' </summary>
    Private Function ModificaGiustificativo_RicalcoloCartellino(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal DataInizio As Date, ByVal DataFine As Date, ByVal Giustificativo As String, ByVal Note As String, ByVal ValiditaMM As Integer, ByVal Origine As FunzioniHR.OrigineGiustif) As Boolean
        Try
            Dim CMD As String = "UPDATE dt_giustif SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            CMD &= " DATAINIZIO = '" & Utility.FormatDateTime(DataInizio, "yyyy-MM-dd HH:mm:ss") & "',"
            CMD &= " DATAFINE = '" & Utility.FormatDateTime(DataFine, "yyyy-MM-dd HH:mm:ss") & "',"
            CMD &= " GIUSTIFICATIVO = '" & Utility.ValidateString((Giustificativo & "").Trim, TelnoVan.TelnoVan.MatchType.Standard) & "',"
            CMD &= " NOTE = '" & Utility.ValidateString((Note & "").Trim, TelnoVan.TelnoVan.MatchType.VarcharLike) & "',"
            CMD &= " VALIDITAMM = " & ValiditaMM & ","
            CMD &= " ORIGINE = " & Origine
            CMD &= " WHERE CHIAVE = " & Chiave
            Dim DBCmd As New OdbcCommand(CMD, DBData, DBDataTran)
            If DBCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaGiustificativo_" & Chiave)
            Return True
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records an approval decision on one record inside the caller's transaction. It reads master
    ''' data and computes the next approval step on a separate company-database connection that it
    ''' opens and closes itself. Either the outcome is written, or only the responsible approver is
    ''' moved to the next level.
    ''' </summary>
    Public Function CambiaStatoApprovazioneGiustificativo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Esito As Approvazione, ByVal UtenteApprovazione As String, ByVal DataApprovazione As Date) As Boolean
        ' This second connection is independent of DBData and DBDataTran, so its lookups do not
        ' see the caller's uncommitted changes.
        Dim dbHR As New OdbcConnection(Login.DBAziendaString)
        Try
            dbHR.Open()
            ' Only Approvata and NonApprovata are accepted; any other value fails before the
            ' database is read.
            If Esito <> Approvazione.Approvata AndAlso Esito <> Approvazione.NonApprovata Then Throw New Exception("er_EsitoNonValido")

            ' The record is read through the caller's connection and transaction, so a row
            ' inserted earlier in the same transaction is found.
            Dim GiustificativoDaApprovare As Giustificativo = RecuperaGiustificativo(DBData, DBDataTran, Chiave, False)
            If GiustificativoDaApprovare.Chiave <= 0 Then Throw New Exception("er_RecuperaGiustificativo_" & Chiave)

            ' The master data is looked up by the record's fi value, and it supplies the TipoGiust
            ' used to compute the next level.
            Dim anagrGiustif As AnagraficaGiustif = RecuperaAnagraficaGiustif(dbHR, GiustificativoDaApprovare.fi)
            If (anagrGiustif.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaAnagraficaGiustif_" & GiustificativoDaApprovare.fi)

            ' The level argument is passed as 0 together with the deciding user and the
            ' justification type; a Nothing result is an error.
            Dim prossimaApprovazione As NuovoLivelloApprovazione = CalcolaProssimaApprovazione(dbHR, 0, UtenteApprovazione, anagrGiustif.TipoGiust)
            If prossimaApprovazione Is Nothing Then Throw New Exception("er_ProssimoLivello_" & GiustificativoDaApprovare.Chiave)

            Dim CMD As String = " UPDATE dt_giustif SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            ' A rejection is always written as final. An approval is written as final only when
            ' ContinuaApprovazione is true on the computed step.
            If Esito = Approvazione.NonApprovata OrElse prossimaApprovazione.ContinuaApprovazione Then
                CMD &= " APPROVATO =" & Esito & ","
                CMD &= " DATAAPPROVAZIONE = '" & DataApprovazione.ToSQLDateTime & "',"
                CMD &= " UTENTEAPPROVAZIONE ='" & Utility.ValidateString(UtenteApprovazione) & "'"
            Else
                CMD &= " RESPONSABILE ='" & Utility.ValidateString(prossimaApprovazione.NuovoResponsabile) & "'"
            End If
            CMD &= " WHERE CHIAVE = " & Chiave
            Dim DBCmd As New OdbcCommand(CMD, DBData, DBDataTran)

            ' Exactly one row must be updated; otherwise the method returns False, and rolling
            ' back is left to the caller.
            If DBCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaDatiApprovazioneRichiesta_" & Chiave)

            dbHR.Close()
            Return True
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return False
        Finally
            If dbHR.State <> ConnectionState.Closed Then dbHR.Close()
        End Try
    End Function

    ''' <summary>
    ''' Opens an archive-database transaction and delegates the delete to the
    ''' connection-and-transaction overload. It commits only on success, and otherwise rolls back
    ''' and returns False.
    ''' </summary>
    Public Function EliminaGiustificativo(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBArchivioString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' A False result from the inner call is turned into an exception so the catch block
            ' performs the rollback.
            If Not EliminaGiustificativo(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaGiustificativo_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region

End Class
