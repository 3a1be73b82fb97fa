' Queues product label print jobs and builds the printer-configuration popup for the labels user
' control. StampaEtichetteDaProdotto reads the product, print configuration, sheet format,
' optional element, quantities and lot from the request. When needed it creates a fictitious lot
' and a label row and commits them, then queues print documents in a second transaction according
' to the format's label software. Reads go through DBDataRead, writes and lot rereads through
' DBdata inside DbTrans, and DBSys only feeds print-parameter and report building.
' GeneraWindowConfigStampanti assembles a WebWindow from the toolbar, intro-table and header-table
' builders, and every method here logs exceptions through Utility.LogRecord instead of rethrowing.
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports ControlliGrafici


Partial Public Class OperazioniEtichette
    Inherits System.Web.UI.UserControl
#Region "AzioniAPP"
    ''' <summary>
    ''' STAMPA ETICHETTE DA PRODOTTO
    ''' </summary>
    ''' <param name="DBDataRead">DB Infinity in letture</param>
    ''' <param name="DBSys">DB Sys</param>
    ''' <param name="DBdata">DB Infinity </param>
    ''' <returns>TRUE SO TUTTO E' ANDATO BENE, FALSE ALTRIMENTI </returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 07-02-2018  Creata
    ''' </history>
    Private Function StampaEtichetteDaProdotto(ByRef DBDataRead As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection) As Boolean
        ' Declared outside the Try so the Catch block can roll back whichever transaction is open
        ' when a step fails.
        Dim DbTrans As Odbc.OdbcTransaction = Nothing
        Try
            DbTrans = DBdata.BeginTransaction
            Dim QtaRiga As Decimal = 0
            Dim QtaEtichette As Integer = 0
            Dim contatoreprogressivo As Integer = 0
            ' RECUPERO DATI E CONTROLLI
            ' 1) PRODOTTO
            Dim prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBDataRead, Trim(Request.Item("codprodotto") & ""), False, False)
            ' A missing product comes back with an empty Codice rather than Nothing, so the code
            ' is tested; the requested code goes into the message so the log shows which product
            ' failed.
            If Trim(prodotto.Codice & "") = "" Then Throw New Exception("er_PrelevaProdotto_" & Trim(Request.Item("codprodotto") & ""))
            ' 2) CONFIGURAZIONE STAMPA
            Dim confstampa As PWKernel.FunzioniStampe.ConfigurazioneStampa = FunzioniStampe.RecuperaConfigurazioneDaChiaveToPrint(DBDataRead, CInt(Trim(Request.Item("chiaveriga") & "")), Login.Utente)
            ' A non-positive key means no configuration was found for this key and user. CInt
            ' above already throws on an empty or non-numeric chiaveriga, which also ends in the
            ' Catch and a False result.
            If confstampa.Chiave <= 0 Then Throw New Exception("er_RecuperaConfigurazioneDaChiave_ " & Trim(Request.Item("chiaveriga") & ""))
            ' 3) FORMATO FOGLIO
            Dim formato As PWKernel.FunzioniStampe.FormatoFoglio = FunzioniStampe.RecuperaFormatoFoglio(DBDataRead, Trim(confstampa.Formato & ""))
            ' The format is looked up by the configuration's Formato; as with the product, an
            ' empty Codice is the not-found signal.
            If Trim(formato.Codice & "") = "" Then Throw New Exception("er_RecuperaFormatoFoglio_KConfEtich" & confstampa.Chiave)
            ' 4) ELEMENTO
            Dim elemento As PWKernel.FunzioniElementi.AnagraficaElementi = New PWKernel.FunzioniElementi.AnagraficaElementi
            ' The element is optional; without codiceelemento the empty AnagraficaElementi built
            ' above is what reaches CostruisciParametriStampa.
            If Request("codiceelemento").IsNotEmpty Then
                elemento = FunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, Request("codiceelemento"))
                If Trim(elemento.Codice & "") = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Request("codiceelemento"))
            End If
            ' 5) QUANTITA'
            QtaRiga = 0
            QtaEtichette = 0
            ' Quantity fields are named after the configuration key, so key 12 reads qtanew_12 and
            ' qtaetich_12. Commas are turned into dots before parsing with FormatoDecimali, so an
            ' entry of 2,5 is parsed from 2.5.
            If Trim(Request("qtanew_" & confstampa.Chiave) & "") <> "" Then QtaRiga = Decimal.Parse(Request("qtanew_" & confstampa.Chiave).Replace(",", "."), FormatoDecimali)
            ' Integer.Parse throws on a fractional label count such as 2.5, which fails the whole
            ' call and returns False.
            If Trim(Request("qtaetich_" & confstampa.Chiave) & "") <> "" Then QtaEtichette = Integer.Parse(Request("qtaetich_" & confstampa.Chiave))
            ' 6) DATI INSERITI/VALIDATI
            Dim LottoProduzione As Integer = 0
            ' A lot of 0 means no production lot; it is also what an empty field leaves in place.
            If Trim(Request("lotto") & "") <> "" Then LottoProduzione = Integer.Parse(Trim(Request("lotto") & ""))
            Dim fittizio As Boolean = False
            ' Boolean.Parse accepts only true or false in any letter case; any other non-empty
            ' value throws and aborts the print.
            If Trim(Request("checkfittizio") & "") <> "" Then
                If Boolean.Parse(Trim(Request("checkfittizio") & "")) Then
                    fittizio = True
                End If
            End If
            Dim parametricontrollo As PWKernel.FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBDataRead, Trim(prodotto.Codice & ""))
            ' SE IL PRODOTTO E' CONTROLLATO O TRACCIATO .... GESTISCO LA QUANTITA' CALCOLATA IN INFINITY
            ' SENO' VUOL DIRE CHE LA QUANTITA' E' STATA MODIFICATA E NOI SCRIVIAMO NELLE ETICHETTE QUELLA INSERITA PER ESTERNO
            If parametricontrollo.Chiave > 0 Then
                ' A fictitious lot is used only when the product has quality parameters, is traced
                ' or checked on entry, and the checkbox is set; in every other case the lot from
                ' the request is kept as is.
                If parametricontrollo.Tracciabilita OrElse parametricontrollo.controllaIngresso Then
                    ' SE SONO IN TRACCIABILITA PRODOTTO E CI SONO LUOGHI DI PRODUZIONE GESTISCO AMCHE LE ETICHETTE 
                    If fittizio Then
                        ' An existing manual fictitious lot for the product, with empty external
                        ' lot fields, is reused, so repeated prints for the same product share one
                        ' lot.
                        Dim testatafittizia As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DBDataRead, Trim(prodotto.Codice & ""), PWKernel.FunzioniControlloQualita.TipoLotto.ProdottoFittizioManuale, "", "")
                        If testatafittizia.Chiave = 0 Then
                            Dim magprelievo As String = ""
                            If Trim(prodotto.MagazzinoPrelievoDefault & "") <> "" Then magprelievo = prodotto.MagazzinoPrelievoDefault
                            ' Warehouse fallback: the product's default pick warehouse, else the
                            ' MAGAZZINOPRINCIPALE company parameter when present and not blank,
                            ' else an empty string.
                            If Trim(magprelievo & "") = "" Then If Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") Then If (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").trim <> "" Then magprelievo = Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
                            ' The lot date is the current date packed as an eight-digit
                            ' year-month-day integer. The new row is reread through DbTrans
                            ' because it is not committed yet.
                            Dim idff As Integer = FunzioniControlloQualita.InserisciTestataLotto(DBdata, DbTrans, PWKernel.FunzioniControlloQualita.TipoLotto.ProdottoFittizioManuale, "", "", Trim(prodotto.Codice & ""), magprelievo, Integer.Parse(Date.Now.ToString("yyyyMMdd")), 0, Decimal.Zero, PWKernel.FunzioniControlloQualita.TipoRiferimentoOrigineLotto.nessuno)
                            If idff <= 0 Then Throw New Exception("er_InserisciTestataLotto")
                            testatafittizia = FunzioniControlloQualita.RecuperaTestataLotto(DBdata, DbTrans, idff)
                        End If
                        If testatafittizia.Chiave = 0 Then Throw New Exception("er_TestataLottoFittizio")
                        ' The fictitious lot key replaces any lot number typed in the request.
                        LottoProduzione = testatafittizia.Chiave
                    End If
                End If
            End If
            ' With no lot, testata stays a freshly constructed empty object, and the Seagull
            ' branch later reads its MagazzinoOrigine as it is.
            Dim testata As PWKernel.FunzioniControlloQualita.TestataLotto = New PWKernel.FunzioniControlloQualita.TestataLotto
            If LottoProduzione > 0 Then
                ' THROW STRUTTURA
                testata = FunzioniControlloQualita.RecuperaTestataLotto(DBdata, DbTrans, LottoProduzione)
                If testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLotto_" & LottoProduzione)
            End If
            ' 7) ETICHETTA
            Dim TaaEtich As Integer = 0
            Dim CntEtich As Integer = 0
            Dim elencoetich As ArrayList = FunzioniEtichette.RecuperaEtichette_DaChiaveTestataLottoProdottoNoRif(DBDataRead, LottoProduzione, Trim(prodotto.Codice & ""))
            ' Nothing is treated as a lookup failure, while an empty list only means no label
            ' exists yet for this lot and product.
            If elencoetich Is Nothing Then Throw New Exception("er_RecuperaEtichette_DaChiaveTestataLottoProdottoNoRif_" & LottoProduzione & "_" & Trim(prodotto.Codice & ""))
            ' Only the first label returned is used; its Progressivo becomes the base that later
            ' label numbers are added to.
            For Each etich As PWKernel.FunzioniEtichette.Etichetta In elencoetich
                TaaEtich = etich.Chiave
                CntEtich = etich.Progressivo
                Exit For
            Next
            ' No existing label: a finished-product label is created with container NR and the row
            ' quantity, and CntEtich stays 0.
            If TaaEtich <= 0 Then
                ' INSERIMENTO ETICHETTA PRODOTTO FINITO E RIFERIMENTO ORIGINE 
                ' ENTRAMBI A 0 CONTENITORE NULLO
                TaaEtich = FunzioniEtichette.InserisciEtichetta(DBdata, DbTrans, PWKernel.FunzioniEtichette.TipoEtichetta.PF, Trim(prodotto.Codice & ""), LottoProduzione, "NR", QtaRiga,
                                                                              PWKernel.FunzioniEtichette.TipoRiferimento.NessunRiferimento, 0, 0, "", "", "")
                If TaaEtich <= 0 Then Throw New Exception("er_inserisciEtichetta_prod_" & confstampa.Prodotto)
            End If
            ' Committing here makes the lot and label permanent before printing. A later failure
            ' rolls back only the print-queue transaction opened next, so the lot and label
            ' remain.
            DbTrans.Commit()
            DbTrans = DBdata.BeginTransaction
            Dim SscCcEtich As String = ""
            Dim SscCcDoc As String = ""
            Dim DatiEti As PWKernel.FunzioniEtichette.LabelPallet = Nothing
            Dim ZazioneId As PWKernel.FunzioniEtichette.AzionePalletID = Nothing
            ' A zero row quantity or label count skips printing entirely, yet the method still
            ' commits and returns True.
            If QtaRiga > 0 AndAlso QtaEtichette > 0 Then
                Select Case formato.Software
                    Case PWKernel.FunzioniStampe.SoftwareEtichetta.TAPWIN
                        ' NON PREVISTO DAL GESTIONALE
                    Case PWKernel.FunzioniStampe.SoftwareEtichetta.Pagnoni
                        ' One queue row per label, each with one copy and its own parameter
                        ' string. With QtaEtichette 3, contatoreprogressivo runs 1, 2, 3 and is
                        ' passed together with CntEtich.
                        For lll As Integer = 0 To QtaEtichette - 1
                            contatoreprogressivo = contatoreprogressivo + 1
                            SscCcDoc = ""
                            DatiEti = Nothing
                            ZazioneId = Nothing
                            ' The Inserimento action is handed to CostruisciParametriStampa, which
                            ' per the comment below inserts the pallet IDs.
                            If confstampa.UtilizzaPalletID Then ZazioneId = PWKernel.FunzioniEtichette.AzionePalletID.Inserimento
                            Dim parametristampa As String = ""
                            ' CREAZIONE PARAMETRI DI STAMPA E INSERIMENTO PALLETID DOCUMENTI DA STAMPARE 
                            If Not FunzioniStampe.CostruisciParametriStampa(DBSys, DBdata, DbTrans, Nothing, Nothing, Nothing, Nothing, Nothing, prodotto, QtaRiga, LottoProduzione,
                                                                                               ZazioneId, "", False, "GestioneProdotti", contatoreprogressivo, CntEtich, parametristampa, 0, "", "", elemento) Then Throw New Exception("er_CostruisciParametriStampa_" & prodotto.Codice)
                            If Not FunzioniStampe.InserisciDocumentoDaStampare(DBdata, DbTrans, "", confstampa.Stampante, "", 0, PWKernel.FunzioniStampe.Tipologia.EtichettaInfinity, QtaRiga, "", confstampa.Chiave, 1,
                                                                                         TaaEtich, confstampa.CodaStampa, confstampa.IncrementaEtich, parametristampa) Then Throw New Exception("er_InserisciDocumentoDaStampare_Prodotto_" & Trim(prodotto.Codice & ""))
                            ' SE PREVISTO SETTO TAA STAMPATA
                            If confstampa.IncrementaEtich Then
                                ' Each queued label marks one more printed label on TaaEtich, so
                                ' three labels make three calls.
                                If Not FunzioniEtichette.SettaEtichetteStampate(DBdata, DbTrans, TaaEtich, 1) Then Throw New Exception("er_SettaEtichetteStampate_" & TaaEtich)
                            End If
                        Next
                    Case PWKernel.FunzioniStampe.SoftwareEtichetta.BarTender
                        ' A single queue row carries QtaEtichette as the copy count with no
                        ' parameter string, so the progressive counter is not advanced on this
                        ' path.
                        If Not FunzioniStampe.InserisciDocumentoDaStampare(DBdata, DbTrans, "", confstampa.Stampante, "", 0, PWKernel.FunzioniStampe.Tipologia.EtichettaInfinity, QtaRiga, "" & 0, confstampa.Chiave, QtaEtichette, TaaEtich, confstampa.CodaStampa, confstampa.IncrementaEtich) Then Throw New Exception("er_InserisciDocumentoDaStampare_" & confstampa.Prodotto)
                    Case PWKernel.FunzioniStampe.SoftwareEtichetta.Seagull
                        ' One PDF is generated and queued for each label requested.
                        For lll As Integer = 0 To QtaEtichette - 1
                            contatoreprogressivo = contatoreprogressivo + 1
                            SscCcEtich = ""
                            SscCcDoc = ""
                            DatiEti = Nothing
                            ZazioneId = Nothing
                            If confstampa.UtilizzaPalletID Then
                                ' PALLETID UNIVOCO
                                SscCcEtich = FunzioniEtichette.CalcolaContatorePalletID(testata.MagazzinoOrigine)
                                SscCcDoc = Trim(testata.MagazzinoOrigine & "")
                                ZazioneId = PWKernel.FunzioniEtichette.AzionePalletID.Inserimento
                                If Trim(SscCcEtich & "") = "" Then Throw New Exception("er_palletidvuoto")
                                ' The label number is contatoreprogressivo + CntEtich, so with an
                                ' existing progressivo of 10 and three labels the rows get 11, 12
                                ' and 13; the same number is passed to the report and the PDF
                                ' name.
                                If FunzioniEtichette.InserisciLabelPallet(DBdata, DbTrans, Trim(prodotto.Codice & ""), LottoProduzione, 0, contatoreprogressivo + CntEtich, QtaRiga,
                                                                          SscCcEtich, SscCcDoc, "", "", "", "", "", "", ZazioneId, "GestioneProdotti", Login.Utente) <= 0 Then Throw New Exception("er_InserisciLabelPallet_" & SscCcEtich)
                            End If
                            ' CONTROLLO FORMATO ETCHSTUDIO....
                            Dim allegatoprinting As String = ""
                            ' ETICHETTAORDINE uses its own report builder fed with the dictionary
                            ' folder; every other format goes through the generic PWReport
                            ' product-label report.
                            Select Case confstampa.Formato
                                Case "ETICHETTAORDINE"
                                    Dim VELVORO_EtichettaOrdine As New GestioneOrdiniProduzione.VELVORO_EtichettaOrdine(Login)
                                    Call VELVORO_EtichettaOrdine.GeneraReportPDF_VELVORO(DBDataRead, DBSys, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"), allegatoprinting, 0, 0, "", 0, 0,
                                                                                   Trim(prodotto.Codice & ""), QtaRiga, contatoreprogressivo + CntEtich, LottoProduzione, SscCcEtich, fittizio, "GestioneProdotti")
                                    ' allegatoprinting is checked after the call, and an empty
                                    ' value is treated as a failed report.
                                    If allegatoprinting.Trim = "" Then Throw New Exception("er_GeneraReportPDF_VELVORO_PRdootto_" & Trim(prodotto.Codice & ""))
                                Case Else
                                    Dim parametristampa As String = ""
                                    ' CREAZIONE PARAMETRI DI STAMPA E INSERIMENTO PALLETID DOCUMENTI DA STAMPARE 
                                    If Not FunzioniStampe.CostruisciParametriStampa(DBSys, DBdata, DbTrans, Nothing, Nothing, Nothing, Nothing, Nothing, prodotto, QtaRiga, LottoProduzione,
                                                                                    ZazioneId, "", False, "GestioneProdotti", contatoreprogressivo, CntEtich, parametristampa, 0, "", "", elemento) Then Throw New Exception("er_CostruisciParametriStampa_" & prodotto.Codice)
                                    Dim param As New Hashtable
                                    param.Add("parametristampa", parametristampa)
                                    Dim Report As New PWReport.PWReport(Login, ListaFunzioni, ListaParametri)
                                    ' In the file name, + binds tighter than &, so the numbers are
                                    ' summed first: product X with counter 2 and CntEtich 10 gives
                                    ' EtichProd_X_12.
                                    allegatoprinting = Report.GeneraPDF(PWReport.PWReport.TipoStampa.EtichettaProdotto, formato.NomeFile, Login.Lingua, Login.NazioneAzienda, TaaEtich, "EtichProd_" & prodotto.Codice & "_" & contatoreprogressivo + CntEtich, False, param, "", "")
                                    If Trim(allegatoprinting & "") = "" Then Throw New Exception("er_GeneraPDF_EtichProd")
                            End Select
                            If allegatoprinting <> "" Then
                                ' inserisco il direttino di stampa
                                If Not FunzioniStampe.InserisciDocumentoDaStampare(DBdata, DbTrans, allegatoprinting, confstampa.Stampante, "", 0, PWKernel.FunzioniStampe.Tipologia.EtichettaInfinity, 1, "" & 0, confstampa.Chiave, 1, TaaEtich, confstampa.CodaStampa, confstampa.IncrementaEtich) Then Throw New Exception("er_InserisciDocumentoDaStampare_Prodotto_" & Trim(prodotto.Codice & ""))
                                ' SE PREVISTO SETTO TAA STAMPATA
                                If confstampa.IncrementaEtich Then
                                    If Not FunzioniEtichette.SettaEtichetteStampate(DBdata, DbTrans, TaaEtich, 1) Then Throw New Exception("er_SettaEtichetteStampate_" & TaaEtich)
                                End If
                            End If
                        Next
                End Select
            End If
            ' Commits the print-queue rows and label counters as one unit; a failure on any label
            ' discards all labels of this call.
            DbTrans.Commit()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' Only the transaction open at the moment of failure is rolled back; the one committed
            ' after the label step is not affected.
            If DbTrans IsNot Nothing Then DbTrans.Rollback()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the printer-configuration popup inside the element named by the container2 request
    ''' value and adds it to this control.
    ''' </summary>
    Private Sub GeneraWindowConfigStampanti()
        Try
            Dim Window As New WebWindow.WebWindow(Login, "windowconfigstampanti", True, Request.Item("container2"))
            ' When the language dictionary lacks the key, the key itself is shown as the title;
            ' every other label in this section follows the same rule.
            If Language.ContainsKey("configurastampante") Then Window.Title = Language.Item("configurastampante") Else Window.Title = "configurastampante"
            Window.Width = 600
            Window.Height = 350
            ' INTESTAZIONE
            GeneraWindowConfigStampanti_Toolbar(Window)
            GeneraWindowConfigStampanti_Tabella_Intestazione(Window)
            ' Closing the window deactivates the key lists registered under the same ids used by
            ' the window and its toolbar, so F2 stops reaching the hidden toolbar.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowconfigstampanti');DeActivateFunctionKeyList('toolwindowconfigstampanti');"
            Me.Controls.Add(Window)
            'CREAZIONE INTESTAZIONE TABELLA
            TableHeader(Window)
            'CREAZIONE BODY TABELLA
            TableBody(Window)
            ' The keyboard manager is bound to toolwindowconfigstampanti, the toolbar id, with no
            ' button list of its own.
            Dim myWindowKeyManager As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowconfigstampanti")
            Me.Controls.Add(myWindowKeyManager)
            ' The variable is reused, but each div is added before reassignment, so both
            ' container4 and container5 end up on the page.
            Dim containerWindow4 As System.Web.UI.HtmlControls.HtmlGenericControl
            containerWindow4 = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            containerWindow4.ID = "container4"
            Me.Controls.Add(containerWindow4)
            containerWindow4 = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            containerWindow4.ID = "container5"
            Me.Controls.Add(containerWindow4)
        Catch ex As Exception
            ' Errors are only logged, so a failure leaves whatever controls were already added.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub GeneraWindowConfigStampanti_Toolbar(ByRef Window As WebWindow.WebWindow)
        Try
            ' The toolbar id must match the one used by the keyboard manager and the close
            ' handler.
            Dim ToolBarButtonsList As New ToolBar(Login, "toolwindowconfigstampanti", True, ToolBar.AttivaStutturaTastiFunzione.NonAttivare)
            Dim nomeWindowTool As String = ""
            If Language.ContainsKey("aggiungistampante") Then nomeWindowTool = Language.Item("aggiungistampante") Else nomeWindowTool = "aggiungistampante"
            ' The request is rebuilt from the current app and page with the aggiungistampante
            ' action, then passed through GeneraUrl before being used.
            Dim UrlParameters As String = "app=" & Request("app")
            UrlParameters = UrlParameters & "&page=" & Request("page")
            UrlParameters = UrlParameters & "&azione=aggiungistampante"
            GeneraUrl(UrlParameters, True, True, True, False)
            ' JavaScriptStringEncode escapes quotes so the URL and container id can sit inside
            ' single-quoted JavaScript literals; the button deactivates the popup's keys, then
            ' posts the request into container2, and it is bound to F2.
            ToolBarButtonsList.AddButton("DeActivateActionKeyList('windowconfigstampanti');DeActivateFunctionKeyList('toolwindowconfigstampanti');AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(UrlParameters) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST','windowconfigstampanti');", "ButtonAdd", nomeWindowTool, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F2Key, Nothing)
            Window.Controls.Add(ToolBarButtonsList)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a one-row intro table: a 60-pixel gear icon cell and a cell with the localized
    ''' explanation text.
    ''' </summary>
    Private Sub GeneraWindowConfigStampanti_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim TabellaIntestazione As New System.Web.UI.WebControls.Table
            TabellaIntestazione.CssClass = "WhiteTable"
            TabellaIntestazione.Width = Web.UI.WebControls.Unit.Percentage(100)
            TabellaIntestazione.CellPadding = 3
            TabellaIntestazione.CellSpacing = 3

            Dim TH As System.Web.UI.WebControls.TableRow
            Dim tc As System.Web.UI.WebControls.TableCell
            TH = New System.Web.UI.WebControls.TableRow()
            tc = New System.Web.UI.WebControls.TableCell()
            tc.Width = Web.UI.WebControls.Unit.Pixel(60)
            Dim node As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            node.Attributes.Add("Class", "IconDiv Ingranaggio")
            tc.Controls.Add(node)
            TH.Cells.Add(tc)

            tc = New System.Web.UI.WebControls.TableCell()
            tc.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazioneconfigstampanti") Then tc.Text = Language.Item("spiegazioneconfigstampanti") Else tc.Text = "spiegazioneconfigstampanti"
            TH.Cells.Add(tc)
            TabellaIntestazione.Rows.Add(TH)

            Window.Controls.Add(TabellaIntestazione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the grid header row; the column widths 8, 24, 29, 29 and 10 percent add up to 100.
    ''' </summary>
    Private Sub TableHeader(ByRef Window As WebWindow.WebWindow)
        Try
            Dim TabellaMenu As New System.Web.UI.WebControls.Table
            TabellaMenu.CssClass = "CoolGridSmall"
            TabellaMenu.Width = Web.UI.WebControls.Unit.Percentage(100)
            TabellaMenu.CellPadding = 0
            TabellaMenu.CellSpacing = 0

            Dim TH As New System.Web.UI.WebControls.TableRow
            Dim tc As New System.Web.UI.WebControls.TableHeaderCell
            TH.CssClass = "HeaderRow"
            tc.Width = Web.UI.WebControls.Unit.Percentage(8)
            If Language.ContainsKey("stato") Then
                tc.Text = Language.Item("stato")
            Else
                tc.Text = "stato"
            End If
            TH.Cells.Add(tc)

            tc = New System.Web.UI.WebControls.TableHeaderCell
            tc.Width = Web.UI.WebControls.Unit.Percentage(24)
            If Language.ContainsKey("utente") Then
                tc.Text = Language.Item("utente")
            Else
                tc.Text = "utente"
            End If
            TH.Cells.Add(tc)

            tc = New System.Web.UI.WebControls.TableHeaderCell
            tc.Width = Web.UI.WebControls.Unit.Percentage(29)
            If Language.ContainsKey("stampanteori") Then
                tc.Text = Language.Item("stampanteori")
            Else
                tc.Text = "stampanteori"
            End If
            TH.Cells.Add(tc)

            tc = New System.Web.UI.WebControls.TableHeaderCell
            tc.Width = Web.UI.WebControls.Unit.Percentage(29)
            If Language.ContainsKey("stampante") Then
                tc.Text = Language.Item("stampante")
            Else
                tc.Text = "stampante"
            End If
            TH.Cells.Add(tc)

            ' The fifth column has no title.
            tc = New System.Web.UI.WebControls.TableHeaderCell
            tc.Width = Web.UI.WebControls.Unit.Percentage(10)
            TH.Cells.Add(tc)

            TabellaMenu.Rows.Add(TH)

            Window.Controls.Add(TabellaMenu)

        Catch ex As Exception
            ' A failure here is logged and leaves the window without a header row.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

End Class
