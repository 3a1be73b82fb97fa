' Reads and maintains per-company access settings held in two ODBC tables: pw_accessi_mod, which
' lists the enabled modules of each program, and pw_accessi_fun, which holds function values per
' program and function group. Most operations come as a chain of overloads. An outer overload
' opens a connection from Login.DBString, and for writes also a transaction. An inner overload
' runs the SQL on a connection the caller already holds, so several calls can share one
' transaction. Lookups prefer rows for the user or the group and fall back to company defaults
' whose group and user are blank. Failures are logged through LogRecord and returned as Nothing or
' False rather than raised.
Imports System.Web
Imports System.Web.Security.AntiXss
Imports System
Imports System.IO
Imports System.Data
Imports System.Data.Odbc
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Web.UI
Imports System.Web.HttpContext

Partial Public Class TelnoVan

#Region "Gestione Moduli App"


    ''' <summary>
    ''' Returns the enabled module names of Applicazione as dictionary keys, each with the string
    ''' form of True as its value, using the company and group from Login. Only the first level that
    ''' yields rows is used: user rows when UseUser is set, then group rows with a blank user, then
    ''' company defaults. Levels are never merged. Example: with no rows for user U1 in group G, the
    ''' recursive call asks for G with UTENTE='', and if that is also empty the default query runs.
    ''' </summary>
    Public Function GetUserModules(ByRef DB As OdbcConnection, Applicazione As String, UseUser As Boolean, Optional ExcludeDefaultApps As Boolean = False) As Dictionary(Of String, String)
        Try
            Dim AppMod As New Dictionary(Of String, String)
            'GRUPPO
            Dim sqlQuery As String = "SELECT * FROM pw_accessi_mod WHERE AZIENDA=?"
            sqlQuery &= " AND PROGRAMMA=?"
            sqlQuery &= " AND GRUPPO=?"
            sqlQuery &= " AND UTENTE=?"
            sqlQuery &= " AND ABILITATO='true'"
            Dim sqlComm As New OdbcCommand(sqlQuery, DB)
            sqlComm.Parameters.AddWithValue("@AZIENDA", Login.Azienda & "")
            sqlComm.Parameters.AddWithValue("@PROGRAMMA", Applicazione & "")
            sqlComm.Parameters.AddWithValue("@GRUPPO", Login.Gruppo & "")
            ' With UseUser False the user parameter is an empty string, so only group-wide rows
            ' with a blank UTENTE match.
            sqlComm.Parameters.AddWithValue("@UTENTE", If(UseUser = True, Login.Utente & "", ""))
            Dim sqlAdapter As New Odbc.OdbcDataAdapter(sqlComm)
            Dim sqlTable As New DataTable
            sqlAdapter.Fill(sqlTable)
            If sqlTable.Rows.Count > 0 Then
                For Each sqlRow As DataRow In sqlTable.Rows
                    ' The same MODULO on several rows is kept once; which row wins does not
                    ' matter, since every stored value is True.
                    If Not AppMod.ContainsKey(sqlRow("MODULO")) Then
                        AppMod.Add(sqlRow("MODULO"), True)
                    End If
                Next
            Else
                If UseUser Then
                    ' The fallback drops the user filter and passes ExcludeDefaultApps True, so
                    ' the default query runs once in this outer call rather than also inside the
                    ' recursion.
                    AppMod = GetUserModules(DB, Applicazione, False, True)
                End If
            End If
            ' Company defaults, stored with blank GRUPPO and UTENTE, are used only when nothing
            ' more specific was found, the caller did not exclude them, and the logged-in user is
            ' not of the Esterno type. External users without specific rows get an empty
            ' dictionary.
            If Not ExcludeDefaultApps AndAlso AppMod.Count = 0 AndAlso Login.TipoUtente <> TipologiaUtente.Esterno Then
                sqlQuery = "SELECT * FROM pw_accessi_mod WHERE AZIENDA=?"
                sqlQuery &= " AND PROGRAMMA=? AND GRUPPO='' AND UTENTE='' AND ABILITATO='true'"
                sqlComm = New OdbcCommand(sqlQuery, DB)
                sqlComm.Parameters.AddWithValue("@AZIENDA", Login.Azienda & "")
                sqlComm.Parameters.AddWithValue("@PROGRAMMA", Applicazione & "")
                sqlAdapter = New Odbc.OdbcDataAdapter(sqlComm)
                sqlTable = New DataTable
                sqlAdapter.Fill(sqlTable)
                If sqlTable.Rows.Count > 0 Then
                    For Each sqlRow As DataRow In sqlTable.Rows
                        If Not AppMod.ContainsKey(sqlRow("MODULO")) Then AppMod.Add(sqlRow("MODULO"), True)
                    Next
                End If
            End If
            Return AppMod
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection from Login.DBString, delegates to the explicit-identity overload,
    ''' and closes the connection on every path through Finally. Errors are logged and give Nothing.
    ''' </summary>
    Public Function GetUserModules(ByVal Azienda As String, ByVal Gruppo As String, ByVal Utente As String, ByVal Applicazione As String, UseUser As Boolean, Optional ByVal ExcludeDefaultApps As Boolean = False) As Dictionary(Of String, String)
        Dim DB As New OdbcConnection
        Try
            DB.ConnectionString = Login.DBString
            DB.Open()
            Dim Res As Dictionary(Of String, String) = GetUserModules(DB, Azienda, Gruppo, Utente, Applicazione, UseUser, ExcludeDefaultApps)
            DB.Close()
            Return Res
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Resolves modules the same way as the Login-based overload, but with company, group and user
    ''' passed in, so it can answer for any user. Unlike that overload, it applies company defaults
    ''' whatever the user type.
    ''' </summary>
    Public Function GetUserModules(ByRef DB As OdbcConnection, ByVal Azienda As String, ByVal Gruppo As String, ByVal Utente As String, ByVal Applicazione As String, UseUser As Boolean, Optional ByVal ExcludeDefaultApps As Boolean = False) As Dictionary(Of String, String)
        Try
            Dim AppMod As New Dictionary(Of String, String)
            'GRUPPO
            Dim sqlQuery As String = "SELECT * FROM pw_accessi_mod WHERE AZIENDA=?"
            sqlQuery &= " AND PROGRAMMA=?"
            sqlQuery &= " AND GRUPPO=?"
            sqlQuery &= " AND UTENTE=?"
            sqlQuery &= " AND ABILITATO='true'"
            Dim sqlComm As New OdbcCommand(sqlQuery, DB)
            sqlComm.Parameters.AddWithValue("@AZIENDA", Azienda & "")
            sqlComm.Parameters.AddWithValue("@PROGRAMMA", Applicazione & "")
            sqlComm.Parameters.AddWithValue("@GRUPPO", Gruppo & "")
            sqlComm.Parameters.AddWithValue("@UTENTE", If(UseUser = True, Utente & "", ""))
            Dim sqlAdapter As New Odbc.OdbcDataAdapter(sqlComm)
            Dim sqlTable As New DataTable
            sqlAdapter.Fill(sqlTable)
            If sqlTable.Rows.Count > 0 Then
                For Each sqlRow In sqlTable.Rows
                    If Not AppMod.ContainsKey(sqlRow("MODULO")) Then
                        AppMod.Add(sqlRow("MODULO"), True)
                    End If
                Next
            Else
                If UseUser Then
                    ' Falls back to group-wide rows, passing ExcludeDefaultApps True so the
                    ' default query runs only once, in this call.
                    AppMod = GetUserModules(DB, Azienda, Gruppo, Utente, Applicazione, False, True)
                End If
            End If
            If Not ExcludeDefaultApps AndAlso AppMod.Count = 0 Then
                sqlQuery = "SELECT * FROM pw_accessi_mod WHERE AZIENDA=?"
                sqlQuery &= " AND PROGRAMMA=? AND GRUPPO='' AND UTENTE='' AND ABILITATO='true'"
                sqlComm = New OdbcCommand(sqlQuery, DB)
                sqlComm.Parameters.AddWithValue("@AZIENDA", Azienda & "")
                sqlComm.Parameters.AddWithValue("@PROGRAMMA", Applicazione & "")
                sqlAdapter = New Odbc.OdbcDataAdapter(sqlComm)
                sqlTable = New DataTable
                sqlAdapter.Fill(sqlTable)
                If sqlTable.Rows.Count > 0 Then
                    For Each sqlRow As DataRow In sqlTable.Rows
                        If Not AppMod.ContainsKey(sqlRow("MODULO")) Then AppMod.Add(sqlRow("MODULO"), True)
                    Next
                End If
            End If
            Return AppMod
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Connection-owning wrapper for the list overload below, following the same open, delegate and
    ''' close-in-Finally pattern.
    ''' </summary>
    Public Function GetUserAppModuleAutList(ByVal Azienda As String, ByVal Gruppo As String, ByVal Utente As String, Optional ByVal ExcludeDefaultApps As Boolean = False) As ArrayList
        Dim DB As New OdbcConnection
        Try
            DB.ConnectionString = Login.DBString
            DB.Open()
            Dim Res As ArrayList = GetUserAppModuleAutList(DB, Azienda, Gruppo, Utente, ExcludeDefaultApps)
            DB.Close()
            Return Res
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds one flat list of "PROGRAMMA_MODULO" strings covering all programs for the group,
    ''' including rows for the user and rows with a blank or NULL user. Company defaults are then
    ''' added only for programs that had none of those rows, so a program configured for the group
    ''' is not widened by its defaults. Example: rows A/M1, A/M2 and B/M1 give A_M1, A_M2, B_M1 and
    ''' PrgList {A, B}; a default C/M3 is then added, while a default A/M9 is not.
    ''' </summary>
    Public Function GetUserAppModuleAutList(ByRef DBsys As OdbcConnection, ByVal Azienda As String, ByVal Gruppo As String, ByVal Utente As String, Optional ByVal ExcludeDefaultApps As Boolean = False) As ArrayList
        Try
            Dim AppMod As New ArrayList
            Dim PrgList As New List(Of String)
            'GRUPPO
            Dim sqlQuery As String = "SELECT * FROM pw_accessi_mod WHERE AZIENDA=?"
            sqlQuery &= " AND GRUPPO=?"
            ' Unlike GetUserModules, user-level and group-level rows are merged here, and a NULL
            ' UTENTE counts as a blank one.
            sqlQuery &= " AND (UTENTE=? OR UTENTE='' OR UTENTE IS NULL)"
            sqlQuery &= " AND ABILITATO='true'"
            Dim sqlComm As New OdbcCommand(sqlQuery, DBsys)
            sqlComm.Parameters.AddWithValue("@AZIENDA", Azienda & "")
            sqlComm.Parameters.AddWithValue("@GRUPPO", Gruppo & "")
            sqlComm.Parameters.AddWithValue("@UTENTE", Utente & "")
            Dim sqlAdapter As New Odbc.OdbcDataAdapter(sqlComm)
            Dim sqlTable As New DataTable
            sqlAdapter.Fill(sqlTable)
            For Each sqlRow As DataRow In sqlTable.Rows
                ' PrgList records each program seen so the default query below can exclude it.
                If Not PrgList.Contains(sqlRow("PROGRAMMA")) Then PrgList.Add(sqlRow("PROGRAMMA"))
                If Not AppMod.Contains(sqlRow("PROGRAMMA") & "_" & sqlRow("MODULO")) Then
                    AppMod.Add(sqlRow("PROGRAMMA") & "_" & sqlRow("MODULO"))
                End If
            Next
            If Not ExcludeDefaultApps Then
                ' An empty NOT IN () list is not valid SQL, so when no program was seen a single
                ' empty string is used instead. It excludes only a program named '', which lets
                ' every other default through.
                Dim PrgValues As List(Of String) = If(PrgList.Count > 0, PrgList, New List(Of String) From {""})
                ' One ? placeholder is generated per program. ODBC binds parameters by position,
                ' so the loop below must add them in list order, after the AZIENDA parameter that
                ' fills the first ?.
                sqlQuery = "SELECT * FROM pw_accessi_mod WHERE AZIENDA=? AND GRUPPO='' AND UTENTE='' AND ABILITATO='true'" &
                    " AND PROGRAMMA NOT IN (" & String.Join(",", PrgValues.Select(Function(Prg) "?")) & ")"
                sqlComm = New OdbcCommand(sqlQuery, DBsys)
                sqlComm.Parameters.AddWithValue("@AZIENDA", Azienda & "")
                For PrgIndex As Integer = 0 To PrgValues.Count - 1
                    sqlComm.Parameters.AddWithValue("@PROGRAMMA" & PrgIndex, PrgValues(PrgIndex))
                Next
                sqlAdapter = New Odbc.OdbcDataAdapter(sqlComm)
                sqlTable = New DataTable
                sqlAdapter.Fill(sqlTable)
                If sqlTable.Rows.Count > 0 Then
                    For Each sqlRow As DataRow In sqlTable.Rows
                        If Not AppMod.Contains(sqlRow("PROGRAMMA") & "_" & sqlRow("MODULO")) Then AppMod.Add(sqlRow("PROGRAMMA") & "_" & sqlRow("MODULO"))
                    Next
                End If
            End If
            Return AppMod
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Gestione Funzioni Applicazione"

    ''' <summary>
    ''' Opens a connection and resolves functions for the logged-in user through the overload that
    ''' takes company, group and user from Login.
    ''' </summary>
    Public Function GetFunctions(Applicazione As String, Optional GruppoFunzioni As String = "", Optional UseUser As Boolean = True, Optional ByVal ExcludeDefaultApps As Boolean = False) As Dictionary(Of String, String)
        Dim DB As New OdbcConnection
        Try
            DB.ConnectionString = Login.DBString
            DB.Open()
            Dim Res As Dictionary(Of String, String) = GetFunctions(DB, Applicazione, GruppoFunzioni, UseUser, ExcludeDefaultApps)
            DB.Close()
            Return Res
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs on the caller's connection and fills company, group and user from Login before
    ''' delegating to the full overload.
    ''' </summary>
    Public Function GetFunctions(ByRef DB As OdbcConnection, ByVal Applicazione As String, Optional ByVal GruppoFunzioni As String = "", Optional ByVal UseUser As Boolean = True, Optional ByVal ExcludeDefaultApps As Boolean = False) As Dictionary(Of String, String)
        Try
            Return GetFunctions(DB, Login.Azienda, Login.Gruppo, Login.Utente, Applicazione, GruppoFunzioni, UseUser, ExcludeDefaultApps)
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Connection-owning variant for an explicit company, group and user, closing the connection in
    ''' Finally.
    ''' </summary>
    Public Function GetFunctions(ByVal Azienda As String, ByVal Gruppo As String, ByVal Utente As String, ByVal Applicazione As String, ByVal GruppoFunzioni As String, UseUser As Boolean, Optional ByVal ExcludeDefaultApps As Boolean = False) As Dictionary(Of String, String)
        Dim DB As New OdbcConnection
        Try
            DB.ConnectionString = Login.DBString
            DB.Open()
            Dim Res As Dictionary(Of String, String) = GetFunctions(DB, Azienda, Gruppo, Utente, Applicazione, GruppoFunzioni, UseUser, ExcludeDefaultApps)
            DB.Close()
            Return Res
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps function names to their VALORE for a program, optionally limited to one function group;
    ''' an empty or Nothing GruppoFunzioni means all groups. User rows and group rows with a blank
    ''' user come from one query and are merged, with the user's value taking precedence. Company
    ''' defaults are read only when that query returned no rows at all.
    ''' </summary>
    Public Function GetFunctions(ByRef DB As OdbcConnection, ByVal Azienda As String, ByVal Gruppo As String, ByVal Utente As String, ByVal Applicazione As String, ByVal GruppoFunzioni As String, ByVal UseUser As Boolean, Optional ByVal ExcludeDefaultApps As Boolean = False) As Dictionary(Of String, String)
        Try
            Dim AppFunc As New Dictionary(Of String, String)
            Dim sqlQuery As String = ""
            sqlQuery &= "SELECT FUNZIONE,VALORE FROM pw_accessi_fun"
            sqlQuery &= " WHERE PROGRAMMA=?"
            sqlQuery &= " AND AZIENDA=?"
            sqlQuery &= " AND GRUPPO=?"
            If GruppoFunzioni IsNot Nothing AndAlso GruppoFunzioni <> "" Then
                sqlQuery &= " AND GRUPPOFUNZIONI=?"
            End If
            ' The parameter for this placeholder is added last, so the positional order stays
            ' correct whether or not the GRUPPOFUNZIONI condition is present.
            sqlQuery &= " AND (UTENTE=? OR UTENTE='')"
            ' UTENTE DESC puts rows with a non-blank user before the blank group rows. Since only
            ' the first value per FUNZIONE is kept, a user setting overrides the group one.
            ' Example: rows (U1, F, 5) and ('', F, 2) yield F = 5.
            sqlQuery &= " ORDER BY UTENTE DESC,FUNZIONE ASC"
            Dim sqlComm As New OdbcCommand(sqlQuery, DB)
            ' Applicazione is trimmed without a null check, so a Nothing value throws here and the
            ' method logs it and returns Nothing.
            sqlComm.Parameters.AddWithValue("@PROGRAMMA", Applicazione.Trim)
            sqlComm.Parameters.AddWithValue("@AZIENDA", Azienda & "")
            sqlComm.Parameters.AddWithValue("@GRUPPO", Gruppo & "")
            If GruppoFunzioni IsNot Nothing AndAlso GruppoFunzioni <> "" Then
                sqlComm.Parameters.AddWithValue("@GRUPPOFUNZIONI", GruppoFunzioni)
            End If
            sqlComm.Parameters.AddWithValue("@UTENTE", If(UseUser = True, Utente & "", ""))
            Dim sqlAdapter As New Odbc.OdbcDataAdapter(sqlComm)
            Dim sqlTable As New DataTable
            sqlAdapter.Fill(sqlTable)
            If sqlTable.Rows.Count > 0 Then
                For Each sqlRow As DataRow In sqlTable.Rows
                    ' Rows whose FUNZIONE is blank or only whitespace are skipped and never become
                    ' keys.
                    If (sqlRow("FUNZIONE") & "").ToString.Trim <> "" Then
                        If Not AppFunc.ContainsKey(sqlRow("FUNZIONE")) Then
                            AppFunc.Add(sqlRow("FUNZIONE") & "", sqlRow("VALORE") & "")
                        End If
                    End If
                Next
            Else
                ' Defaults are consulted only when the first query returned zero rows. If it
                ' returned rows that were all skipped as blank, the result stays empty.
                If Not ExcludeDefaultApps Then
                    sqlQuery = "SELECT FUNZIONE,VALORE FROM pw_accessi_fun WHERE PROGRAMMA=? AND AZIENDA=? AND GRUPPO='' AND UTENTE=''"
                    If GruppoFunzioni IsNot Nothing AndAlso GruppoFunzioni <> "" Then
                        sqlQuery &= " AND GRUPPOFUNZIONI=?"
                    End If
                    sqlQuery &= " ORDER BY UTENTE DESC,FUNZIONE ASC"
                    sqlComm = New OdbcCommand(sqlQuery, DB)
                    sqlComm.Parameters.AddWithValue("@PROGRAMMA", Applicazione.Trim)
                    sqlComm.Parameters.AddWithValue("@AZIENDA", Azienda & "")
                    If GruppoFunzioni IsNot Nothing AndAlso GruppoFunzioni <> "" Then
                        sqlComm.Parameters.AddWithValue("@GRUPPOFUNZIONI", GruppoFunzioni)
                    End If
                    sqlAdapter = New Odbc.OdbcDataAdapter(sqlComm)
                    sqlTable = New DataTable
                    sqlAdapter.Fill(sqlTable)
                    If sqlTable.Rows.Count > 0 Then
                        For Each sqlRow As DataRow In sqlTable.Rows
                            If (sqlRow("FUNZIONE") & "").ToString.Trim <> "" Then
                                If Not AppFunc.ContainsKey(sqlRow("FUNZIONE")) Then AppFunc.Add(sqlRow("FUNZIONE") & "", sqlRow("VALORE") & "")
                            End If
                        Next
                    End If
                End If
            End If
            Return AppFunc
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Connection-owning wrapper that passes no transaction. Errors are logged under the fixed name
    ''' PWNET and give Nothing.
    ''' </summary>
    Public Function RecuperaFunzioneApplicazione(ByVal Azienda As String, ByVal Gruppo As String, ByVal Utente As String, ByVal Applicazione As String, ByVal GruppoFunzioni As String, ByVal Funzione As String, Optional ByVal ExcludeDefaultApps As Boolean = False) As Object
        Dim DB As New OdbcConnection
        Try
            DB.ConnectionString = Login.DBString
            DB.Open()
            Dim Res As Object = RecuperaFunzioneApplicazione(DB, Nothing, Azienda, Gruppo, Utente, Applicazione, GruppoFunzioni, Funzione, ExcludeDefaultApps)
            DB.Close()
            Return Res
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Nothing
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a single VALORE for an exact company, group, user, program, function group and
    ''' function. It falls back to the company default, with blank group and user, for the same
    ''' program, function group and function. Each key is matched exactly, so an empty
    ''' GruppoFunzioni matches only rows stored with an empty function group, and a group-level
    ''' value needs Utente passed as an empty string. The result is Nothing when no matching row
    ''' exists or on error.
    ''' </summary>
    Public Function RecuperaFunzioneApplicazione(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal Azienda As String, ByVal Gruppo As String, ByVal Utente As String, ByVal Applicazione As String, ByVal GruppoFunzioni As String, ByVal Funzione As String, Optional ByVal ExcludeDefaultApps As Boolean = False) As Object
        Try
            Dim sqlQuery As String = ""
            Dim sqlComm As OdbcCommand = Nothing
            Dim sqlValDef As Object = Nothing

            If Not ExcludeDefaultApps Then
                sqlQuery = "SELECT VALORE FROM pw_accessi_fun"
                ' Values are embedded as quoted literals after passing through ValidateString with
                ' the SQL match type; Nothing is turned into an empty string first.
                sqlQuery &= " WHERE AZIENDA='" & ValidateString(If(Azienda, ""), MatchType.SQL) & "'"
                sqlQuery &= " AND GRUPPO='' AND UTENTE=''"
                sqlQuery &= " AND PROGRAMMA='" & ValidateString(If(Applicazione, ""), MatchType.SQL) & "'"
                sqlQuery &= " AND GRUPPOFUNZIONI='" & ValidateString(If(GruppoFunzioni, ""), MatchType.SQL) & "'"
                sqlQuery &= " AND FUNZIONE='" & ValidateString(If(Funzione, ""), MatchType.SQL) & "'"
                sqlComm = New OdbcCommand(sqlQuery, DBsys, DBsysTran)
                ' ExecuteScalar returns the first column of the first row, or Nothing when no row
                ' matches.
                sqlValDef = sqlComm.ExecuteScalar
            End If

            sqlQuery = "SELECT VALORE FROM pw_accessi_fun"
            sqlQuery &= " WHERE AZIENDA='" & ValidateString(If(Azienda, ""), MatchType.SQL) & "'"
            sqlQuery &= " AND GRUPPO='" & ValidateString(If(Gruppo, ""), MatchType.SQL) & "'"
            sqlQuery &= " AND UTENTE='" & ValidateString(If(Utente, ""), MatchType.SQL) & "'"
            sqlQuery &= " AND PROGRAMMA='" & ValidateString(If(Applicazione, ""), MatchType.SQL) & "'"
            sqlQuery &= " AND GRUPPOFUNZIONI='" & ValidateString(If(GruppoFunzioni, ""), MatchType.SQL) & "'"
            sqlQuery &= " AND FUNZIONE='" & ValidateString(If(Funzione, ""), MatchType.SQL) & "'"
            sqlComm = New OdbcCommand(sqlQuery, DBsys, DBsysTran)
            Dim sqlValApp As New Object
            sqlValApp = sqlComm.ExecuteScalar
            ' If() replaces only Nothing, so an exact row whose VALORE is NULL returns DBNull
            ' rather than the default.
            Return If(sqlValApp, sqlValDef)
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and a transaction, runs the delete, and commits only when the inner call
    ''' reports success. A False result is turned into an exception so that the single Catch
    ''' performs the rollback.
    ''' </summary>
    Public Function EliminaFunzioneApplicazione(ByVal Azienda As String, ByVal Gruppo As String, ByVal Utente As String, ByVal Applicazione As String, ByVal GruppoFunzioni As String, ByVal Funzione As String) As Boolean
        Dim DB As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DB.ConnectionString = Login.DBString
            DB.Open()
            DBTran = DB.BeginTransaction()
            If EliminaFunzioneApplicazione(DB, DBTran, Azienda, Gruppo, Utente, Applicazione, GruppoFunzioni, Funzione) = False Then
                Throw New Exception("er_EliminaFunzioneApplicazione")
            End If
            DBTran.Commit()
            DB.Close()
            Return True
        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            LogRecord(ex, "PWNET")
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes rows matching company, group, user and program exactly. A blank or whitespace-only
    ''' GruppoFunzioni or Funzione drops that condition and widens the delete. Example: Funzione ""
    ''' with GruppoFunzioni "G1" removes every function in G1 for that scope, and with both blank
    ''' all of the program's functions for it are removed. Returns True even when no row matched;
    ''' errors are logged and give False, leaving the rollback to the caller.
    ''' </summary>
    Public Function EliminaFunzioneApplicazione(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal Azienda As String, ByVal Gruppo As String, ByVal Utente As String, ByVal Applicazione As String, ByVal GruppoFunzioni As String, ByVal Funzione As String) As Boolean
        Try
            Dim sqlQuery As String = "DELETE FROM pw_accessi_fun"
            sqlQuery &= " WHERE AZIENDA=?"
            sqlQuery &= " AND GRUPPO=?"
            sqlQuery &= " AND UTENTE=?"
            sqlQuery &= " AND PROGRAMMA=?"
            If (If(GruppoFunzioni, "")).Trim <> "" Then
                sqlQuery &= " AND GRUPPOFUNZIONI=?"
            End If
            If (If(Funzione, "")).Trim <> "" Then
                sqlQuery &= " AND FUNZIONE=?"
            End If
            ' Parameters below are added under the same blank checks as the conditions above, so
            ' their positions line up with the ? placeholders.
            Dim sqlComm As New OdbcCommand(sqlQuery, DBsys, DBsysTran)
            sqlComm.Parameters.AddWithValue("@AZIENDA", Azienda & "")
            sqlComm.Parameters.AddWithValue("@GRUPPO", Gruppo & "")
            sqlComm.Parameters.AddWithValue("@UTENTE", Utente & "")
            sqlComm.Parameters.AddWithValue("@PROGRAMMA", Applicazione & "")
            If (If(GruppoFunzioni, "")).Trim <> "" Then
                sqlComm.Parameters.AddWithValue("@GRUPPOFUNZIONI", GruppoFunzioni)
            End If
            If (If(Funzione, "")).Trim <> "" Then
                sqlComm.Parameters.AddWithValue("@FUNZIONE", Funzione)
            End If
            sqlComm.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps a single insert in its own connection and transaction and commits on success. A False
    ''' from the inner call is raised so that the Catch rolls back.
    ''' </summary>
    Public Function InserisciFunzioneApplicazione(ByVal Azienda As String, ByVal Gruppo As String, ByVal Utente As String, ByVal Applicazione As String, ByVal GruppoFunzioni As String, ByVal Funzione As String, ByVal Valore As String) As Boolean
        Dim DB As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DB.ConnectionString = Login.DBString
            DB.Open()
            DBTran = DB.BeginTransaction()
            If InserisciFunzioneApplicazione(DB, DBTran, Azienda, Gruppo, Utente, Applicazione, GruppoFunzioni, Funzione, Valore) = False Then
                Throw New Exception("er_InserisciFunzioneApplicazione")
            Else
                DBTran.Commit()
            End If
            DB.Close()
            Return True
        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            LogRecord(ex, "PWNET")
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one row with all seven columns, storing each Nothing argument as an empty string
    ''' after ValidateString. No existing row is looked up first, so whether a second row with the
    ''' same keys is accepted depends on the table's own constraints.
    ''' </summary>
    Public Function InserisciFunzioneApplicazione(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal Azienda As String, ByVal Gruppo As String, ByVal Utente As String, ByVal Applicazione As String, ByVal GruppoFunzioni As String, ByVal Funzione As String, ByVal Valore As String) As Boolean
        Try
            Dim sqlQuery As String = ""
            sqlQuery &= "INSERT INTO pw_accessi_fun (AZIENDA,GRUPPO,UTENTE,PROGRAMMA,GRUPPOFUNZIONI,FUNZIONE,VALORE)"
            sqlQuery &= " VALUES("
            sqlQuery &= "'" & ValidateString(If(Azienda, ""), MatchType.SQL) & "',"
            sqlQuery &= "'" & ValidateString(If(Gruppo, ""), MatchType.SQL) & "',"
            sqlQuery &= "'" & ValidateString(If(Utente, ""), MatchType.SQL) & "',"
            sqlQuery &= "'" & ValidateString(If(Applicazione, ""), MatchType.SQL) & "',"
            sqlQuery &= "'" & ValidateString(If(GruppoFunzioni, ""), MatchType.SQL) & "',"
            sqlQuery &= "'" & ValidateString(If(Funzione, ""), MatchType.SQL) & "',"
            sqlQuery &= "'" & ValidateString(If(Valore, ""), MatchType.SQL) & "')"
            'RECORD
            Dim sqlComm As New OdbcCommand(sqlQuery, DBsys, DBsysTran)
            ' Any count other than exactly one affected row is treated as failure and reported as
            ' False through the Catch.
            If sqlComm.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciAttivazioneModuloApplicazione")
            End If
            Return True
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and hands it to the overload that manages the transaction; Finally closes
    ''' the connection on every path.
    ''' </summary>
    Public Function ModificaFunzioneApplicazione(ByVal Azienda As String, ByVal Gruppo As String, ByVal Utente As String, ByVal Programma As String, ByVal GruppoFunzioni As String, ByVal Funzione As String, ByVal Valore As String) As Boolean
        Dim DB As New OdbcConnection
        Try
            DB.ConnectionString = Login.DBString
            DB.Open()
            Dim Res As Boolean = ModificaFunzioneApplicazione(DB, Azienda, Gruppo, Utente, Programma, GruppoFunzioni, Funzione, Valore)
            DB.Close()
            Return Res
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Starts a transaction on the caller's open connection and passes it to the overload that
    ''' takes one. The commit follows any normal return, so a False result is still committed; only
    ''' an exception reaches the rollback. The connection is left open for the caller.
    ''' </summary>
    Public Function ModificaFunzioneApplicazione(ByVal DBSys As OdbcConnection, ByVal Azienda As String, ByVal Gruppo As String, ByVal Utente As String, ByVal Programma As String, ByVal GruppoFunzioni As String, ByVal Funzione As String, ByVal Valore As String) As Boolean
        Dim TranSys As OdbcTransaction = Nothing
        Try
            TranSys = DBSys.BeginTransaction
            Dim Res As Boolean = ModificaFunzioneApplicazione(DBSys, TranSys, Azienda, Gruppo, Utente, Programma, GruppoFunzioni, Funzione, Valore)
            TranSys.Commit()
            Return Res
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            If TranSys IsNot Nothing Then TranSys.Rollback()
            Return False
        End Try
    End Function
#End Region
End Class
