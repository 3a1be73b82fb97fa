' Exposes warehouse operations as a per-call WCF web service, so each request builds a fresh
' Warehouse instance and runs its constructor. The constructor authenticates the request from its
' HTTP headers and loads the company login from the Company header. It then builds the kernel
' helper objects and reads the lot parameters that the service methods share. GetAvailableQuantity
' resolves a product, and optionally a lot, and returns the stock as a semicolon-separated string
' or as a list of locations. GetOpenLists maps open movement lists into PickingList records with
' child-list counts.
Imports System.ServiceModel.Web
Imports System.ServiceModel
Imports System.Net
Imports TelnoVanWS.Warehouse
Imports System.Data.Odbc
Imports System.ServiceModel.Activation

''' <summary>
''' Elenco di metodi e funzioni da esporrre come servizio WCF
''' </summary>
<ServiceModel.ServiceBehavior(AddressFilterMode:=ServiceModel.AddressFilterMode.Any, InstanceContextMode:=ServiceModel.InstanceContextMode.PerCall)>
Partial Public Class Warehouse
    Implements TelnoVanWS.Warehouse.IWarehouse 'in questo modo sono costretto a implementare tutti i metodi richiesti dell'interfaccia 

    ''' <summary>
    ''' Built once from an empty login and rebuilt once the company login is loaded; it is also used
    ''' for logging in every catch block.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Replaced during initialization by the company-specific login that every kernel helper below
    ''' receives.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Kernel helpers all share the Login passed at construction, so they must be created only
    ''' after Login holds the company data.
    ''' </summary>
    Private FunzioniStampe As PWKernel.FunzioniStampe
    Private FunzioniCespiti As PWKernel.FunzioniCespiti
    Private FunzioniCommessa As PWKernel.FunzioniCommessa
    Private FunzioniProdotti As PWKernel.FunzioniProdotti
    Private FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb
    Private FunzioniMagazzino As PWKernel.FunzioniMagazzino
    Private FunzioniEtichette As PWKernel.FunzioniEtichette
    Private FunzioniDocumentale As PWKernel.FunzioniDocumentale
    Private FunzioniControlloQualita As PWKernel.FunzioniControlloQualita
    Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    Private FunzioniGestioneAccessiHR As PWKernel.FunzioniGestioneAccessiHR
    Private FunzioniParametriAggiuntivi As PWKernel.FunzioniParametriAggiuntivi
    ''' <summary>
    ''' Translation dictionary for the request language, loaded from the GestioneMagazzino
    ''' dictionary folder under the login root path.
    ''' </summary>
    Private Language As Dictionary(Of String, String)

    'variabili da mettere in Web.config
    Private LunghezzaNumeroLotto As Integer

    ''' <summary>
    ''' When true, GetAvailableQuantity creates a missing neutral lot for an all-zeros lot number
    ''' instead of failing.
    ''' </summary>
    Private IncludiLottiFittizi As Boolean


    'variabili in login
    Private Username As String
    ''' <summary>
    ''' Holds the configured warehouse password, or a freshly generated GUID when none is
    ''' configured.
    ''' </summary>
    Private SharedSecret As String

    'contesto
    Private ctx As WebOperationContext

    ''' <summary>
    ''' Because the service is PerCall, authentication and login loading run again for every
    ''' request.
    ''' </summary>
    Public Sub New()
        InizializzaValori()
    End Sub

    ''' <summary>
    ''' Runs the steps in a fixed order: credentials, then the header check, then the company login,
    ''' then the helpers, then the parameters. Any failure is logged and rethrown, so the operation
    ''' call fails before any method body runs.
    ''' </summary>
    Private Sub InizializzaValori()
        Try
            ' Credentials come from the Warehouse authentication schema and are used for the
            ' Authorization header check below.
            Dim Cred = TelnoVanWS.TelnoVanWS.AuthCred(TelnoVanWS.TelnoVanWS.AuthSchema.Warehouse)
            Username = Cred.Username
            ' A fresh GUID stands in for an empty password.
            SharedSecret = If(Cred.Password = "", Guid.NewGuid().ToString(), Cred.Password)
            Login = New TelnoVan.TelnoVan.StrutturaLogin
            ' This first Utility instance wraps an empty login; it is needed so that
            ' CaricaLoginWebConfigDaAzienda and the logging in the catch blocks have an object to
            ' call.
            Utility = New TelnoVan.TelnoVan(Login)

            'gestione autenticazione via header
            ctx = WebOperationContext.Current
            ' A missing Authorization header is treated as empty text, so CheckAuthentication
            ' always receives a string.
            Dim runpass As String = ctx.IncomingRequest.Headers("Authorization")
            If runpass Is Nothing Then runpass = ""
            ' Rejects the request with HTTP 401 before any company data is loaded.
            If Not CheckAuthentication(runpass) Then Throw New WebFaultException(Of String)("er_CheckAuthenticationNorrovex_", HttpStatusCode.Unauthorized)

            'caricamento parametri da web.config
            Dim runcompany As String = ctx.IncomingRequest.Headers("Company")
            ' The Company header is required: missing or blank values abort with er_company_empty.
            If runcompany Is Nothing Then runcompany = ""
            If (runcompany.Trim = "") Then Throw New Exception("er_company_empty")
            ' Replaces Login entirely, so any values set on the earlier instance are discarded;
            ' UserCode and Language are applied afterwards.
            Login = Utility.CaricaLoginWebConfigDaAzienda(System.Configuration.ConfigurationManager.AppSettings, runcompany)
            ' UserCode and Language headers are optional; missing values become empty strings and
            ' the rest are trimmed.
            Login.Utente = ctx.IncomingRequest.Headers("UserCode")
            If Login.Utente Is Nothing Then Login.Utente = ""
            Login.Utente = Login.Utente.Trim

            Login.Lingua = ctx.IncomingRequest.Headers("Language")
            If Login.Lingua Is Nothing Then Login.Lingua = ""
            Login.Lingua = Login.Lingua.Trim
            Login.validLicense = True
            ' Rebuilt so that Utility works on the loaded company login rather than the empty one
            ' from the start.
            Utility = New TelnoVan.TelnoVan(Login)

            FunzioniStampe = New PWKernel.FunzioniStampe(Login)
            FunzioniCespiti = New PWKernel.FunzioniCespiti(Login)
            FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
            FunzioniCommessa = New PWKernel.FunzioniCommessa(Login)
            FunzioniMagazzino = New PWKernel.FunzioniMagazzino(Login)
            FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(Login)
            FunzioniEtichette = New PWKernel.FunzioniEtichette(Login)
            FunzioniDocumentale = New PWKernel.FunzioniDocumentale(Login)
            FunzioniControlloQualita = New PWKernel.FunzioniControlloQualita(Login)
            FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
            FunzioniGestioneAccessiHR = New PWKernel.FunzioniGestioneAccessiHR(Login)
            FunzioniParametriAggiuntivi = New PWKernel.FunzioniParametriAggiuntivi(Login)
            'gestione parametri lunghezzanumerolotto e includilottifittizi
            LunghezzaNumeroLotto = 6
            If Login.ParametriAziendali IsNot Nothing AndAlso Login.ParametriAziendali.ContainsKey("WCF_LUNGHEZZANUMEROLOTTO") AndAlso Login.ParametriAziendali("WCF_LUNGHEZZANUMEROLOTTO") <> "" Then
                LunghezzaNumeroLotto = CInt(Login.ParametriAziendali("WCF_LUNGHEZZANUMEROLOTTO"))
            End If
            ' Boolean.Parse accepts only true/false text (any case), so any other value fails
            ' initialization.
            IncludiLottiFittizi = False
            If Login.ParametriAziendali IsNot Nothing AndAlso Login.ParametriAziendali.ContainsKey("WCF_INCLUDILOTTIFITTIZI") AndAlso Login.ParametriAziendali("WCF_INCLUDILOTTIFITTIZI") <> "" Then
                IncludiLottiFittizi = Boolean.Parse(CStr(Login.ParametriAziendali("WCF_INCLUDILOTTIFITTIZI")))
            End If

            ' Takes only the first available group as the login group; with no groups, Gruppo
            ' keeps the value that the company login loaded.
            For Each group In FunzioniPegasoWeb.CaricaListaGruppiDisponibili(Login)
                Login.Gruppo = group.Key
                Exit For
            Next

            Language = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\" & "PWNET" & "\" & "Applications" & "\" & "GestioneMagazzino" & "\" & "Dictionary", "application")

        Catch ex As WebFaultException(Of String)
            Utility.LogRecord(ex, Login.Utente)
            Throw
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

#Region "Giacenza"

    ''' <summary>
    ''' Resolves a product and an optional lot and returns the stock in StrResult as "quantity;lot
    ''' ;". For example, 5 units of lot L1 gives "5;L1 ;". When several locations hold stock, it
    ''' instead returns at_multiple_quantity with the locations in ResultList. Any error is logged
    ''' and yields Success False with "-1; ; ;".
    ''' </summary>
    Function GetAvailableQuantity(ByVal IntLotNumber As String, ByVal Site As String, ByVal ProductCode As String, ByVal EntityCode As String, ByVal Warehouse As String) As TelnoVanWS.Warehouse.Result Implements TelnoVanWS.Warehouse.IWarehouse.GetAvailableQuantity
        Dim MyConnection As New OdbcConnection
        Dim Result As New TelnoVanWS.Warehouse.Result

        Try
            ' Uses the company database, unlike the user lookup in GetOpenLists.
            MyConnection.ConnectionString = Login.DBAziendaString
            MyConnection.Open()
            Dim Parameters = Utility.GetParameters("GestioneMagazzino", "", True)
            'Recupero prodotto da id
            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(MyConnection, ProductCode, False, False)
            ' When ProductCode matches no product, SECOM mode treats it as a barcode; otherwise
            ' the call fails.
            If (If(Prodotto.Codice, "").Trim = "") Then
                'se passaggio in secom recupero comunque la giacenza del prodotto
                If (Parameters.ContainsKey("MODALITASECOM") AndAlso Boolean.Parse(Parameters("MODALITASECOM"))) Then
                    ' Looks through the additional-parameter columns of an_prod_pa whose field
                    ' name starts with BARCODE. It finds the product CODICE whose barcode column
                    ' equals ProductCode, and the first non-blank match wins.
                    Dim listaConfigurazioneP As ArrayList = FunzioniParametriAggiuntivi.RecuperaListaConfigurazioneParametriAggDiTabella(MyConnection, "an_prod_pa", True)
                    If listaConfigurazioneP.Count <= 0 Then
                        Throw New Exception("er_RecuperaListaConfigurazioneParametriAggDiTabella an_prod_pa")
                    End If
                    Dim barcode As String = ""
                    For Each par In listaConfigurazioneP
                        Dim par1 As PWKernel.FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg = CType(par, PWKernel.FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg)
                        If (par1.Campo.StartsWith("BARCODE")) Then
                            barcode = Utility.GetCodeValue(Login.DBAziendaString, par1.NomeTabella, ProductCode.Trim, par1.Campo, "CODICE", True, Nothing, "")
                            If If(barcode, "").Trim <> "" Then
                                Exit For
                            End If
                        End If
                    Next
                    ' A blank barcode here means no column matched, and the second lookup then
                    ' fails with er_PrelevaProdotto.
                    Prodotto = FunzioniProdotti.PrelevaProdotto(MyConnection, If(barcode, "").Trim, False, False)
                    If (If(Prodotto.Codice, "").Trim = "") Then
                        Throw New Exception("er_PrelevaProdotto_" + ProductCode)
                    End If
                Else
                    Throw New Exception("er_PrelevaProdotto_" + ProductCode)
                End If
            End If
            Dim Giacenza As Decimal = 0
            'recupero lotto interno
            Dim Lotto As PWKernel.FunzioniControlloQualita.TestataLotto = New PWKernel.FunzioniControlloQualita.TestataLotto
            ' Lot resolution order: internal lot number, then customer external lot for
            ' EntityCode, then the neutral lot for an all-zeros number. A blank IntLotNumber skips
            ' all of this and leaves Lotto.Chiave at its default, so stock is read for the whole
            ' product.
            If If(IntLotNumber, "").Trim <> "" Then
                Lotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoInterno(MyConnection, IntLotNumber, Prodotto.Codice)
                'se non c'è controllo il lotto esterno
                If Lotto.Chiave <= 0 Then
                    Lotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(MyConnection, Prodotto.Codice, PWKernel.FunzioniControlloQualita.TipoLotto.Cliente, IntLotNumber, If(EntityCode, ""))
                    If Lotto.Chiave <= 0 Then
                        'caso identificazione non univoca
                        If (IntLotNumber = "".PadLeft(LunghezzaNumeroLotto, "0"c)) Then
                            'se è il lotto esterno 000 e non esiste lo creo se IncludiLottiFittizi true
                            Lotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(MyConnection, Prodotto.Codice, PWKernel.FunzioniControlloQualita.TipoLotto.Neutro, IntLotNumber, "")
                            ' The neutral lot is created when it is missing and
                            ' IncludiLottiFittizi is true.
                            If Lotto.Chiave <= 0 AndAlso Not IncludiLottiFittizi Then
                                Throw New Exception("er_RecuperaTestataLottoDaLotto_" + IntLotNumber)
                            End If
                            If Lotto.Chiave <= 0 Then
                                ' The new neutral lot gets today's date as an eight-digit yyyyMMdd
                                ' integer and the quantity held in Giacenza, which is still 0 at
                                ' this point.
                                Dim idtestata As Integer = FunzioniControlloQualita.InserisciTestataLotto(PWKernel.FunzioniControlloQualita.TipoLotto.Neutro, "", "", Prodotto.Codice, "", CInt(Date.Now.ToString("yyyyMMdd")), 0, Giacenza, PWKernel.FunzioniControlloQualita.TipoRiferimentoOrigineLotto.OrdineAcquisto, 0, 0, "")
                                If idtestata <= 0 Then
                                    Throw New Exception("er_InserisciTestataLotto_" + IntLotNumber)
                                Else
                                    ' Reloads the inserted header so that Lotto carries the stored
                                    ' lot numbers used in the result string.
                                    Lotto = FunzioniControlloQualita.RecuperaTestataLotto(MyConnection, idtestata)
                                    If Lotto.Chiave <= 0 Then
                                        Throw New Exception("er_RecuperaTestataLotto_" + Lotto.Chiave.ToString + "_" + ProductCode + "_" + IntLotNumber + "_fittizio")
                                    End If
                                End If
                            End If
                        Else
                            Throw New Exception("er_RecuperaTestataLottoDaLotto_" + IntLotNumber)
                        End If

                    End If
                End If
                'gestione qt per prodotto intero, anche per aziende esterne che gestiscono quantità se in ingresso c'è il prodotto e non il lotto
                If (Lotto.CodiceProdotto.ToUpper.Trim <> Prodotto.Codice.ToUpper.Trim) Then
                    Throw New Exception("er_lotto_" + Lotto.Chiave.ToString + "nonAssociatoAProdotto_" + ProductCode)
                End If
            End If

            Dim ParametroControlloQualita As PWKernel.FunzioniProdotti.ParametriControlloQualita _
                = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(MyConnection, Prodotto.Codice)

            ' The returned table is keyed by product code, and each entry is a list of
            ' stock-by-location records. Lotto.Chiave is 0 when no lot was resolved.
            Dim ListaGiacenze As Hashtable = FunzioniMagazzino.RecuperaGiacenzeProdottoUbicazione(MyConnection, Prodotto.Codice, If(Warehouse, "").Trim, Lotto.Chiave, 0, Site, TelnoVan.TelnoVan.BooleanFilter.True, True, ParametroControlloQualita.Tracciabilita, "")

            ' A missing product key leaves Giacenza at 0, so the result reports zero stock rather
            ' than an error.
            If ListaGiacenze Is Nothing Then
                Throw New Exception("er_RecuperaGiacenzeProdottoUbicazione_" + Lotto.CodiceProdotto)
            Else
                If ListaGiacenze.ContainsKey(Prodotto.Codice) Then
                    Dim ArrGiac As ArrayList = CType(ListaGiacenze(Prodotto.Codice), ArrayList)
                    If ArrGiac Is Nothing Then
                        Throw New Exception("er_RecuperaGiacenzeProdottoUbicazione2_" + Prodotto.Codice)
                    Else
                        ' More than one location is answered with the location list only if the
                        ' product is not traced or a lot was resolved.
                        If ArrGiac.Count > 1 Then
                            If (Not ParametroControlloQualita.Tracciabilita OrElse Lotto.Chiave > 0) Then
                                Result.Success = True
                                Dim ResultList = New List(Of TelnoVanWS.Warehouse.CodeValue)
                                For Each Giac In ArrGiac
                                    Dim GiacUbi As PWKernel.FunzioniMagazzino.GiacenzaUbicazione = CType(Giac, PWKernel.FunzioniMagazzino.GiacenzaUbicazione)
                                    ' Only locations with positive quantity are listed, each
                                    ' described by its an_magazzini DESCRIZIONE. The early return
                                    ' still closes the connection in Finally.
                                    If (ParametroControlloQualita.Chiave = 0 OrElse Lotto.Chiave > 0) AndAlso (GiacUbi.Quantita > 0) Then
                                        Dim ubi As String = Utility.GetCodeValue(MyConnection, "an_magazzini", GiacUbi.Magazzino, "CODICE", "DESCRIZIONE", False, Nothing, "", -1)
                                        ResultList.Add(New TelnoVanWS.Warehouse.CodeValue With {.Code = GiacUbi.Magazzino, .Value = ubi})
                                    End If
                                Next
                                Result.StrResult = "at_multiple_quantity"
                                Result.ResultList = ResultList
                                Return Result
                            Else
                                'quantità prodotto normale senza lotto multipli non ammessi
                                Giacenza = -1
                            End If
                        Else
                            ' With one record its quantity is used; with none Giacenza stays 0.
                            ' When no lot was given, the lot is taken from that record so the
                            ' response can report it.
                            For Each Giac In ArrGiac
                                Dim GiacUbi As PWKernel.FunzioniMagazzino.GiacenzaUbicazione = CType(Giac, PWKernel.FunzioniMagazzino.GiacenzaUbicazione)
                                Giacenza = GiacUbi.Quantita
                                If Lotto.Chiave <= 0 Then
                                    Lotto = FunzioniControlloQualita.RecuperaTestataLotto(MyConnection, GiacUbi.ChiaveTestataLotto)
                                End If
                            Next
                        End If
                    End If
                End If
            End If

            MyConnection.Close()

            ' MODALITASECOM selects which lot number is reported: the external lot in SECOM mode
            ' and the internal lot otherwise. A non-boolean value throws and ends in the error
            ' result.
            If (Parameters.ContainsKey("MODALITASECOM") AndAlso Boolean.Parse(Parameters("MODALITASECOM"))) Then
                Result.StrResult = Giacenza & ";" & Lotto.LottoEsterno & " ;"
            Else
                Result.StrResult = Giacenza & ";" & Lotto.LottoInterno & " ;"
            End If

            Result.Success = True
            Return Result
        Catch ex As Exception
            ' Errors are logged under the fixed user label WebService rather than Login.Utente.
            Utility.LogRecord(ex, "WebService")
            Result.Success = False
            Result.StrResult = "-1; ; ;"
            Return Result
        Finally
            If MyConnection.State <> ConnectionState.Closed Then
                MyConnection.Close()
            End If
        End Try
    End Function

#End Region

#Region "GestioneMagazzino"

    ''' <summary>
    ''' Returns every open movement list of the given type and code as a PickingList, or Nothing if
    ''' any step fails. Two connections are used: DBString for user names and DBAziendaString for
    ''' list data.
    ''' </summary>
    Function GetOpenLists(ByVal Type As PWKernel.FunzioniMagazzino.TipoListaMovimentazione, ByVal Code As String) As System.Collections.Generic.List(Of TelnoVanWS.Warehouse.PickingList) Implements TelnoVanWS.Warehouse.IWarehouse.GetOpenLists
        Dim myConnection As New OdbcConnection
        Dim myConnectionEntita As New OdbcConnection
        Try
            myConnection.ConnectionString = Login.DBString
            myConnection.Open()

            myConnectionEntita.ConnectionString = Login.DBAziendaString
            myConnectionEntita.Open()

            ' Caches user display names for this call only; blank names are not cached, so those
            ' users are looked up again for each list.
            Dim DictionaryMagazzinieri As New Dictionary(Of String, String)
            Dim ListaApertePicking As New List(Of TelnoVanWS.Warehouse.PickingList)
            Dim ArrAperte As ArrayList = FunzioniMagazzino.RecuperaListeMovimentazioneAperte(myConnectionEntita, "", Type, Code)
            If ArrAperte Is Nothing Then
                Throw New Exception("er_RecuperaListeMovimentazioneAperte")
            End If
            For Each listaA In ArrAperte
                Dim ListaLista As PWKernel.FunzioniMagazzino.ListaMovimentazione = CType(listaA, PWKernel.FunzioniMagazzino.ListaMovimentazione)
                Dim ListaPicking As New TelnoVanWS.Warehouse.PickingList
                ListaPicking.Key = ListaLista.Chiave
                ListaPicking.Description = ListaLista.Descrizione
                ListaPicking.ListDate = ListaLista.Data
                ' The update timestamp is sent as a fixed yyyyMMddHHmmss string, independent of
                ' the server culture.
                ListaPicking.ListUpdateDate = ListaLista.DataUltimoAggiornamento.ToString("yyyyMMddHHmmss")
                ListaPicking.Number = ListaLista.Numero
                ListaPicking.State = ListaLista.StatoLista
                ListaPicking.Type = ListaLista.Tipo
                ListaPicking.User = ListaLista.Magazziniere
                If ListaLista.Magazziniere <> "" Then
                    If DictionaryMagazzinieri.ContainsKey(ListaLista.Magazziniere) Then
                        ListaPicking.UserDescription = DictionaryMagazzinieri.Item(ListaLista.Magazziniere)
                    Else
                        ' The display name is NOME and COGNOME joined with a space, read from
                        ' an_utenti on the DBString connection.
                        ListaPicking.UserDescription = (Utility.GetCodeValue(myConnection, "an_utenti", ListaLista.Magazziniere, "CODICE", "CONCAT(NOME, ' ', COGNOME)", False, Nothing, "", -1) & "").Trim
                        If If(ListaPicking.UserDescription, "").Trim <> "" Then
                            DictionaryMagazzinieri.Add(ListaLista.Magazziniere, ListaPicking.UserDescription)
                        End If
                    End If
                Else
                    ListaPicking.UserDescription = ""
                End If


                ListaPicking.OriginWarehouse = ListaLista.MagazzinoOrigine
                ListaPicking.DestinationWarehouse = ListaLista.MagazzinoDestinazione

                ' Default origin and destination sites come from the list configuration. A
                ' configuration code that resolves to nothing aborts the whole call, not just this
                ' list.
                If If(ListaLista.CodiceConfigurazione, "").Trim <> "" Then
                    Dim ListaConfig As PWKernel.FunzioniMagazzino.ListaMagazzinoDefault = FunzioniMagazzino.RecuperaConfigurazioneListaDefault(myConnectionEntita, ListaLista.CodiceConfigurazione)
                    If If(ListaConfig.Codice, "").Trim = "" Then
                        Throw New Exception("er_RecuperaConfigurazioneListaDefault_" + ListaLista.CodiceConfigurazione)
                    Else
                        ListaPicking.OriginSiteDefault = ListaConfig.UbicazioneOrigine
                        ListaPicking.DestinationSiteDefault = ListaConfig.UbicazioneDestinazione
                    End If
                Else
                    ListaPicking.OriginSiteDefault = ""
                    ListaPicking.DestinationSiteDefault = ""
                End If

                ListaPicking.Entity = ListaLista.Entita

                ' A Nothing result from RecuperaListeDerivate aborts the call, while an empty list
                ' gives zero child counts.
                Dim ListeDerivate As ArrayList = FunzioniMagazzino.RecuperaListeDerivate(myConnectionEntita, ListaLista.Chiave)
                If (ListeDerivate Is Nothing) Then
                    Throw New Exception("er_RecuperaListeDerivate" & ListaLista.Chiave)
                End If
                Dim ListeDerivateChiuse As Integer = 0
                For Each ListaDerivP In ListeDerivate
                    Dim ListaDeriv As PWKernel.FunzioniMagazzino.ListaMovimentazione = CType(ListaDerivP, PWKernel.FunzioniMagazzino.ListaMovimentazione)
                    ' Only the Chiusa_Versata and Versamento_Chiuso states count as closed child
                    ' lists.
                    If ListaDeriv.StatoLista = PWKernel.FunzioniMagazzino.StatoListaMovimentazione.Chiusa_Versata OrElse ListaDeriv.StatoLista = PWKernel.FunzioniMagazzino.StatoListaMovimentazione.Versamento_Chiuso Then
                        ListeDerivateChiuse += 1
                    End If
                Next
                ListaPicking.ChildList = ListeDerivate.Count
                ListaPicking.ChildListClosed = ListeDerivateChiuse
                ListaApertePicking.Add(ListaPicking)
            Next
            ' Only the company connection is closed here; the Finally block closes the other
            ' connection on every path.
            myConnectionEntita.Close()
            Return ListaApertePicking

        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            ' Failures return Nothing rather than an empty list, so callers must tell "error"
            ' apart from "no open lists".
            Return Nothing
        Finally
            If myConnectionEntita.State <> ConnectionState.Closed Then
                myConnectionEntita.Close()
            End If
            If myConnection.State <> ConnectionState.Closed Then
                myConnection.Close()
            End If
        End Try
    End Function


#End Region

End Class
