' Checks a user's login against the user, company and access tables, then fills a login result
' with user, company and access data. Each GetLogin_Load step starts its result from the login
' passed in, adds fields and returns an EsitoLogin code. Errors are logged, and the step returns
' Errore or Nothing instead of throwing. The ControllaAzienda and ControllaGruppo helpers pick a
' company or group on their own when only one is available, passing each result in as the next
' step's login. Company and group lists come from active pw_accessi rows, in PREDEFINITO order,
' without duplicates.
#Region "Imports"
Imports System.Data.Odbc
Imports System.Web.HttpContext
Imports TelnoVan
Imports TelnoVan.Extensions
#End Region

Partial Public Class FunzioniPegasoWeb

#Region "LOGIN"

    ''' <summary>
    ''' Looks up active users by trimmed Username and runs every check inside one transaction on
    ''' DBsys. The transaction is committed before each normal return and rolled back in the Catch.
    ''' Each pass of the loop ends in a Return, so only the first matching row is ever checked; with
    ''' no row the loop is skipped and NoUtente is returned. The checks run in order: group lock,
    ''' allowed login type, password, internal address range, password expiry.
    ''' </summary>
    Private Function GetLogin_LoadUtente(ByRef DBsys As OdbcConnection, _
                                   ByRef Risultato As TelnoVan.TelnoVan.StrutturaLogin, _
                                   ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, _
                                   ByVal HostAddress As String) As EsitoLogin
        '*** Carica Informazioni Utente
        Dim SQLStr As String
        ' Declared outside the Try so the Catch can roll it back; it is set to Nothing after the
        ' final commit so a later error does not call Rollback on a committed transaction.
        Dim DBsysTran As OdbcTransaction = Nothing

        Try
            Risultato = Login

            ' Filled only when the user has a company group; the lockout, login-type and
            ' group-expiry checks below read from it.
            Dim DatiGrupAz As StrutturaGruppoAzienda = Nothing

            DBsysTran = DBsys.BeginTransaction

            SQLStr = ""
            ' Only rows with an empty or null STATO count, and the 'system' code is left out; a
            ' null Username is sent as an empty string.
            SQLStr = "SELECT * FROM an_utenti WHERE (STATO='' OR STATO IS NULL)"
            SQLStr &= " AND UTENTE = ?"
            SQLStr &= " AND CODICE <> 'system'" '*** Inserito per cambiare logica di ritorno errore in multiazienda

            Dim UtenteCmd As OdbcCommand = New OdbcCommand(SQLStr, DBsys, DBsysTran)
            UtenteCmd.Parameters.AddWithValue("@UTENTE", If(Login.Username, "").Trim)
            Dim UtentiTable As New DataTable
            Using UtentiAdapter As OdbcDataAdapter = New OdbcDataAdapter(UtenteCmd)
                UtentiAdapter.Fill(UtentiTable)
            End Using

            For Each RowUtente As DataRow In UtentiTable.Rows
                Dim DatiUtente As StrutturaUtente = Me.RiempiStrutturaUtente(RowUtente)
                '*** Controlla Stato Multi Azienda Gruppo Azienda (NumtentatiLogin e DefAbilitazioneLogin)
                If (DatiUtente.GruppoAziende).IsNotEmpty Then 'normale gestione
                    ' A group that does not resolve to a code throws, so the Catch rolls back and
                    ' returns Errore.
                    DatiGrupAz = RecuperaGruppoAzienda(DBsys, DBsysTran, DatiUtente.GruppoAziende)
                    If DatiGrupAz.Codice Is Nothing OrElse DatiGrupAz.Codice.Trim = "" Then
                        Throw New Exception("er_RecuperaGruppoAzienda_" & DatiUtente.GruppoAziende)
                    End If
                    '*** verifica numero tentativi login
                    If DatiGrupAz.NumTentativiLogin <> 0 Then
                        ' A limit of 0 turns the lockout off. Example: limit 3 and a stored count
                        ' of 3 gives UtenteBloccato before the password is even compared.
                        If DatiUtente.TentativiLogin >= DatiGrupAz.NumTentativiLogin Then
                            '*** Richiamare funzione sblocco utente in caso di troppi tentativi falliti (each no permit)
                            Risultato.Username = DatiUtente.UserName
                            Risultato.Utente = DatiUtente.Codice
                            Risultato.Password = ""
                            DBsysTran.Commit()
                            Return EsitoLogin.UtenteBloccato
                        End If
                    End If
                    'verifica abilitazione login
                    Dim AbilitazioneLogin As TelnoVan.TelnoVan.TipologiaLogin = DatiUtente.TipoLoginAbilitati
                    ' Int32.MaxValue in the user's own mask means "use the group default
                    ' DefLoginAbilitati".
                    If AbilitazioneLogin = Int32.MaxValue Then
                        AbilitazioneLogin = DatiGrupAz.DefLoginAbilitati
                    End If
                    ' A requested type of Int32.MaxValue skips this check. Otherwise HasFlag needs
                    ' every bit of the requested type set in the allowed mask. Example: mask 6
                    ' with request 2 passes, while request 1 gives 6 And 1 = 0 and returns
                    ' LoginNonAbilitato.
                    If Login.TipoLogin <> Int32.MaxValue Then
                        If Not AbilitazioneLogin.HasFlag(Login.TipoLogin) Then
                            Risultato.Username = DatiUtente.UserName
                            Risultato.Utente = DatiUtente.Codice
                            Risultato.Password = ""
                            DBsysTran.Commit()
                            Return EsitoLogin.LoginNonAbilitato
                        End If
                    End If
                End If
                '*** Controlla la Validita password
                If DatiUtente.Password <> Login.Password Then
                    '*** incrementa tentativi login
                    If (DatiGrupAz.Codice).IsNotEmpty() Then
                        ' On a wrong password the failure count goes up by one only for a user
                        ' with a group whose limit is not zero. Users without a group are never
                        ' counted or locked.
                        If DatiGrupAz.NumTentativiLogin <> 0 Then
                            Risultato.Username = DatiUtente.UserName
                            Risultato.Utente = DatiUtente.Codice
                            ' Writes the stored count plus one for this user code; any result
                            ' other than 1 throws, and the Catch rolls the transaction back.
                            If Utility.SetFlag(DBsys, DBsysTran, "an_utenti", DatiUtente.TentativiLogin + 1, "NUMTENTATIVILOGIN", New System.Collections.Specialized.StringCollection From {"CODICE = '" & DatiUtente.Codice & "'"}) <> 1 Then
                                Throw New Exception("er_UPDATE_an_utenti_NUMTENTATIVILOGIN_" & DatiUtente.Codice)
                            End If
                        End If
                    End If
                    ' Returns PasswordErrata with the password blanked, after committing any
                    ' counter update.
                    Risultato.Password = ""
                    DBsysTran.Commit()
                    Return EsitoLogin.PasswordErrata
                End If

                '*** Verifica l'abilitazione all'accesso esterno
                Dim OkAccessoInterno As Boolean = False
                ' Requests from the IPv6 loopback "::1" skip the range check, as do empty
                ' RangeIndirizziInterni and users with AbilitaEsterno set.
                If HostAddress <> "::1" Then
                    If Login.RangeIndirizziInterni.IsNotEmpty Then
                        If Not DatiUtente.AbilitaEsterno Then
                            ' Starts out true, so when the range or host cannot be parsed the user
                            ' gets in; only an address that parses and falls outside the range is
                            ' rejected.
                            OkAccessoInterno = True
                            ' Replaces the shared Utility with one built from Login; later calls
                            ' in this method (SetFlag, IsDate,
                            ' CaricaMagazziniNonAutorizzatiUtente) use this new instance.
                            Me.Utility = New TelnoVan.TelnoVan(Login)
                            Dim IPlow As System.Net.IPAddress = Nothing
                            Dim IPhigh As System.Net.IPAddress = Nothing
                            Dim IPX As System.Net.IPAddress = Nothing
                            ' The range is read as "low,high". A value with no comma makes index 1
                            ' throw, and the Catch turns that into Errore.
                            If System.Net.IPAddress.TryParse(If(Login.RangeIndirizziInterni, "").Trim.Split(",")(0), IPlow) AndAlso System.Net.IPAddress.TryParse(If(Login.RangeIndirizziInterni, "").Trim.Split(",")(1), IPhigh) AndAlso System.Net.IPAddress.TryParse(HostAddress, IPX) Then
                                Dim IPlowBytes As Byte() = IPlow.MapToIPv4().GetAddressBytes()
                                Dim IplowUInt32 As UInt32 = Convert.ToUInt32((Convert.ToUInt32(IPlowBytes(0)) << 24) Or (Convert.ToUInt32(IPlowBytes(1)) << 16) Or (Convert.ToUInt32(IPlowBytes(2)) << 8) Or (Convert.ToUInt32(IPlowBytes(3))))
                                Dim IPhighBytes As Byte() = IPhigh.MapToIPv4().GetAddressBytes()
                                Dim IPhighUInt32 As UInt32 = Convert.ToUInt32((Convert.ToUInt32(IPhighBytes(0)) << 24) Or (Convert.ToUInt32(IPhighBytes(1)) << 16) Or (Convert.ToUInt32(IPhighBytes(2)) << 8) Or (Convert.ToUInt32(IPhighBytes(3))))
                                Dim IPXBytes As Byte() = IPX.MapToIPv4().GetAddressBytes()
                                Dim IPXUInt32 As UInt32 = Convert.ToUInt32((Convert.ToUInt32(IPXBytes(0)) << 24) Or (Convert.ToUInt32(IPXBytes(1)) << 16) Or (Convert.ToUInt32(IPXBytes(2)) << 8) Or (Convert.ToUInt32(IPXBytes(3))))
                                OkAccessoInterno = (IplowUInt32 <= IPXUInt32 AndAlso Not IPXUInt32 > IPhighUInt32)
                            End If
                            If Not OkAccessoInterno Then
                                Risultato.Username = DatiUtente.UserName
                                Risultato.Utente = DatiUtente.Codice
                                Risultato.Password = ""
                                DBsysTran.Commit()
                                Return EsitoLogin.NonAbilitatoEsterno
                            End If
                        End If
                    End If
                End If

                '*** Aggiorna qui Risultato
                Risultato.TipoUtente = DatiUtente.Tipo
                ' From here on Risultato holds the database values, including the stored password
                ' in place of the one supplied.
                Risultato.Username = DatiUtente.UserName
                Risultato.NomeUtente = DatiUtente.Nome
                Risultato.CognomeUtente = DatiUtente.Cognome
                Risultato.DescrizioneUtente = DatiUtente.DescrizioneUtente
                Risultato.Utente = DatiUtente.Codice
                Risultato.Password = DatiUtente.Password
                Risultato.Lingua = DatiUtente.Lingua
                Risultato.EMail = DatiUtente.EMail
                Risultato.Stampante = DatiUtente.Stampante
                Risultato.UtenteZetaFax = DatiUtente.UtenteZetaFax
                Risultato.CultureInfo = DatiUtente.CultureInfo
                ' A value of 1 or less leaves NumeroMaxTab as it came in, so GetLogin_LoadAzienda
                ' can later fill in the company value or 10.
                If DatiUtente.NumMaxSchede > 1 Then
                    Risultato.NumeroMaxTab = DatiUtente.NumMaxSchede
                End If

                '*** Verifica scadenza Password (No system & ESAME)
                If Login.TipoLogin = TelnoVan.TelnoVan.TipologiaLogin.VS OrElse _
                   Login.TipoLogin = TelnoVan.TelnoVan.TipologiaLogin.AndroidClient Then

                    ' Expiry is checked only for the VS and AndroidClient login types. The
                    ' password starts as expired and is cleared by ScadenzaPwd.Mai or by a valid
                    ' DataPassword newer than the cutoff. A user set to Default who has a group
                    ' uses the group's GGScadPass. Anyone else uses their own day count.
                    Dim PasswordScaduta As Boolean = True
                    If DatiUtente.GiorniValiditaPassword = ScadenzaPwd.Mai Then
                        PasswordScaduta = False
                    ElseIf DatiUtente.GiorniValiditaPassword = ScadenzaPwd.Default AndAlso (DatiUtente.GruppoAziende).IsNotEmpty Then
                        '*** Di gruppo
                        If DatiGrupAz.GGScadPass = ScadenzaPwd.Mai Then
                            PasswordScaduta = False
                        Else
                            '*** verifica scadenza password
                            If Utility.IsDate(DatiUtente.DataPassword) Then
                                ' The cutoff is today minus the validity days in ToInt form, and
                                ' it must be strictly less than DataPassword. A DataPassword that
                                ' is not a valid date leaves the password expired.
                                If DateTime.Today.AddDays(CInt(-DatiGrupAz.GGScadPass)).ToInt < DatiUtente.DataPassword Then
                                    PasswordScaduta = False
                                End If
                            End If
                        End If
                    Else
                        If Utility.IsDate(DatiUtente.DataPassword) Then
                            '*** verifica scadenza password
                            If DateTime.Today.AddDays(CInt(-DatiUtente.GiorniValiditaPassword)).ToInt < DatiUtente.DataPassword Then
                                PasswordScaduta = False
                            End If
                        End If
                    End If
                    ' Returns after a commit without resetting the failure count; Risultato
                    ' already holds the user fields filled in above.
                    If PasswordScaduta Then
                        DBsysTran.Commit()
                        Return EsitoLogin.PasswordScaduta
                    End If

                End If

                ' A successful login resets the counter to 0 for the trimmed user code; if the
                ' result is not 1 it throws, the transaction rolls back and Errore is returned.
                If Utility.SetFlag(DBsys, DBsysTran, "an_utenti", 0, "NUMTENTATIVILOGIN", New System.Collections.Specialized.StringCollection From {"CODICE = '" & If(DatiUtente.Codice, "").Trim & "'"}) <> 1 Then
                    Throw New Exception("er_SetFlag_an_utenti_" & DatiUtente.Codice & "_NUMTENTATIVILOGIN_0")
                End If

                DBsysTran.Commit()
                DBsysTran = Nothing

                '*** Controlla se carica o meno i magazzini non abilitati
                If If(Login.DBAziendaString, "").Trim <> "" Then

                    ' Warehouse limits are loaded only when Login has a company connection string,
                    ' and they are keyed on Login.Azienda and Login.Utente, not on the values just
                    ' loaded.
                    Using DBAzienda As New OdbcConnection(Login.DBAziendaString)
                        DBAzienda.Open()
                        Risultato.MagazziniNonAutorizzati = Utility.CaricaMagazziniNonAutorizzatiUtente(DBAzienda, DBsys, Login.Azienda, Login.Utente)
                        DBAzienda.Close()
                    End Using

                End If

                Return EsitoLogin.Normale
            Next

            ' No active user matched the Username.
            Risultato.Password = ""
            DBsysTran.Commit()
            Return EsitoLogin.NoUtente

        Catch ex As Exception
            ' Every error path blanks the password. Rollback runs only while the transaction is
            ' still open.
            Risultato.Password = ""
            Me.Utility.LogRecord(ex, "PWNET")
            If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
            Return EsitoLogin.Errore
        End Try
    End Function

    ''' <summary>
    ''' Reads the company row whose STATO is exactly empty (a null STATO does not match here, unlike
    ''' the user query). It decrypts its four connection strings through Utility.DecryptData and
    ''' copies its paths and currency, VAT and country fields. With no row it returns
    ''' NessunaAzienda.
    ''' </summary>
    Private Function GetLogin_LoadAzienda(ByRef DBsys As OdbcConnection, _
                                    ByRef Risultato As TelnoVan.TelnoVan.StrutturaLogin, _
                                    ByVal Login As TelnoVan.TelnoVan.StrutturaLogin) As EsitoLogin
        '*** Carica Informazioni Azienda
        Dim cmdStr As String
        Dim myCMD As OdbcCommand
        Dim rdAz As OdbcDataReader = Nothing

        Try
            Risultato = Login

            cmdStr = "SELECT * FROM an_aziende WHERE STATO='' AND CODICE=?"

            myCMD = New OdbcCommand(cmdStr, DBsys)
            myCMD.Parameters.AddWithValue("@CODICE", If(Login.Azienda, ""))
            rdAz = myCMD.ExecuteReader()

            If Not rdAz.Read Then
                rdAz.Close()
                Return EsitoLogin.NessunaAzienda
            End If
            '*** Aggiorna qui Risultato
            Risultato.DBAziendaString = Me.Utility.DecryptData(rdAz("DB"))
            Risultato.DBGlobalString = Me.Utility.DecryptData(rdAz("GLOBAL"))
            Risultato.DBAzienda2String = Me.Utility.DecryptData(rdAz("DB2"))
            Risultato.DBArchivioString = Me.Utility.DecryptData(rdAz("DBARCHIVIO"))
            Risultato.DocPath = rdAz("DOCPATH")
            Risultato.GruppoAzienda = rdAz("GRUPPO")
            Risultato.ImagePath = rdAz("IMAGESPATH")
            Risultato.TemplatePath = rdAz("TEMPLATEPATH")
            ' Appending "" turns a DBNull in these columns into an empty string.
            Risultato.AliasAzienda = rdAz("ALIAS") & ""
            Risultato.PWArchivioPath = rdAz("PWARCHIVIOPATH")
            Risultato.ValutaAzienda = rdAz("VALUTA") & ""
            Risultato.IVAAzienda = rdAz("IVA") & ""
            Risultato.NazioneAzienda = rdAz("NAZIONE") & ""
            ' A tab limit already set on the incoming login is kept. Otherwise the company
            ' NUMMAXSCHEDE is used when it is above 1, else 10. Example: company value 1 gives 10,
            ' company value 5 gives 5.
            If Risultato.NumeroMaxTab < 1 Then
                If rdAz("NUMMAXSCHEDE") > 1 Then
                    Risultato.NumeroMaxTab = rdAz("NUMMAXSCHEDE")
                Else
                    Risultato.NumeroMaxTab = 10
                End If
            End If

            ' Closed before the parameter query runs on the same connection.
            rdAz.Close()

            '*** Parametri Azienda Risultato
            Risultato.ParametriAziendali = Me.CreaHashParametriAziendali(DBsys, Nothing, Login.Azienda)

            Return EsitoLogin.Normale

        Catch ex As Exception
            Me.Utility.LogRecord(ex, "PWNET")
            If rdAz IsNot Nothing AndAlso Not rdAz.IsClosed Then rdAz.Close()
            Return EsitoLogin.Errore
        End Try
    End Function

    ''' <summary>
    ''' Needs Utente, Azienda and Gruppo already on Login. With no active pw_accessi row it clears
    ''' Gruppo and returns NessunAccesso. Otherwise it copies TIMEOUT and the first linked element
    ''' and first linked HR employee for the user in that company.
    ''' </summary>
    Private Function GetLogin_LoadAccesso(ByRef DBsys As OdbcConnection, _
                                    ByRef Risultato As TelnoVan.TelnoVan.StrutturaLogin, _
                                    ByVal Login As TelnoVan.TelnoVan.StrutturaLogin) As EsitoLogin
        '*** Carica Informazioni Accesso
        Dim cmdStr As String
        Dim myCMD As OdbcCommand
        Dim rdAcc As OdbcDataReader = Nothing

        Try
            Risultato = Login

            cmdStr = "SELECT TIMEOUT FROM pw_accessi WHERE STATO='' AND UTENTE=? AND AZIENDA=? AND GRUPPO=?"

            myCMD = New OdbcCommand(cmdStr, DBsys)
            myCMD.Parameters.AddWithValue("@UTENTE", If(Login.Utente, ""))
            myCMD.Parameters.AddWithValue("@AZIENDA", If(Login.Azienda, ""))
            myCMD.Parameters.AddWithValue("@GRUPPO", If(Login.Gruppo, ""))
            rdAcc = myCMD.ExecuteReader()

            If Not rdAcc.Read Then
                Risultato.Gruppo = ""
                rdAcc.Close()
                Return EsitoLogin.NessunAccesso
            End If
            '*** Aggiorna qui Risultato
            Risultato.TimeOut = rdAcc("TIMEOUT")
            '*** Elemento Collegato
            Dim myListaEleGest As ArrayList = Me.RecuperaElementiLegatiAUtente(DBsys, Login.Azienda, Login.Utente, FunzioniPegasoWeb.TipoEleCollegato.Elemento)
            ' Only the first entry is used; a list that is Nothing or empty leaves the field as it
            ' came in.
            If (myListaEleGest IsNot Nothing) AndAlso (myListaEleGest.Count > 0) Then
                Risultato.ElementoCollegato = myListaEleGest(0) & ""
            End If
            '*** Dipendente HR
            Dim myListaDip As ArrayList = Me.RecuperaElementiLegatiAUtente(DBsys, Login.Azienda, Login.Utente, FunzioniPegasoWeb.TipoEleCollegato.Dipendente)
            If (myListaDip IsNot Nothing) AndAlso (myListaDip.Count > 0) Then
                Risultato.DipendenteHR = myListaDip(0) & ""
            End If

            rdAcc.Close()

            Return EsitoLogin.Normale

        Catch ex As Exception
            Me.Utility.LogRecord(ex, "PWNET")
            If rdAcc IsNot Nothing AndAlso Not rdAcc.IsClosed Then rdAcc.Close()
            Return EsitoLogin.Errore
        End Try
    End Function

    ''' <summary>
    ''' With exactly one group it selects that group and runs GetLogin_LoadAccesso, ignoring the
    ''' code it returns. With zero or several groups it only lists the codes in UserGroupsList. A
    ''' list that comes back Nothing fails on Count and is only logged.
    ''' </summary>
    Private Sub GetLogin_ControllaGruppo(ByRef DBsys As OdbcConnection, _
                                   ByRef Risultato As TelnoVan.TelnoVan.StrutturaLogin, _
                                   ByVal Login As TelnoVan.TelnoVan.StrutturaLogin)
        Try
            Dim lstGruppi As Generic.Dictionary(Of String, String) = Me.CaricaListaGruppiDisponibili(DBsys, Login)
            If lstGruppi.Count = 1 Then
                Risultato.Gruppo = lstGruppi.Keys(0)
                Risultato.UserGroupsList = lstGruppi.Keys(0)
                ' Login is ByVal, so this only changes the local copy the next call reads,
                ' carrying the chosen group into GetLogin_LoadAccesso.
                Login = Risultato
                Me.GetLogin_LoadAccesso(DBsys, Risultato, Login)
            Else
                For Each myGruppo As Object In lstGruppi
                    ' Adds to whatever UserGroupsList already holds; keys A and B give "A,B" once
                    ' the trailing comma is trimmed.
                    Risultato.UserGroupsList &= myGruppo.key & ","
                Next
                Risultato.UserGroupsList = If(Risultato.UserGroupsList, "").TrimEnd(",")
            End If
        Catch ex As Exception
            Me.Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' With exactly one company it selects it and runs GetLogin_LoadAzienda, then
    ''' GetLogin_LoadAccesso; the codes they return are ignored. With zero or several companies
    ''' Risultato stays as it was.
    ''' </summary>
    Private Sub GetLogin_ControllaAzienda(ByRef DBsys As OdbcConnection, _
                               ByRef Risultato As TelnoVan.TelnoVan.StrutturaLogin, _
                               ByVal Login As TelnoVan.TelnoVan.StrutturaLogin)
        Try
            Dim lstAziende As Generic.Dictionary(Of String, String) = Me.CaricaListaAziendeDisponibili(DBsys, Login)
            '*** Se solo una azienda la carica lancia GetLogin_LoadAzienda e GetLogin_LoadAccesso
            If lstAziende.Count = 1 Then
                Risultato.Azienda = lstAziende.Keys(0)
                Login = Risultato
                Me.GetLogin_LoadAzienda(DBsys, Risultato, Login)
                ' Needed because each load starts by setting Risultato = Login; without this the
                ' access step would drop the company data just loaded.
                Login = Risultato
                Me.GetLogin_LoadAccesso(DBsys, Risultato, Login)
            End If
        Catch ex As Exception
            Me.Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Same lookup run without a transaction.
    ''' </summary>
    Public Function CreaHashParametriAziendali(ByRef DBsys As OdbcConnection, ByVal Azienda As String) As Hashtable
        Try
            Return Me.CreaHashParametriAziendali(DBsys, Nothing, Azienda)
        Catch Ex As Exception
            Me.Utility.LogRecord(Ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps each CODICE to VALORE for the given DITTA. A duplicate CODICE makes Hashtable.Add
    ''' throw, and the method returns Nothing. Errors are logged under Me.Login.Utente, not "PWNET".
    ''' </summary>
    Public Function CreaHashParametriAziendali(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal Azienda As String) As Hashtable
        Try
            Dim myList As New Hashtable
            Dim cmdStr As String
            cmdStr = "SELECT * FROM an_aziende_param WHERE DITTA = ? "

            Dim DBCmd As OdbcCommand = New OdbcCommand(cmdStr, DBsys, DBsysTran)
            DBCmd.Parameters.AddWithValue("@DITTA", If(Azienda, ""))
            Dim DBRead As OdbcDataAdapter = New OdbcDataAdapter(DBCmd)
            Dim DBTable As New DataTable

            DBRead.Fill(DBTable)

            For Each pr As DataRow In DBTable.Rows

                myList.Add(pr("CODICE"), pr("VALORE"))

            Next

            Return myList

        Catch Ex As Exception
            Me.Utility.LogRecord(Ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection from Login.DBString. Finally closes it if it is still open,
    ''' including after a failed open or inner error. Returns Nothing on failure.
    ''' </summary>
    Public Function CaricaListaAziendeDisponibili(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin) As Generic.Dictionary(Of String, String)
        Dim DBsys As New OdbcConnection
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            '*** recupero lista aziende collegate all'utente e che hanno abilitazioni di accesso
            Dim AziDispon As Generic.Dictionary(Of String, String) = Me.CaricaListaAziendeDisponibili(DBsys, Login)
            DBsys.Close()
            Return AziDispon

        Catch ex As Exception
            Me.Utility.LogRecord(ex, "PWNET")
            Return Nothing
        Finally
            If DBsys.State <> ConnectionState.Closed Then
                DBsys.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Lists the user's companies from active pw_accessi rows, most preferred first. Each code is
    ''' looked up in an_aziende under the active-status condition; a blank result or a code already
    ''' added is skipped, so the first entry for a code wins. Each value is the trimmed DESCRIZIONE,
    ''' which takes a second lookup per company.
    ''' </summary>
    Private Function CaricaListaAziendeDisponibili(ByRef DBsys As OdbcConnection, ByVal Login As TelnoVan.TelnoVan.StrutturaLogin) As Generic.Dictionary(Of String, String)
        Try
            Dim Statement As String = "SELECT AZIENDA FROM pw_accessi WHERE (STATO IS NULL OR STATO = '') AND UTENTE = ? ORDER BY PREDEFINITO DESC"

            Dim cmd As OdbcCommand = New OdbcCommand(Statement, DBsys)
            cmd.Parameters.AddWithValue("@UTENTE", If(Login.Utente, ""))
            Dim ada As OdbcDataAdapter = New OdbcDataAdapter(cmd)
            Dim dts As DataTable = New DataTable

            ada.Fill(dts)

            Dim CodAzienda As String = ""
            Dim DesAzienda As String = ""
            Dim condizioni As Collections.Specialized.StringCollection = New Collections.Specialized.StringCollection

            condizioni.Add("(STATO IS NULL OR STATO = '')")

            Dim li_Aziende As Generic.Dictionary(Of String, String) = New Generic.Dictionary(Of String, String)

            For Each drw As DataRow In dts.Rows

                CodAzienda = Me.Utility.GetCodeValue(DBsys, "an_aziende", drw("AZIENDA"), "CODICE", "CODICE", False, condizioni, "", -1) & ""

                If If(CodAzienda, "").Trim <> "" AndAlso Not li_Aziende.ContainsKey(If(CodAzienda, "").Trim) Then

                    DesAzienda = Me.Utility.GetCodeValue(DBsys, "an_aziende", CodAzienda, "CODICE", "DESCRIZIONE", False, condizioni, "", -1) & ""
                    li_Aziende.Add(If(CodAzienda, "").Trim, If(DesAzienda, "").Trim)

                End If

            Next

            Return li_Aziende

        Catch ex As Exception
            Me.Utility.LogRecord(ex, "PWNET")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same open, delegate and close pattern as the company list, using Login.DBString.
    ''' </summary>
    Public Function CaricaListaGruppiDisponibili(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin) As Generic.Dictionary(Of String, String)
        Dim DBsys As New OdbcConnection
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()

            '*** recupero lista gruppi collegati all'utente e che hanno abilitazioni di accesso x Azienda corrente
            Dim GruppiDispon As Generic.Dictionary(Of String, String) = Me.CaricaListaGruppiDisponibili(DBsys, Login)
            DBsys.Close()
            Return GruppiDispon

        Catch ex As Exception
            Me.Utility.LogRecord(ex, "PWNET")
            Return Nothing
        Finally
            If DBsys.State <> ConnectionState.Closed Then
                DBsys.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Lists groups for the user in the login's current company from active pw_accessi rows. Each
    ''' is checked against an_gruppi, and blank or repeated codes are skipped, so the first entry
    ''' wins. The value is the trimmed description.
    ''' </summary>
    Private Function CaricaListaGruppiDisponibili(ByRef DBsys As OdbcConnection, ByVal Login As TelnoVan.TelnoVan.StrutturaLogin) As Generic.Dictionary(Of String, String)
        Try
            Dim Statement As String = "SELECT GRUPPO FROM pw_accessi WHERE (STATO IS NULL OR STATO = '') AND UTENTE = ? AND AZIENDA=? ORDER BY PREDEFINITO DESC"

            Dim cmd As OdbcCommand = New OdbcCommand(Statement, DBsys)
            cmd.Parameters.AddWithValue("@UTENTE", If(Login.Utente, ""))
            cmd.Parameters.AddWithValue("@AZIENDA", If(Login.Azienda, ""))
            Dim ada As OdbcDataAdapter = New OdbcDataAdapter(cmd)
            Dim dts As DataTable = New DataTable

            ada.Fill(dts)

            Dim CodGruppo As String = ""
            Dim DesGruppo As String = ""
            Dim condizioni As Collections.Specialized.StringCollection = New Collections.Specialized.StringCollection

            condizioni.Add("(STATO IS NULL OR STATO = '')")

            Dim li_Gruppi As Generic.Dictionary(Of String, String) = New Generic.Dictionary(Of String, String)

            For Each drw As DataRow In dts.Rows

                CodGruppo = Me.Utility.GetCodeValue(DBsys, "an_gruppi", drw("GRUPPO"), "CODICE", "CODICE", False, condizioni, "", -1) & ""

                If If(CodGruppo, "").Trim <> "" AndAlso Not li_Gruppi.ContainsKey(If(CodGruppo, "").Trim) Then

                    DesGruppo = Me.Utility.GetCodeValue(DBsys, "an_gruppi", CodGruppo, "CODICE", "DESCRIZIONE", False, condizioni, "", -1) & ""
                    li_Gruppi.Add(If(CodGruppo, "").Trim, If(DesGruppo, "").Trim)

                End If

            Next

            Return li_Gruppi

        Catch ex As Exception
            Me.Utility.LogRecord(ex, "PWNET")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same query and duplicate skipping as the overload above, but it takes the user and company
    ''' codes directly and runs on the caller's open connection.
    ''' </summary>
    Public Function CaricaListaGruppiDisponibili(ByRef DBsys As OdbcConnection, ByVal Utente As String, ByVal Azienda As String) As Generic.Dictionary(Of String, String)
        Try
            Dim Statement As String = "SELECT GRUPPO FROM pw_accessi WHERE (STATO IS NULL OR STATO = '') AND UTENTE = ? AND AZIENDA=? ORDER BY PREDEFINITO DESC"

            Dim cmd As OdbcCommand = New OdbcCommand(Statement, DBsys)
            cmd.Parameters.AddWithValue("@UTENTE", If(Utente, ""))
            cmd.Parameters.AddWithValue("@AZIENDA", If(Azienda, ""))
            Dim ada As OdbcDataAdapter = New OdbcDataAdapter(cmd)
            Dim dts As DataTable = New DataTable

            ada.Fill(dts)

            Dim CodGruppo As String = ""
            Dim DesGruppo As String = ""
            Dim condizioni As Collections.Specialized.StringCollection = New Collections.Specialized.StringCollection

            condizioni.Add("(STATO IS NULL OR STATO = '')")

            Dim li_Gruppi As Generic.Dictionary(Of String, String) = New Generic.Dictionary(Of String, String)

            For Each drw As DataRow In dts.Rows

                CodGruppo = Me.Utility.GetCodeValue(DBsys, "an_gruppi", drw("GRUPPO"), "CODICE", "CODICE", False, condizioni, "", -1) & ""

                If If(CodGruppo, "").Trim <> "" AndAlso Not li_Gruppi.ContainsKey(If(CodGruppo, "").Trim) Then

                    DesGruppo = Me.Utility.GetCodeValue(DBsys, "an_gruppi", CodGruppo, "CODICE", "DESCRIZIONE", False, condizioni, "", -1) & ""
                    li_Gruppi.Add(If(CodGruppo, "").Trim, If(DesGruppo, "").Trim)

                End If

            Next

            Return li_Gruppi

        Catch ex As Exception
            Me.Utility.LogRecord(ex, "PWNET")
            Return Nothing
        End Try

    End Function

#End Region

End Class
