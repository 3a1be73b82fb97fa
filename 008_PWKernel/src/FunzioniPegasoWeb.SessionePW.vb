' Manages platform sessions in the system database reached through Login.DBString: picking the
' start application, creating a login row in pw_user, opening tabs in pw_user_session, and
' updating a session's language or tab details. It also loads a login for the fixed 'system' user
' and starts password-reset requests. Most operations come in pairs. A wrapper opens its own
' connection and usually a transaction, calls the overload that takes the connection, commits on
' success, and rolls back and logs on failure. The inner overloads log their own errors and return
' a sentinel ("", False, -1 or Nothing) instead of throwing. Creating the login session must come
' first, because later tab keys are built from the Login.IDLogin it stores.
Imports System.Data
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.LogWrapper

Imports System.Web.Hosting

Imports System.Security.Cryptography
Imports System.IO
Imports System.Web

Imports TelnoVan

Imports System.Windows.Forms

Imports Ionic.Zip

Partial Public Class FunzioniPegasoWeb

    ''' <summary>
    ''' Works out which application and page a login starts on, returning Nothing if any exception
    ''' is logged.
    ''' </summary>
    Public Function RecuperaApplicazioneDiAvvio(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin) As ApplicazioneDiAvvio
        Dim DBsys As New OdbcConnection

        Try
            Dim risultato As ApplicazioneDiAvvio
            risultato = Nothing

            ' Any user other than "utentedemo", compared case-insensitively, gets DESKTOP page "1"
            ' without touching the database.
            If Login.Utente.ToLower <> "utentedemo" Then
                risultato.Applicazione = "DESKTOP"
                risultato.Pagina = "1"
                Return risultato
            End If

            DBsys.ConnectionString = Login.DBString
            DBsys.Open()

            ' Only rows with an empty STATO that match user, company and group are considered.
            Dim SQLSelect As String = "SELECT PROGRAMMA,PAGINA FROM pw_accessi "
            SQLSelect = SQLSelect & "WHERE STATO='' AND UTENTE=? AND AZIENDA=? AND GRUPPO=?"

            Dim comm As New OdbcCommand(SQLSelect, DBsys)
            ' OdbcCommand binds "?" markers by position, not by name, so these three calls must
            ' stay in the same order as UTENTE, AZIENDA, GRUPPO in the WHERE clause.
            comm.Parameters.AddWithValue("UTENTE", If(Login.Utente, ""))
            comm.Parameters.AddWithValue("AZIENDA", If(Login.Azienda, ""))
            comm.Parameters.AddWithValue("GRUPPO", If(Login.Gruppo, ""))
            Dim Reader As OdbcDataReader = comm.ExecuteReader
            ' Only the first matching row is used. If there is no row, nothing is copied and the
            ' value is returned as it stood.
            If Reader.Read Then
                risultato.Applicazione = Reader.Item("PROGRAMMA")
                risultato.Pagina = Reader.Item("PAGINA")
            End If
            Reader.Close()

            DBsys.Close()
            Return risultato
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        Finally
            ' Closes the connection on the exception path as well, since the Try block closes it
            ' only on success.
            If Not DBsys.State = ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and transaction, delegates to the overload below, and commits only when
    ''' it returns a non-empty key. On any failure it rolls back and returns "".
    ''' </summary>
    Public Function creaNuovaSessionePW(ByRef Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal App As String, ByVal TipoLogin As TelnoVan.TelnoVan.TipologiaLogin) As String
        Dim DBsys As OdbcConnection = New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing

        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBsysTran = DBsys.BeginTransaction()

            Dim Risultato As String = creaNuovaSessionePW(DBsys, DBsysTran, Login, App, TipoLogin)
            ' The inner overload reports failure as "" rather than by throwing, so this turns that
            ' into an exception to reach the rollback.
            If Risultato = "" Then Throw New Exception("er_creaNuovaSessionePW_" & Login.IDLogin)

            DBsysTran.Commit()
            DBsys.Close()

            Return Risultato
        Catch ex As Exception
            If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return ""
        Finally
            If Not DBsys.State = ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new pw_user row inside the caller's transaction. On success it returns the new key
    ''' and points the ByRef Login at tab 0 of that session.
    ''' </summary>
    Public Function creaNuovaSessionePW(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByRef Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal App As String, ByVal TipoLogin As TelnoVan.TelnoVan.TipologiaLogin) As String
        Try
            Dim IDLogin As String = ""
            Dim newID As Integer = 1
            Dim SQLStringa As String = ""
            SQLStringa = "SELECT MAX(ID) FROM pw_user"
            Dim comm As New OdbcCommand(SQLStringa, DBsys, DBsysTran)
            Dim reader As Object = comm.ExecuteScalar()

            ' On an empty table MAX returns NULL, so newID stays 1. Otherwise it is the highest
            ' existing ID plus one.
            If reader IsNot Nothing AndAlso Not reader Is DBNull.Value Then
                newID = Integer.Parse(reader) + 1
            End If

            Dim adesso As DateTime = DateTime.Now

            ' The key is the 14-digit local timestamp followed by newID. For example, with MAX(ID)
            ' = 41 it is the timestamp digits followed by "42".
            IDLogin = adesso.ToString("yyyyMMddHHmmss") & newID.ToString

            SQLStringa = "INSERT INTO pw_user (STATO,CHIAVE,ID,DATAORAINGRESSO,UTENTE,GRUPPOAZIENDA,LINGUA,APP,TIPOLOGIN)"
            SQLStringa = SQLStringa & " VALUES('',"
            SQLStringa = SQLStringa & "'" & IDLogin & "',"
            SQLStringa = SQLStringa & newID & ","
            ' Invariant culture keeps the date literal in yyyy-MM-dd HH:mm:ss whatever the thread
            ' culture is.
            SQLStringa = SQLStringa & "'" & adesso.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            SQLStringa = SQLStringa & "?,"
            SQLStringa = SQLStringa & "?,"
            SQLStringa = SQLStringa & "?,"
            SQLStringa = SQLStringa & "?,"
            ' TipoLogin is written straight into the SQL text, like ID and the date, rather than
            ' bound as a parameter.
            SQLStringa = SQLStringa & TipoLogin
            SQLStringa = SQLStringa & ")"

            comm = New OdbcCommand(SQLStringa, DBsys, DBsysTran)
            ' These four parameters fill the four "?" markers in column order: UTENTE,
            ' GRUPPOAZIENDA, LINGUA, APP.
            comm.Parameters.AddWithValue("UTENTE", If(Login.Utente, ""))
            comm.Parameters.AddWithValue("GRUPPOAZIENDA", If(Login.GruppoAzienda, ""))
            comm.Parameters.AddWithValue("LINGUA", If(Login.Lingua, ""))
            comm.Parameters.AddWithValue("APP", If(Utility.ValidateString(App, MatchType.Word), ""))
            ' Exactly one inserted row is required. Anything else throws, is logged here, and then
            ' makes the wrapper roll back.
            If comm.ExecuteNonQuery <> 1 Then Throw New Exception("er_InizializzaSessione_CreaNuovaSessione")

            ' Login is changed only after the insert has succeeded, so a failed insert leaves it
            ' untouched. SessionID follows the same IDLogin_tab form used as CHIAVE in
            ' pw_user_session.
            Login.TabSelezionata = 0
            Login.IDLogin = IDLogin
            Login.SessionID = IDLogin & "_0"

            Return IDLogin
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Sets the language of one pw_user row in its own transaction, taking the connection string
    ''' from the class's Login. Returns False and rolls back if the inner update fails.
    ''' </summary>
    Public Function modLinguaSessionePW(ByVal chiaveLogin As String, ByVal Lingua As String) As Boolean
        Dim DBsys As OdbcConnection = New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBsysTran = DBsys.BeginTransaction()

            If Not modLinguaSessionePW(DBsys, DBsysTran, chiaveLogin, Lingua) Then
                Throw New Exception("er_modLinguaSessionePP_" & chiaveLogin)
            End If

            DBsysTran.Commit()
            DBsys.Close()

            Return True
        Catch ex As Exception
            If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return False
        Finally
            If Not DBsys.State = ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates LINGUA and clears STATO for the row whose CHIAVE equals chiaveLogin. Parameters bind
    ''' in the order LINGUA, CHIAVE.
    ''' </summary>
    Public Function modLinguaSessionePW(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal chiaveLogin As String, ByVal Lingua As String) As Boolean
        Try
            Dim SQLStringa As String = "UPDATE pw_user SET STATO='',"
            SQLStringa = SQLStringa & " LINGUA=?"
            SQLStringa = SQLStringa & " WHERE CHIAVE=?"

            Dim comm As New OdbcCommand(SQLStringa, DBsys, DBsysTran)
            comm.Parameters.AddWithValue("LINGUA", If(Lingua, ""))
            comm.Parameters.AddWithValue("CHIAVE", If(chiaveLogin, ""))
            ' Zero matches, or more than one, counts as failure, so an unknown key returns False.
            If comm.ExecuteNonQuery <> 1 Then Throw New Exception("er_pw_user_LINGUA_" & chiaveLogin)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction, because the overload below begins and commits its
    ''' own.
    ''' </summary>
    Public Function aggSessionePW(ByVal NumeroTab As String, ByVal codeApplicazione As String, ByVal TitoloTab As String, ByVal TitoloApplicazione As String, ByVal codeAzienda As String, ByVal codeGruppo As String) As Boolean
        Dim DBsys As OdbcConnection = New OdbcConnection
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()

            If Not aggSessionePW(DBsys, NumeroTab, codeApplicazione, TitoloTab, TitoloApplicazione, codeAzienda, codeGruppo) Then Throw New Exception("er_aggSessionePW_" & Login.IDLogin)

            DBsys.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        Finally
            If Not DBsys.State = ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Refreshes timestamp, company, group, application and titles on one tab row of the current
    ''' login. The update is committed here, so it cannot join a wider transaction.
    ''' </summary>
    Public Function aggSessionePW(ByRef DBsys As OdbcConnection, ByVal NumeroTab As String, ByVal codeApplicazione As String, ByVal TitoloTab As String, ByVal TitoloApplicazione As String, ByVal codeAzienda As String, ByVal codeGruppo As String) As Boolean
        Dim DBsysTran As OdbcTransaction = Nothing
        Try
            Dim WorkApplication As String = Utility.ValidateString(TitoloTab, MatchType.Word)
            ' The tab title is capped at 50 characters and the application title at 255, after
            ' Utility.ValidateString has filtered them.
            If WorkApplication.Length > 50 Then WorkApplication = WorkApplication.Substring(0, 50)

            Dim WorkAppTitle As String = Utility.ValidateString(TitoloApplicazione, MatchType.Word)
            If WorkAppTitle.Length > 255 Then WorkAppTitle = WorkAppTitle.Substring(0, 255)

            DBsysTran = DBsys.BeginTransaction

            Dim SQLStringa As String = "UPDATE pw_user_session SET STATO='',"
            ' The entry time is inlined through Utility.SQL_InsDateTime rather than bound, so it
            ' comes from the application clock.
            SQLStringa = SQLStringa & " DATAORAINGRESSO =" & Utility.SQL_InsDateTime(DateTime.Now) & ","
            SQLStringa = SQLStringa & " AZIENDA=?,"
            SQLStringa = SQLStringa & " GRUPPO=?,"
            SQLStringa = SQLStringa & " APPLICAZIONE=?,"
            SQLStringa = SQLStringa & " TITOLOTAB=?,"
            SQLStringa = SQLStringa & " TITOLOAPPLICAZIONE=?"
            SQLStringa = SQLStringa & " WHERE CHIAVE=?"

            Dim comm As New OdbcCommand(SQLStringa, DBsys, DBsysTran)
            comm.Parameters.AddWithValue("AZIENDA", If(codeAzienda, ""))
            comm.Parameters.AddWithValue("GRUPPO", If(codeGruppo, ""))
            comm.Parameters.AddWithValue("APPLICAZIONE", If(codeApplicazione, ""))
            comm.Parameters.AddWithValue("TITOLOTAB", WorkApplication)
            comm.Parameters.AddWithValue("TITOLOAPPLICAZIONE", WorkAppTitle)
            ' The row key is IDLogin, an underscore and the tab number. For example, NumeroTab "2"
            ' targets "<IDLogin>_2", the same form that tab creation writes.
            comm.Parameters.AddWithValue("CHIAVE", Login.IDLogin & "_" & NumeroTab)
            If comm.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaDatiSessione_" & Login.IDLogin & "_" & NumeroTab)

            DBsysTran.Commit()

            Return True
        Catch ex As Exception
            If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
            ' Unlike the wrappers that log under "PWNET", this failure is logged under the current
            ' user code.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps tab creation in one transaction. A negative result, meaning no free tab or an error,
    ''' is rolled back, and -1 is returned.
    ''' </summary>
    Public Function ceaNuovaTabSessionePW(ByVal NomeApplicazione As String, ByVal PaginaApplicazione As Integer, ByVal appType As TelnoVan.TelnoVan.AppType, ByRef appPage As TelnoVan.TelnoVan.ApplicationPageConfiguration) As Integer
        Dim DBsys As OdbcConnection = New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBsysTran = DBsys.BeginTransaction()

            Dim Risultato As Integer = ceaNuovaTabSessionePW(DBsys, DBsysTran, NomeApplicazione, PaginaApplicazione, appType, appPage)
            ' The inner overload returns -1 when every tab number is taken, and also on any error,
            ' so both cases end up here.
            If Risultato < 0 Then Throw New Exception("er_ceaNuovaTabSessionePW_" & NomeApplicazione)

            DBsysTran.Commit()
            DBsys.Close()

            Return Risultato
        Catch ex As Exception
            If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If Not DBsys.State = ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Picks the lowest free tab number from 0 to Login.NumeroMaxTab inclusive, resolves the page
    ''' configuration, records the tab on Login, and inserts the pw_user_session row. Returns the
    ''' tab number, or -1.
    ''' </summary>
    Public Function ceaNuovaTabSessionePW(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal NomeApplicazione As String, ByVal PaginaApplicazione As Integer, ByVal appType As TelnoVan.TelnoVan.AppType, ByRef appPage As TelnoVan.TelnoVan.ApplicationPageConfiguration) As Integer
        Try
            'Cerco una TAB libera
            Dim numTabliberero As New ArrayList

            ' inizializza array dei numeri di Tab liberi
            For i As Integer = 0 To Login.NumeroMaxTab
                numTabliberero.Add(i)
            Next

            Dim SQLString As String = "SELECT TAB FROM pw_user_session WHERE CHIAVELOGIN=?;"
            Dim comm As New OdbcCommand(SQLString, DBsys, DBsysTran)
            comm.Parameters.AddWithValue("CHIAVELOGIN", If(Login.IDLogin, ""))
            Dim dataAdapter As New OdbcDataAdapter(comm)
            Dim dt As New DataTable
            dataAdapter.Fill(dt)

            For Each riga As DataRow In dt.Rows
                ' Every tab number already stored for this login is struck from the candidates.
                ' Numbers outside 0..NumeroMaxTab are simply ignored.
                If numTabliberero.Contains(Integer.Parse(riga.Item("TAB"))) Then numTabliberero.Remove(Integer.Parse(riga.Item("TAB")))
            Next

            Dim NumeroTabDisponibile As String = ""
            ' Candidates stay in ascending order, so the first one left is the lowest. For
            ' example, with NumeroMaxTab 3 and tabs 0 and 2 in use, {1, 3} remain and tab 1 is
            ' chosen.
            If numTabliberero.Count > 0 Then NumeroTabDisponibile = numTabliberero(0)

            'Memorizziamo il numero di Tab disponibile sul Login
            Dim intNumeroTabDisponibile As Integer = -1
            If Not NumeroTabDisponibile.Trim() = "" Then intNumeroTabDisponibile = Integer.Parse(NumeroTabDisponibile)

            ' Returns before anything is written, so a full set of tabs leaves the database and
            ' Login unchanged.
            If intNumeroTabDisponibile < 0 Then
                'non ci sono piu' tab disponibili
                Return intNumeroTabDisponibile
            End If

            ' prende l'ultimo numero di ordine delle tab esistenti e lo incrementa
            ' in modo che la nuova tab sia aggiunta alla fine delle tab
            Dim ordineTab As Integer = 0

            SQLString = "SELECT MAX(ORDINETAB) FROM pw_user_session WHERE CHIAVELOGIN=?;"
            comm = New OdbcCommand(SQLString, DBsys, DBsysTran)
            comm.Parameters.AddWithValue("CHIAVELOGIN", If(Login.IDLogin, ""))
            ' A NULL MAX concatenated with "" becomes an empty string, so the first tab of a login
            ' gets order 0. Later tabs get the highest existing order plus one.
            Dim ordineTabT As String = comm.ExecuteScalar & ""

            If Not ordineTabT.Trim = "" Then
                ordineTab = Integer.Parse(ordineTabT) + 1
            End If


            ' "desktop" and "DESKTOPMOBILE" are matched case-sensitively and built in memory.
            ' Every other name must be resolvable from configuration.
            If NomeApplicazione = "desktop" Then
                appPage = New ApplicationPageConfiguration
                appPage.Applicazione = "desktop"
                appPage.Title = "desktop"
                appPage.TitleTab = "desktop"
            ElseIf NomeApplicazione = "DESKTOPMOBILE" Then
                appPage = New ApplicationPageConfiguration
                appPage.Applicazione = "DESKTOPMOBILE"
                appPage.Title = "DesktopMobile"
                appPage.TitleTab = "DesktopMobile"
            Else
                ' An empty Applicazione in the returned configuration is treated as an unknown
                ' application or page.
                appPage = Utility.GetApplicationPageConfiguration(DBsys, DBsysTran, NomeApplicazione, PaginaApplicazione)
                If appPage.Applicazione.Trim = "" Then Throw New Exception("er_GetApplicationPageConfiguration")
            End If

            'Inizializza sessione dell'utente
            Login.TabSelezionata = intNumeroTabDisponibile
            ' Login is updated before the INSERT runs, so a failed insert rolls back the row but
            ' leaves these fields set to the new tab.
            Login.SessionID = Login.IDLogin & "_" & Login.TabSelezionata.ToString
            Login.ApplicazioneDelTab = appPage.Applicazione
            Login.TitoloApplicazioneDelTab = appPage.Title
            Login.TitoloDelTab = appPage.TitleTab

            SQLString = "INSERT INTO pw_user_session (STATO,CHIAVE,CHIAVELOGIN,TAB,ORDINETAB,DATAORAINGRESSO,UTENTE,AZIENDA,GRUPPO,APPLICAZIONE,TITOLOTAB,TITOLOAPPLICAZIONE,APPTYPE)"
            SQLString = SQLString & " VALUES('',"
            SQLString = SQLString & "?,"
            SQLString = SQLString & "?,"
            ' The tab number, tab order and appType go into the SQL text directly.
            ' CURRENT_TIMESTAMP takes the database server's clock.
            SQLString = SQLString & Login.TabSelezionata & ","
            SQLString = SQLString & ordineTab & ","
            SQLString = SQLString & "CURRENT_TIMESTAMP,"
            SQLString = SQLString & "?,"
            SQLString = SQLString & "?,"
            SQLString = SQLString & "?,"
            SQLString = SQLString & "?,"
            SQLString = SQLString & "?,"
            SQLString = SQLString & "?,"
            SQLString = SQLString & appType
            SQLString = SQLString & ")"

            comm = New OdbcCommand(SQLString, DBsys, DBsysTran)
            ' The six parameters bind positionally to the "?" markers in the order CHIAVE,
            ' CHIAVELOGIN, UTENTE, AZIENDA, GRUPPO, APPLICAZIONE, TITOLOTAB, TITOLOAPPLICAZIONE.
            ' Keep this sequence in step with the column list.
            comm.Parameters.AddWithValue("CHIAVE", If(Login.SessionID, ""))
            comm.Parameters.AddWithValue("CHIAVELOGIN", If(Login.IDLogin, ""))
            comm.Parameters.AddWithValue("UTENTE", If(Login.Utente, ""))
            comm.Parameters.AddWithValue("AZIENDA", If(Login.Azienda, ""))
            comm.Parameters.AddWithValue("GRUPPO", If(Login.Gruppo, ""))
            comm.Parameters.AddWithValue("APPLICAZIONE", If(appPage.Applicazione, ""))
            comm.Parameters.AddWithValue("TITOLOTAB", If(appPage.TitleTab, ""))
            comm.Parameters.AddWithValue("TITOLOAPPLICAZIONE", If(appPage.Title, ""))
            If comm.ExecuteNonQuery <> 1 Then Throw New Exception("er_InizializzaSessione_CreaNuovaSessione")

            Return intNumeroTabDisponibile
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Runs the read-only load in a transaction and commits whatever comes back. The inner overload
    ''' returns Nothing on failure instead of throwing, so a Nothing result is committed and
    ''' returned as well.
    ''' </summary>
    Public Function CaricaLoginSystem(ByVal Azienda As String) As TelnoVan.TelnoVan.StrutturaLogin
        Dim DBsys As OdbcConnection = New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBsysTran = DBsys.BeginTransaction()

            Dim UserLogin As TelnoVan.TelnoVan.StrutturaLogin = CaricaLoginSystem(DBsys, DBsysTran, Azienda)

            DBsysTran.Commit()
            DBsys.Close()

            Return UserLogin
        Catch ex As Exception
            If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBsys.State = ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds a login for the 'system' user on the given company, starting from Login.Clone. It
    ''' fills in company data, decrypted connection strings, company parameters and the user's
    ''' profile.
    ''' </summary>
    Public Function CaricaLoginSystem(ByVal DBSys As OdbcConnection, ByVal DBSysTran As OdbcTransaction, ByVal Azienda As String) As TelnoVan.TelnoVan.StrutturaLogin

        Dim NuovoLogin As TelnoVan.TelnoVan.StrutturaLogin = Nothing

        Try
            NuovoLogin = Login.Clone
            Dim SQLString As String = ""

            ' carica i dati dell'azienda dell'utente 'system'

            SQLString = "SELECT * FROM an_aziende WHERE STATO='' AND CODICE=?"

            Dim comm As New OdbcCommand(SQLString, DBSys, DBSysTran)
            comm.Parameters.AddWithValue("CODICE", If(Azienda, ""))
            Dim reader As OdbcDataReader = comm.ExecuteReader

            ' Only a company row with an empty STATO and a matching CODICE is accepted. If none is
            ' found it throws, and Nothing is returned.
            If Not reader.Read Then
                Throw New Exception("Impossibile trovare l'azienda " & Azienda)
            End If

            ' Columns joined with & "" become empty strings when NULL. Columns assigned directly
            ' depend on the reader value converting to the target field.
            NuovoLogin.Azienda = reader.Item("CODICE") & ""
            ' The DB, GLOBAL, DB2 and DBARCHIVIO columns are passed through Utility.DecryptData
            ' before being stored as connection strings.
            NuovoLogin.DBAziendaString = Utility.DecryptData(reader.Item("DB"))
            NuovoLogin.DBGlobalString = Utility.DecryptData(reader.Item("GLOBAL"))
            NuovoLogin.DBAzienda2String = Utility.DecryptData(reader.Item("DB2"))
            NuovoLogin.DBArchivioString = Utility.DecryptData(reader.Item("DBARCHIVIO"))
            NuovoLogin.DocPath = reader.Item("DOCPATH")
            NuovoLogin.GruppoAzienda = reader.Item("GRUPPO")
            NuovoLogin.ImagePath = reader.Item("IMAGESPATH")
            NuovoLogin.TemplatePath = reader.Item("TEMPLATEPATH")
            NuovoLogin.AliasAzienda = reader.Item("ALIAS") & ""
            NuovoLogin.PWArchivioPath = reader.Item("PWARCHIVIOPATH")
            NuovoLogin.ValutaAzienda = reader.Item("VALUTA") & ""
            NuovoLogin.IVAAzienda = reader.Item("IVA") & ""
            NuovoLogin.NazioneAzienda = reader.Item("NAZIONE") & ""

            ' The reader is closed before the company parameters are loaded, freeing the
            ' connection for the next command in the same transaction.
            reader.Close()
            NuovoLogin.ParametriAziendali = CreaHashParametriAziendali(DBSys, DBSysTran, NuovoLogin.Azienda)

            ' carica i dati dell'utente 'system'
            SQLString = "SELECT * FROM an_utenti WHERE CODICE = 'system'"
            ' The user is always the one with CODICE 'system', whatever user the class's Login
            ' holds.
            comm = New OdbcCommand(SQLString, DBSys, DBSysTran)
            reader = comm.ExecuteReader
            If Not reader.Read Then
                Throw New Exception("Impossibile trovare l'utente system")
            End If

            NuovoLogin.Username = reader.Item("UTENTE") & ""
            NuovoLogin.NomeUtente = reader.Item("NOME") & ""
            NuovoLogin.CognomeUtente = reader.Item("COGNOME") & ""
            NuovoLogin.Utente = reader.Item("CODICE") & ""
            NuovoLogin.Password = reader.Item("PASSWORD") & ""
            NuovoLogin.Lingua = reader.Item("LINGUA") & ""
            NuovoLogin.EMail = reader.Item("EMAIL") & ""
            NuovoLogin.Stampante = reader.Item("STAMPANTE") & ""
            NuovoLogin.UtenteZetaFax = reader.Item("UTENTEZETAFAX") & ""
            NuovoLogin.CultureInfo = reader.Item("CULTUREINFO") & ""
            ' NUMMAXSCHEDE becomes the highest tab index that ceaNuovaTabSessionePW will hand out
            ' for this login.
            NuovoLogin.NumeroMaxTab = reader.Item("NUMMAXSCHEDE")

            reader.Close()

            Return NuovoLogin

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates a password-reset request in one transaction by calling the overload that takes the
    ''' connection. Richiesta is passed through ByRef so the caller receives what that call fills
    ''' in.
    ''' </summary>
    Public Function CreaRichiestaResetPassword(ByVal Utente As String, ByVal Mail As String, ByVal UserId As String, ByVal ApplicazioneOrigine As FunzioniWS.PWApplication, ByVal LinkResetPassword As String, ByVal LinguaRichiesta As String, ByRef Richiesta As TelnoVan.TelnoVan.RichiestaResetPassword) As EistoCreaRichiestaResetPassword
        Dim DBsys As New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing
        Dim Risultato As EistoCreaRichiestaResetPassword = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBsysTran = DBsys.BeginTransaction()

            ' The result is committed as returned, so any failure the overload reports in
            ' Risultato, rather than by throwing, is still committed.
            Risultato = CreaRichiestaResetPassword(DBsys, DBsysTran, Utente, Mail, UserId, ApplicazioneOrigine, LinkResetPassword, LinguaRichiesta, Richiesta)

            DBsysTran.Commit()
            DBsys.Close()

            Return Risultato
        Catch ex As Exception
            If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ' On an exception the caller gets a fresh result whose internal code embeds user, mail
            ' and user id, paired with a fixed English message.
            Dim Er As New EistoCreaRichiestaResetPassword
            Er.ErroreInterno = String.Format("er_CreaRichiestaResetPassword_{0}_{1}_{2}", Utente, Mail, UserId)
            Er.MessaggioErrore = "Error creating reset password request"
            Return Er
        Finally
            If Not DBsys.State = ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

End Class
