' Manages module activation and access rights for applications across the pw_app_att,
' pw_app_att_mod, pw_accessi_mod and pw_dashboard tables over ODBC. Most operations come in pairs:
' a public wrapper opens a connection from Login.DBString, starts a transaction, calls the
' overload that takes the connection and transaction, then commits, or rolls back when that
' overload returns False. The overloads catch their own errors, log them through Utility.LogRecord
' and return False, so the wrapper turns that result into an exception to reach its rollback path.
' Callers that already hold a transaction can chain several overloads so that the whole set
' commits or rolls back together.
Imports System.Data.Odbc

Imports TelnoVan
Partial Public Class FunzioniPegasoWeb

    ''' <summary>
    ''' Builds a comma-separated list of users enabled for an application in a company, or returns
    ''' "all" when access is open to everyone. It returns "" after logging if any step throws, so ""
    ''' can mean either no users or a failure.
    ''' </summary>
    Public Function RecuperaListaUtentiAbilitatiAApplicazione(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal Applicazione As String, ByVal Azienda As String) As String
        Try
            Dim ListaUtenti As String = ""
            ' These filters look for a row with empty GRUPPO and UTENTE, which marks access
            ' granted at company level rather than to a group or user.
            Dim campiWhere As Specialized.StringCollection = New Specialized.StringCollection()
            campiWhere.Add("GRUPPO=''")
            campiWhere.Add("UTENTE=''")
            campiWhere.Add("AZIENDA='" + Utility.ValidateString(Azienda & "", TelnoVan.TelnoVan.MatchType.Sql) + "'")
            ' The lookup's result is compared with the application name itself, so "all" is
            ' returned only when that company-level row exists for this PROGRAMMA.
            If (Utility.GetCodeValue(Login.DBString, "pw_accessi_mod", Applicazione, "PROGRAMMA", "DISTINCT PROGRAMMA", False, campiWhere, "") & "").trim = Applicazione Then
                Return "all"
            End If

            ' The first pass collects groups with an enabled row that has no specific user; their
            ' members are expanded below.
            Dim sql As String = "SELECT DISTINCT GRUPPO FROM pw_accessi_mod WHERE AZIENDA=?"
            sql = sql & " AND UTENTE = ''"
            sql = sql & " AND GRUPPO <> ''"
            sql = sql & " AND PROGRAMMA = ?"
            sql = sql & " AND ABILITATO = 'true'"

            Dim myCommand As Odbc.OdbcCommand = Nothing

            ' The command joins the caller's transaction only when one is given, so this method
            ' also works on a plain open connection.
            If DBsysTran Is Nothing Then
                myCommand = New Odbc.OdbcCommand(sql, DBsys)
            Else
                myCommand = New Odbc.OdbcCommand(sql, DBsys, DBsysTran)
            End If
            ' ODBC placeholders are positional, so parameters must be added in the same order as
            ' the "?" marks; the names are ignored.
            myCommand.Parameters.AddWithValue("@AZIENDA", Azienda & "")
            myCommand.Parameters.AddWithValue("@PROGRAMMA", Applicazione & "")
            Dim da As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(myCommand)
            Dim dt As New DataTable
            da.Fill(dt)

            For Each dr As DataRow In dt.Rows
                Dim elencoGruppo As ArrayList = RecuperaUtentiGruppo(DBsys, DBsysTran, dr("GRUPPO"), Azienda)
                If elencoGruppo IsNot Nothing AndAlso elencoGruppo.Count > 0 Then
                    For Each utenteGruppo As String In elencoGruppo
                        ' Wrapping both the list and the candidate in commas makes the search
                        ' match whole names only. For example, with ListaUtenti "anna,bob," a
                        ' search for ",bo," in ",anna,bob,," fails, so "bo" is still added.
                        If ("," & ListaUtenti & ",").IndexOf("," & utenteGruppo & ",") = -1 Then ListaUtenti &= utenteGruppo & ","
                    Next
                End If
            Next

            ' Every member is added with a trailing comma, so the final one is trimmed here;
            ' "anna,bob," becomes "anna,bob".
            If (ListaUtenti & "").Trim.EndsWith(",") Then ListaUtenti = (ListaUtenti & "").Trim.TrimEnd(","c)

            ' When no group members were found, Split on "" still yields one empty element, so the
            ' NOT IN below always gets at least one placeholder, bound to ''.
            Dim utentiEsclusi() As String = ListaUtenti.Split(","c)
            sql = "SELECT DISTINCT UTENTE FROM pw_accessi_mod WHERE AZIENDA=?"
            sql = sql & " AND UTENTE <> ''"
            sql = sql & " AND GRUPPO <> ''"
            sql = sql & " AND PROGRAMMA = ?"
            sql = sql & " AND ABILITATO = 'true'"
            ' One "?" is generated per excluded user, so for "anna,bob" the clause is NOT IN(?,?).
            ' This keeps users already collected through their groups from being added a second
            ' time.
            sql = sql & " AND UTENTE NOT IN(" & String.Join(",", Enumerable.Repeat("?", utentiEsclusi.Length)) & ")"

            If DBsysTran Is Nothing Then
                myCommand = New Odbc.OdbcCommand(sql, DBsys)
            Else
                myCommand = New Odbc.OdbcCommand(sql, DBsys, DBsysTran)
            End If
            myCommand.Parameters.AddWithValue("@AZIENDA", Azienda & "")
            myCommand.Parameters.AddWithValue("@PROGRAMMA", Applicazione & "")
            ' These values bind in order after @AZIENDA and @PROGRAMMA, matching the placeholder
            ' order in the SQL.
            For Each utenteEscluso As String In utentiEsclusi
                myCommand.Parameters.AddWithValue("@UTENTE", utenteEscluso)
            Next
            da = New Odbc.OdbcDataAdapter(myCommand)
            dt = New DataTable()
            da.Fill(dt)

            For Each dr As DataRow In dt.Rows
                ' A comma is inserted only when the list already holds a name, so the first user
                ' from this query is not preceded by a separator.
                If (ListaUtenti & "").Trim <> "" Then
                    ListaUtenti &= ","
                End If
                ListaUtenti &= dr("UTENTE")
            Next
            If (ListaUtenti & "").Trim.EndsWith(",") Then ListaUtenti = (ListaUtenti & "").Trim.TrimEnd(","c)
            Return ListaUtenti

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    'ATTIVAZIONE MODULI APPLICAZIONE
    Private Function InserisciAttivazioneApplicazione(ByVal Azienda As String, ByVal Applicazione As String, ByVal SerialKey As String) As Boolean
        ' This wrapper follows the same open, transaction and commit sequence as the other
        ' wrappers in this file, around the overload that does the insert.
        Dim DBsys As New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBsysTran = DBsys.BeginTransaction()
            If InserisciAttivazioneApplicazione(DBsys, DBsysTran, Azienda, Applicazione, SerialKey) = False Then Throw New Exception("er_InserisciAttivazioneApplicazione_" + Applicazione)
            DBsysTran.Commit()
            DBsys.Close()
            Return True
        Catch ex As Exception
            If DBsysTran Is Nothing = False Then
                DBsys.Close()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' State is a ConnectionState enum, and Closed is 0, so this closes the connection only
            ' when it is not already closed.
            If DBsys.State Then DBsys.Close()
        End Try

    End Function
    ''' <summary>
    ''' Adds one activation row for the application with a serial key, with INUSE set to 0 and empty
    ''' in-use and status fields. Any affected-row count other than 1 is treated as a failure.
    ''' </summary>
    Private Function InserisciAttivazioneApplicazione(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal Azienda As String, ByVal Applicazione As String, ByVal SerialKey As String) As Boolean
        Try
            Dim sql As String = "INSERT INTO pw_app_att (INUSE,PRGINUSE,USERINUSE,STATO,AZIENDA,APPLICAZIONE,SERIALKEY)"
            sql &= " VALUES(0,'','','',"
            ' Values are built into the SQL as quoted literals after passing through
            ' Utility.ValidateString in Sql mode, instead of being bound as parameters.
            sql &= "'" & Utility.ValidateString(Azienda & "", TelnoVan.TelnoVan.MatchType.Sql) & "',"
            sql &= "'" & Utility.ValidateString(Applicazione & "", TelnoVan.TelnoVan.MatchType.Sql) & "',"
            sql &= "'" & Utility.ValidateString(SerialKey & "", TelnoVan.TelnoVan.MatchType.Sql) & "')"
            Dim myCommand As Odbc.OdbcCommand = New Odbc.OdbcCommand(sql, DBsys, DBsysTran)
            If myCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciAttivazioneApplicazione")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper: the delete and all the inserts done by the overload commit together,
    ''' or are all rolled back if any step fails.
    ''' </summary>
    Public Function AttivaModuliApplicazione(ByVal Azienda As String, ByVal Applicazione As String, ByVal Moduli As String) As Boolean
        Dim DBsys As New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBsysTran = DBsys.BeginTransaction()
            If AttivaModuliApplicazione(DBsys, DBsysTran, Azienda, Applicazione, Moduli) = False Then Throw New Exception("er_AttivaModuliApplicazione_" + Applicazione)
            DBsysTran.Commit()
            DBsys.Close()
            Return True
        Catch ex As Exception
            If DBsysTran Is Nothing = False Then
                DBsysTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBsys.State Then DBsys.Close()
        End Try

    End Function

    ''' <summary>
    ''' Replaces the whole set of activated modules for the company and application: the old rows
    ''' are deleted first, then one row is inserted per listed module.
    ''' </summary>
    Public Function AttivaModuliApplicazione(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal Azienda As String, ByVal Applicazione As String, ByVal Moduli As String) As Boolean
        Try
            'elimino le vecchie attivazioni
            If EliminaAttivazioneModuliApplicazione(DBsys, DBsysTran, Azienda, Applicazione) = False Then Throw New Exception("er_EliminaAttivazioneModuliApplicazione_" + Applicazione)

            ' Moduli is a comma-separated list. Blank entries are skipped, so "A,,B" activates A
            ' and B, while an empty string leaves the application with no active modules. Entries
            ' are not trimmed before the insert, so "A, B" stores " B".
            Dim elencoModuli() As String = (Moduli & "").Trim().Split(","c)
            For Each modulo As String In elencoModuli
                If (modulo & "").Trim <> "" Then

                    ' The first failed insert aborts the loop. Inside a wrapper's transaction,
                    ' this also undoes the earlier delete.
                    If InserisciAttivazioneModuloApplicazione(DBsys, DBsysTran, Azienda, Applicazione, modulo) = False Then Throw New Exception("er_InserisciAttivazioneModuloApplicazione_" + Applicazione + "_" + modulo)

                End If
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes every module activation for the company and application. The number of deleted rows
    ''' is not checked, so deleting nothing still counts as success.
    ''' </summary>
    Private Function EliminaAttivazioneModuliApplicazione(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal Azienda As String, ByVal Applicazione As String) As Boolean
        Try
            Dim sql As String = "DELETE FROM pw_app_att_mod"
            sql &= " WHERE AZIENDA=?"
            sql &= " AND APPLICAZIONE=?"

            Dim myCommand As Odbc.OdbcCommand = New Odbc.OdbcCommand(sql, DBsys, DBsysTran)
            myCommand.Parameters.AddWithValue("@AZIENDA", Azienda & "")
            myCommand.Parameters.AddWithValue("@APPLICAZIONE", Applicazione & "")
            Dim rec As Integer = myCommand.ExecuteNonQuery
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one module activation row, already enabled ('true'), with the in-use and status
    ''' fields reset. Any affected-row count other than 1 is a failure.
    ''' </summary>
    Private Function InserisciAttivazioneModuloApplicazione(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal Azienda As String, ByVal Applicazione As String, ByVal Modulo As String) As Boolean
        Try
            Dim sql As String = "INSERT INTO pw_app_att_mod (INUSE,USERINUSE,PRGINUSE,STATO,AZIENDA,APPLICAZIONE,MODULO,ABILITATO)"
            sql &= " VALUES(0,'','','',"
            sql &= "'" & Utility.ValidateString(Azienda & "", TelnoVan.TelnoVan.MatchType.Sql) & "',"
            sql &= "'" & Utility.ValidateString(Applicazione & "", TelnoVan.TelnoVan.MatchType.Sql) & "',"
            sql &= "'" & Utility.ValidateString(Modulo & "", TelnoVan.TelnoVan.MatchType.Sql) & "',"
            sql &= "'true')"
            Dim myCommand As Odbc.OdbcCommand = New Odbc.OdbcCommand(sql, DBsys, DBsysTran)
            If myCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciAttivazioneModuloApplicazione")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper that replaces the module access of one group/user for an application
    ''' in a single commit.
    ''' </summary>
    Public Function AttivaModuliApplicazioneSuAccesso(ByVal Azienda As String, ByVal Gruppo As String, ByVal Utente As String, ByVal Applicazione As String, ByVal Moduli As String) As Boolean
        Dim DBsys As New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBsysTran = DBsys.BeginTransaction()
            If AttivaModuliApplicazioneSuAccesso(DBsys, DBsysTran, Azienda, Gruppo, Utente, Applicazione, Moduli) = False Then Throw New Exception("er_AttivaModuliApplicazioneSuAccesso")
            DBsysTran.Commit()
            DBsys.Close()
            Return True
        Catch ex As Exception
            If DBsysTran Is Nothing = False Then
                DBsysTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBsys.State Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the module-level access rows in pw_accessi_mod for a company, group, user and
    ''' application.
    ''' </summary>
    Public Function AttivaModuliApplicazioneSuAccesso(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal Azienda As String, ByVal Gruppo As String, ByVal Utente As String, ByVal Applicazione As String, ByVal Moduli As String) As Boolean
        Try
            Dim IsReInserimentoModuli As Boolean = True

            ' An empty Moduli means the access is reset to the application as a whole. In that
            ' case the delete below also removes the row with MODULO '' instead of keeping it.
            If (Moduli & "").Trim = "" Then IsReInserimentoModuli = False

            'elimino le vecchie attivazioni
            If EliminaAttivazioneModuliApplicazioneSuAccesso(DBsys, DBsysTran, Azienda, Gruppo, Utente, Applicazione, IsReInserimentoModuli) = False Then Throw New Exception("er_EliminaAttivazioneModuliApplicazioneSuAccesso")

            ' This loop has no blank check. When Moduli is empty, Split returns one empty string,
            ' so exactly one row with MODULO '' is inserted, restoring application-level access
            ' after the full delete.
            Dim elencoModuli() As String = (Moduli & "").Trim().Split(","c)
            For Each modulo As String In elencoModuli
                If InserisciAttivazioneModuloApplicazioneSuAccesso(DBsys, DBsysTran, Azienda, Gruppo, Utente, Applicazione, modulo) = False Then Throw New Exception("er_InserisciAttivazioneModuloApplicazioneSuAccesso")
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one enabled access row for the given group, user, program and module. Empty group or
    ''' user values are stored as '', which the queries in this file read as "not user-specific" or
    ''' "not group-specific".
    ''' </summary>
    Public Function InserisciAttivazioneModuloApplicazioneSuAccesso(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal Azienda As String, ByVal Gruppo As String, ByVal Utente As String, ByVal Applicazione As String, ByVal Modulo As String) As Boolean
        Try
            Dim sql As String = "INSERT INTO pw_accessi_mod (AZIENDA,GRUPPO,UTENTE,PROGRAMMA,MODULO,ABILITATO)"
            sql &= " VALUES("
            sql &= "'" & Utility.ValidateString(Azienda & "", TelnoVan.TelnoVan.MatchType.Sql) & "',"
            sql &= "'" & Utility.ValidateString(Gruppo & "", TelnoVan.TelnoVan.MatchType.Sql) & "',"
            sql &= "'" & Utility.ValidateString(Utente & "", TelnoVan.TelnoVan.MatchType.Sql) & "',"
            sql &= "'" & Utility.ValidateString(Applicazione & "", TelnoVan.TelnoVan.MatchType.Sql) & "',"
            sql &= "'" & Utility.ValidateString(Modulo & "", TelnoVan.TelnoVan.MatchType.Sql) & "',"
            sql &= "'true')"
            Dim myCommand As Odbc.OdbcCommand = New Odbc.OdbcCommand(sql, DBsys, DBsysTran)
            If myCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciAttivazioneModuloApplicazione")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone transactional version of the delete, for callers that remove access without
    ''' reinserting modules.
    ''' </summary>
    Public Function EliminaAttivazioneModuliApplicazioneSuAccesso(ByVal Azienda As String, ByVal Gruppo As String, ByVal Utente As String, ByVal Applicazione As String, ByVal IsReInserimentoModuli As Boolean) As Boolean
        Dim DBsys As New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBsysTran = DBsys.BeginTransaction()
            If EliminaAttivazioneModuliApplicazioneSuAccesso(DBsys, DBsysTran, Azienda, Gruppo, Utente, Applicazione, IsReInserimentoModuli) = False Then Throw New Exception("er_EliminaAttivazioneModuliApplicazioneSuAccesso")
            DBsysTran.Commit()
            DBsys.Close()
            Return True
        Catch ex As Exception
            If DBsysTran Is Nothing = False Then
                DBsysTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBsys.State Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the access rows for an exact company, group, user and program combination. Empty
    ''' values match only rows holding '', not all rows.
    ''' </summary>
    Public Function EliminaAttivazioneModuliApplicazioneSuAccesso(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal Azienda As String, ByVal Gruppo As String, ByVal Utente As String, ByVal Applicazione As String, ByVal IsReInserimentoModuli As Boolean) As Boolean
        Try
            Dim sql As String = "DELETE FROM pw_accessi_mod"
            sql &= " WHERE AZIENDA=?"
            sql &= " AND GRUPPO=?"
            sql &= " AND UTENTE=?"
            sql &= " AND PROGRAMMA=?"
            ' When modules are about to be reinserted, the row with empty MODULO is kept and only
            ' module-specific rows are removed.
            If IsReInserimentoModuli Then sql &= " AND MODULO <> ''"

            Dim myCommand As Odbc.OdbcCommand = New Odbc.OdbcCommand(sql, DBsys, DBsysTran)
            myCommand.Parameters.AddWithValue("@AZIENDA", Azienda & "")
            myCommand.Parameters.AddWithValue("@GRUPPO", Gruppo & "")
            myCommand.Parameters.AddWithValue("@UTENTE", Utente & "")
            myCommand.Parameters.AddWithValue("@PROGRAMMA", Applicazione & "")
            Dim rec As Integer = myCommand.ExecuteNonQuery
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks on a fresh connection, without a transaction, whether at least one enabled access row
    ''' matches. Errors are logged and reported as False.
    ''' </summary>
    Public Function ControllaUtilizzoModulo(ByVal Programma As String, ByVal Utente As String, ByVal Gruppo As String, ByVal Azienda As String) As Boolean
        Dim DBsys As New OdbcConnection
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            Dim Eseguibile As Boolean = ControllaUtilizzoModulo(DBsys, Nothing, Programma, Utente, Gruppo, Azienda)
            DBsys.Close()
            Return Eseguibile
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBsys.State Then DBsys.Close()
        End Try
    End Function
    ''' <summary>
    ''' Overload for an open connection without a transaction. It forwards Nothing as the
    ''' transaction so the three-argument form builds a plain command.
    ''' </summary>
    Public Function ControllaUtilizzoModulo(ByRef DBsys As OdbcConnection, ByVal Programma As String, ByVal Utente As String, ByVal Gruppo As String, ByVal Azienda As String) As Boolean
        Try
            Return ControllaUtilizzoModulo(DBsys, Nothing, Programma, Utente, Gruppo, Azienda)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True when any enabled row in pw_accessi_mod matches the program and the filters that
    ''' were supplied.
    ''' </summary>
    Public Function ControllaUtilizzoModulo(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal Programma As String, ByVal Utente As String, ByVal Gruppo As String, ByVal Azienda As String) As Boolean
        Try
            Dim sql As String = "SELECT COUNT(*) FROM pw_accessi_mod "
            sql &= " WHERE ABILITATO='true'"
            sql &= " AND PROGRAMMA=?"
            ' Each blank filter is left out of the query rather than matched against '', which
            ' widens the check. For example, with a blank Gruppo, any group's row for that user
            ' and program counts.
            If (Gruppo & "").Trim <> "" Then sql &= " AND GRUPPO=?"
            If (Utente & "").Trim <> "" Then sql &= " AND UTENTE=?"
            If (Azienda & "").Trim <> "" Then sql &= " AND AZIENDA=?"

            Dim myCommand As Odbc.OdbcCommand = Nothing
            If DBsysTran Is Nothing Then
                myCommand = New Odbc.OdbcCommand(sql, DBsys)
            Else
                myCommand = New Odbc.OdbcCommand(sql, DBsys, DBsysTran)
            End If
            myCommand.Parameters.AddWithValue("@PROGRAMMA", Programma & "")
            ' Parameters are added under the same conditions and in the same order as their
            ' placeholders, so the positional ODBC binding stays aligned.
            If (Gruppo & "").Trim <> "" Then myCommand.Parameters.AddWithValue("@GRUPPO", Gruppo)
            If (Utente & "").Trim <> "" Then myCommand.Parameters.AddWithValue("@UTENTE", Utente)
            If (Azienda & "").Trim <> "" Then myCommand.Parameters.AddWithValue("@AZIENDA", Azienda)
            ' ExecuteScalar returns an Object, and it is compared with 0 through late binding. A
            ' count of 0 gives False.
            If myCommand.ExecuteScalar > 0 Then Return True
            Return False
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'IMPOSTAZIONE FUNZIONI APPLICAZIONE
    Public Function ImpostaFunzioniApplicazione(ByVal Azienda As String, ByVal Gruppo As String, ByVal Utente As String, ByVal Applicazione As String, ByVal GruppoFunzioni As String, ByVal HashFunzioni As Hashtable) As Boolean
        ' Transactional wrapper that saves a whole set of function settings at once; a failure on
        ' any key rolls back all of them.
        Dim DBsys As New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBsysTran = DBsys.BeginTransaction()
            If ImpostaFunzioniApplicazione(DBsys, DBsysTran, Azienda, Gruppo, Utente, Applicazione, GruppoFunzioni, HashFunzioni) = False Then Throw New Exception("er_ImpostaFunzioniApplicazione")
            DBsysTran.Commit()
            DBsys.Close()
            Return True
        Catch ex As Exception
            If DBsysTran Is Nothing = False Then
                DBsysTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBsys.State Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes each key/value pair of HashFunzioni as an application function setting for the given
    ''' group or user, under GruppoFunzioni.
    ''' </summary>
    Public Function ImpostaFunzioniApplicazione(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal Azienda As String, ByVal Gruppo As String, ByVal Utente As String, ByVal Applicazione As String, ByVal GruppoFunzioni As String, ByVal HashFunzioni As Hashtable) As Boolean
        Try

            Dim hashFunzioniE As IEnumerator = HashFunzioni.GetEnumerator
            Dim valoreCampoFunzioneApplicazione As Object
            Do While hashFunzioniE.MoveNext()
                ' Entries with a blank key are skipped entirely; nothing is deleted or inserted
                ' for them.
                If ((hashFunzioniE.Current.key) & "").ToString.Trim <> "" Then

                    ' The existing setting for this key and target is always removed first, so the
                    ' insert below replaces it rather than adding a duplicate.
                    If Utility.EliminaFunzioneApplicazione(DBsys, DBsysTran, Azienda, Gruppo, Utente, Applicazione, GruppoFunzioni, hashFunzioniE.Current.key) = False Then Throw New Exception("er_EliminaAttivazioneModuliApplicazioneSuAccesso")
                    valoreCampoFunzioneApplicazione = ""
                    If (Utente & "").Trim <> "" Then
                        ' For a user, the group-level value is read by passing Nothing as the
                        ' user, so the user's value can be compared with what the group already
                        ' provides.
                        valoreCampoFunzioneApplicazione = Utility.RecuperaFunzioneApplicazione(DBsys, DBsysTran, Azienda, Gruppo, Nothing, Applicazione, GruppoFunzioni, hashFunzioniE.Current.key, False)
                    End If
                    ' Without a user, the value is always stored as the group setting.
                    If (Utente & "").Trim() = "" Then
                        If Utility.InserisciFunzioneApplicazione(DBsys, DBsysTran, Azienda, Gruppo, Utente, Applicazione, GruppoFunzioni, hashFunzioniE.Current.key, hashFunzioniE.Current.value & "") = False Then Throw New Exception("er_InserisciFunzioneApplicazione")
                    ElseIf (Utente & "").Trim <> "" AndAlso ((valoreCampoFunzioneApplicazione Is Nothing OrElse valoreCampoFunzioneApplicazione Is System.DBNull.Value) OrElse (valoreCampoFunzioneApplicazione & "").trim <> (hashFunzioniE.Current.value & "").trim) Then
                        If Utility.InserisciFunzioneApplicazione(DBsys, DBsysTran, Azienda, Gruppo, Utente, Applicazione, GruppoFunzioni, hashFunzioniE.Current.key, hashFunzioniE.Current.value & "") = False Then Throw New Exception("er_InserisciFunzioneApplicazione")
                    End If

                End If
            Loop
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#Region "Eliminazione Icone Desktop"
    ''' <summary>
    ''' Recreates Utility from Login before opening the connection, then runs the icon removal in a
    ''' transaction.
    ''' </summary>
    Public Function EliminaIconeDesktop(ByVal Gruppo As String, ByVal Utente As String, ByVal Applicazione As String) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Dim DBsys As New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBsysTran = DBsys.BeginTransaction()
            If EliminaIconeDesktop(DBsys, DBsysTran, Gruppo, Utente, Applicazione) = False Then Throw New Exception("er_EliminaIconeDesktop")
            DBsysTran.Commit()
            DBsys.Close()
            Return True
        Catch ex As Exception
            If DBsysTran Is Nothing = False Then
                DBsysTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBsys.State Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Removes the desktop link icons for one application from every dashboard tab of the given
    ''' group and user.
    ''' </summary>
    Public Function EliminaIconeDesktop(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal Gruppo As String, ByVal Utente As String, ByVal Applicazione As String) As Boolean
        Try
            ' The tab keys are read first, and each key then drives a delete in pw_dashboard_gri.
            ' If no tabs match, nothing is deleted and the call still succeeds.
            Dim sql As String = "SELECT CHIAVE FROM pw_dashboard_tab"
            sql = sql & " WHERE GRUPPO=?"
            sql = sql & " AND UTENTE=?"
            Dim myCommand As OdbcCommand = New OdbcCommand(sql, DBsys, DBsysTran)
            myCommand.Parameters.AddWithValue("@GRUPPO", Gruppo & "")
            myCommand.Parameters.AddWithValue("@UTENTE", Utente & "")
            Dim da As OdbcDataAdapter = New OdbcDataAdapter(myCommand)
            Dim dt As DataTable = New DataTable
            da.Fill(dt)
            For Each dr In dt.Rows
                sql = "DELETE FROM pw_dashboard_gri WHERE CHIAVETAB=?"
                ' Only grid objects of type 'link' that point to the application are removed;
                ' other objects on the same tabs stay.
                sql = sql & " AND OGGETTO=? AND TIPOOGGETTO='link'"
                myCommand = New OdbcCommand(sql, DBsys, DBsysTran)
                myCommand.Parameters.AddWithValue("@CHIAVETAB", dr("CHIAVE") & "")
                myCommand.Parameters.AddWithValue("@OGGETTO", Applicazione & "")
                myCommand.ExecuteNonQuery()
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

End Class
