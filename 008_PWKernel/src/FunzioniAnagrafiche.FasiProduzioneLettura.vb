' Reads production-phase records from table an_prz_fasi and releases the table-usage locks held by
' a login or session. Most operations come in three overloads. The parameterless one opens a
' connection on Login.DBAziendaString. The connection-only one passes a Nothing transaction. The
' connection-plus-transaction overload builds and runs the query. Every query is limited to rows
' whose DITTA is empty, null or equal to Login.Azienda, and whose STATO is empty or null.
' Exceptions are logged through Utility.LogRecord with Login.Utente and turned into an empty
' return value instead of being rethrown.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Web
Imports System.IO
Imports PWKernel.FunzioniAnagrafiche

Partial Public Class FunzioniAnagrafiche
#Region "Funzioni varie"
  ''' <summary>
  ''' Finds the an_tabelle_use rows owned by the login or session. For each row it calls
  ''' SbloccaRecord on the database named in the DB column, then clears the in-use flag through
  ''' SettaTabellaInUso inside one transaction on the main connection. Returns True only when every
  ''' row succeeds. The first failure throws, which rolls back the flag updates and returns False.
  ''' </summary>
  Public Function ChiusuraGestioneTabellaGenerica(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
    Dim DbData As New OdbcConnection
    Dim DBTran As OdbcTransaction = Nothing
    Try
      DbData.ConnectionString = Login.DBString
      DbData.Open()
      Dim queryStr As String = "SELECT CODICE,DB FROM an_tabelle_use"
      Dim filtroSessione As String = ""

      ' A whole-login unlock uses a prefix match: with IDLogin "ABC" the filter "ABC%" matches
      ' every session id that starts with ABC.
      If SbloccaInteroLogin = True Then
        queryStr &= " WHERE SESSIONID LIKE ?"
        filtroSessione = Login.IDLogin & "%"
      Else
        ' The literal "SessionID" is the optional parameter's default, so it means no session was
        ' passed and the current Login.SessionID is used.
        If SessionID = "SessionID" Then
          queryStr &= " WHERE SESSIONID=?"
          filtroSessione = Login.SessionID & ""
        Else
          queryStr &= " WHERE SESSIONID=?"
          filtroSessione = SessionID & ""
        End If
      End If
      Dim ODBCDati As New OdbcDataAdapter(queryStr, DbData)
      ' ODBC binds the single ? placeholder by position, so the parameter name here is not matched
      ' against the SQL.
      ODBCDati.SelectCommand.Parameters.AddWithValue("@SESSIONID", filtroSessione)
      Dim TabData As New DataTable
      ODBCDati.Fill(TabData)
      Dim rsD As IEnumerator = TabData.Rows.GetEnumerator
      ' The transaction starts after Fill, so the read runs outside it. SbloccaRecord receives
      ' only a connection string, not DBTran, so only the SettaTabellaInUso updates belong to this
      ' transaction.
      DBTran = DbData.BeginTransaction
      While rsD.MoveNext
        Dim DBDest As String = ""
        ' PWDBFACTORY and PWGLOBAL both resolve to the company database. Any other DB value leaves
        ' DBDest as "".
        Select Case rsD.Current.Item("DB")
          Case "PWDB"
            DBDest = Login.DBString
          Case "PWDBFACTORY"
            DBDest = Login.DBAziendaString
          Case "PWGLOBAL"
            DBDest = Login.DBAziendaString
        End Select
        If SbloccaRecord(DBDest, rsD.Current.Item("CODICE"), SbloccaInteroLogin, SessionID) = False Then
          Throw New System.Exception("er_SbloccaRecord")
        End If
        If SettaTabellaInUso(DbData, DBTran, rsD.Current.Item("CODICE"), False, "", SbloccaInteroLogin, SessionID) = False Then
          Throw New System.Exception("er_SettaTabellaInUso")
        End If
      End While
      ' If no rows matched, the loop does nothing and an empty transaction is committed, so the
      ' result is True.
      DBTran.Commit()
      DbData.Close()
      Return True
    Catch ex As Exception
      ' DBTran is still Nothing when Open or Fill fails, so there is nothing to roll back.
      If DBTran IsNot Nothing Then
        DBTran.Rollback()
      End If
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      ' A state other than 0 (Closed) means the connection is still open after an early exception.
      If DbData.State <> 0 Then
        DbData.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' Maps the row the caller's enumerator currently points to, so MoveNext must already have
  ''' returned True. Any conversion or parse error is logged and the whole record comes back as
  ''' Nothing.
  ''' </summary>
  Private Function RiempiStrutturaAnagraficaFasediProduzione(ByVal RigheDati As IEnumerator) As AnagraficaFasediProduzione
    Try
      Dim ret As New AnagraficaFasediProduzione
      ret.Codice = RigheDati.Current.Item("CODICE")
      ret.Descrizione = RigheDati.Current.Item("DESCRIZIONE")
      ' Appending "" turns DBNull into text. For example, "E " trims to "E" and gives Esterno,
      ' while null or any other code falls back to Interno.
      Select Case (RigheDati.Current.Item("TIPOOPERAZIONE") & "").ToString.Trim
        Case "I"
          ret.TipoOperazione = FunzioniAnagrafiche.TipoImpiantoProduzione.Interno
        Case "E"
          ret.TipoOperazione = FunzioniAnagrafiche.TipoImpiantoProduzione.Esterno
        Case Else
          ret.TipoOperazione = FunzioniAnagrafiche.TipoImpiantoProduzione.Interno
      End Select
      ret.Impianto = RigheDati.Current.Item("IMPIANTO")
      ret.CodiceAttrezzo = RigheDati.Current.Item("CODICEATTREZZO")
      ret.SingolaPassata = False
      ' Empty or null leaves False. Any other text must be accepted by Boolean.Parse
      ' ("True"/"False", case-insensitive), otherwise the exception makes the whole mapping return
      ' Nothing.
      If (RigheDati.Current.Item("SINGOLAPASSATA") & "").ToString.Trim <> "" Then
        ret.SingolaPassata = Boolean.Parse(RigheDati.Current.Item("SINGOLAPASSATA"))
      End If
      ret.VoceDiCosto = RigheDati.Current.Item("VOCEDICOSTO")
      ' Unlike SingolaPassata, ChiusuraProduzione is not preset, so an empty column leaves the
      ' structure's default value.
      If (RigheDati.Current.Item("CHIUSURAPRODUZIONE") & "").ToString.Trim <> "" Then
        ret.ChiusuraProduzione = Boolean.Parse(RigheDati.Current.Item("CHIUSURAPRODUZIONE"))
      End If
      ret.MagazzinoPrelievo = RigheDati.Current.Item("MAGAZZINOPRELIEVO")
      ret.MagazzinoVersamento = RigheDati.Current.Item("MAGAZZINOVERSAMENTO")
      ' dati x gestione stoccaggio
      ret.SoggettaRilevazione = False
      If ((RigheDati.Current.Item("SOGGETTARILEVAZIONE") & "").trim <> "") Then
        ret.SoggettaRilevazione = Boolean.Parse(RigheDati.Current.Item("SOGGETTARILEVAZIONE"))
      End If
      ' These fields are assigned straight from the row, without the empty check used above.
      ret.SoggettaCoQu = RigheDati.Current.Item("SOGGETTACOQU")
      ret.AutoProgramma = RigheDati.Current.Item("AUTOPROGRAMMA")
      ret.NomePrgPrz = RigheDati.Current.Item("NOMEPRGPRZ")
      ret.NoMovMaga = RigheDati.Current.Item("NOMOVMAGA")
      ret.QtaRilevazioneDefault = RigheDati.Current.Item("QTARILEVAZIONEDEFAULT")
      ret.TipoVersamento = RigheDati.Current.Item("TIPOVERSAMENTO")
      ret.StoccaggioDefault = RigheDati.Current.Item("STOCCAGGIODEF")
      ret.isStoccaggio = RigheDati.Current.Item("STOCCAGGIO")
      ret.isStampaggio = RigheDati.Current.Item("STAMPAGGIO")
      ' fine dati x gestione stoccaggio
      Return ret
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Opens its own company-database connection and delegates with no transaction. The Finally block
  ''' closes the connection on every path.
  ''' </summary>
  Public Function RecuperaAnagraficaFasediProduzione(ByVal Codice As String) As AnagraficaFasediProduzione
    Dim DbData As New OdbcConnection
    Try
      DbData.ConnectionString = Login.DBAziendaString
      DbData.Open()

      Dim ret As AnagraficaFasediProduzione = RecuperaAnagraficaFasediProduzione(DbData, Nothing, Codice)

      DbData.Close()
      Return ret
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DbData.State <> 0 Then
        DbData.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' Lets a caller reuse an open connection that has no pending transaction.
  ''' </summary>
  Public Function RecuperaAnagraficaFasediProduzione(ByRef DBdata As OdbcConnection, ByVal Codice As String) As AnagraficaFasediProduzione
    Try
      Return RecuperaAnagraficaFasediProduzione(DBdata, Nothing, Codice)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Looks up one phase by code. If several rows match, the loop keeps the last one. If none match,
  ''' an empty new structure is returned rather than Nothing, so callers should check Codice.
  ''' </summary>
  Public Function RecuperaAnagraficaFasediProduzione(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Codice As String) As AnagraficaFasediProduzione
    Try
      Dim ret As New AnagraficaFasediProduzione

      Dim queryStr As String = "SELECT * FROM an_prz_fasi WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
      ' The code is embedded in the SQL text after passing through Utility.ValidateString with
      ' EqualTo. Nothing becomes "" first.
      queryStr &= " AND CODICE='" & Utility.ValidateString(Codice & "", TelnoVan.TelnoVan.MatchType.EqualTo) & "'"

      Dim cmd As OdbcCommand = Nothing
      ' The transaction is attached only when one is given. ADO.NET rejects a command on a
      ' connection that has a pending local transaction unless the command carries that
      ' transaction.
      If DBTran IsNot Nothing Then
        cmd = New OdbcCommand(queryStr, DBdata, DBTran)
      Else
        cmd = New OdbcCommand(queryStr, DBdata)
      End If
      ' Appending "" binds an empty string when Login.Azienda is Nothing, which then matches only
      ' the shared rows.
      cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
      Dim ds As New OdbcDataAdapter(cmd)
      Dim dt As New DataTable
      ds.Fill(dt)
      Dim rs As IEnumerator = dt.Rows.GetEnumerator
      While rs.MoveNext
        ret = RiempiStrutturaAnagraficaFasediProduzione(rs)
      End While
      Return ret
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Same connection handling as the by-code lookup, applied to the default storage phase.
  ''' </summary>
  Public Function RecuperaAnagraficaFasediProduzioneDefaultStoccaggio() As AnagraficaFasediProduzione
    Dim DbData As New OdbcConnection
    Try
      DbData.ConnectionString = Login.DBAziendaString
      DbData.Open()

      Dim ret As AnagraficaFasediProduzione = RecuperaAnagraficaFasediProduzioneDefaultStoccaggio(DbData, Nothing)

      DbData.Close()
      Return ret
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DbData.State <> 0 Then
        DbData.Close()
      End If
    End Try
  End Function
  Public Function RecuperaAnagraficaFasediProduzioneDefaultStoccaggio(ByRef DBdata As OdbcConnection) As AnagraficaFasediProduzione
    Try
      Return RecuperaAnagraficaFasediProduzioneDefaultStoccaggio(DBdata, Nothing)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' STOCCAGGIODEF=1 marks the default storage phase. The last matching row wins, and no match
  ''' returns an empty structure.
  ''' </summary>
  Public Function RecuperaAnagraficaFasediProduzioneDefaultStoccaggio(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction) As AnagraficaFasediProduzione
    Try
      Dim ret As New AnagraficaFasediProduzione

      Dim queryStr As String = "SELECT * FROM an_prz_fasi WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
      queryStr &= " AND STOCCAGGIODEF=1"

      Dim cmd As OdbcCommand = Nothing
      If DBTran IsNot Nothing Then
        cmd = New OdbcCommand(queryStr, DBdata, DBTran)
      Else
        cmd = New OdbcCommand(queryStr, DBdata)
      End If
      cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
      Dim ds As New OdbcDataAdapter(cmd)
      Dim dt As New DataTable
      ds.Fill(dt)
      Dim rs As IEnumerator = dt.Rows.GetEnumerator
      While rs.MoveNext
        ret = RiempiStrutturaAnagraficaFasediProduzione(rs)
      End While
      Return ret
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Returns only the default storage phase code, or "" when there is none or on error.
  ''' </summary>
  Public Function RecuperaCodiceAnagraficaFasediProduzioneDefaultStoccaggio() As String
    Dim DbData As New OdbcConnection
    Try
      DbData.ConnectionString = Login.DBAziendaString
      DbData.Open()

      Dim ret As String = RecuperaCodiceAnagraficaFasediProduzioneDefaultStoccaggio(DbData, Nothing)

      DbData.Close()
      Return ret
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return ""
    Finally
      If DbData.State <> 0 Then
        DbData.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' On error this overload returns Nothing, where the other two return "".
  ''' </summary>
  Public Function RecuperaCodiceAnagraficaFasediProduzioneDefaultStoccaggio(ByRef DBdata As OdbcConnection) As String
    Try
      Return RecuperaCodiceAnagraficaFasediProduzioneDefaultStoccaggio(DBdata, Nothing)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' With several defaults, the last row read wins.
  ''' </summary>
  Public Function RecuperaCodiceAnagraficaFasediProduzioneDefaultStoccaggio(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction) As String
    Try
      Dim ret As String = ""

      Dim queryStr As String = "SELECT CODICE FROM an_prz_fasi WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
      queryStr &= " AND STOCCAGGIODEF=1"

      Dim cmd As OdbcCommand = Nothing
      If DBTran IsNot Nothing Then
        cmd = New OdbcCommand(queryStr, DBdata, DBTran)
      Else
        cmd = New OdbcCommand(queryStr, DBdata)
      End If
      cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
      Dim ds As New OdbcDataAdapter(cmd)
      Dim dt As New DataTable
      ds.Fill(dt)
      Dim rs As IEnumerator = dt.Rows.GetEnumerator
      While rs.MoveNext
        ret = rs.Current.Item("CODICE")
      End While
      Return ret
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return ""
    End Try
  End Function
  ''' <summary>
  ''' Returns the comma-separated codes of all phases flagged STOCCAGGIO, or "" on error.
  ''' </summary>
  Public Function RecuperaListaFasiProdStoccaggio() As String
    Dim DbData As New OdbcConnection
    Try
      DbData.ConnectionString = Login.DBAziendaString
      DbData.Open()

      Dim ret As String = RecuperaListaFasiProdStoccaggio(DbData, Nothing)

      DbData.Close()
      Return ret
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return ""
    Finally
      If DbData.State <> 0 Then
        DbData.Close()
      End If
    End Try
  End Function
  Public Function RecuperaListaFasiProdStoccaggio(ByRef DBdata As OdbcConnection) As String
    Try
      Return RecuperaListaFasiProdStoccaggio(DBdata, Nothing)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Rows A and B build "A,B,", and the trailing comma is then removed to give "A,B". No rows gives
  ''' "".
  ''' </summary>
  Public Function RecuperaListaFasiProdStoccaggio(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction) As String
    Try
      Dim ret As String = ""

      Dim queryStr As String = "SELECT CODICE FROM an_prz_fasi WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
      queryStr &= " AND STOCCAGGIO=1"

      Dim cmd As OdbcCommand = Nothing
      If DBTran IsNot Nothing Then
        cmd = New OdbcCommand(queryStr, DBdata, DBTran)
      Else
        cmd = New OdbcCommand(queryStr, DBdata)
      End If
      cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
      Dim ds As New OdbcDataAdapter(cmd)
      Dim dt As New DataTable
      ds.Fill(dt)
      Dim rs As IEnumerator = dt.Rows.GetEnumerator
      While rs.MoveNext
        ret &= rs.Current.Item("CODICE") & ","
      End While
      ' TrimEnd removes every trailing comma, not just one.
      If (ret & "").Trim.EndsWith(",") Then
        ret = (ret & "").Trim.Trim.TrimEnd(","c)
      End If

      Return ret
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return ""
    End Try
  End Function
  ''' <summary>
  ''' Reports which other phase is already the storage default, so a caller can detect a second
  ''' default. The connection is closed only by the Finally block.
  ''' </summary>
  Public Function ControllaDefaultFaseStoccaggio(ByVal CodiceFase As String) As String
    Dim DbData As New OdbcConnection
    Try
      DbData.ConnectionString = Login.DBAziendaString
      DbData.Open()

      Dim ret As String = ControllaDefaultFaseStoccaggio(DbData, Nothing, CodiceFase)

      Return ret
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return ""
    Finally
      If DbData.State <> 0 Then
        DbData.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' The error value 2 is converted to the String return type, so the caller receives "2".
  ''' </summary>
  Public Function ControllaDefaultFaseStoccaggio(ByRef DBdata As OdbcConnection, ByVal CodiceFase As String) As String
    Try
      Return ControllaDefaultFaseStoccaggio(DBdata, Nothing, CodiceFase)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return 2
    End Try
  End Function
  ''' <summary>
  ''' Excluding CodiceFase keeps the phase being edited from reporting itself. If F1 is the default,
  ''' checking F1 gives "" and checking F2 gives "F1". A blank code checks for any default.
  ''' </summary>
  Public Function ControllaDefaultFaseStoccaggio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceFase As String) As String
    Try
      Dim ret As String = ""
      Dim queryStr As String = "SELECT CODICE FROM an_prz_fasi WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
      queryStr &= " AND STOCCAGGIODEF=1"
      If (CodiceFase & "").Trim <> "" Then
        queryStr &= " AND CODICE<>'" & Utility.ValidateString(CodiceFase, TelnoVan.TelnoVan.MatchType.EqualTo) & "'"
      End If
      ' The transaction is passed as is, even when it is Nothing.
      Dim cmd As New OdbcCommand(queryStr, DBdata, DBdataTran)
      cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
      ' ExecuteScalar returns the first column of the first row. Appending "" turns no row
      ' (Nothing) or DBNull into "".
      ret = cmd.ExecuteScalar & ""
      Return ret
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return ""
    End Try
  End Function
  ''' <summary>
  ''' Opens a company-database connection, delegates with no transaction, and returns
  ''' stResult.Failed if an exception escapes.
  ''' </summary>
  Public Function ControllaPresenzaFasiStampaggio(ByVal CodiceFase As String) As stResult
    Dim DbData As New OdbcConnection
    Try
      DbData.ConnectionString = Login.DBAziendaString
      DbData.Open()

      Dim ret As stResult = ControllaPresenzaFasiStampaggio(DbData, Nothing, CodiceFase)

      Return ret
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return stResult.Failed
    Finally
      If DbData.State <> 0 Then
        DbData.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' The return type here is String, so the delegated result and the error value 2 are both
  ''' converted to text.
  ''' </summary>
  Public Function ControllaPresenzaFasiStampaggio(ByRef DBdata As OdbcConnection, ByVal CodiceFase As String) As String
    Try
      Return ControllaPresenzaFasiStampaggio(DBdata, Nothing, CodiceFase)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return 2
    End Try
  End Function
#End Region

End Class
