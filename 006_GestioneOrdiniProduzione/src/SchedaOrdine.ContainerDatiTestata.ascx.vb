' Builds the header tab of the production order card and the data container that the other tabs
' fill through AJAX. StampaTabellaTestata opens its own ODBC connection and adds the toolbar
' first. It then adds a scroll table whose body stacks an order-state block and a reference block,
' each filled by helper methods that share that open connection. StampaTabella_ContainerDati turns
' the requested tab into a query string for AjaxExecute. The query goes either to this app's page
' with a tab-specific action or, for quality control, labels and extra parameters, to another app
' that receives this control's data div as its target container. Each method logs any exception
' with the current user and does not rethrow it.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan.WebPageTools
Imports TelnoVan.Extensions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.Odbc
Imports ControlliGrafici
Imports SelezionaData
Imports TelnoVan
Imports PWKernel
Imports System.Web.UI.DataVisualization.Charting
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniControlloQualita
Imports PWKernel.FunzioniOrdiniVendita
Imports PWKernel.FunzioniAnagrafiche


Partial Public Class SchedaOrdine
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"

#End Region


#Region "Tabella"

    ''' <summary>
    ''' Returns an empty data div and adds a script that fills it by AJAX for the tab named in the
    ''' request (query string or the form AjaxExecute posts). DBData must be open for the quality-control case. Ordine must already be
    ''' loaded for the quality-control, label and extra-parameter tabs. Any exception is logged and
    ''' Nothing is returned.
    ''' </summary>
    Private Function StampaTabella_ContainerDati(ByRef DBData As OdbcConnection) As HtmlGenericControl

        Try

            ' The div is returned empty, and its content arrives only when the script added below
            ' runs AjaxExecute on the client.
            Dim ContainerTableDati As New HtmlGenericControl("DIV")
            ContainerTableDati.ID = "ContainerTableDati"

            Dim FunzioneDaCaricare As String = ""
            ' Concatenating with "" turns a missing tab parameter into an empty string. An unknown
            ' or empty tab matches no case, so the script still posts an empty query to the div.
            Select Case Request("tab") & ""
                Case "testata"
                    ' Same-app tabs pass the request's app and page through unchanged and differ
                    ' only in the azione value, plus any extra values the tab forwards from the
                    ' request.
                    FunzioneDaCaricare = "app=" & Request("app")
                    FunzioneDaCaricare &= "&page=" & Request("page")
                    FunzioneDaCaricare &= "&azione=caricatabellatestata"
                    GeneraUrl(FunzioneDaCaricare, True, True, True, True)
                Case "dettagli"
                    FunzioneDaCaricare = "app=" & Request("app")
                    FunzioneDaCaricare &= "&page=" & Request("page")
                    FunzioneDaCaricare &= "&azione=caricatabelladettagli"
                    FunzioneDaCaricare &= "&fasiaperte=" & Request("fasiaperte")
                    FunzioneDaCaricare &= "&specopen=" & (Request("specopen") & "").Trim()
                    FunzioneDaCaricare &= "&fasiaperte=" & (Request("fasiaperte") & "").Trim()
                    GeneraUrl(FunzioneDaCaricare, True, True, True, True)
                Case "descfasiprod"
                    FunzioneDaCaricare = "app=" & Request("app")
                    FunzioneDaCaricare &= "&page=" & Request("page")
                    FunzioneDaCaricare &= "&azione=caricatabelladescfasiprod"
                    GeneraUrl(FunzioneDaCaricare, True, True, True, True)
                Case "distinta"
                    FunzioneDaCaricare = "app=" & Request("app")
                    FunzioneDaCaricare &= "&page=" & Request("page")
                    FunzioneDaCaricare &= "&azione=caricatabelladistinta"
                    GeneraUrl(FunzioneDaCaricare, True, True, True, True)
                Case "seriali"
                    FunzioneDaCaricare = "app=" & Request("app")
                    FunzioneDaCaricare &= "&page=" & Request("page")
                    FunzioneDaCaricare &= "&azione=caricatabellaseriali"
                    GeneraUrl(FunzioneDaCaricare, True, True, True, True)
                Case "imballi"
                    FunzioneDaCaricare = "app=" & Request("app")
                    FunzioneDaCaricare &= "&page=" & Request("page")
                    FunzioneDaCaricare &= "&azione=caricatabellaimballi"
                    GeneraUrl(FunzioneDaCaricare, True, True, True, True)
                Case "allegati"
                    FunzioneDaCaricare = "app=" & Request("app")
                    FunzioneDaCaricare &= "&page=" & Request("page")
                    FunzioneDaCaricare &= "&azione=caricatabellaallegati"
                    ' The attachments tab forwards the document type and image type from the
                    ' current request, so the reloaded table keeps the same filters.
                    FunzioneDaCaricare &= "&tipodocumento=" & Request("tipodocumento")
                    FunzioneDaCaricare &= "&tipoimmagine=" & Request("tipoimmagine")
                    GeneraUrl(FunzioneDaCaricare, True, True, True, True)
                Case "note"
                    FunzioneDaCaricare = "app=" & Request("app")
                    FunzioneDaCaricare &= "&page=" & Request("page")
                    FunzioneDaCaricare &= "&azione=caricatabellanote"
                    GeneraUrl(FunzioneDaCaricare, True, True, True, True)
                Case "controlloqualita"

                    'Devo recuperare la chiave del controllo di produzione
                    Dim ChiaveControlloProduzione As Integer = 0
                    ' The key stays 0 unless every step finds a record. The steps are a lot header
                    ' for this order number and product, its stock in warehouse "ST", a
                    ' process-control record for that stock, a non-blank control phase, and that
                    ' phase flagged as stamping. For example, a control with key 42 on a phase
                    ' that is not stamping still sends chiavecontrollo=0.
                    Dim TestataLotto As FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoInterno(DBData, Ordine.NumeroOrdine, Ordine.CodiceProdotto)
                    If TestataLotto.Chiave > 0 Then
                        Dim GiacenzeLotto As FunzioniControlloQualita.GiacenzaLotto = FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, TestataLotto.Chiave, "ST")
                        If GiacenzeLotto.Chiave > 0 Then
                            Dim ControlloQualita As FunzioniControlloQualita.ControlloQualitaLotti = FunzioniControlloQualita.RecuperaControlloQualitaLottiDaChiaveLottoGiacenze(DBData, GiacenzeLotto.Chiave, FunzioniControlloQualita.TipoControllo.CQ_CONTROLLIPROCESSO)
                            If ControlloQualita.Chiave > 0 Then
                                If (ControlloQualita.FaseControllo & "").Trim() <> "" Then
                                    Dim FullFaseControllo As FunzioniAnagrafiche.AnagraficaFasediProduzione = FunzioniAnagrafiche.RecuperaAnagraficaFasediProduzione(DBData, (ControlloQualita.FaseControllo & "").Trim())
                                    ' An unknown phase code throws, and the catch below logs it,
                                    ' so the whole method returns Nothing instead of the div.
                                    If (FullFaseControllo.Codice & "").Trim() = "" Then
                                        Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & (ControlloQualita.FaseControllo & "").Trim())
                                    End If
                                    If FullFaseControllo.isStampaggio Then
                                        ChiaveControlloProduzione = ControlloQualita.Chiave
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Cross-app tabs name the target app and page explicitly and pass the
                    ' container ids, so the other app's table can render into this control's div.
                    ' The origine value carries this request's app name.
                    FunzioneDaCaricare = "app=GestioneControlloQualita"
                    FunzioneDaCaricare &= "&page=19"
                    FunzioneDaCaricare &= "&azione=caricatabella"
                    FunzioneDaCaricare &= "&chiavecontrollo=" & ChiaveControlloProduzione
                    FunzioneDaCaricare &= "&container1=" & ClientID & "_ContainerTableDati"
                    FunzioneDaCaricare &= "&container2=" & Request("container2")
                    FunzioneDaCaricare &= "&container3=" & Request("container3")
                    FunzioneDaCaricare &= "&origine=" & Request("app")
                    ' The first GeneraUrl flag is False only for these cross-app queries, while
                    ' every same-app query passes True.
                    GeneraUrl(FunzioneDaCaricare, False, True, True, True)
                Case "stampipressemescole"
                    FunzioneDaCaricare = "app=" & Request("app")
                    FunzioneDaCaricare &= "&page=" & Request("page")
                    FunzioneDaCaricare &= "&azione=caricatabellastampipressemescole"
                    GeneraUrl(FunzioneDaCaricare, True, True, True, True)
                Case "reportordine"
                    FunzioneDaCaricare = "app=" & Request("app")
                    FunzioneDaCaricare &= "&page=" & Request("page")
                    FunzioneDaCaricare &= "&azione=caricatabellareportordine"
                    GeneraUrl(FunzioneDaCaricare, True, True, True, True)
                Case "etichette"
                    FunzioneDaCaricare = "app=GestioneEtichette"
                    FunzioneDaCaricare &= "&page=3"
                    FunzioneDaCaricare &= "&azione=caricatabella"
                    ' The label tab is keyed on the production-order reference type together with
                    ' this order's key, so Ordine must be loaded before this case runs.
                    FunzioneDaCaricare &= "&tiporiferimento=" & FunzioniEtichette.TipoRiferimentoEtichette.RiferimentoOrdineProduzione
                    FunzioneDaCaricare &= "&chiavetestatariferimento=" & Ordine.Chiave
                    FunzioneDaCaricare &= "&container1=" & Me.ClientID & "_ContainerTableDati"
                    FunzioneDaCaricare &= "&container2=" & Request("container2")
                    FunzioneDaCaricare &= "&container3=" & Request("container3")
                    GeneraUrl(FunzioneDaCaricare, False, True, True, True)
                Case "parametriagg"
                    FunzioneDaCaricare = "app=GestioneAnagrafiche"
                    FunzioneDaCaricare &= "&page=28"
                    FunzioneDaCaricare &= "&azione=caricatabella"
                    ' The extra-parameters tab sends a fixed provenance and the "modifica" mode
                    ' together with this order's key.
                    FunzioneDaCaricare &= "&provenienza=GestioneOrdiniProduzione"
                    FunzioneDaCaricare &= "&chiaveordine=" & Ordine.Chiave
                    FunzioneDaCaricare &= "&modalitascheda=" & "modifica"
                    FunzioneDaCaricare &= "&container1=" & Me.ClientID & "_ContainerTableDati"
                    FunzioneDaCaricare &= "&container2=" & Request("container2")
                    FunzioneDaCaricare &= "&container3=" & Request("container3")
            End Select

            Dim scriptblock As HtmlGenericControl = New HtmlGenericControl("SCRIPT")
            ' The target id is built to match the client id of the div returned below, which must be
            ' in the page before this script runs.
            scriptblock.InnerHtml = "AjaxExecute('" & FunzioneDaCaricare & "','" & HttpUtility.JavaScriptStringEncode(Me.ClientID & "_ContainerTableDati") & "','POST');"
            ' The script goes into this control's own Controls, not into the returned div, so the
            ' caller must place the div in the page for the target id to exist.
            Me.Controls.Add(scriptblock)

            Return ContainerTableDati

        Catch ex As Exception
            ' The caller receives Nothing on any failure, including the unknown-phase exception
            ' above, and must cope with a missing container.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    Private Sub StampaTabellaTestata()

        ' This method owns the connection. It is shared with the toolbar and both data helpers and
        ' is closed before the method returns.
        Dim DBData As New Odbc.OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The toolbar is added to Controls before the scroll table, so it renders above it.
            StampaTabellaTestata_ToolBar(DBData)

            Dim ScrollTableTestata As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrolltabletestata", 100, False, 0, True, True)
            Me.Controls.Add(ScrollTableTestata)

            ' CorpoScroll holds two rows, one per block. Each block is an inner table whose first
            ' column is a 30-pixel icon cell.
            Dim CorpoScroll As New Table
            CorpoScroll.CssClass = "PadTable"
            CorpoScroll.Width = Unit.Percentage(100)

            Dim CorpoScrollRow As New TableRow
            Dim CorpoScrollCell As New TableCell
            CorpoScrollCell.CssClass = "PadCell"

            Dim StatoOrdine As New Table
            StatoOrdine.CssClass = "PadWhiteTableOver"
            StatoOrdine.Width = Unit.Percentage(100)
            StatoOrdine.CellPadding = 3
            StatoOrdine.CellSpacing = 0

            Dim StatoOrdineRow As New TableRow
            Dim StatoOrdineCell As New TableCell
            StatoOrdineCell.Width = Unit.Pixel(30)
            StatoOrdineCell.CssClass = "CellaBordataInferiore"
            StatoOrdineCell.HorizontalAlign = HorizontalAlign.Center
            StatoOrdineCell.VerticalAlign = VerticalAlign.Top
            Dim StatoOrdineMini As New HtmlGenericControl("DIV")
            StatoOrdineMini.Attributes.Add("class", "ProcessoSmall")
            StatoOrdineCell.Controls.Add(StatoOrdineMini)
            StatoOrdineRow.Cells.Add(StatoOrdineCell)

            StatoOrdineCell = New TableCell
            StatoOrdineCell.CssClass = "CellaBordataInferiore"
            ' The order data rows come from StampaTabellaTestata_RigheDati, which uses the same
            ' open connection.
            StatoOrdineCell.Controls.Add(StampaTabellaTestata_RigheDati(DBData))
            StatoOrdineRow.Cells.Add(StatoOrdineCell)

            StatoOrdine.Rows.Add(StatoOrdineRow)
            CorpoScrollCell.Controls.Add(StatoOrdine)
            CorpoScrollRow.Cells.Add(CorpoScrollCell)
            CorpoScroll.Rows.Add(CorpoScrollRow)

            'Seconda tabella
            CorpoScrollRow = New TableRow
            CorpoScrollCell = New TableCell
            CorpoScrollCell.CssClass = "PadCell"


            Dim Referenza As New Table
            Referenza.CssClass = "PadWhiteTableOver"
            Referenza.Width = Unit.Percentage(100)
            Referenza.CellPadding = 3
            Referenza.CellSpacing = 0

            Dim ReferenzaRow As New TableRow
            Dim ReferenzaCell As New TableCell
            ReferenzaCell.Width = Unit.Pixel(30)
            ReferenzaCell.HorizontalAlign = HorizontalAlign.Center
            ReferenzaCell.VerticalAlign = VerticalAlign.Top

            Dim ReferenzaMini As New HtmlGenericControl("DIV")
            ReferenzaMini.Attributes.Add("class", "IconDivSmall " + Login.Icona)
            ReferenzaCell.Controls.Add(ReferenzaMini)
            ReferenzaRow.Cells.Add(ReferenzaCell)

            ReferenzaCell = New TableCell
            ReferenzaCell.CssClass = "BlueCell"
            ' The header label falls back to the raw key when the language dictionary has no entry
            ' for it.
            If Language.ContainsKey("referenza") Then
                ReferenzaCell.Text = Language("referenza")
            Else
                ReferenzaCell.Text = "referenza"
            End If
            ReferenzaRow.Cells.Add(ReferenzaCell)
            Referenza.Rows.Add(ReferenzaRow)

            ' The second row leaves the icon column empty, so the reference content lines up under
            ' the header text.
            ReferenzaRow = New TableRow
            ReferenzaCell = New TableCell
            ReferenzaRow.Cells.Add(ReferenzaCell)
            ReferenzaCell = New TableCell
            ReferenzaCell.CssClass = "CellaBordataInferiore"
            ReferenzaCell.Controls.Add(StampaTabellaTestata_Referenza(DBData))

            ReferenzaRow.Cells.Add(ReferenzaCell)
            Referenza.Rows.Add(ReferenzaRow)
            CorpoScrollCell.Controls.Add(Referenza)
            CorpoScrollRow.Cells.Add(CorpoScrollCell)
            CorpoScroll.Rows.Add(CorpoScrollRow)


            ' Body is set only after both rows are built. An exception before this point leaves
            ' the scroll table already added but without a body.
            ScrollTableTestata.Body = CorpoScroll


            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' This closes the connection only if it is still open, which covers exceptions thrown
            ' before the normal Close above.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub

    Private Sub StampaTabellaTestata_ToolBar(ByRef DBData As OdbcConnection)
        Try

            Dim ToolBar As New ToolBar(Login, "toolschedaordine_testata", False, ToolBar.AttivaStutturaTastiFunzione.Attiva)
            Dim onclick As String = ""
            Dim FunzioneDaCaricare As String = ""

            ' Buttons are added only in edit mode and only for an order that is not CHIUSO.
            ' Otherwise the toolbar is still added, but empty.
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica AndAlso Ordine.StatoOrdine <> FunzioniOrdiniProduzione.StatoOrdineProduzione.CHIUSO Then
                ' Buttons appear only when both the parameter and the function GESTISCIORDINE
                ' exist and parse as True. A Nothing value becomes "", and any value other than
                ' true or false makes Boolean.Parse throw. The catch below then logs it, and no
                ' toolbar is added at all.
                Dim VisualizzaDatiIni As Boolean = If(ListaParametri.ContainsKey("GESTISCIORDINE") AndAlso Boolean.Parse(If(ListaParametri("GESTISCIORDINE"), "")) AndAlso ListaFunzioni.ContainsKey("GESTISCIORDINE"), Boolean.Parse(If(ListaFunzioni("GESTISCIORDINE"), "")), False)
                If VisualizzaDatiIni Then
                    ' When MODALITAELCO is true, only the modify-order button is left out; the
                    ' other three buttons are still added.
                    If ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(ListaParametri("MODALITAELCO")) Then
                    Else
                        FunzioneDaCaricare = "app=" & Request("app")
                        FunzioneDaCaricare &= "&page=" & 2 '2 = SchedaOrdine
                        FunzioneDaCaricare &= "&azione=" & "modificaordine"
                        GeneraUrl(FunzioneDaCaricare, True, True, True, True)
                        ' The buttons post to container2 from the request, so their result
                        ' replaces that container rather than this control's data div. Each query goes
                        ' as it is into the quoted literal, where its GeneraUrl fragments run.
                        ToolBar.AddButton("AjaxExecute('" & FunzioneDaCaricare & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonModify", Language.Translate("modificaordine", ""), KeyboardManager.KeyboardButtonsFunction.None, Nothing)
                    End If


                    ' Both lookups use this order's key, and their results decide which kind of
                    ' reference the next button manages.
                    Dim ReferenzaRigaProd = FunzioniOrdiniProduzione.RecuperaReferenzaRiga(DBData, Ordine.Chiave)
                    Dim RigaOrdineVendita = FunzioniOrdiniVendita.RecuperaRigaOrdineVenditaDaOrdineProduzione(DBData, Ordine.Chiave, False)

                    FunzioneDaCaricare = "app=" & Request("app")
                    FunzioneDaCaricare &= "&page=" & 2 '2 = SchedaOrdine
                    FunzioneDaCaricare &= "&azione=" & "gestiscireferenze"
                    FunzioneDaCaricare &= "&chiaverigaordinevendita=" & CInt(RigaOrdineVendita.Chiave)
                    ' The reference is managed on the production order when that order already has
                    ' its own reference or no sales row is linked; otherwise it is managed on the
                    ' sales order. For example, a production reference key of 0 and a sales row
                    ' key of 15 send chiaverigaordinevendita=15 with tiporeferenza=ordinevendita.
                    ' With both keys at 0, the query sends 0 with ordineproduzione.
                    FunzioneDaCaricare &= "&tiporeferenza=" & If(ReferenzaRigaProd.Chiave > 0 OrElse RigaOrdineVendita.Chiave <= 0, "ordineproduzione", "ordinevendita")
                    GeneraUrl(FunzioneDaCaricare, True, True, True, True)
                    ToolBar.AddButton("AjaxExecute('" & FunzioneDaCaricare & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonPackage", Language.Translate("gestiscireferenze", ""), KeyboardManager.KeyboardButtonsFunction.None, Nothing)


                    FunzioneDaCaricare = "app=" & Request("app")
                    FunzioneDaCaricare &= "&page=" & 2 '2 = SchedaOrdine
                    FunzioneDaCaricare &= "&azione=" & "modificadescrizioneprodotto"
                    GeneraUrl(FunzioneDaCaricare, True, True, True, True)
                    ToolBar.AddButton("AjaxExecute('" & FunzioneDaCaricare & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonModify", Language.Translate("modificadescrizioneprodotto", ""), KeyboardManager.KeyboardButtonsFunction.None, Nothing)

                    FunzioneDaCaricare = "app=" & Request("app")
                    FunzioneDaCaricare &= "&page=" & 2 '2 = SchedaOrdine
                    FunzioneDaCaricare &= "&azione=" & "riallineadescrizioni"
                    GeneraUrl(FunzioneDaCaricare, True, True, True, True)
                    ToolBar.AddButton("AjaxExecute('" & FunzioneDaCaricare & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonRefresh", Language.Translate("riallineadescrizioni", ""), KeyboardManager.KeyboardButtonsFunction.None, Nothing)


                End If
            End If

            ' The toolbar is added whenever nothing above has thrown, even if no button was added.
            Me.Controls.Add(ToolBar)

        Catch ex As Exception
            ' An exception here leaves the toolbar out of the page, but StampaTabellaTestata still
            ' goes on to build the scroll table.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub


#End Region


End Class
