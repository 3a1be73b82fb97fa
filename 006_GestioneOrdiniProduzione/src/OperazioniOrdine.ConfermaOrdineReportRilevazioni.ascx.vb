' Partial code-behind of the production-order operations user control: setup, unlinking an order
' from its job, confirming a production order, and the production-readings and production-line
' report windows. InizializzaValori loads function and parameter maps for the request's app and
' builds the helper objects from Login. The other methods read those fields, so it has to run
' before them. ConfermaOrdineProduzione opens company and archive ODBC connections and runs a
' chain of checks; each check either throws to the logging catch or adds an alert window and
' stops. It then confirms the order and may queue work-sheet prints. The report windows render a
' filter form whose confirm button posts giornoda, giornoa and reparto back by AjaxExecute; the
' two report generators read those same request values.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports PWKernel
Imports TelnoVan
Imports TelnoVan.Extensions
Imports ControlliGrafici
Imports System.Globalization

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl
    ''' <summary>
    ''' Warehouse-module parameters, kept apart from ListaParametri because they are read for
    ''' "GestioneMagazzino" rather than for the current app.
    ''' </summary>
    Private ListaParametriMaga As Generic.Dictionary(Of String, String)
    Private FunzioniOrdiniVendita As FunzioniOrdiniVendita
    ''' <summary>
    ''' Used by GestisciSlegaCommessa, so it is Nothing until InizializzaValori has run.
    ''' </summary>
    Private FunzioniCommessa As FunzioniCommessa


    ''' <summary>
    ''' Fills the shared lists, helper objects and numeric settings in a fixed order inside one Try.
    ''' If any step throws, for example Integer.Parse on a non-numeric NUMERODECIMALI, the error is
    ''' only logged and every assignment after that step keeps its previous value.
    ''' </summary>
    Private Sub InizializzaValori()
        Try
            ListaFunzioni = Utility.GetFunctions(Request("app"), "", True, False)
            ListaParametri = Utility.GetParameters(Request("app"), "", True)
            ListaParametriMaga = Utility.GetParameters("GestioneMagazzino", "", True)

            FunzioniOrdiniProduzione = New FunzioniOrdiniProduzione(Login)
            FunzioniControlloQualita = New FunzioniControlloQualita(Login)
            FunzioniEtichette = New FunzioniEtichette(Login)
            FunzioniStampe = New FunzioniStampe(Login)
            FunzioniPegasoWeb = New FunzioniPegasoWeb(Login)
            FunzioniAnagrafiche = New FunzioniAnagrafiche(Login)
            FunzioniProdotti = New FunzioniProdotti(Login)
            FunzioniMagazzino = New FunzioniMagazzino(Login)
            FunzioniLogistica = New FunzioniLogistica(Login)
            FunzioniOrdiniVendita = New FunzioniOrdiniVendita(Login)
            FunzioniElementi = New FunzioniElementi(Login)
            FunzioniCommessa = New FunzioniCommessa(Login)
            FunzioniDocumentale = New FunzioniDocumentale(Login)

            ' A fresh NumberFormatInfo starts from culture-independent defaults; only the currency
            ' decimal separator is switched to a comma here, and the number decimal separator
            ' stays ".".
            FormatoDecimali = New NumberFormatInfo
            FormatoDecimali.CurrencyDecimalSeparator = ","
            NumeroDecimali = 2

            ' Quantity decimals default to 0 and price decimals to 2; the first comes from
            ' ListaParametri and the second from ListaFunzioni. For example,
            ' NUMERODECIMALIQUANTITA="3" gives 3, and a missing or blank key keeps 0.
            NumeroDecimaliQuantita = 0
            If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") Then
                ' Concatenating with "" turns a Nothing value into an empty string, so a null
                ' entry is treated like a blank one and skipped instead of reaching Integer.Parse.
                If (ListaParametri("NUMERODECIMALIQUANTITA") & "").Trim <> "" Then
                    NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))
                End If
            End If
            If ListaFunzioni.ContainsKey("NUMERODECIMALI") Then
                If (ListaFunzioni("NUMERODECIMALI") & "").Trim <> "" Then
                    NumeroDecimali = Integer.Parse(ListaFunzioni("NUMERODECIMALI"))
                End If
            End If
            ListaModuliEtich = Utility.GetUserModules("GestioneEtichette", True, False)
            MOSTRA_COMMESSA = False
            If ListaParametri.ContainsKey("MOSTRACOMMESSA") Then
                If (ListaParametri("MOSTRACOMMESSA") & "").Trim <> "" Then
                    ' Boolean.Parse accepts only "true" or "false" in any case. Any other text
                    ' throws and is logged by the catch below, which also leaves MOSTRA_COMMESSA
                    ' at False.
                    MOSTRA_COMMESSA = Boolean.Parse((ListaParametri("MOSTRACOMMESSA") & "").Trim)
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Unlinks the job from the requested production order, passing the fixed order type and 0 as
    ''' the last argument. It then opens the order card with the key the call returns. On failure
    ''' the same navigation is reused with an error tag in place of the key.
    ''' </summary>
    Private Sub GestisciSlegaCommessa()
        Try
            Dim ChiaveOrdine As String = FunzioniCommessa.SlegaCommessa(Request("chiaveordine"), TelnoVan.TelnoVan.TipoOrdine.ORDINE_PRODUZIONE, 0)
            VaiSchedaOrdine(ChiaveOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_GestisciSlegaCommessa")
        End Try
    End Sub

    ''' <summary>
    ''' The checks run in this order: order exists, bill-of-materials supply for the product and
    ''' line is confirmed, internal lot not already present, and the stamping-phase
    ''' press/mould/compound rules. Only after all of them does the order get confirmed. A throw
    ''' ends in the outer catch, which logs and returns to the order card. An Exit Try after adding
    ''' an alert skips the navigation, so the alert is what the user sees. Finally closes whichever
    ''' connections are still open.
    ''' </summary>
    Private Sub ConfermaOrdineProduzione()
        Dim ConnessioneAzienda As New OdbcConnection
        Dim ConnessioneUtente As New OdbcConnection
        Dim TransazioneAzienda As OdbcTransaction = Nothing
        Dim TransazioneUtente As OdbcTransaction = Nothing
        Try
            ConnessioneAzienda.ConnectionString = Login.DBAziendaString
            ConnessioneAzienda.Open()
            ConnessioneUtente.ConnectionString = Login.DBArchivioString
            ConnessioneUtente.Open()

            Dim ControlloOdM As Boolean = False
            ' A key of 0 or less is how the lookup signals that no order row was found.
            Dim OrdineProduzione As FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(ConnessioneAzienda, Request("chiaveordine"), False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
            If OrdineProduzione.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineProduzione")
            End If
            ' The supply record is looked up by product, the bill-of-materials type and the
            ' order's production line, so the same product on another line needs its own record.
            Dim ApprovvigionamentoProdotto As FunzioniProdotti.ApprovigionamentoProdotto = FunzioniProdotti.RecuperaApprovigionamentoProdottoDaTipoLinea(ConnessioneAzienda, OrdineProduzione.CodiceProdotto, FunzioniProdotti.TipologiaApprovigionamentoProdotto.DISTINTA_MATERIALI_PRODOTTO, OrdineProduzione.LineaProduzione)
            If ApprovvigionamentoProdotto.Chiave <= 0 Then
                Throw New Exception("er_RecuperaApprovigionamentoProdottoDaTipoLinea_" & OrdineProduzione.CodiceProdotto & "_" & OrdineProduzione.LineaProduzione)
            End If
            ' An unconfirmed bill of materials blocks confirmation with an alert window rather
            ' than an error.
            If ApprovvigionamentoProdotto.Confermato = False Then
                Dim objPWW As New WebWindow.PWWindow(Login, Language, ListaFunzioni, "at_approvvigionamentoodistintaprodnonconfermato", Request, "", "", "", "", "", "")
                Me.Controls.Add(objPWW)
                Exit Try
            End If
            ' When CONTROLLALOTTOPRODUZIONE is true, the order number doubles as the internal lot
            ' number. An existing lot with that number for the same product stops the
            ' confirmation.
            If ListaParametri.ContainsKey("CONTROLLALOTTOPRODUZIONE") Then
                If Boolean.Parse(ListaParametri("CONTROLLALOTTOPRODUZIONE")) = True Then
                    Dim LottoInterno As FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoInterno(ConnessioneAzienda, OrdineProduzione.NumeroOrdine, OrdineProduzione.CodiceProdotto)
                    If LottoInterno.Chiave > 0 Then
                        Dim objPWW As New WebWindow.PWWindow(Login, Language, ListaFunzioni, "at_numertolottointernoesistente", Request, "", "", "", "", "", "")
                        Me.Controls.Add(objPWW)
                        Exit Try
                    End If
                End If
            End If
            Dim ControlloStampoAttiva As Boolean = False
            ' The mould checks apply only when the order has a stamping production phase, that is,
            ' when the phase lookup returns a positive key.
            Dim FasediProduzioneStampaggio As FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzioneStampaggioDaChiaveOrdine(ConnessioneAzienda, Request("chiaveordine"))
            If FasediProduzioneStampaggio.Chiave > 0 Then
                ControlloStampoAttiva = True
            End If
            If ControlloStampoAttiva = True Then
                Dim CombinazionePresseStampiMescole As FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine(ConnessioneAzienda, Request("chiaveordine"))
                If CombinazionePresseStampiMescole.Chiave > 0 Then
                    ' The product must exist in the catalogue; an empty code from PrelevaProdotto
                    ' is turned into an error carrying the product code.
                    Dim ProdottoCont As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(ConnessioneAzienda, OrdineProduzione.CodiceProdotto, False, False)
                    If (ProdottoCont.Codice & "").Trim = "" Then
                        Throw New Exception("er_PrelevaProdotto_" & OrdineProduzione.CodiceProdotto)
                    End If
                    Dim ParametriCQ As FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(ConnessioneAzienda, OrdineProduzione.CodiceProdotto)
                Else
                    ' A stamping order with no press/mould/compound combination recorded is
                    ' refused with an alert.
                    Dim objPWW As New WebWindow.PWWindow(Login, Language, ListaFunzioni, "at_nessunacombinazionestampopressamescola", Request, "", "", "", "", "", "")
                    Me.Controls.Add(objPWW)
                    Exit Try
                End If
                ''controllo che lo stampo non sia bloccato causa manutenzione
                Dim FunzioniAttrezzature As New FunzioniAttrezzature(Login)
                ' The mould is taken from the order's combination; an attrezzatura marked
                ' UtilizzoBloccato, which the existing note ties to maintenance, stops the
                ' confirmation.
                Dim Stampo As FunzioniAttrezzature.Attrezzatura = FunzioniAttrezzature.RecuperaAttrezzatura(ConnessioneAzienda, CombinazionePresseStampiMescole.Stampo)
                If Stampo.UtilizzoBloccato = True Then
                    Dim objPWW As New WebWindow.PWWindow(Login, Language, ListaFunzioni, "at_stampobloccatocontrmanuten", Request, "", "", "", "", "", "")
                    Me.Controls.Add(objPWW)
                    Exit Try
                End If
            End If
            ' With USANUMORDPCOMENUMLOTTO true, the confirmation is asked to use the
            ' production-order number as the lot number. A missing key leaves the flag False, and
            ' non-boolean text throws into the outer catch.
            Dim UsaLottoUgualeAOrdineProd As Boolean = False
            If ListaParametri.ContainsKey("USANUMORDPCOMENUMLOTTO") Then
                If Boolean.Parse(ListaParametri("USANUMORDPCOMENUMLOTTO")) = True Then
                    UsaLottoUgualeAOrdineProd = True
                End If
            End If
            ' The print-phase transactions below are begun only after this call returns, so
            ' rolling them back cannot undo the confirmation itself.
            If FunzioniOrdiniProduzione.ConfermaOrdineProduzione(Request("chiaveordine"), UsaLottoUgualeAOrdineProd) = False Then
                Throw New Exception("er_ConfermaOrdineProduzione")
            End If
            ' Work sheets are printed only when the flag is set and the current user has print
            ' configurations of the work-sheet type.
            If ListaParametri.GetFlag("STAMPAFOGLIOLAVOROCONFERMAORDINE", False) Then
                Dim ListaStampantiAssociate As ArrayList = FunzioniStampe.RecuperaConfigurazioni(ConnessioneAzienda, FunzioniStampe.Tipologia.FoglioDiLavoroOrdini, "", "", 0, "", Login.Utente, "", "")
                If Not ListaStampantiAssociate Is Nothing Then
                    If ListaStampantiAssociate.Count > 0 Then
                        For Each ConfigurazioneStampaAssociata As FunzioniStampe.ConfigurazioneStampa In ListaStampantiAssociate
                            ' Only the three listed auto-print modes produce a print; a
                            ' configuration with any other mode is skipped.
                            If ConfigurazioneStampaAssociata.AutoStampa = FunzioniStampe.EnumAutoStampa.DaConfermaAutomatica Or ConfigurazioneStampaAssociata.AutoStampa = FunzioniStampe.EnumAutoStampa.Manuale Or ConfigurazioneStampaAssociata.AutoStampa = FunzioniStampe.EnumAutoStampa.Si Then
                                ' Each configuration gets its own pair of transactions on the
                                ' company and archive connections. A failure is logged and rolled
                                ' back for that configuration only, and the loop goes on with the
                                ' next one.
                                Try
                                    TransazioneAzienda = ConnessioneAzienda.BeginTransaction
                                    TransazioneUtente = ConnessioneUtente.BeginTransaction

                                    ' A new PDF is generated for every configuration, named
                                    ' "OrdPrz_" plus the order key; the returned value is passed
                                    ' through Utility.DecryptData before it is used.
                                    Dim objPwReport As New PWReport.PWReport(Login, ListaFunzioni, ListaParametri)
                                    Dim PDFStampa As String = objPwReport.GeneraPDF(PWReport.PWReport.TipoStampa.OrdineProduzione, "Produzione", Login.Lingua, Login.NazioneAzienda, Request("chiaveordine"), "OrdPrz_" & Request("chiaveordine"), True, Nothing, "", "")
                                    If (PDFStampa.Trim & "").Trim = "" Then
                                        Throw New Exception("er_GeneraStampa_OrdPrz")
                                    End If
                                    If (PDFStampa & "").Trim <> "" Then
                                        ' The automatic modes archive the PDF as a
                                        ' "FOGLIODILAVORO" document and queue it by document key
                                        ' with empty content. Manual mode queues the decrypted
                                        ' content directly with document key 0 and archives
                                        ' nothing.
                                        If ConfigurazioneStampaAssociata.AutoStampa = FunzioniStampe.EnumAutoStampa.Si Or ConfigurazioneStampaAssociata.AutoStampa = FunzioniStampe.EnumAutoStampa.DaConfermaAutomatica Then
                                            Dim ChiaveDocumentoIntero As Integer = FunzioniOrdiniProduzione.ArchiviaDocOrdineProduzione(ConnessioneAzienda, TransazioneAzienda, ConnessioneUtente, TransazioneUtente, Request("chiaveordine"), Utility.DecryptData(PDFStampa), "FOGLIODILAVORO")
                                            If ChiaveDocumentoIntero <= 0 Then
                                                Throw New Exception("er_ArchiviaOrdineProd_" & Request("chiaveordine"))
                                            End If
                                            If FunzioniStampe.InserisciDocumentoDaStampare(ConnessioneAzienda, TransazioneAzienda, "", ConfigurazioneStampaAssociata.Stampante, "", ChiaveDocumentoIntero, FunzioniStampe.Tipologia.FoglioDiLavoroOrdini, 1, 0, ConfigurazioneStampaAssociata.Chiave, 0, 0, ConfigurazioneStampaAssociata.CodaStampa, ConfigurazioneStampaAssociata.IncrementaEtich, "") = False Then
                                                Throw New Exception("er_InserisciDocumentoDaStampare_" & Request("chiaveordine"))
                                            End If
                                        ElseIf ConfigurazioneStampaAssociata.AutoStampa = FunzioniStampe.EnumAutoStampa.Manuale Then
                                            If FunzioniStampe.InserisciDocumentoDaStampare(ConnessioneAzienda, TransazioneAzienda, Utility.DecryptData(PDFStampa), ConfigurazioneStampaAssociata.Stampante, "", 0, FunzioniStampe.Tipologia.FoglioDiLavoroOrdini, 1, 0, ConfigurazioneStampaAssociata.Chiave, 0, 0, ConfigurazioneStampaAssociata.CodaStampa, ConfigurazioneStampaAssociata.IncrementaEtich, "") = False Then
                                                Throw New Exception("er_InserisciDocumentoDaStampare_" & Request("chiaveordine"))
                                            End If
                                        End If
                                    Else
                                        Throw New Exception("Er_GeneraPdfFoglioDiLavoro_" & Request("chiaveordine"))
                                    End If

                                    ' The archive transaction is committed before the company one,
                                    ' so a failure on the second commit can leave the archived
                                    ' document without its print-queue row.
                                    TransazioneUtente.Commit()
                                    TransazioneAzienda.Commit()
                                Catch ex As Exception
                                    Utility.LogRecord(ex, Login.Utente)
                                    ' A transaction whose Connection is already Nothing has been
                                    ' committed or rolled back, and calling Rollback on it would
                                    ' throw, so it is skipped.
                                    If TransazioneAzienda IsNot Nothing Then
                                        If TransazioneAzienda.Connection IsNot Nothing Then TransazioneAzienda.Rollback()
                                    End If
                                    If TransazioneUtente IsNot Nothing Then
                                        If TransazioneUtente.Connection IsNot Nothing Then TransazioneUtente.Rollback()
                                    End If
                                End Try
                            End If
                        Next

                    End If

                End If
            End If

            ' Success and failure both return to the order card with an empty argument; the result
            ' is shown there, not here.
            VaiSchedaOrdine("")
            ConnessioneAzienda.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("")
        Finally
            ' Checking the state avoids a second Close on the company connection, which the
            ' success path has already closed.
            If ConnessioneAzienda.State <> ConnectionState.Closed Then
                ConnessioneAzienda.Close()
            End If
            If ConnessioneUtente.State <> ConnectionState.Closed Then ConnessioneUtente.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Builds the production-readings report dialog, 650 by 260, inside the request's container2,
    ''' with a localized title or the raw key as fallback. Closing the dialog disables its two
    ''' keyboard lists. Enter is bound to the element id made from this control's ClientID plus
    ''' "_ButtonConferma", matching the confirm button's ID. Container4 and Container5 are the
    ''' target divs that the date pickers and the department popup use for their pop-ups.
    ''' </summary>
    Private Sub GeneraWindowReportRilevazioniProd()
        Try
            Dim objPWW As New WebWindow.WebWindow(Login, "windowreportrilevazioniprod", True, Request("container2"))
            If Language.ContainsKey("reportrilevazioniprod") Then
                objPWW.Title = Language("reportrilevazioniprod")
            Else
                objPWW.Title = "reportrilevazioniprod"
            End If
            objPWW.Width = 650
            objPWW.Height = 260

            GeneraWindowReportRilevazioniProd_Tabella(objPWW)

            objPWW.OnCloseWindow += "DeActivateActionKeyList('windowreportrilevazioniprod');" & _
                                    "DeActivateFunctionKeyList('toolwindowreportrilevazioniprod');"
            Me.Controls.Add(objPWW)

            Dim ActionKeys As New KeyboardManager.KeyboardButtonsListAction
            ActionKeys.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim TastiF As New KeyboardManager(Login, ActionKeys, "windowreportrilevazioniprod")
            Me.Controls.Add(TastiF)
            Dim TastiFunzione As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolwindowreportrilevazioniprod")
            Me.Controls.Add(TastiFunzione)

            Dim Div As New HtmlControls.HtmlGenericControl("DIV")
            ' These divs get ClientID-prefixed ids because a UserControl is a naming container;
            ' that matches the "_Container4" and "_Container5" targets given to the controls.
            Div.ID = "Container4"
            Me.Controls.Add(Div)
            Div = New HtmlControls.HtmlGenericControl("DIV")
            Div.ID = "Container5"
            Me.Controls.Add(Div)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Lays out the header, then one row with a from/to date pair and a department search, a spacer
    ''' row, and a row with the confirm button. Everything is wrapped in a padded outer table.
    ''' </summary>
    Private Sub GeneraWindowReportRilevazioniProd_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            GeneraWindowReportRilevazioniProd_Tabella_Intestazione(Window)

            Dim TableCont As New WebControls.Table
            TableCont.CssClass = "PadTable"
            TableCont.Width = Unit.Percentage(100)
            Dim RowCont As New WebControls.TableRow
            Dim CellCont As New WebControls.TableCell
            CellCont.CssClass = "PadCell"

            Dim Table As New WebControls.Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 1
            Table.CellSpacing = 0

            Dim Row As New WebControls.TableRow
            Dim Cella As New WebControls.TableCell
            Cella.Width = Unit.Pixel(80)
            If Language.ContainsKey("data") Then
                Cella.Text = Language("data")
            Else
                Cella.Text = "data"
            End If
            Row.Cells.Add(Cella)
            Cella = New WebControls.TableCell
            Cella.Width = Unit.Pixel(270)
            Dim SelData As New SelezionaData.SelezionaData(Login, "SelDataGiornoDa", Me.ClientID & "_Container5", False)
            SelData.Width = Unit.Percentage(40)
            SelData.HighLight = True
            ' Only the start date is preset to today in yyyyMMdd form; the end date is left empty,
            ' and the report then falls back to the start day.
            SelData.Parse(Date.Now.ToString("yyyyMMdd"))
            Cella.Controls.Add(SelData)
            Dim LabelA As New WebControls.Label
            LabelA.Text = " a "
            Cella.Controls.Add(LabelA)
            SelData = New SelezionaData.SelezionaData(Login, "SelDataGiornoA", Me.ClientID & "_Container5", False)
            SelData.Width = Unit.Percentage(40)
            Cella.Controls.Add(SelData)
            Row.Cells.Add(Cella)
            Cella = New WebControls.TableCell
            Cella.Width = Unit.Pixel(80)
            If Language.ContainsKey("reparto") Then
                Cella.Text = Language("reparto")
            Else
                Cella.Text = "reparto"
            End If
            Row.Cells.Add(Cella)
            Cella = New WebControls.TableCell
            Cella.Width = Unit.Pixel(220)
            ' The department popup searches "an_prz_reparti" on the company database, showing
            ' CODICE as code and DESCRIZIONE as description. Its hidden field holds the chosen
            ' code that the URL below reads.
            Dim Ricerca As New PopUpRicerca.PopupRicerca(Login, "RicercaReparto", "an_prz_reparti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            Ricerca.CodeField = "CODICE"
            Ricerca.DescriptionField = "DESCRIZIONE"
            Ricerca.Width = Unit.Percentage(80)
            Cella.Controls.Add(Ricerca)
            Row.Cells.Add(Cella)
            Table.Rows.Add(Row)

            Row = New WebControls.TableRow
            Cella = New WebControls.TableCell
            Cella.ColumnSpan = 4
            Cella.HorizontalAlign = HorizontalAlign.Right
            Cella.Text &= "&nbsp;"
            Row.Cells.Add(Cella)
            Table.Rows.Add(Row)

            Row = New WebControls.TableRow
            Cella = New WebControls.TableCell
            Cella.ColumnSpan = 4
            Cella.HorizontalAlign = HorizontalAlign.Right
            Dim ButtonConferma As New HtmlControls.HtmlInputButton
            ButtonConferma.ID = "ButtonConferma"
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            ' Server values are JavaScript-escaped because the whole string ends up inside a
            ' single-quoted JavaScript literal in the onclick handler.
            Dim UrlParameters As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            UrlParameters &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            UrlParameters &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione"))
            ' The "'+ ... +'" pieces close and reopen that literal so the browser computes the
            ' dates at click time. Year, month and day are padded to 4, 2 and 2 digits, so month
            ' "3" and day "7" become "03" and "07", giving an 8-digit yyyyMMdd number.
            UrlParameters &= "&giornoda='+PadLeftNumber($('" & Me.ClientID & "_SelDataGiornoDa_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataGiornoDa_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataGiornoDa_Giorno').value, 2)+'"
            UrlParameters &= "&giornoa='+PadLeftNumber($('" & Me.ClientID & "_SelDataGiornoA_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataGiornoA_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataGiornoA_Giorno').value, 2)+'"
            ' The department code is URI-encoded on the client so that characters such as "&" in a
            ' code cannot split the query string.
            UrlParameters &= "&reparto='+encodeURIComponent($('" & Me.ClientID & "_RicercaReparto_Hidden').value)+'"
            GeneraUrl(UrlParameters, False, False, False)
            ' The click disables the dialog's keyboard lists, then posts the built URL plus
            ' confermato=true into container2.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowreportrilevazioniprod');" & _
                                                    "DeActivateFunctionKeyList('toolwindowreportrilevazioniprod');" & _
                                                    "AjaxExecute('" & UrlParameters & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowreportrilevazioniprod');")
            If Language.ContainsKey("conferma") Then
                ButtonConferma.Value = Language("conferma")
            Else
                ButtonConferma.Value = "conferma"
            End If
            Cella.Controls.Add(ButtonConferma)
            Row.Cells.Add(Cella)
            Table.Rows.Add(Row)

            CellCont.Controls.Add(Table)
            RowCont.Cells.Add(CellCont)
            TableCont.Rows.Add(RowCont)
            Window.Controls.Add(TableCont)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Header block: an icon cell styled by the user's Login.Icona class next to the localized
    ''' explanation text, or the raw key when no translation exists.
    ''' </summary>
    Private Sub GeneraWindowReportRilevazioniProd_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Table As New WebControls.Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 3

            Dim Row As New WebControls.TableRow
            Dim Cell As New WebControls.TableCell
            Cell.Width = Unit.Pixel(100)
            Cell.RowSpan = 2
            Dim ImgCont As New HtmlControls.HtmlGenericControl("DIV")
            ImgCont.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cell.Controls.Add(ImgCont)
            Row.Cells.Add(Cell)
            Cell = New WebControls.TableCell
            If Language.ContainsKey("spiegazionereportrilevazioniprod") Then
                Cell.Text = Language("spiegazionereportrilevazioniprod")
            Else
                Cell.Text = "spiegazionereportrilevazioniprod"
            End If
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the date range as yyyyMMdd integers. A start that fails Utility.IsDate becomes 0, and
    ''' the end defaults to the start, so giornoda alone gives a one-day report. The PDF name
    ''' returned by the report is opened through fileviewer.aspx in a new window. An empty name is
    ''' thrown and only logged, so no window opens.
    ''' </summary>
    Private Sub GeneraReportRilevazioniProd()
        Try
            Dim objReportRilevazioniProd As New ReportRilevazioniProd(Login, Language, ListaParametri, ListaFunzioni)
            Dim GiornoDa As Integer = 0
            If Utility.IsDate(Request("giornoda") & "") Then
                GiornoDa = CInt(Request("giornoda"))
            End If
            ' Seeding the end with the start makes a missing or invalid giornoa mean the same
            ' single day.
            Dim GiornoA As Integer = GiornoDa
            If Utility.IsDate(Request("giornoa") & "") Then
                GiornoA = CInt(Request("giornoa"))
            End If
            Dim FilePdf As String = objReportRilevazioniProd.GeneraReportPDF(GiornoDa, GiornoA, Request("reparto") & "", "")

            If FilePdf.Trim = "" Then
                Throw New Exception("er_GeneraReportPDF")
            End If
            Dim Script As New HtmlControls.HtmlGenericControl("SCRIPT")
            Script.InnerHtml = "window.open('fileviewer.aspx?file=" & FilePdf & "&mime=pdf');"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Same request handling and viewer step as GeneraReportRilevazioniProd; the only difference is
    ''' that the PDF comes from ReportRilevazioniProdRaggr.
    ''' </summary>
    Private Sub GeneraReportRilevazioniProdRaggr()
        Try
            Dim objReportRilevazioniProdRaggr As New ReportRilevazioniProdRaggr(Login, Language, ListaParametri, ListaFunzioni)
            Dim GiornoDa As Integer = 0
            If Utility.IsDate(Request("giornoda") & "") Then
                GiornoDa = CInt(Request("giornoda"))
            End If
            Dim GiornoA As Integer = GiornoDa
            If Utility.IsDate(Request("giornoa") & "") Then
                GiornoA = CInt(Request("giornoa"))
            End If
            Dim FilePdf As String = objReportRilevazioniProdRaggr.GeneraReportPDF(GiornoDa, GiornoA, Request("reparto") & "", "")

            If FilePdf.Trim = "" Then
                Throw New Exception("er_GeneraReportPDF")
            End If
            Dim Script As New HtmlControls.HtmlGenericControl("SCRIPT")
            Script.InnerHtml = "window.open('fileviewer.aspx?file=" & FilePdf & "&mime=pdf');"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string when the production-line search field is filled,
    ''' "at_lineaproduzione" when it is blank or missing, and an error tag if the check itself
    ''' throws.
    ''' </summary>
    Private Function ControllaDatiLineaProd() As String
        Try
            If (Request("cercalineaproduzione") & "").Trim = "" Then
                Return "at_lineaproduzione"
            End If

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "Er_ControllaDatiReportLineaProd"
        End Try
    End Function

    ''' <summary>
    ''' Production-line report dialog, 650 by 250. It follows the same pattern as the readings
    ''' dialog, with its own window and keyboard-list ids. The Enter key, close script and
    ''' Container4/Container5 target divs are set up the same way.
    ''' </summary>
    Private Sub GeneraWindowReportLineaProduzione()
        Try
            Dim objPWW As New WebWindow.WebWindow(Login, "windowreportlineaprod", True, Request("container2"))
            If Language.ContainsKey("reportlineaprod") Then
                objPWW.Title = Language("reportlineaprod")
            Else
                objPWW.Title = "reportlineaprod"
            End If
            objPWW.Width = 650
            objPWW.Height = 250

            GeneraWindowReportLineaProduzione_Tabella(objPWW)

            objPWW.OnCloseWindow += "DeActivateActionKeyList('windowreportlineaprod');" &
                                    "DeActivateFunctionKeyList('toolwindowreportlineaprod');"
            Me.Controls.Add(objPWW)

            Dim ActionKeys As New KeyboardManager.KeyboardButtonsListAction
            ActionKeys.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim TastiF As New KeyboardManager(Login, ActionKeys, "windowreportlineaprod")
            Me.Controls.Add(TastiF)
            Dim TastiFunzione As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolwindowreportlineaprod")
            Me.Controls.Add(TastiFunzione)

            Dim Div As New HtmlControls.HtmlGenericControl("DIV")
            Div.ID = "Container4"
            Me.Controls.Add(Div)
            Div = New HtmlControls.HtmlGenericControl("DIV")
            Div.ID = "Container5"
            Me.Controls.Add(Div)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
