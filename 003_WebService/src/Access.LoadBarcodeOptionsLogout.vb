' Builds the session data a mobile client gets after choosing a company and group, and ends a
' mobile session. LoadAccess checks the requested company and group against those loaded for the
' user. It calls InitBarcodeOptions, repeats the login through FunzioniPegasoWeb.GetLogin, keeps
' only apps that have a mobile route, may replace the access token inside a transaction, and
' returns a UserAccess. InitBarcodeOptions opens its own ODBC connection to the company database
' and returns Nothing on any failure. logout validates the request token, checks that the pw-user
' header matches it, and deletes the access row in a transaction. InitBarcodeOptions reads the
' shared Utility field as it is on entry, and LoadAccess replaces Utility only after that call.
Imports PWKernel
Imports TelnoVan
Imports TelnoVanWS
Imports TelnoVanWS.Access
Imports System.Configuration
Imports System.Data.Odbc
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.ServiceModel.Web

Partial Public Class Access
    Implements IAccess

#Region "Private"

#End Region

#Region "Functions"

    ''' <summary>
    ''' Expects DBSys to be open. Empty codes give 400, a failed company load gives 500, and a
    ''' company or group not granted to the user gives 401. DBSysTran is ByRef so the caller can see
    ''' a transaction begun here. DBSys is closed only on the successful path; when an exception is
    ''' thrown, the connection is left to the caller.
    ''' </summary>
    Friend Function LoadAccess(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ObjCurrentAccess As PWKernel.FunzioniWS.MobileAccess, Company As String, Group As String) As TelnoVanWS.Access.UserAccess
        If String.IsNullOrEmpty(Company) Then Throw New WSDescException(HttpStatusCode.BadRequest, "Azienda accesso vuota", Resources.Generic.EX_companyNotFound)
        If String.IsNullOrEmpty(Group) Then Throw New WSDescException(HttpStatusCode.BadRequest, "Gruppo accesso vuoto", Resources.Generic.EX_groupNotFound)

        ' Nothing means the load failed and ends with 500. An empty list instead falls through to
        ' the 401 at the next check.
        Dim DestAccess As List(Of AccessCompany) = LoadCompanies(DBSys, ObjCurrentAccess.Utente)
        If DestAccess Is Nothing Then Throw New WSDescException(HttpStatusCode.InternalServerError, "er_LoadCompanies_{0}", Resources.Generic.EX_loadingAccess, ObjCurrentAccess.Utente)

        ' If several entries share a code, only the first one is used. A matched entry with a
        ' blank code is still rejected.
        Dim AccessCompany As AccessCompany = DestAccess.FirstOrDefault(Function(p) p.code = Company)
        If AccessCompany Is Nothing OrElse String.IsNullOrEmpty(AccessCompany.code) Then Throw New WSDescException(HttpStatusCode.Unauthorized, "Accesso non autorizzato per azienda '{1}', utente '{0}'", Resources.Generic.EX_loginAccessCompanyDenied, ObjCurrentAccess.Utente, Company)

        Dim AccessGroup As AccessGroup = AccessCompany.groups.FirstOrDefault(Function(p) p.code = Group)
        If AccessGroup Is Nothing OrElse String.IsNullOrEmpty(AccessGroup.code) Then Throw New WSDescException(HttpStatusCode.Unauthorized, "Accesso non autorizzato per azienda '{1}', gruppo '{2}', utente '{0}'", Resources.Generic.EX_loginAccessGroupDenied, ObjCurrentAccess.Utente, Company, Group)

        ' Runs against the company database on a separate connection. Any failure inside it, such
        ' as a missing UMNUMERICA parameter, comes back as Nothing and ends with a generic error.
        Dim BarcodeOptions As BarcodeOptions = InitBarcodeOptions(AccessCompany.code, AccessGroup.code, ObjCurrentAccess.Utente)
        If BarcodeOptions Is Nothing Then Throw WSDescException.GenericError("er_InitBarcodeOptions Azienda: '{0}' Gruppo: '{1}' Utente: '{2}'", AccessCompany.code, AccessGroup.code, ObjCurrentAccess.Utente)

        Dim Applicazioni As New List(Of AvailableApp)
        Dim UtentePegaso As PWKernel.FunzioniPegasoWeb.StrutturaUtente = FunzioniPegasoWeb.RecuperaUtente(DBSys, ObjCurrentAccess.Utente)
        ' A blank or Nothing Codice is treated as no user record. If(..., "") keeps Trim from
        ' running on Nothing.
        If (If((UtentePegaso.Codice), "")).Trim() = "" Then
            Throw WSDescException.GenericError("er_RecuperaUtente_{0}", ObjCurrentAccess.Utente)
        End If

        ' Credentials come from the stored user record, while company and group come from the
        ' codes validated above. Later steps read Lingua, RootPath and TipoLogin from t.
        Dim t As TelnoVan.TelnoVan.StrutturaLogin = PWLogin
        t.Username = UtentePegaso.UserName
        t.Password = UtentePegaso.Password
        t.Azienda = AccessCompany.code
        t.Gruppo = AccessGroup.code
        t.TipoLogin = ObjCurrentAccess.TipoLogin
        Utility = New TelnoVan.TelnoVan(t)

        Dim EsitoLogin As PWKernel.FunzioniPegasoWeb.EsitoLogin
        Dim strTT As TelnoVan.TelnoVan.StrutturaLogin = Nothing
        ' GetLogin can hand back a filled-in login structure in strTT. It replaces t only when the
        ' user exists and strTT is set.
        EsitoLogin = FunzioniPegasoWeb.GetLogin(t, GetRequestIP(), strTT)
        If EsitoLogin <> PWKernel.FunzioniPegasoWeb.EsitoLogin.KO_NoUser AndAlso strTT IsNot Nothing Then
            t = strTT
        End If
        ' Only KO_NoUser stops the request. Every other outcome, including an expired passcode,
        ' goes on to build the response.
        If EsitoLogin = PWKernel.FunzioniPegasoWeb.EsitoLogin.KO_NoUser Then Throw WSDescException.GenericError("er_GetLogin IP: '{0}' Usern: '{1}' Tipo: '{2}'", GetRequestIP(), UtentePegaso.UserName, t.TipoLogin)

        Dim PasscodeExpired As Boolean = EsitoLogin = PWKernel.FunzioniPegasoWeb.EsitoLogin.KO_ScadenzaPasscode
        Dim LogonRedirect As Boolean = EsitoLogin = PWKernel.FunzioniPegasoWeb.EsitoLogin.EseguiRedirectLogonDll
        ' The arguments come in a SortedList, so the loop below visits them in key order.
        Dim Argomenti As SortedList = Utility.GetArgumentsList(DBSys, False)

        Dim strTestoDafault As String

        'carico il dizionario per la lingua
        Dim dizionario As Dictionary(Of String, String) = Utility.GetDictionary(t.Lingua, t.RootPath & "\PWNET\Dictionary", "dictionary")

        Dim LE As IDictionaryEnumerator = Argomenti.GetEnumerator()
        Dim listAppArgoToClient As New List(Of TelnoVan.TelnoVan.AgomentAppList)
        While LE.MoveNext
            Dim arco As TelnoVan.TelnoVan.AgomentAppList = LE.Value
            Dim listapp As New ArrayList
            For Each app As TelnoVan.TelnoVan.ModuloApplicazione In arco.listApplist
                ' mi salvo nella listapp tutte le app mobili 
                ' in caso listapp risulti vuota, la lista argomenti non viene salvata.
                If app.RouteMobile.IsEmpty() Then Continue For

                listapp.Add(app)
            Next
            ' The filtered list replaces listApplist on the argument object itself. The second
            ' loop then sees only mobile apps.
            arco.listApplist = listapp
            If listapp.Count > 0 Then
                listAppArgoToClient.Add(arco)
            End If
        End While

        'per ogni argomento recupero i riferimenti sulle app che ha
        'carico l'intera strutturs di informazioni da inviare 
        For Each AgomentoAppList As TelnoVan.TelnoVan.AgomentAppList In listAppArgoToClient
            ' Label rules: a non-empty descArgo is translated when the dictionary has it and used
            ' as-is otherwise. An empty descArgo falls back to "vari", translated if possible. For
            ' example, descArgo "Vendite" with no dictionary entry shows as "Vendite".
            strTestoDafault = ""
            If AgomentoAppList.descArgo.IsNotEmpty() Then
                If dizionario IsNot Nothing AndAlso dizionario.ContainsKey(AgomentoAppList.descArgo) Then
                    strTestoDafault = dizionario(AgomentoAppList.descArgo)
                Else
                    strTestoDafault = AgomentoAppList.descArgo
                End If
            Else
                strTestoDafault = If(dizionario IsNot Nothing AndAlso dizionario.ContainsKey("vari"), dizionario("vari"), "vari")
            End If
            ' An argument with no colour gets "" rather than Nothing.
            Dim strArgoColor As String = If(Utility.GetArgument(DBSys, AgomentoAppList.codArgo).Hex, "")
            Dim strArgoDesc As String = strTestoDafault
            Dim newApp As New AvailableApp With {
                .argument = strArgoDesc,
                .color = strArgoColor,
                .applications = New List(Of TelnoVanWS.Access.App)
            }
            For Each app As TelnoVan.TelnoVan.ModuloApplicazione In AgomentoAppList.listApplist
                ' A stored description takes precedence. If there is none, the trimmed Descrizione
                ' is used as a key in the app's title dictionary, under the mobile or desktop path
                ' depending on app.Mobile.
                Dim AppTitle As String = Utility.GetApplicationDesc(DBSys, app.Applicazione, app.Modulo)
                If AppTitle.IsEmpty() Then
                    AppTitle = If(app.Descrizione, "").Trim()

                    Dim dizionarioTitle As New Dictionary(Of String, String)
                    If app.Mobile Then
                        dizionarioTitle = Utility.GetDictionary(t.Lingua, t.RootPath & "\PWNET\mobile\Applications\" & app.Applicazione & "\Dictionary", "title")
                    Else
                        dizionarioTitle = Utility.GetDictionary(t.Lingua, t.RootPath & "\PWNET\Applications\" & app.Applicazione & "\Dictionary", "title")
                    End If
                    If dizionarioTitle IsNot Nothing Then
                        If dizionarioTitle.ContainsKey(AppTitle) Then
                            AppTitle = dizionarioTitle(AppTitle)
                        End If
                    End If
                End If

                ' If every lookup left the title empty, the raw Descrizione is sent. The code is
                ' the module when one is set, otherwise the application.
                newApp.applications.Add(New TelnoVanWS.Access.App With {
                    .title = If(AppTitle.IsEmpty(), app.Descrizione, AppTitle),
                    .routeName = app.RouteMobile,
                    .code = If(app.Modulo.IsEmpty(), app.Applicazione, app.Modulo),
                    .icon = app.Icona
                    })
            Next
            Applicazioni.Add(newApp)
        Next

        Dim NewToken As String = ObjCurrentAccess.Token
        ' The token changes only when ControllaCambioToken says so; otherwise the client keeps its
        ' current token. The transaction is stored in the caller's DBSysTran, so a throw from
        ' AggiornaAccesso leaves it uncommitted for the caller to handle.
        If ObjCurrentAccess.ControllaCambioToken(AccessCompany.code, AccessGroup.code) Then
            NewToken = PWKernel.FunzioniWS.MobileAccess.CreateAccessToken(Utility, DBSys)

            DBSysTran = DBSys.BeginTransaction()
            If Not FunzioniAccessiWS.AggiornaAccesso(DBSys, DBSysTran, ObjCurrentAccess.Token, NewToken, AccessCompany.code, AccessGroup.code) Then Throw WSDescException.GenericError("er_AggiornaAccesso Azienda: '{0}' Gruppo: '{1}' Token: '{2}'", AccessCompany.code, AccessGroup.code, ObjCurrentAccess.Token)

            DBSysTran.Commit()
        End If
        ' Runs after any token commit. A failure here therefore throws after the new token is
        ' already stored.
        If Not FunzioniPegasoWeb.ModificaUltimoAccessoUtente(DBSys, DBSysTran, UtentePegaso.Codice, ObjCurrentAccess.Applicazione, t.TipoLogin, Nothing) Then Throw WSDescException.GenericError("Err ModificaUltimoAccessoUtente  Utente: '{0}' Applicazione: '{1}'", UtentePegaso.Codice, ObjCurrentAccess.Applicazione)

        Dim UserAccess As New TelnoVanWS.Access.UserAccess
        UserAccess.token = NewToken

        UserAccess.company = AccessCompany.code
        UserAccess.companyDescription = AccessCompany.description
        UserAccess.companyColor = AccessCompany.color

        UserAccess.group = AccessGroup.code
        UserAccess.groupDescription = AccessGroup.description

        UserAccess.barcodeScannerOpt = BarcodeOptions

        UserAccess.availableApps = Applicazioni

        ' Closes the caller's connection before returning.
        DBSys.Close()

        Return UserAccess
    End Function

    ''' <summary>
    ''' Reads warehouse settings for the company, group and user into one BarcodeOptions. Every
    ''' exception, including a parse error on a single parameter, is logged and turned into Nothing.
    ''' The Finally block closes the connection on every path.
    ''' </summary>
    Private Function InitBarcodeOptions(Azienda As String, Gruppo As String, Utente As String) As BarcodeOptions
        Dim DBSys As New OdbcConnection()
        Try
            Dim t As New TelnoVan.TelnoVan.StrutturaLogin
            Dim u As New TelnoVan.TelnoVan(t)

            Dim BarcodeOptions As New BarcodeOptions()
            ' Connection settings come from AppSettings for the given company, through the shared
            ' Utility instance.
            t = Utility.CaricaLoginWebConfigDaAzienda(ConfigurationManager.AppSettings, Azienda)
            t.Azienda = Azienda
            t.Gruppo = Gruppo
            t.Utente = Utente
            u = New TelnoVan.TelnoVan(t)

            ' Uses the company database, not the connection LoadAccess holds.
            DBSys.ConnectionString = t.DBAziendaString
            DBSys.Open()

            ' Inizializzazione valori di default
            BarcodeOptions.enablePickingList = False
            BarcodeOptions.enableLoadingList = False
            BarcodeOptions.mandatorySite = False
            BarcodeOptions.withdrawalPassword = ""
            BarcodeOptions.requireInventoryPhoto = 0
            BarcodeOptions.inventoryRequireUM = False

            ' Both dictionaries belong to the "GestioneMagazzino" scope. The Funzioni entries
            ' switch features on, and the Parametri entries supply values.
            Dim Funzioni As Dictionary(Of String, String) = u.GetFunctions("GestioneMagazzino", "", True, False)
            Dim Parametri As Dictionary(Of String, String) = u.GetParameters("GestioneMagazzino", "", True)

            ' Controllo Magazzini che siano gestiti mediante lettore e ubicazioni
            Dim QueryString As String = "SELECT Count(*) FROM an_magazzini WHERE LETTORE = 1 AND UBICAZIONI = 1;"
            Dim QueryCmd As OdbcCommand = New OdbcCommand(QueryString, DBSys)

            ' True when at least one warehouse has both LETTORE and UBICAZIONI set to 1.
            BarcodeOptions.mandatorySite = (QueryCmd.ExecuteScalar() > 0)

            ' Controllo abilitazione Correzioni Manuali Attive
            If Funzioni.ContainsKey("ABILITACORREZIONEMANUALE") AndAlso Boolean.Parse(Funzioni("ABILITACORREZIONEMANUALE")) Then
                ' Each flag below is set only when its key exists and parses as a Boolean.
                ' Boolean.Parse accepts "True" or "False" in any case. Any other value, even an
                ' empty one, throws and makes the whole method return Nothing.
                BarcodeOptions.enableManualCorrection = True
            End If
            ' Controllo abilitazione Correzioni Manuali Commessa Prelievo
            If Funzioni.ContainsKey("ABILITACORREZIONEMANUALE_PRELIEVOCOMMESSA") AndAlso Boolean.Parse(Funzioni("ABILITACORREZIONEMANUALE_PRELIEVOCOMMESSA")) Then
                BarcodeOptions.enablePickJobManualCorrection = True
            End If
            ' Controllo abilitazione Correzioni Manuali Commessa Carico
            If Funzioni.ContainsKey("ABILITACORREZIONEMANUALE_CARICOCOMMESSA") AndAlso Boolean.Parse(Funzioni("ABILITACORREZIONEMANUALE_CARICOCOMMESSA")) Then
                BarcodeOptions.enableLoadJobManualCorrection = True
            End If
            ' Controllo abilitazione Movimentazioni Manuali
            If Funzioni.ContainsKey("ABILITAMOVIMENTAZIONEMANUALE") AndAlso Boolean.Parse(Funzioni("ABILITAMOVIMENTAZIONEMANUALE")) Then
                BarcodeOptions.enableManualMovimentation = True
            End If
            ' Controllo abilitazione gestione Inventario
            If Funzioni.ContainsKey("ABILITAINVENTARO") AndAlso Boolean.Parse(Funzioni("ABILITAINVENTARO")) Then
                BarcodeOptions.enableInventory = True
            End If
            ' Controllo abilitazione ricerca prodotto su giacenze
            If Funzioni.ContainsKey("ABILITARICERCAPRODOTTO") AndAlso Boolean.Parse(Funzioni("ABILITARICERCAPRODOTTO")) Then
                BarcodeOptions.enableProductSearch = True
            End If
            ' Controllo abilitazione stampa Etichette
            If Funzioni.ContainsKey("ABILITACREAZIONEETICHETTE") AndAlso Boolean.Parse(Funzioni("ABILITACREAZIONEETICHETTE")) Then
                BarcodeOptions.enableCreationTag = True
            End If
            ' Controllo abilitazione correzione lotti di acquisto
            If Funzioni.ContainsKey("ABILITACORREZIONELOTTI") AndAlso Boolean.Parse(Funzioni("ABILITACORREZIONELOTTI")) Then
                BarcodeOptions.enableWarehouseStockCorrection = True
            End If
            ' Controllo abilitazione password di prelievo
            If Funzioni.ContainsKey("ABILITAPASSWORDPRELIEVO") AndAlso Boolean.Parse(Funzioni("ABILITAPASSWORDPRELIEVO")) Then
                BarcodeOptions.useWithdrawalPassword = True
            End If
            ' Controllo abilitazione Show Room
            If Funzioni.ContainsKey("ABILITASHOWROOM") AndAlso Boolean.Parse(Funzioni("ABILITASHOWROOM")) Then
                BarcodeOptions.enableShowRoom = True
            End If
            ' Controllo abilitazione correzione Cespiti
            If Funzioni.ContainsKey("ABILITACORREZIONEMANUALECESPITE") AndAlso Boolean.Parse(Funzioni("ABILITACORREZIONEMANUALECESPITE")) Then
                BarcodeOptions.enableAssetManualCorrection = True
            End If

            ' Controllo password prelievo
            If Parametri.ContainsKey("PASSWORDPRELIEVO") AndAlso If(Parametri("PASSWORDPRELIEVO"), "").Trim() <> "" Then
                ' The password is stored in encrypted form through Utility.CryptData, never as
                ' typed.
                BarcodeOptions.withdrawalPassword = Utility.CryptData(Parametri("PASSWORDPRELIEVO"))
            End If
            ' Controllo gestione foto inventario
            If Parametri.ContainsKey("RICHIEDIFOTOINVENTARIO") AndAlso If(Parametri("RICHIEDIFOTOINVENTARIO"), "").Trim() <> "" Then
                ' CInt turns "2" into 2. A value that is not numeric throws and the method returns
                ' Nothing.
                BarcodeOptions.requireInventoryPhoto = CInt(Parametri("RICHIEDIFOTOINVENTARIO"))
            End If
            ' Controllo gestione UM inventario
            Dim InventarioRichiedeUM As Boolean = If(Parametri.ContainsKey("INVENTARIORICHIEDEUM") AndAlso If(Parametri("INVENTARIORICHIEDEUM"), "").Trim <> "", (Boolean.Parse(Parametri("INVENTARIORICHIEDEUM"))), False)
            ' Reached only when the value parsed as True, so the string "True" is assigned and
            ' converts to the Boolean property.
            If InventarioRichiedeUM Then BarcodeOptions.inventoryRequireUM = Parametri("INVENTARIORICHIEDEUM")
            ' Controllo reset ubicazione inventario prodotto
            If Parametri.ContainsKey("NORESETUBICAZIONEINVENTARIO") AndAlso Boolean.Parse(Parametri("NORESETUBICAZIONEINVENTARIO")) Then
                ' Unlike the checks above, this one has no blank test, so a present but empty
                ' value throws.
                BarcodeOptions.inventoryNotResetSite = Parametri("NORESETUBICAZIONEINVENTARIO")
            End If
            ' Defaults to 30. A failed TryParse writes 0, so the value is set back to 30: "abc"
            ' gives 30, while "40" gives 40.
            BarcodeOptions.inventoryMaxProductLength = 30
            If Parametri.ContainsKey("MAXLUNGHEZZAINVENTARIOPRODOTTO") Then
                If Not Integer.TryParse(Parametri("MAXLUNGHEZZAINVENTARIOPRODOTTO"), BarcodeOptions.inventoryMaxProductLength) Then
                    BarcodeOptions.inventoryMaxProductLength = 30
                End If
            End If

            ' Controllo Liste Preconfigurate
            Dim FunctionsMag As New PWKernel.FunzioniMagazzino(t)
            Dim FunctionsAnag As New PWKernel.FunzioniAnagrafiche(t)
            Dim AdditionalOpt As New List(Of TelnoVanWS.Access.AdditionalOption)

            'unità di misura primaria
            If t.ParametriAziendali.ContainsKey("UMNUMERICA") AndAlso (t.ParametriAziendali("UMNUMERICA") & "").trim() <> "" Then
                ' The base unit is required. A missing or blank UMNUMERICA throws, so the whole
                ' options object becomes Nothing.
                BarcodeOptions.baseUnitOfMeasure = t.ParametriAziendali("UMNUMERICA")
            Else
                Throw New Exception("er_UMNUMERICA")
            End If

            'lista unità di misura
            Dim lstUM As List(Of PWKernel.FunzioniAnagrafiche.UnitaMisura) = FunctionsAnag.RecuperaListaUnitaMisura(DBSys)
            ' Nothing is an error, but an empty list just leaves unitOfMeasure empty.
            If lstUM Is Nothing Then Throw New Exception("er_RecuperaListaUnitaMisura_" & t.Azienda)
            BarcodeOptions.unitOfMeasure = New List(Of UnitOfMeasure)
            For Each funzioneUM As PWKernel.FunzioniAnagrafiche.UnitaMisura In lstUM
                ' Each unit is stamped with the company code, and its description is trimmed.
                BarcodeOptions.unitOfMeasure.Add(New UnitOfMeasure With {.Code = funzioneUM.Codice, .Description = funzioneUM.Descrizione.Trim(), .DecimalRounding = funzioneUM.DecimaliArrotondamento, .CompanyCode = t.Azienda})
            Next
            If Funzioni.ContainsKey("ABILITAZIONELISTEPRECONFIGURATE") AndAlso If(Funzioni("ABILITAZIONELISTEPRECONFIGURATE"), "").Trim() <> "" Then
                ' Items are split on commas and trimmed, so "L1, L2" looks up "L1" and "L2". A
                ' repeated code adds the same list twice, and codes that resolve to no
                ' configuration are skipped.
                Dim ListePreconfigurate As String() = Funzioni("ABILITAZIONELISTEPRECONFIGURATE").Trim().Split(","c)
                For Each ListaPreconf As String In ListePreconfigurate
                    Dim CodLista As FunzioniMagazzino.ListaMagazzinoDefault = FunctionsMag.RecuperaConfigurazioneListaDefault(DBSys, ListaPreconf.Trim())
                    ' A blank Codice means the code has no configuration, so it is skipped.
                    If (If(CodLista.Codice, "")).Trim() <> "" Then
                        ' Assegnazione tipo licenza di magazzino
                        Select Case CodLista.TipoLista
                            ' Each list type turns on one capability, and several lists can turn
                            ' on several. A type not named here still adds its option but sets no
                            ' flag.
                            Case PWKernel.FunzioniMagazzino.TipoListaMovimentazione.Carico, PWKernel.FunzioniMagazzino.TipoListaMovimentazione.ResoDaCliente, PWKernel.FunzioniMagazzino.TipoListaMovimentazione.CaricoProduzione
                                BarcodeOptions.enableLoadingList = True
                            Case PWKernel.FunzioniMagazzino.TipoListaMovimentazione.Prelievo, PWKernel.FunzioniMagazzino.TipoListaMovimentazione.RappresentanteCarico, PWKernel.FunzioniMagazzino.TipoListaMovimentazione.PrelievoProduzione,
                                PWKernel.FunzioniMagazzino.TipoListaMovimentazione.ResoDeposito
                                BarcodeOptions.enablePickingList = True
                            Case PWKernel.FunzioniMagazzino.TipoListaMovimentazione.ListaLogistica
                                BarcodeOptions.enableExternalLogistic = True
                            Case PWKernel.FunzioniMagazzino.TipoListaMovimentazione.Selezione
                                BarcodeOptions.enableCheckList = True
                            Case PWKernel.FunzioniMagazzino.TipoListaMovimentazione.DocumentiVendita
                                BarcodeOptions.enableCommercialReturns = True
                            Case PWKernel.FunzioniMagazzino.TipoListaMovimentazione.CaricoCommessa
                                BarcodeOptions.enableLoadingJobList = True
                            Case PWKernel.FunzioniMagazzino.TipoListaMovimentazione.PrelievoCommessa
                                BarcodeOptions.enablePickingJobList = True
                        End Select

                        ' Each option copies the stored list configuration so the client can apply
                        ' it without asking again.
                        Dim Opzione As New TelnoVanWS.Access.AdditionalOption
                        Opzione.Code = CodLista.Codice
                        Opzione.Description = CodLista.Descrizione
                        Opzione.OriginWarehouse = CodLista.MagazzinoOrigine
                        Opzione.DestinationWarehouse = CodLista.MagazzinoDestinazione
                        Opzione.ListType = CodLista.TipoLista
                        Opzione.Entity = CodLista.CodiceEntita
                        Opzione.ListDescription = CodLista.DescrizioneLista
                        If (If(CodLista.CodiceEntita, "")).Trim() <> "" Then
                            ' The entity name is RAGIONE from an_enti, looked up by CODICE. Lists
                            ' without an entity get "".
                            Opzione.EntityDescription = Utility.GetCodeValue(DBSys, "an_enti", CodLista.CodiceEntita, "CODICE", "RAGIONE", True, Nothing, "", -1)
                        Else
                            Opzione.EntityDescription = ""
                        End If
                        Opzione.OriginSite = CodLista.UbicazioneOrigine
                        Opzione.DestinationSite = CodLista.UbicazioneDestinazione
                        Opzione.LimitQuantity = CodLista.BloccaQtaPrelievi
                        Opzione.AddProduct = CodLista.AggiungiProdotti
                        Opzione.ExcludeOriginSite = CodLista.ListaUbiOrigine
                        Opzione.ExcludeDestinationSite = CodLista.ListaUbiDestinazione
                        Opzione.BlockSameSite = CodLista.BloccaUbiUguali
                        Opzione.CreateLocalList = CodLista.CreazioneListeLocali
                        ' Fixed at 1, not read from the list configuration.
                        Opzione.ConfirmExcess = 1
                        Opzione.OriginSiteUse = CodLista.UtilizzoUbiOri
                        Opzione.DestinationSiteUse = CodLista.UtilizzoUbiDest
                        Opzione.UseWeight = CodLista.UtilizzaPeso
                        Opzione.EnablePackingFunction = CodLista.AbilitaFunzioniPacking
                        Opzione.UseWithdrawalPassword = CodLista.UsaPasswordPrelievi

                        AdditionalOpt.Add(Opzione)

                    End If
                Next
            End If

            ' Assigned even when no list was enabled, so the client gets an empty list rather than
            ' Nothing.
            BarcodeOptions.additionalOptionList = AdditionalOpt

            DBSys.Close()
            Return BarcodeOptions
        Catch ex As Exception
            ' Callers see only Nothing, so the cause is available only in the log.
            Log(ex)
            Return Nothing
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Ends the session tied to the request token. It returns True with 200 on success; otherwise
    ''' it returns False with the exception's status code and description.
    ''' </summary>
    Public Function logout() As TelnoVanWS.GetResult(Of Boolean) Implements IAccess.logout
        Dim DBSys As New System.Data.Odbc.OdbcConnection()
        Dim DBSysTran As OdbcTransaction = Nothing
        Try
            DBSys.ConnectionString = PWLogin.DBString
            DBSys.Open()

            Dim Authorization As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "Authorization")
            Dim AuthToken As String = TelnoVanWS.TelnoVanWS.GetAuthToken(Authorization)
            ' Resolves the current access record from the request context against the stored login
            ' settings.
            Dim ObjCurrentAccess As PWKernel.FunzioniWS.MobileAccess = FunzioniAccessiWS.ValidaRequest(DBSys, ctx, PWLogin)

            Dim User As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-user")
            ' A missing or blank pw-user header is rejected before any change.
            If User Is Nothing OrElse (If(User, "")).Trim() = "" Then Throw WSDescException.MissingHeader("pw-user")
            ' The header must name the token's owner, compared without regard to case. A mismatch
            ' is treated as an invalid token and answered with 400.
            If Not ObjCurrentAccess.Utente.Equals(User, StringComparison.InvariantCultureIgnoreCase) Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.Generic.EX_InvalidToken)
            ' The shared PWLogin takes on the session's company, group and user before Utility is
            ' rebuilt from it.
            PWLogin.Azienda = ObjCurrentAccess.Azienda
            PWLogin.Gruppo = ObjCurrentAccess.Gruppo
            PWLogin.Utente = ObjCurrentAccess.Utente
            Utility = New TelnoVan.TelnoVan(PWLogin)

            DBSysTran = DBSys.BeginTransaction()

            ' A failed delete throws before Commit, so the Catch block rolls the transaction back.
            If Not FunzioniAccessiWS.EliminaAccesso(DBSys, DBSysTran, ObjCurrentAccess.Token) Then Throw WSDescException.GenericError("er_EliminaAccesso Token: '{0}'", ObjCurrentAccess.Token)

            DBSysTran.Commit()
            DBSys.Close()

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK

            Return New TelnoVanWS.GetResult(Of Boolean)(True, "")
        Catch ex As Exception
            Log(ex)
            ' Rolls back only when the failure came after the transaction began.
            If DBSysTran IsNot Nothing Then DBSysTran.Rollback()
            ' StatusCode() and Description() turn the exception into the HTTP status and the
            ' message returned to the client.
            ctx.OutgoingResponse.StatusCode = ex.StatusCode()
            Return New TelnoVanWS.GetResult(Of Boolean)(False, ex.Description())
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

#End Region

End Class
