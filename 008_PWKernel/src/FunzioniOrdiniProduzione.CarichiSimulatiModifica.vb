' Reads, inserts, deletes and time-adjusts simulated daily production load rows in the table
' dt_ordprz_simu_gg. Most operations come as a short overload that opens its own connection from
' Login.DBAziendaString and, for writes, wraps the work in a transaction, plus an overload that
' runs on a caller's connection and optional transaction so several operations can share one
' commit. The readers turn each row into a CaricoProduzione through
' RiempiStrutturaCaricoProduzione, adding the first and last DATA of either the row's program or
' its phase. Failures are logged with Utility.LogRecord and reported through the return value
' (Nothing, an empty CaricoProduzione, 0 or False), never rethrown.
Imports System.Data.Odbc
Imports System.IO

Imports ConvalidateSerialKey
Imports PWPasswordManager.PWPasswordManager
Imports FileManager.File_Manager

Imports PathSupport

Imports TelnoVan.TelnoVan

Imports PWKernel.PWKernel


Partial Public Class FunzioniOrdiniProduzione

  ''' <summary>
  ''' Returns every simulated load of one program on one day (DATA is an integer day value), each
  ''' paired with the DATA range of its program or of its phase; DBdataTran may be Nothing when no
  ''' transaction is open.
  ''' </summary>
  Public Function RecuperaListaCarichiProduzioneSimulatoDaProgrammaData(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveProgramma As Integer, ByVal DataCarico As Integer) As ArrayList

    Try
      Dim listacarichi As New ArrayList
      ' Both keys are integers, so concatenating them needs no quoting or escaping.
      Dim strSQL As String = "SELECT * FROM dt_ordprz_simu_gg WHERE CHIAVEPROGRAMMA=" & ChiaveProgramma
      strSQL = strSQL & " AND DATA=" & DataCarico
      Dim DBcommand As OdbcCommand = Nothing
      ' When the connection has a pending transaction, ADO.NET requires each command to be
      ' enlisted in it, so every query in this file picks the constructor by whether DBdataTran is
      ' Nothing.
      If DBdataTran Is Nothing Then
        DBcommand = New OdbcCommand(strSQL, DBdata)
      Else
        DBcommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
      End If
      Dim DBadapter As New OdbcDataAdapter(DBcommand)
      Dim DBTable As New DataTable
      ' All matching rows are buffered before the loop, so the range queries below can reuse the
      ' same connection while the rows are walked.
      DBadapter.Fill(DBTable)
      For Each row As DataRow In DBTable.Rows
        Dim primoriferimento As Integer = 0
        Dim ultimoriferimento As Integer = 0
        Dim primaconsegna As Integer = 0
        Dim ultimaconsegna As Integer = 0
        ' Rows tied to a program get that program's first and last DATA in
        ' primoriferimento/ultimoriferimento and leave the two consegna values at 0; rows with
        ' CHIAVEPROGRAMMA 0 or less get their phase's range in primaconsegna/ultimaconsegna
        ' instead. Example: program 7 with rows on days 10, 12 and 15 yields 10 and 15 for every
        ' row of program 7.
        If row("CHIAVEPROGRAMMA") > 0 Then
          strSQL = "SELECT MIN(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEPROGRAMMA=" & row("CHIAVEPROGRAMMA")
          If DBdataTran Is Nothing Then
            DBcommand = New OdbcCommand(strSQL, DBdata)
          Else
            DBcommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
          End If
          ' The current row matches its own filter, so MIN has a value unless DATA is null; a null
          ' result makes CInt throw, and the whole call ends in the Catch below.
          primoriferimento = CInt(DBcommand.ExecuteScalar())
          strSQL = "SELECT MAX(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEPROGRAMMA=" & row("CHIAVEPROGRAMMA")
          If DBdataTran Is Nothing Then
            DBcommand = New OdbcCommand(strSQL, DBdata)
          Else
            DBcommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
          End If
          ultimoriferimento = CInt(DBcommand.ExecuteScalar())
        Else
          ' The phase range spans every row of that phase in the table, whatever its TIPORIGA or
          ' date.
          strSQL = "SELECT MIN(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEFASE=" & row("CHIAVEFASE")
          If DBdataTran Is Nothing Then
            DBcommand = New OdbcCommand(strSQL, DBdata)
          Else
            DBcommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
          End If
          primaconsegna = CInt(DBcommand.ExecuteScalar())
          strSQL = "SELECT MAX(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEFASE=" & row("CHIAVEFASE")
          If DBdataTran Is Nothing Then
            DBcommand = New OdbcCommand(strSQL, DBdata)
          Else
            DBcommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
          End If
          ultimaconsegna = CInt(DBcommand.ExecuteScalar())
        End If
        ' No ORDER BY is used here, so the list keeps the order in which the database returned the
        ' rows.
        listacarichi.Add(RiempiStrutturaCaricoProduzione(row, primoriferimento, ultimoriferimento, primaconsegna, ultimaconsegna))
      Next
      Return listacarichi
    Catch ex As Exception
      ' Any failure discards the partial list and returns Nothing, so callers must tell Nothing
      ' (error) apart from an empty list (no rows).
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try

  End Function

  'Ritorna la lista degli ordini simulati da fase
  '----------------------------------------------
  Public Function RecuperaListaCarichiProduzionePrevSimulatoDaFase(ByVal ChiaveFase As Integer) As ArrayList

    ' Opens a private connection with no transaction; the Finally block closes it when an
    ' exception left it open.
    Dim DBdata As New OdbcConnection
    Try
      'apertura connessione database
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      'lettura dati
      Dim RetVal As ArrayList = RecuperaListaCarichiProduzionePrevSimulatoDaFase(DBdata, Nothing, ChiaveFase)
      'chiusura connessione database
      DBdata.Close()
      Return RetVal
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try

  End Function

  ''' <summary>
  ''' Runs on a caller-owned connection without a transaction; the connection must already be open.
  ''' </summary>
  Public Function RecuperaListaCarichiProduzionePrevSimulatoDaFase(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal ChiaveFase As Integer) As ArrayList

    Try
      Return RecuperaListaCarichiProduzionePrevSimulatoDaFase(DBdata, Nothing, ChiaveFase)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Returns only the 'OL' rows of one phase, ordered by DATA, each with the same program or phase
  ''' date range used by the program/date reader; 'OL' is the code InserisciCaricoProduzioneSimulato
  ''' writes for OridineProduzionePrevisione.
  ''' </summary>
  Public Function RecuperaListaCarichiProduzionePrevSimulatoDaFase(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveFase As Integer) As ArrayList

    Try
      Dim listacarichi As New ArrayList
      Dim strSQL As String = "SELECT * FROM dt_ordprz_simu_gg WHERE CHIAVEFASE=" & ChiaveFase
      strSQL = strSQL & " AND TIPORIGA='OL'"
      strSQL = strSQL & " ORDER BY DATA"
      Dim DBcommand As OdbcCommand = Nothing
      If DBdataTran Is Nothing Then
        DBcommand = New OdbcCommand(strSQL, DBdata)
      Else
        DBcommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
      End If
      Dim DBadapter As New OdbcDataAdapter(DBcommand)
      Dim DBTable As New DataTable
      DBadapter.Fill(DBTable)
      For Each row As DataRow In DBTable.Rows
        Dim primoriferimento As Integer = 0
        Dim ultimoriferimento As Integer = 0
        Dim primaconsegna As Integer = 0
        Dim ultimaconsegna As Integer = 0
        ' A row with a positive CHIAVEPROGRAMMA gets the program range; any other row gets the
        ' range of its own phase, which is the ChiaveFase queried here.
        If row("CHIAVEPROGRAMMA") > 0 Then
          strSQL = "SELECT MIN(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEPROGRAMMA=" & row("CHIAVEPROGRAMMA")
          If DBdataTran Is Nothing Then
            DBcommand = New OdbcCommand(strSQL, DBdata)
          Else
            DBcommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
          End If
          primoriferimento = CInt(DBcommand.ExecuteScalar())
          strSQL = "SELECT MAX(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEPROGRAMMA=" & row("CHIAVEPROGRAMMA")
          If DBdataTran Is Nothing Then
            DBcommand = New OdbcCommand(strSQL, DBdata)
          Else
            DBcommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
          End If
          ultimoriferimento = CInt(DBcommand.ExecuteScalar())
        Else
          strSQL = "SELECT MIN(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEFASE=" & row("CHIAVEFASE")
          If DBdataTran Is Nothing Then
            DBcommand = New OdbcCommand(strSQL, DBdata)
          Else
            DBcommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
          End If
          primaconsegna = CInt(DBcommand.ExecuteScalar())
          strSQL = "SELECT MAX(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEFASE=" & row("CHIAVEFASE")
          If DBdataTran Is Nothing Then
            DBcommand = New OdbcCommand(strSQL, DBdata)
          Else
            DBcommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
          End If
          ultimaconsegna = CInt(DBcommand.ExecuteScalar())
        End If
        listacarichi.Add(RiempiStrutturaCaricoProduzione(row, primoriferimento, ultimoriferimento, primaconsegna, ultimaconsegna))
      Next
      ' An empty list means the phase has no 'OL' rows; Nothing is returned only on error.
      Return listacarichi
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try

  End Function

  'Ritorna la struttura del carico produzione simulato
  '---------------------------------------------------
  Public Function RecuperaCaricoProduzioneSimulato(ByVal ChiaveCaricoProd As Integer) As CaricoProduzione

    ' Unlike the list readers, the single-load readers return a new empty CaricoProduzione on
    ' failure instead of Nothing.
    Dim DBdata As New OdbcConnection
    Try
      'apertura connessione database
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      'lettura dati
      Dim RetVal As CaricoProduzione = RecuperaCaricoProduzioneSimulato(DBdata, Nothing, ChiaveCaricoProd)
      'chiusura connessione database
      DBdata.Close()
      Return RetVal
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return New CaricoProduzione
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try

  End Function

  Public Function RecuperaCaricoProduzioneSimulato(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal ChiaveCaricoProd As Integer) As CaricoProduzione

    Try
      Return RecuperaCaricoProduzioneSimulato(DBdata, Nothing, ChiaveCaricoProd)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return New CaricoProduzione
    End Try

  End Function

  ''' <summary>
  ''' Looks a load up by its CHIAVE, the key returned by InserisciCaricoProduzioneSimulato, and
  ''' fills it with the same date-range logic as the list readers.
  ''' </summary>
  Public Function RecuperaCaricoProduzioneSimulato(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveCaricoProd As Integer) As CaricoProduzione

    Try
      'setto i valori di ritorno della funzione
      Dim RetValue As New CaricoProduzione
      Dim strSQL As String = "SELECT * FROM dt_ordprz_simu_gg WHERE CHIAVE=" & ChiaveCaricoProd
      Dim DBcommand As OdbcCommand = Nothing
      If DBdataTran Is Nothing Then
        DBcommand = New OdbcCommand(strSQL, DBdata)
      Else
        DBcommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
      End If
      Dim DBadapter As New OdbcDataAdapter(DBcommand)
      Dim DBTable As New DataTable
      DBadapter.Fill(DBTable)
      ' If no row matches, the loop does not run and the empty structure created above is
      ' returned, so a missing key and an error look the same to the caller.
      For Each row As DataRow In DBTable.Rows
        Dim primoriferimento As Integer = 0
        Dim ultimoriferimento As Integer = 0
        Dim primaconsegna As Integer = 0
        Dim ultimaconsegna As Integer = 0
        If row("CHIAVEPROGRAMMA") > 0 Then
          strSQL = "SELECT MIN(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEPROGRAMMA=" & row("CHIAVEPROGRAMMA")
          If DBdataTran Is Nothing Then
            DBcommand = New OdbcCommand(strSQL, DBdata)
          Else
            DBcommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
          End If
          primoriferimento = CInt(DBcommand.ExecuteScalar())
          strSQL = "SELECT MAX(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEPROGRAMMA=" & row("CHIAVEPROGRAMMA")
          If DBdataTran Is Nothing Then
            DBcommand = New OdbcCommand(strSQL, DBdata)
          Else
            DBcommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
          End If
          ultimoriferimento = CInt(DBcommand.ExecuteScalar())
        Else
          strSQL = "SELECT MIN(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEFASE=" & row("CHIAVEFASE")
          If DBdataTran Is Nothing Then
            DBcommand = New OdbcCommand(strSQL, DBdata)
          Else
            DBcommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
          End If
          primaconsegna = CInt(DBcommand.ExecuteScalar())
          strSQL = "SELECT MAX(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEFASE=" & row("CHIAVEFASE")
          If DBdataTran Is Nothing Then
            DBcommand = New OdbcCommand(strSQL, DBdata)
          Else
            DBcommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
          End If
          ultimaconsegna = CInt(DBcommand.ExecuteScalar())
        End If
        ' Each row overwrites RetValue, so if several rows shared the key only the last one read
        ' would be returned.
        RetValue = RiempiStrutturaCaricoProduzione(row, primoriferimento, ultimoriferimento, primaconsegna, ultimaconsegna)
      Next
      Return RetValue
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return New CaricoProduzione
    End Try

  End Function

  'Inserisce un carico simulato nella tabella dt_ordprz_simu_gg
  '------------------------------------------------------------
  Public Function InserisciCaricoProduzioneSimulato(ByVal TipoRiga As TipoRigaCaricoProduzione, _
                                                    ByVal Data As Integer, _
                                                    ByVal ChiaveOrdine As Integer, _
                                                    ByVal ChiaveFase As Integer, _
                                                    ByVal ChiaveProgramma As Integer, _
                                                    ByVal CodiceProdotto As String, _
                                                    ByVal UM As String, _
                                                    ByVal Quantita As Decimal, _
                                                    ByVal TempoTotale As Decimal, _
                                                    ByVal Impianto As String, _
                                                    ByVal LineaProduzione As String, _
                                                    ByVal Reparto As String) As Integer

    ' Opens a connection and a transaction of its own, commits only when the worker returns a
    ' positive key and rolls back otherwise.
    Dim DBdata As New OdbcConnection
    Dim DBTran As OdbcTransaction = Nothing
    Try
      'apertura connessione database
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      'inizio transazione
      DBTran = DBdata.BeginTransaction
      'esecuzione query
      Dim RetVal As Integer = InserisciCaricoProduzioneSimulato(DBdata, DBTran, TipoRiga, Data, ChiaveOrdine, ChiaveFase, ChiaveProgramma, CodiceProdotto, _
                                                                UM, Quantita, TempoTotale, Impianto, LineaProduzione, Reparto)
      ' The worker reports failure by returning 0 instead of throwing, so the zero check turns
      ' that result into an exception here so that the transaction is rolled back.
      If RetVal <= 0 Then
        Throw New Exception("er_InserisciCaricoProduzioneSimulato")
      End If
      'commit della transazione
      DBTran.Commit()
      'chiusura del database
      DBdata.Close()
      'setto il valore di ritorno
      Return RetVal
    Catch ex As Exception
      If Not DBTran Is Nothing Then DBTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return 0
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try

  End Function

  ''' <summary>
  ''' Inserts one row with a key computed as MAX(CHIAVE)+1 and returns that key, or 0 on any
  ''' failure; DBdata must be open, and DBdataTran must be its pending transaction when one exists.
  ''' </summary>
  Public Function InserisciCaricoProduzioneSimulato(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                                    ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                    ByVal TipoRiga As TipoRigaCaricoProduzione, _
                                                    ByVal Data As Integer, _
                                                    ByVal ChiaveOrdine As Integer, _
                                                    ByVal ChiaveFase As Integer, _
                                                    ByVal ChiaveProgramma As Integer, _
                                                    ByVal CodiceProdotto As String, _
                                                    ByVal UM As String, _
                                                    ByVal Quantita As Decimal, _
                                                    ByVal TempoTotale As Decimal, _
                                                    ByVal Impianto As String, _
                                                    ByVal LineaProduzione As String, _
                                                    ByVal Reparto As String) As Integer

    Try

      'preparazione della stringa SQL ed esecuzione della query
      Dim NewChiave As Integer = 1
      Dim strSQL As String = "SELECT MAX(CHIAVE) FROM dt_ordprz_simu_gg"
      ' The MAX query runs inside the caller's transaction, so the key is worked out against the
      ' same uncommitted view the insert will use.
      Dim dbcommand As New OdbcCommand(strSQL, DBdata, DBdataTran)
      ' Concatenating with "" turns a DBNull result (empty table) into "", which leaves NewChiave
      ' at 1; with MAX 41 the new key is 42.
      Dim MaxChiave As String = dbcommand.ExecuteScalar() & ""
      'calcolo della nuova chiave per dt_ordprz_simu_gg
      If MaxChiave <> "" Then
        NewChiave = Integer.Parse(MaxChiave) + 1
      End If

      'preparazione della stringa SQL ed esecuzione della query
      strSQL = "INSERT INTO dt_ordprz_simu_gg (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
      strSQL = strSQL & "TIPORIGA,DATA,CHIAVEORDINE,CHIAVEFASE,CHIAVEPROGRAMMA,CODICEPRODOTTO,UM,QUANTITA,TEMPOTOTALE,IMPIANTO,LINEAPRODUZIONE,REPARTO)"
      strSQL = strSQL & " VALUES(0,'','',"
      ' The user name has its apostrophes doubled so it stays a single SQL string literal.
      strSQL = strSQL & "CURRENT_TIMESTAMP,'" & Replace(Login.Utente, "'", "''") & "','" & Login.ApplicazioneDelTab & "',"
      strSQL = strSQL & "'" & Utility.ValidateString(Login.Azienda, MatchType.Exact) & "','',"
      strSQL = strSQL & NewChiave & ","
      ' Maps the enum to the two-letter TIPORIGA code: OR, OP, OL or PP. Any other value adds no
      ' literal and no comma, so the value list is one short and the insert fails, returning 0.
      Select Case TipoRiga
        Case TipoRigaCaricoProduzione.OridineProduzioneRilevato
          strSQL = strSQL & "'OR',"
        Case TipoRigaCaricoProduzione.OrdineProduzioneProgrammato
          strSQL = strSQL & "'OP',"
        Case TipoRigaCaricoProduzione.OridineProduzionePrevisione
          strSQL = strSQL & "'OL',"
        Case TipoRigaCaricoProduzione.PropostaProduzione
          strSQL = strSQL & "'PP',"
      End Select
      ' DATA and the three keys are integers and go in unquoted.
      strSQL = strSQL & Data & ","
      strSQL = strSQL & ChiaveOrdine & ","
      strSQL = strSQL & ChiaveFase & ","
      strSQL = strSQL & ChiaveProgramma & ","
      strSQL = strSQL & "'" & Utility.ValidateString(CodiceProdotto, MatchType.Exact) & "',"
      strSQL = strSQL & "'" & Utility.ValidateString(UM, MatchType.Exact) & "',"
      ' Decimal.ToString follows the current culture, so a comma separator is turned into a dot to
      ' form a SQL numeric literal; 12.3456789 rounded to 6 places is written as 12.345679.
      ' TempoTotale below keeps 8 places.
      strSQL = strSQL & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
      strSQL = strSQL & Math.Round(TempoTotale, 8).ToString.Replace(",", ".") & ","
      strSQL = strSQL & "'" & Utility.ValidateString(Impianto, MatchType.Exact) & "',"
      strSQL = strSQL & "'" & Utility.ValidateString(LineaProduzione, MatchType.Exact) & "',"
      strSQL = strSQL & "'" & Utility.ValidateString(Reparto, MatchType.Exact) & "')"
      dbcommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
      ' Exactly one affected row counts as success; any other count raises an exception that the
      ' Catch turns into a return value of 0.
      If dbcommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_insert_dt_ordiniproduzione_simulazpr")
      Return NewChiave

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      ' Keys start at 1, so 0 can only mean failure; the wrapper overload relies on this to decide
      ' whether to roll back.
      Return 0
    End Try

  End Function

  'Cancella i carichi simulati da una certa data in poi e in un impianto specifico
  '-------------------------------------------------------------------------------
  Public Function EliminaCaricoProduzioneSimulatoDaImpiantoData(ByVal ImpiantoProd As String, _
                                                                ByVal Data As Integer) As Boolean

    ' Deletes inside a transaction of its own and commits only when the worker reports success.
    Dim DBdata As New OdbcConnection
    Dim DBTran As OdbcTransaction = Nothing
    Try
      'apertura connessione database
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      'inizio transazione
      DBTran = DBdata.BeginTransaction
      'esecuzione query
      If Not EliminaCaricoProduzioneSimulatoDaImpiantoData(DBdata, DBTran, ImpiantoProd, Data) Then
        Throw New Exception("er_EliminaCaricoProduzioneSimulatoDaImpiantoData")
      End If
      'commit della transazione
      DBTran.Commit()
      'chiusura del database
      DBdata.Close()
      Return True
    Catch ex As Exception
      If Not DBTran Is Nothing Then DBTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try

  End Function

  ''' <summary>
  ''' Removes every simulated load of one plant on or after the given day, on the caller's
  ''' connection and transaction.
  ''' </summary>
  Public Function EliminaCaricoProduzioneSimulatoDaImpiantoData(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                                                ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                                ByVal ImpiantoProd As String, _
                                                                ByVal Data As Integer) As Boolean

    Try
      Dim Campi As New System.Collections.Specialized.StringCollection
      ' Day values are integers, so the condition compares them directly without quotes.
      Campi.Add("DATA>=" & Data)
      ' The plant name has its apostrophes doubled. DATA is matched from the given day onward, so
      ' rows on that day and on later ones are removed.
      Campi.Add("IMPIANTO='" & Replace(ImpiantoProd, "'", "''") & "'")
      ' Only a negative count is treated as failure; deleting zero rows still returns True.
      If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_simu_gg", Campi, True) < 0 Then
        Throw New Exception("er_delete_dt_ordiniproduzione_simulazpr_gg")
      End If
      'setto il valore di ritorno
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try

  End Function

  'Cancella un carico simulato
  '---------------------------
  Public Function EliminaCaricoProduzioneSimulato(ByVal ChiaveRiga As Integer) As Boolean

    ' Single-row delete in a transaction of its own; a False from the worker rolls it back.
    Dim DBdata As New OdbcConnection
    Dim DBTran As OdbcTransaction = Nothing
    Try
      'apertura connessione database
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      'inizio transazione
      DBTran = DBdata.BeginTransaction
      'esecuzione query
      If Not EliminaCaricoProduzioneSimulato(DBdata, DBTran, ChiaveRiga) Then
        Throw New Exception("er_EliminaCaricoProduzioneSimulato")
      End If
      'commit della transazione
      DBTran.Commit()
      'chiusura del database
      DBdata.Close()
      Return True
    Catch ex As Exception
      If Not DBTran Is Nothing Then DBTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try

  End Function

  ''' <summary>
  ''' Deletes the one load with the given CHIAVE; the call fails unless exactly one row is removed.
  ''' </summary>
  Public Function EliminaCaricoProduzioneSimulato(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                                  ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                  ByVal ChiaveRiga As Integer) As Boolean

    Try
      Dim Campi As New System.Collections.Specialized.StringCollection
      Campi.Add("CHIAVE=" & ChiaveRiga)
      ' A key that matches no row gives a count of 0, which is treated as failure here, unlike the
      ' plant and program deletes.
      If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_simu_gg", Campi, True) <> 1 Then
        Throw New Exception("er_DeleteRecord")
      End If
      'setto il valore di ritorno
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try

  End Function

  'Cancella dalla tabella dt_ordprz_simu_gg tutti i carichi simulati relativi ad una certa chiave programma
  '--------------------------------------------------------------------------------------------------------
  Public Function EliminaCaricoProduzioneSimulatoDaProgramma(ByVal ChiaveProgramma As Integer) As Boolean

    ' Removes all loads of a program in a transaction of its own, committing only when the worker
    ' succeeds.
    Dim DBdata As New OdbcConnection
    Dim DBTran As OdbcTransaction = Nothing
    Try
      'apertura connessione database
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      'inizio transazione
      DBTran = DBdata.BeginTransaction
      'esecuzione query
      If Not EliminaCaricoProduzioneSimulatoDaProgramma(DBdata, DBTran, ChiaveProgramma) Then
        Throw New Exception("er_EliminaCaricoProduzioneSimulatoDaProgramma")
      End If
      'commit della transazione
      DBTran.Commit()
      'chiusura del database
      DBdata.Close()
      Return True
    Catch ex As Exception
      If Not DBTran Is Nothing Then DBTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try

  End Function

  ''' <summary>
  ''' Deletes every row with the given CHIAVEPROGRAMMA; the program need not have any rows.
  ''' </summary>
  Public Function EliminaCaricoProduzioneSimulatoDaProgramma(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                                             ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                             ByVal ChiaveProgramma As Integer) As Boolean

    Try
      Dim Campi As New System.Collections.Specialized.StringCollection
      Campi.Add("CHIAVEPROGRAMMA=" & ChiaveProgramma)
      ' Zero deleted rows is accepted; only a negative count from DeleteRecord means failure.
      If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_simu_gg", Campi, True) < 0 Then
        Throw New Exception("er_DeleteRecord")
      End If
      'setto il valore di ritorno
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try

  End Function

  'Allunga o accorcia il carico prod simulato allungando o accorciando sia la rispettiva fase
  '------------------------------------------------------------------------------------------
  Public Function ModificaTempoCaricoProduzioneSimulato(ByVal ChiaveCarico As Integer, _
                                                        ByVal TempoDaSommare As Decimal, _
                                                        ByVal QuantitaDaSommare As Decimal) As Boolean

    ' Adds TempoDaSommare and QuantitaDaSommare to a simulated load through the overload that
    ' takes a connection and transaction. All of that overload's changes are committed together,
    ' or rolled back together when it returns False or throws.
    Dim DBdata As New OdbcConnection
    Dim DBTran As OdbcTransaction = Nothing
    Try
      'apertura connessione database
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      'inizio transazione
      DBTran = DBdata.BeginTransaction
      'esecuzione query
      If Not ModificaTempoCaricoProduzioneSimulato(DBdata, DBTran, ChiaveCarico, TempoDaSommare, QuantitaDaSommare) Then
        ' The worker signals failure with False, so it is turned into an exception here to reach
        ' the rollback in the Catch.
        Throw New Exception("er_ModificaTempoCaricoProduzioneSimulato")
      End If
      'conferma della transazione
      DBTran.Commit()
      'chiusura del database
      DBdata.Close()
      Return True
    Catch ex As Exception
      If Not DBTran Is Nothing Then DBTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try

  End Function

End Class
