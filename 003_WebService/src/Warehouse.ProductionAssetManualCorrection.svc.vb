' Records two kinds of manual stock correction through the warehouse web service.
' ProductionManualCorrection books a component against a production order; AssetManualCorrection
' moves an asset product out of a virtual stock area into a physical warehouse. Both methods open
' two ODBC connections to the same company database. One connection serves plain lookups, and
' every write goes through a single transaction on the other. The transaction is committed only
' after every step has succeeded and is rolled back in the catch block. Validation failures set a
' message taken from the language dictionary, or the bare key, and then throw an exception whose
' text carries the failing values for the log.
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports System.Web
Imports System.IO
Imports Newtonsoft.Json

Imports System.Data.Odbc
Imports PWKernel

' NOTE: You can use the "Rename" command on the "Refactor" menu to change the class name "Warehouse" in code, svc and config file together.
' NOTE: In order to launch WCF Test Client for testing this service, please select Warehouse.svc or Warehouse.svc.vb at the Solution Explorer and start debugging.
Partial Public Class Warehouse

    ''' <summary>
    ''' produzione
    ''' </summary>
    Function ProductionManualCorrection(ProductionCorrection As TelnoVanWS.Warehouse.ProductionOrderCorrectionItem) As TelnoVanWS.Warehouse.Result Implements TelnoVanWS.Warehouse.IWarehouse.ProductionManualCorrection
        Dim Result As New TelnoVanWS.Warehouse.Result

        Result = Nothing
        Dim Lingua As New Dictionary(Of String, String)
        ' DbAzienda handles reads outside the transaction, and DbAziendaT carries Trans for every
        ' write in this method, so a rollback only undoes work done through DbAziendaT.
        Dim DbAzienda As New Odbc.OdbcConnection
        Dim DbAziendaT As New Odbc.OdbcConnection
        Dim Trans As OdbcTransaction = Nothing

        Try
            DbAzienda.ConnectionString = Login.DBAziendaString
            DbAzienda.Open()

            DbAziendaT.ConnectionString = Login.DBAziendaString
            DbAziendaT.Open()

            ' The transaction has to exist before any helper call below that receives Trans, and
            ' it stays open until the commit or the rollback.
            Trans = DbAziendaT.BeginTransaction

            Dim FunzioniOrdiniProduzione As FunzioniOrdiniProduzione = New FunzioniOrdiniProduzione(Login)
            Dim Query As String = ""
            Dim Comando As OdbcCommand = Nothing
            Dim Risultati As OdbcDataAdapter = Nothing
            Dim Tabella As DataTable = Nothing
            Dim Riga As DataRow = Nothing

            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)

            ' The dictionary is chosen from the trimmed Language request header, with a missing
            ' header treated as empty. Messages are then looked up by key in the GestioneMagazzino
            ' application dictionary under RootPath.
            Lingua = Utility.GetDictionary((If(ctx.IncomingRequest.Headers("Language"), "")).Trim(), $"{Login.RootPath}\PWNET\Applications\GestioneMagazzino\Dictionary", "application")
            ' With an empty dictionary, every ContainsKey check below fails and the raw key itself
            ' becomes the message.
            If Lingua Is Nothing Then Lingua = New Dictionary(Of String, String)


            'riferimento ordine di produzione
            Dim OrdineProduzione As FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzioneDaNumeroOrdine(DbAzienda, ProductionCorrection.OrderNumber, False)
            ' Lookups here signal "not found" with a key of zero or less rather than with Nothing,
            ' so every retrieved record is checked on its Chiave or Codice.
            If OrdineProduzione.Chiave <= 0 Then
                Result.StrError = If(Lingua.ContainsKey("er_numeroordine"), Lingua("er_numeroordine"), "er_numeroordine")
                Throw New Exception($"er_RecuperaRigaOrdineProduzione_{ProductionCorrection.OrderNumber}")
            End If

            'prodotto
            Dim Prodotto As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DbAzienda, ProductionCorrection.ProductCode, False, False)
            If (If(Prodotto.Codice, "")).Trim = "" Then
                Result.StrError = If(Lingua.ContainsKey("er_codiceprodotto"), Lingua("er_codiceprodotto"), "er_codiceprodotto")
                Throw New Exception($"er_PrelevaProdotto_{ProductionCorrection.ProductCode}")
            End If

            'recupero distinta per prodotti senza varianti
            Dim DistinteOrdine As ArrayList = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(DbAzienda, OrdineProduzione.Chiave, Prodotto.Codice)
            ' Nothing and an empty list are handled apart: Nothing is a lookup failure with no
            ' user message, while an empty list means the product is not a component of this
            ' order's bill of materials.
            If DistinteOrdine Is Nothing Then Throw New Exception($"er_RecuperaDistinteOrdine_{OrdineProduzione.Chiave}_{Prodotto.Codice}")

            If DistinteOrdine.Count <= 0 Then
                Result.StrError = If(Lingua.ContainsKey("er_componenetenonindistinta"), Lingua("er_componenetenonindistinta"), "er_componenetenonindistinta")
                Throw New Exception($"er_podottononindistinta_{OrdineProduzione.Chiave}_{Prodotto.Codice}")
            End If

            ' When the list holds more than one bill-of-materials row for the product, only the
            ' first one receives the pick or the committed-quantity update.
            Dim DistintaOrdine As FunzioniOrdiniProduzione.DistintaOrdine = CType(DistinteOrdine(0), FunzioniOrdiniProduzione.DistintaOrdine)
            If DistintaOrdine.Chiave <= 0 Then
                Result.StrError = If(Lingua.ContainsKey("er_componenetenonindistinta"), Lingua("er_componenetenonindistinta"), "er_componenetenonindistinta")
                Throw New Exception($"er_podottononindistinta_{OrdineProduzione.Chiave}_{Prodotto.Codice}")
            End If

            ' The quantity is validated only after the order, product and bill of materials have
            ' been resolved, so a bad order number is reported before a zero quantity.
            If ProductionCorrection.Quantity <= 0 Then
                Result.StrError = If(Lingua.ContainsKey("er_quantitànonvalida"), Lingua("er_quantitànonvalida"), "er_quantitànonvalida")
                Throw New Exception($"er_quantita_0_{ProductionCorrection.ProductCode}_{ProductionCorrection.OrderNumber}")
            End If

            'Recupero dati relativi al magazzino su cui avviene la produzione se valorizzato
            Dim Magazzino As New PWKernel.FunzioniMagazzino.Magazzino

            ' The warehouse is resolved in this order: the one sent in the request, then the
            ' MAGAZZINOPRINCIPALE company parameter if it is set. If neither yields a record with
            ' a code, the request fails.
            If (If(ProductionCorrection.Warehouse, "")).Trim <> "" Then
                Magazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(DbAzienda, ProductionCorrection.Warehouse)
            ElseIf Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "" <> "" Then
                Magazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(DbAzienda, CType(Login.ParametriAziendali("MAGAZZINOPRINCIPALE"), String))
            End If

            If (If(Magazzino.Codice, "")).Trim = "" Then
                Result.StrError = If(Lingua.ContainsKey("er_codicemagazzino"), Lingua("er_codicemagazzino"), "er_codicemagazzino")
                Throw New Exception($"er_RecuperaInformazioniMazzino_{ProductionCorrection.Warehouse}")
            End If

            'recupero informazioni relativi all'ubicazione
            Dim Ubicazione As New FunzioniMagazzino.Ubicazione
            ' A location is looked up only for warehouses that manage locations, and it is
            ' resolved from Site alone. An empty Site therefore fails through the empty-code check
            ' rather than a dedicated message.
            If Magazzino.Ubicazioni Then
                Ubicazione = FunzioniMagazzino.RecuperaUbicazione(DbAzienda, ProductionCorrection.Site)
                If (If(Ubicazione.Codice, "")).Trim = "" Then
                    Result.StrError = If(Lingua.ContainsKey("er_codiceubicazione"), Lingua("er_codiceubicazione"), "er_codiceubicazione")
                    Throw New Exception($"er_RecuperaUbicazione_{ProductionCorrection.Site}")
                End If
            End If

            'lotto - se prodotto tracciato
            Dim Lotto As New FunzioniControlloQualita.TestataLotto
            Dim ParamCQProdotto As FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DbAzienda, Prodotto.Codice)

            ' Only products with quality-control parameters and traceability enabled go through
            ' lots and a stock pick. Every other product only updates the committed quantity on
            ' the bill-of-materials row.
            If ParamCQProdotto.Chiave > 0 AndAlso ParamCQProdotto.Tracciabilita Then
                'Recupero il lotto 
                Lotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoInterno(DbAzienda, ProductionCorrection.LotNumber, Prodotto.Codice)
                ' The lot number is first tried as an internal lot of this product.
                If Lotto.Chiave <= 0 Then
                    ' A lot number made only of zeros, with length LunghezzaNumeroLotto, denotes
                    ' the dummy lot. For example, if that length is 6, only "000000" qualifies.
                    ' The value is compared as received, without trimming.
                    If ProductionCorrection.LotNumber = "".PadLeft(LunghezzaNumeroLotto, "0") Then
                        Lotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DbAzienda, Prodotto.Codice, PWKernel.FunzioniControlloQualita.TipoLotto.Fittizio, ProductionCorrection.LotNumber)

                        ' If no dummy lot exists yet, one is created dated today in the yyyyMMdd
                        ' format, with the correction quantity, and then re-read by its new key so
                        ' that Lotto holds the stored record.
                        If Lotto.Chiave <= 0 Then
                            Dim ChiaveTestataLotto As Integer = FunzioniControlloQualita.InserisciTestataLotto(FunzioniControlloQualita.TipoLotto.Fittizio, "", "", Prodotto.Codice, "", Date.Now.ToString("yyyyMMdd"), 0, ProductionCorrection.Quantity, 0, 0, 0, "")
                            Lotto = FunzioniControlloQualita.RecuperaTestataLotto(DbAzienda, ChiaveTestataLotto)
                        End If
                    End If
                End If
                ' This check covers every path above: an unknown non-zero lot, and a dummy lot
                ' that could be neither found nor created.
                If Lotto.Chiave <= 0 Then
                    Result.StrError = If(Lingua.ContainsKey("er_lottononvalido"), Lingua("er_lottononvalido"), "er_lottononvalido")
                    Throw New Exception($"er_RecuperaTestataLotto_{ProductionCorrection.LotNumber}")
                End If

                ' Both codes are upper-cased and trimmed before the comparison, so the match
                ' does not depend on case.
                If Lotto.CodiceProdotto.ToUpper.Trim <> Prodotto.Codice.ToUpper.Trim Then
                    Result.StrError = If(Lingua.ContainsKey("er_lottoprodottononcorretto"), Lingua("er_lottoprodottononcorretto"), "er_lottoprodottononcorretto")
                    Throw New Exception($"er_lotto_{Lotto.Chiave}nonAssociatoAProdotto_{Prodotto.Codice}")
                End If

                'giacenza lotto
                Dim GiacenzaLotto As FunzioniControlloQualita.GiacenzaLotto = FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DbAziendaT, Trans, Lotto.Chiave, Magazzino.Codice)

                ' When the lot has no stock row in this warehouse yet, one is created from the
                ' lot's own type, lot numbers and product, and then re-read by its key.
                If GiacenzaLotto.Chiave <= 0 Then
                    Dim ChiaveGiacenzaLotto As Integer = FunzioniControlloQualita.InserisciGiacenzaLotto(DbAziendaT, Trans, Lotto.Chiave, Lotto.TipoLotto, Lotto.LottoInterno, Lotto.LottoEsterno, Lotto.CodiceProdotto, Magazzino.Codice)
                    If ChiaveGiacenzaLotto <= 0 Then
                        Throw New Exception($"er_InserisciGiacenzaLotto_{Lotto.Chiave}")
                    End If

                    GiacenzaLotto = FunzioniControlloQualita.RecuperaGiacenzaLotto(DbAziendaT, Trans, ChiaveGiacenzaLotto)
                    If ChiaveGiacenzaLotto <= 0 Then
                        Throw New Exception($"er_Nuovo_RecuperaGiacenzaLotto_{ChiaveGiacenzaLotto}")
                    End If
                End If

                'inserisco prelievo di produzione
                Dim Prelievi As Integer = FunzioniControlloQualita.InserisciPrelievo(DbAzienda, DbAziendaT, Trans, FunzioniControlloQualita.TipoDestinazionePrelievo.OrdineProduzione, DistintaOrdine.Chiave, False, GiacenzaLotto.Chiave, Prodotto.Codice, ProductionCorrection.Quantity, Date.Now.ToString("yyyyMMdd"), Magazzino, GiacenzaLotto.Chiave)

                If Prelievi <= 0 Then
                    Throw New Exception($"er_InserisciPrelievo_{OrdineProduzione.Chiave}_{Prodotto.Codice}_{GiacenzaLotto.ChiaveTestataLotto}")
                End If
            Else
                'aggiornamento quantità impegnata distinta ordine di produzione
                If Not FunzioniOrdiniProduzione.AggiornaQuantitaImpegnataDistintaOrdnieProduzione(DbAziendaT, Trans, DistintaOrdine, ProductionCorrection.Quantity) Then
                    Throw New Exception($"er_AggiornaQuantitaImpegnataDistintaOrdnieProduzione_{DistintaOrdine.Chiave}")
                End If
            End If

            ' The commit comes before the connections are closed, because closing a connection
            ' with a pending transaction would discard its writes.
            Trans.Commit()
            DbAziendaT.Close()
            DbAzienda.Close()

            Result.Success = True

            Return Result
        Catch ex As Exception
            ' The log entry is tagged with the current user, and the exception text holds the
            ' failing order, product or lot values.
            Utility.LogRecord(ex, $"WebService_ProductionManualCorrection_{Login.Utente}")

            ' Trans stays Nothing only if opening a connection or beginning the transaction
            ' failed, in which case there is nothing to roll back.
            If Trans IsNot Nothing Then Trans.Rollback()

            Result.Success = False
            If (If(Result.StrError, "")).Trim = "" Then Result.StrError = "Generic error"

            Return Result
        Finally
            ' Both connections are closed on every exit path, whatever state they are in other
            ' than Closed.
            If DbAziendaT.State <> ConnectionState.Closed Then DbAziendaT.Close()
            If DbAzienda.State <> ConnectionState.Closed Then DbAzienda.Close()
        End Try
    End Function

    Private Function AssetManualCorrection(AssetInfo As TelnoVanWS.Warehouse.AssetInfo) As TelnoVanWS.GetResult(Of TelnoVanWS.Warehouse.AssetInfo) Implements TelnoVanWS.Warehouse.IWarehouse.AssetManualCorrection
        ' Here the roles are reversed from the production method: DbAziendaT serves the lookups,
        ' and DbAzienda carries the transaction for every movement insert.
        Dim DbAzienda As New OdbcConnection
        Dim DbAziendaT As New OdbcConnection
        Dim Trans As OdbcTransaction = Nothing
        Dim Product As New TelnoVanWS.Warehouse.AssetInfo
        ' StatusCode stays OK unless a validation sets BadRequest, and the catch block turns any
        ' remaining OK into BadRequest, so every failure answers with 400.
        Dim StatusCode As Net.HttpStatusCode = Net.HttpStatusCode.OK
        Dim StrError As String = ""

        Try
            DbAziendaT.ConnectionString = Login.DBAziendaString
            DbAziendaT.Open()

            DbAzienda.ConnectionString = Login.DBAziendaString
            DbAzienda.Open()

            ' The transaction is opened before any lookups, but only the movement inserts further
            ' down pass Trans.
            Trans = DbAzienda.BeginTransaction

            Dim FunzioniHR As New FunzioniHR(Login)
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)
            ' The GestioneMagazzino parameters must load, otherwise the request fails with no
            ' specific user message.
            If Parametri Is Nothing Then Throw New Exception("er_GetParameters_GestioneMagazzino")

            Dim TipoAssegnazione As String = ""

            'prendo tutte le info sul prodotto
            Dim Prodotto As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DbAziendaT, AssetInfo.ProductCode, False, False)

            If (If(Prodotto.Codice, "")).Trim = "" Then
                StatusCode = Net.HttpStatusCode.BadRequest
                StrError = If(Language.ContainsKey("at_prodottononpresente"), Language("at_prodottononpresente"), "at_prodottononpresente")
                Throw New Exception($"er_PrelevaProdotto_{AssetInfo.ProductCode}")
            End If

            'Parametri di controllo qualità
            Dim ParamCQProdotto As FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DbAziendaT, Prodotto.Codice)

            'cespite
            Dim Cespite As FunzioniCespiti.Cespite = FunzioniCespiti.PrelevaCespite(DbAziendaT, Prodotto.Codice, True)

            If (If(Cespite.CodiceProdotto, "")).Trim = "" Then
                StatusCode = Net.HttpStatusCode.BadRequest
                StrError = If(Language.ContainsKey("at_prodottononcespite"), Language("at_prodottononcespite"), "at_prodottononcespite")
                Throw New Exception($"er_PrelevaCespite_{Cespite.CodiceProdotto}")
            End If

            'Prelevo assgnatario se sono qui 
            Dim DatiHr As FunzioniHR.DatiHrDipendente = Nothing

            ' An employee is optional. When one is given, it must exist in the HR records, and the
            ' movements are then booked with the assignment type DIPENDENTE and that employee's
            ' code.
            If (If(AssetInfo.Employee, "")).Trim <> "" Then
                DatiHr = FunzioniHR.PrelevaAnagraficaDatiHR(DbAziendaT, AssetInfo.Employee)
                If (If(DatiHr.Codice, "")).Trim = "" Then
                    StatusCode = Net.HttpStatusCode.BadRequest
                    StrError = If(Language.ContainsKey("at_impiegatononvalido"), Language("at_impiegatononvalido"), "at_impiegatononvalido")
                    Throw New Exception($"er_PrelevaAnagraficaDatiHR_{AssetInfo.Employee}")
                End If

                TipoAssegnazione = "DIPENDENTE"
            End If

            'Aggiorno le giacenze di magazzino inserendo un movimento negativo di carico causale magazzino Produzione Carico 
            '****************************************************************************************************************************
            Dim CausaleUscita As New PWKernel.FunzioniMagazzino.CausaliMovimentoMagazzino
            Dim CausaleEntrata As New PWKernel.FunzioniMagazzino.CausaliMovimentoMagazzino
            Dim Magaz As New PWKernel.FunzioniMagazzino.Magazzino
            Dim MagazVirt As New PWKernel.FunzioniMagazzino.Magazzino
            Dim Ubicazione As New PWKernel.FunzioniMagazzino.Ubicazione
            Dim UbicazioneVirt As New PWKernel.FunzioniMagazzino.Ubicazione
            Dim Lotto As New PWKernel.FunzioniControlloQualita.TestataLotto
            Dim GiacenzeLottoScarico As New PWKernel.FunzioniControlloQualita.GiacenzaLotto
            Dim GiacenzeLottoCarico As New PWKernel.FunzioniControlloQualita.GiacenzaLotto

            'COMPORTAMENTO CAUSALE
            '***********************************
            'Scarico: 83 - SCARICO PER GESTIONE ANNULLATI
            '*******************************
            CausaleUscita = FunzioniMagazzino.RecuperaCausaleMovimentoDaComportamentoCausale(DbAziendaT, 83)
            If (CausaleUscita.Codice & "").Trim = "" Then
                Throw New Exception($"er_RecuperaCausaleMovimentoDaComportamentoCausale_{83}")
            End If

            'Carico: 84 - CARICO PER GESTIONE ANNULLATI
            '*******************************
            CausaleEntrata = FunzioniMagazzino.RecuperaCausaleMovimentoDaComportamentoCausale(DbAziendaT, 84)
            If (CausaleEntrata.Codice & "").Trim = "" Then
                Throw New Exception($"er_RecuperaInformazioniCausaliMovimentoMagazzino_{84}")
            End If

            'Controllo il prodotto e il lotto 
            If ParamCQProdotto.Chiave > 0 AndAlso ParamCQProdotto.Tracciabilita Then
                'Se nnon madno il lotto devo controllare che esista un lotto fittizio
                If (If(AssetInfo.LotNumber, "")).Trim = "" Then
                    StatusCode = Net.HttpStatusCode.BadRequest
                    StrError = If(Language.ContainsKey("at_lottorichiesto"), Language("at_lottorichiesto"), "at_lottorichiesto")
                    Throw New Exception("er_Lotto_vuoto")
                ElseIf (AssetInfo.LotNumber & "").Trim = "".PadLeft(LunghezzaNumeroLotto, "0") Then
                    'Lotto fittizio
                    Lotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DbAziendaT, Prodotto.Codice, FunzioniControlloQualita.TipoLotto.Fittizio, AssetInfo.LotNumber.Trim)
                    If Lotto.Chiave <= 0 Then
                        Throw New Exception($"er_RecuperaTestataLottoDaLottoEsterno_Fittizio_{Prodotto.Codice}")
                    End If
                Else
                    Lotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoInterno(DbAziendaT, AssetInfo.LotNumber.Trim, Prodotto.Codice)

                    If Lotto.Chiave <= 0 Then
                        Lotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DbAziendaT, Prodotto.Codice, FunzioniControlloQualita.TipoLotto.Carico, AssetInfo.LotNumber.Trim)

                        If Lotto.Chiave <= 0 Then
                            StatusCode = Net.HttpStatusCode.BadRequest
                            StrError = If(Language.ContainsKey("at_lottononvalido"), Language("at_lottononvalido"), "at_lottononvalido")
                            Throw New Exception($"er_RecuperaTestataLottoDaLotto_{AssetInfo.LotNumber}_{Prodotto.Codice}")
                        End If
                    End If
                End If
            End If

            'controllo giacenza 
            'Se qui allora o produzione tracciata con lotto arbitrario oppure produzione non tracciata soggetta a giacenza 
            If Not CheckProductStock(DbAziendaT, ParamCQProdotto, Lotto, Prodotto, MagazVirt, UbicazioneVirt) Then
                Throw New Exception($"er_CheckProductStock_{Lotto.Chiave}_{Prodotto.Codice}")
            End If

            '*************************************************
            'Recupero il magazzino di riferimento
            Magaz = FunzioniMagazzino.RecuperaInformazioniMazzino(DbAziendaT, AssetInfo.Warehouse)
            If (If(Magaz.Codice, "") & "").Trim = "" Then
                StatusCode = Net.HttpStatusCode.BadRequest
                StrError = If(Language.ContainsKey("at_magazzinononvalido"), Language("at_magazzinononvalido"), "at_magazzinononvalido")
                Throw New Exception($"er_RecuperaInformazioniMazzino_{AssetInfo.Warehouse}")
            End If

            ' For warehouses with locations, the Site is required and must exist. An empty Site
            ' gets its own message before any lookup.
            If Magaz.Ubicazioni Then
                If (If(AssetInfo.Site, "")).Trim = "" Then
                    StatusCode = Net.HttpStatusCode.BadRequest
                    StrError = If(Language.ContainsKey("at_ubicazionerichiesta"), Language("at_ubicazionerichiesta"), "at_ubicazionerichiesta")
                    Throw New Exception("er_ubicazione_vuota")
                End If

                Ubicazione = FunzioniMagazzino.RecuperaUbicazione(DbAziendaT, AssetInfo.Site)
                If (If(Ubicazione.Codice, "")).Trim = "" Then
                    StatusCode = Net.HttpStatusCode.BadRequest
                    StrError = If(Language.ContainsKey("at_ubicazionenonvalida"), Language("at_ubicazionenonvalida"), "at_ubicazionenonvalida")
                    Throw New Exception($"er_RecuperaUbicazione_{AssetInfo.Site}")
                End If
            End If
            '*************************************************

            'Inserimento movimento di scarico per gestione annullati *******************************************
            'carico area di produzione
            '***************************************************************************************
            'MI DEVE RISULTARE UN MOVIMENTO FISICO ANCHE SE VIRTUALE
            Dim GiacenzaUbicazioneVirtualeCarico As New FunzioniMagazzino.GiacenzaUbicazione
            ' The unload movement with causal 83 is booked on the virtual warehouse with the full
            ' quantity and today's date. Its returned header key is what links the later load
            ' movement to it.
            Dim ChiaveTestasctaMovimento As Integer = FunzioniMagazzino.InserisciMovimentoMagazzino(DbAzienda, Trans, MagazVirt, Prodotto.Codice, CausaleUscita, Prodotto.UnitaMisura, AssetInfo.Quantity, 0, Date.Now.ToString("yyyyMMdd"), TipoAssegnazione, (If(DatiHr.Codice, "")).Trim, "", 0, 0, 0, "", 0, TelnoVan.TelnoVan.TipoDDT.Standard, 0, 0, "", 0, TelnoVan.TelnoVan.TipoOrdine.Standard, 0, 0, TelnoVan.TelnoVan.TipoFattura.Standard, "", 0, "", 0, 0, "", 0, GiacenzeLottoScarico.Chiave, Lotto.Chiave, 0, "", "", "", 0)
            If ChiaveTestasctaMovimento <= 0 Then
                Throw New Exception($"er_InserisciMovimentoMagazzino_{Prodotto.Codice}")
            End If

            ' Location stock is moved only when the virtual warehouse manages locations. In that
            ' case the location movement is linked to the unload header and takes its sign from
            ' the unload causal.
            If MagazVirt.Ubicazioni Then
                Dim ResInsMovimentoUbicazione As Integer = FunzioniMagazzino.InserisciMovimentoUbicazioni(DbAzienda, Trans, MagazVirt.Codice, If(UbicazioneVirt.Codice, "").Trim, Prodotto.Codice, GiacenzeLottoScarico.Chiave, Lotto.Chiave, AssetInfo.Quantity, CausaleUscita.Segno, CausaleUscita.Codice, Date.Now.ToString("yyyyMMdd"), 0, 0, ChiaveTestasctaMovimento)
                If ResInsMovimentoUbicazione <= 0 Then
                    Throw New Exception($"er_InserisciMovimentoUbicazioni_{UbicazioneVirt.Codice}_{CausaleUscita.Codice}")
                End If

                ' The virtual location stock is re-read after the unload so that it can be handed
                ' to the physical location movement below. If no location applies, it stays a new
                ' empty record.
                GiacenzaUbicazioneVirtualeCarico = FunzioniMagazzino.RecuperaGiacenzaUbicazione(DbAzienda, Trans, MagazVirt.Codice, If(UbicazioneVirt.Codice, "").Trim, Prodotto.Codice, GiacenzeLottoScarico.Chiave)
                If GiacenzaUbicazioneVirtualeCarico.Chiave <= 0 Then
                    Throw New Exception($"er_RecuperaGiacenzaUbicazione_{MagazVirt.Codice}_{If(UbicazioneVirt.Codice, "").Trim}_{Prodotto.Codice}_{GiacenzeLottoScarico.Chiave}")
                End If
            End If

            'Inserimento movimento di carico 
            '***************************************************************************************
            'MAGAZZINO FISICO Carico
            Dim ChiaveTestataMovimentoFisico As Integer = FunzioniMagazzino.InserisciMovimentoMagazzino(DbAzienda, Trans, Magaz, Prodotto.Codice, CausaleEntrata, Prodotto.UnitaMisura, AssetInfo.Quantity, 0, Date.Now.ToString("yyyyMMdd"), TipoAssegnazione, (If(DatiHr.Codice, "")).Trim, "", 0, 0, 0, "", 0, TelnoVan.TelnoVan.TipoDDT.Standard, 0, 0, "", 0, TelnoVan.TelnoVan.TipoOrdine.Standard, 0, 0, TelnoVan.TelnoVan.TipoFattura.Standard, "", 0, "", 0, 0, "", ChiaveTestasctaMovimento, GiacenzeLottoCarico.Chiave, Lotto.Chiave, 0, "", "", "", 0)
            If ChiaveTestataMovimentoFisico <= 0 Then
                Throw New Exception($"er_InserisciMovimentoMagazzino_{Prodotto.Codice}")
            End If

            'se magazzino con ubicazione devo inserire anche le giacenze di ubicazione
            If Magaz.Ubicazioni Then
                Dim ResInsMovimentoUbicazionFisico As Integer = FunzioniMagazzino.InserisciMovimentoUbicazioni(DbAzienda, Trans, Magaz.Codice, (If(Ubicazione.Codice, "")).Trim, Prodotto.Codice, GiacenzeLottoCarico.Chiave, Lotto.Chiave, AssetInfo.Quantity, CausaleEntrata.Segno, CausaleEntrata.Codice, Date.Now.ToString("yyyyMMdd"), 0, 0, ChiaveTestataMovimentoFisico, 0, GiacenzaUbicazioneVirtualeCarico)
                If ResInsMovimentoUbicazionFisico <= 0 Then
                    Throw New Exception($"er_InserisciMovimentoUbicazioni_{Ubicazione.Codice}_{CausaleEntrata.Codice}")
                End If
            End If

            ' Nothing is committed unless both movements, and any location movements, returned a
            ' positive key.
            Trans.Commit()

            ctx.OutgoingResponse.StatusCode = Net.HttpStatusCode.OK

            'Prodotto info restituisco quanto inserito perchè sono chiamate sincrone
            Return New TelnoVanWS.GetResult(Of TelnoVanWS.Warehouse.AssetInfo)(AssetInfo, "")
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")

            ' Validations that did not set a status end as BadRequest as well, so a client cannot
            ' tell an internal failure from an input error by the status code alone.
            If StatusCode = Net.HttpStatusCode.OK Then StatusCode = Net.HttpStatusCode.BadRequest
            ctx.OutgoingResponse.StatusCode = StatusCode
            ' When no specific message was set, the localized generic processing-error message is
            ' used, or the key itself when the dictionary lacks it.
            If (If(StrError, "")).Trim = "" Then StrError = If(Language.ContainsKey("at_erroreduranteelaborazione"), Language("at_erroreduranteelaborazione"), "at_erroreduranteelaborazione")

            ' On failure an empty AssetInfo is returned together with the message, whereas on
            ' success the request's own AssetInfo is echoed back.
            Return New TelnoVanWS.GetResult(Of TelnoVanWS.Warehouse.AssetInfo)(New TelnoVanWS.Warehouse.AssetInfo, StrError)
        Finally
            ' Unlike the production method, each connection is closed only when its state is
            ' exactly Open.
            If DbAziendaT.State = ConnectionState.Open Then DbAziendaT.Close()
            If DbAzienda.State = ConnectionState.Open Then DbAzienda.Close()
        End Try
    End Function

End Class
