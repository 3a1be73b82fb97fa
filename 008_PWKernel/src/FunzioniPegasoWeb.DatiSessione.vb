' Builds the per-session login structure and the lists of users allowed into an application,
' reading from the system ODBC database. RecuperaDatiSessione starts from the shared Login
' settings and then runs its queries in a set order: the session row by key, the user, the
' company, the user's groups, the application icon and finally the company database for
' warehouses. Each step needs the Utente or Azienda value that an earlier step filled in. Every
' query joins the caller's transaction when one is passed, and each overload without a connection
' opens its own from Login.DBString and delegates. Failures are logged and turned into Nothing or
' an empty string.
Imports Ionic.Zip
Imports System.Data.Odbc
Imports System.Web.HttpContext
Imports System.Threading.Thread
Imports System.Globalization.CultureInfo
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Math

Partial Public Class FunzioniPegasoWeb


#Region "Funzioni Compito"

#Region "Funzioni Generali"

    ''' <summary>
    ''' Rebuilds the session state for the key SessionID. Page is -1 by default, which means no page
    ''' filter on the icon lookup. Any exception is logged and the function returns Nothing, so
    ''' callers must check for it before use.
    ''' </summary>
    Public Function RecuperaDatiSessione(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal SessionID As String, Optional ByVal Page As Integer = -1) As TelnoVan.TelnoVan.StrutturaLogin
        ' Created before the Try so the Finally block can check its State even when the company
        ' database is never opened.
        Dim DBaz As New OdbcConnection

        Try
            ' The copy starts from the shared Login, so any field the queries below do not find
            ' keeps the installation-wide value. For example, Utente, Lingua and DipendenteHR are
            ' replaced only when a matching row or list exists.
            Dim NuovoLogin As New TelnoVan.TelnoVan.StrutturaLogin
            NuovoLogin.DBType = Login.DBType
            NuovoLogin.DBString = Login.DBString
            NuovoLogin.RootPath = Login.RootPath
            NuovoLogin.AliasWeb = Login.AliasWeb
            NuovoLogin.Image = Login.Image
            NuovoLogin.Storage = Login.Storage
            NuovoLogin.SMTP = Login.SMTP
            NuovoLogin.SMTPUser = Login.SMTPUser
            NuovoLogin.SMTPPassword = Login.SMTPPassword
            NuovoLogin.SMTPPort = Login.SMTPPort
            NuovoLogin.SMTPSSL = Login.SMTPSSL
            NuovoLogin.MAILSender = Login.MAILSender
            NuovoLogin.IndirizzoVecchiaPWNET = Login.IndirizzoVecchiaPWNET
            NuovoLogin.TempPath = Login.TempPath
            NuovoLogin.MessaggiIstantaneiPath = Login.MessaggiIstantaneiPath
            NuovoLogin.IDLogin = Login.IDLogin
            NuovoLogin.Utente = Login.Utente
            NuovoLogin.Password = Login.Password
            NuovoLogin.GruppoAzienda = Login.GruppoAzienda
            NuovoLogin.Lingua = Login.Lingua
            NuovoLogin.TimeOut = Login.TimeOut
            NuovoLogin.DipendenteHR = Login.DipendenteHR
            NuovoLogin.IDLogin = Login.IDLogin
            NuovoLogin.SessionID = SessionID

            'Recupero i dati relativi a utente,azienda,gruppo
            Dim sSQL As String = "SELECT * FROM vl_pw_user_session "
            ' ODBC binds ? placeholders by position and ignores the parameter names, so the order
            ' of AddWithValue calls must match the order of the placeholders.
            sSQL = sSQL & "WHERE CHIAVE=?"
            Dim ODBCcmd As OdbcCommand = Nothing
            ' When a transaction is supplied, each command must be enlisted in it, or the query
            ' would run outside the caller's transaction.
            If DBsysTran Is Nothing Then
                ODBCcmd = New OdbcCommand(sSQL, DBsys)
            Else
                ODBCcmd = New OdbcCommand(sSQL, DBsys, DBsysTran)
            End If
            ' Concatenating with "" turns a Nothing key into an empty string, so the parameter
            ' value is never null.
            ODBCcmd.Parameters.AddWithValue("@CHIAVE", SessionID & "")
            Dim ODBCDa As New OdbcDataAdapter(ODBCcmd)
            Dim ODBCDt As New DataTable
            ' The result is buffered in a DataTable and read back through an in-memory reader, so
            ' the connection is not held by an open reader.
            ODBCDa.Fill(ODBCDt)
            Dim ODBCDr As IDataReader = ODBCDt.CreateDataReader
            ' If several session rows match, the last one read wins. If none match, Utente keeps
            ' the Login value and Azienda is not set here, which then affects every later query
            ' that filters on them.
            Do While ODBCDr.Read
                NuovoLogin.Utente = ODBCDr("UTENTE") & ""
                NuovoLogin.Azienda = ODBCDr("AZIENDA") & ""
                NuovoLogin.Gruppo = ODBCDr("GRUPPO") & ""
                NuovoLogin.ApplicazioneDelTab = ODBCDr("APPLICAZIONE") & ""
                NuovoLogin.TitoloDelTab = ODBCDr("TITOLOTAB") & ""
                NuovoLogin.TitoloApplicazioneDelTab = ODBCDr("TITOLOAPPLICAZIONE") & ""
                NuovoLogin.Lingua = ODBCDr("LINGUA") & ""
                NuovoLogin.AppType = ODBCDr("APPTYPE")

                'Recupero la Scheda Selezionata
                NuovoLogin.TabSelezionata = ODBCDr("TAB") & ""
            Loop
            ODBCDr.Close()

            'Recupero il Nickname (Che è il codice dell'Utente)
            sSQL = "SELECT * FROM an_utenti WHERE CODICE=?"
            If DBsysTran Is Nothing Then
                ODBCcmd = New OdbcCommand(sSQL, DBsys)
            Else
                ODBCcmd = New OdbcCommand(sSQL, DBsys, DBsysTran)
            End If
            ' Uses the user code taken from the session row, or the Login value when no session
            ' row was found.
            ODBCcmd.Parameters.AddWithValue("@CODICE", NuovoLogin.Utente & "")
            ODBCDa = New OdbcDataAdapter(ODBCcmd)
            ODBCDt = New DataTable
            ODBCDa.Fill(ODBCDt)
            ODBCDr = ODBCDt.CreateDataReader
            Do While ODBCDr.Read
                NuovoLogin.Username = ODBCDr("UTENTE") & ""
                NuovoLogin.NomeUtente = ODBCDr("NOME") & ""
                NuovoLogin.CognomeUtente = ODBCDr("COGNOME") & ""
                NuovoLogin.EMail = ODBCDr("EMAIL") & ""
                NuovoLogin.Stampante = ODBCDr("STAMPANTE") & ""
                NuovoLogin.UtenteZetaFax = ODBCDr("UTENTEZETAFAX") & ""
                NuovoLogin.CultureInfo = ODBCDr("CULTUREINFO") & ""
                ' Only a user value above 1 is taken. With 0 or 1 NumeroMaxTab stays unset, which
                ' lets the company value below apply.
                If ODBCDr("NUMMAXSCHEDE") > 1 Then NuovoLogin.NumeroMaxTab = ODBCDr("NUMMAXSCHEDE")
            Loop
            ODBCDr.Close()

            ' Only the first linked element is used. A Nothing or empty list leaves
            ' ElementoCollegato unchanged.
            Dim ElencoTemp As ArrayList = RecuperaElementiLegatiAUtente(DBsys, DBsysTran, NuovoLogin.Azienda, NuovoLogin.Utente, TipoEleCollegato.Elemento)
            If Not ElencoTemp Is Nothing AndAlso ElencoTemp.Count > 0 Then
                NuovoLogin.ElementoCollegato = ElencoTemp(0) & ""
            End If
            ' Overrides the DipendenteHR value copied from Login only when at least one linked
            ' employee exists.
            Dim ElencoTempDipendenti As ArrayList = RecuperaElementiLegatiAUtente(DBsys, DBsysTran, NuovoLogin.Azienda, NuovoLogin.Utente, TipoEleCollegato.Dipendente)
            If Not ElencoTempDipendenti Is Nothing AndAlso ElencoTempDipendenti.Count > 0 Then
                NuovoLogin.DipendenteHR = ElencoTempDipendenti(0) & ""
            End If

            'Recupero le chiavi di crypting
            sSQL = "SELECT * FROM an_aziende "
            sSQL = sSQL & "WHERE CODICE=?"
            If DBsysTran Is Nothing Then
                ODBCcmd = New OdbcCommand(sSQL, DBsys)
            Else
                ODBCcmd = New OdbcCommand(sSQL, DBsys, DBsysTran)
            End If
            ODBCcmd.Parameters.AddWithValue("@CODICE", NuovoLogin.Azienda & "")
            ODBCDa = New OdbcDataAdapter(ODBCcmd)
            ODBCDt = New DataTable
            ODBCDa.Fill(ODBCDt)
            ODBCDr = ODBCDt.CreateDataReader
            Do While ODBCDr.Read
                ' The company connection strings are stored encrypted and are decrypted here
                ' before use.
                NuovoLogin.DBAziendaString = Utility.DecryptData(ODBCDr("DB") & "")
                NuovoLogin.DBGlobalString = Utility.DecryptData(ODBCDr("GLOBAL") & "")
                NuovoLogin.DBAzienda2String = Utility.DecryptData(ODBCDr("DB2") & "")
                NuovoLogin.DBArchivioString = Utility.DecryptData(ODBCDr("DBARCHIVIO") & "")
                NuovoLogin.DocPath = ODBCDr("DOCPATH") & ""
                NuovoLogin.ImagePath = ODBCDr("IMAGESPATH") & ""
                NuovoLogin.TemplatePath = ODBCDr("TEMPLATEPATH") & ""
                NuovoLogin.AliasAzienda = ODBCDr("ALIAS") & ""
                NuovoLogin.ValutaAzienda = ODBCDr("VALUTA") & ""
                NuovoLogin.IVAAzienda = ODBCDr("IVA") & ""
                NuovoLogin.NazioneAzienda = ODBCDr("NAZIONE") & ""
                NuovoLogin.PWArchivioPath = ODBCDr("PWARCHIVIOPATH") & ""
                'if we don't have a (MaxNumTab) in profile preference we compute its value using table (an_aziende-campo:NUMMAXSCHEDE) ( 10 is default limit)
                If NuovoLogin.NumeroMaxTab <= 1 Then
                    If ODBCDr("NUMMAXSCHEDE") > 1 Then
                        NuovoLogin.NumeroMaxTab = ODBCDr("NUMMAXSCHEDE")
                    Else
                        NuovoLogin.NumeroMaxTab = 10
                    End If
                End If

            Loop
            ODBCDr.Close()

            'Recupero i Parametri Aziendali
            NuovoLogin.ParametriAziendali = CreaHashParametriAziendali(DBsys, DBsysTran, NuovoLogin.Azienda)

            'Recupero l'elenco dei gruppi ai quali e' associato
            sSQL = "SELECT DISTINCT GRUPPO FROM pw_accessi WHERE STATO='' AND AZIENDA=? AND UTENTE=?"
            If DBsysTran Is Nothing Then
                ODBCcmd = New OdbcCommand(sSQL, DBsys)
            Else
                ODBCcmd = New OdbcCommand(sSQL, DBsys, DBsysTran)
            End If
            ODBCcmd.Parameters.AddWithValue("@AZIENDA", NuovoLogin.Azienda & "")
            ODBCcmd.Parameters.AddWithValue("@UTENTE", NuovoLogin.Utente & "")
            ODBCDa = New OdbcDataAdapter(ODBCcmd)
            ODBCDt = New DataTable
            ODBCDa.Fill(ODBCDt)
            ODBCDr = ODBCDt.CreateDataReader
            Do While ODBCDr.Read
                ' Groups are joined with a trailing comma that is trimmed afterwards. For example,
                ' groups A and B give "A,B," and then "A,B". When no row matched, the list can
                ' still be Nothing, so TrimEnd is guarded.
                NuovoLogin.UserGroupsList &= ODBCDr("GRUPPO") & ","
            Loop
            ODBCDr.Close()
            If NuovoLogin.UserGroupsList IsNot Nothing Then NuovoLogin.UserGroupsList = NuovoLogin.UserGroupsList.TrimEnd(","c)

            NuovoLogin.validLicense = Login.validLicense

            'Recupero l'icona per l'Applicazione
            sSQL = "SELECT ICONA,ICONAARGO,HEX FROM vl_app_argo " &
                " WHERE PROGRAMMA=?"
            ' Page is an Integer, so it is concatenated into the LIKE pattern rather than bound as
            ' a parameter. For example, Page 3 keeps rows whose URL contains "&page=3".
            If Page > 0 Then sSQL &= " AND URL LIKE '%&page=" & Page & "%'"
            sSQL &= " ORDER BY MODULO ASC"
            If DBsysTran Is Nothing Then
                ODBCcmd = New OdbcCommand(sSQL, DBsys)
            Else
                ODBCcmd = New OdbcCommand(sSQL, DBsys, DBsysTran)
            End If
            ODBCcmd.Parameters.AddWithValue("@PROGRAMMA", NuovoLogin.ApplicazioneDelTab & "")
            ODBCDa = New OdbcDataAdapter(ODBCcmd)
            ODBCDt = New DataTable
            ODBCDa.Fill(ODBCDt)
            ODBCDr = ODBCDt.CreateDataReader
            ' Rows come in ascending MODULO order and each row overwrites the previous values, so
            ' the last row read decides. Icona takes ICONA, else ICONAARGO, else "FolderBlue".
            ' IconaArgo takes ICONAARGO, else "FolderBlue".
            Do While ODBCDr.Read
                If (ODBCDr("ICONA") & "").Trim <> "" Then
                    NuovoLogin.Icona = ODBCDr("ICONA")
                ElseIf (ODBCDr("ICONAARGO") & "").Trim <> "" Then
                    NuovoLogin.Icona = ODBCDr("ICONAARGO")
                Else
                    NuovoLogin.Icona = "FolderBlue"
                End If
                If (ODBCDr("ICONAARGO") & "").Trim <> "" Then
                    NuovoLogin.IconaArgo = ODBCDr("ICONAARGO")
                Else
                    NuovoLogin.IconaArgo = "FolderBlue"
                End If

                If (ODBCDr("HEX") & "").Trim <> "" Then
                    ' ColoreArgomento is set only when HEX passes the hex-colour check. Otherwise
                    ' it keeps its earlier value.
                    If Utility.IsValidHexColor((ODBCDr("HEX") & "").Trim) Then NuovoLogin.ColoreArgomento = ODBCDr("HEX")
                End If
            Loop
            ODBCDr.Close()

            ' AndAlso binds tighter than OrElse, so this block runs when (Page > 0 and Icona is
            ' empty) or when IconaArgo is empty. The second case also covers Page ≤ 0 with no
            ' matching row.
            If Page > 0 AndAlso (NuovoLogin.Icona & "").Trim = "" OrElse (NuovoLogin.IconaArgo & "").Trim = "" Then

                'Recupero l'icona per l'Applicazione se per quella pagina non siamo riusciti a trovare niente
                sSQL = "SELECT ICONA,ICONAARGO,HEX FROM vl_app_argo " &
                    " WHERE PROGRAMMA=?" &
                    " ORDER BY MODULO ASC"
                ' Repeats the icon lookup without the page filter, using the same rules for
                ' choosing the icon and the colour.
                If DBsysTran Is Nothing Then
                    ODBCcmd = New OdbcCommand(sSQL, DBsys)
                Else
                    ODBCcmd = New OdbcCommand(sSQL, DBsys, DBsysTran)
                End If
                ODBCcmd.Parameters.AddWithValue("@PROGRAMMA", NuovoLogin.ApplicazioneDelTab & "")
                ODBCDa = New OdbcDataAdapter(ODBCcmd)
                ODBCDt = New DataTable
                ODBCDa.Fill(ODBCDt)
                ODBCDr = ODBCDt.CreateDataReader
                Do While ODBCDr.Read
                    If (ODBCDr("ICONA") & "").Trim <> "" Then
                        NuovoLogin.Icona = ODBCDr("ICONA")
                    ElseIf (ODBCDr("ICONAARGO") & "").Trim <> "" Then
                        NuovoLogin.Icona = ODBCDr("ICONAARGO")
                    Else
                        NuovoLogin.Icona = "FolderBlue"
                    End If
                    If (ODBCDr("ICONAARGO") & "").Trim <> "" Then
                        NuovoLogin.IconaArgo = ODBCDr("ICONAARGO")
                    Else
                        NuovoLogin.IconaArgo = "FolderBlue"
                    End If

                    If (ODBCDr("HEX") & "").Trim <> "" Then
                        If Utility.IsValidHexColor((ODBCDr("HEX") & "").Trim) Then NuovoLogin.ColoreArgomento = ODBCDr("HEX")
                    End If
                Loop
                ODBCDr.Close()
            End If

            'Recupero la serie puntatori sui DB
            NuovoLogin.ParametriAziendali = CreaHashParametriAziendali(DBsys, DBsysTran, NuovoLogin.Azienda)

            'Recupero la lista dei magazzini che non possiedo
            If (NuovoLogin.DBAziendaString & "").Trim <> "" Then
                DBaz = New OdbcConnection
                DBaz.ConnectionString = NuovoLogin.DBAziendaString
                DBaz.Open()

                ' The lookup receives both the company connection (with no transaction) and the
                ' system connection with the caller's transaction.
                NuovoLogin.MagazziniNonAutorizzati = Utility.CaricaMagazziniNonAutorizzatiUtente(DBaz, Nothing, DBsys, DBsysTran, NuovoLogin.Azienda, NuovoLogin.Utente)
                DBaz.Close()
            End If
            RecuperaDatiSessione = NuovoLogin
        Catch ex As Exception
            ' The error is logged against the shared Login user, because the rebuilt structure is
            ' discarded.
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDatiSessione = Nothing
        Finally
            ' Closes the company connection if an exception was thrown between opening it and the
            ' normal Close.
            If DBaz.State <> ConnectionState.Closed Then DBaz.Close()
        End Try
    End Function

    'Ritorna l'Accesso Abilitato a un'applicazione da parte degli utenti
    Public Function RecuperaListaAccessiAbilitatiAApplicazione(ByVal Applicazione As String) As ArrayList
        ' Opens and owns a system connection built from Login.DBString for the length of the call.
        Dim DBsys As New OdbcConnection

        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()

            ' Passing Nothing as the transaction makes every query in the worker overload run
            ' without a transaction.
            RecuperaListaAccessiAbilitatiAApplicazione = RecuperaListaAccessiAbilitatiAApplicazione(DBsys, Nothing, Applicazione)

            DBsys.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaAccessiAbilitatiAApplicazione = Nothing
        Finally
            ' Closes the connection if an exception was thrown before the normal Close.
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function
    'Ritorna l'Accesso Abilitato a un'applicazione da parte degli utenti
    Public Function RecuperaListaAccessiAbilitatiAApplicazione(ByRef DBsys As OdbcConnection, ByVal Applicazione As String) As ArrayList
        Try
            ' Uses the caller's connection without opening or closing it, so it must already be
            ' open.
            RecuperaListaAccessiAbilitatiAApplicazione = RecuperaListaAccessiAbilitatiAApplicazione(DBsys, Nothing, Applicazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaAccessiAbilitatiAApplicazione = Nothing
        End Try
    End Function
    'Ritorna l'Accesso Abilitato a un'applicazione da parte degli utenti
    Public Function RecuperaListaAccessiAbilitatiAApplicazione(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal Applicazione As String) As ArrayList
        ' Returns an ArrayList of two-item ArrayLists holding (UTENTE, GRUPPO) for the company in
        ' Login.Azienda, not a company passed by the caller. It returns Nothing on error.
        Try
            Dim TotaleUtenti As New ArrayList

            'prima recupero tutti gli utenti che hanno esplicitamente un accesso definito
            Dim sSQL As String = "SELECT DISTINCT UTENTE,GRUPPO FROM pw_accessi_mod WHERE AZIENDA=?"
            sSQL = sSQL & " AND UTENTE<>''"
            sSQL = sSQL & " AND PROGRAMMA=?"
            sSQL = sSQL & " AND ABILITATO='true'"
            Dim ODBCcmd As OdbcCommand = Nothing
            If DBsysTran Is Nothing Then
                ODBCcmd = New OdbcCommand(sSQL, DBsys)
            Else
                ODBCcmd = New OdbcCommand(sSQL, DBsys, DBsysTran)
            End If
            ODBCcmd.Parameters.AddWithValue("@AZIENDA", Login.Azienda & "")
            ODBCcmd.Parameters.AddWithValue("@PROGRAMMA", Applicazione & "")
            Dim ODBCDa As New OdbcDataAdapter(ODBCcmd)
            Dim ODBCDt As New DataTable
            ODBCDa.Fill(ODBCDt)
            For Each Riga As DataRow In ODBCDt.Rows
                Dim singleRecord As New ArrayList
                singleRecord.Add(Riga("UTENTE") & "")
                singleRecord.Add(Riga("GRUPPO") & "")
                TotaleUtenti.Add(singleRecord)
            Next

            'adesso recupero tutti gli utenti che hanno definito un accesso di default mediante il gruppo
            sSQL = "SELECT DISTINCT GRUPPO FROM pw_accessi_mod WHERE AZIENDA=?"
            sSQL = sSQL & " AND UTENTE=''"
            sSQL = sSQL & " AND PROGRAMMA=?"
            sSQL = sSQL & " AND ABILITATO='true'"
            If DBsysTran Is Nothing Then
                ODBCcmd = New OdbcCommand(sSQL, DBsys)
            Else
                ODBCcmd = New OdbcCommand(sSQL, DBsys, DBsysTran)
            End If
            ODBCcmd.Parameters.AddWithValue("@AZIENDA", Login.Azienda & "")
            ODBCcmd.Parameters.AddWithValue("@PROGRAMMA", Applicazione & "")
            ODBCDa = New OdbcDataAdapter(ODBCcmd)
            ODBCDt = New DataTable
            ODBCDa.Fill(ODBCDt)
            ' One membership query runs per default group. The pw_accessi filter here has no STATO
            ' condition. A user with both explicit and group access is added once for each source,
            ' so duplicates can appear. For example, user U with an explicit row in group G, where
            ' G also has a default row, gives (U,G) twice.
            For Each Riga1 As DataRow In ODBCDt.Rows
                'ora cerco tutti gli utenti appartenenti a quel gruppo
                sSQL = "SELECT DISTINCT UTENTE FROM pw_accessi WHERE AZIENDA=?"
                sSQL = sSQL & " AND GRUPPO=?"
                If DBsysTran Is Nothing Then
                    ODBCcmd = New OdbcCommand(sSQL, DBsys)
                Else
                    ODBCcmd = New OdbcCommand(sSQL, DBsys, DBsysTran)
                End If
                ODBCcmd.Parameters.AddWithValue("@AZIENDA", Login.Azienda & "")
                ODBCcmd.Parameters.AddWithValue("@GRUPPO", Riga1("GRUPPO") & "")
                ODBCDa = New OdbcDataAdapter(ODBCcmd)
                Dim ODBCDt2 As New DataTable
                ODBCDa.Fill(ODBCDt2)
                For Each Riga2 As DataRow In ODBCDt2.Rows
                    Dim singleRecord As New ArrayList
                    singleRecord.Add(Riga2("UTENTE") & "")
                    ' The group comes from the outer row, so each member is tagged with the group
                    ' that granted the default access.
                    singleRecord.Add(Riga1("GRUPPO") & "")
                    TotaleUtenti.Add(singleRecord)
                Next
            Next

            RecuperaListaAccessiAbilitatiAApplicazione = TotaleUtenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaAccessiAbilitatiAApplicazione = Nothing
        End Try
    End Function
    'Ritorna l'elenco degli Utenti Abilitati a un'applicazione 
    Public Function RecuperaListaUtentiAbilitatiAApplicazione(ByVal Applicazione As String, Azienda As String) As String
        ' Opens its own system connection from Login.DBString and closes it in every path.
        Dim DBsys As New OdbcConnection

        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()

            ' Delegates to the overload that takes a transaction, passing Nothing so its queries
            ' run without one.
            RecuperaListaUtentiAbilitatiAApplicazione = RecuperaListaUtentiAbilitatiAApplicazione(DBsys, Nothing, Applicazione, Azienda)

            DBsys.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On failure this overload returns an empty string.
            RecuperaListaUtentiAbilitatiAApplicazione = ""
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function
    'Ritorna l'elenco degli Utenti Abilitati a un'applicazione 
    Public Function RecuperaListaUtentiAbilitatiAApplicazione(ByRef DBsys As OdbcConnection, Applicazione As String, Azienda As String) As String
        Try
            ' On failure this overload returns Nothing rather than an empty string, so callers
            ' that reach it need a null check.
            RecuperaListaUtentiAbilitatiAApplicazione = RecuperaListaUtentiAbilitatiAApplicazione(DBsys, Nothing, Applicazione, Azienda)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaUtentiAbilitatiAApplicazione = Nothing
        End Try
    End Function


#End Region

#End Region

End Class
