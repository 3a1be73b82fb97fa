' Reads application function definitions into grouped lists, and writes per-user application
' access rows, counter rows and job lookups over ODBC. Access data lives on the connection built
' from Login.DBString and counters on the one from Login.DBAziendaString. Each public method with
' a Login parameter first replaces the shared Utility member with one built from that Login, opens
' its own connection, and logs and returns False or Nothing on any error. The private overloads
' take an open connection and transaction and never commit or roll back, so the public caller owns
' the transaction. Saving access rows always deletes the matching rows before inserting the new
' ones, inside one transaction.
Imports System.Data
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports Ionic.Zip

Partial Public Class FunzioniPegasoWeb


#Region " Utility "
    ''' <summary>
    ''' Groups the rows of an_app_funz by PROGRAMMA into one StrutturaApplicazione per program, each
    ''' with its own list of functions. WhereConditions are joined with AND as raw SQL fragments, so
    ''' each one must already be a complete, valid condition. On any error it returns Nothing rather
    ''' than an empty list, so callers must check for Nothing.
    ''' </summary>
    Private Function RecuperaListaApplicazioni(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByRef DBsys As System.Data.Odbc.OdbcConnection, _
                                                ByVal RecuperaFunzioni As Boolean, _
                                               ByVal WhereConditions As List(Of String)) As List(Of FunzioniPegasoWeb.StrutturaApplicazione)
        Dim ListaApplicazioni As List(Of FunzioniPegasoWeb.StrutturaApplicazione)
        Try
            ListaApplicazioni = New List(Of StrutturaApplicazione)

            Dim SQL As String = ""
            ' When RecuperaFunzioni is False, only the PROGRAMMA column is selected, once per
            ' distinct value; otherwise every column of every matching row is read.
            If Not RecuperaFunzioni Then
                SQL = "SELECT DISTINCT PROGRAMMA FROM an_app_funz"
            Else
                SQL = "SELECT * FROM an_app_funz"
            End If
            ' Only rows whose STATO is empty are read; extra conditions can only narrow this
            ' filter, never widen it.
            SQL += " WHERE STATO=''"
            For Each condizione As String In WhereConditions
                SQL += " AND " + condizione
            Next
            ' The grouping loop below depends on this ordering: all rows of one program must
            ' arrive together, or that program would be split into several entries.
            SQL += " ORDER BY PROGRAMMA"
            Dim oCmd As New Odbc.OdbcCommand(SQL, DBsys)
            Dim DBRead As Odbc.OdbcDataReader = oCmd.ExecuteReader
            Dim Applicazione As StrutturaApplicazione = Nothing
            Dim ListaFunzioni As List(Of StrutturaFunzione) = New List(Of StrutturaFunzione)
            ' Holds the PROGRAMMA of the previous row; starting at "" keeps the first row from
            ' flushing an application that was never filled.
            Dim ApplicazioneAttuale As String = ""
            Do While DBRead.Read
                ' Appending "" turns a DBNull column into an empty string before the comparison. A
                ' change of PROGRAMMA closes the application built so far and starts a new one.
                ' Example: rows A, A, B give A two functions when B arrives, and B one function,
                ' which is added after the loop.
                If ApplicazioneAttuale <> DBRead("PROGRAMMA") & "" Then
                    If ApplicazioneAttuale <> "" Then
                        If ListaFunzioni IsNot Nothing Then Applicazione.ListaFunzioni = ListaFunzioni
                        ' Applications whose name is blank or only spaces are never added to the
                        ' result.
                        If (Applicazione.Applicazione & "").Trim <> "" Then ListaApplicazioni.Add(Applicazione)
                    End If
                    Applicazione = New StrutturaApplicazione
                    Applicazione.Applicazione = DBRead("PROGRAMMA") & ""
                    ListaFunzioni = New List(Of StrutturaFunzione)
                    CaricaFunzione(Login, ListaFunzioni, DBRead)
                Else
                    CaricaFunzione(Login, ListaFunzioni, DBRead)
                End If
                ' Updated on every row, including rows that stayed in the same program, so the
                ' next comparison is always against the latest row.
                ApplicazioneAttuale = DBRead("PROGRAMMA") & ""
            Loop
            DBRead.Close()
            ' The last application has no following row to trigger its flush, so it is attached
            ' and added here, under the same blank-name rule as inside the loop.
            If ListaFunzioni IsNot Nothing Then Applicazione.ListaFunzioni = ListaFunzioni
            If (Applicazione.Applicazione & "").Trim <> "" Then ListaApplicazioni.Add(Applicazione)

            RecuperaListaApplicazioni = ListaApplicazioni
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaApplicazioni = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies one reader row into a new StrutturaFunzione and appends it to ListaFunzioni. Errors
    ''' are logged and swallowed, so a row that cannot be read is left out of the list and the
    ''' caller's loop continues; the Boolean result is never set.
    ''' </summary>
    Private Function CaricaFunzione(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByRef ListaFunzioni As List(Of StrutturaFunzione), ByRef DBRead As OdbcDataReader) As Boolean
        Try
            Dim Funzione As StrutturaFunzione
            Funzione = New StrutturaFunzione
            Funzione.GruppoFunzioni = DBRead("GRUPPOFUNZIONI") & ""
            Funzione.Codice = DBRead("FUNZIONE") & ""
            ' The TIPO code is turned into a field type by Utility, so this call needs Utility to
            ' have been set before it runs.
            Funzione.Tipologia = Utility.RecuperaTipologiaCampoDaCodice(DBRead("TIPO") & "")
            Funzione.Valori = DBRead("VALORI") & ""
            Funzione.Database = DBRead("DB") & ""
            Funzione.Condizione = DBRead("CONDIZIONE") & ""
            Funzione.RicercaCodice = DBRead("RICERCACODICE") & ""
            Funzione.RicercaDescrizione = DBRead("RICERCADESCRIZIONE") & ""
            ListaFunzioni.Add(Funzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function
#End Region

#Region " Accessi Gruppi "
#Region " Pubbliche "
    ''' <summary>
    ''' Replaces the access rows for every entry in the list inside one transaction on the system
    ''' database: matching rows are deleted first, then each entry is inserted. An empty list does
    ''' nothing and still commits and returns True. Helper failures are logged once by the helper
    ''' and again here.
    ''' </summary>
    Public Function SalvaAccessiApplicazioni(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal ListaAccessiApplicazioni As List(Of StrutturaAccessoApplicazione)) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Dim DBsys As OdbcConnection = New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            ' Delete and insert share this transaction, so a failed insert also undoes the deletes
            ' already done.
            DBsysTran = DBsys.BeginTransaction
            If ListaAccessiApplicazioni.Count > 0 Then
                ' Deleting before inserting lets a save act as a replace, so an entry that already
                ' exists does not get a second copy of its row.
                If Not EliminaListaAccessiApplicazioni(Login, DBsys, DBsysTran, ListaAccessiApplicazioni) Then Throw New Exception("er_EliminaListaAccessiApplicazioni")
                If Not InserisciListaAccessoApplicazione(Login, DBsys, DBsysTran, ListaAccessiApplicazioni) Then Throw New Exception("er_InserisciListaAccessoApplicazione")
            End If
            DBsysTran.Commit()
            DBsys.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing only if the connection failed to open or begin, in which
            ' case there is nothing to roll back.
            If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on every failure path; on success it was already closed before
            ' the return.
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function
#End Region

#Region " Privatein "
    ''' <summary>
    ''' Same delete-then-insert sequence as the public overload, but it runs on the caller's
    ''' connection and transaction. It never commits or rolls back, so on False the caller must roll
    ''' back its own transaction.
    ''' </summary>
    Private Function SalvaAccessiApplicazioni(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal ListaAccessiApplicazioni As List(Of StrutturaAccessoApplicazione)) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            If ListaAccessiApplicazioni.Count > 0 Then
                If Not EliminaListaAccessiApplicazioni(Login, DBsys, DBsysTran, ListaAccessiApplicazioni) Then Throw New Exception("er_EliminaListaAccessiApplicazioni")
                If Not InserisciListaAccessoApplicazione(Login, DBsys, DBsysTran, ListaAccessiApplicazioni) Then Throw New Exception("er_InserisciListaAccessoApplicazione")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs one delete per entry, each using that entry's own filters; the first failing entry
    ''' stops the loop and makes the whole call return False.
    ''' </summary>
    Private Function EliminaListaAccessiApplicazioni(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal ListaAccessiApplicazioni As List(Of StrutturaAccessoApplicazione)) As Boolean
        Try
            For Each Accesso As StrutturaAccessoApplicazione In ListaAccessiApplicazioni
                If Not EliminaFunzioniApplicazione(Login, DBsys, DBsysTran, Accesso) Then Throw New Exception("er_EliminaFunzioniApplicazione")
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region
#End Region

#Region " Funzioni "
    ''' <summary>
    ''' Runs the delete for a single access entry in its own transaction on the system database,
    ''' committing only if the statement ran without error.
    ''' </summary>
    Public Function EliminaFunzioniApplicazione(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal AccessoApplicazione As StrutturaAccessoApplicazione) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Dim DBsys As OdbcConnection = New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBsysTran = DBsys.BeginTransaction
            If Not EliminaFunzioniApplicazione(Login, DBsys, DBsysTran, AccessoApplicazione) Then Throw New Exception("er_EliminaFunzioniApplicazione")
            DBsysTran.Commit()
            DBsys.Close()
            Return True
        Catch ex As Exception
            If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds a DELETE on pw_accessi_fun from the entry's fields. PROGRAMMA, AZIENDA, GRUPPO and
    ''' UTENTE always filter, with Nothing read as "". GruppoFunzioni and Funzione filter only when
    ''' not Nothing, so Nothing widens the delete while "" matches only empty values.
    ''' </summary>
    Private Function EliminaFunzioniApplicazione(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal AccessoApplicazione As StrutturaAccessoApplicazione) As Boolean
        Try
            Dim SQL As String = "DELETE FROM pw_accessi_fun"
            SQL += " WHERE PROGRAMMA='" & Utility.ValidateString(AccessoApplicazione.Applicazione & "", MatchType.Text) & "'"
            ' Example: with GruppoFunzioni Nothing and Funzione Nothing, every function row of
            ' that program, company, group and user is removed.
            If AccessoApplicazione.GruppoFunzioni IsNot Nothing Then SQL += " AND GRUPPOFUNZIONI='" & Utility.ValidateString(AccessoApplicazione.GruppoFunzioni, MatchType.Text) & "'"
            SQL += " AND AZIENDA='" & Utility.ValidateString(AccessoApplicazione.Azienda & "", MatchType.Text) & "'"
            SQL += " AND GRUPPO='" & Utility.ValidateString(AccessoApplicazione.Gruppo & "", MatchType.Text) & "'"
            SQL += " AND UTENTE='" & Utility.ValidateString(AccessoApplicazione.Utente & "", MatchType.Text) & "'"
            If AccessoApplicazione.Funzione IsNot Nothing Then SQL += " AND FUNZIONE='" & Utility.ValidateString(AccessoApplicazione.Funzione, MatchType.Text) & "'"
            Dim oCmd As New Odbc.OdbcCommand(SQL, DBsys, DBsysTran)
            ' The row count is not checked, so deleting zero rows still returns True.
            Dim ret As Integer = oCmd.ExecuteNonQuery
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts every entry in its own transaction on the system database without deleting first.
    ''' Any entry whose insert fails rolls back all inserts already made in this call.
    ''' </summary>
    Public Function InserisciListaAccessoApplicazione(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal ListaAccessiApplicazioni As List(Of StrutturaAccessoApplicazione)) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Dim DBsys As OdbcConnection = New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBsysTran = DBsys.BeginTransaction
            For Each AccessoApplicazioni As StrutturaAccessoApplicazione In ListaAccessiApplicazioni
                If Not InserisciAccessoApplicazione(Login, DBsys, DBsysTran, AccessoApplicazioni) Then Throw New Exception("er_InserisciListaAccessoApplicazione")
            Next
            DBsysTran.Commit()
            DBsys.Close()
            Return True
        Catch ex As Exception
            If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Insert loop that runs inside the caller's transaction; it stops at the first failed entry
    ''' and leaves commit or rollback to the caller.
    ''' </summary>
    Private Function InserisciListaAccessoApplicazione(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal ListaAccessiApplicazioni As List(Of StrutturaAccessoApplicazione)) As Boolean
        Try
            For Each AccessoApplicazioni As StrutturaAccessoApplicazione In ListaAccessiApplicazioni
                If Not InserisciAccessoApplicazione(Login, DBsys, DBsysTran, AccessoApplicazioni) Then Throw New Exception("er_InserisciListaAccessoApplicazione")
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row into pw_accessi_fun from an access entry and treats any affected-row count
    ''' other than 1 as a failure.
    ''' </summary>
    Private Function InserisciAccessoApplicazione(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal AccessoApplicazione As StrutturaAccessoApplicazione) As Boolean
        Try
            ' Every insert is refused when the login has no valid license, so a save on such a
            ' login fails after its deletes and is rolled back by the public caller.
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim SQL As String = "INSERT INTO pw_accessi_fun (UTENTE,AZIENDA,GRUPPO,PROGRAMMA,GRUPPOFUNZIONI,FUNZIONE,VALORE) "
            SQL += " VALUES('" & Utility.ValidateString(AccessoApplicazione.Utente, MatchType.Text) & "',"
            SQL += "'" & Utility.ValidateString(AccessoApplicazione.Azienda & "", MatchType.Text) & "',"
            SQL += "'" & Utility.ValidateString(AccessoApplicazione.Gruppo & "", MatchType.Text) & "',"
            SQL += "'" & Utility.ValidateString(AccessoApplicazione.Applicazione & "", MatchType.Text) & "',"
            SQL += "'" & Utility.ValidateString(AccessoApplicazione.GruppoFunzioni & "", MatchType.Text) & "',"
            ' Utente and Funzione are passed without appending "", unlike the other fields, so
            ' their Nothing values reach ValidateString unchanged.
            SQL += "'" & Utility.ValidateString(AccessoApplicazione.Funzione, MatchType.Text) & "',"
            SQL += "'" & Utility.ValidateString(AccessoApplicazione.Valore & "", MatchType.Text) & "')"

            Dim oCmd As New Odbc.OdbcCommand(SQL, DBsys, DBsysTran)
            If oCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciAccessoApplicazioneFunzioni")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region " Contatori "
    ''' <summary>
    ''' Adds a counter row to pw_contatori on the company database with a single statement and no
    ''' transaction, after the same license check used for access rows.
    ''' </summary>
    Public Function InserisciContatore(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal Contatore As StrutturaContatore) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Dim DBazienda As OdbcConnection = New OdbcConnection
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            ' Counters use the company connection string, not the system one used for access rows.
            DBazienda.ConnectionString = Login.DBAziendaString
            DBazienda.Open()

            Dim SQL As String = "INSERT INTO pw_contatori(INUSE,USERINUSE,PRGINUSE,STATO,DITTA,CODICE,ELEMENTO,ANNO,NUMERO)"
            ' INUSE, USERINUSE, PRGINUSE and STATO are written as literals with the same values
            ' that SbloccaContatore and RipristinaContatore set, so a new counter starts in that
            ' state.
            SQL += " VALUES(0,'','','',?,?,?,?,?)"

            Dim oCmd As New Odbc.OdbcCommand(SQL, DBazienda)
            ' ODBC binds ? placeholders by position and ignores parameter names, so these five
            ' additions must stay in the same order as DITTA, CODICE, ELEMENTO, ANNO, NUMERO in
            ' the column list.
            oCmd.Parameters.AddWithValue("DITTA", Contatore.Ditta & "")
            oCmd.Parameters.AddWithValue("CODICE", Contatore.Codice & "")
            oCmd.Parameters.AddWithValue("ELEMENTO", Contatore.Elemento & "")
            oCmd.Parameters.AddWithValue("ANNO", Contatore.Anno)
            oCmd.Parameters.AddWithValue("NUMERO", Contatore.Numero)
            ' Any affected-row count other than 1 is reported as failure.
            If oCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_inseriscicontatore")

            DBazienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBazienda.State <> ConnectionState.Closed Then DBazienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes a new NUMERO to the counter identified by DITTA, CODICE, ELEMENTO and ANNO, inside a
    ''' transaction that is committed only when Utility.SetFlag returns 1.
    ''' </summary>
    Public Function ModificaContatore(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal Contatore As StrutturaContatore) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Dim DBazienda As OdbcConnection = New OdbcConnection
        Dim Tran As OdbcTransaction = Nothing
        Try
            DBazienda.ConnectionString = Login.DBAziendaString
            DBazienda.Open()
            Tran = DBazienda.BeginTransaction

            ' The four key conditions are built the same way in ModificaContatore,
            ' RipristinaContatore and AnnullaContatore, so a change to the counter key must be
            ' made in all of them and in EliminaContatore and SbloccaContatore.
            Dim ConditionFields As System.Collections.Specialized.StringCollection = New System.Collections.Specialized.StringCollection
            ConditionFields.Add("DITTA='" & Utility.ValidateString(Contatore.Ditta & "", MatchType.Text) & "'")
            ConditionFields.Add("CODICE='" & Utility.ValidateString(Contatore.Codice & "", MatchType.Text) & "'")
            ConditionFields.Add("ELEMENTO='" & Utility.ValidateString(Contatore.Elemento & "", MatchType.Text) & "'")
            ' ANNO is turned into text and quoted like the other fields, so the comparison is
            ' written as a string even though InserisciContatore binds Anno as a value.
            ConditionFields.Add("ANNO='" & Utility.ValidateString(Contatore.Anno & "", MatchType.Text) & "'")
            ' SetFlag receives the table, the new value, the column and the conditions. A return
            ' other than 1 throws, and the catch rolls back, so no change is kept unless it
            ' reports exactly one.
            If Utility.SetFlag(DBazienda, Tran, "pw_contatori", Contatore.Numero, "NUMERO", ConditionFields) <> 1 Then Throw New Exception("er_modificacontatore")

            Tran.Commit()
            DBazienda.Close()
            Return True
        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBazienda.State <> ConnectionState.Closed Then DBazienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets STATO back to "" on one counter, the value InserisciContatore starts with, which undoes
    ''' the "A" written by AnnullaContatore.
    ''' </summary>
    Public Function RipristinaContatore(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal Contatore As StrutturaContatore) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Dim DBazienda As OdbcConnection = New OdbcConnection
        Dim Tran As OdbcTransaction = Nothing
        Try
            DBazienda.ConnectionString = Login.DBAziendaString
            DBazienda.Open()
            Tran = DBazienda.BeginTransaction

            Dim ConditionFields As System.Collections.Specialized.StringCollection = New System.Collections.Specialized.StringCollection
            ConditionFields.Add("DITTA='" & Utility.ValidateString(Contatore.Ditta & "", MatchType.Text) & "'")
            ConditionFields.Add("CODICE='" & Utility.ValidateString(Contatore.Codice & "", MatchType.Text) & "'")
            ConditionFields.Add("ELEMENTO='" & Utility.ValidateString(Contatore.Elemento & "", MatchType.Text) & "'")
            ConditionFields.Add("ANNO='" & Utility.ValidateString(Contatore.Anno & "", MatchType.Text) & "'")
            If Utility.SetFlag(DBazienda, Tran, "pw_contatori", "", "STATO", ConditionFields) <> 1 Then Throw New Exception("er_ripristinacontatore")

            Tran.Commit()
            DBazienda.Close()
            Return True
        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBazienda.State <> ConnectionState.Closed Then DBazienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets STATO to "A" on one counter, inside a transaction that is kept only if SetFlag reports
    ''' exactly one.
    ''' </summary>
    Public Function AnnullaContatore(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal Contatore As StrutturaContatore) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Dim DBazienda As OdbcConnection = New OdbcConnection
        Dim Tran As OdbcTransaction = Nothing
        Try
            DBazienda.ConnectionString = Login.DBAziendaString
            DBazienda.Open()
            Tran = DBazienda.BeginTransaction

            Dim ConditionFields As System.Collections.Specialized.StringCollection = New System.Collections.Specialized.StringCollection
            ConditionFields.Add("DITTA='" & Utility.ValidateString(Contatore.Ditta & "", MatchType.Text) & "'")
            ConditionFields.Add("CODICE='" & Utility.ValidateString(Contatore.Codice & "", MatchType.Text) & "'")
            ConditionFields.Add("ELEMENTO='" & Utility.ValidateString(Contatore.Elemento & "", MatchType.Text) & "'")
            ConditionFields.Add("ANNO='" & Utility.ValidateString(Contatore.Anno & "", MatchType.Text) & "'")
            If Utility.SetFlag(DBazienda, Tran, "pw_contatori", "A", "STATO", ConditionFields) <> 1 Then Throw New Exception("er_annullacontatore")

            Tran.Commit()
            DBazienda.Close()
            Return True
        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBazienda.State <> ConnectionState.Closed Then DBazienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one counter by its four key fields with a single statement and no transaction; any
    ''' affected-row count other than 1 is reported as failure.
    ''' </summary>
    Public Function EliminaContatore(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal Contatore As StrutturaContatore) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Dim DBazienda As OdbcConnection = New OdbcConnection
        Try
            DBazienda.ConnectionString = Login.DBAziendaString
            DBazienda.Open()

            Dim SQL As String = "DELETE FROM pw_contatori"
            SQL += " WHERE DITTA='" & Utility.ValidateString(Contatore.Ditta & "", MatchType.Text) & "'"
            SQL += " AND CODICE='" & Utility.ValidateString(Contatore.Codice & "", MatchType.Text) & "'"
            SQL += " AND ELEMENTO='" & Utility.ValidateString(Contatore.Elemento & "", MatchType.Text) & "'"
            SQL += " AND ANNO='" & Utility.ValidateString(Contatore.Anno & "", MatchType.Text) & "'"
            Dim oCmd As New Odbc.OdbcCommand(SQL, DBazienda)
            If oCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_eliminacontatore")

            DBazienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBazienda.State <> ConnectionState.Closed Then DBazienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Clears the INUSE, PRGINUSE and USERINUSE columns of one counter, back to the values it had
    ''' at insert. Unlike InserisciContatore, it runs without a license check.
    ''' </summary>
    Public Function SbloccaContatore(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal Contatore As StrutturaContatore) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Dim DBazienda As OdbcConnection = New OdbcConnection
        Try
            DBazienda.ConnectionString = Login.DBAziendaString
            DBazienda.Open()

            Dim SQL As String = "UPDATE pw_contatori SET INUSE=0,PRGINUSE='',USERINUSE=''"
            SQL += " WHERE DITTA='" & Utility.ValidateString(Contatore.Ditta & "", MatchType.Text) & "'"
            SQL += " AND CODICE='" & Utility.ValidateString(Contatore.Codice & "", MatchType.Text) & "'"
            SQL += " AND ELEMENTO='" & Utility.ValidateString(Contatore.Elemento & "", MatchType.Text) & "'"
            SQL += " AND ANNO='" & Utility.ValidateString(Contatore.Anno & "", MatchType.Text) & "'"
            Dim oCmd As New Odbc.OdbcCommand(SQL, DBazienda)
            If oCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_sbloccacontatore")

            DBazienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBazienda.State <> ConnectionState.Closed Then DBazienda.Close()
        End Try
    End Function
#End Region

#Region " Jobs "
    ''' <summary>
    ''' Opens a system-database connection and hands it to the three-argument overload with Nothing
    ''' as the second argument. It reads Login and Utility from the class instance as they stand,
    ''' since it neither receives nor sets them, and returns Nothing on any error.
    ''' </summary>
    Public Function RecuperainfoJob(ByVal codeJobe As String) As infoJob
        Dim DBsys As OdbcConnection = New OdbcConnection
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            Dim ok As infoJob = RecuperainfoJob(DBsys, Nothing, codeJobe)
            DBsys.Close()
            Return ok
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reuses the caller's open connection, passing Nothing as the second argument of the
    ''' three-argument overload. The caller keeps ownership of the connection, which is neither
    ''' opened nor closed here.
    ''' </summary>
    Public Function RecuperainfoJob(ByRef DBsys As OdbcConnection, codeJobe As String) As infoJob
        Try
            Return RecuperainfoJob(DBsys, Nothing, codeJobe)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
