' Maintains loan headers in dt_finan_head and their instalment rows: it edits a header and then
' regenerates its instalments or moves them to a new account, settles and reopens a loan, deletes
' it, and handles its document counter and record lock. Most operations come as two overloads. The
' public one opens its own ODBC connection from Login.DBAziendaString, starts a transaction, calls
' the overload that takes a connection and transaction, then commits, or rolls back on failure.
' The transactional overloads only log and return False (or 0), so the owner of the transaction
' has to roll it back. ImpostaModalitaFinanziamento reads the lock state and calls the lock and
' unlock methods to choose between read-only and modify mode.
Imports System.IO
Imports System.Data.Odbc
Imports System.Web

Partial Public Class FunzioniAnagraficheCoge

#Region "Finanziamenti"

  ''' <summary>
  ''' Modifica una testata di finanziamento
  ''' </summary>
  Public Function ModificaFinanziamento(ByRef DBData As OdbcConnection,
                                        ByRef DBDataTran As OdbcTransaction,
                                        ByVal Chiave As Integer,
                                        ByVal Conto As String,
                                        ByVal Descrizione As String,
                                        ByVal Banca As String,
                                        ByVal DataContratto As Integer,
                                        ByVal NumRate As Integer,
                                        ByVal TipoTasso As TipoTasso,
                                        ByVal Valuta As String,
                                        ByVal Cambio As Decimal,
                                        ByVal ImportoTot As Decimal,
                                        ByVal PercInter As Decimal,
                                        ByVal GGPag As Integer,
                                        ByVal PagFineMese As Boolean,
                                        ByVal DataInizioPag As Integer,
                                        ByVal Cadenza As TelnoVan.TelnoVan.Periodo) As Boolean
    ' Runs entirely inside the caller's transaction. Any failure, whether thrown here or reported
    ' as False by a helper, ends in the catch with False, and nothing already written is undone.
    ' The caller has to roll back so that the header update and the instalment rewrite stay
    ' consistent.
    Try

      'Definizione delle variabili
      Dim TestataFinan As TestataFinanziamento = RecuperaTestataFinanziamento(DBData, DBDataTran, Chiave)
      ' A key of zero or less in the returned header means it could not be read, so the method
      ' stops before any write.
      If TestataFinan.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFinanziamento_" & Chiave)

      'Verifica se devo ricalcolare le rate
      Dim RicalcoloRate As Boolean = False
      ' Compares the stored header with the new values. Only amount, interest, currency and
      ' exchange rate (here and on the next line), plus the schedule fields below, force the
      ' instalments to be rebuilt. Description, bank, rate type and account do not.
      If TestataFinan.ImportoTot <> ImportoTot OrElse TestataFinan.PercInteressi <> PercInter Then RicalcoloRate = True
      ' Null currencies count as empty and are trimmed, so a stored Nothing and a new "" are
      ' treated as equal.
      If If(TestataFinan.Valuta, "").Trim() <> If(Valuta, "").Trim() OrElse TestataFinan.Cambio <> Cambio Then RicalcoloRate = True

      ' Any change to contract date, number of instalments, payment day, end-of-month flag, first
      ' payment date or frequency changes the due dates, so the whole schedule is regenerated.
      If (TestataFinan.DataContratto <> DataContratto OrElse TestataFinan.NumRate <> NumRate OrElse
          TestataFinan.GGPag <> GGPag OrElse TestataFinan.PagFineMese <> PagFineMese OrElse
          TestataFinan.DataInizioPag <> DataInizioPag) OrElse TestataFinan.Cadenza <> Cadenza Then RicalcoloRate = True

      ' ImportoTotVal is stored in IMPORTOTOTVA. It equals ImportoTot when the loan currency is
      ' the company currency and is converted otherwise.
      Dim ImportoTotVal As Decimal = ImportoTot
      'Controlla cambio
      If Cambio = 0 Then Throw New Exception("er_Cambio")
      ' Currency codes are compared case-insensitively and trimmed. For example, ImportoTot 1000
      ' with Cambio 1.1 gives 909.090909, rounded half away from zero to 6 decimals. The zero
      ' check just above keeps this division safe, and it applies even when no conversion happens.
      If If(Valuta, "").Trim().ToUpper() <> If(Login.ValutaAzienda, "").Trim().ToUpper() Then ImportoTotVal = Math.Round(ImportoTot / Cambio, 6, MidpointRounding.AwayFromZero)

      ' Total interest is a flat percentage of the whole amount: 1000 at 3.5 gives 35.000000.
      Dim TotInteressi As Decimal = Math.Round((ImportoTot * PercInter) / 100, 6, MidpointRounding.AwayFromZero)

      ' The header is rewritten in full on every call, whether or not the instalments are later
      ' recalculated.
      Dim StrSql As String = "UPDATE dt_finan_head SET "
      ' Audit columns record the timestamp, the user and the application on every update.
      StrSql &= "PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
      ' Text fields are trimmed, null becomes empty, and each passes through
      ' Utility.ValidateString with the SQL-string mode before it is quoted.
      StrSql &= "CONTO = '" & Utility.ValidateString(If(Conto, "").Trim(), TelnoVan.TelnoVan.MatchType.ForSQLString) & "',"
      StrSql &= "DESCRIZIONE = '" & Utility.ValidateString(If(Descrizione, "").Trim(), TelnoVan.TelnoVan.MatchType.ForSQLString) & "',"
      StrSql &= "BANCA = '" & Utility.ValidateString(If(Banca, "").Trim(), TelnoVan.TelnoVan.MatchType.ForSQLString) & "',"
      ' Dates are integers and go into the SQL unquoted.
      StrSql &= "DATACONTRATTO = " & DataContratto & ","
      StrSql &= "NUMRATE = " & NumRate & ","
      ' The enum value is concatenated into the SQL as its numeric value.
      StrSql &= "TIPOTASSO = " & TipoTasso & ","
      StrSql &= "VALUTA = '" & Utility.ValidateString(If(Valuta, "").Trim(), TelnoVan.TelnoVan.MatchType.ForSQLString) & "',"
      ' Decimal.ToString follows the current culture, so a comma decimal separator is replaced
      ' with a dot to keep the SQL literal valid.
      StrSql &= "CAMBIO = " & Math.Round(Cambio, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & ","
      StrSql &= "IMPORTOTOT = " & Math.Round(ImportoTot, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & ","
      StrSql &= "IMPORTOTOTVA = " & Math.Round(ImportoTotVal, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & ","
      StrSql &= "PERCINTER = " & Math.Round(PercInter, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & ","
      StrSql &= "TOTINTERESSI = " & Math.Round(TotInteressi, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & ","
      StrSql &= "GGPAG = " & GGPag & ","
      ' The Boolean is stored as an integer through Utility.Convert_BooleanToInt.
      StrSql &= "PAGFINEMESE = " & Utility.Convert_BooleanToInt(PagFineMese) & ","
      StrSql &= "DATAINIZIOPAG = " & DataInizioPag & ","
      ' The frequency enum is written as its numeric value, like TIPOTASSO.
      StrSql &= "CADENZA = " & Cadenza

      ' Limits the update to rows of the current company or rows with no company, and only rows
      ' with an empty or null STATO. A header outside these conditions matches nothing.
      StrSql &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" &
                " AND (STATO IS NULL OR STATO = '')" &
                " AND CHIAVE = " & Chiave

      ' The command is bound to the caller's connection and transaction, so it can be rolled back
      ' together with the row changes.
      Dim CMD As OdbcCommand = New OdbcCommand(StrSql, DBData, DBDataTran)
      ' Exactly one row must change. Zero rows (wrong key, another company, or a non-empty STATO)
      ' aborts before the instalments are touched.
      If CMD.ExecuteNonQuery <> 1 Then Throw New Exception("er_UPDATE dt_finan_head " & Chiave)

      'Modifica le rate
      If RicalcoloRate Then
        'Devo ricalcolare le rate

        'Cancello tutte le vecchie rate dal finanziamento/rateo
        If EliminaRigheFinanziamento(DBData, DBDataTran, Chiave) = False Then Throw New Exception("er_EliminaRigheFinanziamento_" & Chiave)

        ' Starts at the full amount and is reduced by each instalment. After the loop it holds the
        ' rounding residue.
        Dim TotQuotaCapitale As Decimal = ImportoTot

        'Ricalcola la quota capitale utilizzando il totale in valuta aziendale
        Dim QuotaCapitale As Decimal = Math.Round(ImportoTot / NumRate, 6, MidpointRounding.AwayFromZero)
        ' The integer contract date is converted to text and parsed as an eight-digit
        ' year-month-day value. Any other shape throws a FormatException, which the catch turns
        ' into False.
        Dim DataVal As Date = Date.ParseExact(DataContratto, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
        ' After the loop this holds the key of the last inserted instalment, the one that absorbs
        ' the residue. It stays 0 if nothing was inserted.
        Dim Chiave_Riga As Integer = 0
        Dim Interessi As Decimal = 0

        ' Instalments are indexed from 0, and each index is passed to CalcolaScadenzaRata together
        ' with the schedule settings to get its due date.
        For Rata As Integer = 0 To NumRate - 1
          ' An empty due date aborts the regeneration. The old rows are already deleted, so the
          ' caller must roll back.
          Dim ScadRata As String = CalcolaScadenzaRata(Rata, DataVal, GGPag, PagFineMese, DataInizioPag, Cadenza)
          ' The same check also catches a Nothing result, because Nothing is first turned into an
          ' empty string.
          If If(ScadRata, "").Trim() = "" Then Throw New Exception("er_CalcolaScadenzaRata_" & Rata)
          'Ricalcola gli interessi per la rata corrente
          Interessi = Math.Round((QuotaCapitale * PercInter) / 100, 6, MidpointRounding.AwayFromZero)
          'Non modifico gli importi di credito ed interessi, ma li calcolo sullo stesso tasso attuale
          Chiave_Riga = InserisciRigaFinanziamento(DBData, DBDataTran, TestataFinan.Chiave, TestataFinan.Numero, DataContratto, Conto, ScadRata, Valuta, Cambio, QuotaCapitale, PercInter, Interessi)
          ' A key of zero or less means the insert failed, which aborts the whole rebuild.
          If Chiave_Riga <= 0 Then Throw New Exception("er_InserisciRigaFinanziamento_" & Rata)
          ' Tracks what is left: 1000 minus three shares of 333.333333 leaves 0.000001.
          TotQuotaCapitale -= QuotaCapitale
        Next

        'Se necessario devo rimettere il resto della quota capitale nell'ultima rata
        If TotQuotaCapitale <> 0 Then
          ' Only runs when a row was inserted, meaning Chiave_Riga is non-zero.
          If Chiave_Riga Then
            ' The last row is read back so its stored date, account, currency and rate can be
            ' passed unchanged to the update.
            Dim RigaFin As RigaFinanziamento = RecuperaRigaFinanziamento(DBData, DBDataTran, Chiave_Riga)
            If RigaFin.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFinanziamento_" & Chiave_Riga)
            ' Adds the residue to the last instalment, so 333.333333 becomes 333.333334 and the
            ' instalments add up exactly to ImportoTot.
            QuotaCapitale = RigaFin.ImportoTot + TotQuotaCapitale
            ' The interest is recomputed on the adjusted share, so the last row's interest also
            ' reflects the residue.
            Interessi = Math.Round((QuotaCapitale * PercInter) / 100, 6, MidpointRounding.AwayFromZero)
            ' Only the amount and the interest change. The other fields are copied from the row as
            ' read.
            If Not ModificaRigaFinanziamento(DBData, DBDataTran, RigaFin.Chiave, RigaFin.DataScad, RigaFin.Conto, RigaFin.Valuta, RigaFin.Cambio, QuotaCapitale, RigaFin.PercInteressi, Interessi) Then Throw New Exception("er_ModificaRigaFinanziamento_" & RigaFin.Chiave)
          End If
        End If
      ElseIf If(TestataFinan.Conto, "").Trim() <> If(Conto, "").Trim() Then
        'Non devo ricalcolare le rate
        'Devo modificare il conto contabile delle rate
        Dim ListaRate As ArrayList = RecuperaListaRateDaFinanziamento(DBData, DBDataTran, TestataFinan.Chiave, False, False, False) 'torna le righe ordinate per Data di Scadenza
        ' Nothing means the rows could not be retrieved. An empty list simply skips the loop.
        If ListaRate Is Nothing Then Throw New Exception("er_RecuperaListaRateDaFinanziamento_" & TestataFinan.Chiave)
        ' This branch runs only when the schedule is unchanged but the account differs, so each
        ' existing instalment is moved to the new account.
        For Each RigaFin As RigaFinanziamento In ListaRate
          ' Amounts, rate and interest are taken from the existing row, so only CONTO changes.
          If Not ModificaRigaFinanziamento(DBData, DBDataTran, RigaFin.Chiave, RigaFin.DataScad, If(Conto, "").Trim(), RigaFin.Valuta, RigaFin.Cambio, RigaFin.ImportoTot, RigaFin.PercInteressi, RigaFin.TotInteressi) Then Throw New Exception("er_ModificaRigaFinanziamento_" & RigaFin.Chiave)
        Next
      End If

      'Esco con esito positivo
      Return True

    Catch objException As Exception
      ' The error is logged with the current user. Rolling back is left to the caller.
      Utility.LogRecord(objException, Login.Utente)
      Return False
    End Try
  End Function

    ''' <summary>
    ''' Salva nella tabella dt_contatori il nuovo valore del contatore Finanziamento.
    ''' Viene eseguito fuori transazione
    ''' </summary>
    Public Function SettaContatoreFinanziamento(ByVal NumeroFinanz As String,
                                                ByVal AnnoContatore As Integer,
                                                ByVal listConfNumDoc As ArrayList) As Boolean
    ' Opens its own connection and transaction around the transactional overload, for callers that
    ' have none.
    Dim DBData As New OdbcConnection
    ' Starts as Nothing so the catch can tell whether the transaction was ever started.
    Dim DBDataTran As OdbcTransaction = Nothing

    Try

      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      DBDataTran = DBData.BeginTransaction()

      ' The overload that takes the connection and transaction does the work. A False result
      ' becomes an exception here so that the rollback path runs.
      If SettaContatoreFinanziamento(DBData, DBDataTran, NumeroFinanz, AnnoContatore, listConfNumDoc) = False Then Throw New Exception("er_SettaContatoreFinanziamento")

      'Concludo la transazione
      DBDataTran.Commit()
      ' Closed here on success. The Finally block covers the failure paths.
      DBData.Close()

      'Esco con esito positivo
      Return True

    Catch objException As Exception
      Utility.LogRecord(objException, Login.Utente)
      ' Rolls back only if BeginTransaction succeeded. If Open failed there is nothing to undo.
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Return False
    Finally
      ' Guarantees the connection is closed on every exit, including after a failed Open or
      ' Commit.
      If DBData.State <> ConnectionState.Closed Then DBData.Close()
    End Try

  End Function

  ''' <summary>
  ''' Salva nella tabella dt_contatori il nuovo valore del contatore Fatture di Acquisto.
  ''' Viene eseguito all'interno di una transazione gia' aperta
  ''' </summary>
  Public Function SettaContatoreFinanziamento(ByRef DBdata As OdbcConnection,
                                              ByRef DBdataTran As OdbcTransaction,
                                              ByVal NumeroFinanz As String,
                                              ByVal AnnoContatore As Integer,
                                              ByVal listConfNumDoc As ArrayList) As Boolean
    Try
      ' A FunzioniPegasoWeb helper is built from the same Login, so it works for the same company
      ' and user.
      Dim myfunzionipwkweb As New FunzioniPegasoWeb(Login)
      ' The number, year and list are passed unchanged to SettaContatoreNumeroDoc together with
      ' the caller's transaction.
      If myfunzionipwkweb.SettaContatoreNumeroDoc(DBdata, DBdataTran, NumeroFinanz, AnnoContatore, listConfNumDoc) = False Then Throw New Exception("er_SettaContatoreNumeroDoc")

      'Esco con esito positivo
      Return True

    Catch objException As Exception
      Utility.LogRecord(objException, Login.Utente)
      Return False
    End Try
  End Function

    ''' <summary>
    ''' Funzione che sblocca il contatore delle Finanziameni dopo la duplicazione
    ''' </summary>
    ''' <param name="SessionID">Login.SessionID</param>
    ''' <remarks></remarks>
    Public Function SbloccaContatoreFinanziamenti(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
    ' Same own-connection wrapper as the counter setter: open, begin, delegate, commit, and roll
    ' back on failure.
    Dim DBData As New OdbcConnection
    Dim DBDataTran As OdbcTransaction = Nothing

    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      DBDataTran = DBData.BeginTransaction()

      ' A False result from the transactional overload becomes an exception so that the
      ' transaction is rolled back.
      If SbloccaContatoreFinanziamenti(DBData, DBDataTran, SbloccaInteroLogin, SessionID) = False Then Throw New Exception("er_SbloccaContatoreFinanziamenti")

      DBDataTran.Commit()
      DBData.Close()
      Return True

    Catch ex As System.Exception
      Utility.LogRecord(ex, Login.Utente)
      ' Rolls back only if the transaction had been started.
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Return False
    Finally
      If DBData.State <> ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Funzione che sblocca il contatore delle Finanziameni dopo la duplicazione
  ''' </summary>
  ''' <param name="SessionID">Login.SessionID</param>
  ''' <remarks></remarks>
  Public Function SbloccaContatoreFinanziamenti(ByRef DBData As OdbcConnection,
                                                ByRef DBDataTran As OdbcTransaction,
                                                ByVal SbloccaInteroLogin As Boolean,
                                                Optional ByVal SessionID As String = "SessionID") As Boolean
    Try
      ' Delegates to FunzioniPegasoWeb.SbloccaContatore, passing the unlock scope and session
      ' along with an empty final argument.
      Dim myfunzionipwkweb As New FunzioniPegasoWeb(Login)

      If myfunzionipwkweb.SbloccaContatore(DBData, DBDataTran, SbloccaInteroLogin, SessionID, "") = False Then Throw New Exception("er_SbloccaContatore")

      Return True

    Catch ex As System.Exception
      ' Only logs and returns False. The caller owns the transaction.
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Blocca il record da gestire
  ''' </summary>
  Public Function BloccaRecordFinanziamento(ByVal ChiaveFinan As Integer) As Boolean

    ' Wraps the lock in a transaction of its own, so the lock record is committed immediately and
    ' visible to other sessions.
    Dim DBData As New OdbcConnection
    Dim DBDataTran As OdbcTransaction = Nothing

    Try

      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      DBDataTran = DBData.BeginTransaction()

      ' The transactional overload reports failure as False, which this wrapper turns into a
      ' rollback.
      If BloccaRecordFinanziamento(DBData, DBDataTran, ChiaveFinan) = False Then Throw New Exception("er_BloccaRecordFinanziamento_" & ChiaveFinan)

      'Concludo la transazione
      DBDataTran.Commit()
      DBData.Close()

      'Esco con esito positivo
      Return True

    Catch objException As Exception
      Utility.LogRecord(objException, Login.Utente)
      ' Undoes any partial lock write if the commit did not happen.
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Return False
    Finally
      If DBData.State <> ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Blocca il record da gestire
  ''' </summary>
  Public Function BloccaRecordFinanziamento(ByRef DBdata As OdbcConnection,
                                            ByRef DBdataTran As OdbcTransaction,
                                            ByVal ChiaveFinan As Integer) As Boolean
    Try

      ' The lock is identified by the table name plus a "CHIAVE=<key>" entry, the same form
      ' ImpostaModalitaFinanziamento uses to check it.
      Dim listachiaveval As New Specialized.StringCollection

      listachiaveval.Add("CHIAVE=" & ChiaveFinan)

      ' A lock is written only when none exists. If the record is already locked, by this session
      ' or another, nothing is written and the method returns True.
      If Utility.IsDBRecordLock(DBdata, DBdataTran, listachiaveval, "dt_finan_head").isLock = False Then
        ' A failed lock write becomes an exception and makes the method return False.
        If Utility.DBRecordLock(DBdata, DBdataTran, "dt_finan_head", listachiaveval, True, "SessionID") = False Then Throw New Exception("er_BloccaRecord")
      End If

      Return True

    Catch ex As System.Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Sblocca il record bloccato precedentemente
  ''' </summary>
  Public Function SbloccaRecordFinanziamento(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = Nothing) As Boolean

    ' Own-connection wrapper for the unlock. A Nothing SessionID is passed through unchanged.
    Dim DBData As New OdbcConnection
    Dim DBDataTran As OdbcTransaction = Nothing

    Try

      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      DBDataTran = DBData.BeginTransaction()

      ' A False result from the transactional overload is raised as an exception so that the
      ' rollback runs.
      If SbloccaRecordFinanziamento(DBData, DBDataTran, SbloccaInteroLogin, SessionID) = False Then Throw New Exception("er_SbloccaRecordFattureVendita")

      'Concludo la transazione
      DBDataTran.Commit()
      DBData.Close()

      'Esco con esito positivo
      Return True

    Catch objException As Exception
      Utility.LogRecord(objException, Login.Utente)
      ' Rolls back only when BeginTransaction has succeeded.
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Return False
    Finally
      If DBData.State <> ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Sblocca il record bloccato precedentemente
  ''' </summary>
  Public Function SbloccaRecordFinanziamento(ByRef DBdata As OdbcConnection,
                                             ByRef DBdataTran As OdbcTransaction,
                                             ByVal SbloccaInteroLogin As Boolean,
                                             Optional ByVal SessionID As String = Nothing) As Boolean

    Try

      ' Removes dt_finan_head locks according to SbloccaInteroLogin and SessionID. The error
      ' message includes the session for the log.
      If Utility.UnLockDBRecord(DBdata, DBdataTran, "dt_finan_head", SbloccaInteroLogin, SessionID) = False Then Throw New Exception("er_Unlock_dt_finan_head " & SessionID)

      Return True

    Catch objException As Exception
      Utility.LogRecord(objException, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Funzione che testa se un record e' bloccato o meno e utilizza i valori della pagina...
  ''' </summary>
  Public Function ImpostaModalitaFinanziamento(ByVal ChiaveFinan As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda

    ' Runs the lock check and any lock or unlock it triggers inside one transaction, committed
    ' before the mode is returned.
    Dim DBData As New OdbcConnection
    Dim DBDataTran As OdbcTransaction = Nothing

    Try

      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      DBDataTran = DBData.BeginTransaction()

      ' RecordLock is passed ByRef, so the caller receives the lock state read by the
      ' transactional overload.
      Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda = ImpostaModalitaFinanziamento(DBData, DBDataTran, ChiaveFinan, RecordLock, ModalitaDaImpostare)
      'Concludo la transazione
      DBDataTran.Commit()
      DBData.Close()

      'Esco con esito positivo
      Return Modalita

    Catch objException As Exception
      Utility.LogRecord(objException, Login.Utente)
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      ' On failure the result is 0 converted to the enum, not a mode chosen by the logic below.
      Return 0

    Finally
      If DBData.State <> ConnectionState.Closed Then DBData.Close()
    End Try

  End Function

  ''' <summary>
  ''' Funzione che testa se un record e' bloccato o meno e utilizza i valori della pagina...
  ''' </summary>
  Public Function ImpostaModalitaFinanziamento(ByRef DBdata As OdbcConnection,
                                               ByRef DBdataTran As OdbcTransaction,
                                               ByVal ChiaveFinan As Integer,
                                               ByRef RecordLock As TelnoVan.TelnoVan.RecordLock,
                                               Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
    Try
      ' Starts as Undefined. Every branch below overwrites it.
      Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Undefined

      Dim listachiaveval As New Specialized.StringCollection

      ' Builds the same key form the lock and unlock methods use for this table.
      listachiaveval.Add("CHIAVE=" & ChiaveFinan)
      ' RecordLock reflects the state before any lock or unlock done below, and it is not re-read
      ' afterwards.
      RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, listachiaveval, "dt_finan_head")

      ' Decision table. Locked by this session: "visualizza" releases the lock and gives Readonly,
      ' and anything else keeps Modify. Locked by another session: Readonly.
      If RecordLock.isLock Then
        ' The lock owner is compared with Login.SessionID, so a lock held by the same user in
        ' another session counts as foreign.
        If RecordLock.UserCode = Login.SessionID Then
          ' The comparison ignores case. A Nothing ModalitaDaImpostare throws here, and the method
          ' returns 0.
          If ModalitaDaImpostare.ToLower() = "visualizza" Then
            ' The unlock runs with the default Nothing SessionID. If it fails, the record stays
            ' locked and the screen stays in Modify.
            If SbloccaRecordFinanziamento(DBdata, DBdataTran, False) Then
              Modalita = TelnoVan.TelnoVan.ModalitaScheda.Readonly
            Else
              Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modify
            End If

          Else
            Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modify
          End If
        Else
          ' Someone else holds the lock, so the requested mode is ignored.
          Modalita = TelnoVan.TelnoVan.ModalitaScheda.Readonly
        End If

      Else
        ' Unlocked record: only an explicit "modifica" tries to take the lock. Any other value,
        ' including the default empty string, gives Readonly.
        If ModalitaDaImpostare.ToLower() = "modifica" Then
          If BloccaRecordFinanziamento(DBdata, DBdataTran, ChiaveFinan) Then
            Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modify
          Else
            ' Locking failed, so the record is shown read-only rather than editable without a
            ' lock.
            Modalita = TelnoVan.TelnoVan.ModalitaScheda.Readonly
          End If
        Else
          Modalita = TelnoVan.TelnoVan.ModalitaScheda.Readonly
        End If

      End If

      'Esco con esito positivo
      Return Modalita

    Catch objException As Exception
      Utility.LogRecord(objException, Login.Utente)
      ' 0 is returned as the enum value. The lock state in RecordLock is whatever was read before
      ' the failure.
      Return 0
    End Try

  End Function

  ''' <summary>
  ''' Salda tutte le rate di un finanziamento tale che il saldo dell'ultima rata corrisponda alla dif di arrotondamento
  ''' e nei finanziamenti
  ''' </summary>
  Public Function SaldaFinanziamento(ByVal Chiave As Integer, ByVal DataSaldo As Integer) As Boolean
    ' Runs the settlement of every instalment and of the header in one transaction, so a failure
    ' on any row undoes all of them.
    Dim DBData As New OdbcConnection
    Dim DBDataTran As OdbcTransaction = Nothing

    Try

      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      DBDataTran = DBData.BeginTransaction()

      Dim ret As Boolean = SaldaFinanziamento(DBData, DBDataTran, Chiave, DataSaldo)
      ' The inner overload returns False instead of throwing, so it is turned into an exception
      ' here to reach the rollback.
      If Not ret Then Throw New Exception("er_SaldaFinanziamento_" & Chiave)

      'Concludo la transazione
      DBDataTran.Commit()
      DBData.Close()

      'Esco con esito positivo
      Return ret

    Catch objException As Exception
      Utility.LogRecord(objException, Login.Utente)
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      ' After a rollback no instalment and not the header stays marked as settled.
      Return False

    Finally
      If DBData.State <> ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Salda tutte le rate di un finanziamento tale che il saldo dell'ultima rata corrisponda alla dif di arrotondamento
  ''' e nei finanziamenti
  ''' </summary>
  Public Function SaldaFinanziamento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                     ByVal Chiave As Integer, ByVal DataSaldo As Integer) As Boolean

    ' Works inside the caller's transaction. A failure part-way leaves earlier instalments settled
    ' until the caller rolls back.
    Try
      'Dichiarazione delle variabili
      Dim ListaRate As ArrayList

      'Recupero la testata del Finanziamento
      Dim Finanziamento As TestataFinanziamento = RecuperaTestataFinanziamento(DBData, DBDataTran, Chiave)
      ' A key of zero or less means the header could not be read, which stops the method before
      ' any instalment is touched.
      If Finanziamento.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFinanziamento_" & Chiave)

      'Recupero tutte le  rate da saldare
      ListaRate = RecuperaListaRateDaFinanziamento(DBData, DBDataTran, Chiave, True, True, False)
      If ListaRate Is Nothing Then Throw New Exception("er_RecuperaListaRateDaFinanziamento_" & Chiave)

      ' An empty list skips the loop and the header is still marked as settled.
      For Each Riga As RigaFinanziamento In ListaRate

        ' Each instalment is settled with the same DataSaldo. The first failure aborts the loop.
        If Not SaldaRata(DBData, DBDataTran, Riga.Chiave, DataSaldo, 0, True, False) Then Throw New Exception("er_SaldaRata_" & Riga.Chiave)

      Next

      'Salvo il saldo sulla testata se non gia' fatto da SaldaRata
      Dim StrSql As String
      ' The header update always runs, even when SaldaRata has already marked the header.
      StrSql = "UPDATE dt_finan_head"
      StrSql &= " SET PWDATA = CURRENT_TIMESTAMP,"
      StrSql &= " PWUTENTE = '" & Login.Utente & "',"
      StrSql &= " PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
      ' SALDATO is set to 1 and DATASALDATO to the integer settlement date.
      StrSql &= " SALDATO = 1,"
      StrSql &= " DATASALDATO = " & DataSaldo
      ' Uses the same company and STATO filter as the header edit, so a header with a STATO value
      ' cannot be settled.
      StrSql &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" &
                " AND (STATO IS NULL OR STATO = '')" &
                " AND CHIAVE =" & Chiave
      Dim CMD As OdbcCommand = New OdbcCommand(StrSql, DBData, DBDataTran)
      ' Exactly one row must be updated, otherwise the whole settlement is reported as failed.
      If CMD.ExecuteNonQuery <> 1 Then Throw New Exception("er_UPDATE dt_finan_head SaldaFinaziamento")

      Return True

    Catch objException As Exception
      Utility.LogRecord(objException, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Riapre il Finanziamento come non saldato ...
  ''' </summary>
  Public Function RiapriFinanziamento(ByVal Chiave As Integer, ByVal DaSaldoRiga As Boolean) As Boolean
    ' Same own-transaction wrapper: the rows and the header are reopened together or not at all.
    Dim DBData As New OdbcConnection
    Dim DBDataTran As OdbcTransaction = Nothing

    Try

      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()

      DBDataTran = DBData.BeginTransaction()

      '------------------------
      ' CHIAMATA FUNZIONE DB
      '------------------------
      'Effettuo la chiamata alla funzione DB
      Dim ret As Boolean = RiapriFinanziamento(DBData, DBDataTran, Chiave, DaSaldoRiga)
      ' The False returned by the inner overload is raised so that the catch rolls back.
      If Not ret Then Throw New Exception("er_RiapriFinanziamento_" & Chiave)

      '---------------------------------
      ' Concludo la transazione
      '---------------------------------
      DBDataTran.Commit()
      DBData.Close()

      'Esco con esito positivo
      Return ret

    Catch objException As Exception
      Utility.LogRecord(objException, Login.Utente)
      ' Rolls back only if the transaction had been started.
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Return False

    Finally
      If DBData.State <> ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Riapre il Finanziamento come non saldato ...
  ''' </summary>
  Public Function RiapriFinanziamento(ByRef DBData As OdbcConnection,
                                      ByRef DBDataTran As OdbcTransaction,
                                      ByVal Chiave As Integer,
                                      ByVal DaSaldoRiga As Boolean) As Boolean

    ' Runs in the caller's transaction. Errors are logged and reported as False, with no rollback
    ' here.
    Try
      'Recupero la testata del Finanziamento
      Dim Finanziamento As TestataFinanziamento = RecuperaTestataFinanziamento(DBData, DBDataTran, Chiave)
      ' A header key of zero or less means it could not be read, so nothing is reopened.
      If Finanziamento.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFinanziamento_" & Chiave)

      ' With DaSaldoRiga set, the instalments are left as they are and only the header's settled
      ' flag is reset below.
      If DaSaldoRiga = False Then
        'Recupero tutte le  rate da riaprire
        Dim ListaRate As ArrayList = RecuperaListaRateDaFinanziamento(DBData, DBDataTran, Chiave, True, True, True)
        If ListaRate Is Nothing Then Throw New Exception("er_RecuperaListaRateDaFinanziamento_" & Chiave)

        For Each Riga As RigaFinanziamento In ListaRate
          ' AndAlso means RiapriRata is called only for instalments marked as settled. The others
          ' are skipped without error.
          If Riga.Saldato = True AndAlso Not RiapriRata(DBData, DBDataTran, Riga.Chiave, True) Then Throw New Exception("er_RiapriRata_" & Riga.Chiave)
        Next
      End If

      'Resetto il saldo
      Dim StrSql As String
      ' The header reset runs in both branches, whether or not the instalments were reopened.
      StrSql = "UPDATE dt_finan_head"
      StrSql &= " SET PWDATA = CURRENT_TIMESTAMP,"
      StrSql &= " PWUTENTE = '" & Login.Utente & "',"
      StrSql &= " PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
      StrSql &= " SALDATO = 0,"
      ' DATASALDATO is reset to 0 together with SALDATO.
      StrSql &= " DATASALDATO = 0"
      StrSql &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" &
                " AND (STATO IS NULL OR STATO = '')" &
                " AND CHIAVE =" & Chiave
      Dim CMD As OdbcCommand = New OdbcCommand(StrSql, DBData, DBDataTran)
      ' Exactly one header row must change, using the same company and STATO filter as the other
      ' updates.
      If CMD.ExecuteNonQuery <> 1 Then Throw New Exception("er_UPDATE dt_finan_head SaldaFinaziamento")
      Return True

    Catch objException As Exception
      Utility.LogRecord(objException, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Elimina un finanziamento con elimina tutte le rate associate. Prima di eliminare effettua i controlli sullo stato o se il finanziamento e' saldatoo no!
  ''' </summary>
  Public Function EliminaFinanziamento(ByVal Chiave As Integer) As Boolean
    ' Wraps the transactional delete in a connection and transaction of its own.
    Dim DBData As New OdbcConnection
    Dim DBDataTran As OdbcTransaction = Nothing

    Try

      'Apertura della connesione
      DBData.ConnectionString = Login.DBAziendaString
      ' A failed Open is caught below, and the transaction is still Nothing, so no rollback is
      ' attempted.
      DBData.Open()
      'Inizio la transazione
      DBDataTran = DBData.BeginTransaction

      '------------------------
      ' CHIAMATA FUNZIONE DB
      '------------------------
      'Effettuo la chiamata alla funzione DB
      Dim ret As Boolean = EliminaFinanziamento(DBData, DBDataTran, Chiave)

      '---------------------------------
      ' Concludo la transazione
      '---------------------------------
      DBDataTran.Commit()
      DBData.Close()

      'Esco con esito positivo
      Return ret

    Catch objException As Exception
      Utility.LogRecord(objException, Login.Utente)
      ' Rolls back only if the transaction had been started.
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Return False

    Finally
      ' Closes the connection on every exit path, including failures during Open or Commit.
      If DBData.State <> ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

#End Region

End Class
