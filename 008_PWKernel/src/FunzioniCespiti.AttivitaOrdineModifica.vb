' Reads, inserts and updates rows of an_prod_cesp_ord, each linking an activity of a pratica to an
' order by cost type, order key and a comma-separated list of order-row keys. Most operations come
' in pairs: a wrapper opens its own connection from Login.DBAziendaString (and a transaction for
' writes), then commits or rolls back and closes it. The other overload works on a connection and
' optional transaction it is given, so callers can group several steps into one unit. Inserts and
' updates also rebuild the activity's rows in dt_legamipass and then re-check the pratica's state
' through RecuperaPratica and ControllaStatoPratica, all inside the same transaction. Errors are
' logged with Utility.LogRecord and returned as Nothing, -1 or False rather than thrown.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniCespiti
#Region "AttivitaOrdine"
    ''' <summary>
    ''' Looks up one activity by its CHIAVE. If no row matches, it returns a new, empty
    ''' AttivitaOrdine. On any error it returns Nothing, so callers must tell "not found" (an empty
    ''' structure) apart from "failed" (Nothing).
    ''' </summary>
    Public Function RecuperaAttivitaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveAttivita As Integer, ByVal UsaDitta As Boolean) As AttivitaOrdine
        Try
            Dim SQLString = "SELECT * FROM an_prod_cesp_ord WHERE CHIAVE=" & ChiaveAttivita

            If UsaDitta Then
                ' The company filter also accepts rows whose DITTA is NULL or empty, so those rows
                ' are visible to every company.
                SQLString = SQLString & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            End If

            Dim DbCommand As Odbc.OdbcCommand = Nothing
            ' The command is enlisted only when a transaction is supplied. In ADO.NET, a command
            ' on a connection with a pending local transaction must carry that transaction or it
            ' fails to execute.
            If DBdataTran Is Nothing Then
                DbCommand = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                DbCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            Dim DbMyTable As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(DbCommand)
            Dim objDS As DataTable = New DataTable()
            ' Fill loads every matching row into memory before the enumeration below.
            DbMyTable.Fill(objDS)

            Dim objRows As IEnumerator = objDS.Rows.GetEnumerator()
            Dim Struttura As New AttivitaOrdine()

            ' Each pass overwrites Struttura, so if several rows match, the last row read is
            ' returned.
            While objRows.MoveNext()
                Struttura = RiempiStrutturaAttivitaOrdine(objRows)
            End While

            Return Struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' This wrapper opens a connection without a transaction. The inner overload logs and swallows
    ''' its own errors, so this Catch mainly handles a failure to open the connection. Finally
    ''' closes the connection on every path.
    ''' </summary>
    Public Function RecuperaAttivitaOrdineDaChiaveOrdine(ByVal TipoCosto As TipoCosto, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As String, ByVal UsaDitta As Boolean) As AttivitaOrdine
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Res = RecuperaAttivitaOrdineDaChiaveOrdine(DBdata, Nothing, TipoCosto, ChiaveOrdine, ChiaveRigaOrdine, UsaDitta)
            DBdata.Close()
            Return Res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Takes an open connection and forwards Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaAttivitaOrdineDaChiaveOrdine(ByRef DBdata As Odbc.OdbcConnection, ByVal TipoCosto As TipoCosto, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As String, ByVal UsaDitta As Boolean) As AttivitaOrdine
        Try
            Return RecuperaAttivitaOrdineDaChiaveOrdine(DBdata, Nothing, TipoCosto, ChiaveOrdine, ChiaveRigaOrdine, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds an activity by cost type and order key, and optionally by a single order-row key. As
    ''' in RecuperaAttivitaOrdine, no match gives an empty structure, several matches give the last
    ''' one read, and an error gives Nothing.
    ''' </summary>
    Public Function RecuperaAttivitaOrdineDaChiaveOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal TipoCosto As TipoCosto, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As String, ByVal UsaDitta As Boolean) As AttivitaOrdine
        Try
            Dim SQLString = "SELECT * FROM an_prod_cesp_ord WHERE"
            SQLString = SQLString & " TIPOCOSTO='" & TipoCosto & "'"
            SQLString = SQLString & " AND CHIAVEORDINE=" & ChiaveOrdine
            If UsaDitta Then
                SQLString = SQLString & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            End If

            ' An empty ChiaveRigaOrdine skips the row filter, so any activity of the order can
            ' match.
            If ChiaveRigaOrdine <> "" Then
                ' The four alternatives match the key as the whole value, the last item, the first
                ' item or a middle item of the stored comma list. For example, key 7 matches "7",
                ' "3,7", "7,9" and "3,7,9", but not "17" or "70". Single quotes in the key are
                ' doubled to keep the literal intact.
                SQLString = SQLString & " AND (CHIAVERIGAORDINE='" & Replace(ChiaveRigaOrdine, "'", "''") & "' OR CHIAVERIGAORDINE LIKE '%," & Replace(ChiaveRigaOrdine, "'", "''") & "' OR CHIAVERIGAORDINE LIKE '" & Replace(ChiaveRigaOrdine, "'", "''") & ",%' OR CHIAVERIGAORDINE LIKE '%," & Replace(ChiaveRigaOrdine, "'", "''") & ",%')"
            End If

            Dim DbCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                DbCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            Dim DbMyTable As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(DbCommand)
            Dim objDS As DataTable = New DataTable()
            DbMyTable.Fill(objDS)

            Dim objRows As IEnumerator = objDS.Rows.GetEnumerator()
            Dim Struttura As New AttivitaOrdine()

            While objRows.MoveNext()
                Struttura = RiempiStrutturaAttivitaOrdine(objRows)
            End While

            Return Struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' List variant with its own connection and no transaction. It returns Nothing on error.
    ''' </summary>
    Public Function RecuperaListaAttivitaOrdineDaChiaveOrdine(ByVal TipoCosto As TipoCosto, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As String, ByVal UsaDitta As Boolean) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Res = RecuperaListaAttivitaOrdineDaChiaveOrdine(DBdata, Nothing, TipoCosto, ChiaveOrdine, ChiaveRigaOrdine, UsaDitta)
            DBdata.Close()
            Return Res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaListaAttivitaOrdineDaChiaveOrdine(ByRef DBdata As Odbc.OdbcConnection, ByVal TipoCosto As TipoCosto, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As String, ByVal UsaDitta As Boolean) As ArrayList
        Try
            Return RecuperaListaAttivitaOrdineDaChiaveOrdine(DBdata, Nothing, TipoCosto, ChiaveOrdine, ChiaveRigaOrdine, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Unlike the other overloads, ChiaveRigaOrdine and UsaDitta are optional here and default to
    ''' no row filter and company filtering on.
    ''' </summary>
    Public Function RecuperaListaAttivitaOrdineDaChiaveOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal TipoCosto As TipoCosto, ByVal ChiaveOrdine As Integer, Optional ByVal ChiaveRigaOrdine As String = "", Optional ByVal UsaDitta As Boolean = True) As ArrayList
        Try
            Dim SQLString = "SELECT * FROM an_prod_cesp_ord WHERE"
            SQLString = SQLString & " TIPOCOSTO='" & TipoCosto & "'"
            SQLString = SQLString & " AND CHIAVEORDINE=" & ChiaveOrdine
            If UsaDitta Then
                SQLString = SQLString & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            End If

            If ChiaveRigaOrdine <> "" Then
                ' This uses the same delimited match as RecuperaAttivitaOrdineDaChiaveOrdine, so a
                ' key of 1 does not match a stored "12,15". Every matching row is returned.
                SQLString = SQLString & " AND (CHIAVERIGAORDINE='" & Replace(ChiaveRigaOrdine, "'", "''") & "' OR CHIAVERIGAORDINE LIKE '%," & Replace(ChiaveRigaOrdine, "'", "''") & "' OR CHIAVERIGAORDINE LIKE '" & Replace(ChiaveRigaOrdine, "'", "''") & ",%' OR CHIAVERIGAORDINE LIKE '%," & Replace(ChiaveRigaOrdine, "'", "''") & ",%')"
            End If

            Dim DbCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                DbCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            Dim DbMyTable As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(DbCommand)
            Dim objDS As DataTable = New DataTable()
            DbMyTable.Fill(objDS)

            Dim objRows As IEnumerator = objDS.Rows.GetEnumerator()
            Dim Struttura As New AttivitaOrdine()

            ' With no matching rows the result is an empty ArrayList, not Nothing. Nothing means
            ' an error was logged.
            Dim Lista As New ArrayList

            While objRows.MoveNext()
                Struttura = RiempiStrutturaAttivitaOrdine(objRows)
                Lista.Add(Struttura)
            End While

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs the insert in a transaction it owns. It commits only when a positive key comes back and
    ''' returns -1 on any failure.
    ''' </summary>
    Public Function InserisciAttivitaOrdine(ByVal TipoCosto As TipoCosto, ByVal Cespite As String, ByVal ChiavePratica As Integer, ByVal ChiaveAttivitaPratica As Integer, ByVal NumeroPratica As String, ByVal DataPratica As Integer, ByVal OggettoPratica As String, ByVal TipoCostoPratica As String, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As String, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal Fornitore As String, ByVal Valore As Decimal, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal ValoreInValuta As Decimal, ByVal UM As String, ByVal Quantita As Decimal, ByVal Analizzato As Boolean, ByVal Manuale As Manuale, ByVal UsaDitta As Boolean) As Integer
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim Chiave = InserisciAttivitaOrdine(DBdata, DBdataTran, TipoCosto, Cespite, ChiavePratica, ChiaveAttivitaPratica, NumeroPratica, DataPratica, OggettoPratica, TipoCostoPratica, ChiaveOrdine, ChiaveRigaOrdine, NumeroOrdine, DataOrdine, Fornitore, Valore, Valuta, Cambio, ValoreInValuta, UM, Quantita, Analizzato, Manuale, UsaDitta)
            ' The inner overload logs and returns -1 instead of throwing. Throwing here routes
            ' that result to the rollback below.
            If Chiave <= 0 Then Throw New Exception("Er_Insert")

            DBdataTran.Commit()
            DBdata.Close()
            Return Chiave
        Catch ex As Exception
            ' The check skips the rollback when the failure happened before BeginTransaction, for
            ' example in Open.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts the row, reads back its key, rebuilds the activity's links and re-evaluates the
    ''' pratica. The column list and the VALUES sequence built below must stay in the same order.
    ''' </summary>
    Public Function InserisciAttivitaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal TipoCosto As TipoCosto, ByVal Cespite As String, ByVal ChiavePratica As Integer, ByVal ChiaveAttivitaPratica As Integer, ByVal NumeroPratica As String, ByVal DataPratica As Integer, ByVal OggettoPratica As String, ByVal TipoCostoPratica As String, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As String, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal Fornitore As String, ByVal Valore As Decimal, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal ValoreInValuta As Decimal, ByVal UM As String, ByVal Quantita As Decimal, ByVal Analizzato As Boolean, ByVal Manuale As Manuale, ByVal UsaDitta As Boolean) As Integer
        Try
            Dim SQLString = "INSERT INTO an_prod_cesp_ord (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,TIPOCOSTO,CESPITE,CHIAVEPRATICA,CHIAVEATTIVITAPRATICA,NUMEROPRATICA,DATAPRATICA,OGGETTOPRATICA,TIPOCOSTOPRATICA,CHIAVEORDINE,CHIAVERIGAORDINE,NUMEROORDINE,DATAORDINE,FORNITORE,VALORE,VALUTA,CAMBIO,VALOREINVALUTA,UM,QUANTITA,ANALIZZATO,MANUALE)"
            ' INUSE, USERINUSE and PRGINUSE start cleared. PWDATA, PWUTENTE and PWPROGRAMMA record
            ' server time, user and application.
            SQLString = SQLString & " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            ' Without UsaDitta, DITTA is stored empty, which makes the row pass every company's
            ' filter in the lookups above.
            If UsaDitta Then
                SQLString = SQLString & "'" & Login.Azienda & "',"
            Else
                SQLString = SQLString & "'',"
            End If
            ' STATO starts empty.
            SQLString = SQLString & "'',"
            SQLString = SQLString & "'" & TipoCosto & "',"
            SQLString = SQLString & "'" & Replace(Cespite, "'", "''") & "',"
            SQLString = SQLString & ChiavePratica & ","
            SQLString = SQLString & ChiaveAttivitaPratica & ","
            ' NumeroPratica and OggettoPratica pass through Utility.ValidateString with
            ' MatchType.Nessuno. The other text fields only have their quotes doubled.
            SQLString = SQLString & "'" & Utility.ValidateString(NumeroPratica, MatchType.Nessuno) & "',"
            SQLString = SQLString & DataPratica & ","
            SQLString = SQLString & "'" & Utility.ValidateString(OggettoPratica, MatchType.Nessuno) & "',"
            SQLString = SQLString & "'" & Replace(TipoCostoPratica, "'", "''") & "',"
            SQLString = SQLString & ChiaveOrdine & ","
            SQLString = SQLString & "'" & Replace(ChiaveRigaOrdine, "'", "''") & "',"
            SQLString = SQLString & "'" & Replace(NumeroOrdine, "'", "''") & "',"
            SQLString = SQLString & DataOrdine & ","
            SQLString = SQLString & "'" & Replace(Fornitore, "'", "''") & "',"
            ' Decimals are rounded to 6 places and any comma becomes a dot, so a culture with a
            ' comma decimal separator still produces a numeric SQL literal. For example,
            ' 12.3456789 becomes "12,345679" and then "12.345679".
            SQLString = SQLString & Math.Round(Valore, 6).ToString().Replace(",", ".") & ","
            SQLString = SQLString & "'" & Replace(Valuta, "'", "''") & "',"
            SQLString = SQLString & Math.Round(Cambio, 6).ToString().Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(ValoreInValuta, 6).ToString().Replace(",", ".") & ","
            SQLString = SQLString & "'" & Replace(UM, "'", "''") & "',"
            SQLString = SQLString & Math.Round(Quantita, 6).ToString().Replace(",", ".") & ","
            ' The Boolean is stored as an integer through Utility.Convert_BooleanToInt.
            SQLString = SQLString & Utility.Convert_BooleanToInt(Analizzato) & ","
            SQLString = SQLString & Manuale & ")"

            Dim DbCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                DbCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' Any affected-row count other than 1 is treated as a failure and ends in the Catch,
            ' which returns -1.
            If DbCommand.ExecuteNonQuery() <> 1 Then Throw New Exception
            ' The new key is read back as the highest CHIAVE of this activity, order and user
            ' visible inside the same transaction. With UsaDitta set, only this company's rows and
            ' rows with no company are considered.
            SQLString = "SELECT MAX(CHIAVE) FROM an_prod_cesp_ord WHERE CHIAVEATTIVITAPRATICA=? AND CHIAVEORDINE=? AND PWUTENTE=?"
            If UsaDitta Then
                SQLString = SQLString & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            End If
            If DBdataTran Is Nothing Then
                DbCommand = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                DbCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' ODBC parameters are positional, so they must be added in the same order as the ?
            ' placeholders. The names are not used for matching.
            DbCommand.Parameters.AddWithValue("CHIAVEATTIVITAPRATICA", ChiaveAttivitaPratica)
            DbCommand.Parameters.AddWithValue("CHIAVEORDINE", ChiaveOrdine)
            ' Appending "" turns a Nothing user name into an empty string, so the parameter still
            ' has a value.
            DbCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            ' The scalar is converted implicitly to Integer. A NULL MAX would fail the conversion
            ' and land in the Catch.
            Dim Chiave As Integer = DbCommand.ExecuteScalar()

            Dim Legame As New FunzioniLegami(Login)

            ' All existing "ATPR" links of the activity, in both directions, are removed before a
            ' new one is added, so repeated saves do not pile up links. A negative result aborts
            ' the insert.
            If Legame.EliminaLegame(DBdata, DBdataTran, "dt_legamipass", ChiaveAttivitaPratica, "ATPR", FunzioniLegami.TipiLegami.Entrambi, "", "", FunzioniLegami.FiltroLegame.Uguaglianza, False) < 0 Then Throw New Exception("er_EliminaLegame")
            If Not Manuale Then
                ' Only Acquisto and ContoLavoro get a new link, typed ORDINEACQUISTO or
                ' ORDINECONTOLAVORO. With any other cost type, the activity is left with no link
                ' after the deletion above.
                If TipoCosto = FunzioniCespiti.TipoCosto.Acquisto Then
                    If Legame.InserisciLegame(DBdata, DBdataTran, "dt_legamipass", ChiaveAttivitaPratica, ChiaveOrdine, "ATPR", "ORDINEACQUISTO", False) = False Then Throw New Exception("er_InserisciLegame")
                ElseIf TipoCosto = FunzioniCespiti.TipoCosto.ContoLavoro Then
                    If Legame.InserisciLegame(DBdata, DBdataTran, "dt_legamipass", ChiaveAttivitaPratica, ChiaveOrdine, "ATPR", "ORDINECONTOLAVORO", False) = False Then Throw New Exception("er_InserisciLegame")
                End If
            End If

            'Aggiorno lo Stato della Pratica
            Dim Pratica = RecuperaPratica(DBdata, DBdataTran, ChiavePratica, UsaDitta)
            ' A non-positive key means the pratica was not found. That aborts the insert, with the
            ' key included in the logged message.
            If Pratica.Chiave <= 0 Then Throw New Exception("er_RecuperaPratica_" & ChiavePratica)
            ' A result of zero or less from ControllaStatoPratica counts as a failure.
            If ControllaStatoPratica(DBdata, DBdataTran, Pratica, UsaDitta) <= 0 Then Throw New Exception("er_ControllaStatoPratica_" & Pratica.Chiave)

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The INSERT may already be pending in the caller's transaction when -1 is returned.
            ' The caller has to roll back, as the wrapper above does.
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Runs the update in its own transaction. The inner overload's False is turned into an
    ''' exception carrying the key, so the work is rolled back.
    ''' </summary>
    Public Function ModificaAttivitaOrdine(ByVal Chiave As Integer, ByVal TipoCosto As TipoCosto, ByVal Cespite As String, ByVal ChiavePratica As Integer, ByVal ChiaveAttivitaPratica As Integer, ByVal NumeroPratica As String, ByVal DataPratica As Integer, ByVal OggettoPratica As String, ByVal TipoCostoPratica As String, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As String, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal Fornitore As String, ByVal Valore As Decimal, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal ValoreInValuta As Decimal, ByVal UM As String, ByVal Quantita As Decimal, ByVal Analizzato As Boolean, ByVal Manuale As Manuale, ByVal UsaDitta As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If ModificaAttivitaOrdine(DBdata, DBdataTran, Chiave, TipoCosto, Cespite, ChiavePratica, ChiaveAttivitaPratica, NumeroPratica, DataPratica, OggettoPratica, TipoCostoPratica, ChiaveOrdine, ChiaveRigaOrdine, NumeroOrdine, DataOrdine, Fornitore, Valore, Valuta, Cambio, ValoreInValuta, UM, Quantita, Analizzato, Manuale, UsaDitta) = False Then Throw New Exception("er_ModificaAttivitaOrdine_" & Chiave)


            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Rewrites every data column of the row selected by Chiave. It then rebuilds links and
    ''' re-checks the pratica the same way InserisciAttivitaOrdine does.
    ''' </summary>
    Public Function ModificaAttivitaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal TipoCosto As TipoCosto, ByVal Cespite As String, ByVal ChiavePratica As Integer, ByVal ChiaveAttivitaPratica As Integer, ByVal NumeroPratica As String, ByVal DataPratica As Integer, ByVal OggettoPratica As String, ByVal TipoCostoPratica As String, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As String, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal Fornitore As String, ByVal Valore As Decimal, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal ValoreInValuta As Decimal, ByVal UM As String, ByVal Quantita As Decimal, ByVal Analizzato As Boolean, ByVal Manuale As Manuale, ByVal UsaDitta As Boolean) As Boolean
        Try
            Dim SQLString = "UPDATE an_prod_cesp_ord SET"
            SQLString = SQLString & " PWDATA=CURRENT_TIMESTAMP,"
            ' The audit columns are overwritten with the current user and application. DITTA,
            ' STATO and the lock columns are not changed by the update.
            SQLString = SQLString & " PWUTENTE='" & Login.Utente & "',"
            SQLString = SQLString & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQLString = SQLString & " TIPOCOSTO='" & TipoCosto & "',"
            SQLString = SQLString & " CESPITE='" & Replace(Cespite, "'", "''") & "',"
            SQLString = SQLString & " CHIAVEPRATICA=" & ChiavePratica & ","
            SQLString = SQLString & " CHIAVEATTIVITAPRATICA=" & ChiaveAttivitaPratica & ","
            SQLString = SQLString & " NUMEROPRATICA='" & Utility.ValidateString(NumeroPratica, MatchType.Nessuno) & "',"
            SQLString = SQLString & " DATAPRATICA=" & DataPratica & ","
            SQLString = SQLString & " OGGETTOPRATICA='" & Utility.ValidateString(OggettoPratica, MatchType.Nessuno) & "',"
            SQLString = SQLString & " TIPOCOSTOPRATICA='" & Replace(TipoCostoPratica, "'", "''") & "',"
            SQLString = SQLString & " CHIAVEORDINE=" & ChiaveOrdine & ","
            SQLString = SQLString & " CHIAVERIGAORDINE='" & Replace(ChiaveRigaOrdine, "'", "''") & "',"
            SQLString = SQLString & " NUMEROORDINE='" & Replace(NumeroOrdine, "'", "''") & "',"
            SQLString = SQLString & " DATAORDINE=" & DataOrdine & ","
            SQLString = SQLString & " FORNITORE='" & Replace(Fornitore, "'", "''") & "',"
            SQLString = SQLString & " VALORE=" & Math.Round(Valore, 6).ToString().Replace(",", ".") & ","
            SQLString = SQLString & " VALUTA='" & Replace(Valuta, "'", "''") & "',"
            SQLString = SQLString & " CAMBIO=" & Math.Round(Cambio, 6).ToString().Replace(",", ".") & ","
            SQLString = SQLString & " VALOREINVALUTA=" & Math.Round(ValoreInValuta, 6).ToString().Replace(",", ".") & ","
            SQLString = SQLString & " UM='" & Replace(UM, "'", "''") & "',"
            SQLString = SQLString & " QUANTITA=" & Math.Round(Quantita, 6).ToString().Replace(",", ".") & ","
            SQLString = SQLString & " ANALIZZATO=" & Utility.Convert_BooleanToInt(Analizzato) & ","
            SQLString = SQLString & " MANUALE=" & Manuale
            SQLString = SQLString & " WHERE CHIAVE=" & Chiave & ""
            ' With UsaDitta, a row that belongs to another company matches nothing, and the
            ' affected-row check below then fails.
            If UsaDitta Then
                SQLString = SQLString & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            End If

            Dim DbCommand As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Exactly one updated row is required. A missing key or a key filtered out by company
            ' gives 0 and returns False.
            If DbCommand.ExecuteNonQuery() <> 1 Then Throw New Exception


            Dim Legame As New FunzioniLegami(Login)

            ' Links are rebuilt for the ChiaveAttivitaPratica passed in. If the update changed
            ' that key, links held under the previous activity key are not touched here.
            If Legame.EliminaLegame(DBdata, DBdataTran, "dt_legamipass", ChiaveAttivitaPratica, "ATPR", FunzioniLegami.TipiLegami.Entrambi, "", "", FunzioniLegami.FiltroLegame.Uguaglianza, False) < 0 Then Throw New Exception("er_EliminaLegame")
            If Not Manuale Then
                If TipoCosto = FunzioniCespiti.TipoCosto.Acquisto Then
                    If Legame.InserisciLegame(DBdata, DBdataTran, "dt_legamipass", ChiaveAttivitaPratica, ChiaveOrdine, "ATPR", "ORDINEACQUISTO", False) = False Then Throw New Exception("er_InserisciLegame")
                ElseIf TipoCosto = FunzioniCespiti.TipoCosto.ContoLavoro Then
                    If Legame.InserisciLegame(DBdata, DBdataTran, "dt_legamipass", ChiaveAttivitaPratica, ChiaveOrdine, "ATPR", "ORDINECONTOLAVORO", False) = False Then Throw New Exception("er_InserisciLegame")
                End If
            End If

            'Aggiorno lo Stato della Pratica
            Dim Pratica = RecuperaPratica(DBdata, DBdataTran, ChiavePratica, UsaDitta)
            ' As in the insert, a pratica that is not found or a failed state check aborts the
            ' update.
            If Pratica.Chiave <= 0 Then Throw New Exception("Er_RecuperaPratica")
            If ControllaStatoPratica(DBdata, DBdataTran, Pratica, UsaDitta) <= 0 Then Throw New Exception("Er_ModificaStatoPratica")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' False leaves the UPDATE pending in the caller's transaction. The caller is
            ' responsible for the rollback.
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes in a transaction it owns and passes ListaParametriCespiti through unchanged. A False
    ''' result from the transactional overload is turned into an exception, so the whole delete is
    ''' rolled back.
    ''' </summary>
    Public Function EliminaAttivitaOrdine(ByVal Chiave As Integer, ByVal UsaDitta As Boolean, ByVal ListaParametriCespiti As Dictionary(Of String, String)) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If EliminaAttivitaOrdine(DBdata, DBdataTran, Chiave, UsaDitta, ListaParametriCespiti) = False Then Throw New Exception("Er_Delete")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
#End Region

End Class
