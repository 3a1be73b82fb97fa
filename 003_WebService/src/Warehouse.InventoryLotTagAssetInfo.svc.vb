' Implements the IWarehouse service operations that check inventories, resolve lot numbers, list
' label print configurations, read an entity's business name and describe an asset's stock. Every
' method opens its own ODBC connection from a Login connection string and reads data through the
' PWKernel helper modules. Failures are thrown internally as coded messages, logged with
' Utility.LogRecord and returned as a fallback value instead of reaching the caller. A Finally
' block closes the connection whenever its State is not 0 (ConnectionState.Closed), so every exit
' path releases it. The methods do not call one another and can be used in any order.
Imports System.ServiceModel
Imports System.Web
Imports System.IO

Partial Public Class Warehouse
    Implements TelnoVanWS.Warehouse.IWarehouse

    ''' <summary>
    ''' Returns True only if the inventory is found, its state is not 0, the warehouse code resolves
    ''' and the resolved code is in the inventory's ListaMagazzini; any failed check throws, is
    ''' logged and becomes False.
    ''' </summary>
    Public Function CheckInventoryData(ByVal InventoryKey As Integer, ByVal WarehouseCode As String) As Boolean Implements TelnoVanWS.Warehouse.IWarehouse.CheckInventoryData
        Dim dbAzienda As New Odbc.OdbcConnection
        Try
            dbAzienda.ConnectionString = Login.DBAziendaString
            dbAzienda.Open()
            Dim struttInventario As PWKernel.FunzioniMagazzino.Inventario = FunzioniMagazzino.RecuperaInventario(dbAzienda, InventoryKey)
            ' A key of zero or less means no inventory was found for InventoryKey.
            If struttInventario.Chiave <= 0 Then Throw New Exception("er_RecuperaInventario_" & InventoryKey)
            ' An inventory whose StatoInventario is 0 is rejected; the message labels it closed.
            If struttInventario.StatoInventario = 0 Then Throw New Exception("er_Inventario_Chiuso_" & struttInventario.Chiave)
            Dim struttMagazzino As PWKernel.FunzioniMagazzino.Magazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(dbAzienda, WarehouseCode)
            ' A null Codice is treated as empty, so an unknown warehouse fails here rather than
            ' with a NullReferenceException below.
            If If(struttMagazzino.Codice Is Nothing, "", struttMagazzino.Codice).Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" & WarehouseCode)
            ' Membership is tested with the code read from the database, not the raw WarehouseCode
            ' argument.
            If Not struttInventario.ListaMagazzini.Contains(struttMagazzino.Codice) Then Throw New Exception("er_Magazzino_non_valido")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return False
        Finally
            ' Non-zero state means the connection is not Closed, so it is closed here on both the
            ' success and the failure path.
            If dbAzienda.State <> 0 Then dbAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Maps an external lot number to its internal lot for a product and entity; returns "" when no
    ''' lot row matches and "er" on any failure.
    ''' </summary>
    Public Function GetInternalLot(ByVal ExtLotNumber As String, ByVal ProductCode As String, ByVal EntityCode As String) As String Implements TelnoVanWS.Warehouse.IWarehouse.GetInternalLot
        Dim dbAzienda As New Odbc.OdbcConnection
        Try
            dbAzienda.ConnectionString = Login.DBAziendaString
            dbAzienda.Open()
            Dim internalLot As String = ""
            Dim struttProdotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(dbAzienda, ProductCode)
            ' If ProductCode is not a product code, a second lookup through barcode fields is
            ' tried, but only when the GestioneMagazzino parameter MODALITASECOM is true.
            If If(struttProdotto.Codice Is Nothing, "", struttProdotto.Codice).Trim = "" Then
                Dim DizionarioParametriWebService As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "")
                ' Boolean.Parse throws on text other than True/False, which ends in the Catch and
                ' returns "er".
                If DizionarioParametriWebService.ContainsKey("MODALITASECOM") AndAlso Boolean.Parse(DizionarioParametriWebService("MODALITASECOM")) Then
                    Dim listaParAgg As ArrayList = FunzioniParametriAggiuntivi.RecuperaListaConfigurazioneParametriAggDiTabella(dbAzienda, "an_prod_pa", True)
                    If listaParAgg.Count <= 0 Then Throw New Exception("er_RecuperaListaConfigurazioneParametriAggDiTabella an_prod_pa")
                    Dim allCode As String = ""
                    ' Scans the additional-parameter fields of an_prod_pa whose name starts with
                    ' BARCODE, looking up ProductCode in each; the first non-empty value wins.
                    ' Example: BARCODE1 gives "" and BARCODE2 gives "X1", so allCode is "X1". If
                    ' every field is empty, the product lookup below fails and throws.
                    For Each configParam As PWKernel.FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg In listaParAgg
                        If configParam.Campo.StartsWith("BARCODE") = True Then
                            allCode = Utility.GetCodeValue(dbAzienda, configParam.NomeTabella, ProductCode.Trim, configParam.Campo, "CODICE")
                            If If(allCode Is Nothing, "", allCode).Trim = "" Then Continue For
                            Exit For
                        End If
                    Next
                    struttProdotto = FunzioniProdotti.PrelevaProdotto(dbAzienda, If(allCode Is Nothing, "", allCode).Trim)
                    If If(struttProdotto.Codice Is Nothing, "", struttProdotto.Codice).Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & allCode)
                Else
                    Throw New Exception("er_PrelevaProdotto_" & ProductCode)
                End If

            End If
            ' Lot rows must belong to no company or the current Login.Azienda and have an empty
            ' STATO; product, external lot and entity are trimmed and passed through
            ' ValidateString.
            Dim myQuery As String = "SELECT LOTTOINTERNO FROM dt_lotti_head WHERE"
            myQuery &= " (DITTA Is NULL Or DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            myQuery &= " AND CODICEPRODOTTO='" & Utility.ValidateString(If(struttProdotto.Codice Is Nothing, "", struttProdotto.Codice).Trim) & "'"
            myQuery &= " AND LOTTOESTERNO='" & Utility.ValidateString(If(ExtLotNumber Is Nothing, "", ExtLotNumber).Trim) & "'"
            myQuery &= " AND CODICEELEMENTO='" & Utility.ValidateString(If(EntityCode Is Nothing, "", EntityCode).Trim) & "'"
            Dim myCmd As New Odbc.OdbcCommand(myQuery, dbAzienda)
            Dim dbRead As Odbc.OdbcDataReader = myCmd.ExecuteReader
            ' If several rows match, the last one read overwrites the earlier ones.
            Do While dbRead.Read()
                internalLot = (dbRead("LOTTOINTERNO") & "").trim
            Loop
            dbRead.Close()
            dbAzienda.Close()
            Return internalLot
        Catch ex As Exception
            ' The log entry carries ExtLotNumber rather than "WebService", so failures can be
            ' traced to the lot requested.
            Utility.LogRecord(ex, ExtLotNumber)
            dbAzienda.Close()
            Return "er"
        Finally
            If dbAzienda.State <> 0 Then dbAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the label print configurations; with a blank ProductCode the TagType argument is used
    ''' with an empty code, otherwise the type is chosen from the product's asset data and TagType
    ''' is ignored.
    ''' </summary>
    Public Function GetTagFormatList(ByVal ProductCode As String, ByVal TagType As PWKernel.FunzioniStampe.Tipologia) As List(Of TelnoVanWS.Warehouse.TagConfiguration) Implements TelnoVanWS.Warehouse.IWarehouse.GetTagFormatList
        Dim dbAzienda As New Odbc.OdbcConnection
        Dim TagConfiguration As New List(Of TelnoVanWS.Warehouse.TagConfiguration)
        Try
            dbAzienda.ConnectionString = Login.DBAziendaString
            dbAzienda.Open()
            Dim CfgList As ArrayList = Nothing
            Dim LocalTagType As PWKernel.FunzioniStampe.Tipologia = TagType
            Dim Code As String = ""

            If If(ProductCode Is Nothing, "", ProductCode).Trim <> "" Then
                Dim Prod As New PWKernel.FunzioniProdotti.Prodotto
                Dim UsaDitta As Boolean = True
                'Leggo i parametri aggiuntivi
                Dim ParAggCespiti As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti", "")
                ' USADITTA defaults to True and is parsed only when the GestioneCespiti parameter
                ' is present and non-empty; a non-boolean value throws.
                If ParAggCespiti.ContainsKey("USADITTA") AndAlso ParAggCespiti("USADITTA") <> "" Then UsaDitta = Boolean.Parse(ParAggCespiti("USADITTA"))
                ' For group "CORO" the code is left-padded with zeros to 23 characters, e.g. "123"
                ' becomes 20 zeros followed by "123"; the padded value is also what each result's
                ' ProductCode carries.
                If Login.GruppoAzienda = "CORO" Then ProductCode = ProductCode.PadLeft(23, "0"c)
                Prod = FunzioniProdotti.PrelevaProdotto(dbAzienda, ProductCode)
                If If(Prod.Codice Is Nothing, "", Prod.Codice).Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & ProductCode)
                ' An asset product with an asset record uses the asset's product code and type
                ' ASS_DICH_VENDITA; any other product uses its own code and type NESSUNO.
                If Prod.Cespite Then
                    Dim strutturaCespiti As PWKernel.FunzioniCespiti.Cespite = FunzioniCespiti.PrelevaCespite(dbAzienda, Prod.Codice, UsaDitta)
                    If If(strutturaCespiti.CodiceProdotto Is Nothing, "", strutturaCespiti.CodiceProdotto).Trim <> "" Then
                        Code = strutturaCespiti.CodiceProdotto
                        LocalTagType = PWKernel.FunzioniStampe.Tipologia.ASS_DICH_VENDITA
                    Else
                        Code = Prod.Codice
                        LocalTagType = PWKernel.FunzioniStampe.Tipologia.NESSUNO
                    End If
                Else
                    Code = Prod.Codice
                    LocalTagType = PWKernel.FunzioniStampe.Tipologia.NESSUNO
                End If
            End If

            ' Configurations are filtered by the chosen type, the code and Login.Utente; a Nothing
            ' result is treated as a failure.
            CfgList = FunzioniStampe.RecuperaConfigurazioni(dbAzienda, LocalTagType, "", Code, 0, "", Login.Utente)
            If CfgList Is Nothing Then Throw New Exception("er_RecuperaConfigurazioni_" & CInt(LocalTagType) & "_" & Code & "_" & Login.Utente)
            If CfgList IsNot Nothing Then
                For Each CfgItm As PWKernel.FunzioniStampe.ConfigurazioneStampa In CfgList
                    Dim TagConfig As New TelnoVanWS.Warehouse.TagConfiguration
                    TagConfig.Key = CfgItm.Chiave
                    ' Each entry echoes the requested (possibly padded) ProductCode, not the
                    ' resolved Code.
                    TagConfig.ProductCode = ProductCode
                    TagConfig.Format = CfgItm.Formato
                    TagConfig.Printer = CfgItm.Stampante
                    TagConfig.RequireEntity = CfgItm.RichiediElemento
                    TagConfiguration.Add(TagConfig)
                Next
            End If
            dbAzienda.Close()
            Return TagConfiguration
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            ' On failure the list is returned as far as it was filled, which is empty unless the
            ' failure happened while copying entries.
            Return TagConfiguration
        Finally
            If dbAzienda.State <> 0 Then dbAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the RagioneSociale of the entity, or "" if the lookup throws; this method opens
    ''' Login.DBString rather than the company database string used elsewhere.
    ''' </summary>
    Public Function GetEntityBusinessName(ByVal EntityCode As String) As String Implements TelnoVanWS.Warehouse.IWarehouse.GetEntityBusinessName
        Dim dbAzienda As New Odbc.OdbcConnection
        Dim Businessname As String = ""
        Try
            dbAzienda.ConnectionString = Login.DBString
            dbAzienda.Open()
            Dim funzioni As New PWKernel.FunzioniElementi(Login)
            ' The lookup goes through a FunzioniElementi built from Login, with address mode
            ' Nessuno and all optional flags False.
            Businessname = funzioni.PrelevaAnagraficaElementi(EntityCode, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Nessuno, False, False, False, False, False).RagioneSociale
            Return Businessname
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return Businessname
        Finally
            If dbAzienda.State <> 0 Then dbAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Assembles an AssetInfo from the product, its asset record, the assigned employee, the lot
    ''' (for lot-traced products), the first stocked warehouse and, where enabled, the first stock
    ''' location. Checks that a user can act on set ErrorMessage to a localized text before
    ''' throwing; other failures get a generic message in the Catch.
    ''' </summary>
    Public Function GetAssetInfo(ByVal AssetCode As String, ByVal AssetLot As String) As TelnoVanWS.GetResult(Of TelnoVanWS.Warehouse.AssetInfo) Implements TelnoVanWS.Warehouse.IWarehouse.GetAssetInfo
        Dim dbAzienda As New Odbc.OdbcConnection
        Dim struttura As New TelnoVanWS.Warehouse.AssetInfo
        Dim ResStatus As Net.HttpStatusCode = Net.HttpStatusCode.OK
        Dim ErrorMessage As String = ""
        Try
            dbAzienda.ConnectionString = Login.DBAziendaString
            dbAzienda.Open()
            Dim struttLotto As New PWKernel.FunzioniControlloQualita.TestataLotto
            Dim struttHr As New PWKernel.FunzioniHR.DatiHrDipendente
            Dim strutturaMagazzino As New PWKernel.FunzioniMagazzino.Magazzino
            Dim struttUbicazione As New PWKernel.FunzioniMagazzino.Ubicazione
            Dim okUbicazione As Boolean = False
            'Prelevo i dati dell'articolo
            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(dbAzienda, AssetCode)
            If If(Prodotto.Codice Is Nothing, "", Prodotto.Codice).Trim = "" Then
                ' Language lookups fall back to the key itself when no translation exists.
                ErrorMessage = If(Language.ContainsKey("at_prodottononpresente"), Language("at_prodottononpresente"), "at_prodottononpresente")
                Throw New Exception("er_PrelevaProdotto_" & AssetCode)
            End If
            'Prelevo i dati del cespite
            Dim strutturaCespiti As PWKernel.FunzioniCespiti.Cespite = FunzioniCespiti.PrelevaCespite(dbAzienda, AssetCode, True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.NecessitaLeggenda)
            If If(strutturaCespiti.CodiceProdotto Is Nothing, "", strutturaCespiti.CodiceProdotto).Trim = "" Then
                ErrorMessage = If(Language.ContainsKey("at_prodottononcespite"), Language("at_prodottononcespite"), "at_prodottononcespite")
                Throw New Exception("er_PrelevaCespite_" & AssetCode)
            End If

            Dim structParamQualita As PWKernel.FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(dbAzienda, Prodotto.Codice)
            'Prelevo l'operatore del cespite
            If If(strutturaCespiti.DipendenteAssegnato Is Nothing, "", strutturaCespiti.DipendenteAssegnato).Trim <> "" Then
                Dim funzioniHr As New PWKernel.FunzioniHR(Login)
                ' An assigned employee that cannot be resolved throws without setting
                ' ErrorMessage, so the caller sees the generic processing error.
                struttHr = funzioniHr.PrelevaAnagraficaDatiHR(dbAzienda, strutturaCespiti.DipendenteAssegnato)
                If If(struttHr.Codice Is Nothing, "", struttHr.Codice).Trim = "" Then Throw New Exception("er_PrelevaAnagraficaDatiHR_" & strutturaCespiti.DipendenteAssegnato)
            End If

            struttura.ProductCode = strutturaCespiti.CodiceProdotto
            struttura.OperationType = TelnoVanWS.Warehouse.OperationType.Scarico
            ' Employee becomes "code - name surname" when an employee was resolved, otherwise "".
            struttura.Employee = If(If(struttHr.Codice Is Nothing, "", struttHr.Codice).Trim <> "", struttHr.Codice & " - " & struttHr.Nome & " " & struttHr.Cognome, "")
            struttura.LotNumber = ""
            struttura.Site = ""

            'Se il prodotto è tracciato a lotto
            If structParamQualita.Chiave > 0 AndAlso structParamQualita.Tracciabilita = True Then
                'Verifico se il lotto inserito si riferisce ad un lotto interno
                If If(AssetLot Is Nothing, "", AssetLot).Trim = "" Then
                    ' Lot-traced products cannot be described without a lot, so a blank AssetLot
                    ' is reported with the lot-required message.
                    ErrorMessage = If(Language.ContainsKey("at_lottorichiesto"), Language("at_lottorichiesto"), "at_lottorichiesto")
                    Throw New Exception("at_LottoRichiesto")
                End If
                ' AssetLot is first tried as an internal lot; if that fails it is searched as an
                ' external lot of the same product, excluding TIPOLOTTO 'X', with values matched
                ' using MatchType.EsattoConMinuscoleMaiuscolo.
                struttLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoInterno(dbAzienda, AssetLot.Trim, Prodotto.Codice)
                If struttLotto.Chiave <= 0 Then
                    Dim myQuery As String = "SELECT CHIAVE FROM dt_lotti_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
                    myQuery &= " AND CODICEPRODOTTO='" & Utility.ValidateString(If(Prodotto.Codice, ""), TelnoVan.TelnoVan.MatchType.EsattoConMinuscoleMaiuscolo) & "'"
                    myQuery &= " AND TIPOLOTTO<>'X'"
                    myQuery &= " AND LOTTOESTERNO='" & Utility.ValidateString(If(AssetLot.Trim, ""), TelnoVan.TelnoVan.MatchType.EsattoConMinuscoleMaiuscolo) & "'"
                    Dim myCmd As New Odbc.OdbcCommand(myQuery, dbAzienda)
                    Dim adapter As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(myCmd)
                    Dim ds As New DataTable
                    adapter.Fill(ds)
                    For Each row In ds.Rows
                        ' Each matching row reloads the lot header, so with several matches the
                        ' last row's lot is kept.
                        struttLotto = FunzioniControlloQualita.RecuperaTestataLotto(dbAzienda, CInt(row("CHIAVE")))
                    Next
                End If
                If struttLotto.Chiave <= 0 Then
                    ErrorMessage = If(Language.ContainsKey("at_lottononvalido"), Language("at_lottononvalido"), "at_lottononvalido")
                    Throw New Exception("er_RecuperaTestataLottoInterno_Esterno_" & AssetLot)
                End If
                ' LotNumber always reports the internal lot, even when the caller supplied an
                ' external one.
                struttura.LotNumber = If(struttLotto.LottoInterno, "").Trim
                'Recupero la giacenza del lotto
                Dim giacenze As ArrayList = FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLotto(dbAzienda, struttLotto.Chiave)
                If giacenze Is Nothing Then Throw New Exception("er_RecuperaGiacenzeLottoDaChiaveTestataLotto_" & struttLotto.Chiave)
                If giacenze.Count <= 0 Then Throw New Exception("er_GiacenzaLottoNonTrovata_" & struttLotto.Chiave)
                ' Only the first stock row is used: its warehouse and available quantity are
                ' copied, then the loop exits.
                For Each GiacenzaLotto As PWKernel.FunzioniControlloQualita.GiacenzaLotto In giacenze
                    strutturaMagazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(dbAzienda, GiacenzaLotto.Magazzino)
                    If If(strutturaMagazzino.Codice Is Nothing, "", strutturaMagazzino.Codice).Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" & GiacenzaLotto.Magazzino)
                    struttura.Warehouse = strutturaMagazzino.Codice & " - " & strutturaMagazzino.Descrizione
                    struttura.Quantity = GiacenzaLotto.QuantitaDisponibile
                    Exit For
                Next
            Else
                struttura.LotNumber = ""
                ' Without lot tracing the product's stock across warehouses is read; an empty list
                ' leaves Warehouse and Quantity unset and strutturaMagazzino empty, which skips
                ' the location step below.
                Dim giacenze As ArrayList = FunzioniMagazzino.RecuperaGiacenzeProdotto(dbAzienda, strutturaCespiti.CodiceProdotto, "")
                If giacenze Is Nothing Then Throw New Exception("er_RecuperaGiacenzeProdotto_" & strutturaCespiti.CodiceProdotto)
                For Each GiacenzaProdotto As PWKernel.FunzioniMagazzino.GiacenzaProdottoAMagazzino In giacenze
                    strutturaMagazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(dbAzienda, GiacenzaProdotto.Magazzino)
                    If If(strutturaMagazzino.Codice Is Nothing, "", strutturaMagazzino.Codice).Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" & GiacenzaProdotto.Magazzino)
                    struttura.Warehouse = strutturaMagazzino.Codice & " - " & strutturaMagazzino.Descrizione
                    struttura.Quantity = GiacenzaProdotto.Quantita
                    Exit For
                Next
            End If
            'Recupero l'ubicazione
            If If(strutturaMagazzino.Codice Is Nothing, "", strutturaMagazzino.Codice).Trim <> "" Then
                If strutturaMagazzino.Ubicazioni = True Then
                    ' For untraced products struttLotto is still a new TestataLotto, so its
                    ' default Chiave is passed as the lot key.
                    Dim hashGiacenzeProdUbic As Hashtable = FunzioniMagazzino.RecuperaGiacenzeProdottoUbicazione(dbAzienda, Prodotto.Codice, strutturaMagazzino.Codice, struttLotto.Chiave)
                    If hashGiacenzeProdUbic Is Nothing Then Throw New Exception("er_RecuperaGiacenzeProdottoUbicazione_" & Prodotto.Codice & "_" & strutturaMagazzino.Codice & "_" & struttLotto.Chiave)
                    If hashGiacenzeProdUbic.Count <= 0 Then Throw New Exception("er_GiacenzaUbiNonTrovata_" & Prodotto.Codice & "_" & strutturaMagazzino.Codice & "_" & struttLotto.Chiave)

                    ' Only the entry keyed by the product code is used, and okUbicazione stops
                    ' after its first location. Example: 10 units in the warehouse, 4 of them at
                    ' the first location, gives Quantity 4 and that location as Site.
                    For Each dictionaryEntry As Collections.DictionaryEntry In hashGiacenzeProdUbic
                        If dictionaryEntry.Key <> Prodotto.Codice Then Continue For
                        If okUbicazione = True Then Continue For
                        For Each GiacenzaUbicazione As PWKernel.FunzioniMagazzino.GiacenzaUbicazione In dictionaryEntry.Value
                            struttUbicazione = FunzioniMagazzino.RecuperaUbicazione(dbAzienda, GiacenzaUbicazione.Ubicazione)
                            If If(struttUbicazione.Codice Is Nothing, "", struttUbicazione.Codice).Trim = "" Then Throw New Exception("er_RecuperaUbicazione_" & GiacenzaUbicazione.Ubicazione)
                            struttura.Quantity = GiacenzaUbicazione.Quantita
                            struttura.Site = struttUbicazione.Codice & " - " & struttUbicazione.Descrizione
                            okUbicazione = True
                            Exit For
                        Next
                    Next
                End If
            End If
            ' The OK status is set on ctx only on this success path; the error path returns
            ' without touching it.
            ctx.OutgoingResponse.StatusCode = Net.HttpStatusCode.OK
            Return New TelnoVanWS.GetResult(Of TelnoVanWS.Warehouse.AssetInfo)(struttura, "")
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            If If(ErrorMessage Is Nothing, "", ErrorMessage).Trim = "" Then
                ErrorMessage = If(Language.ContainsKey("at_erroreduranteelaborazione"), Language("at_erroreduranteelaborazione"), "at_erroreduranteelaborazione")
            End If
            ' The error result carries a new empty AssetInfo, so fields filled before the failure
            ' are discarded.
            Return New TelnoVanWS.GetResult(Of TelnoVanWS.Warehouse.AssetInfo)(New TelnoVanWS.Warehouse.AssetInfo, ErrorMessage)
        Finally
            If dbAzienda.State <> 0 Then dbAzienda.Close()
        End Try
    End Function

End Class
