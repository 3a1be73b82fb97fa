' Manages the yearly effect-number counter stored in pw_contatori under code EFFETTIRIBA, and the
' slips kept in dt_scad_riba: reading them, recomputing their totals, linking an accounting
' registration and taking effects back out of a slip. Most public operations come in pairs: one
' overload opens its own connection from Login.DBAziendaString, usually with a transaction that it
' commits or rolls back, and the other works on the caller's connection and transaction. The slip
' readers add a middle overload that passes Nothing for the transaction. Every method logs
' exceptions through Utility.LogRecord and reports failure as False or Nothing rather than
' throwing.
Imports System
Imports System.Web
Imports Microsoft.VisualBasic
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports System.Globalization
Imports Siberix.ReportWriter
Imports OfficeOpenXml
Imports OfficeOpenXml.Style

Partial Public Class FunzioniScadenziari

#Region "===== Contatore Effetti ====="

  ''' <summary>
  ''' The number is read as a two-digit year followed by a counter once the letter E is removed. For
  ''' example "E250012" gives yy 25 and counter 12. With Confermato the stored counter is advanced
  ''' to that value. Without it, the number is not recorded and only the counter row's lock is
  ''' released.
  ''' </summary>
  Public Function SettaContatoreNumeroEffetti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, NumeroEffetti As String, Confermato As Boolean) As Boolean
    Try
      ' An empty number releases this session's counter locks through the standalone overload,
      ' which opens its own connection and transaction rather than using DBdata/DBdataTran.
      If Trim(NumeroEffetti) = "" Then
        If Not SbloccaContatoreEffetti(False) Then Throw New Exception("er_SbloccaContatore")
      Else
        ' Replace drops every "E" in the string, not only a leading one, before the year and
        ' counter are split.
        NumeroEffetti = NumeroEffetti.Replace("E", "")
        Dim ContatoreEffetti As Integer = Integer.Parse(NumeroEffetti.Remove(0, 2))
        ' Mod binds tighter than subtraction, so this is Year - (Year Mod 100) + yy: the current
        ' century's base plus the two-digit year. The result always falls in the current century.
        Dim AnnoRif As Integer = Date.Now.Year - Date.Now.Year Mod 100 + Int32.Parse(NumeroEffetti.Substring(0, 2))
        If Confermato Then
          Dim SQL As String = "SELECT NUMERO FROM pw_contatori WHERE DITTA=? AND CODICE='EFFETTIRIBA' AND ANNO=?"
          Dim CmdSql As New OdbcCommand(SQL, DBdata, DBdataTran)
          CmdSql.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
          CmdSql.Parameters.AddWithValue("@ANNO", AnnoRif)
          Dim ContatoreInDB As String = CmdSql.ExecuteScalar() & ""
          ' The counter is advanced only when no row exists yet or the stored value is exactly one
          ' below the number used. For example, stored 11 and used 12 advances it; stored 13 only
          ' unlocks the row, leaving the counter as it is.
          If ContatoreInDB.Trim = "" OrElse (Integer.Parse(ContatoreInDB) + 1 = ContatoreEffetti) Then
            If Not Utility.SetNextNumber(DBdata, DBdataTran, "EFFETTIRIBA", ContatoreEffetti, Login.Azienda, AnnoRif, "") Then Throw New Exception("er_SetNextNumber")
          Else
            Dim Keys As New System.Collections.Specialized.StringCollection
            Keys.Add("CODICE='EFFETTIRIBA'")
            Keys.Add("ANNO=" & AnnoRif)
            ' The unlock is attempted only when the counter row for this year is reported as
            ' locked, so an unlocked row is not an error.
            If Utility.IsDBRecordLock(DBdata, DBdataTran, Keys, "pw_contatori", True).isLock Then
              If Not Utility.UnlockCounter(DBdata, DBdataTran, "EFFETTIRIBA", AnnoRif, "", True) Then Throw New Exception("er_UnlockCounter")
            End If
          End If
        Else
          ' An unconfirmed number leaves the stored value untouched and only drops the lock taken
          ' on the counter row.
          Dim Keys As New System.Collections.Specialized.StringCollection
          Keys.Add("CODICE='EFFETTIRIBA'")
          Keys.Add("ANNO=" & AnnoRif)
          If Utility.IsDBRecordLock(DBdata, DBdataTran, Keys, "pw_contatori", True).isLock Then
            If Not Utility.UnlockCounter(DBdata, DBdataTran, "EFFETTIRIBA", AnnoRif, "", True) Then Throw New Exception("er_UnlockCounter")
          End If
        End If
      End If
      Return True
    Catch ex As Exception
      ' The caller's transaction is not rolled back here; the caller must act on the False result.
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' A failure inside the inner overload turns into an exception, so the rollback below runs.
  ''' Finally closes the connection on every path.
  ''' </summary>
  Public Function SbloccaContatoreEffetti(SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
    Dim DBData As New OdbcConnection
    Dim DBDataTran As OdbcTransaction = Nothing
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      DBDataTran = DBData.BeginTransaction()
      If Not SbloccaContatoreEffetti(DBData, DBDataTran, SbloccaInteroLogin, SessionID) Then Throw New Exception("er_SbloccaContatoreEffetti")
      DBDataTran.Commit()
      DBData.Close()
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Return False
    Finally
      If DBData.State <> ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Selects the pw_contatori rows held by GETNEXTNUMBER for the EFFETTIRIBA counter and passes
  ''' that filter to Utility.DBRecordLock. Any failure there is reported as False.
  ''' </summary>
  Public Function SbloccaContatoreEffetti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
    Try
      Dim Filtro As New System.Collections.Specialized.StringCollection
      If SbloccaInteroLogin Then
        ' LIKE with a trailing % matches every USERINUSE starting with the login id, so all
        ' sessions of this login are covered. The value is concatenated into the SQL text, not
        ' passed as a parameter.
        Filtro.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
      Else
        ' The literal "SessionID" is the default and means the current Login.SessionID; any other
        ' value targets that exact session.
        If SessionID = "SessionID" Then
          Filtro.Add("USERINUSE='" & Login.SessionID & "'")
        Else
          Filtro.Add("USERINUSE='" & SessionID & "'")
        End If
      End If
      Filtro.Add("PRGINUSE='GETNEXTNUMBER'")
      Filtro.Add("CODICE='EFFETTIRIBA'")

      If Not Utility.DBRecordLock(DBdata, DBdataTran, "pw_contatori", Filtro, False, "SessionID", "GETNEXTNUMBER", True) Then Throw New Exception("er_BloccaRecord")

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

#End Region

#Region "===== Distinte ====="

  ''' <summary>
  ''' Copies the columns of the row the enumerator currently points at, so the caller must already
  ''' have called MoveNext. Any failure while copying a column is logged and yields Nothing.
  ''' </summary>
  Private Function RiempiStrutturaDistinta(RigheDati As IEnumerator) As Distinta
    Try
      Dim Elemento As New Distinta
      With Elemento
        .Stato = RigheDati.Current("STATO")
        .Chiave = RigheDati.Current("CHIAVE")
        .Data = RigheDati.Current("DATA")
        .Descrizione = RigheDati.Current("DESCRIZIONE")
        .ChiaveDocumento = RigheDati.Current("CHIAVEDOCUMENTO")
        .ContoCorrente = RigheDati.Current("CONTOCORRENTE")
        .Totale = RigheDati.Current("TOTALE")
        .KRegCont = RigheDati.Current("KREGCONT")
        .AnticipoRiba = RigheDati.Current("ANTICIPORIBA")
        .TotalePagato = RigheDati.Current("TOTALEPAGATO")
        .TotaleRespinto = RigheDati.Current("TOTALERESPINTO")
        .TotaleRichiamato = RigheDati.Current("TOTALERICHIAMATO")
      End With
      Return Elemento
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Opens a short-lived connection without a transaction and closes it whether or not the read
  ''' succeeds.
  ''' </summary>
  Public Function RecuperaDistinta(Chiave As Integer) As Distinta
    Dim DBData As New OdbcConnection
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      Dim DistintaLetta As Distinta = RecuperaDistinta(DBData, Nothing, Chiave)
      DBData.Close()
      Return DistintaLetta
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBData.State <> ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Convenience overload for callers holding a connection but no transaction.
  ''' </summary>
  Public Function RecuperaDistinta(ByRef DBdata As OdbcConnection, Chiave As Integer) As Distinta
    Try
      Return RecuperaDistinta(DBdata, Nothing, Chiave)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Rows whose DITTA is null or empty match every company. If several rows match, the loop keeps
  ''' the last one; no match and an error both return Nothing, so the two cases look the same to the
  ''' caller.
  ''' </summary>
  Public Function RecuperaDistinta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As Distinta
    Try
      Dim Elemento As Distinta = Nothing
      Dim SQL As String = "SELECT * FROM dt_scad_riba WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVE=?"
      Dim CmdSql As OdbcCommand = Nothing
      ' A Nothing transaction builds the command without one, which is only valid when the
      ' connection has no open transaction.
      If DBdataTran Is Nothing Then
        CmdSql = New OdbcCommand(SQL, DBdata)
      Else
        CmdSql = New OdbcCommand(SQL, DBdata, DBdataTran)
      End If
      CmdSql.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
      CmdSql.Parameters.AddWithValue("@CHIAVE", Chiave)
      Dim Da As New OdbcDataAdapter(CmdSql)
      Dim Dt As New DataTable
      Da.Fill(Dt)
      Dim Righe As IEnumerator = Dt.Rows.GetEnumerator
      While Righe.MoveNext
        Elemento = RiempiStrutturaDistinta(Righe)
      End While
      Return Elemento
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Rebuilds the slip header totals from its effects in vl_scad_eff, counting only rows with a
  ''' blank STATO. Groups with causale ANT are subtracted. For example, groups (ANT,P,100),
  ''' (other,P,300) and (other,X,50) give TOTALE 250, TOTALEPAGATO 200 and TOTALERESPINTO 50.
  ''' Payment codes other than X, P and R count only in TOTALE.
  ''' </summary>
  Public Function AggiornaTestataDistinta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveDistinta As String) As Boolean
    Try

      Dim TotaleInserito As Decimal = 0
      Dim TotalePagato As Decimal = 0
      Dim TotaleRespinto As Decimal = 0
      Dim TotaleRichiamato As Decimal = 0

      'Ricavo il totale delle righe che sono incluse nella distinta e che non sono state respinte o annullate
      Dim SQL As String = "SELECT CAUSALE,PAGAMENTO,sum(IMPORTO) AS IMPORTO FROM vl_scad_eff  "
      SQL &= " WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA = ?) "
      SQL &= " AND CHIAVEDISTINTA=?"
      SQL &= " GROUP BY CAUSALE,PAGAMENTO"
      Dim CmdSql As OdbcCommand = Nothing
      ' The command is always bound to DBdataTran, so this overload needs the caller's
      ' transaction.
      CmdSql = New OdbcCommand(SQL, DBdata, DBdataTran)
      CmdSql.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
      CmdSql.Parameters.AddWithValue("@CHIAVEDISTINTA", ChiaveDistinta & "")
      Dim Da As OdbcDataAdapter = New OdbcDataAdapter(CmdSql)
      Dim Dt As DataTable = New DataTable
      Da.Fill(Dt)
      Dim Righe As IEnumerator = Dt.Rows.GetEnumerator
      While Righe.MoveNext
        Dim Importo As Decimal = Righe.Current("IMPORTO")
        If (Righe.Current("CAUSALE") & "").Trim = "ANT" Then
          Importo *= -1
        End If
        TotaleInserito += Importo
        Select Case Righe.Current("PAGAMENTO")
          Case "X"
            TotaleRespinto += Importo
          Case "P"
            TotalePagato += Importo
          Case "R"
            TotaleRichiamato += Importo
        End Select
      End While

      ' The header is updated by CHIAVE alone, without a DITTA condition.
      SQL = "UPDATE dt_scad_riba SET "
      SQL &= " PWDATA=CURRENT_TIMESTAMP,"
      SQL &= " PWUTENTE=?,"
      SQL &= " PWPROGRAMMA=?,"
      SQL &= " TOTALE = ?,"
      SQL &= " TOTALEPAGATO = ?,"
      SQL &= " TOTALERESPINTO = ?,"
      SQL &= " TOTALERICHIAMATO = ?"
      SQL &= " WHERE CHIAVE=?"
      CmdSql = New OdbcCommand(SQL, DBdata, DBdataTran)
      CmdSql.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
      CmdSql.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
      CmdSql.Parameters.AddWithValue("@TOTALE", TotaleInserito)
      CmdSql.Parameters.AddWithValue("@TOTALEPAGATO", TotalePagato)
      CmdSql.Parameters.AddWithValue("@TOTALERESPINTO", TotaleRespinto)
      CmdSql.Parameters.AddWithValue("@TOTALERICHIAMATO", TotaleRichiamato)
      CmdSql.Parameters.AddWithValue("@CHIAVE", ChiaveDistinta & "")
      ' No updated row means the slip key does not exist, and this is treated as failure.
      If CmdSql.ExecuteNonQuery <= 0 Then Throw New Exception("errore")
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Chiave arrives as text and is converted with CInt inside the Try, so a non-numeric key is
  ''' logged and rolled back like any other failure.
  ''' </summary>
  Public Function LegaRegistrazioneADistinta(Chiave As String, KRegCont As Integer) As Boolean
    Dim DBData As New OdbcConnection
    Dim DBDataTran As OdbcTransaction = Nothing
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      DBDataTran = DBData.BeginTransaction()
      If Not LegaRegistrazioneADistinta(DBData, DBDataTran, CInt(Chiave), KRegCont) Then Throw New Exception("er_LegaRegistrazioneADistinta_" & Chiave)
      DBDataTran.Commit()
      DBData.Close()
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Return False
    Finally
      If DBData.State <> ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Sets KREGCONT and the audit columns on one slip, using the caller's transaction when one is
  ''' given.
  ''' </summary>
  Public Function LegaRegistrazioneADistinta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer, KRegCont As Integer) As Boolean
    Try
      Dim SQL As String = "UPDATE dt_scad_riba SET"
      SQL &= " PWDATA=CURRENT_TIMESTAMP,"
      SQL &= " PWUTENTE=?,"
      SQL &= " PWPROGRAMMA=?,"
      SQL &= " KREGCONT=?"
      SQL &= " WHERE CHIAVE=?"
      Dim CmdSql As OdbcCommand = Nothing
      If DBdataTran Is Nothing Then
        CmdSql = New OdbcCommand(SQL, DBdata)
      Else
        CmdSql = New OdbcCommand(SQL, DBdata, DBdataTran)
      End If
      CmdSql.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
      CmdSql.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
      CmdSql.Parameters.AddWithValue("@KREGCONT", KRegCont)
      CmdSql.Parameters.AddWithValue("@CHIAVE", Chiave)
      ' Exactly one row must change; zero or several affected rows are rejected.
      If CmdSql.ExecuteNonQuery <> 1 Then Throw New Exception("er_LegaRegistrazioneADistinta_" & Chiave)
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Same connection handling as RecuperaDistinta, but the slip is looked up by the accounting
  ''' registration key.
  ''' </summary>
  Public Function PrelevaDistintaDaKRegContabile(KRegCont As Integer) As Distinta
    Dim DBData As New OdbcConnection
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      Dim DistintaLetta As Distinta = PrelevaDistintaDaKRegContabile(DBData, Nothing, KRegCont)
      DBData.Close()
      Return DistintaLetta
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBData.State <> ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Overload for callers with an open connection and no transaction.
  ''' </summary>
  Public Function PrelevaDistintaDaKRegContabile(ByRef DBdata As OdbcConnection, KRegCont As Integer) As Distinta
    Try
      Return PrelevaDistintaDaKRegContabile(DBdata, Nothing, KRegCont)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' If more than one slip carries the same KREGCONT, the last row read is returned.
  ''' </summary>
  Public Function PrelevaDistintaDaKRegContabile(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, KRegCont As Integer) As Distinta
    Try
      Dim Elemento As Distinta = Nothing
      Dim SQL As String = "SELECT * FROM dt_scad_riba WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND KREGCONT=?"
      Dim CmdSql As OdbcCommand = Nothing
      If DBdataTran Is Nothing Then
        CmdSql = New OdbcCommand(SQL, DBdata)
      Else
        CmdSql = New OdbcCommand(SQL, DBdata, DBdataTran)
      End If
      CmdSql.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
      CmdSql.Parameters.AddWithValue("@KREGCONT", KRegCont)
      Dim Da As New OdbcDataAdapter(CmdSql)
      Dim Dt As New DataTable
      Da.Fill(Dt)
      Dim Righe As IEnumerator = Dt.Rows.GetEnumerator
      While Righe.MoveNext
        Elemento = RiempiStrutturaDistinta(Righe)
      End While
      Return Elemento
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

#End Region

#Region "===== Elimina Distinta Riba da Effetti ====="

  ''' <summary>
  ''' Runs the check inside its own transaction and commits even though the check only reads. Esito
  ''' is returned unchanged.
  ''' </summary>
  Public Function ControllaEliminaDistintaRibaDaEffetti(ElencoEffetti As String) As Boolean
    Dim DBData As New OdbcConnection
    Dim DBDataTran As OdbcTransaction = Nothing
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      DBDataTran = DBData.BeginTransaction()
      Dim Esito As Boolean = ControllaEliminaDistintaRibaDaEffetti(DBData, DBDataTran, ElencoEffetti)
      DBDataTran.Commit()
      DBData.Close()
      Return Esito
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Return False
    Finally
      If DBData.State <> ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Returns False when any effect in the list with TIPOPAGAMENTO 'R' has a payment state other
  ''' than 'I' or 'N'. Errors also return False, so False does not by itself mean the check found
  ''' such effects.
  ''' </summary>
  Public Function ControllaEliminaDistintaRibaDaEffetti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ElencoEffetti As String) As Boolean
    Try
      Dim CmdSql As OdbcCommand = Nothing
      CmdSql = New OdbcCommand("", DBdata, DBdataTran)
      ' ParametriElencoEffetti adds its parameters to this same command, so the placeholders and
      ' their values must belong to the command that is executed. An empty list produces "IN ()",
      ' which fails and returns False.
      Dim SQL As String = "SELECT COUNT(*) FROM dt_scad WHERE TIPOPAGAMENTO='R' AND CHIAVEEFFETTO IN (" & ParametriElencoEffetti(CmdSql, ElencoEffetti) & ") AND PAGAMENTO <>'I' AND PAGAMENTO <>'N'"
      CmdSql.CommandText = SQL
      If CmdSql.ExecuteScalar > 0 Then
        Return False
      End If
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  Public Function EliminaDistintaRibaDaEffetti(ElencoEffetti As String) As Boolean
    Dim DBData As New OdbcConnection
    Dim DBDataTran As OdbcTransaction = Nothing
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      DBDataTran = DBData.BeginTransaction()
      If Not EliminaDistintaRibaDaEffetti(DBData, DBDataTran, ElencoEffetti) Then Throw New Exception("er_EliminaDistintaRibaDaEffetti")
      DBDataTran.Commit()
      DBData.Close()
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Return False
    Finally
      If DBData.State <> ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Takes the listed effects out of their slips in five steps: collect the affected slip keys,
  ''' reset the effects, update the linked invoices, delete their payment headers and recompute each
  ''' slip's totals. The slip keys must be read before the reset, because the UPDATE sets
  ''' CHIAVEDISTINTA to 0.
  ''' </summary>
  Public Function EliminaDistintaRibaDaEffetti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ElencoEffetti As String) As Boolean
    Try
      Dim CmdSql As OdbcCommand = Nothing
      CmdSql = New OdbcCommand("", DBdata, DBdataTran)
      Dim SQL As String = "SELECT DISTINCT CHIAVEDISTINTA FROM dt_scad WHERE CHIAVEEFFETTO IN (" & ParametriElencoEffetti(CmdSql, ElencoEffetti) & ")"
      CmdSql.CommandText = SQL
      Dim Da As OdbcDataAdapter = New OdbcDataAdapter(CmdSql)
      Dim Dt As DataTable = New DataTable
      Da.Fill(Dt)
      Dim Righe As IEnumerator = Dt.Rows.GetEnumerator
      Dim ElencoDistinte As String = ""
      While Righe.MoveNext
        ' The comma-terminated list leaves a trailing empty entry, which the final loop skips.
        ElencoDistinte &= Righe.Current("CHIAVEDISTINTA") & ","
      End While
      ' A fresh command is needed for each statement because ParametriElencoEffetti appends
      ' parameters; reusing the previous command would duplicate them.
      CmdSql = New OdbcCommand("", DBdata, DBdataTran)
      SQL = "UPDATE dt_scad SET PAGAMENTO='Z',CHIAVEDISTINTA=0,DATADISTINTA=0 WHERE CHIAVEEFFETTO IN (" & ParametriElencoEffetti(CmdSql, ElencoEffetti) & ")"
      CmdSql.CommandText = SQL
      ' If none of the listed effects exist, nothing is updated and the whole operation fails.
      If CmdSql.ExecuteNonQuery <= 0 Then Throw New Exception("er_EliminaDistintaRibaDaEffetti")
      CmdSql = New OdbcCommand("", DBdata, DBdataTran)
      SQL = "SELECT CHIAVEFATTURA,TIPOSCADENZIARIO FROM  dt_scad WHERE CHIAVEEFFETTO IN (" & ParametriElencoEffetti(CmdSql, ElencoEffetti) & ")"
      CmdSql.CommandText = SQL
      Da = New OdbcDataAdapter(CmdSql)
      Dt = New DataTable
      Da.Fill(Dt)
      Righe = Dt.Rows.GetEnumerator
      Dim Funzioni As New FunzioniElementi(Login)
      While Righe.MoveNext
        ' Runs once per effect row, so an invoice with several listed effects is updated once for
        ' each of them.
        If Righe.Current("CHIAVEFATTURA") > 0 Then
          If Not AggiornaPagamentoFattura(DBdata, DBdataTran, CInt(Righe.Current("CHIAVEFATTURA")), True, CType(CInt(Righe.Current("TIPOSCADENZIARIO")), TipoScadenziario)) Then Throw New Exception("er_AggiornaPagamentoFattura")
        End If
      End While
      Dim Lista() As String = ElencoEffetti.Split(","c)
      For Each IDEffetto As String In Lista
        If IDEffetto <> "" Then
          Dim Testata As TestataPagamento = RecuperaTestataPagamentoDaEffetto(DBdata, DBdataTran, CInt(IDEffetto))
          ' A negative header key signals a lookup error and 0 means the effect has no payment
          ' header. Only a positive key is deleted.
          If Testata.Chiave < 0 Then Throw New Exception("er_RecuperaTestataPagamentoDaEffetto_" & IDEffetto)
          If Testata.Chiave > 0 Then
            If Not EliminaTestataPagamento(DBdata, DBdataTran, Testata.Chiave, True) Then Throw New Exception("er_EliminaTestataPagamento_" & Testata.Chiave)
          End If
        End If
      Next
      Dim ListaD() As String = ElencoDistinte.Split(","c)
      For Each IDDistinta As String In ListaD
        If IDDistinta <> "" Then
          ' Runs after the reset, so the removed effects no longer have this CHIAVEDISTINTA and
          ' drop out of the recomputed totals.
          If Not AggiornaTestataDistinta(DBdata, DBdataTran, IDDistinta) Then Throw New Exception("er_AggiornaTestataDistinta")
        End If
      Next
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Adds one positional parameter per non-blank id and returns the matching "?" list. For example,
  ''' "5,,7" adds 5 and 7 and returns "?,?". ODBC binds by position, so the generated names only
  ''' need to be distinct. A null list is treated as empty, and a non-numeric id makes CInt throw
  ''' into the caller's handler.
  ''' </summary>
  Private Function ParametriElencoEffetti(CmdSql As OdbcCommand, ElencoEffetti As String) As String
    Dim Segnaposti As New System.Collections.Generic.List(Of String)
    For Each IDEffetto As String In (ElencoEffetti & "").Split(","c)
      If IDEffetto.Trim <> "" Then
        CmdSql.Parameters.AddWithValue("@CHIAVEEFFETTO" & Segnaposti.Count, CInt(IDEffetto))
        Segnaposti.Add("?")
      End If
    Next
    Return String.Join(",", Segnaposti)
  End Function

#End Region

End Class
