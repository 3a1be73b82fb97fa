' Builds the full detail of one warehouse movement list for the web service: its header, its
' configuration flags, its rows, the stock each row can be picked from, and the withdrawals
' already recorded against each row. GetPickingListDetails reads from two ODBC connections. PWDB
' is the general database and holds parameters, functions and user names. PWDBA is the company
' database and holds lists, rows, products, lots and stock. The method first reads the list and
' its default configuration. It then makes one pass over the rows to group product codes into
' comma-separated lists for the bulk stock queries, and a second pass to build each
' PickingList_Row. Any exception, including the validation throws, is logged and turns the whole
' result into Nothing.
Imports TelnoVanWS.Warehouse
Imports TelnoVan
Imports PWKernel
Imports System.Data.Odbc
Imports System.ServiceModel
Imports ObnoNo
Imports System.ServiceModel.Activation

Partial Public Class Warehouse
    Implements TelnoVanWS.Warehouse.IWarehouse


    ''' <summary>
    ''' Returns a filled PickingList for the given list key, or Nothing if any lookup fails or any
    ''' check throws. Callers get no partial result and no error detail; the error code built into
    ''' each exception message only reaches Utility.LogRecord.
    ''' </summary>
    Public Function GetPickingListDetails(ListKey As Integer) As PickingList Implements IWarehouse.GetPickingListDetails
        ' PWDB is opened on Login.DBString and PWDBA on Login.DBAziendaString. Both are created
        ' before the Try so that the Finally block can close whichever of them was actually
        ' opened.
        Dim PWDB As New OdbcConnection
        Dim PWDBA As New OdbcConnection

        Try

            Dim oPerifericheDocumento As New FunzioniDDTFornitore(Login)
            Dim oPerifericheAnagrafiche As New FunzioniAnagrafiche(Login)

            Dim listaVariazioneDiaPriceList As New Hashtable
            Dim oParameters_ParametriControlloQualita_Prodotto As New Hashtable
            Dim multiRecevingListStatus As Boolean = False


            PWDB.ConnectionString = Login.DBString
            PWDB.Open()

            PWDBA.ConnectionString = Login.DBAziendaString
            PWDBA.Open()

            ' A missing parameter or function set is treated as fatal. Each throw carries an error
            ' code suffixed with the user name, and the Catch at the end logs it.
            Dim PWParameters As Dictionary(Of String, String) = Utility.GetParameters(PWDB, "GestioneMagazzino", "", True)
            If PWParameters Is Nothing Then Throw New Exception("er_GetParameters_GestioneMagazzino_" & Login.Utente)

            Dim PWFunctions As Dictionary(Of String, String) = Utility.GetFunctions(PWDB, "GestioneMagazzino", "", True, False)
            If PWFunctions Is Nothing Then Throw New Exception("er_GetFunctions_GestioneMagazzino_" & Login.Utente)


            Dim PickingListLotCodeMandatory As Boolean = False
            ' Boolean.Parse throws on any text other than True or False, so a malformed
            ' LISTEPROD_LOTTIFORZATI makes the whole call return Nothing. A blank or absent value
            ' leaves lot codes not mandatory.
            If PWParameters.ContainsKey("LISTEPROD_LOTTIFORZATI") AndAlso If(PWParameters("LISTEPROD_LOTTIFORZATI"), "").Trim() <> "" AndAlso Boolean.Parse(PWParameters("LISTEPROD_LOTTIFORZATI")) Then
                PickingListLotCodeMandatory = CBool(PWParameters("LISTEPROD_LOTTIFORZATI"))
            End If

            Dim rowsPL As New List(Of PickingList)
            ' A list key that is not found yields a Chiave of zero or less, and that is turned
            ' into an exception. The list's configuration code is validated in the same way in the
            ' next step, by requiring a non-blank Codice.
            Dim oList As FunzioniMagazzino.ListaMovimentazione = FunzioniMagazzino.RecuperaListaMovimentazione(PWDBA, ListKey)
            If oList.Chiave <= 0 Then Throw New Exception("er_RecuperaListaMovimentazione_" & ListKey)
            Dim oConfig As FunzioniMagazzino.ListaMagazzinoDefault = FunzioniMagazzino.RecuperaConfigurazioneListaDefault(PWDBA, oList.CodiceConfigurazione)
            If If(oConfig.Codice, "").Trim() = "" Then Throw New Exception("er_RecuperaConfigurazioneListaDefault_" & oList.CodiceConfigurazione)

            Dim WarehouseKeys As String = ""
            If oConfig.UsaGruppoMagazzino Then WarehouseKeys = FunzioniMagazzino.RecuperaCodiciMagazziniDelloStessoGruppo(PWDBA, oConfig.MagazzinoOrigine)


            ' Warehouse information is read for the configuration's origin warehouse, not for each
            ' row's origin warehouse. Only the stock fallback further down uses it, through its
            ' Ubicazioni flag and its Codice.
            Dim oWarehouse As FunzioniMagazzino.Magazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(PWDBA, oConfig.MagazzinoOrigine)


            Dim oPickingList As New PickingList
            With oPickingList


                .ConfirmExcess = oConfig.ConfermaEccesso
                .Key = oList.Chiave
                .Description = oList.Descrizione
                .ListDate = oList.Data
                ' The last update timestamp is sent as a fixed 14-digit text in the form
                ' yyyyMMddHHmmss, so any client parsing it depends on this exact format.
                .ListUpdateDate = oList.DataUltimoAggiornamento.ToString("yyyyMMddHHmmss")
                .Number = oList.Numero
                .State = oList.StatoLista
                .Type = oList.Tipo
                .User = oList.Magazziniere
                ' The user description is looked up by code in an_utenti as name plus surname.
                ' Appending "" turns a Nothing result into an empty string before Trim, and a
                ' blank user skips the lookup entirely.
                If oList.Magazziniere <> "" Then
                    .UserDescription = (Utility.GetCodeValue(PWDB, "an_utenti", oList.Magazziniere, "CODICE", "CONCAT(NOME, ' ', COGNOME)", False, Nothing, "", -1) & "").Trim()
                Else
                    .UserDescription = ""
                End If

                .OriginWarehouse = oList.MagazzinoOrigine
                .Entity = oList.Entita
                .DestinationWarehouse = oList.MagazzinoDestinazione
                .ConfigurationCode = oList.CodiceConfigurazione
                .OriginSiteDefault = If(oConfig.UbicazioneOrigine, "").Trim()
                .DestinationSiteDefault = If(oConfig.UbicazioneDestinazione, "").Trim()
                .AddNewProduct = oConfig.AggiungiProdotti
                .LimitProductQuantity = oConfig.BloccaQtaPrelievi
                .ExcludeOriginSite = oConfig.ListaUbiOrigine
                .ExcludeDestinationSite = oConfig.ListaUbiDestinazione
                .BlockSameSite = oConfig.BloccaUbiUguali
                .CreateLocalList = oConfig.CreazioneListeLocali
                .UseWithdrawalPassword = oConfig.UsaPasswordPrelievi
                .OriginSiteUse = oConfig.UtilizzoUbiOri
                .DestinationSiteUse = oConfig.UtilizzoUbiDest
                .ShowRowOriginWarehouse = oConfig.VisualizzaMagazzinoOrigine
                .ShowRowDestinationWarehouse = oConfig.VisualizzaMagazzinoDestinazione

                ' Packing data is filled only when the configuration enables packing functions. In
                ' that case the list must already have a pallet number and a parcel number above
                ' zero, or the call fails; otherwise all four packing fields are reset to zero or
                ' empty.
                If oConfig.AbilitaFunzioniPacking Then

                    ' This GetParameters overload takes no connection, unlike the earlier call on
                    ' PWDB, and reads the Imballi section of ImpostazioniPegaso. Its
                    ' AUTO_PRODOTTOPALLET and AUTO_PRODOTTOBOX values fill the current pallet and
                    ' box codes, with blank or absent keys giving "".
                    Dim PackingParams As Dictionary(Of String, String) = Utility.GetParameters("ImpostazioniPegaso", "Imballi", True)


                    Dim currentPallet As Integer = FunzioniMagazzino.RecuperaNumeroPalletMassimo(PWDBA, oList.Chiave)
                    If currentPallet <= 0 Then Throw New Exception("er_RecuperaNumeroPalletMassimo_" & oList.Chiave)

                    Dim currentParcels As Integer = FunzioniMagazzino.RecuperaNumeroColloMassimo(PWDBA, oList.Chiave)
                    If currentParcels <= 0 Then Throw New Exception("er_RecuperaNumeroColloMassimo_" & oList.Chiave)


                    .CurrentPallet = currentPallet
                    .CurrentParcels = currentParcels
                    .CurrentPalletCode = If(
                        PackingParams.ContainsKey("AUTO_PRODOTTOPALLET") AndAlso (If(PackingParams("AUTO_PRODOTTOPALLET"), "").Trim() <> ""),
                        PackingParams("AUTO_PRODOTTOPALLET"), "")

                    .CurrentBoxCode = If(
                        PackingParams.ContainsKey("AUTO_PRODOTTOBOX") AndAlso (If(PackingParams("AUTO_PRODOTTOBOX"), "").Trim() <> ""),
                        PackingParams("AUTO_PRODOTTOBOX"), "")

                Else
                    .CurrentPallet = 0
                    .CurrentParcels = 0
                    .CurrentPalletCode = ""
                    .CurrentBoxCode = ""
                End If

                .RowsList = New List(Of PickingList_Row)

                ' Rows are fetched ordered by CODICEPRODOTTO. Both passes below walk this same
                ' ArrayList, so the row order in RowsList follows product code.
                Dim rowsObj As ArrayList = FunzioniMagazzino.RecuperaRigheListaMovimentazione(PWDBA, ListKey, False, "CODICEPRODOTTO", Nothing)
                If rowsObj Is Nothing Then Throw New Exception("er_RecuperaRigheListaMovimentazione_" & ListKey)

                ' ProductList and ProductListWM collect distinct product codes, comma separated,
                ' for the two bulk stock queries. Wrapping both the list and the code in commas
                ' makes the lookup match whole codes only. For example, with ProductList "ABC,"
                ' the search for ",AB," inside ",ABC,," fails, so AB is still added.
                Dim ProductList As String = ""
                Dim ProductListWM As String = ""

                ' For a goods receipt list every product goes into ProductList. For other list
                ' types each product is routed by its quality control traceability flag: traced
                ' products go to ProductList and untraced ones to ProductListWM.
                If oList.Tipo = FunzioniMagazzino.TipoListaMovimentazione.RiceMerce Then
                    For Each oRow As FunzioniMagazzino.RigaListaMovimentazione In rowsObj
                        If ("," & ProductList & ",").IndexOf("," & oRow.CodiceProdotto & ",") = -1 Then
                            ProductList &= oRow.CodiceProdotto & ","
                        End If
                    Next
                Else


                    Dim oQCParameters_Product As New FunzioniProdotti.ParametriControlloQualita
                    For Each oRow As FunzioniMagazzino.RigaListaMovimentazione In rowsObj

                        ' The Hashtable caches quality control parameters per product code, so a
                        ' product that appears on several rows is fetched only once during this
                        ' pass.
                        If oParameters_ParametriControlloQualita_Prodotto.ContainsKey(oRow.CodiceProdotto) Then
                            oQCParameters_Product = oParameters_ParametriControlloQualita_Prodotto(oRow.CodiceProdotto)
                        Else
                            oQCParameters_Product = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(PWDBA, oRow.CodiceProdotto)
                            oParameters_ParametriControlloQualita_Prodotto.Add(oRow.CodiceProdotto, oQCParameters_Product)
                        End If

                        If oQCParameters_Product.Tracciabilita Then
                            If ("," & ProductList & ",").IndexOf("," & oRow.CodiceProdotto & ",") = -1 Then
                                ProductList &= oRow.CodiceProdotto & ","
                            End If
                        Else
                            If ("," & ProductListWM & ",").IndexOf("," & oRow.CodiceProdotto & ",") = -1 Then
                                ProductListWM &= oRow.CodiceProdotto & ","
                            End If
                        End If

                    Next
                End If

                ' This drops the single trailing separator left by the loop, so "P1,P2," becomes
                ' "P1,P2". An empty list stays "".
                If ProductList.EndsWith(",") Then ProductList = ProductList.TrimEnd(",")
                If ProductListWM.EndsWith(",") Then ProductListWM = ProductListWM.TrimEnd(",")


                For Each oRow As FunzioniMagazzino.RigaListaMovimentazione In rowsObj

                    Dim oRows As New PickingList_Row
                    With oRows
                        .Key = oRow.Chiave

                        .LotKey = 0
                        .OriginSiteCode = oRow.UbicazioneOrigine
                        .DestinationSiteCode = oRow.UbicazioneDestinazione
                        .ProductCode = oRow.CodiceProdotto
                        ' The product description is read from an_prod only when the configuration
                        ' asks for it to be shown. Otherwise it is left empty, which saves one
                        ' lookup per row.
                        .ProductDescription = If(oConfig.VisualizzaDescrizioneProdotto, ((Utility.GetCodeValue(PWDBA, "an_prod", oRow.CodiceProdotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").Trim()), "")

                        .OriginWarehouse = oRow.MagazzinoOrigine
                        .DestinationWarehouse = oRow.MagazzinoDestinazione
                        .Quantity = oRow.Quantita

                        ' The product must exist, or the whole call fails. Its quality control
                        ' parameters are then read again for each row, because the cache from the
                        ' first pass is not used here.
                        Dim oProduct As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(PWDBA, oRow.CodiceProdotto, False, False)
                        If (If(oProduct.Codice, "")).Trim() = "" Then Throw New Exception("er_prelevaprodotto_" & oRow.CodiceProdotto)

                        Dim oQCParameters As FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(PWDBA, oRow.CodiceProdotto)

                        .MandatoryLotCode = oQCParameters.Tracciabilita
                        .LotNumberSuggested = oConfig.SuggerisciLotto
                        .SiteSuggested = oConfig.SuggerisciUbicazione


                        ' QualityControl codes are as follows. -1 means the list is not a goods
                        ' receipt. 0 means no inspection applies. 1 means inspection is required.
                        ' 2 means inspection is required but the row qualifies for a free pass.
                        If oList.Tipo = FunzioniMagazzino.TipoListaMovimentazione.RiceMerce Then
                            ' For a goods receipt, oList.ChiaviOrigine is passed as the key of the
                            ' supplier delivery note header. That header and its purchase reason
                            ' must both be found, or the call fails.
                            Dim oDocumentoRM As FunzioniDDTFornitore.TestataDDTFornitore = oPerifericheDocumento.RecuperaTestataDDTFornitore(PWDBA, oList.ChiaviOrigine)
                            If oDocumentoRM.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTFornitore_" & oList.ChiaviOrigine)

                            Dim oReason As FunzioniAnagrafiche.CausaleAcquisto = oPerifericheAnagrafiche.RecuperaCausaleAcquisto(PWDBA, oDocumentoRM.Causale)
                            If (If(oReason.Codice, "")).Trim() = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & oDocumentoRM.Causale)

                            ' Inspection applies only when the product's plan for this kind of
                            ' receipt is not NonIspezionareMai and the purchase reason is none of
                            ' the three excluded reason types.
                            If oQCParameters.ControlloQualita_RicezioneContoLavoro <> FunzioniControlloQualita.PianoIspezione.NonIspezionareMai AndAlso
                          oReason.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.CARICOVERIFICATODITERZI AndAlso
                          oReason.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.CARICO_DI_PRODUZIONE AndAlso
                          oReason.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.CARICO_DI_PRODUZIONE_LOTTO Then
                                Dim FreeCOQU As Boolean = False

                                ' The free pass result comes from CalcolaCOQUFreePassRiceMerce,
                                ' which is called for the first delivery note row key in the row's
                                ' origin key list. With no origin keys, FreeCOQU stays False and
                                ' the row gets 1.
                                If (If(oRow.ListaChiaviRigheOrigine, "")).Trim() <> "" Then
                                    Dim aChiaveRigheDDT() As String = oRow.ListaChiaviRigheOrigine.Split(New Char() {","c})
                                    For j As Integer = 0 To aChiaveRigheDDT.Length - 1
                                        Dim RigaDDT As FunzioniDDTFornitore.RigaDDT = oPerifericheDocumento.RecuperaRigaDDTFornitore(PWDBA, aChiaveRigheDDT(j), False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                                        FreeCOQU = oPerifericheDocumento.CalcolaCOQUFreePassRiceMerce(PWDBA, RigaDDT.TipoRiga, RigaDDT.TipoOrdine, oProduct, oDocumentoRM, oQCParameters)
                                        Exit For
                                    Next

                                End If
                                If FreeCOQU Then
                                    .QualityControl = 2
                                Else
                                    .QualityControl = 1
                                End If
                            Else
                                .QualityControl = 0
                            End If
                        Else
                            .QualityControl = -1
                        End If


                        Dim additionalBarcodeList As New List(Of AdditionalBarcode)
                        ' Extra barcodes are gathered only when MODALITASECOM parses as True. They
                        ' come from additional product parameters whose key begins with BARCODE
                        ' and whose value is not blank.
                        If PWParameters.ContainsKey("MODALITASECOM") AndAlso Boolean.Parse(PWParameters("MODALITASECOM")) Then
                            Dim par As AdditionalBarcode = Nothing
                            Dim listaParCodiceArticoloArt As ArrayList = FunzioniParametriAggiuntivi.RecuperaListaCampoValoreParametri(PWDBA,
                                                                                                        "an_prod_pa",
                                                                                                        FunzioniParametriAggiuntivi.keyType.codice,
                                                                                                        oRow.CodiceProdotto,
                                                                                                        True,
                                                                                                        0,
                                                                                                        "")
                            Dim codArticoFamigliaArt As Hashtable

                            For Each codArticoFamigliaArt In listaParCodiceArticoloArt
                                For Each par_famigliaArt As DictionaryEntry In codArticoFamigliaArt
                                    If (par_famigliaArt.Key.StartsWith("BARCODE") OrElse par_famigliaArt.Key.StartsWith("BARCODENUOVO")) AndAlso (par_famigliaArt.Value & "").trim() <> "" Then
                                        par.Barcode = par_famigliaArt.Value
                                        additionalBarcodeList.Add(par)
                                    End If

                                Next

                            Next

                        End If
                        .BarcodeList = additionalBarcodeList

                        .CompletedQuantity = oRow.QuantitaCompletata
                        .UnitOfMeasure = oRow.UM

                        .StocksList = New List(Of PickingList_Row_Stock)


                        ' Production picking lists with mandatory lots draw their stock from lot
                        ' withdrawals toward the production transit warehouse. Every other case
                        ' uses the bulk stock tables built from ProductList and ProductListWM.
                        If PickingListLotCodeMandatory AndAlso oList.Tipo = FunzioniMagazzino.TipoListaMovimentazione.PrelievoDiProduzione Then

                            Dim PFWarehouseCode As String = ""
                            ' The transit warehouse code must be set in the company parameters, or
                            ' the call fails here. Blank origin keys are dropped by
                            ' RemoveEmptyEntries, so an empty list of keys simply adds no stock.
                            If Login.ParametriAziendali.ContainsKey("MAGAZZINOTRANSITOPRODUZIONE") AndAlso (Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE") & "").Trim() <> "" Then
                                PFWarehouseCode = Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE")
                            Else
                                Throw New Exception("er_MAGAZZINOTRANSITOPRODUZIONE")
                            End If

                            Dim aListaChiaviDistinte() As String = oRow.ListaChiaviRigheOrigine.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                            For k As Integer = 0 To aListaChiaviDistinte.Length - 1
                                Dim KeyDistinta As String = aListaChiaviDistinte(k)

                                Dim oDistinta As FunzioniOrdiniProduzione.DistintaOrdine = FunzioniOrdiniProduzione.RecuperaDistinta(PWDBA, KeyDistinta)
                                If oDistinta.Chiave <= 0 Then Throw New Exception("er_RecuperaDistinta_" & KeyDistinta)

                                ' For each bill of materials key, this fetches the quality control
                                ' withdrawals destined to that order's bill in the transit
                                ' warehouse. Each withdrawal's lot header must exist, or the call
                                ' fails.
                                Dim oListaPrelievi As ArrayList = FunzioniControlloQualita.RecuperaPrelievi(PWDBA, FunzioniControlloQualita.TipoDestinazionePrelievo.DistintaOrdineProduzione, oDistinta.Chiave, PFWarehouseCode, 0)

                                For Each oPrelievo As FunzioniControlloQualita.Prelievo In oListaPrelievi
                                    Dim oTestataLotto As FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(PWDBA, oPrelievo.ChiaveTestataLotto)
                                    If oTestataLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLotto_Stock_" & oPrelievo.ChiaveTestataLotto)

                                    ' Fictitious lots are skipped unless IncludiLottiFittizi is
                                    ' set. This is the same rule the other stock branch applies
                                    ' when it fills lot fields.
                                    If (Not IncludiLottiFittizi) AndAlso
                                        oTestataLotto.TipoLotto = FunzioniControlloQualita.TipoLotto.Fittizio Then
                                        Continue For
                                    End If


                                    ' Stock is read for this one product in the list's origin
                                    ' warehouse, restricted to the withdrawal's lot. Each returned
                                    ' item becomes a stock entry carrying that lot's date and
                                    ' internal number.
                                    Dim oStockList As Hashtable = FunzioniMagazzino.RecuperaGiacenzeProdottoUbicazione(PWDBA, oRow.CodiceProdotto, oList.MagazzinoOrigine,
                                                                                                                       oTestataLotto.Chiave, 0, "", TelnoVan.TelnoVan.BooleanFilter.Indifferente, True, True, "")
                                    If oStockList Is Nothing Then Throw New Exception("ER_RecuperaGiacenzeProdottoUbicazione_" & ProductList)
                                    Dim oStockListItem As ArrayList = oStockList(oRow.CodiceProdotto)
                                    For Each oStockItem As FunzioniMagazzino.GiacenzaUbicazione In oStockListItem
                                        Dim oStock As New PickingList_Row_Stock
                                        With oStock
                                            .Key = oStockItem.Chiave
                                            .Quantity = oStockItem.Quantita
                                            .Site = oStockItem.Ubicazione
                                            .LotDate = oTestataLotto.DataLotto
                                            .LotNumber = oTestataLotto.LottoInterno
                                        End With
                                        oRows.StocksList.Add(oStock)
                                    Next

                                Next
                            Next

                        Else

                            ' Both bulk queries run again for every row, each over all products
                            ' collected earlier. Traced codes are sent with True and untraced
                            ' codes with False in the same argument position, and a Nothing result
                            ' from either query fails the call.
                            Dim HTSecondWarehouse As Hashtable = FunzioniMagazzino.RecuperaGiacenzeProdottoUbicazione(PWDBA, ProductList, "", 0, 0, "", TelnoVan.TelnoVan.BooleanFilter.Indifferente, True, True, "")
                            If HTSecondWarehouse Is Nothing Then Throw New Exception("ER_RecuperaGiacenzeProdottoUbicazione_" & ProductList)
                            Dim HTSecondWarehouseWM As Hashtable = FunzioniMagazzino.RecuperaGiacenzeProdottoUbicazione(PWDBA, ProductListWM, "", 0, 0, "", TelnoVan.TelnoVan.BooleanFilter.Indifferente, True, False, "")
                            If HTSecondWarehouseWM Is Nothing Then Throw New Exception("ER_RecuperaGiacenzeProdottoUbicazione_" & ProductListWM)

                            ' A product found in the traced table uses the branch below, which
                            ' fills lot details. Otherwise the untraced table is tried. If both
                            ' miss, only the forced quantity fallback can add a stock entry.
                            If HTSecondWarehouse.ContainsKey(oRow.CodiceProdotto) Then

                                Dim productStockItems As ArrayList = HTSecondWarehouse(oRow.CodiceProdotto)

                                If productStockItems Is Nothing Then Throw New Exception("er_RecuperaGiacenzeProdottoUbicazione_" & oRows.ProductCode)
                                For Each oItem As FunzioniMagazzino.GiacenzaUbicazione In productStockItems
                                    ' Only positive quantities in the row's own origin warehouse
                                    ' are kept. The site then passes according to UtilizzoUbiOri:
                                    ' Nessuno keeps every site, Escludi keeps sites not in
                                    ' ListaUbiOrigine, and Includi keeps only sites in it. For
                                    ' example, with "A1, B2" and Escludi, site B2 is dropped after
                                    ' trimming and C3 is kept.
                                    If oItem.Quantita > 0 Then
                                        If oItem.Magazzino = oRow.MagazzinoOrigine Then
                                            If oConfig.UtilizzoUbiOri = FunzioniMagazzino.UtilizzoListaUbicazione.Nessuno _
                                            OrElse (oConfig.UtilizzoUbiOri = FunzioniMagazzino.UtilizzoListaUbicazione.Escludi AndAlso Not oConfig.ListaUbiOrigine.Split(","c).Select(Function(u) u.Trim).Contains(oItem.Ubicazione)) _
                                            OrElse (oConfig.UtilizzoUbiOri = FunzioniMagazzino.UtilizzoListaUbicazione.Includi AndAlso oConfig.ListaUbiOrigine.Split(","c).Select(Function(u) u.Trim).Contains(oItem.Ubicazione)) Then

                                                Dim oStock As New PickingList_Row_Stock
                                                With oStock
                                                    .LotDate = Nothing
                                                    .LotNumber = ""
                                                    .Key = 0
                                                    ' Lot fields start empty, and they are filled only
                                                    ' when the stock item has a lot header and that lot
                                                    ' is either real or allowed by IncludiLottiFittizi.
                                                    ' A missing header still fails the call.
                                                    If oItem.ChiaveTestataLotto > 0 Then
                                                        Dim oTestataLotto As FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(PWDBA, oItem.ChiaveTestataLotto)
                                                        If oTestataLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLotto_Stock_" & oItem.ChiaveTestataLotto)

                                                        If (IncludiLottiFittizi) OrElse
                                                            oTestataLotto.TipoLotto <> FunzioniControlloQualita.TipoLotto.Fittizio Then

                                                            ' When the lot date is not a valid date, the fixed
                                                            ' value 20000101 is stored instead, so LotDate is
                                                            ' never left empty for a kept lot.
                                                            If Utility.IsDate(oTestataLotto.DataLotto) Then
                                                                .LotDate = oTestataLotto.DataLotto
                                                            Else
                                                                .LotDate = 20000101
                                                            End If
                                                            .LotNumber = oTestataLotto.LottoInterno
                                                        End If

                                                    End If
                                                    .Key = oItem.Chiave
                                                    .Quantity = oItem.Quantita
                                                    .Site = oItem.Ubicazione
                                                    oRows.StocksList.Add(oStock)
                                                End With
                                            End If
                                        End If
                                    End If
                                Next

                            ElseIf HTSecondWarehouseWM.ContainsKey(oRow.CodiceProdotto) Then

                                Dim productStockItemsWM As ArrayList = HTSecondWarehouseWM(oRow.CodiceProdotto)

                                If productStockItemsWM Is Nothing Then Throw New Exception("er_RecuperaGiacenzeProdottoUbicazione_" & oRows.ProductCode)
                                ' Untraced stock follows the same quantity, warehouse and site
                                ' rules as the traced branch. It never carries lot data, and its
                                ' key is the stock item key.
                                For Each oItemWM As FunzioniMagazzino.GiacenzaUbicazione In productStockItemsWM
                                    If oItemWM.Quantita > 0 Then
                                        If oItemWM.Magazzino = oRow.MagazzinoOrigine Then
                                            If oConfig.UtilizzoUbiOri = FunzioniMagazzino.UtilizzoListaUbicazione.Nessuno _
                  OrElse (oConfig.UtilizzoUbiOri = FunzioniMagazzino.UtilizzoListaUbicazione.Escludi AndAlso Not oConfig.ListaUbiOrigine.Split(","c).Select(Function(u) u.Trim).Contains(oItemWM.Ubicazione)) _
                  OrElse (oConfig.UtilizzoUbiOri = FunzioniMagazzino.UtilizzoListaUbicazione.Includi AndAlso oConfig.ListaUbiOrigine.Split(","c).Select(Function(u) u.Trim).Contains(oItemWM.Ubicazione)) Then

                                                Dim oStockWM As New PickingList_Row_Stock
                                                With oStockWM
                                                    .LotDate = Nothing
                                                    .LotNumber = ""
                                                    .Key = oItemWM.Chiave
                                                    .Quantity = oItemWM.Quantita
                                                    .Site = oItemWM.Ubicazione
                                                    oRows.StocksList.Add(oStockWM)
                                                End With
                                            End If
                                        End If
                                    End If
                                Next

                            Else

                                ' The fallback applies only when
                                ' FORZACONTROLLOGIACENZENOUBICAZIONI parses as True, the
                                ' configuration's origin warehouse does not manage sites, and the
                                ' product is untraced. If so, a single entry is added with the
                                ' warehouse total quantity, an empty site and key 0.
                                If PWParameters.ContainsKey("FORZACONTROLLOGIACENZENOUBICAZIONI") AndAlso
              Boolean.Parse(PWParameters("FORZACONTROLLOGIACENZENOUBICAZIONI")) AndAlso
              Not oWarehouse.Ubicazioni Then
                                    ' The comma wrapping here makes the test match whole codes
                                    ' only, in the same way as when the lists were built.
                                    If ("," & ProductListWM & ",").Contains(("," & oRow.CodiceProdotto & ",")) Then
                                        Dim oGiacenza As FunzioniMagazzino.GiacenzaProdottoAMagazzino = FunzioniMagazzino.RecuperaGiacenzaProdotto(PWDBA, oWarehouse.Codice, oRow.CodiceProdotto, Nothing, Nothing, Nothing, False)
                                        If (If(oGiacenza.Prodotto, "")).Trim() <> "" Then


                                            Dim oStock As New PickingList_Row_Stock
                                            With oStock
                                                .LotDate = Nothing
                                                .LotNumber = ""
                                                .Key = 0
                                                .Quantity = oGiacenza.Quantita
                                                .Site = ""
                                                oRows.StocksList.Add(oStock)
                                            End With

                                        End If


                                    End If

                                End If


                            End If

                        End If

                        .WithdrawalsList = New List(Of PickingList_Row_Withdrawal)

                        ' Withdrawals already recorded are fetched by the row key, ordered by
                        ' CHIAVE. A Nothing result fails the call, while an empty list just leaves
                        ' WithdrawalsList empty.
                        Dim rowList2 As ArrayList = FunzioniMagazzino.RecuperaPrelieviListaMovimentazione(PWDBA, .Key, "CHIAVE")
                        If rowList2 Is Nothing Then Throw New Exception("er_RecuperaRigheListaMovimentazione_" & .Key)
                        For Each oRow2 As FunzioniMagazzino.PrelievoListaMovimentazione In rowList2
                            Dim oRows2 As New PickingList_Row_Withdrawal
                            With oRows2
                                .Key = oRow2.Chiave
                                .WDate = oRow2.Data
                                .Quantity = oRow2.Quantita
                                .OriginSite = oRow2.UbicazioneOrigine
                                .DestinationSite = oRow2.UbicazioneDestinazione
                                .SerialLabelNumber = oRow2.SerialeEtichetta
                                .SerialCodeNumber = oRow2.CodiceSerialeProdotto
                                .UMWeight = oRow2.UMPeso
                                .Weight = oRow2.Peso
                                .Pallet = oRow2.NumeroPallet
                                .Parcels = oRow2.NumeroCollo
                                .PalletCode = oRow2.CodicePallet
                                .BoxCode = oRow2.CodiceBox

                                If oRow2.ChiaveTestataLotto > 0 Then ' nuovo gestione lotti

                                    Dim oTestataLotto As FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(PWDBA, oRow2.ChiaveTestataLotto)
                                    If oTestataLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLotto_Withdrawal_" & oRow2.ChiaveTestataLotto)

                                    .LotNumber = oTestataLotto.LottoInterno

                                Else
                                    ' Without a lot header, the lot number is a string of zeros
                                    ' LunghezzaNumeroLotto long. For example, a length of 6 gives
                                    ' "000000".
                                    .LotNumber = "".PadLeft(LunghezzaNumeroLotto, "0"c)

                                End If
                                ' A complaint linked to the withdrawal must exist, or the call
                                ' fails. Its number is shown as the complaint code, and a key of
                                ' zero or less leaves ComplaintCode unset.
                                If oRow2.ChiaveReclamo > 0 Then

                                    Dim oFunzioniReclami As New FunzioniReclami(Login, Nothing)
                                    Dim oComplaint As FunzioniReclami.Reclamo = oFunzioniReclami.RecuperaReclamo(PWDBA, oRow2.ChiaveReclamo)
                                    If oComplaint.Chiave <= 0 Then Throw New Exception("er_RecuperaReclamo_" & oRow2.Chiave)

                                    .ComplaintCode = oComplaint.NumeroReclamo
                                End If
                            End With
                            oRows.WithdrawalsList.Add(oRows2)
                        Next

                    End With
                    ' The number of lists derived from this list is fetched once per row. It is
                    ' always stored on the picking list header, not on the row, so the last fetch
                    ' is the one that remains.
                    Dim derivedList As ArrayList = FunzioniMagazzino.RecuperaListeDerivate(PWDBA, oList.Chiave)
                    If derivedList Is Nothing Then Throw New Exception("er_RecuperaListeDerivate" & oList.Chiave)

                    .ChildList = derivedList.Count

                    .RowsList.Add(oRows)
                Next
            End With

            ' The connections are closed on success before the result is assigned. Finally checks
            ' State, so it closes only a connection that is still open after an exception.
            PWDBA.Close()
            PWDB.Close()

            GetPickingListDetails = oPickingList

        Catch ex As Exception
            ' Every exception is logged under WebService and reported to the caller only as a
            ' Nothing result.
            Utility.LogRecord(ex, "WebService")
            GetPickingListDetails = Nothing
        Finally
            If PWDBA.State <> ConnectionState.Closed Then PWDBA.Close()
            If PWDB.State <> ConnectionState.Closed Then PWDB.Close()
        End Try
    End Function


End Class
