' Keeps intermediary rows in an_aziende_interm and fiscal-representative rows in an_aziende_rapfis
' in step with the caller's data, and reads colour records. Each operation comes in a pair: a
' public overload opens its own ODBC connection from Login, starts a transaction, calls the
' overload that takes a connection and transaction, then commits and closes. The inner overload
' builds the SQL, runs it on the supplied transaction when there is one, and requires exactly one
' affected row. Writers stamp PWDATA, PWUTENTE and PWPROGRAMMA from the database clock and from
' Login. Every method logs exceptions through Utility.LogRecord and reports failure with False or
' Nothing instead of rethrowing.
Partial Public Class FunzioniAnagrafiche

#Region "Intermediario"

  ''' <summary>
  ''' Adds one intermediary row on the caller's connection and, when it is not Nothing, on the
  ''' caller's transaction, so the insert can join a larger unit of work; the caller commits or
  ''' rolls back. Returns True only when the insert reports exactly one row.
  ''' </summary>
  Public Function InserisciIntermediario(ByRef DBSys As Odbc.OdbcConnection,
                                         ByRef DBSysTran As Odbc.OdbcTransaction,
                                         Codice As String,
                                         Ragione As String,
                                         Nazione As Integer,
                                         PartitaIva As String,
                                         CodiceFiscale As String,
                                         Persona As String,
                                         Nome As String,
                                         Cognome As String,
                                         TitoloOnor As String,
                                         CodiceEORI As String) As Boolean

    Try

      ' The column list fixes the order of the VALUES below: the in-use flags start cleared,
      ' PWDATA takes the server's CURRENT_TIMESTAMP, and STATO starts as an empty string, which is
      ' the state EliminaIntemediario requires before it will delete.
      Dim sSQL As String = "INSERT INTO an_aziende_interm (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, STATO, CODICE, RAGIONESOCIALE, NAZIONE, PARTITAIVA, CODICEFISCALE, PERSONA, NOME, COGNOME, TITOLOONO, CODEORI) VALUES "
      ' The two ? markers are ODBC positional parameters filled by the AddWithValue calls further
      ' down; ODBC binds them by position, not by the @ names, so the first parameter added lands
      ' in PWUTENTE and the second in PWPROGRAMMA.
      sSQL &= "(0, '', '', CURRENT_TIMESTAMP, ?, ?, '',"
      ' Each text value is made non-null, trimmed, passed through Utility.ValidateString with the
      ' NotNumber match type and wrapped in single quotes; a Nothing argument is stored as an
      ' empty string, not NULL.
      sSQL &= "'" & Utility.ValidateString(If(Codice Is Nothing, "", Codice).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= "'" & Utility.ValidateString(If(Ragione Is Nothing, "", Ragione).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      ' Nazione is an Integer, so CStr never yields Nothing and the country is stored as quoted
      ' text: Nazione = 39 becomes '39' in the statement.
      sSQL &= "'" & Utility.ValidateString(If(CStr(Nazione), "").Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= "'" & Utility.ValidateString(If(PartitaIva Is Nothing, "", PartitaIva).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= "'" & Utility.ValidateString(If(CodiceFiscale Is Nothing, "", CodiceFiscale).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= "'" & Utility.ValidateString(If(Persona Is Nothing, "", Persona).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= "'" & Utility.ValidateString(If(Nome Is Nothing, "", Nome).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= "'" & Utility.ValidateString(If(Cognome Is Nothing, "", Cognome).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= "'" & Utility.ValidateString(If(TitoloOnor Is Nothing, "", TitoloOnor).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= "'" & Utility.ValidateString(If(CodiceEORI Is Nothing, "", CodiceEORI).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "')"
      Dim kmd As Odbc.OdbcCommand = Nothing
      ' Binding the command to DBSysTran when one is supplied keeps the insert inside the caller's
      ' transaction; with Nothing the statement runs on the connection alone.
      If DBSysTran Is Nothing Then
        kmd = New Odbc.OdbcCommand(sSQL, DBSys)
      Else
        kmd = New Odbc.OdbcCommand(sSQL, DBSys, DBSysTran)
      End If
      ' These two additions must stay in this order to match the two ? markers; a null Login value
      ' is sent as an empty string.
      kmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
      kmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))

      ' Any count other than 1 is turned into an exception so that it reaches the Catch, is logged
      ' and yields False like any database error.
      If kmd.ExecuteNonQuery <> 1 Then
        Throw New Exception("er_INSERT an_azinde_interm " & Login.Azienda)
      End If

      Return True

    Catch ex As Exception
      ' The exception is logged, not rethrown, so callers learn of the failure only through the
      ' False result.
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Updates one intermediary in a transaction of its own, on a connection opened from
  ''' Login.DBString, and delegates the work to the overload that takes a connection and
  ''' transaction.
  ''' </summary>
  Public Function ModificaIntermediario(Codice As String,
                                        Ragione As String,
                                        Nazione As Integer,
                                        PartitaIva As String,
                                        CodiceFiscale As String,
                                        Persona As String,
                                        Nome As String,
                                        Cognome As String,
                                        TitoloOnor As String,
                                        CodiceEORI As String) As Boolean

    Dim DBSys As New Odbc.OdbcConnection
    Dim DBSysTran As Odbc.OdbcTransaction = Nothing

    Try

      DBSys.ConnectionString = Login.DBString
      DBSys.Open()

      ' The transaction is kept in DBSysTran so the Catch can roll it back; it stays Nothing if
      ' Open or BeginTransaction fails, hence the check there.
      DBSysTran = DBSys.BeginTransaction

      Dim ris As Boolean
      ris = ModificaIntermediario(DBSys, DBSysTran, Codice, Ragione,
                                   Nazione, PartitaIva, CodiceFiscale,
                                   Persona, Nome, Cognome, TitoloOnor, CodiceEORI)

      ' The inner overload handles and logs its own errors and reports them through ris, so this
      ' Catch deals with failures in opening, starting or committing.
      DBSysTran.Commit()

      DBSys.Close()

      Return ris

    Catch ex As Exception

      ' Rollback is attempted only when a transaction was actually started; the error is then
      ' logged and False returned.
      If DBSysTran IsNot Nothing Then DBSysTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return False

    Finally

      ' Closes the connection on the error paths too; on success it was already closed above, and
      ' the state check skips it.
      If DBSys.State <> ConnectionState.Closed Then DBSys.Close()

    End Try

  End Function

  ''' <summary>
  ''' Rewrites every descriptive column of an existing intermediary; the code only locates the row
  ''' and is never changed.
  ''' </summary>
  Public Function ModificaIntermediario(ByRef DBSys As Odbc.OdbcConnection,
                                             ByRef DBSysTran As Odbc.OdbcTransaction,
                                             Codice As String,
                                             Ragione As String,
                                             Nazione As Integer,
                                             PartitaIva As String,
                                             CodiceFiscale As String,
                                             Persona As String,
                                             Nome As String,
                                             Cognome As String,
                                             TitoloOnor As String,
                                             CodiceEORI As String) As Boolean

    Try

      ' The current row is read first, passing the same connection and transaction, so the update
      ' is attempted only for a code that the lookup returns.
      Dim myInt As Intermediario = recuperaIntermediario(DBSys, DBSysTran, Codice)
      ' A missing or blank stored code raises an exception, which the Catch turns into False
      ' before any UPDATE is sent.
      If (If(myInt.Codice Is Nothing, "", myInt.Codice).Trim = "") Then Throw New Exception("er_recuperaRappresentanteFiscale_" & Codice)

      Dim sSQL As String

      sSQL = "UPDATE an_aziende_interm "
      ' As in the insert, the two ? markers receive user and program by position from the
      ' AddWithValue calls below.
      sSQL &= " SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, PWPROGRAMMA = ?, "
      sSQL &= " RAGIONESOCIALE = '" & Utility.ValidateString(If(Ragione Is Nothing, "", Ragione).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= " NAZIONE = '" & Utility.ValidateString(If(CStr(Nazione), "").Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= " PARTITAIVA = '" & Utility.ValidateString(If(PartitaIva Is Nothing, "", PartitaIva).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= " CODICEFISCALE = '" & Utility.ValidateString(If(CodiceFiscale Is Nothing, "", CodiceFiscale).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= " PERSONA = '" & Utility.ValidateString(If(Persona Is Nothing, "", Persona).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= " NOME = '" & Utility.ValidateString(If(Nome Is Nothing, "", Nome).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= " COGNOME = '" & Utility.ValidateString(If(Cognome Is Nothing, "", Cognome).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= " TITOLOONO = '" & Utility.ValidateString(If(TitoloOnor Is Nothing, "", TitoloOnor).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= " CODEORI = '" & Utility.ValidateString(If(CodiceEORI Is Nothing, "", CodiceEORI).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "'"
      ' The WHERE uses the trimmed code read back by the lookup, not the Codice argument, so the
      ' row targeted is the one the lookup found.
      sSQL &= " WHERE CODICE = '" & Utility.ValidateString(If(myInt.Codice Is Nothing, "", myInt.Codice).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "'"

      Dim kmd As Odbc.OdbcCommand = Nothing
      If DBSysTran Is Nothing Then
        kmd = New Odbc.OdbcCommand(sSQL, DBSys)
      Else
        kmd = New Odbc.OdbcCommand(sSQL, DBSys, DBSysTran)
      End If
      kmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
      kmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))

      ' Exactly one updated row is required; zero or several rows make the method log and return
      ' False.
      If kmd.ExecuteNonQuery <> 1 Then
        Throw New Exception("er_UPDATE an_aziende_interm " & Login.Azienda)
      End If

      Return True

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)
      Return False

    End Try

  End Function

  ''' <summary>
  ''' Deletes an intermediary in a transaction of its own; CodiceAzienda is the code handed on to
  ''' the inner overload.
  ''' </summary>
  Public Function EliminaIntemediario(CodiceAzienda As String) As Boolean

    Dim DBSys As New Odbc.OdbcConnection
    Dim DBSysTran As Odbc.OdbcTransaction = Nothing

    Try
      DBSys.ConnectionString = Login.DBString
      DBSys.Open()

      DBSysTran = DBSys.BeginTransaction

      Dim ris As Boolean
      ris = EliminaIntemediario(DBSys, DBSysTran, CodiceAzienda)

      DBSysTran.Commit()

      DBSys.Close()

      Return ris

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBSysTran IsNot Nothing Then DBSysTran.Rollback()
      Return False
    Finally
      If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
    End Try

  End Function

  ''' <summary>
  ''' Removes an intermediary row, but only while its STATO is empty or NULL.
  ''' </summary>
  Public Function EliminaIntemediario(ByRef DBSys As Odbc.OdbcConnection,
                                            ByRef DBSysTran As Odbc.OdbcTransaction,
                                            CodiceAzienda As String) As Boolean

    Try

      ' The lookup confirms the row exists before the delete; a missing row or a blank code ends
      ' in the Catch with False.
      Dim myInt As Intermediario = recuperaIntermediario(DBSys, DBSysTran, CodiceAzienda)
      If (If(myInt.Codice Is Nothing, "", myInt.Codice).Trim = "") Then Throw New Exception("er_recuperaIntermediario_" & CodiceAzienda)

      ' The conditions are collected as separate strings and handed to Utility.DeleteRecord
      ' together with the table name.
      Dim sWhere As New System.Collections.Specialized.StringCollection
      ' This condition limits deletion to rows without a state: a row whose STATO holds text is
      ' still found by the lookup above but is excluded here, and the method returns False
      ' whenever DeleteRecord's result is not 1.
      sWhere.Add("(STATO IS NULL OR STATO = '')")
      sWhere.Add("CODICE = '" & Utility.ValidateString(If(myInt.Codice Is Nothing, "", myInt.Codice).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "'")

      ' The result of Utility.DeleteRecord must equal 1; anything else is raised as an exception
      ' naming the code and ends in False.
      If Utility.DeleteRecord(DBSys, DBSysTran, "an_aziende_interm", sWhere, True) <> 1 Then
        Throw New Exception("er_Utility.DeleteRecord an_aziende_interm " & If(myInt.Codice Is Nothing, "", myInt.Codice).Trim)
      End If

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try

  End Function

#End Region

#Region "Rappresentante Fiscale"

  ''' <summary>
  ''' Builds a RapprFiscale from the row the enumerator currently points at, so MoveNext must
  ''' already have returned True; the row is indexed late-bound by column name.
  ''' </summary>
  Public Function RiempiStrutturaRapprFiscale(RigheDati As IEnumerator) As RapprFiscale

    Try

      ' Each column goes through CStr or CInt, so a DBNull value makes the conversion throw; the
      ' Catch logs it and the caller gets Nothing for that row. The quoted country text written by
      ' the insert, such as '39', is read back through CInt as 39.
      Return New RapprFiscale With {.Codice = CStr(RigheDati.Current("CODICE")),
                                    .RagioneSociale = CStr(RigheDati.Current("RAGIONESOCIALE")),
                                    .Nazione = CInt(RigheDati.Current("NAZIONE")),
                                    .PartitaIVA = CStr(RigheDati.Current("PARTITAIVA")),
                                    .CodiceFiscale = CStr(RigheDati.Current("CODICEFISCALE")),
                                    .Persona = CStr(RigheDati.Current("PERSONA")),
                                    .Nome = CStr(RigheDati.Current("NOME")),
                                    .Cognome = CStr(RigheDati.Current("COGNOME")),
                                    .TitoloOno = CStr(RigheDati.Current("TITOLOONO")),
                                    .CodEori = CStr(RigheDati.Current("CODEORI"))}

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Reads a fiscal representative on a connection of its own, opened from Login.DBString, without
  ''' a transaction, and closes it before returning.
  ''' </summary>
  Public Function recuperaRappresentanteFiscale(CodiceAzienda As String) As RapprFiscale

    Dim DBSys As New Odbc.OdbcConnection

    Try
      DBSys.ConnectionString = Login.DBString
      DBSys.Open()

      Dim ris As RapprFiscale = recuperaRappresentanteFiscale(DBSys, CodiceAzienda)

      DBSys.Close()

      Return ris

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
    End Try

  End Function

  ''' <summary>
  ''' For callers that hold an open connection but no transaction: it passes Nothing as the
  ''' transaction to the three-argument overload.
  ''' </summary>
  Public Function recuperaRappresentanteFiscale(ByRef DBSys As Odbc.OdbcConnection, CodiceAzienda As String) As RapprFiscale

    Try
      Return recuperaRappresentanteFiscale(DBSys, Nothing, CodiceAzienda)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Looks up a fiscal representative by code, using the caller's transaction when one is given.
  ''' </summary>
  Public Function recuperaRappresentanteFiscale(ByRef DBSys As Odbc.OdbcConnection,
                                                ByRef DBSysTran As Odbc.OdbcTransaction,
                                                CodiceAzienda As String) As RapprFiscale

    Try

      ' SELECT * brings back every column, including all those RiempiStrutturaRapprFiscale reads
      ' by name; the code is quoted into the WHERE after Utility.ValidateString.
      Dim sSQL As String = "SELECT * FROM an_aziende_rapfis WHERE CODICE = '" & Utility.ValidateString(CodiceAzienda, TelnoVan.TelnoVan.MatchType.NotNumber) & "'"

      Dim kmd As Odbc.OdbcCommand = Nothing
      If DBSysTran Is Nothing Then
        kmd = New Odbc.OdbcCommand(sSQL, DBSys)
      Else
        kmd = New Odbc.OdbcCommand(sSQL, DBSys, DBSysTran)
      End If

      ' The adapter fills a DataTable in one pass, so all matching rows are in memory before they
      ' are mapped.
      Dim da As New Odbc.OdbcDataAdapter(kmd)
      Dim dt As New DataTable
      da.Fill(dt)

      Dim Righe As IEnumerator = dt.Rows.GetEnumerator
      Dim ris As RapprFiscale = Nothing
      ' When several rows match, each is mapped in turn and the last one is kept; when none match,
      ' ris stays Nothing.
      While Righe.MoveNext
        ris = RiempiStrutturaRapprFiscale(Righe)
      End While

      ' The update and delete methods read .Codice on this result, so an absent row sends them to
      ' their Catch and a False result.
      Return ris

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Inserts a fiscal representative in a transaction of its own, opened on Login.DBString and
  ''' committed after the inner overload returns.
  ''' </summary>
  Public Function InserisciRappresentanteFiscale(Codice As String,
                                                 Ragione As String,
                                                 Nazione As Integer,
                                                 PartitaIva As String,
                                                 CodiceFiscale As String,
                                                 Persona As String,
                                                 Nome As String,
                                                 Cognome As String,
                                                 TitoloOnor As String,
                                                 CodiceEORI As String) As Boolean

    Dim DBSys As New Odbc.OdbcConnection
    Dim DBSysTran As Odbc.OdbcTransaction = Nothing

    Try
      DBSys.ConnectionString = Login.DBString
      DBSys.Open()

      ' DBSysTran stays Nothing until this call succeeds, which is why the Catch checks it before
      ' calling Rollback.
      DBSysTran = DBSys.BeginTransaction

      Dim ris As Boolean
      ris = InserisciRappresentanteFiscale(DBSys, DBSysTran, Codice, Ragione,
                                           Nazione, PartitaIva, CodiceFiscale,
                                           Persona, Nome, Cognome, TitoloOnor, CodiceEORI)

      DBSysTran.Commit()

      DBSys.Close()

      Return ris

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBSysTran IsNot Nothing Then DBSysTran.Rollback()
      Return False
    Finally
      If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
    End Try

  End Function

  ''' <summary>
  ''' Adds one fiscal-representative row with the same column layout and audit values as
  ''' InserisciIntermediario, on the caller's connection and transaction.
  ''' </summary>
  Public Function InserisciRappresentanteFiscale(ByRef DBSys As Odbc.OdbcConnection,
                                                 ByRef DBSysTran As Odbc.OdbcTransaction,
                                                 Codice As String,
                                                 Ragione As String,
                                                 Nazione As Integer,
                                                 PartitaIva As String,
                                                 CodiceFiscale As String,
                                                 Persona As String,
                                                 Nome As String,
                                                 Cognome As String,
                                                 TitoloOnor As String,
                                                 CodiceEORI As String) As Boolean

    Try

      Dim sSQL As String = "INSERT INTO an_aziende_rapfis (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, STATO, CODICE, RAGIONESOCIALE, NAZIONE, PARTITAIVA, CODICEFISCALE, PERSONA, NOME, COGNOME, TITOLOONO, CODEORI) VALUES "
      ' The first ? receives Login.Utente and the second Login.ApplicazioneDelTab, matched by
      ' position to the AddWithValue calls below.
      sSQL &= "(0, '', '', CURRENT_TIMESTAMP, ?, ?, '',"
      sSQL &= "'" & Utility.ValidateString(If(Codice Is Nothing, "", Codice).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= "'" & Utility.ValidateString(If(Ragione Is Nothing, "", Ragione).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      ' The integer country code is stored as quoted text; for example, Nazione = 0 is written as
      ' '0'.
      sSQL &= "'" & Utility.ValidateString(If(CStr(Nazione), "").Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= "'" & Utility.ValidateString(If(PartitaIva Is Nothing, "", PartitaIva).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= "'" & Utility.ValidateString(If(CodiceFiscale Is Nothing, "", CodiceFiscale).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= "'" & Utility.ValidateString(If(Persona Is Nothing, "", Persona).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= "'" & Utility.ValidateString(If(Nome Is Nothing, "", Nome).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= "'" & Utility.ValidateString(If(Cognome Is Nothing, "", Cognome).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= "'" & Utility.ValidateString(If(TitoloOnor Is Nothing, "", TitoloOnor).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= "'" & Utility.ValidateString(If(CodiceEORI Is Nothing, "", CodiceEORI).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "')"
      Dim kmd As Odbc.OdbcCommand = Nothing
      If DBSysTran Is Nothing Then
        kmd = New Odbc.OdbcCommand(sSQL, DBSys)
      Else
        kmd = New Odbc.OdbcCommand(sSQL, DBSys, DBSysTran)
      End If
      kmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
      kmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))

      ' A row count other than 1 becomes an exception, so the failure follows the same
      ' log-and-return-False path as a database error.
      If kmd.ExecuteNonQuery <> 1 Then
        Throw New Exception("er_INSERT an_azinde_rapfis " & Login.Azienda)
      End If

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Updates a fiscal representative in a transaction of its own; CodiceAzienda identifies the row
  ''' and is not itself changed.
  ''' </summary>
  Public Function ModificaRappresentanteFiscale(CodiceAzienda As String,
                                                Ragione As String,
                                                Nazione As Integer,
                                                PartitaIva As String,
                                                CodiceFiscale As String,
                                                Persona As String,
                                                Nome As String,
                                                Cognome As String,
                                                TitoloOnor As String,
                                                CodiceEORI As String) As Boolean

    Dim DBSys As New Odbc.OdbcConnection
    Dim DBSysTran As Odbc.OdbcTransaction = Nothing

    Try
      DBSys.ConnectionString = Login.DBString
      DBSys.Open()

      DBSysTran = DBSys.BeginTransaction

      Dim ris As Boolean
      ris = ModificaRappresentanteFiscale(DBSys, DBSysTran, CodiceAzienda, Ragione,
                                          Nazione, PartitaIva, CodiceFiscale,
                                          Persona, Nome, Cognome, TitoloOnor, CodiceEORI)

      DBSysTran.Commit()

      DBSys.Close()

      Return ris

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBSysTran IsNot Nothing Then DBSysTran.Rollback()
      Return False
    Finally
      If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
    End Try

  End Function

  ''' <summary>
  ''' Rewrites all descriptive columns of an existing fiscal representative, which is first found by
  ''' code on the same connection and transaction.
  ''' </summary>
  Public Function ModificaRappresentanteFiscale(ByRef DBSys As Odbc.OdbcConnection,
                                                ByRef DBSysTran As Odbc.OdbcTransaction,
                                                CodiceAzienda As String,
                                                Ragione As String,
                                                Nazione As Integer,
                                                PartitaIva As String,
                                                CodiceFiscale As String,
                                                Persona As String,
                                                Nome As String,
                                                Cognome As String,
                                                TitoloOnor As String,
                                                CodiceEORI As String) As Boolean

    Try

      Dim myRap As RapprFiscale = recuperaRappresentanteFiscale(DBSys, DBSysTran, CodiceAzienda)
      ' A missing or blank stored code stops the update before any SQL is sent; the exception text
      ' carries Login.Azienda.
      If (If(myRap.Codice Is Nothing, "", myRap.Codice).Trim = "") Then Throw New Exception("er_recuperaRappresentanteFiscale_" & Login.Azienda)

      Dim sSQL As String

      sSQL = "UPDATE an_aziende_rapfis "
      sSQL &= " SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, PWPROGRAMMA = ?, "
      sSQL &= " RAGIONESOCIALE = '" & Utility.ValidateString(If(Ragione Is Nothing, "", Ragione).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= " NAZIONE = '" & Utility.ValidateString(If(CStr(Nazione), "").Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= " PARTITAIVA = '" & Utility.ValidateString(If(PartitaIva Is Nothing, "", PartitaIva).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= " CODICEFISCALE = '" & Utility.ValidateString(If(CodiceFiscale Is Nothing, "", CodiceFiscale).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= " PERSONA = '" & Utility.ValidateString(If(Persona Is Nothing, "", Persona).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= " NOME = '" & Utility.ValidateString(If(Nome Is Nothing, "", Nome).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= " COGNOME = '" & Utility.ValidateString(If(Cognome Is Nothing, "", Cognome).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= " TITOLOONO = '" & Utility.ValidateString(If(TitoloOnor Is Nothing, "", TitoloOnor).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "',"
      sSQL &= " CODEORI = '" & Utility.ValidateString(If(CodiceEORI Is Nothing, "", CodiceEORI).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "'"
      ' The WHERE uses the trimmed code returned by the lookup, not the argument as received.
      sSQL &= " WHERE CODICE = '" & Utility.ValidateString(If(myRap.Codice Is Nothing, "", myRap.Codice).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "'"

      Dim kmd As Odbc.OdbcCommand = Nothing
      If DBSysTran Is Nothing Then
        kmd = New Odbc.OdbcCommand(sSQL, DBSys)
      Else
        kmd = New Odbc.OdbcCommand(sSQL, DBSys, DBSysTran)
      End If
      kmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
      kmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))

      ' Exactly one row must be updated; any other count is logged and the method returns False.
      If kmd.ExecuteNonQuery <> 1 Then
        Throw New Exception("er_UPDATE an_azinde_rapfis " & Login.Azienda)
      End If

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Deletes a fiscal representative in a transaction of its own and returns the inner overload's
  ''' result.
  ''' </summary>
  Public Function EliminaRappresentanteFiscale(CodiceAzienda As String) As Boolean

    Dim DBSys As New Odbc.OdbcConnection
    Dim DBSysTran As Odbc.OdbcTransaction = Nothing

    Try
      DBSys.ConnectionString = Login.DBString
      DBSys.Open()

      DBSysTran = DBSys.BeginTransaction

      Dim ris As Boolean
      ris = EliminaRappresentanteFiscale(DBSys, DBSysTran, CodiceAzienda)

      DBSysTran.Commit()

      DBSys.Close()

      Return ris

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBSysTran IsNot Nothing Then DBSysTran.Rollback()
      Return False
    Finally
      If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
    End Try

  End Function

  ''' <summary>
  ''' Removes a fiscal-representative row only when it exists and its STATO is empty or NULL.
  ''' </summary>
  Public Function EliminaRappresentanteFiscale(ByRef DBSys As Odbc.OdbcConnection,
                                               ByRef DBSysTran As Odbc.OdbcTransaction,
                                               CodiceAzienda As String) As Boolean

    Try

      Dim myRap As RapprFiscale = recuperaRappresentanteFiscale(DBSys, DBSysTran, CodiceAzienda)
      ' A lookup that returns no row or a blank code aborts before the delete and yields False.
      If (If(myRap.Codice Is Nothing, "", myRap.Codice).Trim = "") Then Throw New Exception("er_recuperaRappresentanteFiscale_" & CodiceAzienda)

      Dim sWhere As New System.Collections.Specialized.StringCollection
      sWhere.Add("(STATO IS NULL OR STATO = '')")
      sWhere.Add("CODICE = '" & Utility.ValidateString(If(myRap.Codice Is Nothing, "", myRap.Codice).Trim, TelnoVan.TelnoVan.MatchType.NotNumber) & "'")

      ' Utility.DeleteRecord receives the connection, the transaction, the table and both
      ' conditions; a result other than 1, for instance because STATO is set, is raised and ends
      ' in False.
      If Utility.DeleteRecord(DBSys, DBSysTran, "an_aziende_rapfis", sWhere, True) <> 1 Then
        Throw New Exception("er_Utility.DeleteRecord an_aziende_rapfis " & If(myRap.Codice Is Nothing, "", myRap.Codice).Trim)
      End If

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try

  End Function

#End Region

#Region "Colore"

  ''' <summary>
  ''' Maps the current row of an open data reader to a Colore by reading the CODICE, DESCRIZIONE and
  ''' CODCOLORE columns; a conversion failure, such as a DBNull value, is logged and yields Nothing.
  ''' </summary>
  Private Function RiempiStrutturaColore(ByRef DBRead As Odbc.OdbcDataReader) As Colore

    Try

      Return New Colore With {.CodiceColore = CStr(DBRead("CODICE")),
                              .DescrizioneColore = CStr(DBRead("DESCRIZIONE")),
                              .HexColore = CStr(DBRead("CODCOLORE"))}

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Reads a colour on a connection of its own, built from Login.DBAziendaString instead of the
  ''' Login.DBString used by the other methods here, and closes it before returning.
  ''' </summary>
  Public Function RecuperaColore(Codice As Integer, UsaDitta As Boolean) As Colore

    Dim DBSys As New Odbc.OdbcConnection

    Try
      DBSys.ConnectionString = Login.DBAziendaString
      DBSys.Open()

      Dim ris As Colore
      ' Nothing is passed as the transaction, so the read runs outside any transaction; UsaDitta
      ' is forwarded unchanged.
      ris = RecuperaColore(DBSys, Nothing, Codice, UsaDitta)

      DBSys.Close()

      Return ris

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
    End Try

  End Function

  ''' <summary>
  ''' For callers that already hold an open connection: it forwards to the overload that takes a
  ''' transaction, passing Nothing, and turns any exception into a logged Nothing result.
  ''' </summary>
  Public Function RecuperaColore(ByRef DBdata As Odbc.OdbcConnection, Codice As Integer, UsaDitta As Boolean) As Colore

    Try
      Return RecuperaColore(DBdata, Nothing, Codice, UsaDitta)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try

  End Function

#End Region

End Class
