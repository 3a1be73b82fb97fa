' Builds the deposits window for one production hours record: a summary of its quantities, a row
' for each deposit already made, and a form for a new deposit. It opens one ODBC connection and
' loads the record from the "chiaverilevazione" request value. It then loads its phase, order,
' warehouse, production line and, when a phase code is set, the phase registry entry, throwing at
' the first lookup that comes back empty. For lot-traced products it also loads the lot header and
' the lot stock, which later decide whether each deposit row gets a delete button, a
' quality-control link or nothing. Every exception is only logged, so the table reaches the window
' only when every step succeeds.
Imports System.Data.Odbc


Imports Siberix.Report
Imports Siberix.AutoCompleteExtenders
Imports System.Drawing

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl



#Region "Windows Versamenti_Tabella"

    ''' <summary>
    ''' Generazione tabella versamenti
    ''' </summary>
    Private Sub GeneraWindowVersamenti_Tabella(ByRef Window As WebWindow.WebWindow)
        ' Declared outside the Try so the Finally block can close it whatever step fails.
        Dim Connessione As New Odbc.OdbcConnection
        Dim ControlloQtaAgg As Boolean
        Try
            ' Stays False unless the ABILITAQTAAGG parameter is present, non-blank and parses to
            ' True. Boolean.Parse throws on text such as "1" or "yes", which sends control to the
            ' Catch and leaves the window without the table.
            ControlloQtaAgg = False

            If ListaParametri.ContainsKey("ABILITAQTAAGG") AndAlso (ListaParametri("ABILITAQTAAGG") & "").Trim <> "" AndAlso Boolean.Parse(ListaParametri("ABILITAQTAAGG")) Then
                ControlloQtaAgg = CBool(ListaParametri("ABILITAQTAAGG"))
            End If


            ' The company database string from Login is the only connection used; every lookup
            ' below shares this open connection.
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            ' A Chiave of zero or less means not found; the "er_..." messages only reach the log
            ' written in the Catch, never the page.
            Dim RilevazioneOre As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(Connessione, Request("chiaverilevazione"))
            If Not RilevazioneOre.Chiave > 0 Then
                Throw New Exception("er_ RecuperaRilevazioneOre")
            End If


            ' The phase is reached through the record's ChiaveFase, and the order through the
            ' phase's ChiaveOrder, so each lookup depends on the one before it.
            Dim FasiProduzione As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(Connessione, RilevazioneOre.ChiaveFase)
            If Not FasiProduzione.Chiave > 0 Then
                Throw New Exception("er_RecuperaFasediProduzione")
            End If


            Dim OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Connessione, FasiProduzione.ChiaveOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
            If Not OrdineProduzione.Chiave > 0 Then
                Throw New Exception("er_RecuperaRigaOrdineProduzione")
            End If

            ' Warehouse and line have no numeric key check here; a blank Codice counts as not
            ' found, and the exception text carries the code that failed.
            Dim Magazzino As PWKernel.FunzioniMagazzino.Magazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(Connessione, OrdineProduzione.Magazzino)
            If (Magazzino.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaInformazioniMazzino_" & OrdineProduzione.Magazzino)
            End If

            Dim LineaProduzione As PWKernel.FunzioniAnagrafiche.LineaProduzione = FunzioniAnagrafiche.RecuperaLineaProduzione(Connessione, OrdineProduzione.LineaProduzione)
            If (LineaProduzione.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaLineaProduzione_" & OrdineProduzione.LineaProduzione)
            End If

            ' Left as an empty instance when the phase has no CodiceFase, so the later
            ' isStoccaggio checks read that empty instance instead of failing.
            Dim AnagraficaFasediProduzione As New PWKernel.FunzioniAnagrafiche.AnagraficaFasediProduzione

            If (FasiProduzione.CodiceFase & "").Trim <> "" Then
                AnagraficaFasediProduzione = FunzioniAnagrafiche.RecuperaAnagraficaFasediProduzione(Connessione, FasiProduzione.CodiceFase)
                If (AnagraficaFasediProduzione.Codice & "").Trim = "" Then
                    Throw New Exception("erRecuperaAnagraficaFasediProduzione_" & FasiProduzione.CodiceFase)
                End If
            End If


            ' Not checked here; its Chiave > 0 is instead part of each condition that relies on it
            ' below.
            Dim ParametriControlloQualita As PWKernel.FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(Connessione, RilevazioneOre.CodiceProdotto)
            ' Both start as empty instances so the per-deposit checks can read them even when the
            ' lot branch below is skipped.
            Dim TestataLotto As New PWKernel.FunzioniControlloQualita.TestataLotto
            Dim GiacenzeLotto As New PWKernel.FunzioniControlloQualita.GiacenzaLotto

            ' The lot is loaded only when the line is not of the defective-orders type, quality
            ' parameters exist with traceability on, the phase already has a deposited quantity, a
            ' deposit warehouse is set and the line does not keep the lot.
            If Not LineaProduzione.OperazioneLinea = PWKernel.FunzioniAnagrafiche.TipoOperazione.OrdiniDifettati AndAlso ParametriControlloQualita.Chiave > 0 AndAlso ParametriControlloQualita.Tracciabilita And FasiProduzione.QuantitaVersata > 0 AndAlso (FasiProduzione.MagazzinoVersamento & "").Trim <> "" AndAlso LineaProduzione.MantieniLotto = False Then
                ' The lot header is found by product, the production-storage lot type and the
                ' order number used as the external lot.
                TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(Connessione, OrdineProduzione.CodiceProdotto, PWKernel.FunzioniControlloQualita.TipoLotto.Produzione_Stocc, OrdineProduzione.NumeroOrdine, "")
                If Not TestataLotto.Chiave > 0 Then
                    Throw New Exception("er_RecuperaTestataLottoDaLottoEsterno_" & OrdineProduzione.NumeroOrdine)
                End If

                ' Stock of that lot in the phase's deposit warehouse; its QuantitaDisponibile is
                ' compared with each deposit below.
                GiacenzeLotto = FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(Connessione, TestataLotto.Chiave, FasiProduzione.MagazzinoVersamento)
                If Not GiacenzeLotto.Chiave > 0 Then
                    Throw New Exception("er_RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino")
                End If
            End If


            ' The test warehouse comes first from the warehouse record, then from the company
            ' parameter MAGAZZINOCOLLAUDO, and is otherwise left as an empty string.
            Dim Magazzinocollaudo As String = ""

            If (Magazzino.magazzinoCollaudo & "").Trim <> "" Then
                Magazzinocollaudo = Magazzino.magazzinoCollaudo
            ElseIf Login.ParametriAziendali.ContainsKey("MAGAZZINOCOLLAUDO") AndAlso (Login.ParametriAziendali("MAGAZZINOCOLLAUDO") & "").trim <> "" Then
                Magazzinocollaudo = Login.ParametriAziendali("MAGAZZINOCOLLAUDO")
            End If


            Dim ListaVersamenti As ArrayList = FunzioniOrdiniProduzione.RecuperaVersamentiRilevazioneOre(Connessione, RilevazioneOre.Chiave)

            ' The window header is drawn before the table, so it is already in the window if a
            ' later step throws.
            GeneraWindowVersamenti_Tabella_Intestazione(Window)

            Dim TabellaVersamenti As New Web.UI.WebControls.Table
            TabellaVersamenti.CssClass = "InTable"
            TabellaVersamenti.Width = Web.UI.WebControls.Unit.Percentage(100)
            TabellaVersamenti.CellPadding = 1
            TabellaVersamenti.CellSpacing = 0


            Dim url As String

            ' The request values are JavaScript-encoded because this string ends up inside a
            ' single-quoted literal in the confirm button's onclick.
            url = "app=" & Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            url += "&page=" & Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            ' With defects above zero and ABILITAQTAAGG enabled, the action becomes
            ' "richiediqtaagg"; otherwise the current action is echoed back.
            url += "&azione=" & If(RilevazioneOre.TotaleDifettosita > 0 AndAlso ControlloQtaAgg, "richiediqtaagg", Web.HttpUtility.JavaScriptStringEncode(Request("azione")))
            url += "&chiaveordine=" & Web.HttpUtility.JavaScriptStringEncode(Request("chiaveordine"))
            url += "&chiaverilevazione=" & Web.HttpUtility.JavaScriptStringEncode(Request("chiaverilevazione"))
            ' These three parts close the JavaScript string with '+ ... +' so the browser reads
            ' the current value of each textbox by its client id at click time. They depend on the
            ' textbox IDs set further down.
            url += "&quantitaversata='+ encodeURIComponent($('" & ClientID & "_TextQuantitaVersata').value)+'"
            url += "&quantitarecuperata='+ encodeURIComponent($('" & ClientID & "_TextQuantitaRecuperata').value)+'"
            url += "&quantitanonrecuperata='+ encodeURIComponent($('" & ClientID & "_TextQuantitaNonRecuperata').value)+'"

            GeneraUrl(url, True, True, True)


            'Intestazione
            Dim Riga As Web.UI.WebControls.TableRow
            Riga = New Web.UI.WebControls.TableRow
            Riga.CssClass = "HeaderRow"

            Dim Cella As Web.UI.WebControls.TableCell = New Web.UI.WebControls.TableHeaderCell

            ' 11 columns is the width of the summary row: five label/value pairs plus one trailing
            ' 40px cell.
            Cella.ColumnSpan = 11
            Cella.Width = Web.UI.WebControls.Unit.Percentage(100)

            ' Each label falls back to its own key when the Language dictionary has no
            ' translation, so a missing entry shows e.g. "versamenti" rather than failing.
            If Language.ContainsKey("versamenti") Then
                Cella.Text = Language("versamenti")
            Else
                Cella.Text = "versamenti"
            End If
            Riga.Cells.Add(Cella)


            TabellaVersamenti.Rows.Add(Riga)


            ' Summary row for the whole record: produced, scrap, recovered, not recovered and
            ' deposited, each as a blue label cell followed by its value.
            Riga = New Web.UI.WebControls.TableRow
            Riga.CssClass = "OrangeRow"
            Riga.Height = Web.UI.WebControls.Unit.Pixel(38)

            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Pixel(100)
            Cella.CssClass = "BlueCell CellaBordataInferiore"

            If Language.ContainsKey("qprodotta") Then
                Cella.Text = Language("qprodotta")
            Else
                Cella.Text = "qprodotta"
            End If

            If Language.ContainsKey("quantitaprodotta") Then
                Cella.ToolTip = Language("quantitaprodotta")
            Else
                Cella.ToolTip = "quantitaprodotta"
            End If

            Riga.Cells.Add(Cella)


            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Pixel(80)
            Cella.CssClass = "CellaBordataInferiore"
            ' "N0" uses the current culture's group separator and no decimals, so 1234.6 shows as
            ' "1,235" under en-US.
            Cella.Text = RilevazioneOre.Quantita.ToString("N0")
            Riga.Cells.Add(Cella)

            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Pixel(100)
            Cella.CssClass = "BlueCell CellaBordataInferiore"

            If Language.ContainsKey("qscarti") Then
                Cella.Text = Language("qscarti")
            Else
                Cella.Text = "qscarti"
            End If

            If Language.ContainsKey("quantitascarti") Then
                Cella.ToolTip = Language("quantitascarti")
            Else
                Cella.ToolTip = "quantitascarti"
            End If


            Riga.Cells.Add(Cella)


            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Pixel(80)
            Cella.CssClass = "CellaBordataInferiore"
            ' The scrap value shown is TotaleDifettosita, the same total that switches the action
            ' to "richiediqtaagg" and drives the non-recovered suggestion below.
            Cella.Text = RilevazioneOre.TotaleDifettosita.ToString("N0")
            Riga.Cells.Add(Cella)


            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Pixel(100)
            Cella.CssClass = "BlueCell CellaBordataInferiore"

            If Language.ContainsKey("qrecuperata") Then
                Cella.Text = Language("qrecuperata")
            Else
                Cella.Text = "qrecuperata"
            End If


            If Language.ContainsKey("quantitarecuperata") Then
                Cella.ToolTip = Language("quantitarecuperata")
            Else
                Cella.ToolTip = "quantitarecuperata"
            End If

            Riga.Cells.Add(Cella)


            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Pixel(80)
            Cella.CssClass = "CellaBordataInferiore"
            Cella.Text = RilevazioneOre.QtaRecuperata.ToString("N0")
            Riga.Cells.Add(Cella)


            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Pixel(100)
            Cella.CssClass = "BlueCell CellaBordataInferiore"

            If Language.ContainsKey("qnonrecuperata") Then
                Cella.Text = Language("qnonrecuperata")
            Else
                Cella.Text = "qnonrecuperata"
            End If

            If Language.ContainsKey("quantitanonrecuperata") Then
                Cella.ToolTip = Language("quantitanonrecuperata")
            Else
                Cella.ToolTip = "quantitanonrecuperata"
            End If

            Riga.Cells.Add(Cella)

            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Pixel(80)
            Cella.CssClass = "CellaBordataInferiore"
            Cella.Text = RilevazioneOre.TotaleNonRecuperati.ToString("N0")
            Riga.Cells.Add(Cella)


            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Pixel(100)
            Cella.CssClass = "BlueCell CellaBordataInferiore"

            If Language.ContainsKey("qversata") Then
                Cella.Text = Language("qversata")
            Else
                Cella.Text = "qversata"
            End If
            Riga.Cells.Add(Cella)

            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Pixel(80)
            Cella.CssClass = "CellaBordataInferiore"
            Cella.Text = RilevazioneOre.QuantitaVersata.ToString("N0")
            Riga.Cells.Add(Cella)

            Cella = New Web.UI.WebControls.TableCell
            Cella.CssClass = "CellaBordataInferiore"
            ' Empty cell that completes the 11 columns of this row.
            Cella.Width = Web.UI.WebControls.Unit.Pixel(40)
            Riga.Cells.Add(Cella)

            TabellaVersamenti.Rows.Add(Riga)

            ' The "deposits made" subheader appears only when the record has at least one deposit.
            If ListaVersamenti.Count > 0 Then
                Riga = New Web.UI.WebControls.TableRow


                Cella = New Web.UI.WebControls.TableCell
                Cella.ColumnSpan = 11
                Cella.CssClass = "BlueCell"

                If Language.ContainsKey("versamentieffettuati") Then
                    Cella.Text = Language("versamentieffettuati")
                Else
                    Cella.Text = "versamentieffettuati"
                End If
                Riga.Cells.Add(Cella)


                TabellaVersamenti.Rows.Add(Riga)

            End If

            ' Each deposit row has two empty cells, four label/value pairs and one action cell, 11
            ' cells in all, lining up with the summary row.
            For Each VersamentoProduzione As PWKernel.FunzioniOrdiniProduzione.VersamentoProduzione In ListaVersamenti

                Riga = New Web.UI.WebControls.TableRow

                Cella = New Web.UI.WebControls.TableCell
                Riga.Cells.Add(Cella)

                Cella = New Web.UI.WebControls.TableCell
                Riga.Cells.Add(Cella)


                Cella = New Web.UI.WebControls.TableCell
                Cella.CssClass = "BlueCell"
                If Language.ContainsKey("quantita") Then
                    Cella.Text = Language("quantita")
                Else
                    Cella.Text = "quantita"
                End If
                Riga.Cells.Add(Cella)


                Cella = New Web.UI.WebControls.TableCell
                Cella.Text = VersamentoProduzione.Quantita.ToString("N0")
                Riga.Cells.Add(Cella)

                Cella = New Web.UI.WebControls.TableCell
                Cella.CssClass = "BlueCell"
                If Language.ContainsKey("qrecuperata") Then
                    Cella.Text = Language("qrecuperata")
                Else
                    Cella.Text = "qrecuperata"
                End If
                Riga.Cells.Add(Cella)

                Cella = New Web.UI.WebControls.TableCell
                Cella.Text = VersamentoProduzione.QuantitaRecuperata.ToString("N0")
                Riga.Cells.Add(Cella)

                Cella = New Web.UI.WebControls.TableCell
                If Language.ContainsKey("qnonrecuperata") Then
                    Cella.Text = Language("qnonrecuperata")
                Else
                    Cella.Text = "qnonrecuperata"
                End If
                Riga.Cells.Add(Cella)

                Cella = New Web.UI.WebControls.TableCell
                Cella.Text = VersamentoProduzione.QuantitaNonRecuperata.ToString("N0")
                Riga.Cells.Add(Cella)

                Cella = New Web.UI.WebControls.TableCell
                Cella.CssClass = "BlueCell"
                If Language.ContainsKey("qversata") Then
                    Cella.Text = Language("qversata")
                Else
                    Cella.Text = "qversata"
                End If
                Riga.Cells.Add(Cella)

                Cella = New Web.UI.WebControls.TableCell
                ' The deposited figure is quantity plus recovered quantity, e.g. 40 and 5 show as
                ' "45"; the non-recovered quantity is not added.
                Cella.Text = (VersamentoProduzione.Quantita + VersamentoProduzione.QuantitaRecuperata).ToString("N0")
                Riga.Cells.Add(Cella)


                ' Action cell; it may stay empty, and it is appended after the branches below.
                Cella = New Web.UI.WebControls.TableCell
                ' In MODALITAELCO mode the lot and quality checks are skipped. A delete button
                ' appears only while the current action is "modificaversamenti" or
                ' "eliminaversamento".
                If ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(ListaParametri("MODALITAELCO")) Then
                    If (Request("azione") & "").Trim = "modificaversamenti" OrElse (Request("azione") & "").Trim = "eliminaversamento" Then


                        Dim bottonedel As New Web.UI.HtmlControls.HtmlInputButton


                        bottonedel.Attributes.Add("class", "ButtonDelete")

                        If Language.ContainsKey("eliminaversamento") Then
                            bottonedel.Attributes.Add("title", Language("eliminaversamento"))
                        Else
                            bottonedel.Attributes.Add("title", "eliminaversamento")
                        End If

                        Dim url_del As String
                        url_del = "app=" & Request("app")
                        url_del += "&page=" & Request("page")
                        url_del += "&azione=eliminaversamento"
                        ' confermato=true makes the request an already confirmed deletion, and
                        ' chiaveversamento names the deposit row to remove.
                        url_del += "&confermato=true"
                        url_del += "&chiaveordine=" & Request("chiaveordine")
                        url_del += "&chiaverilevazione=" & Request("chiaverilevazione")
                        url_del += "&chiaveversamento=" & VersamentoProduzione.Chiave

                        GeneraUrl(url_del, True, True, True)


                        ' The click disables the action and function key lists of the deposits
                        ' window, then posts to the container named by the "container2" request
                        ' value.
                        bottonedel.Attributes.Add("onclick", "DeActivateActionKeyList('windowversameti');DeActivateFunctionKeyList('toolwindowversameti');AjaxExecute('" & url_del & "','" & Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowversameti');")

                        Cella.Controls.Add(bottonedel)
                    End If
                    Riga.Cells.Add(Cella)

                    TabellaVersamenti.Rows.Add(Riga)



                Else

                    'ATTENZIONE SI SUPPONE SEMPRE QUANTITA DISPONIBILE   impossibile difettosizare, visto che parte da tutto il disponibile nel lotto attivo da contrllo
                    Dim QuantitaDisponibile As Boolean = True

                    '-------------------------Controllo Quantita Disponibile
                    If Not LineaProduzione.OperazioneLinea = PWKernel.FunzioniAnagrafiche.TipoOperazione.OrdiniDifettati AndAlso ParametriControlloQualita.Chiave > 0 AndAlso ParametriControlloQualita.Tracciabilita AndAlso (FasiProduzione.MagazzinoVersamento & "").Trim <> "" AndAlso LineaProduzione.MantieniLotto = False Then
                        ' Under lot tracing a deposit counts as available only if the lot stock in
                        ' the deposit warehouse covers it. For example, stock 30 against a deposit
                        ' of 40 gives False.
                        QuantitaDisponibile = False
                        If GiacenzeLotto.QuantitaDisponibile >= VersamentoProduzione.Quantita Then
                            QuantitaDisponibile = True
                        End If
                    End If

                    ' When incoming and storage-production quality control apply and the phase is
                    ' a storage phase, the same lot's stock in the test warehouse gets a second
                    ' chance. A missing stock row there throws and stops the whole table.
                    If ParametriControlloQualita.controllaIngresso AndAlso ParametriControlloQualita.ControlloQualita_StoccaggioProduzione Then
                        If Not QuantitaDisponibile AndAlso AnagraficaFasediProduzione.isStoccaggio Then
                            Dim GiacenzeCollaudoLotto As PWKernel.FunzioniControlloQualita.GiacenzaLotto = FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(Connessione, TestataLotto.Chiave, Magazzinocollaudo)
                            If Not GiacenzeCollaudoLotto.Chiave > 0 Then
                                Throw New Exception("er_GiacenzaLottoCO")
                            End If
                            If GiacenzeCollaudoLotto.QuantitaDisponibile >= VersamentoProduzione.Quantita Then
                                QuantitaDisponibile = True
                            End If
                        End If
                    End If


                    ' When the quantity is not available, the action cell stays empty and the
                    ' deposit cannot be deleted from here.
                    If QuantitaDisponibile Then

                        Dim ChiaveCollegamentoMovimenticq As Integer = 0

                        If AnagraficaFasediProduzione.isStoccaggio AndAlso ParametriControlloQualita.controllaIngresso AndAlso ParametriControlloQualita.ControlloQualita_StoccaggioProduzione Then
                            Dim Condizioni As New Specialized.StringCollection
                            ' Doubling single quotes keeps the warehouse code inside the SQL
                            ' literal of the condition.
                            Condizioni.Add("MAGAZZINO='" & Magazzinocollaudo.Replace("'", "''") & "'")
                            ' Looks up the quality-control key tied to this deposit's movement in
                            ' dt_maga_mov, limited to the test warehouse. A value above zero means
                            ' quality control has begun.
                            ChiaveCollegamentoMovimenticq = Me.Utility.GetCodeValue(Connessione, "dt_maga_mov", VersamentoProduzione.Chiave, "CHIAVECOLLEGAMENTOMOVIMENTI", "CHIAVECONTROLLOQ", True, Condizioni, "", -1)
                        End If

                        ' A deposit already under quality control gets an error-style button that
                        ' opens its control record instead of a delete button.
                        If ChiaveCollegamentoMovimenticq > 0 Then

                            Dim bottonecq As New Web.UI.HtmlControls.HtmlInputButton

                            bottonecq.Attributes.Add("class", "ButtonError")

                            If Language.ContainsKey("at_controlloqualitainiziato") Then
                                bottonecq.Attributes.Add("title", Language("at_controlloqualitainiziato"))
                            Else
                                bottonecq.Attributes.Add("title", "at_controlloqualitainiziato")
                            End If

                            Dim url_link As String
                            url_link = "app=GestioneControlloQualita"
                            url_link += "&page=19"
                            url_link += "&chiavecontrollo=" & ChiaveCollegamentoMovimenticq

                            GeneraUrl(url_link, False, True, True)

                            ' The control page opens in view mode through a tab-switch script
                            ' rather than an Ajax post into this window.
                            bottonecq.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?" & url_link & "&modalitascheda=visualizza", ""))
                            Cella.Controls.Add(bottonecq)
                        Else

                            ' Same delete button as in MODALITAELCO mode, shown when no quality
                            ' control is linked.
                            Dim bottonedel As New Web.UI.HtmlControls.HtmlInputButton


                            bottonedel.Attributes.Add("class", "ButtonDelete")

                            If Language.ContainsKey("eliminaversamento") Then
                                bottonedel.Attributes.Add("title", Language("eliminaversamento"))
                            Else
                                bottonedel.Attributes.Add("title", "eliminaversamento")
                            End If

                            Dim url_del As String
                            url_del = "app=" & Request("app")
                            url_del += "&page=" & Request("page")
                            url_del += "&azione=eliminaversamento"
                            url_del += "&confermato=true"
                            url_del += "&chiaveordine=" & Request("chiaveordine")
                            url_del += "&chiaverilevazione=" & Request("chiaverilevazione")
                            url_del += "&chiaveversamento=" & VersamentoProduzione.Chiave

                            GeneraUrl(url_del, True, True, True)


                            bottonedel.Attributes.Add("onclick", "DeActivateActionKeyList('windowversameti');DeActivateFunctionKeyList('toolwindowversameti');AjaxExecute('" & url_del & "','" & Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowversameti');")

                            Cella.Controls.Add(bottonedel)
                        End If
                    End If
                End If

                ' The action cell is appended whether or not it received a button.
                Riga.Cells.Add(Cella)

                TabellaVersamenti.Rows.Add(Riga)

            Next


            'UNA RIGA VUOTA
            Riga = New Web.UI.WebControls.TableRow

            ' Two spacer rows of 11 columns separate the deposit list from the new-deposit form;
            ' only the first has a bottom border.
            Cella = New Web.UI.WebControls.TableCell
            Cella.ColumnSpan = 11
            Cella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
            Cella.Text &= "&nbsp;"
            Cella.CssClass = "CellaBordataInferiore"
            Riga.Cells.Add(Cella)

            TabellaVersamenti.Rows.Add(Riga)


            Riga = New Web.UI.WebControls.TableRow

            Cella = New Web.UI.WebControls.TableCell
            Cella.ColumnSpan = 11
            Cella.Text = "&nbsp;"

            Riga.Cells.Add(Cella)

            TabellaVersamenti.Rows.Add(Riga)


            Dim QuantitaVersata As Decimal = 0
            Dim QuantitaNonRecuperate As Decimal = 0


            ' The suggestion is the quantity still to deposit, and it stays 0 when deposits
            ' already exceed produced minus scrap. For example, produced 100, deposited 60 and
            ' defects 15 give 25, while deposited 90 exceeds 85 and leaves 0.
            If RilevazioneOre.QuantitaVersata <= (RilevazioneOre.Quantita - RilevazioneOre.TotaleDifettosita) Then
                QuantitaVersata = RilevazioneOre.Quantita - RilevazioneOre.QuantitaVersata - RilevazioneOre.TotaleDifettosita
            End If

            If RilevazioneOre.TotaleDifettosita > 0 Then
                ' Suggested non-recovered quantity is defects minus already non-recovered minus
                ' recovered, e.g. 15 - 5 - 4 = 6. Nothing bounds it at zero, so 15 - 10 - 8 gives
                ' -3.
                QuantitaNonRecuperate = (RilevazioneOre.TotaleDifettosita - RilevazioneOre.TotaleNonRecuperati) - RilevazioneOre.QtaRecuperata
            End If


            Riga = New Web.UI.WebControls.TableRow

            Cella = New Web.UI.WebControls.TableCell

            Cella.ColumnSpan = 2
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("nuovoversamento") Then
                Cella.Text = Language("nuovoversamento")
            Else
                Cella.Text = "nuovoversamento"
            End If
            Riga.Cells.Add(Cella)

            Cella = New Web.UI.WebControls.TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("quantita") Then
                Cella.Text = Language("quantita")
            Else
                Cella.Text = "quantita"
            End If
            Riga.Cells.Add(Cella)


            Dim Cont2 As Web.UI.WebControls.TextBox

            Cella = New Web.UI.WebControls.TableCell
            Cella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center

            Cont2 = New Web.UI.WebControls.TextBox
            ' The client id ClientID_TextQuantitaVersata built from this ID is the one the url and
            ' the onkeyup scripts read, so renaming the ID breaks both.
            Cont2.ID = "TextQuantitaVersata"
            Cont2.CssClass = "InputRedRight"
            Cont2.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');SommaValoreText('" & ClientID & "_TextQuantitaVersata','" & ClientID & "_TextQuantitaRecuperata','" & ClientID & "_CellTotVersamento');")
            Cont2.Width = Web.UI.WebControls.Unit.Pixel(60)
            ' Rounded to NumeroDecimali places, e.g. 25.456 with 2 becomes 25.46. The box is
            ' disabled, so the user cannot change the suggested quantity.
            Cont2.Text = Math.Round(QuantitaVersata, NumeroDecimali)
            Cont2.Enabled = False

            Cella.Controls.Add(Cont2)
            Riga.Cells.Add(Cella)

            Cella = New Web.UI.WebControls.TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("qrecuperata") Then
                Cella.Text = Language("qrecuperata")
            Else
                Cella.Text = "qrecuperata"
            End If
            Riga.Cells.Add(Cella)


            Cella = New Web.UI.WebControls.TableCell
            Cella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center

            Cont2 = New Web.UI.WebControls.TextBox
            Cont2.ID = "TextQuantitaRecuperata"
            Cont2.CssClass = "InputRedRight"
            Cont2.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');SommaValoreText('" & ClientID & "_TextQuantitaVersata','" & ClientID & "_TextQuantitaRecuperata','" & ClientID & "_CellTotVersamento');")
            Cont2.Width = Web.UI.WebControls.Unit.Pixel(60)
            ' The recovered quantity starts at 0 and is the only editable amount that feeds the
            ' running sum in onkeyup.
            Cont2.Text = 0

            Cella.Controls.Add(Cont2)
            Riga.Cells.Add(Cella)

            Cella = New Web.UI.WebControls.TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("qnonrecuperata") Then
                Cella.Text = Language("qnonrecuperata")
            Else
                Cella.Text = "qnonrecuperata"
            End If
            Riga.Cells.Add(Cella)


            Cella = New Web.UI.WebControls.TableCell
            Cella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center

            Cont2 = New Web.UI.WebControls.TextBox
            Cont2.ID = "TextQuantitaNonRecuperata"
            Cont2.CssClass = "InputRedRight"
            ' The non-recovered box is only validated as a decimal; it takes no part in the sum.
            Cont2.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            Cont2.Width = Web.UI.WebControls.Unit.Pixel(60)
            Cont2.Text = Math.Round(QuantitaNonRecuperate, NumeroDecimali)

            Cella.Controls.Add(Cont2)
            Riga.Cells.Add(Cella)


            Cella = New Web.UI.WebControls.TableCell
            Riga.Cells.Add(Cella)

            Cella = New Web.UI.WebControls.TableCell
            Riga.Cells.Add(Cella)

            TabellaVersamenti.Rows.Add(Riga)

            Riga = New Web.UI.WebControls.TableRow

            Cella = New Web.UI.WebControls.TableCell
            Cella.ColumnSpan = 11
            Cella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
            Cella.Text &= "&nbsp;"
            Riga.Cells.Add(Cella)

            TabellaVersamenti.Rows.Add(Riga)


            Riga = New Web.UI.WebControls.TableRow

            Cella = New Web.UI.WebControls.TableCell
            Cella.ColumnSpan = 11
            Cella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right

            Dim ContButton As New Web.UI.HtmlControls.HtmlInputButton()


            ContButton.ID = "ButtonConferma"
            ContButton.Attributes.Add("class", "ButtonBlue")
            ' The confirm button adds confermato=true except when the action was switched to
            ' "richiediqtaagg", in which case the post goes out unconfirmed.
            ContButton.Attributes.Add("onclick", "DeActivateActionKeyList('windowversameti');DeActivateFunctionKeyList('toolwindowversameti');AjaxExecute('" & url & If(RilevazioneOre.TotaleDifettosita > 0 AndAlso ControlloQtaAgg, "", "&confermato=true") & "','" & Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowversameti');")

            If Language.ContainsKey("conferma") Then
                ContButton.Value = Language("conferma")
            Else
                ContButton.Value = "conferma"
            End If

            Cella.Controls.Add(ContButton)
            Riga.Cells.Add(Cella)

            TabellaVersamenti.Rows.Add(Riga)


            ' The table is attached only after every row is built, so a failure above leaves no
            ' partial table.
            Window.Controls.Add(TabellaVersamenti)

            Connessione.Close()

        Catch ex As Exception
            ' The exception is logged with the current user and not rethrown, so the caller sees
            ' no error; the window just lacks the table.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' ConnectionState converts to True for any state other than Closed, so the connection
            ' is closed here after any failure.
            If Connessione.State Then Connessione.Close()
        End Try
    End Sub

#End Region

End Class
