' Handles license checks, permission checks and login building for a web application against an
' ODBC user database, returning results that carry a red Label for display when a check fails. The
' constructor stores a login and builds the Utility helper from it. GetLoginUtente reads its
' database strings and company from that stored login. GetLogin works in stages: it loads the
' user, then the company, then the access record. Along the way it picks the company or group by
' itself when the database offers exactly one. GetLoginUtente fills one login record in a single
' pass: user row, lockout, password expiry, unauthorized warehouses, company connection strings
' and paths, and group timeout.
Imports System.Data.Odbc
Imports System.Net.Mail
Imports System.IO
Imports System.Security.Cryptography
Imports TelnoVan.TelnoVan
Imports System.Web.UI.WebControls
Imports System.Web
Imports TelnoVan.Extensions
Imports ConvalidateSerialKey.ConvalidateSerialKey


Partial Public Class FunzioniPegasoWeb
    ''' <summary>
    ''' Login given to the constructor; GetLoginUtente takes DBString, DBAziendaString, Azienda,
    ''' Utente and Gruppo from here, not from its own parameters.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper built once from the constructor's login; it serves authorization checks, logging,
    ''' string validation and decryption.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

    ' APPLICAZIONI JAVASCRIPT
    Public Const CODICEAPP_PEGASO = "PEGASOWEB" ' applicazione principale
    Public Const CODICEAPP_PEGASO_APP = "PEGASOAPP" ' applicazione V3 dedicata ad applicazioni android e IoS
    Public Const CODICEAPP_PEGASO_MOBILE = "PEGASOMOB" ' applicazione mobile

    ''' <summary>
    ''' Utility is created here from the same login, so assigning Login later does not rebuild
    ''' Utility.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' The ByRef Login parameter hides the field; its validLicense flag is set here so the caller
    ''' sees the outcome, except for the support user, who returns early.
    ''' </summary>
    Public Function ConvalidateSerialKey(ByRef Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal Application As String) As ConvalidationApplication

        Dim Result As New ConvalidationApplication

        Try
            Dim CheckConvalidate As New ConvalidateSerialKey.Convalidate
            ' A non-empty group list gets a trailing comma, e.g. "A,B" becomes "A,B,"; Nothing is
            ' passed on unchanged.
            Dim Moduli As String = Login.UserGroupsList
            If Moduli IsNot Nothing Then
                Moduli = Moduli & ","
            End If
            ' The "assistenza" user skips the serial check and is reported valid without touching
            ' validLicense; this comparison is case-sensitive.
            If Login.Utente = "assistenza" Then
                Dim ResultCM As New ConvalidationApplication
                ResultCM.IsValid = resultConvalidation.IsValid
                Return ResultCM
            End If
            Dim Convalidation = CheckConvalidate.ConvalidateSerialKey(Login.DBString, Login.Azienda, Moduli, Login.Utente, Application)
            Result.IsValid = Convalidation.IsValid
            Result.ErrorMessage = Convalidation.errorMessage
            ' Any status other than IsValid marks the license invalid and attaches a red label
            ' with the checker's message.
            If Result.IsValid <> resultConvalidation.IsValid Then
                Dim Messaggio As New Label
                Messaggio.CssClass = "LabelRed"
                Messaggio.Text = " *** " & Result.ErrorMessage & " *** "
                Result.HtmlResul = Messaggio
                Login.validLicense = False
            Else
                Login.validLicense = True
            End If

            Return Result
        Catch ex As Exception
            ' An exception becomes an Error status that shows the exception message, and the
            ' license is marked invalid.
            Result.IsValid = resultConvalidation.Error
            Result.ErrorMessage = ex.Message
            Dim Messaggio As New Label
            Messaggio.CssClass = "LabelRed"
            Messaggio.Text = " *** " & Result.ErrorMessage & " *** "
            Result.HtmlResul = Messaggio
            Login.validLicense = False
            Return Result
        End Try
    End Function

    ''' <summary>
    ''' An empty Application skips both the application and module checks; the two optional
    ''' delegates are invoked only when supplied, and every check that runs must return True.
    ''' </summary>
    Public Function ConvalidateUserPermission(ByVal Application As String, ByVal ModuleNames As String, Optional ByVal CheckParameter As CheckParameterPermission = Nothing, Optional ByVal CheckFunction As CheckFunctionPermission = Nothing) As ConvalidationApplication
        Dim Result As New ConvalidationApplication

        Try
            Dim AuthorizationApplication As Boolean = True
            Dim AuthorizationModule As Boolean = True
            If Application <> "" Then
                AuthorizationApplication = Utility.ControlloAutorizzazioneApplicazione(Application)
                If ModuleNames <> "" Then
                    ' Modules are comma separated and empty entries are skipped, so "VEN,,MAG"
                    ' checks only VEN and MAG.
                    Dim ListModule As String() = ModuleNames.Split(",")
                    For Each Module_name In ListModule
                        If Module_name = "" Then
                        Else
                            ' AndAlso short-circuits, so after the first module that fails,
                            ' Utility is not asked about the rest.
                            AuthorizationModule = AuthorizationModule AndAlso Utility.ControlloAutorizzazioneModulo(Application, Module_name)
                        End If
                    Next
                End If
            End If

            Dim AuthorizationParameter As Boolean = True
            If CheckParameter IsNot Nothing Then
                AuthorizationParameter = CheckParameter.Invoke
            End If

            Dim AuthorizationFunction As Boolean = True
            If CheckFunction IsNot Nothing Then
                AuthorizationFunction = CheckFunction.Invoke
            End If

            If AuthorizationApplication AndAlso AuthorizationModule AndAlso AuthorizationParameter AndAlso AuthorizationFunction Then
                Result.IsValid = resultConvalidation.IsValid
            Else
                Result.IsValid = resultConvalidation.NoAuthorized
                Result.ErrorMessage = "Not authorized"
                Dim Messaggio As New Label
                Messaggio.CssClass = "LabelRed"
                Messaggio.Text = " *** " & Result.ErrorMessage & " *** "
                Result.HtmlResul = Messaggio
            End If

            Return Result
        Catch ex As Exception
            ' Unlike the serial check, the exception text is not shown; a fixed message is
            ' returned and the exception is logged under "PWNET".
            Result.IsValid = resultConvalidation.Error
            Result.ErrorMessage = "error while checking permissions"
            Dim Messaggio As New Label
            Messaggio.CssClass = "LabelRed"
            Messaggio.Text = " *** " & Result.ErrorMessage & " *** "
            Result.HtmlResul = Messaggio
            Utility.LogRecord(ex, "PWNET")
            Return Result
        End Try
    End Function

    ''' <summary>
    ''' Effettua il login, verificando la correttezza delle credenziali, in base al DBString
    ''' </summary>
    ''' <param name="HostAddress">Se <>"", verifica che l'utente in oggetto abbia un accesso valido a partire dall'{HostAddress} specificato</param>
    Public Function GetLogin(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal HostAddress As String, ByRef Risultato As TelnoVan.TelnoVan.StrutturaLogin) As FunzioniPegasoWeb.EsitoLogin
        ' Risultato is set to Nothing first, so an empty username or password returns Normale
        ' while Risultato stays Nothing; callers must check Risultato as well as the result.
        Dim Errore As EsitoLogin

        Try
            Risultato = Nothing
            Errore = EsitoLogin.Normale
            If Login.Username.IsEmpty OrElse Login.Password.IsEmpty Then
                Return EsitoLogin.Normale
            End If
            ' Using disposes the connection on every early Return as well as at the end.
            Using cnLogin As New OdbcConnection(Login.DBString)
                cnLogin.Open()

                'APERTURA E CARICAMENTO UTENTE
                Errore = GetLogin_LoadUtente(cnLogin, Risultato, Login, HostAddress)
                ' Each load helper returns an EsitoLogin, and any value other than Normale ends
                ' the login with that value.
                If Errore <> EsitoLogin.Normale Then
                    Return Errore
                End If

                ' The support user is matched case-insensitively and gets fixed company and group
                ' values, skipping the company and access loads.
                If Risultato.Utente.ToLower = "assistenza" Then
                    Risultato.Gruppo = "assistenza"
                    Risultato.Azienda = "assistenza"
                    Risultato.GruppoAzienda = "assistenza"
                    Return EsitoLogin.Normale
                End If

                'APERTURA E CARICAMENTO AZIENDA
                If Login.Azienda.IsNotEmpty AndAlso Login.Gruppo.IsNotEmpty Then

                    ' Company and group both given: load the company, then the access record for
                    ' that pair.
                    Errore = GetLogin_LoadAzienda(cnLogin, Risultato, Login)
                    If Errore <> EsitoLogin.Normale Then
                        Return Errore
                    End If

                    Errore = GetLogin_LoadAccesso(cnLogin, Risultato, Login)
                    If Errore <> EsitoLogin.Normale Then
                        Return Errore
                    End If

                ElseIf Login.Azienda.IsNotEmpty Then

                    ' Only the company given: load it, then decide the group from the groups
                    ' available.
                    Errore = GetLogin_LoadAzienda(cnLogin, Risultato, Login)
                    If Errore <> EsitoLogin.Normale Then
                        Return Errore
                    End If

                    'lista dei gruppi disponibili
                    Dim AvailableGroups = CaricaListaGruppiDisponibili(cnLogin, Login)

                    ' No groups means no access; one group is selected by itself; with several,
                    ' their keys are joined into the Login argument's list, e.g. keys A and B give
                    ' "A,B".
                    If AvailableGroups.Count = 0 Then
                        Return EsitoLogin.NessunAccesso
                    ElseIf AvailableGroups.Count = 1 Then

                        Risultato.Gruppo = AvailableGroups.Keys(0)
                        Risultato.UserGroupsList = AvailableGroups.Keys(0)

                        ' The partly filled result, now holding the chosen group, is passed as the
                        ' Login argument so the access load works on it.
                        Login = Risultato
                        Errore = GetLogin_LoadAccesso(cnLogin, Risultato, Login)
                        If Errore <> EsitoLogin.Normale Then
                            Return Errore
                        End If
                    Else
                        Login.UserGroupsList = String.Join(",", AvailableGroups.Keys)
                    End If

                Else
                    'LISTA DEGLI ACCESSI
                    Dim ListaAccessi As ArrayList = RecuperaListaAccessiUtente(cnLogin, Login.Utente)
                    ' No company given: the user's access list decides. Zero entries deny access,
                    ' and one entry supplies both company and group. With several, nothing more is
                    ' loaded and Normale returns with only the user data.
                    If ListaAccessi.Count = 0 Then
                        Return EsitoLogin.NessunAccesso
                    ElseIf ListaAccessi.Count = 1 Then
                        Dim SA As StrutturaAccesso = ListaAccessi(0)
                        Risultato.Azienda = SA.Azienda

                        Login = Risultato
                        Errore = GetLogin_LoadAzienda(cnLogin, Risultato, Login)
                        If Errore <> EsitoLogin.Normale Then
                            Return Errore
                        End If

                        Risultato.UserGroupsList = SA.Gruppo
                        Risultato.Gruppo = SA.Gruppo

                        Risultato.UserGroupsList = SA.Gruppo
                        Login = Risultato
                        Errore = GetLogin_LoadAccesso(cnLogin, Risultato, Login)
                        If Errore <> EsitoLogin.Normale Then
                            Return Errore
                        End If

                    End If

                End If

                cnLogin.Close()
            End Using
            Return EsitoLogin.Normale

        Catch ex As Exception
            ' Any exception is logged and turned into Errore; Risultato may already be partly
            ' filled.
            Utility.LogRecord(ex, "PWNET")
            Return EsitoLogin.Errore
        End Try

    End Function

    ''' <summary>
    ''' Builds a full login for Username; PasswordScaduta and UtenteBloccato are outputs, and
    ''' Azienda is used only for the warehouse lookup.
    ''' </summary>
    Public Function GetLoginUtente(ByVal Username As String, ByVal Azienda As String, ByVal Gruppo As String, ByRef PasswordScaduta As Boolean, ByRef UtenteBloccato As Boolean) As TelnoVan.TelnoVan.StrutturaLogin
        ' Both connections are declared outside Try so the Finally block can close them whatever
        ' happens.
        Dim cnLogin As New OdbcConnection
        Dim cnAzienda As New OdbcConnection

        Try

            'Apertura connessione
            cnLogin.ConnectionString = Login.DBString
            cnLogin.Open()

            Dim Risultato As New TelnoVan.TelnoVan.StrutturaLogin
            ' Risultato starts from the instance's login, so any field not read below keeps the
            ' value already there.
            Risultato = Login

            UtenteBloccato = False

            Dim GruppoAzienda As New StrutturaGruppoAzienda

            'cerchiamo l'utente
            Dim Stringa As String = ""
            ' Only active users (STATO empty or NULL) match, the username is bound as a parameter,
            ' and the 'system' code is excluded.
            Stringa = "SELECT * FROM an_utenti WHERE (STATO='' OR STATO IS NULL)"
            Stringa = Stringa & " AND UTENTE = ?"
            Stringa = Stringa & " AND CODICE <> 'system'"

            Dim Comando As New OdbcCommand(Stringa, cnLogin)
            Comando.Parameters.AddWithValue("UTENTE", Utility.ValidateString(Username, TelnoVan.TelnoVan.MatchType.Text).Trim)
            Dim Tabella As OdbcDataReader = Comando.ExecuteReader
            ' An unknown user returns with an empty Password, which is how a failed lookup shows
            ' up to the caller.
            If Tabella.Read = False Then
                Risultato.Password = ""
                Return Risultato
            End If

            ' Lockout applies only to users in a company group; a group limit of 0 means no limit.
            ' With a limit of 5, a user at 5 attempts is blocked.
            If (Tabella("GRUPPOAZIENDE") & "").Trim <> "" Then
                GruppoAzienda = RecuperaGruppoAzienda(cnLogin, Tabella("GRUPPOAZIENDE"))
                ' A user whose group code cannot be found raises an exception, which is logged and
                ' rethrown below.
                If (GruppoAzienda.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaGruppoAzienda_" & Tabella("GRUPPOAZIENDE"))
                If (GruppoAzienda.NumTentativiLogin <> 0) AndAlso (Tabella("NUMTENTATIVILOGIN") >= GruppoAzienda.NumTentativiLogin) Then
                    ' A blocked user returns with username and code but an empty Password, so no
                    ' company or group checks follow.
                    UtenteBloccato = True
                    Risultato.Username = Tabella("UTENTE") & ""
                    Risultato.Utente = Tabella("CODICE") & ""
                    Risultato.Password = ""
                    Return Risultato
                End If
            End If

            Risultato.Username = Tabella("UTENTE") & ""
            Risultato.NomeUtente = Tabella("NOME") & ""
            Risultato.CognomeUtente = Tabella("COGNOME") & ""
            Risultato.Utente = Tabella("CODICE") & ""
            ' Appending "" turns DBNull columns into empty strings.
            Risultato.Password = Tabella("PASSWORD") & ""
            Risultato.Lingua = Tabella("LINGUA") & ""
            Risultato.EMail = Tabella("EMAIL") & ""
            Risultato.Stampante = Tabella("STAMPANTE") & ""
            Risultato.UtenteZetaFax = Tabella("UTENTEZETAFAX") & ""
            Risultato.CultureInfo = Tabella("CULTUREINFO") & ""
            ' The per-user tab limit is kept only when greater than 1; otherwise the company value
            ' or the default is applied later.
            If Tabella("NUMMAXSCHEDE") > 1 Then Risultato.NumeroMaxTab = Tabella("NUMMAXSCHEDE")
            ' Expired is assumed and only cleared. Never means no expiry, Default uses the company
            ' group's days, and any other number is the user's own validity. With 90 days, the
            ' password stays valid while the stored yyyyMMdd date plus 90 days is later than now.
            PasswordScaduta = True
            If Tabella("GIORNIVALIDITAPASSWORD") = ScadenzaPwd.Mai Then
                PasswordScaduta = False
            ElseIf Tabella("GIORNIVALIDITAPASSWORD") = ScadenzaPwd.Default Then
                ' Default validity without a company group leaves the password expired, as does a
                ' stored date that is not a valid date.
                If (Tabella("GRUPPOAZIENDE") & "").Trim <> "" Then
                    If GruppoAzienda.GGScadPass = ScadenzaPwd.Mai Then
                        PasswordScaduta = False
                    ElseIf Utility.IsDate(Tabella("DATAPASSWORD")) Then
                        If Date.ParseExact(Tabella("DATAPASSWORD"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).AddDays(GruppoAzienda.GGScadPass) > Date.Now Then
                            PasswordScaduta = False
                        End If
                    End If
                End If
            ElseIf Utility.IsDate(Tabella("DATAPASSWORD")) Then
                If Date.ParseExact(Tabella("DATAPASSWORD"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).AddDays(Integer.Parse(Tabella("GIORNIVALIDITAPASSWORD"))) > Date.Now Then
                    PasswordScaduta = False
                End If
            End If

            ' The reader is closed before the same connection runs further commands.
            Tabella.Close()

            'RECUPERO MAGAZZINI NON AUTORIZZATI PER L'UTENTE
            If (Login.DBAziendaString & "").Trim <> "" Then
                cnAzienda.ConnectionString = Login.DBAziendaString
                cnAzienda.Open()
                Risultato.MagazziniNonAutorizzati = Utility.CaricaMagazziniNonAutorizzatiUtente(cnAzienda, cnLogin, Azienda, Login.Utente)
                cnAzienda.Close()
            End If

            ' Company and group checks run only for a found user with a password who is neither
            ' blocked nor expired; the support user gets fixed values instead.
            If Risultato.Utente <> "" AndAlso Risultato.Password <> "" Then

                If Risultato.Utente.ToLower = "assistenza" Then
                    Risultato.Gruppo = "assistenza"
                    Risultato.Azienda = "assistenza"
                    Risultato.GruppoAzienda = "assistenza"
                ElseIf UtenteBloccato = False AndAlso PasswordScaduta = False Then
                    GetLogin_ControllaAzienda(cnLogin, Risultato, Login)
                    ' The group is checked only if the company survived its check.
                    If Risultato.Azienda <> "" Then GetLogin_ControllaGruppo(cnLogin, Risultato, Login)
                End If

            End If

            ' This part is driven by the instance login's company, not by the Azienda parameter.
            If Login.Azienda.IsNotEmpty Then

                'Recupero il DBAzienda e DBGlobal
                Stringa = "SELECT * FROM an_aziende WHERE STATO='' AND CODICE=?"
                Comando = New OdbcCommand(Stringa, cnLogin)
                Comando.Parameters.AddWithValue("CODICE", Login.Azienda & "")
                Tabella = Comando.ExecuteReader
                If Tabella.Read() = False Then
                    Tabella.Close()
                    Return Risultato
                End If
                ' Connection strings are stored encrypted in the company row and decrypted through
                ' Utility.
                Risultato.DBAziendaString = Utility.DecryptData(Tabella("DB"))
                Risultato.DBGlobalString = Utility.DecryptData(Tabella("GLOBAL"))
                Risultato.DBAzienda2String = Utility.DecryptData(Tabella("DB2"))
                Risultato.DBArchivioString = Utility.DecryptData(Tabella("DBARCHIVIO"))
                Risultato.DocPath = Tabella("DOCPATH")
                Risultato.GruppoAzienda = Tabella("GRUPPO")
                Risultato.ImagePath = Tabella("IMAGESPATH")
                Risultato.TemplatePath = Tabella("TEMPLATEPATH")
                Risultato.AliasAzienda = Tabella("ALIAS") & ""
                Risultato.PWArchivioPath = Tabella("PWARCHIVIOPATH")

                Risultato.ValutaAzienda = Tabella("VALUTA") & ""
                Risultato.IVAAzienda = Tabella("IVA") & ""
                Risultato.NazioneAzienda = Tabella("NAZIONE") & ""

                ' Tab limit priority: the user value if set, else the company value when above 1,
                ' else 10.
                If Risultato.NumeroMaxTab < 1 Then
                    If Tabella("NUMMAXSCHEDE") > 1 Then
                        Risultato.NumeroMaxTab = Tabella("NUMMAXSCHEDE")
                    Else
                        Risultato.NumeroMaxTab = 10
                    End If
                End If

                Tabella.Close()

                'lista dei gruppi disponibili
                Risultato.ParametriAziendali = CreaHashParametriAziendali(cnLogin, Nothing, Login.Azienda)
                Dim AvailableGroups = CaricaListaGruppiDisponibili(cnLogin, Login)

                ' Exactly one group is selected and its access loaded, ignoring that call's
                ' result. Otherwise the keys are joined, e.g. A and B give "A,B," trimmed to
                ' "A,B"; no groups give "".
                If AvailableGroups.Count = 1 Then
                    Risultato.Gruppo = AvailableGroups.Keys(0)
                    Risultato.UserGroupsList = AvailableGroups.Keys(0)
                    Login = Risultato
                    GetLogin_LoadAccesso(cnLogin, Risultato, Login)

                Else
                    Risultato.UserGroupsList = ""
                    For Each AviableGroup As Object In AvailableGroups
                        Risultato.UserGroupsList &= AviableGroup.key & ","
                    Next
                    Risultato.UserGroupsList = Risultato.UserGroupsList.TrimEnd(",")
                End If

                ' With a group known, its access row supplies the timeout; if no active row exists
                ' the group is cleared.
                If Login.Gruppo.IsNotEmpty Then
                    Stringa = "SELECT TIMEOUT FROM pw_accessi " _
                        & "WHERE STATO='' AND UTENTE=? AND AZIENDA=? AND GRUPPO=?"
                    Comando = New OdbcCommand(Stringa, cnLogin)
                    Comando.Parameters.AddWithValue("UTENTE", Login.Utente & "")
                    Comando.Parameters.AddWithValue("AZIENDA", Login.Azienda & "")
                    Comando.Parameters.AddWithValue("GRUPPO", Login.Gruppo & "")
                    Tabella = Comando.ExecuteReader
                    If Tabella.Read = False Then
                        Risultato.Gruppo = ""
                    Else
                        Risultato.TimeOut = Tabella("TIMEOUT")
                    End If

                    'Recupero elemento legato
                    Dim MieiElem = RecuperaElementiLegatiAUtente(cnLogin, Login.Azienda, Login.Utente, TipoEleCollegato.Elemento)
                    ' Only the first linked element is kept; the same applies to the linked
                    ' employee below.
                    If MieiElem IsNot Nothing AndAlso MieiElem.Count > 0 Then
                        Risultato.ElementoCollegato = MieiElem(0) & ""
                    End If

                    'Recupero dipendente legato
                    Dim MieiDip = RecuperaElementiLegatiAUtente(cnLogin, Login.Azienda, Login.Utente, TipoEleCollegato.Dipendente)
                    If MieiDip IsNot Nothing AndAlso MieiDip.Count > 0 Then
                        Risultato.DipendenteHR = MieiDip(0) & ""
                    End If

                    Tabella.Close()
                End If
            End If
            cnLogin.Close()

            Return Risultato

        Catch ex As Exception
            ' Unlike GetLogin, the exception is logged and then rethrown to the caller.
            Utility.LogRecord(ex, "PWNET")
            Throw
        Finally
            ' Both connections are closed here on every path, including early returns and
            ' exceptions.
            If cnLogin.State <> ConnectionState.Closed Then
                cnLogin.Close()
            End If
            If cnAzienda.State <> ConnectionState.Closed Then
                cnAzienda.Close()
            End If
        End Try
    End Function

End Class
