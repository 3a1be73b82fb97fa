' Manages the rows of table an_prod_lcate that tie a product code to category elements (element,
' parent code, level, category type), scoped to the logged-in company and tagged by a STATO value.
' Operations come in pairs. One public overload opens its own connection from
' Login.DBAziendaString, starts a transaction when it writes, delegates, then commits or rolls
' back. The other takes the caller's open connection and transaction, only reports True or False,
' and leaves commit or rollback to its owner. Reads map each fetched row through
' RiempiStrutturaLegameCategorieProdotti, and the STATO-based methods delete or restamp rows at
' '', 'S' and 'A'. Insert, update, delete and save can end by realigning the product's categories
' from its grid inside the same transaction, so a failed realignment undoes the whole change.
Imports System.Data.Odbc

Partial Public Class FunzioniProdotti

#Region "SOMMARIO"
    ' RecuperaLegameCategoria(ByVal Chiave As Integer) As LegameCategorieProdotti
    ' RecuperaLegameCategoria(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As LegameCategorieProdotti
    ' RecuperaLegameCategoria(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As LegameCategorieProdotti
    ' RecuperaLegameCategorieDaCodiceProdotti(ByVal CodiceProdotto As String, ByVal TipoCategoria As String, ByVal Stato As String) As ArrayList
    ' RecuperaLegameCategorieDaCodiceProdotti(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, ByVal TipoCategoria As String, ByVal Stato As String) As ArrayList
    ' RecuperaLegameCategorieDaCodiceProdotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal TipoCategoria As String, ByVal Stato As String) As ArrayList
    ' InserisciLegameCategorieProdotti(ByVal Elemento As String, ByVal CodicePadre As String, ByVal Livello As Integer, ByVal CodiceProdotto As String, ByVal TipoCategoria As String, ByVal Stato As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
    ' InserisciLegameCategorieProdotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Elemento As String, ByVal CodicePadre As String, ByVal Livello As Integer, ByVal CodiceProdotto As String, ByVal TipoCategoria As String, ByVal Stato As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
    ' ModificaLegameCategorieProdotti(ByVal Chiave As Integer, ByVal Elemento As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
    ' ModificaLegameCategorieProdotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Elemento As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
    ' SalvaParametriCategorie(ByVal CodiceProdotto As String) As Boolean
    ' SalvaParametriCategorie(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String) As Boolean
    ' RipristinaParametriCategorie(ByVal CodiceProdotto As String) As Boolean
    ' RipristinaParametriCategorie(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String) As Boolean
    ' SalvaNuoviParametriCategorie(ByVal CodiceProdotto As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
    ' SalvaNuoviParametriCategorie(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
    ' EliminaLegameCategorieProdotti(ByVal Chiave As Integer, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
    ' EliminaLegameCategorieProdotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
    'RiallineaCategorieProdDaGriglia(ByVal CodiceProdotto As String) As Boolean
    'RiallineaCategorieProdDaGriglia(ByRef DBData As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String) As Boolean
#End Region

    ''' <summary>
    ''' Builds one LegameCategorieProdotti from the DataRow the enumerator currently points at, so
    ''' the caller must already have called MoveNext. Columns are read late-bound by name. A missing
    ''' column, or a DBNull that cannot convert to the property type, raises an error that is logged
    ''' and turned into Nothing instead of propagating. STATO and DITTA are not copied into the
    ''' result.
    ''' </summary>
    Private Function RiempiStrutturaLegameCategorieProdotti(ByVal RigheDati As IEnumerator) As LegameCategorieProdotti
        Try
            Return New LegameCategorieProdotti() With {.Chiave = RigheDati.Current("CHIAVE"), _
                                                       .Codice = RigheDati.Current("ELEMENTO"), _
                                                       .CodicePadre = RigheDati.Current("CODICEPADRE"), _
                                                       .Livello = RigheDati.Current("LIVELLO"), _
                                                       .TipoCategoria = RigheDati.Current("TIPOCATEGORIA"), _
                                                       .CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone read: opens a dedicated connection, reads with no transaction and closes it. Any
    ''' failure, including failing to open, yields Nothing.
    ''' </summary>
    Public Function RecuperaLegameCategoria(ByVal Chiave As Integer) As LegameCategorieProdotti
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim RitornoLegameCategoria As LegameCategorieProdotti
            Dim DBdataTran As OdbcTransaction = Nothing
            ' A Nothing transaction makes the core overload build its command on the bare
            ' connection.
            RitornoLegameCategoria = RecuperaLegameCategoria(DBdata, DBdataTran, Chiave)

            DBdata.Close()
            RecuperaLegameCategoria = RitornoLegameCategoria
        Catch ex As Exception
            ' Errors inside the core read are logged there and come back as Nothing, so this catch
            ' mostly sees connection failures, and it does not log them.
            RecuperaLegameCategoria = Nothing
        Finally
            ' Reached on both paths. The state check closes the connection only if it is still
            ' open, for example when Open succeeded but something after it threw.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' For callers that own an open connection with no transaction on it. If a local transaction is
    ''' pending on that connection, ODBC refuses a command not enlisted in it, so the three-argument
    ''' overload is needed then.
    ''' </summary>
    Public Function RecuperaLegameCategoria(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As LegameCategorieProdotti
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaLegameCategoria(DBdata, DBdataTran, Chiave)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the row whose CHIAVE equals Chiave and whose DITTA is the current company, NULL or
    ''' empty. When no row matches, the result is a freshly constructed, unfilled object rather than
    ''' Nothing, so callers detect absence by comparing its Chiave with the requested one. Nothing
    ''' means the query or the mapping failed.
    ''' </summary>
    Public Function RecuperaLegameCategoria(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As LegameCategorieProdotti
        Try
            Dim RitornoLegameCategoria As New LegameCategorieProdotti()

            ' Chiave is an Integer, so concatenating it only inserts digits. The company goes
            ' through the single positional ? placeholder.
            Dim SQLString As String = "SELECT * FROM an_prod_lcate WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND CHIAVE=" & Chiave
            Dim LocalDBCommand As OdbcCommand = Nothing
            ' The command is enlisted in the transaction only when one is passed, because a
            ' command on a connection with a pending transaction must carry that transaction.
            If (DBdataTran Is Nothing) Then
                LocalDBCommand = New OdbcCommand(SQLString, DBdata)
            Else
                LocalDBCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' A Nothing company is sent as '', which then matches only rows whose DITTA is NULL or
            ' empty.
            LocalDBCommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim LocalLinkDB As OdbcDataAdapter = New OdbcDataAdapter(LocalDBCommand)
            Dim LocalDBTable As New DataTable
            LocalLinkDB.Fill(LocalDBTable)
            Dim RigheDati As IEnumerator = LocalDBTable.Rows.GetEnumerator()

            ' If more than one row matched the key, each one overwrites the previous result and
            ' the last in fetch order is returned.
            While RigheDati.MoveNext()
                RitornoLegameCategoria = RiempiStrutturaLegameCategorieProdotti(RigheDati)
            End While

            RecuperaLegameCategoria = RitornoLegameCategoria
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaLegameCategoria = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone list read on its own connection with no transaction. Returns Nothing on failure
    ''' and an empty ArrayList when no rows match.
    ''' </summary>
    Public Function RecuperaLegameCategorieDaCodiceProdotti(ByVal CodiceProdotto As String, ByVal TipoCategoria As String, ByVal Stato As String) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ArrayRitorno As ArrayList
            Dim DBdataTran As OdbcTransaction = Nothing
            ArrayRitorno = RecuperaLegameCategorieDaCodiceProdotti(DBdata, DBdataTran, CodiceProdotto, TipoCategoria, Stato)

            DBdata.Close()
            RecuperaLegameCategorieDaCodiceProdotti = ArrayRitorno
        Catch ex As Exception
            RecuperaLegameCategorieDaCodiceProdotti = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Same read for a caller-owned connection that has no pending transaction.
    ''' </summary>
    Public Function RecuperaLegameCategorieDaCodiceProdotti(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, ByVal TipoCategoria As String, ByVal Stato As String) As ArrayList
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaLegameCategorieDaCodiceProdotti(DBdata, DBdataTran, CodiceProdotto, TipoCategoria, Stato)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns every link of one product in one STATO, optionally restricted to one category type,
    ''' ordered by ascending LIVELLO. Passing Nothing as TipoCategoria drops that filter entirely,
    ''' whereas passing "" keeps it and matches only rows with an empty type. For example, ("P1",
    ''' Nothing, "") returns every row of P1 at STATO '' across all types.
    ''' </summary>
    Public Function RecuperaLegameCategorieDaCodiceProdotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal TipoCategoria As String, ByVal Stato As String) As ArrayList
        Try
            Dim ArrayRitorno As New ArrayList

            Dim SQLString As String = "SELECT * FROM an_prod_lcate "
            SQLString &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?)" & _
                    " AND STATO=?" & _
                    " AND CODICEPRODOTTO=?"
            ' The placeholder is appended only when the filter is wanted. The parameter added
            ' below is guarded by the same test, so the number of ? marks and the number of
            ' parameters stay equal.
            If TipoCategoria IsNot Nothing Then
                SQLString &= " AND TIPOCATEGORIA=?"
            End If
            ' Level 1 rows come before level 2 rows and so on; rows within the same level arrive
            ' in whatever order the database returns.
            SQLString &= " ORDER BY LIVELLO"

            Dim LocalDBCommand As OdbcCommand = Nothing
            If (DBdataTran Is Nothing) Then
                LocalDBCommand = New OdbcCommand(SQLString, DBdata)
            Else
                LocalDBCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' ODBC binds ? by position, not by the names given here, so these calls must stay in
            ' placeholder order: DITTA, STATO, CODICEPRODOTTO, then TIPOCATEGORIA.
            LocalDBCommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            ' A Nothing Stato is sent as '', selecting the rows with empty STATO.
            LocalDBCommand.Parameters.AddWithValue("STATO", If(Stato, ""))
            LocalDBCommand.Parameters.AddWithValue("CODICEPRODOTTO", If(CodiceProdotto, ""))
            If TipoCategoria IsNot Nothing Then
                LocalDBCommand.Parameters.AddWithValue("TIPOCATEGORIA", TipoCategoria)
            End If
            Dim LocalLinkDB As OdbcDataAdapter = New OdbcDataAdapter(LocalDBCommand)
            Dim LocalDBTable As New DataTable
            LocalLinkDB.Fill(LocalDBTable)
            Dim RigheDati As IEnumerator = LocalDBTable.Rows.GetEnumerator()

            While RigheDati.MoveNext()
                ' A row that fails to map is added as Nothing, so the list can hold Nothing
                ' entries next to filled ones.
                ArrayRitorno.Add(RiempiStrutturaLegameCategorieProdotti(RigheDati))
            End While

            RecuperaLegameCategorieDaCodiceProdotti = ArrayRitorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaLegameCategorieDaCodiceProdotti = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the insert, plus any realignment, in a transaction it owns. It commits only if the core
    ''' overload returns True; otherwise it logs, rolls back and returns False.
    ''' </summary>
    Public Function InserisciLegameCategorieProdotti(ByVal Elemento As String, ByVal CodicePadre As String, ByVal Livello As Integer, ByVal CodiceProdotto As String, ByVal TipoCategoria As String, ByVal Stato As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction starts before delegating, so the insert and any realignment commit
            ' or roll back together.
            DBdataTran = DBdata.BeginTransaction()

            If Not InserisciLegameCategorieProdotti(DBdata, DBdataTran, Elemento, CodicePadre, Livello, CodiceProdotto, TipoCategoria, Stato, RiallineaProdDaGriglia) Then
                ' Turning a False result into an exception routes it to the single rollback path.
                ' The message carries the product and type for the log.
                Throw New Exception("er_InserisciLegameCategorieProdotti_" & CodiceProdotto & "_" & TipoCategoria)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            InserisciLegameCategorieProdotti = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so there is nothing
            ' to roll back in that case.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            InserisciLegameCategorieProdotti = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Adds one link row with STATO set to Stato, stamps the audit columns with the current time,
    ''' user and program, and clears the in-use columns. It never commits or rolls back: on failure
    ''' it logs and returns False, and the owner of DBdataTran must roll back. This matters because
    ''' a successful INSERT followed by a failed realignment stays pending in the transaction.
    ''' </summary>
    Public Function InserisciLegameCategorieProdotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Elemento As String, ByVal CodicePadre As String, ByVal Livello As Integer, ByVal CodiceProdotto As String, ByVal TipoCategoria As String, ByVal Stato As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
        Try
            Dim SQLString As String
            SQLString = "INSERT INTO an_prod_lcate (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,ELEMENTO,CODICEPADRE,LIVELLO,CODICEPRODOTTO,TIPOCATEGORIA) "
            SQLString &= " VALUES(0,'','',"
            ' Only the two audit values use ? placeholders, and they are bound in order, PWUTENTE
            ' then PWPROGRAMMA. The other text values are inlined as quoted literals after
            ' Utility.ValidateString.
            SQLString &= "CURRENT_TIMESTAMP,?,?,"
            ' Appending "" turns a Nothing argument into an empty string before validation, so a
            ' missing value is stored as ''.
            SQLString &= "'" & Utility.ValidateString(Login.Azienda & "", TelnoVan.TelnoVan.MatchType.Generic) & "',"
            SQLString &= "'" & Utility.ValidateString(Stato & "", TelnoVan.TelnoVan.MatchType.Generic) & "',"
            SQLString &= "'" & Utility.ValidateString(Elemento & "", TelnoVan.TelnoVan.MatchType.Generic) & "',"
            SQLString &= "'" & Utility.ValidateString(CodicePadre & "", TelnoVan.TelnoVan.MatchType.Generic) & "',"
            ' Livello is an Integer and is written unquoted; for example, 2 produces the literal 2
            ' between the parent code and the product code.
            SQLString &= Livello & ","
            SQLString &= "'" & Utility.ValidateString(CodiceProdotto & "", TelnoVan.TelnoVan.MatchType.Generic) & "',"
            SQLString &= "'" & Utility.ValidateString(TipoCategoria & "", TelnoVan.TelnoVan.MatchType.Generic) & "')"
            Dim LocalDBCommand As New OdbcCommand(SQLString, DBdata, DBdataTran)
            LocalDBCommand.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            LocalDBCommand.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Zero affected rows counts as a failure, just like an exception from the driver.
            If (LocalDBCommand.ExecuteNonQuery() <= 0) Then
                Throw New Exception("er_inseriscilegamecategorieprodotti")
            End If

            ' Realignment runs on the same connection and transaction after the insert, so it
            ' already sees the new row before commit.
            If RiallineaProdDaGriglia Then
                If Not RiallineaCategorieProdDaGriglia(DBdata, DBdataTran, CodiceProdotto) Then
                    Throw New Exception("er_RiallineaCategorieProdDaGriglia")
                End If
            End If

            InserisciLegameCategorieProdotti = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            InserisciLegameCategorieProdotti = False
        End Try
    End Function

    ''' <summary>
    ''' Updates one link's element in a transaction it owns. On failure the key is appended to the
    ''' logged error message.
    ''' </summary>
    Public Function ModificaLegameCategorieProdotti(ByVal Chiave As Integer, ByVal Elemento As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not ModificaLegameCategorieProdotti(DBdata, DBdataTran, Chiave, Elemento, RiallineaProdDaGriglia) Then
                Throw New Exception("er_ModificaLegameCategorieProdotti_" & Chiave)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            ModificaLegameCategorieProdotti = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            ModificaLegameCategorieProdotti = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Changes only ELEMENTO and the audit columns of the row with the given key; parent code,
    ''' level and type stay as they were. The row is read first within the same transaction, both to
    ''' confirm it exists for the current company and to learn its product code for realignment.
    ''' </summary>
    Public Function ModificaLegameCategorieProdotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Elemento As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
        Try
            Dim LegameCategoria As LegameCategorieProdotti = RecuperaLegameCategoria(DBdata, DBdataTran, Chiave)
            ' A missing row is detected when the returned Chiave does not equal the requested one.
            ' A failed read returns Nothing, and reading its Chiave then throws, so both cases end
            ' in the catch and return False.
            If LegameCategoria.Chiave <> Chiave Then
                Throw New Exception("er_RecuperaLegameCategoria")
            End If

            Dim SQLString As String
            SQLString = "UPDATE an_prod_lcate"
            SQLString &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString &= " PWUTENTE=?,"
            SQLString &= " PWPROGRAMMA=?,"
            SQLString &= " ELEMENTO=?"
            ' The WHERE uses only the key, because the company scope was already checked by the
            ' read above.
            SQLString &= " WHERE CHIAVE=" & Chiave
            Dim LocalDBCommand As New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Positional order must match the SET clause: PWUTENTE, PWPROGRAMMA, ELEMENTO. A
            ' Nothing Elemento is stored as ''.
            LocalDBCommand.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            LocalDBCommand.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            LocalDBCommand.Parameters.AddWithValue("ELEMENTO", If(Elemento, ""))
            If (LocalDBCommand.ExecuteNonQuery() <= 0) Then
                Throw New Exception("er_modificalegamecategorieprodotti")
            End If

            If RiallineaProdDaGriglia Then
                ' Uses the product code from the row read before the update, since the update
                ' leaves it unchanged.
                If Not RiallineaCategorieProdDaGriglia(DBdata, DBdataTran, LegameCategoria.CodiceProdotto) Then
                    Throw New Exception("er_RiallineaCategorieProdDaGriglia")
                End If
            End If

            ModificaLegameCategorieProdotti = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ModificaLegameCategorieProdotti = False
        End Try
    End Function

    ''' <summary>
    ''' Takes the snapshot in a transaction it owns, so the marking and the copy either both persist
    ''' or neither does.
    ''' </summary>
    Public Function SalvaParametriCategorie(ByVal CodiceProdotto As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not SalvaParametriCategorie(DBdata, DBdataTran, CodiceProdotto) Then
                Throw New Exception("er_SalvaParametriCategorie_" & CodiceProdotto)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            SalvaParametriCategorie = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            SalvaParametriCategorie = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Marks the product's rows at STATO '' for the company as 'S' through Utility.SetFlag, then
    ''' inserts copies of every 'S' row back with STATO '' and fresh audit values. For example, a
    ''' product with 3 rows at '' ends with 3 at 'S' and 3 new rows at ''. Rows already at 'S'
    ''' before the call are copied too, so 2 older 'S' rows would make it 5 at 'S' and 5 at ''.
    ''' </summary>
    Public Function SalvaParametriCategorie(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String) As Boolean
        Try
            Dim cond As New Specialized.StringCollection
            ' The conditions are raw SQL fragments, so quotes in the company and product code are
            ' doubled before embedding.
            cond.Add("DITTA='" & Replace(Login.Azienda, "'", "''") & "'")
            cond.Add("STATO=''")
            cond.Add("CODICEPRODOTTO='" & Replace(CodiceProdotto, "'", "''") & "'")
            ' Flagging first is what makes the current rows visible to the copy, which selects
            ' STATO 'S'. Doing it after the copy would also flag the new copies.
            Dim ritorno As Integer = Utility.SetFlag(DBdata, DBdataTran, "an_prod_lcate", "S", "STATO", cond)

            Dim SQLString As String
            SQLString = "INSERT INTO an_prod_lcate (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICEPADRE,ELEMENTO,CODICEPRODOTTO,LIVELLO,TIPOCATEGORIA)"
            ' User and program are inlined with doubled quotes. The two ? in the WHERE are bound
            ' by position, CODICEPRODOTTO then DITTA. Unlike the reads, this WHERE requires DITTA
            ' to equal the company exactly, and INUSE, USERINUSE and PRGINUSE are copied from the
            ' source rows.
            SQLString &= " SELECT INUSE,USERINUSE,PRGINUSE,CURRENT_TIMESTAMP AS PWDATA,'" & Replace(Login.Utente, "'", "''") & "' AS PWUTENTE,'" & Replace(Login.ApplicazioneDelTab, "'", "''") & "' AS PWPROGRAMMA,DITTA,'' AS STATO,CODICEPADRE,ELEMENTO,CODICEPRODOTTO,LIVELLO,TIPOCATEGORIA " & _
                        " FROM an_prod_lcate" & _
                        " WHERE CODICEPRODOTTO=? AND STATO='S' AND DITTA=?"
            Dim LocalDBCommand As New OdbcCommand(SQLString, DBdata, DBdataTran)
            LocalDBCommand.Parameters.AddWithValue("CODICEPRODOTTO", If(CodiceProdotto, ""))
            LocalDBCommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            ' The number of copied rows is not checked, so a product with no links still returns
            ' True.
            ritorno = LocalDBCommand.ExecuteNonQuery()

            SalvaParametriCategorie = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            SalvaParametriCategorie = False
        End Try
    End Function

    ''' <summary>
    ''' Runs the restore in a transaction it owns. On failure the product code is added to the
    ''' logged error.
    ''' </summary>
    Public Function RipristinaParametriCategorie(ByVal CodiceProdotto As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not RipristinaParametriCategorie(DBdata, DBdataTran, CodiceProdotto) Then
                Throw New Exception("er_RipristinaParametriCategorie_" & CodiceProdotto)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            RipristinaParametriCategorie = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            RipristinaParametriCategorie = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Removes the product's rows at 'A' or 'S' for the company, then sets STATO '' on the
    ''' product's remaining rows. For example, 3 rows at 'S' and 4 at '' end as those 4 rows at '';
    ''' a product with only 'S' rows ends with none.
    ''' </summary>
    Public Function RipristinaParametriCategorie(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String) As Boolean
        Try
            Dim cond As New Specialized.StringCollection
            cond.Add("DITTA='" & Replace(Login.Azienda, "'", "''") & "'")
            ' Kept in parentheses so the OR stays a single condition alongside the company and
            ' product conditions.
            cond.Add("(STATO='A' OR STATO='S')")
            cond.Add("CODICEPRODOTTO='" & Replace(CodiceProdotto, "'", "''") & "'")
            ' Deleting must come first. In the reverse order the 'S' and 'A' rows would be
            ' restamped to '' and then survive the delete.
            Dim ritorno As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_lcate", cond, True)

            cond = New Specialized.StringCollection
            cond.Add("DITTA='" & Replace(Login.Azienda, "'", "''") & "'")
            cond.Add("CODICEPRODOTTO='" & Replace(CodiceProdotto, "'", "''") & "'")
            ' There is no STATO condition here, so every remaining row of the product is set to
            ' ''.
            ritorno = Utility.SetFlag(DBdata, DBdataTran, "an_prod_lcate", "", "STATO", cond)

            RipristinaParametriCategorie = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RipristinaParametriCategorie = False
        End Try
    End Function

    ''' <summary>
    ''' Runs the promotion, plus any realignment, in a transaction it owns, rolling everything back
    ''' if either step fails.
    ''' </summary>
    Public Function SalvaNuoviParametriCategorie(ByVal CodiceProdotto As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not SalvaNuoviParametriCategorie(DBdata, DBdataTran, CodiceProdotto, RiallineaProdDaGriglia) Then
                Throw New Exception("er_SalvaNuoviParametriCategorie_" & CodiceProdotto)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            SalvaNuoviParametriCategorie = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            SalvaNuoviParametriCategorie = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Drops the product's rows at 'A' or '' for the company and turns its 'S' rows into '', so the
    ''' rows saved at 'S' become the set at ''. It can then realign from the grid in the same
    ''' transaction. For example, 3 rows at 'S' and 4 at '' end as the 3 former 'S' rows at ''.
    ''' </summary>
    Public Function SalvaNuoviParametriCategorie(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
        Try
            Dim cond As New Specialized.StringCollection
            cond.Add("DITTA='" & Replace(Login.Azienda, "'", "''") & "'")
            cond.Add("(STATO='A' OR STATO='')")
            cond.Add("CODICEPRODOTTO='" & Replace(CodiceProdotto, "'", "''") & "'")
            ' Deletion must come before the restamp; otherwise the restamped 'S' rows would
            ' already be at '' and be deleted with the rest.
            Dim ritorno As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_lcate", cond, True)

            cond = New Specialized.StringCollection
            cond.Add("DITTA='" & Replace(Login.Azienda, "'", "''") & "'")
            cond.Add("CODICEPRODOTTO='" & Replace(CodiceProdotto, "'", "''") & "'")
            cond.Add("STATO='S'")
            ritorno = Utility.SetFlag(DBdata, DBdataTran, "an_prod_lcate", "", "STATO", cond)

            ' Realignment sees the state left by both steps because it shares the transaction.
            If RiallineaProdDaGriglia Then
                If Not RiallineaCategorieProdDaGriglia(DBdata, DBdataTran, CodiceProdotto) Then
                    Throw New Exception("er_RiallineaCategorieProdDaGriglia")
                End If
            End If

            SalvaNuoviParametriCategorie = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            SalvaNuoviParametriCategorie = False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one link in a transaction it owns. The key is included in the logged error if the
    ''' core overload fails.
    ''' </summary>
    Public Function EliminaLegameCategorieProdotti(ByVal Chiave As Integer, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not EliminaLegameCategorieProdotti(DBdata, DBdataTran, Chiave, RiallineaProdDaGriglia) Then
                Throw New Exception("er_EliminaLegameCategorieProdotti_" & Chiave)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            EliminaLegameCategorieProdotti = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            EliminaLegameCategorieProdotti = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Deletes one link by key and, if asked, realigns the product it belonged to. The row is read
    ''' first to check that it exists and to keep its product code, which can no longer be read once
    ''' the row is deleted.
    ''' </summary>
    Public Function EliminaLegameCategorieProdotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
        Try
            Dim LegameCategoria As LegameCategorieProdotti = RecuperaLegameCategoria(DBdata, DBdataTran, Chiave)
            ' The same existence check as in the update: a mismatched Chiave or a Nothing result
            ' leads to the catch and False.
            If LegameCategoria.Chiave <> Chiave Then
                Throw New Exception("er_RecuperaLegameCategoria")
            End If

            Dim cond As New Specialized.StringCollection
            cond.Add("DITTA='" & Replace(Login.Azienda, "'", "''") & "'")
            cond.Add("CHIAVE='" & Chiave & "'")
            ' A delete that removes no row returns False directly, without logging, unlike the
            ' other failure paths that throw into the catch.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_lcate", cond, True) <= 0 Then
                Return False
            End If

            If RiallineaProdDaGriglia Then
                ' Uses the product code captured before the delete.
                If Not RiallineaCategorieProdDaGriglia(DBdata, DBdataTran, LegameCategoria.CodiceProdotto) Then
                    Throw New Exception("er_RiallineaCategorieProdDaGriglia")
                End If
            End If

            EliminaLegameCategorieProdotti = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaLegameCategorieProdotti = False
        End Try
    End Function

    ''' <summary>
    ''' Realigns a single product in a transaction it owns, rolling back if the core overload
    ''' reports failure.
    ''' </summary>
    Public Function RiallineaCategorieProdDaGriglia(ByVal CodiceProdotto As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not RiallineaCategorieProdDaGriglia(DBdata, DBdataTran, CodiceProdotto) Then
                Throw New Exception("er_RiallineaCategorieProdDaGriglia")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            RiallineaCategorieProdDaGriglia = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            RiallineaCategorieProdDaGriglia = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Loads the product and acts only when it has a non-blank grid code. In that case it collects
    ''' the products sharing its CodiceParte1 and CodiceParte2 and passes them to the overload that
    ''' takes that list. A product with no grid code or a blank one is left untouched, and the
    ''' result is True.
    ''' </summary>
    Public Function RiallineaCategorieProdDaGriglia(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String) As Boolean
        Try
            Dim Prodotto As Prodotto = PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)
            ' A product that cannot be loaded fails this comparison, or, if Nothing came back,
            ' reading Codice throws; either way the method returns False.
            If Prodotto.Codice <> CodiceProdotto Then
                Throw New Exception("er_PrelevaProdotto")
            End If

            ' A Nothing grid code is treated as ''. For example, a code of two spaces trims to
            ' empty and skips the realignment.
            If (If(Prodotto.CodiceGriglia, "")).Trim <> "" Then
                Dim ListaProdotti As ArrayList = RecuperaListaProdottiDaCodiceParte(DBdata, DBdataTran, Prodotto.CodiceParte1, Prodotto.CodiceParte2)
                If Not RiallineaCategorieProdDaGriglia(DBdata, DBdataTran, CodiceProdotto, ListaProdotti) Then
                    Throw New Exception("er_RiallineaCategorieProdDaGriglia")
                End If
            End If

            RiallineaCategorieProdDaGriglia = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RiallineaCategorieProdDaGriglia = False
        End Try
    End Function
End Class
