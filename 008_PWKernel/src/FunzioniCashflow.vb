' Reads and maintains rows of the an_liquid_gruppi table, the groups used by the cashflow
' functions, through ODBC on the company database named by the login. Each operation comes in
' layers. A public entry point opens its own connection, and for writes also a transaction that it
' commits or rolls back. An overload takes an open connection, and a further overload takes a
' connection plus an optional transaction and holds the actual SQL. Every query is limited to rows
' whose DITTA is empty, null or equal to the login's company, bound as a positional parameter.
' Errors are logged with the login user and turned into Nothing or False rather than rethrown, so
' callers must test the return value.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniCashflow
    ''' <summary>
    ''' Session data shared by all methods: it supplies the connection string, the company code used
    ''' in every DITTA filter, the user and application written to audit columns, and the license
    ''' flag checked before writes.
    ''' </summary>
    Private Login As StrutturaLogin
    ''' <summary>
    ''' Helper built from the same login; used for error logging, string validation before SQL
    ''' concatenation, boolean conversion and flag updates.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' The login must be supplied at construction because every method reads it; Utility is built
    ''' from it here so both work with the same session.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Me.Login = LoginValue
        Me.Utility = New TelnoVan.TelnoVan(Login)
    End Sub

#Region "FunzioniGruppi"
    ''' <summary>
    ''' Maps the row the enumerator is currently positioned on into a Gruppo, reading columns by
    ''' name; the caller must already have called MoveNext and got True. A missing column or a value
    ''' that cannot convert to the property type is logged and yields Nothing, which the list
    ''' methods add to their result as is.
    ''' </summary>
    Private Function RiempiStrutturaGruppo(ByVal RigheDati As System.Collections.IEnumerator) As Gruppo
        Try
            Return New Gruppo With {.Codice = RigheDati.Current("CODICE"), _
                                    .Descrizione = RigheDati.Current("DESCRIZIONE"), _
                                    .InpOut = RigheDati.Current("INPOUT"), _
                                    .TipoTotale = RigheDati.Current("TIPOTOTALE"), _
                                    .Ordine = RigheDati.Current("ORDINE"), _
                                    .CodGruppoStorno = RigheDati.Current("CODGRUPPOSTORNO"), _
                                    .Escluso = RigheDati.Current("ESCLUSO"), _
                                    .UsaCdCVdC = RigheDati.Current("USACDCVDC")}
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Read entry point: opens a private connection, delegates and closes it. The Finally close
    ''' covers the path where Open throws, since the Close inside Try is then skipped.
    ''' </summary>
    Public Function RecuperaGruppo(ByVal CodiceGruppo As String) As Gruppo
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ris As Gruppo
            Ris = RecuperaGruppo(DBData, CodiceGruppo)
            DBData.Close()
            Return Ris
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but no transaction; passes Nothing so the
    ''' command is created without one.
    ''' </summary>
    Public Function RecuperaGruppo(ByRef DBData As Odbc.OdbcConnection, _
                                       ByVal CodiceGruppo As String) As Gruppo
        Try
            Return RecuperaGruppo(DBData, Nothing, CodiceGruppo)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaGruppo(ByRef DBData As Odbc.OdbcConnection, _
                                       ByRef DBDataTran As Odbc.OdbcTransaction, _
                                       ByVal CodiceGruppo As String) As Gruppo
        Try
            ' Only active groups are returned. A group marked by AnnullaGruppo gets STATO 'A' and
            ' is filtered out here, while RipristinaGruppo writes an empty STATO and makes it
            ' visible again.
            Dim SQLStr As String = "SELECT * FROM an_liquid_gruppi WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            SQLStr &= " AND CODICE = '" & Utility.ValidateString(CodiceGruppo, MatchType.GeneralText) & "'"
            Dim Command As Odbc.OdbcCommand = Nothing
            ' A command on a connection with a pending transaction has to be given that
            ' transaction, so it is passed only when a caller supplied one.
            If DBDataTran Is Nothing Then
                Command = New OdbcCommand(SQLStr, DBData)
            Else
                Command = New OdbcCommand(SQLStr, DBData, DBDataTran)
            End If
            ' ODBC binds '?' markers by position, not by name; this single parameter fills the
            ' DITTA marker. A null company becomes an empty string, which then matches only rows
            ' with no company.
            Command.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim DataAdapter As OdbcDataAdapter = New OdbcDataAdapter(Command)
            Dim DataTable As DataTable = New DataTable
            DataAdapter.Fill(DataTable)
            Dim RigheDati As IEnumerator = DataTable.Rows.GetEnumerator
            Dim NewGruppo As Gruppo = Nothing
            ' If more than one row matches the code, each overwrites the previous one and the last
            ' row read is returned; with no rows the result stays Nothing.
            While (RigheDati.MoveNext())
                NewGruppo = RiempiStrutturaGruppo(RigheDati)
            End While
            Return NewGruppo
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opens its own connection for the list query; returns Nothing if the connection or the query
    ''' fails, and an empty ArrayList if no group matches.
    ''' </summary>
    Public Function RecuperaListaGruppi(ByVal TipoTot As TipoTotale, ByVal FiltraStato As Boolean, ByVal FiltraStornoVuoto As Boolean) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ris As ArrayList
            Ris = RecuperaListaGruppi(DBData, TipoTot, FiltraStato, FiltraStornoVuoto)
            DBData.Close()
            Return Ris
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same as the transactional overload, run with no transaction.
    ''' </summary>
    Public Function RecuperaListaGruppi(ByRef DBData As Odbc.OdbcConnection, _
                                        ByVal TipoTot As TipoTotale, ByVal FiltraStato As Boolean, ByVal FiltraStornoVuoto As Boolean) As ArrayList
        Try
            Return RecuperaListaGruppi(DBData, Nothing, TipoTot, FiltraStato, FiltraStornoVuoto)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function



    Public Function RecuperaListaGruppi(ByRef DBData As Odbc.OdbcConnection, _
                                        ByRef DBDataTran As Odbc.OdbcTransaction, _
                                        ByVal TipoTot As TipoTotale, ByVal FiltraStato As Boolean, ByVal FiltraStornoVuoto As Boolean) As ArrayList
        Try
            Dim SQLStr As String = "SELECT * FROM an_liquid_gruppi WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) "
            ' With FiltraStato False, annulled groups (STATO 'A') are returned as well.
            If FiltraStato Then SQLStr &= " AND (STATO IS NULL OR STATO = '')"
            ' Consolidato_Previsionale acts as "all types", so no TIPOTOTALE clause is added. Any
            ' other value is appended as its integer: a member whose value is 2 adds " AND
            ' TIPOTOTALE = 2".
            If TipoTot <> TipoTotale.Consolidato_Previsionale Then SQLStr &= " AND TIPOTOTALE = " & CInt(TipoTot)
            ' Keeps only groups with an empty storno code; rows where CODGRUPPOSTORNO is NULL do
            ' not satisfy = '' in SQL and are dropped too.
            If FiltraStornoVuoto Then SQLStr &= " AND CODGRUPPOSTORNO = ''"
            ' Rows come back sorted by ORDINE with CODICE breaking ties, and the list keeps that
            ' order.
            SQLStr &= " ORDER BY ORDINE, CODICE"

            Dim Command As Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Command = New OdbcCommand(SQLStr, DBData)
            Else
                Command = New OdbcCommand(SQLStr, DBData, DBDataTran)
            End If
            ' The DITTA marker is the only positional marker in the statement, whichever optional
            ' filters were appended above.
            Command.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim DataAdapter As OdbcDataAdapter = New OdbcDataAdapter(Command)
            Dim DataTable As DataTable = New DataTable
            DataAdapter.Fill(DataTable)
            Dim RigheDati As IEnumerator = DataTable.Rows.GetEnumerator
            Dim ListaGruppo As New System.Collections.ArrayList
            While (RigheDati.MoveNext())
                ' One entry per row. A row that RiempiStrutturaGruppo fails to map is stored as
                ' Nothing, so the count equals the row count.
                ListaGruppo.Add(RiempiStrutturaGruppo(RigheDati))
            End While
            Return ListaGruppo
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Lists the groups whose CODGRUPPOSTORNO equals the given code, by default only the active
    ''' ones.
    ''' </summary>
    Public Function RecuperaListaGruppiDaGruppoStorno(ByVal CodStorno As String, Optional ByVal FiltraStato As Boolean = True) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ris As ArrayList
            Ris = RecuperaListaGruppiDaGruppoStorno(DBData, CodStorno, FiltraStato)
            DBData.Close()
            Return Ris
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaListaGruppiDaGruppoStorno(ByRef DBData As Odbc.OdbcConnection, _
                                                      ByVal CodStorno As String, Optional ByVal FiltraStato As Boolean = True) As ArrayList
        Try
            Return RecuperaListaGruppiDaGruppoStorno(DBData, Nothing, CodStorno, FiltraStato)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaGruppiDaGruppoStorno(ByRef DBData As Odbc.OdbcConnection, _
                                                      ByRef DBDataTran As Odbc.OdbcTransaction, _
                                    ByVal CodStorno As String, Optional ByVal FiltraStato As Boolean = True) As ArrayList
        Try
            Dim SQLStr As String = "SELECT * FROM an_liquid_gruppi WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) "
            If FiltraStato Then SQLStr &= " AND (STATO IS NULL OR STATO = '')"
            ' Unlike the general list, ordering is by ORDINE descending with no tie-break.
            ' CodStorno goes through ValidateString and is embedded between quotes rather than
            ' bound as a parameter.
            SQLStr &= "AND CODGRUPPOSTORNO = '" & Utility.ValidateString(CodStorno, MatchType.GeneralText) & "' ORDER BY ORDINE DESC"
            Dim Command As Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Command = New OdbcCommand(SQLStr, DBData)
            Else
                Command = New OdbcCommand(SQLStr, DBData, DBDataTran)
            End If
            Command.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim DataAdapter As OdbcDataAdapter = New OdbcDataAdapter(Command)
            Dim DataTable As DataTable = New DataTable
            DataAdapter.Fill(DataTable)
            Dim RigheDati As IEnumerator = DataTable.Rows.GetEnumerator
            Dim ListaGruppo As New System.Collections.ArrayList
            While (RigheDati.MoveNext())
                ListaGruppo.Add(RiempiStrutturaGruppo(RigheDati))
            End While
            Return ListaGruppo
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Write entry point that runs the insert inside its own transaction. A False from the inner
    ''' overload is turned into an exception so that the single Catch both logs and rolls back.
    ''' </summary>
    Public Function InserisciGruppo(ByVal Codice As String, ByVal CodGruppoStrorno As String, _
                            ByVal Descrizione As String, ByVal InpOut As InpOut, ByVal Ordine As Integer, _
                            ByVal TipoTotale As TipoTotale, ByVal Escluso As Boolean, ByVal UsaCdCVdC As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The transaction is started before delegating so the inner command runs inside it. If
            ' Open fails, DBDataTran stays Nothing, which the Catch checks before rolling back.
            DBDataTran = DBData.BeginTransaction
            If Not InserisciGruppo(DBData, DBDataTran, Codice, CodGruppoStrorno, Descrizione, InpOut, Ordine, TipoTotale, Escluso, UsaCdCVdC) Then _
                        Throw New Exception("er_InserisciGruppo_" & Codice)
            ' Commit happens only after the insert reported success. The Finally block checks
            ' State, so it skips a second Close after this one.
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inner insert for callers that combine several writes in one transaction; it neither commits
    ''' nor rolls back, leaving that to whoever owns DBDataTran.
    ''' </summary>
    Public Function InserisciGruppo(ByRef DBData As Odbc.OdbcConnection, _
                                ByRef DBDataTran As Odbc.OdbcTransaction, _
                                ByVal Codice As String, ByVal CodGruppoStrorno As String, _
                                ByVal Descrizione As String, ByVal InpOut As InpOut, ByVal Ordine As Integer, _
                                ByVal TipoTotale As TipoTotale, ByVal Escluso As Boolean, ByVal UsaCdCVdC As Boolean) As Boolean
        Try
            ' Without a valid license the method fails before building any SQL, so nothing is
            ' written.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim StrComando As String = "INSERT INTO an_liquid_gruppi (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CODICE, CODGRUPPOSTORNO, DESCRIZIONE, INPOUT, ORDINE, TIPOTOTALE, ESCLUSO, USACDCVDC) VALUES"
            ' New rows start unlocked (INUSE 0, empty USERINUSE and PRGINUSE) and active (empty
            ' STATO). The three markers are PWUTENTE, PWPROGRAMMA and DITTA, in the same order as
            ' the parameter additions below.
            StrComando &= " (0, '', '', CURRENT_TIMESTAMP, ?, ?, ?, '',"
            StrComando &= "'" & Utility.ValidateString(Codice, MatchType.GeneralText) & "',"
            StrComando &= "'" & Utility.ValidateString(CodGruppoStrorno, MatchType.GeneralText) & "',"
            StrComando &= "'" & Utility.ValidateString(Descrizione, MatchType.GeneralText) & "',"
            ' Enum and integer arguments are appended unquoted; booleans go in as the value
            ' returned by Convert_BooleanToInt.
            StrComando &= InpOut & ","
            StrComando &= Ordine & ","
            StrComando &= TipoTotale & ","
            StrComando &= Utility.Convert_BooleanToInt(Escluso) & ","
            StrComando &= Utility.Convert_BooleanToInt(UsaCdCVdC)
            StrComando &= ")"

            Dim Comando As New Odbc.OdbcCommand(StrComando, DBData, DBDataTran)
            Comando.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            Comando.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Comando.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            ' Any affected count above zero counts as success; zero throws and is reported as
            ' False.
            If Not Comando.ExecuteNonQuery > 0 Then Throw New Exception("er_InserisciGruppo")
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Update entry point with the same transaction pattern as InserisciGruppo: it commits only
    ''' when the inner update reports True.
    ''' </summary>
    Public Function ModificaGruppo(ByVal Codice As String, ByVal CodGruppoStrorno As String, _
                                   ByVal Descrizione As String, ByVal InpOut As InpOut, ByVal Ordine As Integer, _
                                   ByVal TipoTotale As TipoTotale, ByVal Escluso As Boolean, ByVal UsaCdCVdC As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not ModificaGruppo(DBData, DBDataTran, Codice, CodGruppoStrorno, Descrizione, InpOut, Ordine, TipoTotale, Escluso, UsaCdCVdC) Then _
                        Throw New Exception("er_ModificaGruppo_" & Codice)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function


    Public Function ModificaGruppo(ByRef DBData As Odbc.OdbcConnection, _
                                   ByRef DBDataTran As Odbc.OdbcTransaction, _
                                   ByVal Codice As String, ByVal CodGruppoStrorno As String, _
                                   ByVal Descrizione As String, ByVal InpOut As InpOut, ByVal Ordine As Integer, _
                                   ByVal TipoTotale As TipoTotale, ByVal Escluso As Boolean, ByVal UsaCdCVdC As Boolean) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            ' CODICE is the key and appears only in the WHERE clause, so it is never changed.
            ' DITTA is rewritten with the login's company, so a group stored with an empty DITTA
            ' becomes tied to the current company.
            Dim StrComando As String = "UPDATE an_liquid_gruppi "
            StrComando &= " SET PWDATA= CURRENT_TIMESTAMP,"
            StrComando &= " PWUTENTE = ?,"
            StrComando &= " PWPROGRAMMA = ?, "
            StrComando &= " DITTA = ?, "
            StrComando &= " CODGRUPPOSTORNO = '" & Utility.ValidateString(CodGruppoStrorno, MatchType.GeneralText) & "',"
            StrComando &= " DESCRIZIONE = '" & Utility.ValidateString(Descrizione, MatchType.GeneralText) & "',"
            StrComando &= " INPOUT = " & InpOut & ","
            StrComando &= " ORDINE = " & Ordine & ","
            StrComando &= " TIPOTOTALE = " & TipoTotale & ","
            StrComando &= " ESCLUSO = " & Utility.Convert_BooleanToInt(Escluso) & ","
            StrComando &= " USACDCVDC = " & Utility.Convert_BooleanToInt(UsaCdCVdC)
            StrComando &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND CODICE = '" & Utility.ValidateString(Codice, MatchType.GeneralText) & "'"

            Dim Comando As New Odbc.OdbcCommand(StrComando, DBData, DBDataTran)
            ' Four positional markers are bound in order: PWUTENTE, PWPROGRAMMA, the DITTA
            ' assignment in SET and the DITTA filter in WHERE. ODBC ignores the name DITTAFILTRO;
            ' only its position counts.
            Comando.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            Comando.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Comando.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Comando.Parameters.AddWithValue("DITTAFILTRO", If(Login.Azienda, ""))
            ' Exactly one row must change. Zero rows (an unknown code or another company's row) or
            ' several rows both throw, and the outer wrapper then rolls the update back.
            If Not Comando.ExecuteNonQuery = 1 Then Throw New Exception("er_ModificaGruppo")
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks one group as annulled inside its own transaction, rolling back if the inner step
    ''' reports False.
    ''' </summary>
    Public Function AnnullaGruppo(ByVal Codice As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not AnnullaGruppo(DBData, DBDataTran, Codice) Then Throw New Exception("er_AnnullaGruppo_" & Codice)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch Err As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function AnnullaGruppo(ByRef DBData As OdbcConnection, _
                                  ByRef DBDataTran As OdbcTransaction, _
                                  ByVal Codice As String) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicense")
            Dim WhereCondition As New StringCollection
            WhereCondition.Add("CODICE = '" & Utility.ValidateString(Codice, MatchType.GeneralText) & "'")

            ' SetFlag receives the table, the value 'A', the STATO column and the CODICE
            ' condition. Its result must equal 1, otherwise the step fails and returns False.
            If Utility.SetFlag(DBData, DBDataTran, "an_liquid_gruppi", "A", "STATO", WhereCondition) <> 1 Then _
                        Throw New Exception("er_Utility.SetFlag_" & Codice)
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Reverses AnnullaGruppo, with the same connection and transaction handling.
    ''' </summary>
    Public Function RipristinaGruppo(ByVal Codice As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not RipristinaGruppo(DBData, DBDataTran, Codice) Then Throw New Exception("er_RipristinaGruppo_" & Codice)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch Err As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RipristinaGruppo(ByRef DBData As OdbcConnection, _
                                  ByRef DBDataTran As OdbcTransaction, _
                                  ByVal Codice As String) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicense")
            Dim WhereCondition As New StringCollection
            WhereCondition.Add("CODICE = '" & Utility.ValidateString(Codice, MatchType.GeneralText) & "'")

            ' Writes an empty STATO, which is the value the retrieval queries treat as active.
            If Utility.SetFlag(DBData, DBDataTran, "an_liquid_gruppi", "", "STATO", WhereCondition) <> 1 Then _
                        Throw New Exception("er_Utility.SetFlag_" & Codice)
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Sets or clears ESCLUSO for one group. This is the flag read back into the Escluso property;
    ''' it does not touch the STATO filter used by the retrieval queries.
    ''' </summary>
    Public Function EscludiGruppo(ByVal Codice As String, ByVal Escludi As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not EscludiGruppo(DBData, DBDataTran, Codice, Escludi) Then Throw New Exception("er_EscludiGruppo_" & Codice)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch Err As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function EscludiGruppo(ByRef DBData As OdbcConnection, _
                                  ByRef DBDataTran As OdbcTransaction, _
                                  ByVal Codice As String, ByVal Escludi As Boolean) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicense")
            Dim WhereCondition As New StringCollection
            WhereCondition.Add("CODICE = '" & Utility.ValidateString(Codice, MatchType.GeneralText) & "'")

            ' The Boolean Escludi is passed to SetFlag directly as the flag value. As in the other
            ' flag updates, any result other than 1 is a failure.
            If Utility.SetFlag(DBData, DBDataTran, "an_liquid_gruppi", Escludi, "ESCLUSO", WhereCondition) <> 1 Then _
                        Throw New Exception("er_Utility.SetFlag_" & Codice)
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Runs the deletion through the overload that takes a connection and a transaction. It commits
    ''' only if that overload returns True and rolls back otherwise.
    ''' </summary>
    Public Function EliminaGruppo(ByVal CodiceGruppo As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not EliminaGruppo(DBData, DBDataTran, CodiceGruppo) Then Throw New Exception("er_EliminaGruppo_" & CodiceGruppo)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
#End Region


End Class
