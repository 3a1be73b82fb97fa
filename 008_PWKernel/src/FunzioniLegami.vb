' Maintains parent/child link rows in a caller-named table through ODBC, scoped to the company
' held in Login. Each operation comes in pairs: a connection-string overload opens its own
' connection (and, for writes, a transaction), commits or rolls back from the inner result and
' closes the connection in Finally. The matching overload runs on the caller's connection and
' transaction and leaves committing to the caller. Every statement is built as text with
' positional ? markers whose values are collected in a list in the same order and bound by
' AggiungiParametriLegame. Failures are logged through Utility and reported as -1, False or
' Nothing rather than thrown.
Imports System.Data.Odbc

Partial Public Class FunzioniLegami
    ''' <summary>
    ''' Supplies the user, program and company values written to and filtered on in the statements,
    ''' and the user name for error logging.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Built from the same Login in the constructor; used here only to log caught exceptions.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' Binds each value as a positional ODBC parameter in list order, because ODBC ? markers are
    ''' matched by position, not by name. The list order must therefore follow the order in which
    ''' markers were appended to the SQL. A Nothing value is sent as an empty string, not as a null.
    ''' </summary>
    Private Sub AggiungiParametriLegame(ByVal CommandDB As OdbcCommand, ByVal Parametri As List(Of String))
        For Each Valore As String In Parametri
            CommandDB.Parameters.AddWithValue("?", If(Valore, ""))
        Next
    End Sub

    ''' <summary>
    ''' Runs the deletion in its own connection and transaction. It commits when the inner overload
    ''' returns a count of zero or more and rolls back on -1, which that overload returns after
    ''' logging its own failure. Returns the number of rows deleted, or -1.
    ''' </summary>
    Public Function EliminaLegame(ByVal DBConnString As String, _
                                  ByVal Tabella As String, _
                                  ByVal Codice As String, _
                                  ByVal Tipo As String, _
                                  ByVal Relazione As TipiLegami, _
                                  Optional ByVal EliminaCodice As String = "", _
                                  Optional ByVal EliminaTipo As String = "", _
                                  Optional ByVal Filtro As FiltroLegame = FiltroLegame.Uguaglianza, _
                                  Optional ByVal EliminaManuale As Boolean = False) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = DBConnString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim Result As Integer = EliminaLegame(DBdata, DBdataTran, Tabella, Codice, Tipo, Relazione, EliminaCodice, EliminaTipo, Filtro, EliminaManuale)
            If Result > -1 Then
                DBdataTran.Commit()
            Else
                DBdataTran.Rollback()
            End If
            DBdata.Close()
            Return Result
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Also covers the paths that leave before the explicit Close, so the connection is
            ' closed on failure too.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Stamps the matching rows with the current time, user and program and then deletes them, both
    ''' on the caller's connection and transaction. The UPDATE's row count is discarded and the
    ''' DELETE's count is returned. It never commits or rolls back, so a caller using it directly
    ''' must roll back on -1, or rows may stay stamped but not deleted.
    ''' </summary>
    Public Function EliminaLegame(ByRef DBdata As OdbcConnection, _
                                  ByRef DBdataTran As OdbcTransaction, _
                                  ByVal Tabella As String, _
                                  ByVal Codice As String, _
                                  ByVal Tipo As String, _
                                  ByVal Relazione As TipiLegami, _
                                  Optional ByVal EliminaCodice As String = "", _
                                  Optional ByVal EliminaTipo As String = "", _
                                  Optional ByVal Filtro As FiltroLegame = FiltroLegame.Uguaglianza, _
                                  Optional ByVal EliminaManuale As Boolean = False) As Integer
        Try
            Dim Compara As String = ""
            Dim ValoreCompara As String = ""
            ' Filtro picks how Codice is matched against PADRE/FIGLIO. For Codice "A1", Contiente
            ' binds "%A1%", FinisceCon "%A1", IniziaCon "A1%", and Uguaglianza binds "A1" with =
            ' instead of LIKE.
            If Filtro = FiltroLegame.Contiente Then Compara = " LIKE ?" : ValoreCompara = "%" & Codice & "%"
            If Filtro = FiltroLegame.FinisceCon Then Compara = " LIKE ?" : ValoreCompara = "%" & Codice
            If Filtro = FiltroLegame.IniziaCon Then Compara = " LIKE ?" : ValoreCompara = Codice & "%"
            If Filtro = FiltroLegame.Uguaglianza Then Compara = " = ?" : ValoreCompara = Codice

            ' Parameters go in as user, program, company, then the match values, mirroring the
            ' marker order in the SQL being built.
            Dim Parametri As New List(Of String)
            Dim SQL As String = "UPDATE " & Tabella
            SQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQL &= " PWUTENTE=?,"
            Parametri.Add(Login.Utente)
            SQL &= " PWPROGRAMMA=?"
            Parametri.Add(Login.ApplicazioneDelTab)
            ' Rows with a non-empty STATO are never touched; only rows of the current company
            ' whose STATO is empty or NULL qualify.
            SQL &= " WHERE (STATO='' OR STATO IS NULL) AND DITTA=?"
            Parametri.Add(Login.Azienda)
            ' Padre means Codice/Tipo match the parent side. EliminaCodice and EliminaTipo, when
            ' non-blank, narrow the match to one child code and child type. Blank values add no
            ' condition, so every child of the matched parent qualifies.
            If Relazione = TipiLegami.Padre Then
                SQL &= " AND PADRE " & Compara & " AND TIPOPADRE = ?"
                Parametri.Add(ValoreCompara)
                Parametri.Add(Tipo)
                If EliminaCodice.Trim <> "" Then SQL &= " AND FIGLIO = ?" : Parametri.Add(EliminaCodice)
                If EliminaTipo.Trim <> "" Then SQL &= " AND TIPOFIGLIO = ?" : Parametri.Add(EliminaTipo)
            End If
            ' Figlio mirrors the Padre case with the roles swapped: Codice/Tipo match the child,
            ' and the optional values pin the parent.
            If Relazione = TipiLegami.Figlio Then
                SQL &= " AND FIGLIO " & Compara & " AND TIPOFIGLIO = ?"
                Parametri.Add(ValoreCompara)
                Parametri.Add(Tipo)
                If EliminaCodice.Trim <> "" Then SQL &= " AND PADRE = ?" : Parametri.Add(EliminaCodice)
                If EliminaTipo.Trim <> "" Then SQL &= " AND TIPOPADRE = ?" : Parametri.Add(EliminaTipo)
            End If
            ' Entrambi ORs both directions, so the match value and Tipo are bound twice. With
            ' Uguaglianza and no optional values the clause is AND ((PADRE = ? AND TIPOPADRE = ?)
            ' OR (FIGLIO = ? AND TIPOFIGLIO = ?)), with four markers.
            If Relazione = TipiLegami.Entrambi Then
                SQL &= " AND ((PADRE " & Compara & " AND TIPOPADRE = ?"
                Parametri.Add(ValoreCompara)
                Parametri.Add(Tipo)
                If EliminaCodice.Trim <> "" Then SQL &= " AND FIGLIO = ?" : Parametri.Add(EliminaCodice)
                If EliminaTipo.Trim <> "" Then SQL &= " AND TIPOFIGLIO = ?" : Parametri.Add(EliminaTipo)
                SQL &= ") OR (FIGLIO " & Compara & " AND TIPOFIGLIO = ?"
                Parametri.Add(ValoreCompara)
                Parametri.Add(Tipo)
                If EliminaCodice.Trim <> "" Then SQL &= " AND PADRE = ?" : Parametri.Add(EliminaCodice)
                If EliminaTipo.Trim <> "" Then SQL &= " AND TIPOPADRE = ?" : Parametri.Add(EliminaTipo)
                SQL &= "))"
            End If
            ' Only dt_legami rows are filtered on MANUALE, stored as the text 'true' or 'false'
            ' the way InserisciLegame writes it. One call therefore removes either manual or
            ' non-manual links, never both.
            If (Tabella = "dt_legami") AndAlso (EliminaManuale = True) Then
                SQL &= " AND MANUALE='true'"
            ElseIf Tabella = "dt_legami" Then
                SQL &= " AND MANUALE='false'"
            End If

            Dim CommandDB As New OdbcCommand(SQL, DBdata, DBdataTran)
            AggiungiParametriLegame(CommandDB, Parametri)
            Dim Result As Integer = CommandDB.ExecuteNonQuery

            ' The DELETE rebuilds the list from scratch because it has no user/program markers.
            ' Its WHERE clause must stay identical to the UPDATE's so that the same rows are
            ' stamped and then removed.
            Parametri.Clear()
            SQL = "DELETE FROM " & Tabella
            SQL &= " WHERE (STATO = '' OR STATO IS NULL) AND DITTA = ?"
            Parametri.Add(Login.Azienda)
            If Relazione = TipiLegami.Padre Then
                SQL &= " AND PADRE " & Compara & " AND TIPOPADRE = ?"
                Parametri.Add(ValoreCompara)
                Parametri.Add(Tipo)
                If EliminaCodice.Trim <> "" Then SQL &= " AND FIGLIO = ?" : Parametri.Add(EliminaCodice)
                If EliminaTipo.Trim <> "" Then SQL &= " AND TIPOFIGLIO = ?" : Parametri.Add(EliminaTipo)
            End If
            If Relazione = TipiLegami.Figlio Then
                SQL &= " AND FIGLIO " & Compara & " AND TIPOFIGLIO = ?"
                Parametri.Add(ValoreCompara)
                Parametri.Add(Tipo)
                If EliminaCodice.Trim <> "" Then SQL &= " AND PADRE = ?" : Parametri.Add(EliminaCodice)
                If EliminaTipo.Trim <> "" Then SQL &= " AND TIPOPADRE = ?" : Parametri.Add(EliminaTipo)
            End If
            If Relazione = TipiLegami.Entrambi Then
                SQL &= " AND ((PADRE " & Compara & " AND TIPOPADRE = ?"
                Parametri.Add(ValoreCompara)
                Parametri.Add(Tipo)
                If EliminaCodice.Trim <> "" Then SQL &= " AND FIGLIO = ?" : Parametri.Add(EliminaCodice)
                If EliminaTipo.Trim <> "" Then SQL &= " AND TIPOFIGLIO = ?" : Parametri.Add(EliminaTipo)
                SQL &= ") OR (FIGLIO " & Compara & " AND TIPOFIGLIO = ?"
                Parametri.Add(ValoreCompara)
                Parametri.Add(Tipo)
                If EliminaCodice.Trim <> "" Then SQL &= " AND PADRE = ?" : Parametri.Add(EliminaCodice)
                If EliminaTipo.Trim <> "" Then SQL &= " AND TIPOPADRE = ?" : Parametri.Add(EliminaTipo)
                SQL &= "))"
            End If
            If (Tabella = "dt_legami") AndAlso (EliminaManuale = True) Then
                SQL &= " AND MANUALE='true'"
            ElseIf Tabella = "dt_legami" Then
                SQL &= " AND MANUALE='false'"
            End If

            ' A new command is created instead of reusing the old one, so its parameter collection
            ' starts empty.
            CommandDB = New OdbcCommand(SQL, DBdata, DBdataTran)
            AggiungiParametriLegame(CommandDB, Parametri)
            ' Result now holds the deleted row count, which is what the connection-string overload
            ' decides the commit on.
            Result = CommandDB.ExecuteNonQuery
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Inserts one link in its own transaction. It commits on True and rolls back on False, which
    ''' the inner overload returns for a duplicate or a failed insert.
    ''' </summary>
    Public Function InserisciLegame(ByVal DBConnString As String, _
                                    ByVal Tabella As String, _
                                    ByVal CodicePadre As String, _
                                    ByVal CodiceFiglio As String, _
                                    ByVal TipoPadre As String, _
                                    ByVal TipoFiglio As String, _
                                    Optional ByVal Manuale As Boolean = False) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = DBConnString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim Result As Boolean = InserisciLegame(DBdata, DBdataTran, Tabella, CodicePadre, CodiceFiglio, TipoPadre, TipoFiglio, Manuale)
            If Result Then
                DBdataTran.Commit()
            Else
                DBdataTran.Rollback()
            End If
            DBdata.Close()
            Return Result
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Refuses duplicates first, then inserts, both on the caller's connection and transaction. The
    ''' check counts active rows (STATO empty or NULL) with the same parent, child and both types,
    ''' belonging to the current company or to no company. Any hit throws, and the exception is
    ''' caught, logged and turned into False. The new row is written unlocked (INUSE 0, blank
    ''' USERINUSE/PRGINUSE), with the current timestamp, user, program and company, and an empty
    ''' STATO.
    ''' </summary>
    Public Function InserisciLegame(ByRef DBdata As OdbcConnection, _
                                    ByRef DBdataTran As OdbcTransaction, _
                                    ByVal Tabella As String, _
                                    ByVal CodicePadre As String, _
                                    ByVal CodiceFiglio As String, _
                                    ByVal TipoPadre As String, _
                                    ByVal TipoFiglio As String, _
                                    Optional ByVal Manuale As Boolean = False) As Boolean

        Try
            Dim Parametri As New List(Of String)
            ' Values are added in marker order: parent, child, parent type, child type, then the
            ' company.
            Dim SQL As String = "SELECT COUNT(*) FROM " & Tabella & " WHERE PADRE = ? AND FIGLIO = ? AND TIPOPADRE = ? AND TIPOFIGLIO = ?"
            Parametri.Add(CodicePadre)
            Parametri.Add(CodiceFiglio)
            Parametri.Add(TipoPadre)
            Parametri.Add(TipoFiglio)
            SQL &= " AND (STATO='' OR STATO IS NULL) AND (DITTA='' OR DITTA IS NULL OR DITTA=?)"
            Parametri.Add(Login.Azienda)

            Dim CommandDB As New OdbcCommand(SQL, DBdata, DBdataTran)
            AggiungiParametriLegame(CommandDB, Parametri)
            Dim Result As Object = CommandDB.ExecuteScalar()
            ' COUNT(*) yields one row; the DBNull guard skips the parse if the driver returns no
            ' value.
            If (Result IsNot DBNull.Value) AndAlso (Integer.Parse(Result) > 0) Then Throw New Exception("One or more record already exist for that tie.")

            Parametri.Clear()
            ' Only dt_legami gets the MANUALE column; the VALUES list is closed to match further
            ' down.
            If Tabella = "dt_legami" Then
                SQL = "INSERT INTO " & Tabella & "(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,PADRE,TIPOPADRE,FIGLIO,TIPOFIGLIO,MANUALE)"
            Else
                SQL = "INSERT INTO " & Tabella & "(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,PADRE,TIPOPADRE,FIGLIO,TIPOFIGLIO)"
            End If
            SQL &= " VALUES(0,'','',"
            SQL &= "CURRENT_TIMESTAMP,?,?,"
            Parametri.Add(Login.Utente)
            Parametri.Add(Login.ApplicazioneDelTab)
            ' DITTA is bound to the company, and STATO is written as an empty string, which is the
            ' value the active-row filters in this class look for.
            SQL &= "?,'',"
            Parametri.Add(Login.Azienda)
            SQL &= "?,?,?,?"
            Parametri.Add(CodicePadre)
            Parametri.Add(TipoPadre)
            Parametri.Add(CodiceFiglio)
            Parametri.Add(TipoFiglio)
            ' Manuale is stored as lowercase text, "true" or "false". This matches the literals
            ' EliminaLegame filters on and the strings Boolean.Parse reads back in RecuperaLegame.
            If Tabella = "dt_legami" Then
                SQL &= ",?)"
                Parametri.Add(Manuale.ToString.ToLower)
            Else
                SQL &= ")"
            End If

            ' The count command is reused, so its five old parameters are cleared before the
            ' insert's are bound; otherwise the markers would take the wrong values.
            CommandDB.CommandText = SQL
            CommandDB.Parameters.Clear()
            AggiungiParametriLegame(CommandDB, Parametri)
            Result = CommandDB.ExecuteNonQuery
            ' Zero affected rows counts as failure, so the caller rolls back.
            If Result <= 0 Then Throw New Exception("Cannot insert tie in database.")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads links on a fresh connection with no transaction. Returns them as Legame values, or
    ''' Nothing on any failure, including a failed connection.
    ''' </summary>
    Public Function RecuperaLegame(ByVal DBConnString As String, _
                                   ByVal Tabella As String, _
                                   ByVal Codice As String, _
                                   ByVal Tipo As String, _
                                   ByVal Relazione As TipiLegami, _
                                   ByVal Filtro As FiltroLegame, _
                                   Optional TipoRestituito As String = "") As ArrayList

        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = DBConnString
            DBdata.Open()
            Dim Result As ArrayList = RecuperaLegame(DBdata, Tabella, Codice, Tipo, Relazione, Filtro, TipoRestituito)
            DBdata.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' For an already-open connection outside a transaction; passes Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaLegame(ByRef DBdata As OdbcConnection, _
                                   ByVal Tabella As String, _
                                   ByVal Codice As String, _
                                   ByVal Tipo As String, _
                                   ByVal Relazione As TipiLegami, _
                                   ByVal Filtro As FiltroLegame, _
                                   Optional TipoRestituito As String = "") As ArrayList
        Try
            Return RecuperaLegame(DBdata, Nothing, Tabella, Codice, Tipo, Relazione, Filtro, TipoRestituito)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects the active links of the current company and turns each row into a Legame seen from
    ''' Codice's side. The stored far end becomes Codice, and Relazione tells whether that far end
    ''' is a parent or a child. Runs inside DBdataTran when one is given, otherwise directly on the
    ''' connection.
    ''' </summary>
    Public Function RecuperaLegame(ByRef DBdata As OdbcConnection, _
                                   ByRef DBdataTran As OdbcTransaction, _
                                   ByVal Tabella As String, _
                                   ByVal Codice As String, _
                                   ByVal Tipo As String, _
                                   ByVal Relazione As TipiLegami, _
                                   ByVal Filtro As FiltroLegame, _
                                   Optional TipoRestituito As String = "") As ArrayList
        Try
            Dim Result As New ArrayList
            Dim Compara As String = ""
            Dim ValoreCompara As String = ""
            ' Same mapping as in EliminaLegame: for Codice "A1", Contiente gives LIKE "%A1%",
            ' FinisceCon "%A1", IniziaCon "A1%", and Uguaglianza = "A1".
            Select Case Filtro
                Case FiltroLegame.Contiente
                    Compara = "LIKE ?"
                    ValoreCompara = "%" & Codice & "%"
                Case FiltroLegame.FinisceCon
                    Compara = "LIKE ?"
                    ValoreCompara = "%" & Codice
                Case FiltroLegame.IniziaCon
                    Compara = "LIKE ?"
                    ValoreCompara = Codice & "%"
                Case FiltroLegame.Uguaglianza
                    Compara = "= ?"
                    ValoreCompara = Codice
            End Select

            Dim Parametri As New List(Of String)
            ' Only rows with STATO exactly '' are read; unlike the delete and the duplicate check,
            ' a NULL STATO does not match here. The trailing AND relies on a relation clause being
            ' appended after it.
            Dim SQL As String = "SELECT * FROM " & Tabella & " WHERE STATO = '' AND DITTA = ? AND"
            Parametri.Add(Login.Azienda)
            ' For Entrambi the two clauses are wrapped in one outer parenthesis and joined by OR.
            ' With a blank TipoRestituito this gives ... AND ( (FIGLIO = ? AND TIPOFIGLIO = ? ) OR
            ' (PADRE = ? AND TIPOPADRE = ? ) ).
            If Relazione = TipiLegami.Entrambi Then SQL &= " ("
            ' Matches Codice as the child; TipoRestituito, when given, restricts the type of the
            ' parent at the other end. This clause is appended before the parent clause, so its
            ' values must enter the list first.
            If Relazione = TipiLegami.Figlio OrElse Relazione = TipiLegami.Entrambi Then
                SQL &= " (FIGLIO " & Compara & " AND TIPOFIGLIO = ? "
                Parametri.Add(ValoreCompara)
                Parametri.Add(Tipo)
                If TipoRestituito.Trim <> "" Then SQL &= "AND TIPOPADRE = ?)" : Parametri.Add(TipoRestituito)
                If TipoRestituito.Trim = "" Then SQL &= ")"
            End If
            If Relazione = TipiLegami.Entrambi Then SQL &= " OR"
            ' Matches Codice as the parent; TipoRestituito, when given, restricts the type of the
            ' child at the other end.
            If Relazione = TipiLegami.Padre OrElse Relazione = TipiLegami.Entrambi Then
                SQL &= " (PADRE " & Compara & " AND TIPOPADRE = ? "
                Parametri.Add(ValoreCompara)
                Parametri.Add(Tipo)
                If TipoRestituito.Trim <> "" Then SQL &= "AND TIPOFIGLIO = ?)" : Parametri.Add(TipoRestituito)
                If TipoRestituito.Trim = "" Then SQL &= ")"
            End If
            If Relazione = TipiLegami.Entrambi Then SQL &= " )"
            Dim CommandDB As OdbcCommand = Nothing
            ' A command on a connection with a pending transaction must carry that transaction, so
            ' it is attached whenever one is supplied.
            If DBdataTran Is Nothing Then
                CommandDB = New OdbcCommand(SQL, DBdata)
            Else
                CommandDB = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            AggiungiParametriLegame(CommandDB, Parametri)
            Using DBReader As OdbcDataReader = CommandDB.ExecuteReader
            While DBReader.Read
                Dim Record As Legame
                ' VB keeps a loop-local variable's value between iterations, so the record is
                ' reset here. Otherwise a row matching neither branch would repeat the previous
                ' row's data.
                Record = Nothing
                ' Direction is decided by exact comparison with Codice. For Codice "A1", a row
                ' with PADRE "P1" and FIGLIO "A1" yields Codice "P1", Relazione Padre and Tipo
                ' from TIPOPADRE.
                If DBReader("FIGLIO") = Codice Then
                    Record.Codice = DBReader("PADRE")
                    Record.Relazione = TipiLegami.Padre
                    Record.Tipo = DBReader("TIPOPADRE")
                    If Tabella = "dt_legami" Then
                        ' A NULL or empty MANUALE reads as False. Any other value must parse as a
                        ' Boolean, or the whole read fails and returns Nothing.
                        If (DBReader("MANUALE") IsNot Nothing) AndAlso (Not DBReader("MANUALE") Is DBNull.Value) AndAlso (DBReader("MANUALE") <> "") Then
                            Record.Manuale = Boolean.Parse(DBReader("MANUALE"))
                        Else
                            Record.Manuale = False
                        End If
                    End If
                End If
                ' This check is independent of the one above, so for a row linking Codice to
                ' itself this branch overwrites the first and the record comes out as Figlio.
                If DBReader("PADRE") = Codice Then
                    Record.Codice = DBReader("FIGLIO")
                    Record.Relazione = TipiLegami.Figlio
                    Record.Tipo = DBReader("TIPOFIGLIO")
                    If Tabella = "dt_legami" Then
                        If (DBReader("MANUALE") IsNot Nothing) AndAlso (Not DBReader("MANUALE") Is DBNull.Value) AndAlso (DBReader("MANUALE") <> "") Then
                            Record.Manuale = Boolean.Parse(DBReader("MANUALE"))
                        Else
                            Record.Manuale = False
                        End If
                    End If
                End If
                ' Every row read is added, one record per row.
                Result.Add(Record)
            End While
            DBReader.Close()
            End Using

            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Validates its arguments before opening a connection. A missing connection string, table or
    ''' type, or an empty code list, throws, is logged and yields Nothing. It then runs on a fresh
    ''' connection, passing Nothing for the transaction.
    ''' </summary>
    Public Function RecuperaLegameCodice(ByVal DBConnString As String, _
                                         ByVal Tabella As String, _
                                         ByVal Codice As Specialized.StringCollection, _
                                         ByVal Tipo As String, _
                                         ByVal Relazione As TipiLegami, _
                                         ByVal Filtro As FiltroLegame, _
                                         Optional TipoRestituito As String = "", _
                                         Optional ByVal DistinctValues As Boolean = False) As Specialized.StringCollection
        Dim DBdata As New OdbcConnection
        Try
            If DBConnString Is Nothing OrElse DBConnString.Trim = "" Then Throw New Exception("Parameter [DATABASE] cannot be nothing or empty!")
            If Tabella Is Nothing OrElse Tabella.Trim = "" Then Throw New Exception("Parameter [TABELLA] cannot be nothing or empty!")
            If Codice Is Nothing OrElse Codice.Count <= 0 Then Throw New Exception("Parameter [CODICE] cannot be nothing or empty!")
            If Tipo Is Nothing OrElse Tipo.Trim = "" Then Throw New Exception("Parameter [TIPO] cannot be nothing or empty!")

            DBdata.ConnectionString = DBConnString
            DBdata.Open()
            Dim Result As Specialized.StringCollection = RecuperaLegameCodice(DBdata, Nothing, Tabella, Codice, Tipo, Relazione, Filtro, TipoRestituito, DistinctValues)
            DBdata.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same hand-off for an already-open connection, without the argument checks the
    ''' connection-string overload performs.
    ''' </summary>
    Public Function RecuperaLegameCodice(ByRef DBdata As OdbcConnection, _
                                         ByVal Tabella As String, _
                                         ByVal Codice As Specialized.StringCollection, _
                                         ByVal Tipo As String, _
                                         ByVal Relazione As TipiLegami, _
                                         ByVal Filtro As FiltroLegame, _
                                         Optional TipoRestituito As String = "", _
                                         Optional ByVal DistinctValues As Boolean = False) As Specialized.StringCollection
        Try
            Return RecuperaLegameCodice(DBdata, Nothing, Tabella, Codice, Tipo, Relazione, Filtro, TipoRestituito, DistinctValues)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
