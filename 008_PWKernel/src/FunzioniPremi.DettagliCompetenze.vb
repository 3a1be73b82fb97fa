' Reads, inserts, updates and deletes rows of dt_premi_dett, the detail lines of a premium keyed
' by KPREMIO, and reads and inserts the dt_premi_comp row that holds a premium's settings, all
' over ODBC. Most operations come in layers: a convenience overload opens its own connection from
' Login.DBAziendaString, and for writes its own transaction, then delegates to an overload that
' takes a caller's connection and optional transaction and does the SQL work. Private mappers turn
' the current DataRow of an enumerator into a DettaglioPremio or CompetenzaPremio. Failures are
' logged through Utility.LogRecord and turned into Nothing or False instead of being rethrown, so
' every caller must check the return value.
Imports System.Data.Odbc
Imports System.Math
Partial Public Class FunzioniPremi
  'Strutture dati

#Region "Dettagli premio"

  ''' <summary>
  ''' Expects an enumerator over DataTable rows that MoveNext has already placed on a row, and reads
  ''' columns by name through the late-bound Current indexer. On any failure the error is logged
  ''' and, since the Catch has no Return, the function yields Nothing.
  ''' </summary>
  Private Function RiempiStrutturaDettaglioPremio(ByVal RigheDati As IEnumerator) As DettaglioPremio
    Try
      Return New DettaglioPremio With {.Chiave = RigheDati.Current("CHIAVE"),
                                       .KPremio = RigheDati.Current("KPREMIO"),
                                       .Imponibile = RigheDati.Current("IMPONIBILE"),
                                       .Tipologia = RigheDati.Current("TIPOLOGIA"),
                                       .Valore = RigheDati.Current("VALORE"),
                                       .Numero = RigheDati.Current("NUMERO")}
    Catch ex As Exception
      Me.Utility.LogRecord(ex, Login.Utente)
    End Try
  End Function


  ''' <summary>
  ''' Opens and owns a connection with no transaction, so the read cannot see uncommitted changes
  ''' made on another connection. The Finally block closes the connection even when the open or the
  ''' query throws.
  ''' </summary>
  Public Function RecuperaDettaglioPremio(ByVal KPremio As Integer) As DettaglioPremio
    Dim DBDatiBis As New OdbcConnection
    Try
      DBDatiBis.ConnectionString = Me.Login.DBAziendaString
      DBDatiBis.Open()

      ' Nothing as the transaction makes the core overload build a command without a transaction.
      RecuperaDettaglioPremio = RecuperaDettaglioPremio(DBDatiBis, Nothing, KPremio)
      DBDatiBis.Close()
    Catch ex As Exception
      Me.Utility.LogRecord(ex, Login.Utente)
      RecuperaDettaglioPremio = Nothing
    Finally
      If DBDatiBis.State <> Data.ConnectionState.Closed Then DBDatiBis.Close()
    End Try
  End Function

  ''' <summary>
  ''' For callers that already hold an open connection with no pending transaction; the connection
  ''' is neither opened nor closed here.
  ''' </summary>
  Public Function RecuperaDettaglioPremio(ByRef DBdata As Odbc.OdbcConnection,
                                          ByVal KPremio As Integer) As DettaglioPremio
    Try
      RecuperaDettaglioPremio = RecuperaDettaglioPremio(DBdata, Nothing, KPremio)
    Catch ex As Exception
      Me.Utility.LogRecord(ex, Login.Utente)
      RecuperaDettaglioPremio = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Core lookup. It returns the last matching row, an empty DettaglioPremio when no row matches,
  ''' and Nothing on error, so callers can tell "no detail" apart from "query failed".
  ''' </summary>
  Public Function RecuperaDettaglioPremio(ByRef DBdata As OdbcConnection,
                                          ByRef DBdataTran As OdbcTransaction,
                                          ByVal KPremio As Integer) As DettaglioPremio
    Try
      Dim SQLquery As String
      Dim comando As OdbcCommand
      Dim adatta As OdbcDataAdapter
      Dim Tabella As DataTable
      Dim r As IEnumerator

      ' KPremio is an Integer, so the concatenation can only add digits to the SQL text.
      SQLquery = "SELECT * FROM dt_premi_dett WHERE KPREMIO=" & KPremio

      ' A command on a connection with a pending transaction must carry that transaction or
      ' ADO.NET refuses to run it, hence the two constructors.
      If DBdataTran Is Nothing Then
        comando = New OdbcCommand(SQLquery, DBdata)
      Else
        comando = New OdbcCommand(SQLquery, DBdata, DBdataTran)
      End If
      adatta = New OdbcDataAdapter(comando)

      Tabella = New DataTable
      adatta.Fill(Tabella)

      r = Tabella.Rows.GetEnumerator

      ' Starting from a new instance is what gives the empty result when the table has no rows.
      RecuperaDettaglioPremio = New DettaglioPremio
      While r.MoveNext
        ' Each row overwrites the previous result and there is no ORDER BY, so with rows NUMERO 1,
        ' 2 and 3 the value returned is whichever row the database sends last. A mapping failure
        ' here leaves the result Nothing.
        RecuperaDettaglioPremio = RiempiStrutturaDettaglioPremio(r)
      End While
    Catch ex As Exception
      Me.Utility.LogRecord(ex, Login.Utente)
      RecuperaDettaglioPremio = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Opens its own connection and returns the list form of the details; the Finally block closes
  ''' the connection on every path.
  ''' </summary>
  Public Function RecuperaDettagliPremio(ByVal KPremio As Integer,
                                         ByVal Ordinamento As TelnoVan.TelnoVan.OrdinamentoSQL) As ArrayList
    Dim DBDatiBis As New OdbcConnection
    Try
      DBDatiBis.ConnectionString = Me.Login.DBAziendaString
      DBDatiBis.Open()

      RecuperaDettagliPremio = RecuperaDettagliPremio(DBDatiBis, Nothing, KPremio, Ordinamento)
      DBDatiBis.Close()
    Catch ex As Exception
      Me.Utility.LogRecord(ex, Login.Utente)
      RecuperaDettagliPremio = Nothing
    Finally
      If DBDatiBis.State <> Data.ConnectionState.Closed Then DBDatiBis.Close()
    End Try
  End Function

  ''' <summary>
  ''' Same list lookup on a caller's open connection, with no transaction.
  ''' </summary>
  Public Function RecuperaDettagliPremio(ByRef DBdata As Odbc.OdbcConnection,
                                         ByVal KPremio As Integer,
                                         ByVal Ordinamento As TelnoVan.TelnoVan.OrdinamentoSQL) As ArrayList
    Try
      RecuperaDettagliPremio = RecuperaDettagliPremio(DBdata, Nothing, KPremio, Ordinamento)
    Catch ex As Exception
      Me.Utility.LogRecord(ex, Login.Utente)
      RecuperaDettagliPremio = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Returns only active details (STATO null or empty) that belong to the current company or to no
  ''' company, as an ArrayList of DettaglioPremio. An empty list means no rows; Nothing means an
  ''' error.
  ''' </summary>
  Public Function RecuperaDettagliPremio(ByRef DBdata As OdbcConnection,
                                         ByRef DBdataTran As OdbcTransaction,
                                         ByVal KPremio As Integer,
                                         ByVal Ordinamento As TelnoVan.TelnoVan.OrdinamentoSQL) As ArrayList
    Try
      Dim SQLquery As String
      Dim comando As OdbcCommand
      Dim adatta As OdbcDataAdapter
      Dim Tabella As DataTable
      Dim r As IEnumerator

      ' The single ? is filled by the parameter added after the command is built; ODBC binds by
      ' position, so any new placeholder must be added in the same order as its parameter.
      SQLquery = "SELECT * FROM dt_premi_dett WHERE (STATO IS NULL OR STATO = '') AND " &
                                                            "(DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND " &
                                                            "KPREMIO=" & KPremio
      ' Nessuno leaves row order to the database, Ascendente sorts by NUMERO ascending, and any
      ' other value sorts descending.
      If Ordinamento <> TelnoVan.TelnoVan.OrdinamentoSQL.Nessuno Then
        If Ordinamento = TelnoVan.TelnoVan.OrdinamentoSQL.Ascendente Then
          SQLquery &= " ORDER BY NUMERO ASC"
        Else
          SQLquery &= " ORDER BY NUMERO DESC"
        End If
      End If

      If DBdataTran Is Nothing Then
        comando = New OdbcCommand(SQLquery, DBdata)
      Else
        comando = New OdbcCommand(SQLquery, DBdata, DBdataTran)
      End If
      ' The name "@DITTA" is ignored by ODBC; only its position as the first parameter matters.
      comando.Parameters.AddWithValue("@DITTA", Me.Login.Azienda)
      adatta = New OdbcDataAdapter(comando)

      Tabella = New DataTable
      adatta.Fill(Tabella)

      r = Tabella.Rows.GetEnumerator

      ' An item can be Nothing if mapping that row failed, because the mapper swallows its own
      ' errors.
      RecuperaDettagliPremio = New ArrayList
      While r.MoveNext
        RecuperaDettagliPremio.Add(RiempiStrutturaDettaglioPremio(r))
      End While
    Catch ex As Exception
      Me.Utility.LogRecord(ex, Login.Utente)
      RecuperaDettagliPremio = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Wraps the insert in its own connection and transaction, committing only if the inner insert
  ''' reports success.
  ''' </summary>
  Public Function InserisciDettaglioPremio(ByVal KPremio As Integer,
                                           ByVal Imponibile As Decimal,
                                           ByVal Tipologia As TipologiaPremio,
                                           ByVal Valore As Decimal,
                                           ByVal Numero As Integer) As Boolean
    Dim DBData As New OdbcConnection
    Dim DBTran As OdbcTransaction = Nothing
    Try
      DBData.ConnectionString = Me.Login.DBAziendaString
      DBData.Open()
      DBTran = DBData.BeginTransaction

      If Not Me.InserisciDettaglioPremio(DBData,
                                         DBTran,
                                         KPremio,
                                         Imponibile,
                                         Tipologia,
                                         Valore,
                                         Numero) Then
        ' Thrown only to reach the Catch, which rolls back and logs.
        Throw New Exception("er_InserisciDettaglioPremio")
      End If
      DBTran.Commit()

      DBData.Close()
      Return True
    Catch ex As Exception
      ' DBTran is still Nothing if the open or BeginTransaction failed, and then there is nothing
      ' to roll back.
      If DBTran IsNot Nothing Then DBTran.Rollback()
      Me.Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBData.State <> ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Inserts one detail row stamped with the current user, program and company. It may run inside a
  ''' caller's transaction; commit and rollback are left to the caller.
  ''' </summary>
  Public Function InserisciDettaglioPremio(ByRef DBData As Odbc.OdbcConnection,
                                           ByRef DBdataTran As Odbc.OdbcTransaction,
                                           ByVal KPremio As Integer,
                                           ByVal Imponibile As Decimal,
                                           ByVal Tipologia As TipologiaPremio,
                                           ByVal Valore As Decimal,
                                           ByVal Numero As Integer) As Boolean
    Try
      Dim SQLquery As String
      Dim comando As OdbcCommand

      SQLquery = "INSERT INTO dt_premi_dett (INUSE,PRGINUSE,USERINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,KPREMIO,IMPONIBILE,TIPOLOGIA,VALORE,NUMERO)"
      ' The three ? placeholders take PWUTENTE, PWPROGRAMMA and DITTA in the order the parameters
      ' are added below. STATO is written as '', so the new row passes the active filter of
      ' RecuperaDettagliPremio.
      SQLquery &= "VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
      SQLquery &= KPremio & ","
      ' Rounds to six decimals and swaps a decimal comma for a dot so the culture-formatted number
      ' becomes a valid SQL literal: 12.3456789 becomes 12.345679, printed as "12,345679" under a
      ' comma culture and sent as 12.345679.
      SQLquery &= Round(Imponibile, 6).ToString.Replace(",", ".") & ","
      ' The enum is written into the SQL text as its numeric value.
      SQLquery &= Tipologia & ","
      SQLquery &= Round(Valore, 6).ToString.Replace(",", ".") & ","
      SQLquery &= Numero & ")"

      If DBdataTran Is Nothing Then
        comando = New OdbcCommand(SQLquery, DBData)
      Else
        comando = New OdbcCommand(SQLquery, DBData, DBdataTran)
      End If
      comando.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
      comando.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
      comando.Parameters.AddWithValue("@DITTA", Login.Azienda)

      ' Any affected-row count other than exactly one is treated as failure.
      If comando.ExecuteNonQuery() <> 1 Then Throw New Exception("er_INSERT dt_premi_dett")

      Return True
    Catch ex As Exception
      Me.Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Unlike the insert wrapper, a False result from the inner update is rolled back directly
  ''' without throwing, so only the inner method logs that case.
  ''' </summary>
  Public Function ModificaDettaglioPremio(ByVal ChiaveDettaglio As Integer,
                                          ByVal Imponibile As Decimal,
                                          ByVal Tipologia As TipologiaPremio,
                                          ByVal Valore As Decimal) As Boolean
    Dim DBData As New OdbcConnection
    Dim DBTran As OdbcTransaction = Nothing

    Try
      DBData.ConnectionString = Me.Login.DBAziendaString
      DBData.Open()
      DBTran = DBData.BeginTransaction

      Dim Ritorno As Boolean = Me.ModificaDettaglioPremio(DBData,
                                                          DBTran,
                                                          ChiaveDettaglio,
                                                          Imponibile,
                                                          Tipologia,
                                                          Valore)
      If Ritorno Then
        DBTran.Commit()
      Else
        DBTran.Rollback()
      End If
      ' Reached after either commit or rollback; Ritorno reports which one happened.
      DBData.Close()
      Return Ritorno
    Catch ex As Exception
      If DBTran IsNot Nothing Then DBTran.Rollback()
      Me.Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBData.State <> ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Changes only IMPONIBILE, TIPOLOGIA and VALORE, plus the audit columns, on the row whose CHIAVE
  ''' matches. KPREMIO, NUMERO, DITTA and STATO are left as they were.
  ''' </summary>
  Public Function ModificaDettaglioPremio(ByRef DBdata As OdbcConnection,
                                          ByRef DBdataTran As OdbcTransaction,
                                          ByVal ChiaveDettaglio As Integer,
                                          ByVal Imponibile As Decimal,
                                          ByVal Tipologia As TipologiaPremio,
                                          ByVal Valore As Decimal) As Boolean
    Try
      Dim SQLquery As String
      Dim comando As OdbcCommand

      SQLquery = "UPDATE dt_premi_dett "
      SQLquery &= " SET PWDATA=CURRENT_TIMESTAMP,"
      ' The two ? placeholders take the user and program parameters, in the order they are added
      ' below.
      SQLquery &= " PWUTENTE=?,"
      SQLquery &= " PWPROGRAMMA=?,"
      ' Same rounding and comma-to-dot conversion as the insert, so both write numbers the same
      ' way.
      SQLquery &= " IMPONIBILE=" & Round(Imponibile, 6).ToString.Replace(",", ".") & ","
      SQLquery &= " TIPOLOGIA=" & Tipologia & ","
      SQLquery &= " VALORE=" & Round(Valore, 6).ToString.Replace(",", ".")
      SQLquery &= " WHERE CHIAVE=" & ChiaveDettaglio

      comando = New OdbcCommand(SQLquery, DBdata, DBdataTran)
      comando.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
      comando.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
      ' Zero rows, such as a key that does not exist, also counts as failure and makes the wrapper
      ' roll back.
      If comando.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaDettaglioPremio")

      Return True
    Catch ex As Exception
      Me.Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Deletes one detail in its own transaction; a failed inner delete is turned into an exception
  ''' so the Catch rolls back and logs.
  ''' </summary>
  Public Function EliminaDettaglio(ByVal Chiave As Integer) As Boolean
    Dim DBData As New OdbcConnection
    Dim DBTran As OdbcTransaction = Nothing
    Try
      DBData.ConnectionString = Me.Login.DBAziendaString
      DBData.Open()
      DBTran = DBData.BeginTransaction

      If Not Me.EliminaDettaglio(DBData, DBTran, Chiave) Then
        Throw New Exception("Er_EliminaDettaglio_" & Chiave)
      End If
      DBTran.Commit()

      DBData.Close()
      Return True
    Catch ex As Exception
      If DBTran IsNot Nothing Then DBTran.Rollback()
      Me.Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBData.State <> ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Builds the WHERE conditions as a StringCollection of "CHIAVE=n" and lets Utility.DeleteRecord
  ''' run the delete on the given connection and transaction. Success requires exactly one affected
  ''' row.
  ''' </summary>
  Public Function EliminaDettaglio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
    Try
      Dim wc As New System.Collections.Specialized.StringCollection
      wc.Add("CHIAVE=" & Chiave)
      If Me.Utility.DeleteRecord(DBdata,
                                 DBdataTran,
                                 "dt_premi_dett",
                                 wc,
                                 True) <> 1 Then
        Throw New Exception("Er_EliminaDettaglio_" & Chiave)
      End If

      Return True
    Catch ex As Exception
      Me.Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

#End Region

#Region "Competenza premio"

  ''' <summary>
  ''' Maps the current row of dt_premi_comp into a CompetenzaPremio, reading the same columns that
  ''' InserisciCompetenzePremio supplies. Any failure, such as a missing column, is logged and gives
  ''' Nothing.
  ''' </summary>
  Private Function RiempiStrutturaCompetenzaPremio(ByVal RigheDati As System.Collections.IEnumerator) As CompetenzaPremio
    Try
      Return New CompetenzaPremio With {.Chiave = RigheDati.Current("CHIAVE"),
                                       .ChiavePremio = RigheDati.Current("KPREMIO"),
                                       .CausaleVendita = RigheDati.Current("CAUSALE"),
                                       .CodiceSpesa = RigheDati.Current("CODICESPESA"),
                                       .ModalitaPagamento = RigheDati.Current("MODALITAPAGAMENTO"),
                                       .ConsProvvigioni = RigheDati.Current("CONSIDERAPROVVIGIONI"),
                                       .ModalitaRiconoscimento = RigheDati.Current("MODALITARICONOSCIMENTO"),
                                       .SuddivisoPremiClienti = RigheDati.Current("SUDDIVISIONECLIENTIPREMI"),
                                       .DataCalcolo = RigheDati.Current("DATACALCOLO"),
                                       .UsaInCashflow = RigheDati.Current("USAINCASHFLOW"),
                                       .CodGruppo = RigheDati.Current("CODGRUPPO"),
                                       .ContoCashflow = RigheDati.Current("CONTOCASHFLOW"),
                                       .Banca = RigheDati.Current("BANCA"),
                                       .TipoPosticipoScad = RigheDati.Current("TIPOPOSTSCAD"),
                                       .PosticipoScad = RigheDati.Current("POSTSCAD"),
                                       .Segno = RigheDati.Current("SEGNO"),
                                       .CentroDiCosto = RigheDati.Current("CENTRODICOSTO"),
                                       .VoceDiCosto = RigheDati.Current("VOCEDICOSTO"),
                                       .Entita = RigheDati.Current("CODICEELEMENTO"),
                                       .TipoValoriz = RigheDati.Current("TIPOVALORIZ"),
                                       .ModRiportaInCashflow = RigheDati.Current("MODRIPORTAINCASHFLOW")}
    Catch ex As Exception
      Me.Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Opens and owns a connection to read a premium's settings; the Finally block closes it on every
  ''' path.
  ''' </summary>
  Public Function RecuperaCompetenza(ByVal KPremio As Integer) As CompetenzaPremio
    Dim DBDatiBis As New OdbcConnection
    Try
      DBDatiBis.ConnectionString = Me.Login.DBAziendaString
      DBDatiBis.Open()

      RecuperaCompetenza = RecuperaCompetenza(DBDatiBis, Nothing, KPremio)
      DBDatiBis.Close()
    Catch ex As Exception
      Me.Utility.LogRecord(ex, Login.Utente)
      RecuperaCompetenza = Nothing
    Finally
      If DBDatiBis.State <> Data.ConnectionState.Closed Then DBDatiBis.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads the settings on a caller's open connection with no transaction.
  ''' </summary>
  Public Function RecuperaCompetenza(ByRef DBdata As Odbc.OdbcConnection,
                                     ByVal KPremio As Integer) As CompetenzaPremio
    Try
      RecuperaCompetenza = RecuperaCompetenza(DBdata, Nothing, KPremio)
    Catch ex As Exception
      Me.Utility.LogRecord(ex, Login.Utente)
      RecuperaCompetenza = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Returns the last dt_premi_comp row for the premium, an empty CompetenzaPremio when there is
  ''' none, and Nothing on error.
  ''' </summary>
  Public Function RecuperaCompetenza(ByRef DBdata As OdbcConnection,
                                     ByRef DBdataTran As OdbcTransaction,
                                     ByVal KPremio As Integer) As CompetenzaPremio
    Try
      Dim SQLquery As String
      Dim comando As OdbcCommand
      Dim adatta As OdbcDataAdapter
      Dim Tabella As DataTable
      Dim r As IEnumerator

      ' KPremio is an Integer, so only digits are added to the query.
      SQLquery = "SELECT * FROM dt_premi_comp WHERE KPREMIO=" & KPremio

      If DBdataTran Is Nothing Then
        comando = New OdbcCommand(SQLquery, DBdata)
      Else
        comando = New OdbcCommand(SQLquery, DBdata, DBdataTran)
      End If
      adatta = New OdbcDataAdapter(comando)

      Tabella = New DataTable
      adatta.Fill(Tabella)

      r = Tabella.Rows.GetEnumerator

      ' The empty instance is what a premium with no settings row returns.
      RecuperaCompetenza = New CompetenzaPremio
      While r.MoveNext
        ' If several rows share the KPREMIO, each overwrites the last, and without an ORDER BY the
        ' winner depends on database row order.
        RecuperaCompetenza = RiempiStrutturaCompetenzaPremio(r)
      End While
    Catch ex As Exception
      Me.Utility.LogRecord(ex, Login.Utente)
      RecuperaCompetenza = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Inserts a premium's settings in its own connection and transaction, passing every argument
  ''' unchanged to the overload that takes a connection and transaction.
  ''' </summary>
  Public Function InserisciCompetenzePremio(ByVal KPremio As Integer,
                                            ByVal CausaleVendita As String,
                                            ByVal CodiceSpesa As String,
                                            ByVal ModalitaPagamento As String,
                                            ByVal ConsideraProvvigioni As Boolean,
                                            ByVal SuddivisionePremiClie As Boolean,
                                            ByVal ModalitaRiconoscimento As RiconoscimentoPremio,
                                            ByVal DataCalcolo As DataCalcoloPremio,
                                            ByVal UsaInCashflow As Boolean,
                                            ByVal Gruppo As String,
                                            ByVal ContoCashflow As String,
                                            ByVal Banca As String,
                                            ByVal TipoPostScad As FunzioniCashflow.TipoPosticipoScadenze,
                                            ByVal PostScad As Integer,
                                            ByVal Segno As FunzioniCashflow.Segno,
                                            ByVal CentroDiCosto As String,
                                            ByVal VoceDiCosto As String,
                                            ByVal Entita As String,
                                            ByVal TipoValoriz As FunzioniAnagraficheCoge.TipoValorizzazioneBudget,
                                            ByVal ModRiportaInCashflow As FunzioniAnagraficheCoge.ModRiportoCashflow) As Boolean
    Dim DBData As New OdbcConnection
    Dim DBTran As OdbcTransaction = Nothing
    Try
      DBData.ConnectionString = Me.Login.DBAziendaString
      DBData.Open()
      DBTran = DBData.BeginTransaction

      If Not Me.InserisciCompetenzePremio(DBData,
                                          DBTran,
                                          KPremio,
                                          CausaleVendita,
                                          CodiceSpesa,
                                          ModalitaPagamento,
                                          ConsideraProvvigioni,
                                          SuddivisionePremiClie,
                                          ModalitaRiconoscimento,
                                          DataCalcolo,
                                          UsaInCashflow,
                                          Gruppo,
                                          ContoCashflow,
                                          Banca,
                                          TipoPostScad,
                                          PostScad,
                                          Segno,
                                          CentroDiCosto,
                                          VoceDiCosto,
                                          Entita,
                                          TipoValoriz,
                                          ModRiportaInCashflow) Then
        ' Thrown only so the Catch rolls back the transaction and logs the failure.
        Throw New Exception("er_InserisciCompetenzePremio")
      End If

      ' The commit happens only after the inner insert has returned True, so the settings row is
      ' written completely or not at all.
      DBTran.Commit()

      DBData.Close()
      Return True
    Catch ex As Exception
      ' DBTran is Nothing when the open or BeginTransaction failed, and then no rollback is
      ' attempted.
      If DBTran IsNot Nothing Then DBTran.Rollback()
      Me.Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBData.State <> ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

#End Region

End Class
