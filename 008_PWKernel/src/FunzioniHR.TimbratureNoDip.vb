' Deletes, reads and inserts punch records: deletion by key in dt_timbr and dt_timbr_nodip, and
' search and insert by badge in dt_timbr_nodip. It also wraps the alignment of punches to a shift.
' Each public overload that takes no connection opens its own connection on Login.DBAziendaString,
' begins a transaction, calls the overload that takes a connection and transaction, and commits
' only when that overload returns True. The inner overloads log their own exceptions and return
' False or Nothing instead of throwing. So the outer wrapper turns a False into a thrown
' exception, which sends it to Catch, where it rolls back.
Imports System.Drawing.Printing
Imports Ionic.Zip
Imports System.IO
Imports System.Runtime.InteropServices
Imports PWPasswordManager
Imports FileManager
Imports EPPlus = OfficeOpenXml
Imports PWKernel.ExportExcelHR.Publics

Partial Public Class FunzioniHR


  ''' <summary>
  ''' Returns True only if opening the connection, the inner delete and the commit all succeed. Any
  ''' failure is logged, rolled back and returned as False.
  ''' </summary>
  Public Function EliminaRegistrazione(ByVal Chiave As Integer) As Boolean

    Dim DBData As New Odbc.OdbcConnection
    Dim DBDataTran As Odbc.OdbcTransaction = Nothing

    Try

      ' Apro Il DB
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()

      ' Inizio la transazione
      DBDataTran = DBData.BeginTransaction

      ' Eseguo
      If EliminaRegistrazione(DBData, DBDataTran, Chiave) = False Then Throw New Exception("er_EliminaRegistrazione_" & Chiave)

      ' Commit runs only after the inner overload reported success. The Throw above is what routes
      ' a False result to the rollback in Catch.
      DBDataTran.Commit()
      DBData.Close()

      Return True

    Catch ex As Exception

      ' DBDataTran is still Nothing when Open or BeginTransaction failed, so there is nothing to
      ' roll back.
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return False

    Finally
      ' Closes the connection whenever the Close inside Try was not reached.
      If DBData.State <> ConnectionState.Closed Then DBData.Close()

    End Try

  End Function

  ''' <summary>
  ''' Works inside the caller's connection and transaction and never commits. The caller owns the
  ''' outcome. Chiave 42 gives the condition "CHIAVE = 42".
  ''' </summary>
  Public Function EliminaRegistrazione(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean

    Try

      Dim RigheWhere As New Specialized.StringCollection
      ' Chiave is an Integer, so the condition text holds only digits and an optional minus sign.
      RigheWhere.Add("CHIAVE = " & Chiave)

      ' Cancello la timbratura
      If Utility.DeleteRecord(DBData, DBDataTran, "dt_timbr", RigheWhere, True) <> 1 Then
        ' Exactly one deleted row counts as success. Zero (unknown key) or several are logged and
        ' returned as False, leaving the caller's transaction open for it to roll back.
        Throw New Exception("er_EliminaRegistrazione_" & Chiave)
      End If

      Return True

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)
      Return False

    End Try

  End Function

  ''' <summary>
  ''' Copies the row the enumerator currently points at into a TimbraturaNoDip, so MoveNext must
  ''' already have positioned it. A failure reading or assigning any column is logged and yields
  ''' Nothing.
  ''' </summary>
  Private Function RiempiStrutturaTimbraturaNoDip(ByVal RigheDati As IEnumerator(Of DataRow)) As TimbraturaNoDip
    Try
      Dim rw As New TimbraturaNoDip
      rw.Chiave = RigheDati.Current("CHIAVE")
      rw.DataOra = RigheDati.Current("DATAORA")
      rw.DataOraTimbr = RigheDati.Current("DATAORATIMBR")
      rw.TipoTimbr = RigheDati.Current("TIPOTIMBR")
      rw.Manuale = RigheDati.Current("MANUALE")
      rw.Badge = RigheDati.Current("BADGE")
      rw.Osservazioni = RigheDati.Current("OSSERVAZIONI")

      Return rw
    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Plain read on a dedicated connection with no transaction. Nothing means an error, while an
  ''' empty list means no matching rows.
  ''' </summary>
  Public Function RecuperaTimbratureNoDipDaBadge(ByVal Badge As String) As ArrayList

    Dim DBData As New Odbc.OdbcConnection
    Try
      ' Apro Il DB
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()

      ' Nothing is passed as the transaction, so the read runs outside any transaction.
      Dim tbr As ArrayList = RecuperaTimbratureNoDipDaBadge(DBData, Nothing, Badge)
      DBData.Close()

      Return tbr

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)
      Return Nothing

    Finally
      If DBData.State <> ConnectionState.Closed Then DBData.Close()

    End Try

  End Function

  ''' <summary>
  ''' Uses a connection the caller has already opened and does not close it.
  ''' </summary>
  Public Function RecuperaTimbratureNoDipDaBadge(ByRef DBData As Odbc.OdbcConnection,
                                                           ByVal Badge As String) As ArrayList
    Try
      Return RecuperaTimbratureNoDipDaBadge(DBData, Nothing, Badge)
    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)
      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Badge is trimmed (Nothing becomes "") and validated before use. A row matches when its DITTA
  ''' is empty or equals the current company, its STATO is empty, its BADGE is non-empty, and either
  ''' the stored badge contains the searched text or the searched text contains the stored badge.
  ''' Searching "12345" finds both "0123456" (first branch) and "234" (second branch). An empty
  ''' search gives the pattern "%%", which matches every non-empty badge.
  ''' </summary>
  Public Function RecuperaTimbratureNoDipDaBadge(ByRef DBData As Odbc.OdbcConnection,
                                                          ByRef DBDataTran As Odbc.OdbcTransaction,
                                                          ByVal Badge As String) As ArrayList
    Try
      Badge = Utility.ValidateString(If(Badge, "").Trim, TelnoVan.TelnoVan.MatchType.TestoLibero)

      Dim sql As String = "SELECT * FROM dt_timbr_nodip WHERE " _
                        & "(DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND " _
                        & "(STATO IS NULL OR STATO = '')"

      sql += " AND BADGE <> ''" _
                        & " AND (BADGE LIKE ?" _
                        & " OR ? LIKE CONCAT('%', BADGE, '%')" _
                        & ")"

      ' ODBC binds "?" markers by position, so parameters must be added in the order DITTA,
      ' BADGELIKE, BADGE. The @ names play no part in binding.
      Dim cmdSelect As New Odbc.OdbcCommand(sql, DBData, DBDataTran)
      ' Appending "" turns a Nothing company into an empty string.
      cmdSelect.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
      cmdSelect.Parameters.AddWithValue("@BADGELIKE", "%" & Badge & "%")
      cmdSelect.Parameters.AddWithValue("@BADGE", Badge)

      Dim tabella As New DataTable
      Using da As New Odbc.OdbcDataAdapter(cmdSelect)
        da.Fill(tabella)
      End Using

      Dim righe As New List(Of DataRow)
      For Each r As DataRow In tabella.Rows
        righe.Add(r)
      Next

      Dim righeFil As IEnumerator(Of DataRow) = righe.GetEnumerator()
      If righeFil Is Nothing Then
        Throw New Exception("er_GetIEnumerator_" & sql)
      End If

      Dim risultato As New ArrayList

      ' Produces one entry per row, in whatever order the database returns them, because the query
      ' has no ORDER BY. A row that fails to map is added as Nothing.
      Do While righeFil.MoveNext
        risultato.Add(RiempiStrutturaTimbraturaNoDip(righeFil))
      Loop

      Return risultato

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)
      Return Nothing

    End Try
  End Function

  ''' <summary>
  ''' Same open, transact, commit or rollback pattern as EliminaRegistrazione, wrapped around the
  ''' inner insert.
  ''' </summary>
  Public Function InserisciTimbraturaNoDip(ByVal DataOra As Date,
                                           ByVal DataOraTimbr As Date,
                                           ByVal TipoTimbr As TipoTimbratura,
                                           ByVal Manuale As Boolean,
                                           ByVal Badge As String,
                                           ByVal Osservazioni As String) As Boolean

    Dim DBData As New Odbc.OdbcConnection
    Dim DBDataTran As Odbc.OdbcTransaction = Nothing

    Try

      ' Apro Il DB
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()

      ' Inizio la transazione
      DBDataTran = DBData.BeginTransaction

      ' Eseguo
      If InserisciTimbraturaNoDip(DBData, DBDataTran, DataOra, DataOraTimbr, TipoTimbr, Manuale,
                                  Badge, Osservazioni) = False Then
        Throw New Exception("er_InserisciTimbraturaNoDip")
      End If

      DBDataTran.Commit()
      DBData.Close()

      Return True

    Catch ex As Exception

      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return False

    Finally
      If DBData.State <> ConnectionState.Closed Then DBData.Close()

    End Try

  End Function

  ''' <summary>
  ''' Builds a single-row INSERT that mixes literal values with five positional markers. The markers
  ''' are PWUTENTE, PWPROGRAMMA, DITTA, BADGE and OSSERVAZIONI, in that order, and they must match
  ''' the AddWithValue calls below.
  ''' </summary>
  Public Function InserisciTimbraturaNoDip(ByRef DBData As Odbc.OdbcConnection,
                                           ByRef DBDataTran As Odbc.OdbcTransaction,
                                           ByVal DataOra As Date,
                                           ByVal DataOraTimbr As Date,
                                           ByVal TipoTimbr As TipoTimbratura,
                                           ByVal Manuale As Boolean,
                                           ByVal Badge As String,
                                           ByVal Osservazioni As String) As Boolean

    Try

      Dim sqlInsert As String = "INSERT INTO dt_timbr_nodip(" _
                                & "INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, " _
                                & "CHIAVE, DATAORA, DATAORATIMBR, TIPOTIMBR, MANUALE, BADGE, OSSERVAZIONI" _
                                & ") VALUES"

      ' Fixed values: INUSE is 0, USERINUSE, PRGINUSE and STATO are empty, and PWDATA is the
      ' database's current timestamp.
      sqlInsert = sqlInsert & " (" _
                & 0 & ", '" & "" & "', '" & "" & "', CURRENT_TIMESTAMP, ?, ?, ?, '" & "" & "',"

      ' CHIAVE is computed inside the statement. If the highest key is 41 the new row gets 42, and
      ' on an empty table MAX is NULL, so COALESCE yields 1.
      sqlInsert = sqlInsert & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_timbr_nodip AS NEWK),"

      ' Dates are written as quoted yyyy-MM-dd HH:mm:ss text using the invariant culture, so the
      ' local date format never changes the literal.
      sqlInsert = sqlInsert & "'" & Utility.ValidateString((DataOra.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "").Trim, TelnoVan.TelnoVan.MatchType.TestoLibero) & "',"

      sqlInsert = sqlInsert & "'" & Utility.ValidateString((DataOraTimbr.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "").Trim, TelnoVan.TelnoVan.MatchType.TestoLibero) & "',"

      ' The enum is concatenated as its underlying number.
      sqlInsert = sqlInsert & (TipoTimbr) & ","

      ' The Boolean is stored as the integer that Utility.Convert_BooleanToInt returns.
      sqlInsert = sqlInsert & Utility.Convert_BooleanToInt(Manuale) & ","

      sqlInsert = sqlInsert & "?,"

      sqlInsert = sqlInsert & "?"


      sqlInsert = sqlInsert & ");"

      Dim cmdInsert As New Odbc.OdbcCommand(sqlInsert, DBData, DBDataTran)
      cmdInsert.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
      cmdInsert.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
      cmdInsert.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
      ' Badge is trimmed and validated the same way the search path treats its input, so stored
      ' badges and search text have the same form.
      cmdInsert.Parameters.AddWithValue("@BADGE", Utility.ValidateString((Badge & "").Trim, TelnoVan.TelnoVan.MatchType.TestoLibero) & "")
      cmdInsert.Parameters.AddWithValue("@OSSERVAZIONI", Utility.ValidateString((Osservazioni & "").Trim, TelnoVan.TelnoVan.MatchType.TestoLibero) & "")

      ' Exactly one inserted row is required. The caller's transaction is left uncommitted either
      ' way.
      If cmdInsert.ExecuteNonQuery() <> 1 Then
        Throw New Exception("er_InserisciTimbraturaNoDip")
      End If

      Return True

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)
      Return False

    End Try

  End Function
  ''' <summary>
  ''' Same wrapper as EliminaRegistrazione, but the inner overload targets dt_timbr_nodip.
  ''' </summary>
  Public Function EliminaRegistrazioneNoDip(ByVal Chiave As Integer) As Boolean

    Dim DBData As New Odbc.OdbcConnection
    Dim DBDataTran As Odbc.OdbcTransaction = Nothing

    Try

      ' Apro Il DB
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()

      ' Inizio la transazione
      DBDataTran = DBData.BeginTransaction

      ' Eseguo
      If EliminaRegistrazioneNoDip(DBData, DBDataTran, Chiave) = False Then Throw New Exception("er_EliminaRegistrazioneNoDip_" & Chiave)

      DBDataTran.Commit()
      DBData.Close()

      Return True

    Catch ex As Exception

      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return False

    Finally
      If DBData.State <> ConnectionState.Closed Then DBData.Close()

    End Try

  End Function

  ''' <summary>
  ''' Same rules as the dt_timbr overload: uses the caller's transaction, requires exactly one
  ''' deleted row, and reports other outcomes as False.
  ''' </summary>
  Public Function EliminaRegistrazioneNoDip(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean

    Try

      Dim RigheWhere As New Specialized.StringCollection
      RigheWhere.Add("CHIAVE = " & Chiave)

      ' Cancello la timbratura
      If Utility.DeleteRecord(DBData, DBDataTran, "dt_timbr_nodip", RigheWhere, True) <> 1 Then
        Throw New Exception("er_EliminaRegistrazioneNoDip_" & Chiave)
      End If

      Return True

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)
      Return False

    End Try

  End Function

  ''' <summary>
  ''' Opens two connections on the same database and forwards every argument, optional ones
  ''' included, to the connection-taking overload. Returns True only after the commit on the first
  ''' connection.
  ''' </summary>
  Public Function AllineaTimbratureATurno(ByVal Dipendente As String,
                                          ByVal Periodo As PeriodoAll,
                                          ByVal DataBase As Integer,
                                          ByVal Origine As OriAllineamento,
                                          ByVal PARAMETRO_MIN As Integer,
                                          ByRef DBTableRegArr As DataTable,
                                          Optional ByVal DaTimbratore As Boolean = False,
                                          Optional ByVal ForzaAllineamentoConGiustif As Boolean = False,
                                          Optional ByVal DataFineRange As Integer = 0) As Boolean

    Dim DBData As New Odbc.OdbcConnection
    Dim DBData2 As New Odbc.OdbcConnection
    Dim DBDataTran As Odbc.OdbcTransaction = Nothing

    Try
      ' Apro Il DB
      DBData.ConnectionString = Login.DBAziendaString
      DBData2.ConnectionString = Login.DBAziendaString
      DBData.Open()
      DBData2.Open()
      ' Only DBData gets a transaction. Work done through DBData2 is outside what the Commit and
      ' Rollback here cover, because a transaction belongs to a single connection.
      DBDataTran = DBData.BeginTransaction

      ' Eseguo
      If AllineaTimbratureATurno(DBData, DBData2, DBDataTran,
                                 Dipendente, Periodo, DataBase, Origine, PARAMETRO_MIN, DBTableRegArr, DaTimbratore,
                                 ForzaAllineamentoConGiustif, DataFineRange) = False Then
        ' The message carries the employee and DataBase so the logged error identifies the run
        ' that failed.
        Throw New Exception("er_AllineaTimbratureATurno_" & Dipendente & "_" & DataBase)
      End If

      DBDataTran.Commit()
      DBData.Close()
      DBData2.Close()

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      ' Rolls back only the first connection's transaction, and only if it was started.
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

      Return False
    Finally

      ' Both connections are closed here when a failure skipped the Close calls inside Try.
      If DBData.State <> ConnectionState.Closed Then DBData.Close()
      If DBData2.State <> ConnectionState.Closed Then DBData2.Close()
    End Try

  End Function

End Class
