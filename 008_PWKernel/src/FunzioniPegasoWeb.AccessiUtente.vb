' Reads and updates a user's access rows in pw_accessi, each tying a user to a company (AZIENDA)
' and a group (GRUPPO). Most operations come as layered overloads. The outermost opens an ODBC
' connection from Login.DBString, and for writes a transaction; the middle one supplies no
' transaction; the innermost runs the SQL on whatever connection and transaction it is given, so
' callers can chain several steps in one transaction. Every method catches its own exceptions,
' logs them through Utility.LogRecord and reports failure as False or Nothing instead of throwing.
' Several methods read the class-level Login and Utility members, so these must already be set
' before they are called.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System.Data.Odbc
Imports System.IO
Imports TelnoVan



Partial Public Class FunzioniPegasoWeb
    ' Utilities


    Public Function ModificaAccesso(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal Accesso As StrutturaAccesso) As Boolean
        ' Rebuilds the shared Utility from the given Login, so the inner overload and the logging
        ' in the Catch both use this caller's login.
        Utility = New TelnoVan.TelnoVan(Login)
        Dim DBSys As OdbcConnection = New OdbcConnection
        ' DBSysTran stays Nothing until BeginTransaction succeeds, which is how the Catch knows
        ' whether there is anything to roll back.
        Dim DBSysTran As OdbcTransaction = Nothing
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            DBSysTran = DBSys.BeginTransaction

            ' The inner overload catches its own errors and only returns False, so this throw is
            ' what sends a failed update into the Catch and its rollback.
            If ModificaAccesso(DBSys, DBSysTran, Login, Accesso) = False Then
                Throw New Exception("er_ModificaAccesso_" & Accesso.Utente)
            End If

            DBSysTran.Commit()
            DBSys.Close()
            Return True
        Catch ex As Exception
            If DBSysTran IsNot Nothing Then
                DBSysTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on every path and closes the connection when an exception skipped the Close
            ' inside the Try.
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try

    End Function

    ''' <summary>
    ''' Updates the single pw_accessi row matched by the Utente, Azienda and Gruppo of Accesso (not
    ''' by its Chiave), inside the caller's connection and transaction. On failure it logs and
    ''' returns False but does not roll back, because the caller owns the transaction. Here Login is
    ''' the parameter, not the class member.
    ''' </summary>
    Public Function ModificaAccesso(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal Accesso As StrutturaAccesso) As Boolean
        Try

            Dim sSql As String = "UPDATE pw_accessi SET "
            ' The start program defaults to DESKTOP when Accesso.ProgrammaAvvio is Nothing or
            ' empty; any other value is written as given.
            Dim ProgrammaAvvio As String = "DESKTOP"
            If (Accesso.ProgrammaAvvio Is Nothing) = False Then
                If (Accesso.ProgrammaAvvio = "") = False Then
                    ProgrammaAvvio = Accesso.ProgrammaAvvio
                End If
            End If

            sSql = sSql & " PROGRAMMA='" & Utility.ValidateString(ProgrammaAvvio, TelnoVan.TelnoVan.MatchType.SqlString) & "',"

            ' PWPROGRAMMA, PWDATA and PWUTENTE stamp every update with a fixed program name, the
            ' database's current time and the login user.
            sSql = sSql & " PWPROGRAMMA='GestionePegasoWeb',"
            sSql = sSql & " PWDATA=CURRENT_TIMESTAMP,"
            ' ODBC binds ? markers by position, not by name, so the four parameters added below
            ' must stay in the order PWUTENTE, UTENTE, AZIENDA, GRUPPO in which the markers appear
            ' in the statement.
            sSql = sSql & " PWUTENTE=?,"
            sSql = sSql & " TIMEOUT='" & Utility.ValidateString(Accesso.TimeOut, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            sSql = sSql & " CDICOSTODEFAULT='" & Utility.ValidateString(Accesso.CentroDiCostoDefault, TelnoVan.TelnoVan.MatchType.SqlString) & "',"

            ' A Pagina of 0 is treated as unset and replaced by 1, so Pagina 0 is written as 1
            ' while Pagina 3 is written as 3.
            Dim Pagina As Integer = 1
            If Accesso.Pagina <> 0 Then
                Pagina = Accesso.Pagina
            End If
            sSql = sSql & " PAGINA='" & Utility.ValidateString(Pagina, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            ' PREDEFINITO is an integer column, so the converted Boolean is appended without
            ' quotes; it is the last SET item, hence no trailing comma before WHERE.
            sSql = sSql & " PREDEFINITO = " & Utility.Convert_BooleanToInt(Accesso.Predefinito) ' Interi
            sSql = sSql & " WHERE UTENTE=? AND AZIENDA=? AND GRUPPO=?"

            Dim Comando As New Odbc.OdbcCommand(sSql, DBSys, DBSysTran)
            ' Nothing strings are sent as empty strings.
            Comando.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            Comando.Parameters.AddWithValue("@UTENTE", If(Accesso.Utente, ""))
            Comando.Parameters.AddWithValue("@AZIENDA", If(Accesso.Azienda, ""))
            Comando.Parameters.AddWithValue("@GRUPPO", If(Accesso.Gruppo, ""))

            ' Exactly one affected row counts as success. Zero rows (no match) or more than one
            ' raises er_modificaaccesso, which the Catch turns into False.
            If Comando.ExecuteNonQuery() = 1 Then
                Return True
            Else
                Throw New Exception("er_modificaaccesso")
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Marks one access as cancelled by writing A into its STATO through Utility.SetFlag, in its
    ''' own transaction that is committed only when SetFlag returns 1.
    ''' </summary>
    Public Function AnnullaAccesso(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal Accesso As StrutturaAccesso) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Dim DBSys As OdbcConnection = New OdbcConnection
        Dim DBSysTran As OdbcTransaction = Nothing
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            DBSysTran = DBSys.BeginTransaction

            ' Each condition is a complete quoted SQL fragment handed to SetFlag; Nothing keys are
            ' replaced by empty strings before ValidateString.
            Dim sWhere As New Collections.Specialized.StringCollection
            sWhere.Add("UTENTE='" & Utility.ValidateString(IIf(Accesso.Utente Is Nothing, "", Accesso.Utente), TelnoVan.TelnoVan.MatchType.SqlString) & "'")
            sWhere.Add("AZIENDA='" & Utility.ValidateString(IIf(Accesso.Azienda Is Nothing, "", Accesso.Azienda), TelnoVan.TelnoVan.MatchType.SqlString) & "'")
            sWhere.Add("GRUPPO='" & Utility.ValidateString(IIf(Accesso.Gruppo Is Nothing, "", Accesso.Gruppo), TelnoVan.TelnoVan.MatchType.SqlString) & "'")

            ' The list queries in this file select only rows whose STATO is null or empty, so a
            ' row flagged A no longer appears in them. Any result other than 1 is thrown and
            ' rolled back.
            If Utility.SetFlag(DBSys, DBSysTran, "pw_accessi", "A", "STATO", sWhere) <> 1 Then Throw New Exception("er_annullaaccesso")

            DBSysTran.Commit()
            DBSys.Close()
            Return True
        Catch ex As Exception
            If DBSysTran IsNot Nothing Then
                DBSysTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Mirror of AnnullaAccesso that writes an empty STATO on the matched row, so the row again
    ''' satisfies the STATO IS NULL OR STATO = '' filter of the list queries.
    ''' </summary>
    Public Function RipristinaAccesso(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal Accesso As StrutturaAccesso) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Dim DBSys As OdbcConnection = New OdbcConnection
        Dim DBSysTran As OdbcTransaction = Nothing
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            DBSysTran = DBSys.BeginTransaction

            Dim sWhere As New Collections.Specialized.StringCollection
            sWhere.Add("UTENTE='" & Utility.ValidateString(IIf(Accesso.Utente Is Nothing, "", Accesso.Utente), TelnoVan.TelnoVan.MatchType.SqlString) & "'")
            sWhere.Add("AZIENDA='" & Utility.ValidateString(IIf(Accesso.Azienda Is Nothing, "", Accesso.Azienda), TelnoVan.TelnoVan.MatchType.SqlString) & "'")
            sWhere.Add("GRUPPO='" & Utility.ValidateString(IIf(Accesso.Gruppo Is Nothing, "", Accesso.Gruppo), TelnoVan.TelnoVan.MatchType.SqlString) & "'")

            If Utility.SetFlag(DBSys, DBSysTran, "pw_accessi", "", "STATO", sWhere) <> 1 Then Throw New Exception("er_ripristinaaccesso")

            DBSysTran.Commit()
            DBSys.Close()
            Return True
        Catch ex As Exception
            If DBSysTran IsNot Nothing Then
                DBSysTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Makes the given company and group the user's only default access in a single transaction, so
    ''' either all flag changes are kept or none are. It takes the connection string from the
    ''' class-level Login, not from a parameter.
    ''' </summary>
    Public Function AggiornaAccessoPredefinito(ByVal Utente As String, ByVal Gruppo As String, ByVal Azienda As String) As Boolean
        Dim DBSys As OdbcConnection = New OdbcConnection
        Dim DBsystran As OdbcTransaction = Nothing
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            DBsystran = DBSys.BeginTransaction
            ' A False from the inner overload may follow updates already done in this transaction,
            ' so it is thrown to reach the rollback.
            If AggiornaAccessoPredefinito(DBSys, DBsystran, Utente, Gruppo, Azienda) = False Then
                Throw New Exception("er_AggiornaAccessoPredefinito_" & Utente & "_" & Gruppo & "_" & Azienda)
            End If
            DBsystran.Commit()
            DBSys.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBsystran IsNot Nothing Then
                DBsystran.Rollback()
            End If
            Return False
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Walks the user's active accesses and rewrites only those whose Predefinito flag must change.
    ''' Example: rows (A1,G1,default) and (A1,G2,not default), called with A1 and G2: the first is
    ''' set False and the second True, giving two updates; called with A1 and G1, nothing is
    ''' written.
    ''' </summary>
    Public Function AggiornaAccessoPredefinito(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal Utente As String, ByVal Gruppo As String, ByVal Azienda As String) As Boolean
        Try
            ' Nothing here means the load failed. An empty list is different: there is nothing to
            ' change and True is returned.
            Dim Accessi As ArrayList = RecuperaListaAccessiUtente(DBSys, DBSysTran, Utente)
            If Accessi Is Nothing Then
                Throw New Exception("er_RecuperaListaAccessiUtente_" & Utente)
            End If

            For Each StrutturaAcces As StrutturaAccesso In Accessi
                ' Company and group are compared after trimming, with Nothing treated as empty, so
                ' padded database values still match the arguments.
                If If(StrutturaAcces.Azienda, "").Trim = If(Azienda, "").Trim AndAlso If(StrutturaAcces.Gruppo, "").Trim = If(Gruppo, "").Trim Then
                    If StrutturaAcces.Predefinito = False Then
                        StrutturaAcces.Predefinito = True
                        ' Any failed update stops the loop; earlier updates stay pending in the
                        ' caller's transaction, which the caller then rolls back.
                        If ModificaAccesso(DBSys, DBSysTran, Login, StrutturaAcces) = False Then Throw New Exception("er_ModificaAccesso_" & StrutturaAcces.Chiave)
                    End If
                ElseIf StrutturaAcces.Predefinito = True Then
                    StrutturaAcces.Predefinito = False
                    If ModificaAccesso(DBSys, DBSysTran, Login, StrutturaAcces) = False Then Throw New Exception("er_ModificaAccesso_" & StrutturaAcces.Chiave)
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection from the class-level Login and returns the user's active accesses,
    ''' or Nothing on error.
    ''' </summary>
    Public Overloads Function RecuperaListaAccessiUtente(ByVal CodUtente As String) As ArrayList
        Dim DBSys As OdbcConnection = New OdbcConnection
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            Dim Testata As ArrayList = RecuperaListaAccessiUtente(DBSys, CodUtente)
            DBSys.Close()
            Return Testata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the query without a transaction by passing Nothing.
    ''' </summary>
    Public Overloads Function RecuperaListaAccessiUtente(ByRef DBSys As OdbcConnection, ByVal CodUtente As String) As ArrayList
        Try
            Dim Accessi As ArrayList = RecuperaListaAccessiUtente(DBSys, Nothing, CodUtente)
            Return Accessi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads every active pw_accessi row (STATO null or empty) for the trimmed user code, with
    ''' default accesses first because of ORDER BY PREDEFINITO DESC. An unknown user yields an empty
    ''' list, while Nothing is kept for errors.
    ''' </summary>
    Public Overloads Function RecuperaListaAccessiUtente(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal CodUtente As String) As ArrayList
        Try
            Dim Select_Ins As String = "SELECT * FROM pw_accessi WHERE (STATO IS NULL OR STATO = '') AND UTENTE = '" & Utility.ValidateString(If(CodUtente, "").Trim, TelnoVan.TelnoVan.MatchType.SqlString) & "' ORDER BY PREDEFINITO DESC"
            Dim comm_ins As OdbcCommand = Nothing
            ' The command joins the transaction only when one is given, so the same query works
            ' both inside and outside a transaction.
            If DBSysTran Is Nothing Then
                comm_ins = New Odbc.OdbcCommand(Select_Ins, DBSys)
            Else
                comm_ins = New OdbcCommand(Select_Ins, DBSys, DBSysTran)
            End If
            Dim da_ins As New OdbcDataAdapter(comm_ins)
            Dim dt_ins As New DataTable
            da_ins.Fill(dt_ins)
            Dim dr_ins As DataRowCollection
            dr_ins = dt_ins.Rows
            Dim dr_row_ins As DataRow

            Dim Accessi As New ArrayList
            For Each dr_row_ins In dr_ins
                ' Each row is mapped through RiempiStrutturaAccesso, keeping the query's order.
                Accessi.Add(RiempiStrutturaAccesso(dr_row_ins))
            Next

            Return Accessi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection from the class-level Login; returns Nothing on error.
    ''' </summary>
    Public Overloads Function RecuperaAccessiUtente(ByVal CodUtente As String) As Collections.Hashtable
        Dim DBSys As OdbcConnection = New OdbcConnection
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            Dim Testata As Collections.Hashtable = RecuperaAccessiUtente(DBSys, CodUtente)
            DBSys.Close()
            Return Testata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    Public Overloads Function RecuperaAccessiUtente(ByRef DBSys As OdbcConnection, ByVal CodUtente As String) As Collections.Hashtable
        Try
            Dim Accessi As Collections.Hashtable = RecuperaAccessiUtente(DBSys, Nothing, CodUtente)
            Return Accessi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a Hashtable keyed by company code whose value is the comma-joined list of that
    ''' company's active groups. Example: rows (A1,G1,1), (A1,G2,0), (A2,G3,0) give A1 -&gt; "G1,G2"
    ''' and A2 -&gt; "G3". Because of the descending PREDEFINITO order, the default group comes
    ''' first in its company's list.
    ''' </summary>
    Public Overloads Function RecuperaAccessiUtente(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal CodUtente As String) As Collections.Hashtable
        Try
            ' DISTINCT applies to company, group and PREDEFINITO together, so a group stored with
            ' two different PREDEFINITO values would be appended twice.
            Dim Select_Ins As String = "SELECT DISTINCT AZIENDA, GRUPPO, PREDEFINITO FROM pw_accessi WHERE (STATO IS NULL OR STATO = '') AND UTENTE = '" & Utility.ValidateString(If(CodUtente, "").Trim, TelnoVan.TelnoVan.MatchType.SqlString) & "' ORDER BY PREDEFINITO DESC"
            Dim comm_ins As OdbcCommand = Nothing
            If DBSysTran Is Nothing Then
                comm_ins = New Odbc.OdbcCommand(Select_Ins, DBSys)
            Else
                comm_ins = New OdbcCommand(Select_Ins, DBSys, DBSysTran)
            End If
            Dim da_ins As New OdbcDataAdapter(comm_ins)
            Dim dt_ins As New DataTable
            da_ins.Fill(dt_ins)
            Dim dr_ins As DataRowCollection
            dr_ins = dt_ins.Rows
            Dim dr_row_ins As DataRow

            Dim Accessi As New Collections.Hashtable
            For Each dr_row_ins In dr_ins
                If Accessi.ContainsKey(dr_row_ins("AZIENDA")) = False Then
                    Accessi.Add(dr_row_ins("AZIENDA"), dr_row_ins("GRUPPO"))
                Else
                    ' With Option Strict Off the Object value is concatenated at run time,
                    ' appending the next group after a comma.
                    Accessi(dr_row_ins("AZIENDA")) &= ("," & dr_row_ins("GRUPPO"))
                End If
            Next

            Return Accessi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection from the class-level Login; returns Nothing on error.
    ''' </summary>
    Public Overloads Function RecuperaAccessiUtenteConDesc(ByVal CodUtente As String) As List(Of AccessoAziendaDesc)
        Dim DBSys As OdbcConnection = New OdbcConnection
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            Dim Testata As List(Of AccessoAziendaDesc) = RecuperaAccessiUtenteConDesc(DBSys, CodUtente)
            DBSys.Close()
            Return Testata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    Public Overloads Function RecuperaAccessiUtenteConDesc(ByRef DBSys As OdbcConnection, ByVal CodUtente As String) As List(Of AccessoAziendaDesc)
        Try
            Return RecuperaAccessiUtenteConDesc(DBSys, Nothing, CodUtente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads from vl_accessi_usr, which also carries descriptions and the states of companies and
    ''' groups. A row is kept only when the access, its company and its group all have a null or
    ''' empty state. Rows are grouped into one AccessoAziendaDesc per company, each holding its
    ''' groups.
    ''' </summary>
    Public Overloads Function RecuperaAccessiUtenteConDesc(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal CodUtente As String) As List(Of AccessoAziendaDesc)
        Try
            Dim Select_Ins As String = "SELECT AZIENDA, DESCAZIENDA, GRUPPO, DESCGRUPPO, PREDEFINITO FROM vl_accessi_usr WHERE (STATO IS NULL OR STATO = '') " & _
                " AND (STATOAZIENDA IS NULL OR STATOAZIENDA = '') " & _
                " AND (STATOGRUPPO IS NULL OR STATOGRUPPO = '') " & _
                " AND UTENTE = '" & Utility.ValidateString(If(CodUtente, "").Trim, TelnoVan.TelnoVan.MatchType.SqlString) & "' ORDER BY PREDEFINITO DESC"
            Dim comm_ins As OdbcCommand = Nothing
            If DBSysTran Is Nothing Then
                comm_ins = New Odbc.OdbcCommand(Select_Ins, DBSys)
            Else
                comm_ins = New OdbcCommand(Select_Ins, DBSys, DBSysTran)
            End If
            Dim da_ins As New OdbcDataAdapter(comm_ins)
            Dim dt_ins As New DataTable
            da_ins.Fill(dt_ins)
            Dim dr_ins As DataRowCollection
            dr_ins = dt_ins.Rows
            Dim dr_row_ins As DataRow

            ' The dictionary finds a company that was already seen, while Resp keeps the companies
            ' in first-seen order.
            Dim Aziende As New Dictionary(Of String, AccessoAziendaDesc)

            Dim Resp As New List(Of AccessoAziendaDesc)
            For Each dr_row_ins In dr_ins
                Dim Azienda As AccessoAziendaDesc = Nothing
                If Aziende.TryGetValue(dr_row_ins("AZIENDA"), Azienda) = False Then
                    ' A company's Predefinito comes from its first row. The whole result is sorted
                    ' by PREDEFINITO descending, so that first row carries the highest flag among
                    ' the company's groups, and the company is marked default when any of its
                    ' groups is.
                    Azienda = New AccessoAziendaDesc With {
                        .Codice = dr_row_ins("AZIENDA"),
                        .Descrizione = dr_row_ins("DESCAZIENDA"),
                        .Predefinito = dr_row_ins("PREDEFINITO"),
                        .Gruppi = New List(Of AccessoGruppoDesc)
                    }

                    Resp.Add(Azienda)
                    Aziende(dr_row_ins("AZIENDA")) = Azienda
                End If

                ' Every row adds one group to its company, whether the company was new or already
                ' seen.
                With Azienda.Gruppi
                    .Add(New AccessoGruppoDesc With {
                        .Codice = dr_row_ins("GRUPPO"),
                        .Descrizione = dr_row_ins("DESCGRUPPO"),
                        .Predefinito = dr_row_ins("PREDEFINITO")
                    })
                End With
            Next

            Return Resp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


#Region " Accesso "

    ''' <summary>
    ''' Opens a connection from the class-level Login and loads one access by its Chiave.
    ''' </summary>
    Public Overloads Function RecuperaAccesso(ByVal Chiave As Integer) As StrutturaAccesso
        Dim DBSys As OdbcConnection = New OdbcConnection
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            Dim Accesso As StrutturaAccesso = RecuperaAccesso(DBSys, Chiave)
            DBSys.Close()
            Return Accesso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    Public Overloads Function RecuperaAccesso(ByRef DBSys As OdbcConnection, ByVal Chiave As Integer) As StrutturaAccesso
        Try
            Return RecuperaAccesso(DBSys, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Overloads Function RecuperaAccesso(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal Chiave As Integer) As StrutturaAccesso
        Try
            ' Starts as a newly constructed StrutturaAccesso, so a key with no row returns this
            ' structure rather than Nothing; Nothing signals an error.
            Dim AccessoResp As New StrutturaAccesso

            ' Chiave is an Integer, so it is appended to the SQL as a number without quotes.
            Dim Select_Ins As String = "SELECT * FROM pw_accessi WHERE CHIAVE = " & Chiave
            Dim comm_ins As OdbcCommand = Nothing
            If DBSysTran Is Nothing Then
                comm_ins = New Odbc.OdbcCommand(Select_Ins, DBSys)
            Else
                comm_ins = New OdbcCommand(Select_Ins, DBSys, DBSysTran)
            End If
            Dim da_ins As New OdbcDataAdapter(comm_ins)
            Dim dt_ins As New DataTable
            da_ins.Fill(dt_ins)
            Dim dr_ins As DataRowCollection
            dr_ins = dt_ins.Rows
            Dim dr_row_ins As DataRow
            ' If several rows match, each one overwrites the previous and the last one is
            ' returned.
            For Each dr_row_ins In dr_ins
                AccessoResp = RiempiStrutturaAccesso(dr_row_ins)
            Next

            Return AccessoResp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region " Applicazioni / Funzioni "

    ''' <summary>
    ''' Sets Utility from the given Login, opens a connection with Login.DBString and delegates to
    ''' the overload that takes the connection, passing RecuperaFunzioni and WhereConditions
    ''' through. Returns Nothing on error.
    ''' </summary>
    Public Function RecuperaListaApplicazioni(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal RecuperaFunzioni As Boolean, ByVal WhereConditions As List(Of String)) As List(Of StrutturaApplicazione)
        Utility = New TelnoVan.TelnoVan(Login)
        Dim DBSys As OdbcConnection = New OdbcConnection

        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()

            Dim Resp As List(Of StrutturaApplicazione) = RecuperaListaApplicazioni(Login, DBSys, RecuperaFunzioni, WhereConditions)
            DBSys.Close()

            Return Resp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try

    End Function

#End Region

End Class
