' Stores and checks colour bands for the worked-hours report in table pw_hr_orelav, and declares
' the value types the HR routines pass around: shifts with their resolved dates, flagged
' timestamps, justifications, approval steps, rounding rules, time bands and per-day hour totals.
' Each write operation has two overloads: one opens a connection from Login.DBAziendaString with
' its own transaction, calls the other and then commits or rolls back; the other runs on the
' caller's connection and transaction, so several writes can share one unit of work. The overlap
' check takes the key of a row being edited so that row is left out of the comparison. Failures
' are logged with the current user and become a return value instead of being rethrown.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Web
Imports System.Data.SqlClient
Imports TelnoVan.Extensions
Imports System.IO
Imports System.Collections.Specialized

Partial Public Class FunzioniHR

#Region "Configurazioni colore Report Gantt"
  ''' <summary>
  ''' One row of pw_hr_orelav: a value range, or a single bound, compared with Operatore, plus the
  ''' colour shown when a value matches.
  ''' </summary>
  Public Structure ConfigurazioneReportOreLav
    Public Chiave As Integer
    ''' <summary>
    ''' Kept as an integer in the TIPO column; the value Tutto is used only as a "no filter" choice
    ''' when reading.
    ''' </summary>
    Public Tipo As TipoConfigurazioneReportOreLav
    ''' <summary>
    ''' Compared in the overlap query against '&lt;', '&lt;=', '&gt;', '&gt;=' and '&gt;&lt;'; for
    ''' '&gt;&lt;' both ValoreDa and ValoreA are read as the two ends of a range.
    ''' </summary>
    Public Operatore As String
    Public ValoreDa As Decimal
    Public ValoreA As Decimal
    Public Colore As String
    ''' <summary>
    ''' Outer limits for band values; ten nines keeps them clear of the Decimal range while staying
    ''' far beyond any real hour total.
    ''' </summary>
    Public Const MIN_VALUE As Decimal = -9999999999D
    Public Const MAX_VALUE As Decimal = 9999999999D
  End Structure

  ''' <summary>
  ''' Returns Nothing, not an empty list, when the query or the row mapping fails, so callers must
  ''' tell "no bands" (empty list) apart from "error" (Nothing).
  ''' </summary>
  Public Function RecuperaListaConfigurazioniReportOreLav(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal Tipo As TipoConfigurazioneReportOreLav) As List(Of ConfigurazioneReportOreLav)
    Try
      'In base al parametro Tipo effettuo la selezione richiesta
      Dim SqlQ As String = ""
      ' The condition from Utility.SQL_DittaStato is always the first WHERE term, so every later
      ' filter is joined with AND.
      SqlQ = "SELECT * FROM pw_hr_orelav WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
      ' Tutto leaves out the TIPO filter and returns the bands of every type together.
      If Not Tipo = TipoConfigurazioneReportOreLav.Tutto Then
        SqlQ &= " AND TIPO = " & CInt(Tipo)
      End If
      ' Ordering by the lower bound gives callers the bands in ascending order, which they can
      ' scan in sequence.
      SqlQ &= " ORDER BY VALOREDA"
      Dim Tc As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SqlQ, Nothing)
      ' A Nothing enumerator is turned into an exception that carries the SQL text, so the log
      ' shows which query failed.
      If Tc Is Nothing Then Throw New Exception("er_GetIEnumerator " & SqlQ)
      Dim listaRepOreLav As New List(Of ConfigurazioneReportOreLav)
      Do While Tc.MoveNext
        ' RiempiStrutturaConfigurazioneReportOreLav maps the enumerator's current row, so it must
        ' be called after MoveNext has returned True.
        listaRepOreLav.Add(RiempiStrutturaConfigurazioneReportOreLav(Tc))
      Loop
      Return listaRepOreLav
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Standalone form: opens its own connection without a transaction, runs the check and closes the
  ''' connection in Finally whatever the result.
  ''' </summary>
  Public Function ControllaSovrapposizioniCfgReportOreLav(ByVal Tipo As TipoConfigurazioneReportOreLav, ByVal ValoreDa As Decimal, ByVal ValoreA As Decimal, Optional ByVal ChiaveUpdate As Integer = 0) As stResult
    Dim DBData As New System.Data.Odbc.OdbcConnection
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      Dim Result As stResult = ControllaSovrapposizioniCfgReportOreLav(DBData, Nothing, Tipo, ValoreDa, ValoreA, ChiaveUpdate)
      ' KO_SenzaRetry from the inner check is rethrown here so it is logged a second time with the
      ' values and key, then returned unchanged from the Catch.
      If Result = stResult.KO_SenzaRetry Then Throw New Exception("er_ControllaSovrapposizioniMargine_" & ValoreDa & "_" & ValoreA & "_KEY:" & ChiaveUpdate)
      DBData.Close()
      Return Result
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return stResult.KO_SenzaRetry
    Finally
      If Not DBData.State = ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Runs the check on an open connection that the caller owns, with no transaction, and leaves
  ''' that connection open.
  ''' </summary>
  Public Function ControllaSovrapposizioniCfgReportOreLav(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal Tipo As TipoConfigurazioneReportOreLav, ByVal ValoreDa As Decimal, ByVal ValoreA As Decimal, Optional ByVal ChiaveUpdate As Integer = 0) As stResult
    Try
      Dim Result As stResult = ControllaSovrapposizioniCfgReportOreLav(DBData, Nothing, Tipo, ValoreDa, ValoreA, ChiaveUpdate)
      Return Result
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return stResult.OK
    End Try
  End Function

  ''' <summary>
  ''' Counts the existing bands of the same type that clash with the new values and returns OK when
  ''' at least one clash is found, KO when there is none. Any exception gives KO_SenzaRetry.
  ''' </summary>
  Public Function ControllaSovrapposizioniCfgReportOreLav(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal Tipo As TipoConfigurazioneReportOreLav, ByVal ValoreDa As Decimal, ByVal ValoreA As Decimal, Optional ByVal ChiaveUpdate As Integer = 0) As stResult
    Try
      Dim sWhere As String = ""
      ' Rounded to six decimals, away from zero, and with any comma turned into a dot so a
      ' decimal-comma culture still yields a valid SQL literal; for example 12.3456785 becomes
      ' "12.345679".
      Dim sValoreDa As String = Math.Round(ValoreDa, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".")
      Dim sValoreA As String = Math.Round(ValoreA, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
      Dim sSql As String = "SELECT COUNT(*) FROM pw_hr_orelav WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND TIPO = " & CInt(Tipo)
      ' When editing, the row being changed is left out; 0 means a new band, so every row of the
      ' type is checked.
      If Not ChiaveUpdate = 0 Then sSql &= " AND CHIAVE <> " & ChiaveUpdate
      ' Only ValoreA is set: the new band is a single point at ValoreA, and each existing row is
      ' tested by its own operator. For example, an existing '<' row with VALOREA 10 clashes with
      ' a new ValoreA of 5, because 10 > 5.
      If ValoreDa = 0 AndAlso Not ValoreA = 0 Then
        sSql &= " AND 1 = CASE " &
                " WHEN OPERATORE = '<' AND VALOREA > " & sValoreA & " THEN 1" &
                " WHEN OPERATORE = '<=' AND VALOREA >= " & sValoreA & " THEN 1" &
                " WHEN OPERATORE = '>' AND VALOREDA < " & sValoreA & " THEN 1" &
                " WHEN OPERATORE = '>=' AND VALOREDA <= " & sValoreA & " THEN 1" &
                " WHEN OPERATORE = '><' AND (" &
                "                      (VALOREDA < " & sValoreA & " AND VALOREA > " & sValoreA & ")" &
                "                   OR (VALOREDA <> " & sValoreA & " AND " & sValoreA & "  > VALOREDA AND " & sValoreA & "  < VALOREA)) THEN 1" &
                " ELSE 0 END"
      ElseIf Not ValoreDa = 0 AndAlso ValoreA = 0 Then
        ' Only ValoreDa is set: the same point test as above, done with ValoreDa as the point.
        sSql &= " AND 1 = CASE " &
                " WHEN OPERATORE = '<' AND VALOREA > " & sValoreDa & " THEN 1" &
                " WHEN OPERATORE = '<=' AND VALOREA >= " & sValoreDa & " THEN 1" &
                " WHEN OPERATORE = '>' AND VALOREDA < " & sValoreDa & " THEN 1" &
                " WHEN OPERATORE = '>=' AND VALOREDA <= " & sValoreDa & " THEN 1" &
                " WHEN OPERATORE = '><' AND (" &
                "                      (VALOREDA < " & sValoreDa & " AND VALOREA > " & sValoreDa & ")" &
                "                   OR (VALOREDA <> " & sValoreDa & " AND " & sValoreDa & " > VALOREDA AND " & sValoreDa & " < VALOREA)) THEN 1" &
                " ELSE 0 END"
      Else
        ' Both values set, or both zero, fall here and are treated as a range. For example, a new
        ' range of 10 to 20 against an existing '><' row from 15 to 30 is counted, because
        ' VALOREDA 15 is above 10 and below 20.
        sSql &= " AND 1 = CASE " &
                " WHEN OPERATORE = '<' AND (VALOREA > " & sValoreA & " OR VALOREA > " & sValoreDa & " AND VALOREA <" & sValoreA & ") THEN 1" &
                " WHEN OPERATORE = '<=' AND (VALOREA >= " & sValoreA & " OR VALOREA BETWEEN " & sValoreDa & " AND " & sValoreA & ") THEN 1" &
                " WHEN OPERATORE = '>' AND (VALOREDA < " & sValoreDa & " OR VALOREDA > " & sValoreDa & " AND VALOREDA <" & sValoreA & ") THEN 1" &
                " WHEN OPERATORE = '>=' AND (VALOREDA <= " & sValoreDa & " OR VALOREDA BETWEEN " & sValoreDa & " AND " & sValoreA & ") THEN 1" &
                " WHEN OPERATORE = '><' AND (" &
                "                       VALOREDA > " & sValoreDa & " AND VALOREDA <" & sValoreA & "" &
                "                    OR VALOREA  > " & sValoreDa & " AND VALOREA  <" & sValoreA & "" &
                "                    OR " & sValoreDa & " > VALOREDA AND " & sValoreDa & " < VALOREA" &
                "                    OR " & sValoreA & "  > VALOREDA AND " & sValoreA & "  < VALOREA) THEN 1" &
                " ELSE 0 END"
      End If
      Dim sCmd As New System.Data.Odbc.OdbcCommand(sSql, DBData, DBDataTran)
      Dim result As Object = sCmd.ExecuteScalar
      ' COUNT(*) comes back as an Object and is compared late-bound; note that OK here means "a
      ' clash exists", not "no problem".
      If result > 0 Then
        Return stResult.OK
      Else
        Return stResult.KO
      End If
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return stResult.KO_SenzaRetry
    End Try
  End Function

  ''' <summary>
  ''' Standalone insert: wraps the transactional overload in a new transaction, commits only if that
  ''' overload returns True and rolls back after logging otherwise.
  ''' </summary>
  Public Function InserisciConfigurazioneReportOreLav(ByVal Tipo As TipoConfigurazioneReportOreLav, ByVal Operatore As String, ByVal ValoreDa As Decimal, ByVal ValoreA As Decimal, ByVal Colore As String) As Boolean
    Dim DBData As New System.Data.Odbc.OdbcConnection
    Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      DBDataTran = DBData.BeginTransaction
      If Not InserisciConfigurazioneReportOreLav(DBData, DBDataTran, Tipo, Operatore, ValoreDa, ValoreA, Colore) Then Throw New Exception("er_InserisciConfigurazioneReportOreLav")
      DBDataTran.Commit()
      DBData.Close()
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Return False
    Finally
      If Not DBData.State = ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Adds one band on the given connection and transaction and returns False, after logging, unless
  ''' exactly one row was inserted.
  ''' </summary>
  Public Function InserisciConfigurazioneReportOreLav(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal Tipo As TipoConfigurazioneReportOreLav, ByVal Operatore As String, ByVal ValoreDa As Decimal, ByVal ValoreA As Decimal, ByVal Colore As String) As Boolean
    Try
      ' The audit and lock columns are filled from the current login: INUSE is 0, USERINUSE is the
      ' session id, PRGINUSE and STATO are empty, and DITTA is the current company. CHIAVE is
      ' computed inside the statement as the highest key in the whole table plus one, or 1 when
      ' the table is empty. Operatore and Colore are trimmed, Nothing becomes empty, and both are
      ' passed through Utility.ValidateString for SQL.
      Dim sSql As String = "INSERT INTO pw_hr_orelav(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,TIPO,OPERATORE,VALOREDA,VALOREA,COLORE) VALUES" &
       "(0, " & "'" & Login.SessionID & "', " & "''" & ", CURRENT_TIMESTAMP, " & "'" & Login.Utente & "', " &
      "'" & Login.ApplicazioneDelTab & "', " & "'" & Login.Azienda & "', " & "''" & ",(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM pw_hr_orelav AS NEWK)," &
      CInt(Tipo) & "," & "'" & ValidaTesto(If(Operatore, "").Trim()) & "'," &
      Math.Round(ValoreDa, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & "," & Math.Round(ValoreA, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & "," & "'" & ValidaDescrizione(If(Colore, "").Trim()) & "'" &
      ")"
      Dim tcmd As New System.Data.Odbc.OdbcCommand(sSql, DBData, DBDataTran)
      If Not tcmd.ExecuteNonQuery = 1 Then Throw New Exception("er_INSERT INTO pw_hr_orelav")
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Standalone update: same connection and transaction pattern as the insert, and the key goes
  ''' into the logged error.
  ''' </summary>
  Public Function ModificaConfigurazioneReportOreLav(ByVal Chiave As Integer, ByVal Operatore As String, ByVal ValoreDa As Decimal, ByVal ValoreA As Decimal, ByVal Colore As String) As Boolean
    Dim DBData As New System.Data.Odbc.OdbcConnection
    Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      DBDataTran = DBData.BeginTransaction
      If Not ModificaConfigurazioneReportOreLav(DBData, DBDataTran, Chiave, Operatore, ValoreDa, ValoreA, Colore) Then Throw New Exception("er_ModificaConfigurazioneReportOreLav_" & Chiave)
      DBDataTran.Commit()
      DBData.Close()
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Return False
    Finally
      If Not DBData.State = ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Rewrites the operator, the bounds, the colour and the audit stamp of one band; TIPO and DITTA
  ''' are left as they were.
  ''' </summary>
  Public Function ModificaConfigurazioneReportOreLav(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal Operatore As String, ByVal ValoreDa As Decimal, ByVal ValoreA As Decimal, ByVal Colore As String) As Boolean
    Try
      'Update
      Dim sSql As String = "UPDATE pw_hr_orelav" &
       " SET " &
       "PWDATA = CURRENT_TIMESTAMP, " &
       "PWUTENTE = '" & Login.Utente & "', " &
       "PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "', " &
       "OPERATORE = '" & ValidaTesto(If(Operatore, "").Trim()) & "', " &
       "VALOREDA = " & Math.Round(ValoreDa, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & ", " &
       "VALOREA = " & Math.Round(ValoreA, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & ", " &
       "COLORE = '" & ValidaDescrizione(If(Colore, "").Trim()) & "' " &
       "WHERE CHIAVE = " & Chiave
      Dim sCmd As New System.Data.Odbc.OdbcCommand(sSql, DBData, DBDataTran)
      ' The WHERE clause matches only on CHIAVE, so a missing key affects zero rows and is
      ' reported as a failure, which makes the standalone caller roll back.
      If Not sCmd.ExecuteNonQuery = 1 Then Throw New Exception("er_UPDATE pw_hr_orelav " & Chiave)
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Standalone delete: same connection and transaction pattern as the insert and the update.
  ''' </summary>
  Public Function EliminaConfigurazioneReportOreLav(ByVal Chiave As Integer) As Boolean
    Dim DBData As New System.Data.Odbc.OdbcConnection
    Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      DBDataTran = DBData.BeginTransaction
      If Not EliminaConfigurazioneReportOreLav(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaConfigurazioneReportOreLav_" & Chiave)
      DBDataTran.Commit()
      DBData.Close()
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Return False
    Finally
      If Not DBData.State = ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  Public Function EliminaConfigurazioneReportOreLav(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
    Try
      ' The delete counts as successful only when Utility.DeleteRecord reports exactly one
      ' affected row for this key.
      If Not Utility.DeleteRecord(DBData, DBDataTran, "pw_hr_orelav", New StringCollection From {"CHIAVE=" & Chiave}, True) = 1 Then Throw New Exception("er_DELETE pw_hr_orelav " & Chiave)
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function
#End Region

  ''' <summary>
  ''' The Valida* helpers below all call the same SQL-mode Utility.ValidateString and differ only in
  ''' the name used at the call site.
  ''' </summary>
  Private Function ValidaTesto(ByVal Testo As String) As String
    Return Utility.ValidateString(Testo, MatchType.SQL)
  End Function

  Private Function ValidaDescrizione(ByVal D As String) As String
    Return Utility.ValidateString(D, MatchType.SQL)
  End Function

  Private Function ValidaDato(ByVal D As String) As String
    Return Utility.ValidateString(D, MatchType.SQL)
  End Function

  ''' <summary>
  ''' Wraps both the column and the value in commas so that only whole items of the comma-separated
  ''' SQUADRA list match. For example, "A1" matches "A1,B2" because ",A1,B2," contains ",A1,", but
  ''' it does not match "A10,B2".
  ''' </summary>
  Private Function FiltroSquadra(ByVal S As String) As String
    Return "CONCAT(',',SQUADRA,',') LIKE '%," & Utility.ValidateString(If(S, "").Trim(), MatchType.SQL) & ",%'"
  End Function

  Private Function ValidaStringa(ByVal S As String) As String
    Return Utility.ValidateString(S, MatchType.SQL)
  End Function

  Private Function ValidaCodice(ByVal D As String) As String
    Return Utility.ValidateString(D, MatchType.SQL)
  End Function

  Private Function ValidaValore(ByVal D As String) As String
    Return Utility.ValidateString(D, MatchType.SQL)
  End Function

  ''' <summary>
  ''' Tree node of an employee and the employees below them; Sottoposti is created empty by the
  ''' constructor, so children can be added without a null check.
  ''' </summary>
  Public Class AlberoResponsabile
    Public Dipendente As String
    Public Sottoposti As List(Of AlberoResponsabile)

    Public Sub New(ByVal Dipendente As String)
      Me.Dipendente = Dipendente
      Sottoposti = New List(Of AlberoResponsabile)
    End Sub
  End Class

  ''' <summary>
  ''' Shift definition whose times are times of day; CalcolaDateEffettive anchors them to a calendar
  ''' date.
  ''' </summary>
  Public Structure Turno
    Public Codice As String
    Public Descrizione As String
    Public OraInizioTurno As TimeSpan
    Public OraFineTurno As TimeSpan
    Public OraInizioPausa As TimeSpan
    Public OraFinePausa As TimeSpan
    Public TolleranzaInBef As Integer
    Public TolleranzaOutBef As Integer
    Public TolleranzaInAft As Integer
    Public TolleranzaOutAft As Integer
    Public TolleranzaInBefPausa As Integer
    Public TolleranzaOutBefPausa As Integer
    Public TolleranzaInAftPausa As Integer
    Public TolleranzaOutAftPausa As Integer
    Public Maggiorazioni As Boolean
    Public OreTeoriche As Double

    ''' <summary>
    ''' Turns the shift times into full dates starting from the date part of DataBase. An end time
    ''' earlier than the start moves to the next day, so a 22:00 to 06:00 shift on day D runs from D
    ''' 22:00 to D+1 06:00. Only hours, minutes and seconds of each TimeSpan are used.
    ''' </summary>
    Public Function CalcolaDateEffettive(ByVal DataBase As DateTime) As OrariEffettivi
      Dim Orari As OrariEffettivi = New OrariEffettivi
      Dim Data As DateTime = DataBase
      Orari.DataInizioTurno = New DateTime(Data.Year, Data.Month, Data.Day, OraInizioTurno.Hours, OraInizioTurno.Minutes, OraInizioTurno.Seconds)
      If OraFineTurno < OraInizioTurno Then Data = Data.AddDays(1)
      Orari.DataFineTurno = New DateTime(Data.Year, Data.Month, Data.Day, OraFineTurno.Hours, OraFineTurno.Minutes, OraFineTurno.Seconds)
      ' Equal pause start and end mean the shift has no pause; both pause dates are then set to
      ' DateTime.MinValue.
      If OraInizioPausa <> OraFinePausa Then
        Data = DataBase
        ' A pause that starts before the shift start belongs to the next day; in the 22:00 shift
        ' above, a 02:00 pause starts on D+1.
        If OraInizioPausa < OraInizioTurno Then Data = Data.AddDays(1)
        Orari.DataInizioPausa = New DateTime(Data.Year, Data.Month, Data.Day, OraInizioPausa.Hours, OraInizioPausa.Minutes, OraInizioPausa.Seconds)
        Data = DataBase
        ' The pause end moves to the next day if it is earlier than the pause start, so the pause
        ' crosses midnight, or earlier than the shift start.
        If OraFinePausa < OraInizioPausa OrElse OraFinePausa < OraInizioTurno Then Data = Data.AddDays(1)
        Orari.DataFinePausa = New DateTime(Data.Year, Data.Month, Data.Day, OraFinePausa.Hours, OraFinePausa.Minutes, OraFinePausa.Seconds)
      Else
        Orari.DataInizioPausa = DateTime.MinValue
        Orari.DataFinePausa = DateTime.MinValue
      End If
      Return Orari
    End Function

    Public Structure OrariEffettivi
      Public DataInizioTurno As DateTime
      Public DataFineTurno As DateTime
      Public DataInizioPausa As DateTime
      Public DataFinePausa As DateTime
    End Structure
  End Structure

  ''' <summary>
  ''' Timestamp paired with a warning flag; equality and ordering compare only DataOra, so Avviso is
  ''' ignored.
  ''' </summary>
  Public Structure DateTimeAvviso
    Public DataOra As DateTime
    Public Avviso As Boolean

    Public Sub New(ByVal dt As DateTime, ByVal avv As Boolean)
      ' Rebuilt from the ticks alone, so the stored value has DateTimeKind.Unspecified whatever
      ' the kind of dt.
      DataOra = New DateTime(dt.Ticks)
      Avviso = avv
    End Sub

    ''' <summary>
    ''' Returns a boxed Boolean that is True unless DataOra holds either of the DateTime sentinel
    ''' values.
    ''' </summary>
    Public Function isValid() As Object
      Return DataOra <> DateTime.MinValue AndAlso DataOra <> DateTime.MaxValue
    End Function

    Public Function Subtract(ByVal dt As DateTime) As TimeSpan
      Return DataOra.Subtract(dt)
    End Function

    Public Function Subtract(ByVal dt As DateTimeAvviso) As TimeSpan
      Return DataOra.Subtract(dt.DataOra)
    End Function

    Public Shared Operator =(ByVal d1 As DateTimeAvviso, ByVal d2 As DateTime) As Boolean
      Return d1.DataOra = d2
    End Operator

    Public Shared Operator <>(ByVal d1 As DateTimeAvviso, ByVal d2 As DateTime) As Boolean
      Return d1.DataOra <> d2
    End Operator

    Public Shared Operator =(ByVal d1 As DateTimeAvviso, ByVal d2 As DateTimeAvviso) As Boolean
      Return d1.DataOra = d2.DataOra
    End Operator

    Public Shared Operator <>(ByVal d1 As DateTimeAvviso, ByVal d2 As DateTimeAvviso) As Boolean
      Return d1.DataOra <> d2.DataOra
    End Operator

    Public Shared Operator >(ByVal d1 As DateTimeAvviso, ByVal d2 As DateTimeAvviso) As Boolean
      Return d1.DataOra > d2.DataOra
    End Operator

    Public Shared Operator <(ByVal d1 As DateTimeAvviso, ByVal d2 As DateTimeAvviso) As Boolean
      Return d1.DataOra < d2.DataOra
    End Operator
  End Structure

  ''' <summary>
  ''' One justification entry for an employee over a time span, together with its approval state and
  ''' approver.
  ''' </summary>
  Public Structure Giustificativo
    Public Chiave As Integer
    Public Dipendente As String
    Public DataInizio As DateTime
    Public DataFine As DateTime
    Public CodiceGiustificativo As String
    Public Note As String
    Public ValiditaMM As Integer
    Public Origine As OrigineGiustif
    Public GiornoLav As Integer
    Public Abbuono As Boolean
    Public Approvato As Approvazione
    Public UtenteApprovazione As String
    Public DataApprovazione As DateTime
    Public Responsabile As String

    Public ReadOnly Property isApprovato As Boolean
      Get
        ' An approval state of zero counts as approved, the same as Approvata.
        Return Approvato = 0 OrElse Approvato = Approvazione.Approvata
      End Get
    End Property

    Public ReadOnly Property isRifiutato As Boolean
      Get
        Return Not isApprovato
      End Get
    End Property
  End Structure

  Public Class NuovoLivelloApprovazione
    Public TrovataApprovazione As Boolean
    Public ChiaveRichiesta As Integer
    Public NuovoUtentePW As String
    Public NuovoResponsabile As String
    Public ContinuaApprovazione As Boolean
    Public UtentiCoinvolti As List(Of String)
  End Class

  ''' <summary>
  ''' Rounding rule for clockings; CalcolaAvviso, CalcolaStatoApprovazione and CalcolaGiustificativo
  ''' derive warning, approval state and justification code from its fields.
  ''' </summary>
  Public Structure RegolaArrotondamento
    Public Chiave As Integer
    Public Descrizione As String
    Public EntrUsc As TipoTimbratura
    Public AntRit As TipoArrotondamento
    Public Utilizzo As TipoUsoRegola
    Public Limite As Integer
    Public MinArrot As Integer
    Public UsaMultiplo As Boolean
    Public MinMultiplo As Integer
    Public CodGiustif As String
    Public CodGiustifFe As String
    Public ListaDipendenti As String
    Public ListaSquadre As String
    Public GiorniAppl As String
    Public Abbuono As Boolean
    Public TipoOraBase As TipoOrarioRegola
    Public AvvisoTolleranza As Integer
    Public Approvazione As RichiediApprovazione

    ''' <summary>
    ''' Returns a boxed Boolean. With no shift code, or with AvvisoTolleranza zero or less, the
    ''' result is False. For example, with a shift time of 08:00 and AvvisoTolleranza 10, an
    ''' incoming clocking of type InBef gives True from 07:50 onward. For OutAft with the same
    ''' values, a clocking up to 08:10 gives True. InAft and OutBef always give False.
    ''' </summary>
    Public Function CalcolaAvviso(ByVal CodiceTurno As String, ByVal OrarioTimbratura As DateTime, ByVal OrarioTurno As DateTime, ByVal TipoToll As TipoTolleranza) As Object
      If If(CodiceTurno, "").Trim() = "" Then
        Return False
      Else
        Select Case TipoToll
          Case TipoTolleranza.InBef, TipoTolleranza.InBefPause
            If AvvisoTolleranza > 0 Then Return OrarioTurno.AddMinutes(-AvvisoTolleranza) <= OrarioTimbratura
          Case TipoTolleranza.OutAft, TipoTolleranza.OutAftPause
            If AvvisoTolleranza > 0 Then Return OrarioTurno.AddMinutes(AvvisoTolleranza) >= OrarioTimbratura
          Case TipoTolleranza.InAft
          Case TipoTolleranza.OutBef
        End Select
        Return False
      End If
    End Function

    ''' <summary>
    ''' Maps the rule's approval requirement to the state a new entry starts in; a value outside the
    ''' three cases leaves Stato at the enum's zero value.
    ''' </summary>
    Public Function CalcolaStatoApprovazione() As FunzioniHR.Approvazione
      Dim Stato As FunzioniHR.Approvazione
      Select Case Me.Approvazione
        Case RichiediApprovazione.Nessuno
          Stato = FunzioniHR.Approvazione.Nessuno
        Case RichiediApprovazione.Richiesta
          Stato = FunzioniHR.Approvazione.InAttesa
        Case RichiediApprovazione.Approvato
          Stato = FunzioniHR.Approvazione.Approvata
      End Select
      Return Stato
    End Function

    ''' <summary>
    ''' On a holiday the festive code is used only when it is not empty; otherwise the normal code
    ''' is returned.
    ''' </summary>
    Public Function CalcolaGiustificativo(ByVal isFestivo As Boolean) As String
      Return If(isFestivo AndAlso CodGiustifFe.IsNotEmpty(), CodGiustifFe, CodGiustif)
    End Function
  End Structure

  Public Structure FasciaOrariaRegArr
    Public Stato As String
    Public Chiave As Integer
    Public ChiaveRegola As Integer
    Public OraInizio As TimeSpan
    Public OraFine As TimeSpan
    Public CodiceGiustificativo As String
    Public CodiceGiustificativoFe As String

    ''' <summary>
    ''' Any non-empty Stato marks the band as cancelled; under VB string comparison a Nothing Stato
    ''' equals "" and so reads as active.
    ''' </summary>
    Public ReadOnly Property isAnnullata As Boolean
      Get
        Return Stato <> ""
      End Get
    End Property

    ''' <summary>
    ''' On a holiday the lookup order is the band's festive code, then the rule's festive code, then
    ''' the band's normal code. On a working day it is always the band's normal code.
    ''' </summary>
    Public Function CalcolaGiustificativo(ByVal isFestivo As Boolean, ByVal ObjRegola As RegolaArrotondamento) As String
      If isFestivo Then
        If CodiceGiustificativoFe.IsNotEmpty() Then Return CodiceGiustificativoFe
        If ObjRegola.CodGiustifFe.IsNotEmpty() Then Return ObjRegola.CodGiustifFe
      End If
      Return CodiceGiustificativo
    End Function
  End Structure

  ''' <summary>
  ''' Hour totals for one day, or for several days added together with the + operator.
  ''' </summary>
  Public Class StatoGiorno
    Public OreTeoricheTurno As Decimal
    Public Feria As Boolean
    Public Festivita As FestivitaTurni
    Public OreGiustificativi As Decimal

    ''' <summary>
    ''' A holiday, or a festivity with a non-zero key, gives zero working hours. Otherwise justified
    ''' hours are taken off the shift hours and the result is never below zero, so 8 and 3 give 5,
    ''' while 8 and 10 give 0.
    ''' </summary>
    Public ReadOnly Property OreTotaliLavorative As Decimal
      Get
        If Feria OrElse Festivita.Chiave <> 0 Then
          Return 0
        Else
          Return Math.Max(0D, OreTeoricheTurno - OreGiustificativi)
        End If
      End Get
    End Property

    ''' <summary>
    ''' Adds op2 into op1 and returns op1 itself, so a + b changes a. Feria stays True only if both
    ''' days are holidays, and Festivita is cleared because it no longer describes a single day.
    ''' </summary>
    Public Shared Operator +(ByVal op1 As StatoGiorno, ByVal op2 As StatoGiorno) As StatoGiorno
      op1.OreTeoricheTurno += op2.OreTeoricheTurno
      op1.OreGiustificativi += op2.OreGiustificativi
      op1.Feria = op1.Feria AndAlso op2.Feria
      op1.Festivita = Nothing
      Return op1
    End Operator
  End Class
End Class
