' Records the picking of bill-of-materials components for a production order and builds the
' barcode picking window for that order. PrelievoPerProduzione reads the posted quantities for
' each component row, and per lot for traceable products. Inside one ODBC transaction it either
' records lot picks or writes paired load and unload stock movements through the transit
' warehouse, then updates the row's committed quantity. It then queues an AJAX call that opens the
' label-sequence window. GeneraWindowPrelievoPerProduzioneConBarCode builds the window shell, and
' its _Tabella helper fills it with an order heading and a scrollable header/body/footer grid.
#Region " Imports "

Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Siberix.ReportWriter
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniDocumentazioneGenerica

#End Region

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl


#Region "Attributes"

#End Region

    ''' <summary>
    ''' Each component row of the order is handled by one of four cases: whether its warehouse
    ''' differs from the transit warehouse, and whether the product is traceable. All database
    ''' writes share one transaction. Any exception rolls back every row's writes and is only
    ''' logged, so the caller gets no failure signal.
    ''' </summary>
    Private Sub PrelievoPerProduzione()

        Dim Connessione As New Odbc.OdbcConnection
        ' Starts as Nothing so the Catch block can tell whether the transaction was ever begun
        ' before rolling back.
        Dim Transazione As OdbcTransaction = Nothing
        ' A second connection with no transaction. It is passed as the first argument to
        ' InserisciPrelievo and InserisciMovimentoMagazzinoConComportamentoCausale, next to the
        ' transactional pair.
        Dim ConnessioneInterna As New Odbc.OdbcConnection

        Try

            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Transazione = Connessione.BeginTransaction

            ConnessioneInterna.ConnectionString = Login.DBAziendaString
            ConnessioneInterna.Open()

            'Magazzino di Transito per la Produzione
            Dim CodiceMagazzinoTransito As String = ""
            ' The company parameter must exist and be non-blank. Appending "" turns a Nothing
            ' value into an empty string before Trim, so a null parameter counts as blank and
            ' aborts with the er_ code.
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOTRANSITOPRODUZIONE") _
                AndAlso (Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE") & "").trim <> "" Then
                CodiceMagazzinoTransito = Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE")
            Else
                Throw New Exception("er_MAGAZZINOTRANSITOPRODUZIONE")
            End If

            'Legge il Magazzino di Default per la Produzione
            Dim MagazzinoProduzione As PWKernel.FunzioniMagazzino.Magazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(Connessione, Transazione, CodiceMagazzinoTransito)

            ' Lookup failure is detected by a blank Codice, not by Nothing. The warehouse code is
            ' appended to the error text so the log shows which code failed.
            If (MagazzinoProduzione.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino" & CodiceMagazzinoTransito)

            'Contiene le informazioni magazzino da Memorizzare nei Componenti 
            '(lottion ricercato solo una volta ed usato per tutti i componenti dello stesso lotto, ma possono essere in magazzini diversi)
            Dim HTDistinteInformazioniMagazzino As New Hashtable

            'Magazzino di Transito per la Produzione 
            HTDistinteInformazioniMagazzino.Add(MagazzinoProduzione.Codice, MagazzinoProduzione)

            'Recupera i Componenti Distinta dell'Ordine
            Dim strUrl As String = "app=GestioneControlloQualita"
            ' This query string targets the label-sequence action of the quality-control app. The
            ' loop later appends one qprelievo pair per traceable row, and the two key lists are
            ' appended after it.
            strUrl += "&page=3"
            strUrl += "&azione=gestioneprelievisequenza"
            strUrl += "&tipodestinazione=II"
            strUrl += "&chiaveordine=" & Request("chiaveordine")
            strUrl += "&prelievoper=" & Request("prelievoper")

            ' A key of zero or less means the order row was not found. RigaOrdine is used later
            ' only for its CodiceCommessa.
            Dim RigaOrdine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Connessione, Transazione, Request("chiaveordine"), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
            If RigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

            'Recupera le Fasi di Produzione di un ODP
            Dim ArrFasiProduzione As List(Of PWKernel.FunzioniOrdiniProduzione.FasediProduzione) = FunzioniOrdiniProduzione.RecuperaFasidiProduzioneDaChiaveOrdine(Connessione, Transazione, Request("chiaveordine"))

            ' These collect the keys of the traceable component rows, not of the inserted picks.
            ' For example, rows 12 and 15 give "12,15," and a first key of 12.
            Dim ChiavePrimoPrelievo As Integer = 0
            Dim ChiaviPrelievi As String = ""

            ' OrdineProduzione supplies the key, number and date recorded on every stock movement.
            Dim OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Connessione, Transazione, Request("chiaveordine"), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
            If OrdineProduzione.Chiave <= 0 Then Throw New Exception("er_ RecuperaRigaOrdineProduzione")

            ' The empty last argument is passed as the filter. The order key comes straight from
            ' the request, as in the other reads above.
            Dim arrDistinta As ArrayList = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(Connessione, Transazione, Request("chiaveordine"), "")
            Dim ItemDistinta As PWKernel.FunzioniOrdiniProduzione.DistintaOrdine
            For Each ItemDistinta In arrDistinta
                ' Rows flagged SaldaRigaDistinta are skipped entirely: no pick, no movement and no
                ' URL entry.
                If Not ItemDistinta.SaldaRigaDistinta Then
                    'Magazzino di Provenienza Componente della Riga di Distinta
                    Dim VerificaProdOpEsterna As Boolean = True
                    ' A row stays eligible when it has no associated phase, or when its phase code
                    ' matches no phase marked OperazioneEsterna. Matching an external phase
                    ' excludes the row.
                    If (ItemDistinta.FaseProduzioneAssociata & "").Trim <> "" Then
                        'Cerca la Fase
                        For Each FaseProduzione As PWKernel.FunzioniOrdiniProduzione.FasediProduzione In ArrFasiProduzione
                            'Controllo anche che sia esterna
                            If FaseProduzione.CodiceFase = ItemDistinta.FaseProduzioneAssociata AndAlso FaseProduzione.OperazioneEsterna Then
                                'Verifica prodotto in Lavorazione Esterna
                                VerificaProdOpEsterna = False
                            End If
                        Next
                    End If

                    If VerificaProdOpEsterna Then
                        Dim MagazzinoComponente As PWKernel.FunzioniMagazzino.Magazzino = Nothing
                        ' The hashtable caches warehouse records by code. It was seeded with the
                        ' transit warehouse, so rows stocked there hit the cache and compare equal
                        ' to MagazzinoProduzione below.
                        If Not HTDistinteInformazioniMagazzino.ContainsKey(ItemDistinta.Magazzino) Then
                            MagazzinoComponente = FunzioniMagazzino.RecuperaInformazioniMazzino(Connessione, Transazione, ItemDistinta.Magazzino)
                            ' A component warehouse that cannot be read aborts the whole pick,
                            ' including rows already processed.
                            If (MagazzinoComponente.Codice & "").Trim = "" Then Throw New Exception("er_objMagaComp_" & ItemDistinta.Magazzino)
                            HTDistinteInformazioniMagazzino.Add(MagazzinoComponente.Codice, MagazzinoComponente)
                        Else
                            MagazzinoComponente = HTDistinteInformazioniMagazzino.Item(ItemDistinta.Magazzino)
                        End If

                        'Verifica Prodotto Tracciabile
                        Dim ParametriControlloQualita As PWKernel.FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(Connessione, Transazione, ItemDistinta.CodiceProdotto)
                        ' The component's warehouse differs from the transit warehouse here. Lot
                        ' picks are still recorded against the transit warehouse, while
                        ' non-traceable stock gets an explicit load-and-unload pair.
                        If MagazzinoComponente.Codice <> MagazzinoProduzione.Codice Then

                            ' Available lots are always read from the transit warehouse code. Each
                            ' lot is matched to a posted field named from the row and lot keys,
                            ' e.g. row 12 and lot 7 give "qprelievolotto12_7".
                            If ParametriControlloQualita.Tracciabilita Then
                                Dim arrLottiProdotto As ArrayList = FunzioniControlloQualita.RecuperaGiacenzeLottiDisponibiliProdotto(Connessione, Transazione, ItemDistinta.CodiceProdotto, CodiceMagazzinoTransito)
                                Dim itemLotto As PWKernel.FunzioniControlloQualita.GiacenzaLotto
                                For Each itemLotto In arrLottiProdotto
                                    If (Request("qprelievolotto" & ItemDistinta.Chiave & "_" & itemLotto.Chiave) & "").Trim <> "" Then
                                        ' The posted string is compared to 0 through Visual
                                        ' Basic's implicit conversion. Non-numeric text throws and
                                        ' rolls back everything, and zero or negative values are
                                        ' ignored.
                                        If Request("qprelievolotto" & ItemDistinta.Chiave & "_" & itemLotto.Chiave) > 0 Then
                                            'Inserisce il Prelievo
                                            Dim FlagInConto As Boolean = False
                                            ' Lots of the contract-work type set FlagInConto,
                                            ' which is passed through to the pick record.
                                            If itemLotto.TipoLotto = PWKernel.FunzioniControlloQualita.TipoLotto.Merci_in_Conto_Lavorazione_da_Conto_Lavoro Then
                                                FlagInConto = True
                                            End If

                                            ' This branch records the pick with the
                                            ' prelievo_diretto_da_ordine destination, whereas the
                                            ' same-warehouse branch uses prelievo_per_produzione.
                                            ' The date is passed as an eight-digit yyyyMMdd
                                            ' integer.
                                            Dim ChiavePrelievo As Integer = FunzioniControlloQualita.InserisciPrelievo(ConnessioneInterna, Connessione, Transazione, PWKernel.FunzioniControlloQualita.TipoDestinazionePrelievo.prelievo_diretto_da_ordine, ItemDistinta.Chiave, FlagInConto, itemLotto.Chiave, ItemDistinta.CodiceProdotto,
                                                                                                               Request("qprelievolotto" & ItemDistinta.Chiave & "_" & itemLotto.Chiave), CInt(System.DateTime.Now.ToString("yyyyMMdd")), CodiceMagazzinoTransito, 0, 0, 0)
                                            ' A returned key of zero is the only failure signal
                                            ' checked for a pick.
                                            If ChiavePrelievo = 0 Then
                                                Throw New Exception("er_InserisciPrelievo")
                                            End If
                                        End If
                                    End If
                                Next

                                'Conteggio Chiavi dei Prelievi LOTTO x Passare alla Window di Gestione Sequenza Etichette
                                ChiaviPrelievi &= ItemDistinta.Chiave & ","
                                ' The row is added to the key lists even when no lot quantity was
                                ' posted for it. Every eligible traceable row therefore reaches
                                ' the label window.
                                If ChiavePrimoPrelievo = 0 Then
                                    ChiavePrimoPrelievo = ItemDistinta.Chiave
                                End If
                                ' Forwards the row's overall qprelievo value exactly as posted,
                                ' alongside the per-lot picks.
                                strUrl &= "&qprelievo" & CStr(ItemDistinta.Chiave) & "=" & Request("qprelievo" & CStr(ItemDistinta.Chiave))
                            Else
                                'CMQ non gestito tracciabilita' => inserisce il movimento di carico e scarico sul magazzino di transito
                                If (Request("qprelievo" & ItemDistinta.Chiave) & "").Trim <> "" Then
                                    ' Decimal.Parse throws on non-numeric text, which rolls back
                                    ' the whole pick. Only strictly positive quantities produce
                                    ' movements in this branch.
                                    If Decimal.Parse(Request("qprelievo" & ItemDistinta.Chiave)) > 0 Then

                                        'Movimento di carico da CodiceMagazzinoTransito a CodiceMagazzinoComponente

                                        Dim ChiaveMovimentoCarico As Integer = FunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(ConnessioneInterna, Connessione, Transazione, MagazzinoComponente,
                                                        ItemDistinta.CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.carico_per_prelievo_da_questo_magazzino_prodotto_privo_di_tracciabilita,
                                                        ItemDistinta.UnitaMisura,
                                                        Request("qprelievo" & ItemDistinta.Chiave), 0, CInt(System.DateTime.Now.ToString("yyyyMMdd")), "", "",
                                                        0, 0, "", 0, TipoDDT.Nessuno, OrdineProduzione.Chiave, 0,
                                                        OrdineProduzione.NumeroOrdine, OrdineProduzione.DataOrdine, TipoOrdine.ODP, 0,
                                                        0, TipoFattura.FatturaImmediata, "", 0, RigaOrdine.CodiceCommessa, 0,
                                                        0, "", 0, 0, 0, 0, "", ItemDistinta.Magazzino, MagazzinoComponente.UbicazioneDefaultProduzione, ItemDistinta.ChiaveDettaglioRigaCommessa)

                                        ' The load movement goes on the component's own warehouse.
                                        ' The unload below needs its key, so the load must be
                                        ' written first, and a non-positive key aborts.
                                        If ChiaveMovimentoCarico <= 0 Then
                                            Throw New Exception("er_ InserisciMovimentoMagazzinoConComportamentoCausale")
                                        End If

                                        'Movimento di scarico dal CodiceMagazzinoTransito
                                        Dim ChiaveMovimentoScarico As Integer = FunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(ConnessioneInterna, Connessione, Transazione, MagazzinoProduzione,
                                                        ItemDistinta.CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.prelievo_per_produzione,
                                                        ItemDistinta.UnitaMisura,
                                                        Request("qprelievo" & ItemDistinta.Chiave), 0, CInt(System.DateTime.Now.ToString("yyyyMMdd")), "", "",
                                                        0, 0, "", 0, TipoDDT.Nessuno, OrdineProduzione.Chiave, 0,
                                                        OrdineProduzione.NumeroOrdine, OrdineProduzione.DataOrdine, TipoOrdine.ODP, 0,
                                                        0, TipoFattura.FatturaImmediata, "", 0, RigaOrdine.CodiceCommessa, 0,
                                                        ChiaveMovimentoCarico, "", 0, 0, 0, 0, "", ItemDistinta.Magazzino, MagazzinoProduzione.UbicazioneDefaultProduzione, ItemDistinta.ChiaveDettaglioRigaCommessa)

                                        ' The unload is written on the transit warehouse with the
                                        ' prelievo_per_produzione behaviour. It receives the load
                                        ' key in its argument list, and both movements carry the
                                        ' same quantity, date, order and commessa data.
                                        If ChiaveMovimentoScarico <= 0 Then
                                            Throw New Exception("er_ InserisciMovimentoMagazzinoConComportamentoCausale")
                                        End If

                                        'Popola il Campo ChiaveMovimentoOrigine del Movimento della causale di carico su Transito
                                        Dim colChiaveMovimento As New Specialized.StringCollection()
                                        ' SetFlag takes the values to write as "FIELD=value"
                                        ' strings. For example, a load key of 501 gives
                                        ' "CHIAVE=501", which is written into
                                        ' CHIAVEMOVIMENTOORIGINE of the unload record in
                                        ' dt_maga_mov.
                                        colChiaveMovimento.Add("CHIAVE=" & ChiaveMovimentoCarico)

                                        Dim Ret As Integer = Utility.SetFlag(Connessione, Transazione, "dt_maga_mov",
                                                                             ChiaveMovimentoScarico,
                                                                             "CHIAVEMOVIMENTOORIGINE",
                                                                             colChiaveMovimento)
                                        ' Any return other than 1 is treated as failure and rolls
                                        ' back both movements along with everything else.
                                        If Ret <> 1 Then
                                            Throw New Exception("er_CHIAVEMOVIMENTOORIGINE")
                                        End If

                                        ' Adds the picked quantity, passed as the posted string,
                                        ' to the component row's committed quantity. A False
                                        ' result aborts the transaction.
                                        If FunzioniOrdiniProduzione.AggiornaQuantitaImpegnataDistintaOrdnieProduzione(Connessione, Transazione, ItemDistinta, Request("qprelievo" & ItemDistinta.Chiave)) = False Then
                                            Throw New Exception("er_AggiornaQuantitaImpegnataDistintaOrdnieProduzione_" & ItemDistinta.Chiave)
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            'Magazzino di Provenienza Componente della Riga di Distinta = Magazzino Transito Produzione

                            If ParametriControlloQualita.Tracciabilita Then
                                ' The component already sits in the transit warehouse. Traceable
                                ' products follow the same per-lot pattern as above.
                                Dim arrLottiProdotto As ArrayList = FunzioniControlloQualita.RecuperaGiacenzeLottiDisponibiliProdotto(Connessione, Transazione, ItemDistinta.CodiceProdotto, CodiceMagazzinoTransito)
                                Dim ItemLotto As PWKernel.FunzioniControlloQualita.GiacenzaLotto
                                For Each ItemLotto In arrLottiProdotto
                                    If (Request("qprelievolotto" & ItemDistinta.Chiave & "_" & ItemLotto.Chiave) & "").Trim <> "" Then
                                        If Request("qprelievolotto" & ItemDistinta.Chiave & "_" & ItemLotto.Chiave) > 0 Then
                                            'Inserisce il Prelievo
                                            Dim FlagInConto As Boolean = False
                                            If ItemLotto.TipoLotto = PWKernel.FunzioniControlloQualita.TipoLotto.Merci_in_Conto_Lavorazione_da_Conto_Lavoro Then
                                                FlagInConto = True
                                            End If

                                            ' Same call as the other branch, but with the
                                            ' prelievo_per_produzione destination.
                                            Dim ChiavePrelievo As Integer = FunzioniControlloQualita.InserisciPrelievo(ConnessioneInterna, Connessione, Transazione, PWKernel.FunzioniControlloQualita.TipoDestinazionePrelievo.prelievo_per_produzione, ItemDistinta.Chiave, FlagInConto, ItemLotto.Chiave, ItemDistinta.CodiceProdotto,
                                                                                                               Request("qprelievolotto" & ItemDistinta.Chiave & "_" & ItemLotto.Chiave), CInt(System.DateTime.Now.ToString("yyyyMMdd")), CodiceMagazzinoTransito, 0, 0, 0)
                                            If ChiavePrelievo = 0 Then
                                                Throw New Exception("er_InserisciPrelievo")
                                            End If
                                        End If
                                    End If
                                Next

                                'Conteggio Chiavi dei Prelievi LOTTO x Passare alla Window di Gestione Sequenza Etichette
                                ChiaviPrelievi &= ItemDistinta.Chiave & ","
                                If ChiavePrimoPrelievo = 0 Then
                                    ChiavePrimoPrelievo = ItemDistinta.Chiave
                                End If
                                strUrl &= "&qprelievo" & CStr(ItemDistinta.Chiave) & "=" & Request("qprelievo" & CStr(ItemDistinta.Chiave))
                            Else
                                'CMQ non gestito tracciabilita' => non occorre il movimente di carico
                                If (Request("qprelievo" & ItemDistinta.Chiave) & "").Trim <> "" Then
                                    ' No movements are needed because the stock is already in
                                    ' transit, so only the committed quantity changes. This test
                                    ' is <> 0, so negative posted values are applied as well,
                                    ' unlike the > 0 test in the other branch.
                                    If Decimal.Parse(Request("qprelievo" & ItemDistinta.Chiave)) <> 0 Then
                                        If FunzioniOrdiniProduzione.AggiornaQuantitaImpegnataDistintaOrdnieProduzione(Connessione, Transazione, ItemDistinta, Request("qprelievo" & ItemDistinta.Chiave)) = False Then
                                            Throw New Exception("er_AggiornaQuantitaImpegnataDistintaOrdnieProduzione_" & ItemDistinta.Chiave)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' The trailing comma from the loop is kept. When no traceable row was found, the list
            ' is empty and the destination key is 0.
            strUrl &= "&listachiavidestinaz=" & ChiaviPrelievi
            strUrl &= "&chiavedestinazione=" & ChiavePrimoPrelievo

            'Genera Window per Gestione Sequenza Etichette, Gestione File Associati al Prelievo per produzione
            GeneraUrl(strUrl, True, True, False)
            ' The script runs only when at least one traceable row was collected. It posts strUrl
            ' and loads the result into the container named by container2, so non-traceable picks
            ' open no label window.
            If (ChiaviPrelievi & "").Trim <> "" Then
                Dim Script As HtmlGenericControl = New HtmlGenericControl("SCRIPT")
                ' The URL's GeneraUrl fragments run in the browser; the container is encoded.
                Script.InnerHtml = "AjaxExecute('" + strUrl + "','" + System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") + "','POST');"
                Me.Controls.Add(Script)
            End If

            ' Committing only after every row means a failure on any later row also undoes picks
            ' and movements already written for earlier rows.
            Transazione.Commit()

            Connessione.Close()
            ConnessioneInterna.Close()
        Catch ex As Exception
            ' Transazione is still Nothing when opening the connection or the parameter check
            ' fails before BeginTransaction.
            If Not Transazione Is Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes whichever connection is still open after an exception. On success both were
            ' already closed in the Try block.
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
            If ConnessioneInterna.State <> ConnectionState.Closed Then ConnessioneInterna.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Errore is only forwarded to the table footer, so a message can be shown when the window is
    ''' rebuilt after a failed scan.
    ''' </summary>
    Private Sub GeneraWindowPrelievoPerProduzioneConBarCode(Optional ByVal Errore As String = "")
        Try
            ' The window ID must match the names used in the close script and in the keyboard
            ' managers below. Otherwise the key lists would not be deactivated when the window
            ' closes.
            Dim wdWindow As New WebWindow.WebWindow(Login, "windowprelievoperproduzioneconbarcode", True, Request("container2"))

            ' Falls back to the raw resource key as the title when the language table has no
            ' entry.
            If Language.ContainsKey("prelievoperproduzioneconbarcode") Then
                wdWindow.Title = Language.Item("prelievoperproduzioneconbarcode")
            Else
                wdWindow.Title = "prelievoperproduzioneconbarcode"
            End If
            wdWindow.Width = 1100
            wdWindow.Height = 400

            GeneraWindowPrelievoPerProduzioneConBarCode_Tabella(wdWindow, Errore)

            ' Reposts to the same app, page and action for this order. The close handler appends
            ' confermato=chiusuraprelievi to this URL.
            Dim Str As String = "app=" & Request("app")
            Str &= "&page=" & Request("page")
            Str &= "&azione=" & Request("azione")
            Str &= "&chiaveordine=" & Request("chiaveordine")
            GeneraUrl(Str, True, True, False)

            'close action
            wdWindow.OnCloseWindow += "DeActivateActionKeyList('windowprelievoperproduzioneconbarcode');DeActivateFunctionKeyList('toolwindowprelievoperproduzioneconbarcode');AjaxExecute('" + Str + "&confermato=chiusuraprelievi','" + System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") + "','POST');"

            'focus
            wdWindow.AttivaFocus = Me.ClientID & "_TextBarCode"

            ' The window is added before the keyboard managers, which reference its name and the
            ' buttons inside it.
            Me.Controls.Add(wdWindow)

            'Definisco i keys
            Dim KeyAction As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is bound to the client ID of a ButtonConferma prefixed with this control's
            ' ClientID. That button must be rendered inside the table with exactly that ID.
            KeyAction.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyBoardManager As New ControlliGrafici.KeyboardManager(Login, KeyAction, "windowprelievoperproduzioneconbarcode")
            Me.Controls.Add(KeyBoardManager)

            ' The function-key list name matches the one deactivated in the close handler.
            Dim KeyBoardManagerFunction As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowprelievoperproduzioneconbarcode")
            Me.Controls.Add(KeyBoardManagerFunction)

            Dim containerWindow As New HtmlGenericControl("DIV")
            ' Empty DIVs with fixed IDs, added after the window as separate children of this
            ' control.
            containerWindow.ID = "Container4"
            Me.Controls.Add(containerWindow)

            containerWindow = New HtmlGenericControl("DIV")
            containerWindow.ID = "Container5"
            Me.Controls.Add(containerWindow)

        Catch ex As Exception
            ' Errors are only logged, and any controls already added before the failure stay on
            ' the page.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Uses its own connection without a transaction and calls the transaction-less overloads, so
    ''' building the display never locks against a running pick.
    ''' </summary>
    Private Sub GeneraWindowPrelievoPerProduzioneConBarCode_Tabella(ByRef Window As WebWindow.WebWindow, ByVal Errore As String)

        Dim Connessione As New Odbc.OdbcConnection

        Try

            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            Dim RigaOrdine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Connessione, Request("chiaveordine"), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
            ' A missing order stops the build before anything is added to the window.
            If RigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

            ' The components are read by the key of the order just loaded, not by the raw request
            ' value.
            Dim arrDistinta As ArrayList = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(Connessione, RigaOrdine.Chiave, "")

            GeneraWindowPrelievoPerProduzioneConBarCode_Tabella_Intestazione(Window, RigaOrdine)

            ' Defaults to the order quantity; a non-blank prelievoper overrides it. A non-numeric
            ' value throws and is logged, so no grid is added.
            Dim QuantitaDaPrelevare As Decimal = RigaOrdine.Quantita

            If (Request("prelievoper") & "").Trim <> "" Then
                QuantitaDaPrelevare = Decimal.Parse(Request("prelievoper"))
            End If

            ' The grid is attached to the window first and then given its header, body and footer.
            ' All three are built while this connection is open.
            Dim ScrollTable As New ControlliGrafici.ScrollTable(Me.Login, Me.ClientID, "scrollprelievi", 200, True, 1000, True, True) 'Defaul di Width=1000
            Window.Controls.Add(ScrollTable)
            ScrollTable.Header = GeneraWindowPrelievoPerProduzioneConBarCode_Tabella_Header()
            ScrollTable.Body = GeneraWindowPrelievoPerProduzioneConBarCode_Tabella_Body(Connessione, arrDistinta)
            ScrollTable.Footer = GeneraWindowPrelievoPerProduzioneConBarCode_Tabella_Footer(Connessione, Errore)

            Connessione.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Builds a one-row heading with three cells: the user's icon, a localized explanation, and the
    ''' order number and quantity.
    ''' </summary>
    Private Sub GeneraWindowPrelievoPerProduzioneConBarCode_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, _
                                                                                 ByVal Ordine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione)
        Try

            'Impostazione del Look nuovo design con immagine
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            Dim RigaTabella As New TableRow
            Dim CellComp As New TableCell
            CellComp.Width = Unit.Pixel(60)
            Dim ImgButton As New HtmlGenericControl("DIV")
            ImgButton.Attributes.Add("Class", "IconDiv " + Login.Icona)
            CellComp.Controls.Add(ImgButton)
            RigaTabella.Cells.Add(CellComp)

            CellComp = New TableCell
            CellComp.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazioneprelievoperproduzioneconbarcode") Then
                CellComp.Text = Language.Item("spiegazioneprelievoperproduzioneconbarcode")
            Else
                CellComp.Text = "spiegazioneprelievoperproduzioneconbarcode"
            End If
            RigaTabella.Cells.Add(CellComp)

            CellComp = New TableCell
            CellComp.CssClass = "BlueCell"
            ' Cell text is rendered without encoding, so the font tag takes effect. N0 rounds to a
            ' whole number with group separators; for example, 1234.5 shows as 1,235 under an
            ' English culture.
            CellComp.Text = " Ord. " & Ordine.NumeroOrdine & " " & Language.Item("qta") & " <font color=#000>" & (Ordine.Quantita).ToString("N0") & "</font>"
            RigaTabella.Cells.Add(CellComp)

            Tabella.Rows.Add(RigaTabella)

            Window.Controls.Add(Tabella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Five header columns sized 39, 10, 39, 10 and 2 percent, totalling 100. The third and fifth
    ''' have no caption. Any error is logged and Nothing is returned, leaving the scroll table
    ''' without a header.
    ''' </summary>
    Private Function GeneraWindowPrelievoPerProduzioneConBarCode_Tabella_Header() As Table

        Try
            Dim Tabella As New Table
            Tabella.CssClass = "CoolGridSmall"
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0
            'Intestazione     
            Dim RigaTabella As New TableRow
            RigaTabella.CssClass = "HeaderRow"
            Dim CellComp As New TableHeaderCell
            CellComp.Width = Unit.Percentage(39)
            If Language.ContainsKey("componente") Then
                CellComp.Text = Language.Item("componente")
            Else
                CellComp.Text = "componente"
            End If
            RigaTabella.Cells.Add(CellComp)

            CellComp = New TableHeaderCell
            CellComp.Width = Unit.Percentage(10)
            If Language.ContainsKey("necessaria") Then
                CellComp.Text = Language.Item("necessaria")
            Else
                CellComp.Text = "necessaria"
            End If
            RigaTabella.Cells.Add(CellComp)

            CellComp = New TableHeaderCell
            CellComp.Width = Unit.Percentage(39)
            CellComp.Text = ""
            RigaTabella.Cells.Add(CellComp)

            CellComp = New TableHeaderCell
            CellComp.Width = Unit.Percentage(10)
            If Language.ContainsKey("qprelevata") Then
                CellComp.Text = Language.Item("qprelevata")
            Else
                CellComp.Text = "qprelevata"
            End If
            RigaTabella.Cells.Add(CellComp)

            CellComp = New TableHeaderCell
            CellComp.Width = Unit.Percentage(2)
            CellComp.Text = ""
            RigaTabella.Cells.Add(CellComp)

            Tabella.Rows.Add(RigaTabella)

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
End Class
