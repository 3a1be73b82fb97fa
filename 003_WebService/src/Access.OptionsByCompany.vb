' Fills in per-company options on a login response, working through ObjLogin.CompanyList one
' company at a time. Both methods start each company the same way: they load that company's login
' settings from the application settings, take the user's group from the first access entry for
' that company in the system database, and build a TelnoVan helper from the result.
' EnableReaderSectionByCompany turns function and parameter values into reader flags and asks the
' company database whether any warehouse needs sites. GetAdditionaOptionListByCompany adds units
' of measure and preconfigured movement lists. EnableReaderSectionByCompany resets
' EnablePickingList and EnableLoadingList to False, so calling it after
' GetAdditionaOptionListByCompany would clear the list flags that method set.
Imports System.ServiceModel.Activation
Imports System.Configuration
Imports TelnoVan
Imports PWKernel
Imports System.Data.Odbc
Imports System.Linq
Imports GestioneOrdiniProduzione

Partial Public Class Access
    Implements TelnoVanWS.Access.IAccess

    ''' <summary>
    ''' Builds the reader flags for each company from its warehouse functions, warehouse parameters
    ''' and company parameters. Returns True and replaces ObjLogin.CompanyList only when every
    ''' company is processed. Any exception is logged and gives False.
    ''' </summary>
    Private Function EnableReaderSectionByCompany(ByRef DBSys As OdbcConnection, ByRef ObjLogin As TelnoVanWS.Access.Login) As Boolean
        ' One connection is reused for every company. OdbcConnection accepts a new
        ' ConnectionString only while closed, which is why it is closed at the end of each pass.
        Dim DBAzienda As New OdbcConnection

        Try


            ' Caches groups across companies so the same group is not read from the system
            ' database twice. Lookups use the access entry's group code, and entries are stored
            ' under the Codice returned for that group.
            Dim GroupCache As New Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaGruppo)
            Dim CurGroupStruct As New PWKernel.FunzioniPegasoWeb.StrutturaGruppo
            Dim OutList As New List(Of TelnoVanWS.Access.CompanyDescription)

            For Each ItemCompanyDescription In ObjLogin.CompanyList
                Dim struttura As New TelnoVan.TelnoVan.StrutturaLogin
                Dim UtilityAzienda As New TelnoVan.TelnoVan(struttura)

                ' Replaces the empty structure with the settings loaded for this company code.
                ' Azienda is then forced to that code.
                struttura = Utility.CaricaLoginWebConfigDaAzienda(ConfigurationManager.AppSettings, ItemCompanyDescription.Code)
                struttura.Azienda = ItemCompanyDescription.Code
                Dim AccessList = FunzioniPegasoWeb.RecuperaListaAccessiUtente(DBSys, PWLogin.Utente)
                ' A missing access list aborts the whole call, and the method returns False for
                ' every company.
                If AccessList Is Nothing Then Throw New Exception("er_loadCompanies " + PWLogin.Utente)

                Dim ObjCompanyList As New Dictionary(Of String, TelnoVanWS.Access.AccessCompany)

                ' Only the first access entry for this company, compared case-insensitively,
                ' decides the group. If no entry matches, Gruppo keeps the value loaded with the
                ' settings.
                For Each Item In AccessList
                    Dim CurAccess = CType(Item, PWKernel.FunzioniPegasoWeb.StrutturaAccesso)
                    If Not CurAccess.Azienda.Equals(ItemCompanyDescription.Code, StringComparison.InvariantCultureIgnoreCase) Then Continue For
                    If GroupCache.TryGetValue(CurAccess.Gruppo, CurGroupStruct) = False Then
                        CurGroupStruct = FunzioniPegasoWeb.RecuperaGruppo(DBSys, CurAccess.Gruppo)
                        ' A blank Codice is treated as a group that could not be read, and the
                        ' call fails.
                        If CurGroupStruct.Codice = "" Then Throw New Exception("er_RecuperaGruppo_" + CurAccess.Gruppo)
                        GroupCache.Add(CurGroupStruct.Codice, CurGroupStruct)
                    End If
                    struttura.Gruppo = CurGroupStruct.Codice
                    Exit For
                Next

                struttura.Utente = PWLogin.Utente
                ' The helper is rebuilt after Utente and Gruppo are set, so the function and
                ' parameter reads below see this user and group.
                UtilityAzienda = New TelnoVan.TelnoVan(struttura)

                ' These defaults are reset before any setting is read, so a company without the
                ' matching keys reports these values. Flags that are not reset here keep whatever
                ' the incoming item already held.
                ItemCompanyDescription.EnablePickingList = False
                ItemCompanyDescription.EnableLoadingList = False
                ItemCompanyDescription.MandatorySite = False
                ItemCompanyDescription.WithdrawalPassword = ""
                ItemCompanyDescription.RequireInventoryPhoto = TelnoVanWS.Warehouse.RequireInventoryPhoto.No
                ItemCompanyDescription.InventoryRequireUM = False

                Dim DctWarehouse = UtilityAzienda.GetFunctions("GestioneMagazzino", "ABILITAZIONILETTORE", True, False)
                Dim DctParameters = UtilityAzienda.GetParameters("GestioneMagazzino", "", True)
                ' Counts the warehouses marked both for the reader (LETTORE) and for sites
                ' (UBICAZIONI).
                Dim Query = "SELECT Count(*) FROM an_magazzini WHERE LETTORE = 1 AND UBICAZIONI = 1;"
                Dim Comando As New Odbc.OdbcCommand(Query, DBAzienda)

                ' The connection string comes from each company's settings, so the site count
                ' reads that company's database.
                DBAzienda.ConnectionString = struttura.DBAziendaString
                DBAzienda.Open()
                ' Any such warehouse makes a site mandatory. A count of 2 gives True and a count
                ' of 0 gives False.
                If Comando.ExecuteScalar > 0 Then
                    ItemCompanyDescription.MandatorySite = True
                Else
                    ItemCompanyDescription.MandatorySite = False
                End If
                DBAzienda.Close()

                ' Defaults used when the company parameters are missing or blank: a lot length of
                ' 6, numeric lots.
                Dim Lunghezza As Integer = 6
                Dim AlfaNum As Boolean = False

                'Inizializzazione Lunghezza numero lotto da Parametri Aziendali
                If struttura.ParametriAziendali IsNot Nothing AndAlso struttura.ParametriAziendali.ContainsKey("WCF_LUNGHEZZANUMEROLOTTO") Then
                    If struttura.ParametriAziendali.Item("WCF_LUNGHEZZANUMEROLOTTO") <> "" Then
                        ' For example, "8" gives a length of 8. Text that is not a number throws,
                        ' and the whole call returns False.
                        Lunghezza = CType(struttura.ParametriAziendali.Item("WCF_LUNGHEZZANUMEROLOTTO"), Integer)
                    End If
                End If
                'Inizializzazione lotto alfanumerico da Parametri Aziendali.
                If struttura.ParametriAziendali IsNot Nothing AndAlso struttura.ParametriAziendali.ContainsKey("WCF_LOTTOALFANUMERICO") Then
                    If struttura.ParametriAziendali.Item("WCF_LOTTOALFANUMERICO") <> "" Then
                        ' Boolean.Parse accepts only "True" or "False" in any case. A value such
                        ' as "1" throws and fails the call.
                        AlfaNum = Boolean.Parse(CStr(struttura.ParametriAziendali.Item("WCF_LOTTOALFANUMERICO")))
                    End If
                End If
                ItemCompanyDescription.LotLength = Lunghezza
                ItemCompanyDescription.AlphanumericLot = AlfaNum

                ' Appending "" turns a missing value into an empty string, so Trim cannot fail on
                ' Nothing. The same pattern guards every parameter below.
                If DctParameters.ContainsKey("PASSWORDPRELIEVO") AndAlso (DctParameters.Item("PASSWORDPRELIEVO") & "").Trim() <> "" Then
                    ItemCompanyDescription.WithdrawalPassword = Utility.CryptData(DctParameters.Item("PASSWORDPRELIEVO"))
                End If
                If DctParameters.ContainsKey("RICHIEDIFOTOINVENTARIO") AndAlso (DctParameters.Item("RICHIEDIFOTOINVENTARIO") & "").Trim() <> "" Then
                    ' The stored text is converted to the RequireInventoryPhoto value. Text that
                    ' cannot be converted throws and fails the call.
                    ItemCompanyDescription.RequireInventoryPhoto = CType(DctParameters.Item("RICHIEDIFOTOINVENTARIO"), TelnoVanWS.Warehouse.RequireInventoryPhoto)
                End If
                ' The flag is written only when the value parses as True. "False" leaves the False
                ' set above, and non-boolean text throws.
                If DctParameters.ContainsKey("INVENTARIORICHIEDEUM") AndAlso (DctParameters.Item("INVENTARIORICHIEDEUM") & "").Trim() <> "" AndAlso (DctParameters.Item("INVENTARIORICHIEDEUM") & "").Trim() <> "" AndAlso Boolean.Parse(DctParameters.Item("INVENTARIORICHIEDEUM")) Then
                    ItemCompanyDescription.InventoryRequireUM = CBool(DctParameters.Item("INVENTARIORICHIEDEUM"))
                End If
                ' InventoryNotResetSite is not reset above, so when the key is absent or False the
                ' incoming value stays. The same holds for the next two flags.
                If DctParameters.ContainsKey("NORESETUBICAZIONEINVENTARIO") AndAlso (DctParameters.Item("NORESETUBICAZIONEINVENTARIO") & "").Trim() <> "" AndAlso Boolean.Parse(DctParameters.Item("NORESETUBICAZIONEINVENTARIO")) Then
                    ItemCompanyDescription.InventoryNotResetSite = CBool(DctParameters.Item("NORESETUBICAZIONEINVENTARIO"))
                End If
                If DctParameters.ContainsKey("ASSOCIABARCODEPRODOTTO") AndAlso (DctParameters.Item("ASSOCIABARCODEPRODOTTO") & "").Trim() <> "" AndAlso Boolean.Parse(DctParameters.Item("ASSOCIABARCODEPRODOTTO")) Then
                    ItemCompanyDescription.EnablePairBarcodeProduct = CBool(DctParameters.Item("ASSOCIABARCODEPRODOTTO"))
                End If
                If DctParameters.ContainsKey("ABILITAPREPARAZIONESPEDIZIONE") AndAlso (DctParameters.Item("ABILITAPREPARAZIONESPEDIZIONE") & "").Trim() <> "" AndAlso Boolean.Parse(DctParameters.Item("ABILITAPREPARAZIONESPEDIZIONE")) Then
                    ItemCompanyDescription.EnableShipPreparation = CBool(DctParameters.Item("ABILITAPREPARAZIONESPEDIZIONE"))
                End If
                ' A value of 0 leaves TagReadingType as it came in. Non-integer text throws in
                ' Integer.Parse.
                If DctParameters.ContainsKey("TAGREADINGTYPE") AndAlso (DctParameters.Item("TAGREADINGTYPE") & "").Trim() <> "" AndAlso Integer.Parse(DctParameters.Item("TAGREADINGTYPE")) <> 0 Then
                    ItemCompanyDescription.TagReadingType = CType(DctParameters.Item("TAGREADINGTYPE"), TelnoVanWS.Access.TagReadingType)
                End If

                ' The zero test uses Decimal.Parse, so fractional text passes. For example,
                ' "2" gives 2 and "1.5" gives 1.5.
                If DctParameters.ContainsKey("TAGREADINGQUANTITY") AndAlso (DctParameters.Item("TAGREADINGQUANTITY") & "").Trim() <> "" AndAlso Decimal.Parse(DctParameters.Item("TAGREADINGQUANTITY")) <> 0 Then
                    ItemCompanyDescription.TagReadingQuantity = CType(DctParameters.Item("TAGREADINGQUANTITY"), Decimal)
                End If

                ' The limit defaults to 30. If TryParse fails it writes 0 into the property, which
                ' the same line then puts back to 30. For example, "45" gives 45, while "abc" or a
                ' missing value gives 30.
                ItemCompanyDescription.InventoryMaxProductLength = 30
                If DctParameters.ContainsKey("MAXLUNGHEZZAINVENTARIOPRODOTTO") Then
                    If Not Integer.TryParse(DctParameters.Item("MAXLUNGHEZZAINVENTARIOPRODOTTO"), ItemCompanyDescription.InventoryMaxProductLength) Then ItemCompanyDescription.InventoryMaxProductLength = 30
                End If

                ' The warehouse function flags follow one pattern: each flag is only ever raised
                ' to True. A "False" value leaves the earlier value unchanged, and non-boolean
                ' text throws.
                If DctWarehouse.ContainsKey("ABILITACORREZIONEMANUALE") AndAlso (DctWarehouse.Item("ABILITACORREZIONEMANUALE") & "").Trim() <> "" Then
                    If Boolean.Parse(DctWarehouse.Item("ABILITACORREZIONEMANUALE")) Then ItemCompanyDescription.EnableManualCorrection = True
                End If

                If DctWarehouse.ContainsKey("ABILITACORREZIONEMANUALE_PRELIEVOCOMMESSA") AndAlso (DctWarehouse.Item("ABILITACORREZIONEMANUALE_PRELIEVOCOMMESSA") & "").Trim() <> "" Then
                    If Boolean.Parse(DctWarehouse.Item("ABILITACORREZIONEMANUALE_PRELIEVOCOMMESSA")) Then ItemCompanyDescription.EnablePickJobManualCorrection = True
                End If

                If DctWarehouse.ContainsKey("ABILITACORREZIONEMANUALE_CARICOCOMMESSA") AndAlso (DctWarehouse.Item("ABILITACORREZIONEMANUALE_CARICOCOMMESSA") & "").Trim() <> "" Then
                    If Boolean.Parse(DctWarehouse.Item("ABILITACORREZIONEMANUALE_CARICOCOMMESSA")) Then ItemCompanyDescription.EnableLoadJobManualCorrection = True
                End If

                If DctWarehouse.ContainsKey("ABILITACORREZIONEMANUALE_CARICOPRODUZIONE") AndAlso (DctWarehouse.Item("ABILITACORREZIONEMANUALE_CARICOPRODUZIONE") & "").Trim() <> "" Then
                    If Boolean.Parse(DctWarehouse.Item("ABILITACORREZIONEMANUALE_CARICOPRODUZIONE")) Then ItemCompanyDescription.EnableLoadProductionManualCorrection = True
                End If

                If DctWarehouse.ContainsKey("CONTROLLADATIBARCODE") AndAlso (DctWarehouse.Item("CONTROLLADATIBARCODE") & "").Trim() <> "" Then
                    ' EnableCreationTag ends up True if either CONTROLLADATIBARCODE or
                    ' ABILITACREAZIONEETICHETTE parses as True. None of these checks sets it back
                    ' to False.
                    If Boolean.Parse(DctWarehouse.Item("CONTROLLADATIBARCODE")) Then ItemCompanyDescription.EnableCreationTag = Boolean.Parse(DctWarehouse.Item("CONTROLLADATIBARCODE"))
                End If

                If DctWarehouse.ContainsKey("ABILITAMOVIMENTAZIONEMANUALE") AndAlso (DctWarehouse.Item("ABILITAMOVIMENTAZIONEMANUALE") & "").Trim() <> "" Then
                    If Boolean.Parse(DctWarehouse.Item("ABILITAMOVIMENTAZIONEMANUALE")) Then ItemCompanyDescription.EnableManualMovimentation = True
                End If

                If DctWarehouse.ContainsKey("ABILITAINVENTARO") AndAlso (DctWarehouse.Item("ABILITAINVENTARO") & "").Trim() <> "" Then
                    If Boolean.Parse(DctWarehouse.Item("ABILITAINVENTARO")) Then ItemCompanyDescription.EnableInventory = True
                End If

                If DctWarehouse.ContainsKey("ABILITARICERCAPRODOTTO") AndAlso (DctWarehouse.Item("ABILITARICERCAPRODOTTO") & "").Trim() <> "" Then
                    If Boolean.Parse(DctWarehouse.Item("ABILITARICERCAPRODOTTO")) Then ItemCompanyDescription.EnableProductSearch = True
                End If

                If DctWarehouse.ContainsKey("ABILITACREAZIONEETICHETTE") AndAlso (DctWarehouse.Item("ABILITACREAZIONEETICHETTE") & "").Trim() <> "" Then
                    If Boolean.Parse(DctWarehouse.Item("ABILITACREAZIONEETICHETTE")) Then ItemCompanyDescription.EnableCreationTag = True
                End If

                If DctWarehouse.ContainsKey("ABILITACORREZIONELOTTI") AndAlso (DctWarehouse.Item("ABILITACORREZIONELOTTI") & "").Trim() <> "" Then
                    If Boolean.Parse(DctWarehouse.Item("ABILITACORREZIONELOTTI")) Then ItemCompanyDescription.EnableWarehouseStockCorrection = True
                End If

                If DctWarehouse.ContainsKey("ABILITAPASSWORDPRELIEVO") AndAlso (DctWarehouse.Item("ABILITAPASSWORDPRELIEVO") & "").Trim() <> "" Then
                    If Boolean.Parse(DctWarehouse.Item("ABILITAPASSWORDPRELIEVO")) Then ItemCompanyDescription.UseWithdrawalPassword = True
                End If

                If DctWarehouse.ContainsKey("ABILITASHOWROOM") AndAlso (DctWarehouse.Item("ABILITASHOWROOM") & "").Trim() <> "" Then
                    If Boolean.Parse(DctWarehouse.Item("ABILITASHOWROOM")) Then ItemCompanyDescription.EnableShowRoom = True
                End If

                If DctWarehouse.ContainsKey("ABILITACORREZIONEMANUALECESPITE") AndAlso (DctWarehouse.Item("ABILITACORREZIONEMANUALECESPITE") & "").Trim() <> "" Then
                    If Boolean.Parse(DctWarehouse.Item("ABILITACORREZIONEMANUALECESPITE")) Then ItemCompanyDescription.EnableAssetManualCorrection = True
                End If

                If DctWarehouse.ContainsKey("CONTROLLADATIBARCODE") AndAlso (DctWarehouse.Item("CONTROLLADATIBARCODE") & "").Trim() <> "" Then
                    If Boolean.Parse(DctWarehouse.Item("CONTROLLADATIBARCODE")) Then ItemCompanyDescription.EnableCreationTag = Boolean.Parse(DctWarehouse.Item("CONTROLLADATIBARCODE"))
                End If

                ' The item is added only after all its settings are applied.
                OutList.Add(ItemCompanyDescription)
            Next

            ' CompanyList is swapped in only after the loop finishes, so a failure part-way keeps
            ' the original list reference.
            ObjLogin.CompanyList = OutList
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            ' The error is logged and the caller gets False. The Finally block still closes the
            ' connection if an exception left it open.
            Utility.LogRecord(ex, "WebService")
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Adds the base unit of measure, the unit list and the preconfigured movement lists to each
    ''' company, and sets the list-type flags. It follows the same all-or-nothing rule: any
    ''' exception is logged, False is returned and CompanyList is not replaced.
    ''' </summary>
    Private Function GetAdditionaOptionListByCompany(ByRef DBSys As OdbcConnection, ByRef ObjLogin As TelnoVanWS.Access.Login) As Boolean
        Dim DBAzienda As New OdbcConnection

        Try
            Dim GroupCache As New Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaGruppo)
            Dim CurGroupStruct As New PWKernel.FunzioniPegasoWeb.StrutturaGruppo
            Dim OutList As New List(Of TelnoVanWS.Access.CompanyDescription)

            For Each ItemCompanyDescription In ObjLogin.CompanyList
                Dim struttura As New TelnoVan.TelnoVan.StrutturaLogin
                ' Starts from PWLogin so the helper can load this company's settings. The result
                ' then replaces the structure.
                struttura = PWLogin
                Dim UtilityAzienda As New TelnoVan.TelnoVan(struttura)
                struttura = UtilityAzienda.CaricaLoginWebConfigDaAzienda(System.Configuration.ConfigurationManager.AppSettings, ItemCompanyDescription.Code)
                struttura.Azienda = ItemCompanyDescription.Code

                ' Finds the group in the same way as the reader method: the first access entry for
                ' the company wins, and groups are cached across companies.
                Dim AccessList = FunzioniPegasoWeb.RecuperaListaAccessiUtente(DBSys, PWLogin.Utente)
                If AccessList Is Nothing Then Throw New Exception("er_loadCompanies " + PWLogin.Utente)

                Dim ObjCompanyList As New Dictionary(Of String, TelnoVanWS.Access.AccessCompany)
                For Each Item In AccessList
                    Dim CurAccess = CType(Item, PWKernel.FunzioniPegasoWeb.StrutturaAccesso)

                    If Not CurAccess.Azienda.Equals(ItemCompanyDescription.Code, StringComparison.InvariantCultureIgnoreCase) Then Continue For
                    If GroupCache.TryGetValue(CurAccess.Gruppo, CurGroupStruct) = False Then
                        CurGroupStruct = FunzioniPegasoWeb.RecuperaGruppo(DBSys, CurAccess.Gruppo)
                        If CurGroupStruct.Codice = "" Then Throw New Exception("er_RecuperaGruppo_" + CurAccess.Gruppo)
                        GroupCache.Add(CurGroupStruct.Codice, CurGroupStruct)
                    End If
                    struttura.Gruppo = CurGroupStruct.Codice
                    Exit For
                Next

                struttura.Utente = PWLogin.Utente
                ' The helper is rebuilt with the final user and group before the warehouse
                ' functions are read.
                UtilityAzienda = New TelnoVan.TelnoVan(struttura)

                Dim DctWarehouse = UtilityAzienda.GetFunctions("GestioneMagazzino", "", True, False)

                DBAzienda.ConnectionString = struttura.DBAziendaString
                ' The company connection stays open for the unit and list lookups and is closed at
                ' the end of each company's pass.
                DBAzienda.Open()
                Dim funzmag As New FunzioniMagazzino(struttura)
                Dim Anagrafiche As New FunzioniAnagrafiche(struttura)

                Dim OutOptionPickingList As New List(Of TelnoVanWS.Access.AdditionalOption)

                ' UMNUMERICA is required. A missing or blank value throws er_UMNUMERICA, and the
                ' call returns False for all companies.
                If struttura.ParametriAziendali.ContainsKey("UMNUMERICA") AndAlso (struttura.ParametriAziendali.Item("UMNUMERICA") & "").trim <> "" Then
                    ItemCompanyDescription.BaseUnitOfMeasure = struttura.ParametriAziendali.Item("UMNUMERICA")
                Else
                    Throw New Exception($"er_UMNUMERICA")
                End If

                ' A Nothing result aborts the call. An empty list gives the company an empty
                ' UnitOfMeasure list.
                Dim ListaUnitaMisura = Anagrafiche.RecuperaListaUnitaMisura(DBAzienda)
                If ListaUnitaMisura Is Nothing Then Throw New Exception($"er_RecuperaListaUnitaMisura_{ItemCompanyDescription.Code}")
                ' A fresh list for each company, so units from earlier companies are not carried
                ' over. Each unit is tagged with its company code.
                ItemCompanyDescription.UnitOfMeasure = New List(Of TelnoVanWS.Access.UnitOfMeasure)

                For Each ItemUnitaMisura In ListaUnitaMisura
                    ItemCompanyDescription.UnitOfMeasure.Add(
                        New TelnoVanWS.Access.UnitOfMeasure() With {
                            .Code = ItemUnitaMisura.Codice,
                            .Description = ItemUnitaMisura.Descrizione,
                            .DecimalRounding = ItemUnitaMisura.DecimaliArrotondamento,
                            .CompanyCode = ItemCompanyDescription.Code
                        })
                Next

                'Lista che contiene i tipi di liste abilitati
                'per poter agire se non è previsto alcun tipo
                If DctWarehouse.ContainsKey("ABILITAZIONELISTEPRECONFIGURATE") AndAlso (DctWarehouse.Item("ABILITAZIONELISTEPRECONFIGURATE") & "").Trim() <> "" Then
                    ' Comma-separated list codes. Each piece is trimmed before the lookup.
                    Dim elencolistenumerandes = DctWarehouse.Item("ABILITAZIONELISTEPRECONFIGURATE").Trim().Split(","c)
                    For Each NumLista In elencolistenumerandes
                        ' For example, "L01, L02" looks up "L01" and then "L02".
                        Dim listadef = funzmag.RecuperaConfigurazioneListaDefault(DBAzienda, NumLista.Trim())
                        'se il codice della lista è vuoto allort non esiste alcunala ista preconfigurata e quindi si esce
                        If (listadef.Codice & "").Trim() = "" Then Continue For

                        ' Several lists can raise several flags. A list type not named here raises
                        ' no flag but is still added to the options. In this method the flags are
                        ' only ever set to True.
                        Select Case listadef.TipoLista
                            Case FunzioniMagazzino.TipoListaMovimentazione.CaricoMerce, FunzioniMagazzino.TipoListaMovimentazione.TrasferimentoMerceIngresso, FunzioniMagazzino.TipoListaMovimentazione.Reso, FunzioniMagazzino.TipoListaMovimentazione.ImpegnoMerce
                                ItemCompanyDescription.EnableLoadingList = True
                            Case FunzioniMagazzino.TipoListaMovimentazione.Prelievo, FunzioniMagazzino.TipoListaMovimentazione.TrasferimentoMerceUscita, FunzioniMagazzino.TipoListaMovimentazione.DisimpegnoMerce, FunzioniMagazzino.TipoListaMovimentazione.AccorpamentoComponenti, FunzioniMagazzino.TipoListaMovimentazione.PrelievoRival
                                ItemCompanyDescription.EnablePickingList = True
                            Case FunzioniMagazzino.TipoListaMovimentazione.Logistica
                                ItemCompanyDescription.EnableExternalLogistic = True
                            Case FunzioniMagazzino.TipoListaMovimentazione.Verifica
                                ItemCompanyDescription.EnableCheckList = True
                            Case FunzioniMagazzino.TipoListaMovimentazione.RitiriCommerciali
                                ItemCompanyDescription.EnableCommercialReturns = True
                            Case FunzioniMagazzino.TipoListaMovimentazione.CaricoCommessa
                                ItemCompanyDescription.EnableLoadingJobList = True
                            Case FunzioniMagazzino.TipoListaMovimentazione.PrelievoCommessa
                                ItemCompanyDescription.EnablePickingJobList = True
                        End Select

                        Dim AdditionalOption As New TelnoVanWS.Access.AdditionalOption
                        AdditionalOption.Code = listadef.Codice
                        AdditionalOption.Description = listadef.Descrizione
                        AdditionalOption.OriginWarehouse = listadef.MagazzinoOrigine
                        AdditionalOption.DestinationWarehouse = listadef.MagazzinoDestinazione
                        ' The list type is sent as its integer value.
                        AdditionalOption.ListType = CInt(listadef.TipoLista)
                        AdditionalOption.Entity = listadef.CodiceEntita
                        AdditionalOption.ListDescription = listadef.DescrizioneLista

                        If (listadef.CodiceEntita & "").Trim() <> "" Then
                            ' The entity description is the RAGIONE of the an_enti row whose
                            ' CODICE matches the list's entity. A blank entity code gives an empty
                            ' description.
                            AdditionalOption.EntityDescription = CStr(Utility.GetCodeValue(DBAzienda, "an_enti", listadef.CodiceEntita, "CODICE", "RAGIONE", True, Nothing, "", -1))
                        Else
                            AdditionalOption.EntityDescription = ""
                        End If

                        AdditionalOption.OriginSite = listadef.UbicazioneOrigine
                        AdditionalOption.DestinationSite = listadef.UbicazioneDestinazione
                        AdditionalOption.LimitQuantity = listadef.BloccaQtaPrelievi
                        AdditionalOption.AddProduct = listadef.AggiungiProdotti
                        AdditionalOption.ExcludeOriginSite = listadef.ListaUbiOrigine
                        AdditionalOption.ExcludeDestinationSite = listadef.ListaUbiDestinazione
                        AdditionalOption.BlockSameSite = listadef.BloccaUbiUguali
                        AdditionalOption.CreateLocalList = listadef.CreazioneListeLocali
                        ' ConfirmExcess is always 1, whatever the list definition holds.
                        AdditionalOption.ConfirmExcess = 1
                        AdditionalOption.OriginSiteUse = listadef.UtilizzoUbiOri
                        AdditionalOption.DestinationSiteUse = listadef.UtilizzoUbiDest
                        AdditionalOption.UseWeight = listadef.UtilizzaPeso
                        AdditionalOption.EnablePackingFunction = listadef.AbilitaFunzioniPacking
                        AdditionalOption.UseWithdrawalPassword = listadef.UsaPasswordPrelievi

                        OutOptionPickingList.Add(AdditionalOption)
                    Next
                End If

                ' The option list is assigned even when the preconfigured-list setting is absent,
                ' in which case it is empty.
                ItemCompanyDescription.AdditionalOptionList = OutOptionPickingList
                OutList.Add(ItemCompanyDescription)
                ' Closing here lets the next company set a new ConnectionString. If an exception
                ' is thrown, the Finally block closes the connection instead.
                DBAzienda.Close()
            Next
            ' Replaced only after every company has its units and options.
            ObjLogin.CompanyList = OutList
            Return True
        Catch ex As Exception
            ' The error is logged and False is returned. Items changed before the failure are not
            ' put into a new list.
            Utility.LogRecord(ex, "WebService")
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

End Class
