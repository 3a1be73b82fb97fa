' Reads and writes product-code history rows in an_prod_sto, reads one record by code from
' an_prod_adr, and inserts or deletes per-document analysis rows in dt_calc_rae and
' dt_calc_norm_imb. Each operation has an overload that takes an open connection and an optional
' transaction and does the work. Wrappers open their own connection from Login.DBAziendaString,
' and the write wrappers also begin a transaction, committing on success and rolling back on
' failure. Every method catches its own exceptions, logs them with Utility.LogRecord under
' Login.Utente, and reports failure as False, Nothing or -1 rather than throwing. History reads
' keep only rows whose STATO is empty or null and whose DITTA is empty, null or Login.Azienda; the
' an_prod_adr read filters on DITTA alone.
Imports System.Data.Odbc

Partial Public Class FunzioniProdotti


#Region "Gestione STORICO CODICI ARTICOLO"

    ''' <summary>
    ''' Returns the most recent active history row whose ORIGINE equals Origine. It returns Nothing
    ''' both when no row matches and when the query fails, so a caller cannot tell those two cases
    ''' apart. DATA DESC puts the latest row first, and only that first row is read.
    ''' </summary>
    Public Function RecuperaStrutturaStoricoProdottoDaOrigine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Origine As String) As StoricoProdotto
        Try
            Dim nome As String
            nome = "SELECT * FROM an_prod_sto WHERE"
            ' A null Origine becomes an empty string, so the query then looks for rows whose
            ' ORIGINE is empty. Both Login.Azienda and Origine pass through Utility.ValidateString
            ' before they are concatenated into the SQL.
            nome += " (STATO='' OR STATO IS NULL) AND (DITTA='' OR DITTA IS NULL OR DITTA='" & Utility.ValidateString(Login.Azienda) & "') AND ORIGINE='" & Utility.ValidateString(If(Origine, "")) & "'"
            nome += " ORDER BY DATA DESC"
            Dim Righe As Collections.Generic.IEnumerator(Of DataRow)
            Righe = Utility.GetIEnumerator(DBdata, DBdataTran, nome)
            ' A Nothing enumerator is turned into an exception so the failure is logged together
            ' with the query text, and the method returns Nothing.
            If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & nome)

            Dim s As StoricoProdotto = New StoricoProdotto
            If Righe.MoveNext = True Then
                s = RiempiStrutturaStoricoProdotto(Righe)
            Else
                s = Nothing
            End If

            Return s
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection without a transaction and runs the recursive history walk. It
    ''' returns True only if the whole walk succeeds. Storico is shared by reference, so entries
    ''' added before a failure stay in it even when False is returned.
    ''' </summary>
    Public Function RecuperaStoricoProdotto(ByVal Codice As String, ByRef Storico As SortedList) As Boolean
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            If RecuperaStoricoProdotto(DBdata, Nothing, Codice, Storico) = False Then Throw New Exception("er_recuperaStoricoProdotto_" & Codice)

            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on the error path too. After the explicit Close on success, the state is
            ' already Closed and this line does nothing.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the same walk on a caller-owned connection, outside any transaction.
    ''' </summary>
    Public Function RecuperaStoricoProdotto(ByRef DBdata As OdbcConnection, ByVal Codice As String, ByRef Storico As SortedList) As Boolean
        Try
            Return RecuperaStoricoProdotto(DBdata, Nothing, Codice, Storico)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Collects into Storico every history row linked to Codice, directly or through a chain of
    ''' ORIGINE/NUOVO links, by recursing on the code at the other end of each new row. Example: row
    ''' 1 is A→B with DATA 10 and CHIAVE 1, and row 2 is B→C with DATA 20 and CHIAVE 2. Called with
    ''' A, it adds "10_1" and recurses on B. That call skips row 1 as already present, adds "20_2"
    ''' and recurses on C. The call for C finds only row 2, which is already present, so the walk
    ''' ends with both rows collected.
    ''' </summary>
    Public Function RecuperaStoricoProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByRef Storico As SortedList) As Boolean
        Try
            Dim nome As String
            nome = "SELECT * FROM an_prod_sto WHERE"
            nome += " (STATO='' OR STATO IS NULL) AND (DITTA='' OR DITTA IS NULL OR DITTA='" & Utility.ValidateString(Login.Azienda) & "')"
            ' Codice is matched against both NUOVO and ORIGINE, so the walk follows links backward
            ' to older codes as well as forward to newer ones.
            nome += " AND (NUOVO='" & Utility.ValidateString(If(Codice, "")) & "' OR ORIGINE='" & Utility.ValidateString(If(Codice, "")) & "')"
            nome += " ORDER BY DATA"
            Dim Righe As Collections.Generic.IEnumerator(Of DataRow)
            Righe = Utility.GetIEnumerator(DBdata, DBdataTran, nome)
            If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & nome)

            While Righe.MoveNext = True
                ' The key is DATA and CHIAVE joined with "_". Skipping rows already in Storico is
                ' what stops the recursion from bouncing between two linked codes forever.
                ' SortedList orders entries by this string key, not by the numeric date. A Storico
                ' of Nothing makes this line throw, and the method returns False.
                If Storico.ContainsKey(Righe.Current("DATA") & "_" & Righe.Current("CHIAVE")) = False Then
                    Storico.Add(Righe.Current("DATA") & "_" & Righe.Current("CHIAVE"), RiempiStrutturaStoricoProdotto(Righe))
                    Dim CodDa As String = ""
                    ' Picks the code at the other end of the link, using VB string equality. If
                    ' neither column equals Codice here, CodDa stays empty and the recursive call
                    ' searches for rows with an empty NUOVO or ORIGINE.
                    If Righe.Current("ORIGINE") = Codice Then
                        CodDa = Righe.Current("NUOVO")
                    ElseIf Righe.Current("NUOVO") = Codice Then
                        CodDa = Righe.Current("ORIGINE")
                    End If
                    ' A failure anywhere deeper is logged at each level and returned as False up
                    ' the whole chain of calls.
                    If RecuperaStoricoProdotto(DBdata, DBdataTran, CodDa, Storico) = False Then Throw New Exception("er_RecuperaStoricoProdotto_" & CodDa)
                End If

            End While

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns every active row with the given ORIGINE, oldest first, using a dedicated connection.
    ''' A list with no items means no rows matched; Nothing means failure.
    ''' </summary>
    Public Function RecuperaStoricoProdottoDaOrigine(ByVal Origine As String) As ArrayList
        Dim DBdata As New OdbcConnection
        Dim A As ArrayList

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            A = RecuperaStoricoProdottoDaOrigine(DBdata, Nothing, Origine)
            ' Nothing is only returned by the inner overload after an error, so it is rethrown
            ' here to add a log entry carrying Origine.
            If A Is Nothing Then Throw New Exception("er_RecuperaStoricoProdottoDaOrigine_" & Origine)

            DBdata.Close()
            Return A
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaStoricoProdottoDaOrigine(ByRef DBdata As OdbcConnection, ByVal Origine As String) As ArrayList
        Dim A As ArrayList

        Try
            A = RecuperaStoricoProdottoDaOrigine(DBdata, Nothing, Origine)
            If A Is Nothing Then Throw New Exception("er_RecuperaStoricoProdottoDaOrigine_" & Origine)

            Return A
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike the single-row reader above, this sorts by ascending DATA and returns an empty
    ''' ArrayList, not Nothing, when no row matches.
    ''' </summary>
    Public Function RecuperaStoricoProdottoDaOrigine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Origine As String) As ArrayList
        Try
            Dim nome As String
            nome = "SELECT * FROM an_prod_sto WHERE"
            nome += " (STATO='' OR STATO IS NULL) AND (DITTA='' OR DITTA IS NULL OR DITTA='" & Utility.ValidateString(Login.Azienda) & "') AND ORIGINE='" & Utility.ValidateString(If(Origine, "")) & "'"
            nome += " ORDER BY DATA"
            Dim Righe As Collections.Generic.IEnumerator(Of DataRow)
            Righe = Utility.GetIEnumerator(DBdata, DBdataTran, nome)
            If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & nome)

            Dim s As ArrayList = New ArrayList
            While Righe.MoveNext = True
                s.Add(RiempiStrutturaStoricoProdotto(Righe))
            End While

            Return s
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the insert, the ULTIMO propagation and the key lookup in one transaction. It returns
    ''' the new CHIAVE, or -1 after a rollback. A returned key of zero or less is also treated as
    ''' failure and rolls back.
    ''' </summary>
    Public Function InserisciStoricoProdotto(ByVal Data As Integer, ByVal Origine As String, ByVal Nuovo As String, ByVal Ultimo As String) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            Dim C As Integer = InserisciStoricoProdotto(DBdata, DBdataTran, Data, Origine, Nuovo, Ultimo)
            If C <= 0 Then Throw New Exception("er_InserisciStoricoProdotto")

            ' The commit happens only after all three statements in the inner overload succeed, so
            ' a failed ULTIMO update or key read also undoes the inserted row.
            DBdataTran.Commit()
            DBdata.Close()
            Return C
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one history row for the current company and user, then rewrites ULTIMO on older
    ''' rows. It returns the CHIAVE read back inside the same transaction, or -1 on any failure. The
    ''' caller owns the transaction and must commit it.
    ''' </summary>
    Public Function InserisciStoricoProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Data As Integer, ByVal Origine As String, ByVal Nuovo As String, ByVal Ultimo As String) As Integer
        Try
            Dim nome As String
            nome = "INSERT INTO an_prod_sto (INUSE,PRGINUSE,USERINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,UTENTE,DATA,ORIGINE,NUOVO,ULTIMO)"
            ' The INUSE/PRGINUSE/USERINUSE lock columns start cleared and STATO is stored as an
            ' empty string, so the new row passes the STATO filter used by the history readers.
            nome += "VALUES(0,'','',CURRENT_TIMESTAMP,?,?,"
            nome += "?,"
            nome += "'',"
            nome += "?,"
            ' Data is an Integer and is concatenated as a bare numeric literal; every string value
            ' goes through a ? placeholder instead.
            nome += Data & ","
            nome += "?,"
            nome += "?,"
            nome += "?)"
            ' ODBC binds ? placeholders by position, so the AddWithValue calls below must follow
            ' the column order in the statement; the @ names are not used for matching.
            Dim Command As New OdbcCommand(nome, DBdata, DBdataTran)
            Command.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            Command.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Command.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Command.Parameters.AddWithValue("@UTENTE", If(Login.Utente, ""))
            Command.Parameters.AddWithValue("@ORIGINE", If(Origine, ""))
            Command.Parameters.AddWithValue("@NUOVO", If(Nuovo, ""))
            Command.Parameters.AddWithValue("@ULTIMO", If(Ultimo, ""))

            ' Anything other than exactly one inserted row is treated as failure.
            If Command.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciStoricoProdotto")

            ' Moves the "latest code" pointer forward. Every row whose ULTIMO equals Origine now
            ' gets Nuovo. Example: an existing row A→B with ULTIMO B, then an insert of B→C, ends
            ' with that older row showing ULTIMO C. The WHERE tests ULTIMO only.
            nome = "UPDATE an_prod_sto SET ULTIMO=? WHERE ULTIMO=?"
            Command = New OdbcCommand(nome, DBdata, DBdataTran)
            Command.Parameters.AddWithValue("@NUOVO", If(Nuovo, ""))
            Command.Parameters.AddWithValue("@ORIGINE", If(Origine, ""))
            ' Zero updated rows is accepted, because a brand-new chain has no earlier rows to
            ' update.
            If Command.ExecuteNonQuery < 0 Then Throw New Exception("er_InserisciStoricoProdotto_updateUltimo")

            ' The returned key is the highest CHIAVE among rows carrying the values just inserted,
            ' read in the same transaction right after the insert. That row exists at this point,
            ' so the value is never NULL.
            Command = New OdbcCommand("SELECT MAX(CHIAVE) FROM an_prod_sto WHERE DITTA=? AND UTENTE=? AND DATA=? AND ORIGINE=? AND NUOVO=?", DBdata, DBdataTran)
            Command.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Command.Parameters.AddWithValue("@UTENTE", If(Login.Utente, ""))
            Command.Parameters.AddWithValue("@DATA", Data)
            Command.Parameters.AddWithValue("@ORIGINE", If(Origine, ""))
            Command.Parameters.AddWithValue("@NUOVO", If(Nuovo, ""))
            ' ExecuteScalar returns an Object, and CInt converts it to the key that is returned to
            ' the caller.
            Dim C As Integer = CInt(Command.ExecuteScalar())

            Return C
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Updates one history row by CHIAVE inside its own transaction. It returns False after a
    ''' rollback, including when no row has that key.
    ''' </summary>
    Public Function ModificaStoricoProdotto(ByVal Chiave As Integer, ByVal Data As Integer, ByVal Origine As String, ByVal Nuovo As String, ByVal Ultimo As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If ModificaStoricoProdotto(DBdata, DBdataTran, Chiave, Data, Origine, Nuovo, Ultimo) = False Then Throw New Exception("er_ModificaStoricoProdotto_" & Chiave)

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
    ''' Overwrites DATA, ORIGINE, NUOVO and ULTIMO and refreshes the PW audit columns. DITTA, STATO
    ''' and UTENTE are left untouched. Unlike the insert, it does not propagate ULTIMO to other
    ''' rows.
    ''' </summary>
    Public Function ModificaStoricoProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Data As Integer, ByVal Origine As String, ByVal Nuovo As String, ByVal Ultimo As String) As Boolean
        Try
            Dim SQLString As String
            SQLString = "UPDATE an_prod_sto"
            SQLString += " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString += " PWUTENTE=?,"
            SQLString += " PWPROGRAMMA=?,"
            SQLString += " DATA=" & Data & ","
            SQLString += " ORIGINE=?,"
            SQLString += " NUOVO=?,"
            SQLString += " ULTIMO=?"
            ' Chiave is concatenated as an integer literal, and the WHERE tests CHIAVE only.
            SQLString += " WHERE CHIAVE=" & Chiave

            Dim Comando As New OdbcCommand(SQLString, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            Comando.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Comando.Parameters.AddWithValue("@ORIGINE", If(Origine, ""))
            Comando.Parameters.AddWithValue("@NUOVO", If(Nuovo, ""))
            Comando.Parameters.AddWithValue("@ULTIMO", If(Ultimo, ""))
            ' A count of zero affected rows, meaning the key was not found, is treated as failure.
            ' The delete methods below treat zero rows as success.
            If Comando.ExecuteNonQuery <= 0 Then Throw New Exception("ER_ModificaStoricoProdotto_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Gestione Adr"

    ''' <summary>
    ''' Copies four columns of the enumerator's current row into a new Adr. Any failure while
    ''' reading or assigning a column is logged, and Nothing is returned.
    ''' </summary>
    Private Function RiempiStrutturaAdr(ByVal RigheDati As Collections.Generic.IEnumerator(Of DataRow)) As Adr

        Dim NewStruttura As New Adr

        Try

            NewStruttura.Codice = RigheDati.Current("CODICE")
            NewStruttura.Descrizione = RigheDati.Current("DESCRIZIONE")
            NewStruttura.QtaMax = RigheDati.Current("QTAMAX")
            NewStruttura.Rischio = RigheDati.Current("RISCHIO")

            Return NewStruttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The result of the inner overload is returned unchecked, so a new empty Adr, a filled Adr and
    ''' Nothing all pass straight through to the caller.
    ''' </summary>
    Public Function RecuperaAdr(ByVal Codice As String) As Adr
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Adr As Adr
            Adr = RecuperaAdr(DBdata, Nothing, Codice)

            DBdata.Close()
            Return Adr
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaAdr(ByRef DBData As OdbcConnection, ByVal Codice As String) As Adr
        Try
            Return RecuperaAdr(DBData, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the Adr for Codice, an empty Adr when no row matches, and Nothing when the query
    ''' fails.
    ''' </summary>
    Public Function RecuperaAdr(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As Adr
        Try
            Dim Adr As Adr

            Dim Nome As String
            ' Codice is trimmed, and a null Codice becomes empty, before it is concatenated into
            ' the SQL.
            Nome = "SELECT * FROM an_prod_adr WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Utility.ValidateString(Login.Azienda) & "') AND CODICE = '" & Utility.ValidateString(If(Codice, "").Trim) & "'"
            Dim Dati As Collections.Generic.IEnumerator(Of DataRow)
            Dati = Utility.GetIEnumerator(DBData, DBDataTran, Nome)
            If Dati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Nome)

            ' The fresh instance is what the caller receives when the query returns no rows.
            Adr = New Adr
            While Dati.MoveNext = True

                ' Each row overwrites the previous one, so the last row read wins. With no ORDER
                ' BY, the database's row order decides which row wins when both a blank-DITTA row
                ' and a company row match. A Nothing from RiempiStrutturaAdr also overwrites the
                ' value.
                Adr = RiempiStrutturaAdr(Dati)

            End While
            Return Adr
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Analisi RAE"

    ''' <summary>
    ''' Inserts one RAE analysis row inside its own transaction. This wrapper logs the error first
    ''' and then rolls back before returning False.
    ''' </summary>
    Public Function InserisciAnalisiRae(ByVal KDoc As Integer,
        ByVal Categoria As String, ByVal DataDa As Integer, ByVal DataA As Integer, ByVal Qta As Decimal, ByVal PesoRAE As Decimal, ByVal Nazione As Integer, ByVal PesoNetto As Decimal) As Boolean


        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If InserisciAnalisiRae(DBdata, DBdataTran, KDoc, Categoria, DataDa, DataA, Qta, PesoRAE, Nazione, PesoNetto) = False Then Throw New Exception("er_InserisciAnalisiRae")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function InserisciAnalisiRae(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KDoc As Integer,
        ByVal Categoria As String, ByVal DataDa As Integer, ByVal DataA As Integer, ByVal Qta As Decimal, ByVal PesoRAE As Decimal, ByVal Nazione As Integer, ByVal PesoNetto As Decimal) As Boolean


        Try

            ' Checked before any SQL is built, so without a valid license nothing is written and
            ' False is returned.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim SQLString As String = "INSERT INTO  dt_calc_rae(" &
                "INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWDATA,PWPROGRAMMA," & ' 6
                "STATO,DITTA,KDOC,DATADA,DATAA,CATEGRAE,QTA,PESORAE,PESONETTO,USERCREAZIONE,DATACREAZIONE,NAZIONE) VALUES "
            ' Fills, in order, INUSE through PWPROGRAMMA and STATO: '0', three empty strings, the
            ' current timestamp, and two more empty strings. The first ? that follows is DITTA.
            ' Here PWUTENTE is stored empty.
            SQLString += " ('0','','','',CURRENT_TIMESTAMP,'','',?,"
            SQLString += CStr(KDoc) & ","
            SQLString += CStr(DataDa) & ","
            SQLString += CStr(DataA) & ","
            SQLString += "?,"
            ' Decimals are rounded to six places with Math.Round's default round-half-to-even, so
            ' 1.0000005 becomes 1.000000. ToString uses the current culture, and replacing the
            ' comma gives the dot SQL needs; for example, 2.1234567 becomes "2,123457" and then
            ' "2.123457".
            SQLString += Math.Round(Qta, 6).ToString.Replace(",", ".") & ","
            SQLString += Math.Round(PesoRAE, 6).ToString.Replace(",", ".") & ","
            SQLString += Math.Round(PesoNetto, 6).ToString.Replace(",", ".") & ","
            SQLString += "?,"
            ' DATACREAZIONE is an eight-digit year-month-day number taken from the client clock,
            ' not from the database.
            SQLString += DateTime.Now.ToString("yyyyMMdd") & ","
            SQLString += CStr(Nazione) & ")"
            Dim Command As New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' The three placeholders are bound by position: DITTA, CATEGRAE and USERCREAZIONE.
            Command.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Command.Parameters.AddWithValue("@CATEGRAE", If(Categoria, "").Trim)
            Command.Parameters.AddWithValue("@USERCREAZIONE", If(Login.Utente, "").Trim)

            ' Anything other than exactly one inserted row is treated as failure.
            If Command.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRecordAnalisiRAE")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes all RAE rows for one document in its own transaction, rolling back on failure.
    ''' </summary>
    Public Function EliminaDatiAnalisi(ByVal Kdoc As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If EliminaDatiAnalisi(DBdata, DBdataTran, Kdoc) = False Then Throw New Exception("er_EliminaDatiAnalisi_" & Kdoc)

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function EliminaDatiAnalisi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KDoc As Integer) As Boolean
        Try
            ' The WHERE tests KDOC only. Zero deleted rows counts as success, so deleting a
            ' document that has no analysis rows still returns True.
            Dim SQLString As String = "DELETE FROM dt_calc_rae WHERE KDOC=" & KDoc
            Dim Command As New OdbcCommand(SQLString, DBdata, DBdataTran)

            If Command.ExecuteNonQuery < 0 Then Throw New Exception("er_EliminaDatiAnalisi_" & KDoc)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Normativa Imballi"

    ''' <summary>
    ''' Inserts one packaging-rules analysis row in its own transaction. It rolls back before
    ''' logging.
    ''' </summary>
    Public Function InserisciAnalisiNormativaImballi(ByVal KDoc As Integer,
        ByVal Tipologia As String, ByVal DataDa As Integer, ByVal DataA As Integer, ByVal Qta As Decimal, ByVal Peso As Decimal, ByVal Nazione As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If InserisciAnalisiNormativaImballi(DBdata, DBdataTran, KDoc, Tipologia, DataDa, DataA, Qta, Peso, Nazione) = False Then Throw New Exception("er_InserisciAnalisiNormativaImballi")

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

    Public Function InserisciAnalisiNormativaImballi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KDoc As Integer,
        ByVal Tipologia As String, ByVal DataDa As Integer, ByVal DataA As Integer, ByVal Qta As Decimal, ByVal Peso As Decimal, ByVal Nazione As Integer) As Boolean


        Try

            ' Without a valid license nothing is written, as in the RAE insert.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim SQLString As String = "INSERT INTO  dt_calc_norm_imb(" &
                "INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWDATA,PWPROGRAMMA," & ' 6
                "STATO,DITTA,KDOC,DATADA,DATAA,TIPOLOGIA,QTA,PESO,USERCREAZIONE,DATACREAZIONE,NAZIONE) VALUES "
            ' The literal and placeholder layout matches the RAE insert. Here it has one weight
            ' value, PESO, and no net weight, so the three placeholders are DITTA, TIPOLOGIA and
            ' USERCREAZIONE.
            SQLString += " ('0','','','',CURRENT_TIMESTAMP,'','',?,"
            SQLString += CStr(KDoc) & ","
            SQLString += CStr(DataDa) & ","
            SQLString += CStr(DataA) & ","
            SQLString += "?,"
            ' Six-place half-to-even rounding, with the decimal comma replaced by a dot, as in the
            ' RAE insert.
            SQLString += Math.Round(Qta, 6).ToString.Replace(",", ".") & ","
            SQLString += Math.Round(Peso, 6).ToString.Replace(",", ".") & ","
            SQLString += "?,"
            SQLString += DateTime.Now.ToString("yyyyMMdd") & ","
            SQLString += CStr(Nazione) & ")"
            Dim Command As New OdbcCommand(SQLString, DBdata, DBdataTran)
            Command.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Command.Parameters.AddWithValue("@TIPOLOGIA", If(Tipologia, "").Trim)
            Command.Parameters.AddWithValue("@USERCREAZIONE", If(Login.Utente, "").Trim)

            ' Exactly one inserted row is required.
            If Command.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciAnalisiNormativaImballi")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes all packaging-rules rows for one document in its own transaction.
    ''' </summary>
    Public Function EliminaDatiAnalisiNormativaImballi(ByVal Kdoc As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If EliminaDatiAnalisiNormativaImballi(DBdata, DBdataTran, Kdoc) = False Then Throw New Exception("er_EliminaDatiAnalisiNormativaImballi_" & Kdoc)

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

    Public Function EliminaDatiAnalisiNormativaImballi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KDoc As Integer) As Boolean
        Try
            ' Matches on KDOC only. An empty result is not an error, because only a negative count
            ' throws.
            Dim SQLString As String = "DELETE FROM dt_calc_norm_imb WHERE KDOC=" & KDoc
            Dim Command As New OdbcCommand(SQLString, DBdata, DBdataTran)

            If Command.ExecuteNonQuery < 0 Then Throw New Exception("er_EliminaDatiAnalisiNormativaImballi_" & KDoc)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
