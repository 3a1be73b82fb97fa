' Builds the content of the window used to record and reverse production deposits ("versamenti")
' for one phase of a production order, reading the phase key from the request.
' GeneraWindowMovimentaQuantita_Tabella loads the phase, its order, warehouse, phase master data,
' past deposits and quality-control lot data over one ODBC connection. It then lists each past
' deposit with a reverse or quality-control button and computes the quantity still depositable and
' the stock on hand. GeneraWindowMovimentaQuantita_Tabella_Intestazione receives those two figures
' and adds the header to the window before the main table, so the header renders above it. The
' new-deposit row and the confirm button then post back through AjaxExecute with the typed
' quantity.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Math
Imports System.Web.UI

Imports TelnoVan.TelnoVan

Partial Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "genera window"

    ''' <summary>
    ''' Fills Window with the history of deposits for the phase named by the "chiavefase" request
    ''' value, plus an input row for a new deposit; the header is delegated to
    ''' GeneraWindowMovimentaQuantita_Tabella_Intestazione once the two quantities are known.
    ''' </summary>
    Private Sub GeneraWindowMovimentaQuantita_Tabella(ByRef Window As WebWindow.WebWindow)

        ' One connection serves every lookup below; it is closed on success and again in Finally
        ' if it is still not closed.
        Dim Cn As New Odbc.OdbcConnection

        Try

            Cn.ConnectionString = Login.DBAziendaString
            Cn.Open()


            ' Each lookup is checked for a positive key or a non-blank code; a failure throws a
            ' coded exception that the Catch only logs, so the main table is never added to
            ' Window.
            Dim Fase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(Cn, Request.Item("chiavefase"))
            If Not (Fase.Chiave > 0) Then Throw New Exception("er_RecuperaFasediProduzione")
            Dim Ordine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Cn, Fase.ChiaveOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.RichText)
            If Not (Ordine.Chiave > 0) Then Throw New Exception("er_RecuperaRigaOrdineProduzione")
            ' The order's warehouse must exist because its collaudo warehouse is preferred below.
            Dim Magazzino As PWKernel.FunzioniMagazzino.Magazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(Cn, Ordine.Magazzino)
            If If(Magazzino.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" & Ordine.Magazzino)

            ' With no CodiceFase the phase master stays a freshly constructed record, so its
            ' isStoccaggio value is whatever that type defaults to.
            Dim FaseAnag As New PWKernel.FunzioniAnagrafiche.AnagraficaFasediProduzione
            If If(Fase.CodiceFase, "").Trim <> "" Then
                FaseAnag = FunzioniAnagrafiche.RecuperaAnagraficaFasediProduzione(Cn, Fase.CodiceFase)
                If If(FaseAnag.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & Fase.CodiceFase)
            End If

            Dim VersamentiFaseProduzione As ArrayList = FunzioniOrdiniProduzione.RecuperaVersamentiFaseProduzione(Cn, Fase.Chiave)
            Dim ProdottoCQ As PWKernel.FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(Cn, Fase.CodiceProdotto)


            'recupero testata e giacenze lotto
            Dim LottoCQ As New PWKernel.FunzioniControlloQualita.TestataLotto
            Dim DisponibilitaLotto As New PWKernel.FunzioniControlloQualita.GiacenzaLotto

            ' Lot data is read only for traceable products, using the order number as the external
            ' lot of a SemilavoratoIN lot; availability is read once at the phase's deposit
            ' warehouse and reused for every history row.
            If ProdottoCQ.Chiave > 0 AndAlso ProdottoCQ.Tracciabilita Then
                LottoCQ = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(Cn, Ordine.CodiceProdotto, PWKernel.FunzioniControlloQualita.TipoLotto.SemilavoratoIN, Ordine.NumeroOrdine, "")
                If LottoCQ.Chiave > 0 Then DisponibilitaLotto = FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(Cn, LottoCQ.Chiave, Fase.MagazzinoVersamento)
            End If

            ' The collaudo warehouse comes from the order's warehouse record, else from the
            ' company parameter MAGAZZINOCOLLAUDO, else stays empty.
            Dim MagazzinoCollaudo As String = ""
            If If(Magazzino.magazzinoCollaudo, "").Trim <> "" Then
                MagazzinoCollaudo = Magazzino.magazzinoCollaudo
            ElseIf Login.ParametriAziendali.ContainsKey("MAGAZZINOCOLLAUDO") AndAlso (Login.ParametriAziendali.Item("MAGAZZINOCOLLAUDO") & "").trim <> "" Then
                MagazzinoCollaudo = Login.ParametriAziendali.Item("MAGAZZINOCOLLAUDO")
            End If


            ' The outer padded table wraps the inner white table; it is attached to Window only
            ' after every row is built.
            Dim Tabella As New Table
            Tabella.CssClass = "PadTable"
            Tabella.Width = Unit.Percentage(100)
            Dim Riga As TableRow = New TableRow
            Dim Cella As TableCell = New TableCell
            Cella.CssClass = "PadCell"
            Dim Tabella2 As New Table
            Tabella2.CssClass = "WhiteTable"
            Tabella2.Width = Unit.Percentage(100)
            Tabella2.CellPadding = 3
            Tabella2.CellSpacing = 0
            Dim Riga2 As New TableRow
            Dim Cella2 As New TableCell

            Dim VersatoTotale As Decimal = 0
            ' The history block, with its title row spanning four columns, appears only when the
            ' phase has at least one deposit.
            If VersamentiFaseProduzione.Count > 0 Then

                'storico      
                Riga2 = New TableRow
                Cella2 = New TableCell
                Cella2.ColumnSpan = 4
                Cella2.CssClass = "BlueCell"
                ' Every label follows the same pattern: translated text when the key exists in
                ' Language, otherwise the key itself.
                If Language.ContainsKey("versamentieffettuati") Then
                    Cella2.Text = Language.Item("versamentieffettuati")
                Else
                    Cella2.Text = "versamentieffettuati"
                End If
                Riga2.Cells.Add(Cella2)
                Tabella2.Rows.Add(Riga2)

                ' Each deposit row has four cells: an empty 200px spacer, the label, the quantity
                ' and an action cell that may stay empty.
                For Each Versamento As PWKernel.FunzioniOrdiniProduzione.VersamentoProduzione In VersamentiFaseProduzione


                    'qta
                    Riga2 = New TableRow
                    Cella2 = New TableCell
                    Cella2.Width = Unit.Pixel(200)
                    Riga2.Cells.Add(Cella2)
                    'qta 1
                    Cella2 = New TableCell
                    Cella2.Width = Unit.Pixel(100)
                    Cella2.CssClass = "BlueCell"
                    If Language.ContainsKey("qtaversata") Then
                        Cella2.Text = Language.Item("qtaversata")
                    Else
                        Cella2.Text = "qtaversata"
                    End If
                    Riga2.Cells.Add(Cella2)
                    'qta 2
                    Cella2 = New TableCell
                    Cella2.Width = Unit.Pixel(100)
                    ' N0 shows the quantity with group separators and no decimal places.
                    Cella2.Text = Versamento.Quantita.ToString("N0")
                    Riga2.Cells.Add(Cella2)

                    Cella2 = New TableCell
                    'controllo giacenza lotto disponibile in magazzino collaudo
                    'di default il versamento è consentito
                    'se il prodotto è tracciabile
                    'se la gestione di magazzino della fase è attivata
                    'se la lotto è a magazzino
                    'solo in questi casi la gestione di magazzino prevede che venga verificata la disponibilità della giacenza lotto
                    Dim VersamentoControllato As Boolean = True
                    ' A deposit is reversible by default; when the product checks incoming goods
                    ' and the lot exists, it is reversible only if the lot's availability covers
                    ' this single deposit, e.g. 40 available against a 50 deposit blocks it.
                    If ProdottoCQ.Chiave > 0 AndAlso ProdottoCQ.controllaIngresso Then
                        If LottoCQ.Chiave > 0 Then
                            VersamentoControllato = False
                            If DisponibilitaLotto.QuantitaDisponibile >= Versamento.Quantita Then VersamentoControllato = True
                        End If
                    End If
                    If ProdottoCQ.ControlloQualita_StoccaggioProduzione Then
                        'CONTROLLI PER STOCCAGGIO LOTTO A MAGAZZINO WIP
                        'solo se non sono già stati superati tutti i controlli
                        'solo se il versamento è effettuato a wip
                        If VersamentoControllato = False AndAlso FaseAnag.isStoccaggio Then
                            'con stoccaggio lotto a magazzino
                            'verifichiamo se esiste giacenza lotto a magazzino
                            Dim Giacenza As PWKernel.FunzioniControlloQualita.GiacenzaLotto = FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(Cn, LottoCQ.Chiave, MagazzinoCollaudo)
                            If Not (Giacenza.Chiave > 0) Then
                                ' If the lot has no stock record in the collaudo warehouse, one is
                                ' inserted here while rendering and read back, so the comparison
                                ' below always has a record.
                                Dim ChiaveGiacenza As Integer = FunzioniControlloQualita.InserisciGiacenzaLotto(LottoCQ.Chiave, LottoCQ.TipoLotto, LottoCQ.LottoInterno, LottoCQ.LottoEsterno, LottoCQ.CodiceProdotto, MagazzinoCollaudo)
                                If Not (ChiaveGiacenza > 0) Then Throw New Exception("er_InserisciGiacenzaLottoCO_" & LottoCQ.Chiave)
                                Giacenza = FunzioniControlloQualita.RecuperaGiacenzaLotto(Cn, ChiaveGiacenza)
                            End If
                            If Giacenza.QuantitaDisponibile >= Versamento.Quantita Then VersamentoControllato = True
                        End If
                    End If
                    ' When the deposit is not covered by available stock, the action cell is left
                    ' empty and no reverse button is offered.
                    If VersamentoControllato Then


                        Dim ChiaveControlloQualita As Integer = 0
                        ' The quality-control key is looked up only when the phase is a storage
                        ' phase and the product has both incoming control and storage in
                        ' production enabled; otherwise it stays 0 and the delete button is shown.
                        If FaseAnag.isStoccaggio AndAlso ProdottoCQ.controllaIngresso AndAlso ProdottoCQ.ControlloQualita_StoccaggioProduzione Then
                            Dim Where As New Specialized.StringCollection
                            ' Single quotes are doubled so the warehouse code stays inside the SQL
                            ' string literal of the filter.
                            Where.Add("MAGAZZINO='" & MagazzinoCollaudo.Replace("'", "''") & "'")
                            ' Asks for the CHIAVECONTROLLOQ value linked to this deposit's key in
                            ' dt_maga_mov under the collaudo warehouse filter; -1 is passed as the
                            ' last argument.
                            ChiaveControlloQualita = Utility.GetCodeValue(Cn, "dt_maga_mov", Versamento.Chiave, "CHIAVECOLLEGAMENTOMOVIMENTI", "CHIAVECONTROLLOQ", True, Where, "", -1)
                        End If

                        ' A positive key means quality control has started on this quantity, so
                        ' instead of reversing, an error-styled button opens that control.
                        If ChiaveControlloQualita > 0 Then
                            'abbiamo già iniziato il controllo qualità, non permettiamo lo storno: la quantità risulterebbe già impegnata!
                            Dim ButtonControlloQualita = New HtmlInputButton
                            ButtonControlloQualita.Attributes.Add("class", "ButtonError")
                            If Language.ContainsKey("at_controlloqualitainiziato") Then
                                ButtonControlloQualita.Attributes.Add("title", Language.Item("at_controlloqualitainiziato"))
                            Else
                                ButtonControlloQualita.Attributes.Add("title", "at_controlloqualitainiziato")
                            End If
                            ' The button opens page 19 of GestioneControlloQualita in view mode
                            ' for the control found above, through the tab-switch script.
                            Dim UrlVersamento As String = "app=GestioneControlloQualita"
                            UrlVersamento &= "&page=19"

                            UrlVersamento &= "&chiavecontrollo=" & ChiaveControlloQualita

                            GeneraUrl(UrlVersamento, False, True, False)

                            ButtonControlloQualita.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?" & UrlVersamento & "&modalitascheda=visualizza", ""))
                            Cella2.Controls.Add(ButtonControlloQualita)
                        Else
                            'il versamento può essere stornato

                            Dim ButtonDelete = New HtmlInputButton
                            ButtonDelete.Attributes.Add("class", "ButtonDelete")
                            If Language.ContainsKey("eliminaversamento") Then
                                ButtonDelete.Attributes.Add("title", Language.Item("eliminaversamento"))
                            Else
                                ButtonDelete.Attributes.Add("title", "eliminaversamento")
                            End If

                            ' Request values are JavaScript-escaped because the URL ends up inside
                            ' a single-quoted string in the onclick handler.
                            Dim UrlDeleteMan As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("app"))
                            UrlDeleteMan &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("page"))
                            UrlDeleteMan &= "&azione=eliminamovimentaquantita"
                            UrlDeleteMan &= "&confermato=true"
                            UrlDeleteMan &= "&chiaveordine=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("chiaveordine"))
                            UrlDeleteMan &= "&chiaverilevazione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("chiaverilevazione"))
                            ' The deposit key identifies which row the eliminamovimentaquantita
                            ' action reverses; confermato=true skips a further confirmation step.
                            UrlDeleteMan &= "&chiaveversamento=" & Versamento.Chiave


                            GeneraUrl(UrlDeleteMan, True, True, False)
                            ' The window's action and function key lists are disabled before the
                            ' POST; the response is loaded into the container named by the
                            ' "container2" request value.
                            ButtonDelete.Attributes.Add("onclick", "DeActivateActionKeyList('windowmovimentaquantita');DeActivateFunctionKeyList('toolwindowmovimentaquantita');AjaxExecute('" & UrlDeleteMan & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST','windowmovimentaquantita');")
                            Cella2.Controls.Add(ButtonDelete)
                        End If
                    End If
                    Riga2.Cells.Add(Cella2)
                    Tabella2.Rows.Add(Riga2)

                    VersatoTotale += Versamento.Quantita

                Next

            End If

            'versamento in wip da rilevazione ordine
            Dim QuantitaVersabileDaOrdine As Decimal = 0
            ' Depositable quantity = output of the nearest earlier phase that produces into WIP,
            ' minus what the current sequence has already deposited.
            Dim SequenzaRecRiferimento As Integer = 0
            Dim QuantitaVersabileDaRecRif As Decimal = 0
            Dim QuantitaVersabileDaCurrentRec As Decimal = 0
            Dim FasiOrdine As List(Of PWKernel.FunzioniOrdiniProduzione.FasediProduzione) = FunzioniOrdiniProduzione.RecuperaFasidiProduzioneDaChiaveOrdine(Cn, Fase.ChiaveOrdine)
            ' The loop stops at the first phase with a higher sequence, so it relies on the phases
            ' arriving in ascending sequence order.
            For Each FaseRec As PWKernel.FunzioniOrdiniProduzione.FasediProduzione In FasiOrdine

                If FaseRec.Sequenza > Fase.Sequenza Then Exit For

                ' An earlier phase counts if it is subject to recording or has a deposit
                ' warehouse; a new sequence resets the reference, while phases sharing that
                ' sequence (components for later assembly) add to it.
                If (FaseRec.SoggettaRilevazione OrElse If(FaseRec.MagazzinoVersamento, "").Trim <> "") AndAlso FaseRec.Sequenza < Fase.Sequenza Then
                    If SequenzaRecRiferimento <> FaseRec.Sequenza Then
                        'prima fase che produce quantità in wip
                        SequenzaRecRiferimento = FaseRec.Sequenza
                        QuantitaVersabileDaRecRif = FaseRec.QuantitaVersata
                    Else
                        'altri componenti per assemblaggi successivi
                        QuantitaVersabileDaRecRif += FaseRec.QuantitaVersata
                    End If
                ElseIf FaseRec.SoggettaRilevazione OrElse (If(FaseRec.MagazzinoVersamento, "").Trim <> "" AndAlso FaseRec.Sequenza = Fase.Sequenza) Then
                    ' Reached for phases at the current sequence that are subject to recording or
                    ' have a deposit warehouse, and also for any earlier phase subject to
                    ' recording that failed the first test, which cannot happen since it would
                    ' have matched it.
                    QuantitaVersabileDaCurrentRec += FaseRec.QuantitaVersata
                End If

            Next
            ' Example: sequence 10 deposited 100, sequence 20 deposited 80, the current sequence
            ' 30 has deposited 30; the reference resets to 80, so 80 - 30 = 50; had 90 been
            ' deposited, -10 is clamped to 0.
            QuantitaVersabileDaOrdine = QuantitaVersabileDaRecRif - QuantitaVersabileDaCurrentRec
            If QuantitaVersabileDaOrdine < 0 Then QuantitaVersabileDaOrdine = 0

            Dim QuantitaMagazzino As Decimal = 0

            'recuperiamo la giacenza della fase da versare
            'in base alla tracciabilità (lotto o magazzino)
            If Fase.Chiave <> FunzioniOrdiniProduzione.RecuperaPrimaFasediProdSoggettaARilevazioni(Cn, Fase.ChiaveOrdine).Chiave Then
                'il prodotto non è semilavorato alla prima fase del ciclo

                If If(Fase.MagazzinoPrelievo, "").Trim <> "" Then
                    'gestione di magazzino attiva sulla fase: recuperiamo la giacenza a magazzino prelievo in base alla tracciabilità

                    If FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(Cn, Fase.CodiceProdotto).Tracciabilita Then
                        'prodotto tracciabile

                        Dim FaseCQ As New PWKernel.FunzioniControlloQualita(Login)

                        'recuperiamo il lotto in base all'ordine di produzione
                        Dim RecordLotto As PWKernel.FunzioniControlloQualita.TestataLotto = FaseCQ.RecuperaTestataLottoDaLottoInterno(Cn, Ordine.NumeroOrdine, Fase.CodiceProdotto)
                        ' Traceable products read the lot whose internal lot is the order number,
                        ' then its availability at the pick-up warehouse; both must exist or the
                        ' window is not built.
                        If Not (RecordLotto.Chiave > 0) Then Throw New Exception("er_RecuperaTestataLottoDaLottoInterno")

                        'recuperiamo la giacenza del lotto a magazzino prelievo
                        Dim GiacenzaLotto As PWKernel.FunzioniControlloQualita.GiacenzaLotto = FaseCQ.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(Cn, RecordLotto.Chiave, Fase.MagazzinoPrelievo)
                        If Not (GiacenzaLotto.Chiave > 0) Then Throw New Exception("Er_RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino")

                        QuantitaMagazzino = GiacenzaLotto.QuantitaDisponibile

                    Else
                        'prodotto non tracciabile
                        'recuperiamo la giacenza della fase da versare in magazzino prelievo
                        Dim RecordGiacenza As PWKernel.FunzioniMagazzino.GiacenzaProdottoAMagazzino
                        ' Non-traceable products read the plain product stock at the pick-up
                        ' warehouse; a blank product code in the result is treated as a failure.
                        RecordGiacenza = FunzioniMagazzino.RecuperaGiacenzaProdotto(Cn, Fase.MagazzinoPrelievo, Fase.CodiceProdotto, Nothing, Nothing, Nothing, False)
                        If If(RecordGiacenza.Prodotto, "").Trim = "" Then Throw New Exception("Er_RecuperaGiacenzaProdotto")

                        QuantitaMagazzino = RecordGiacenza.Quantita
                    End If

                End If

            End If

            ' Added to Window here, before the main table, so the header with the two quantities
            ' renders above the history and input rows.
            GeneraWindowMovimentaQuantita_Tabella_Intestazione(Window, QuantitaVersabileDaOrdine, QuantitaMagazzino)

            ' Empty full-width row used as a spacer between sections.
            Riga2 = New TableRow
            Cella2 = New TableCell

            Cella2.ColumnSpan = 4
            Cella2.HorizontalAlign = HorizontalAlign.Right
            Cella2.Text &= "&nbsp;"
            Riga2.Cells.Add(Cella2)
            Tabella2.Rows.Add(Riga2)

            'nuovo versamento
            Riga2 = New TableRow
            ' Input row for the new deposit: label, quantity label, textbox and a 200px padding
            ' cell.
            Cella2 = New TableCell
            Cella2.CssClass = "BlueCell"
            Cella2.Width = Unit.Pixel(200)
            If Language.ContainsKey("nuovoversamento") Then
                Cella2.Text = Language.Item("nuovoversamento")
            Else
                Cella2.Text = "nuovoversamento"
            End If
            Riga2.Cells.Add(Cella2)
            'qta 1
            Cella2 = New TableCell
            Cella2.Width = Unit.Pixel(100)
            Cella2.CssClass = "BlueCell"
            If Language.ContainsKey("qtadaversare") Then
                Cella2.Text = Language.Item("qtadaversare")
            Else
                Cella2.Text = "qtadaversare"
            End If
            Riga2.Cells.Add(Cella2)
            'qta 2
            Cella2 = New TableCell
            Cella2.Width = Unit.Pixel(100)
            Cella2.HorizontalAlign = HorizontalAlign.Center
            ' The fixed ID lets the confirm button's script find the textbox by this control's
            ' client ID plus "_TextQuantita".
            Dim TextQuantita As New TextBox
            TextQuantita.ID = "TextQuantita"
            TextQuantita.CssClass = "InputRedRight"
            TextQuantita.Width = Unit.Pixel(60)
            ' The default is the smaller non-zero figure: depositable 50 with stock 120 gives 50;
            ' depositable 50 with stock 20 gives 20; equal figures, or a stock of 0 as on the
            ' first phase, leave the box empty.
            If QuantitaVersabileDaOrdine <> 0 AndAlso QuantitaVersabileDaOrdine < QuantitaMagazzino Then
                'in base alla quantità versabile e alla disponibilità a magazzino si ricava il parametro di default per la quantità da versare
                TextQuantita.Text = Round(QuantitaVersabileDaOrdine, NumeroDecimali)
            ElseIf QuantitaMagazzino <> 0 AndAlso QuantitaMagazzino < QuantitaVersabileDaOrdine Then
                TextQuantita.Text = Round(QuantitaMagazzino, NumeroDecimali)
            End If
            Cella2.Controls.Add(TextQuantita)
            Riga2.Cells.Add(Cella2)
            'padding
            Cella2 = New TableCell
            Cella2.Width = Unit.Pixel(200)
            Riga2.Cells.Add(Cella2)
            Tabella2.Rows.Add(Riga2)

            Riga2 = New TableRow
            Cella2 = New TableCell

            Cella2.ColumnSpan = 4
            Cella2.HorizontalAlign = HorizontalAlign.Right
            Cella2.Text &= "&nbsp;"
            Riga2.Cells.Add(Cella2)
            Tabella2.Rows.Add(Riga2)

            'pulsante aggiungi
            Riga2 = New TableRow
            Cella2 = New TableCell

            Cella2.ColumnSpan = 4
            Cella2.HorizontalAlign = HorizontalAlign.Right
            ' The confirm button posts inseriscimovimentaquantita for the order and phase taken
            ' from the request.
            Dim ButtonVersa As New HtmlInputButton
            ButtonVersa.ID = "ButtonConferma"
            ButtonVersa.Attributes.Add("class", "ButtonBlue")
            Dim UrlVersa As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("app"))
            UrlVersa &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("page"))
            UrlVersa &= "&azione=inseriscimovimentaquantita"
            UrlVersa &= "&chiaveordine=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("chiaveordine"))
            UrlVersa &= "&chiavefase=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("chiavefase"))
            ' The quote closes the server-built string so the browser appends the textbox value at
            ' click time; encodeURIComponent keeps characters such as "+" or "$" intact in the
            ' URL.
            UrlVersa &= "&quantita='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantita').value)+'" 'inserito come stringa da cui poi recuperiamo la quantità con encode uri (per patch $ e simbolo +) 
            GeneraUrl(UrlVersa, True, True, False)
            ' confermato=true is appended after GeneraUrl, directly inside the onclick script, and
            ' the response goes to the "container2" container as for the delete button.
            ButtonVersa.Attributes.Add("onclick", "DeActivateActionKeyList('windowmovimentaquantita');DeActivateFunctionKeyList('toolwindowmovimentaquantita');AjaxExecute('" & UrlVersa & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST','windowmovimentaquantita');")
            If Language.ContainsKey("conferma") Then
                ButtonVersa.Value = Language.Item("conferma")
            Else
                ButtonVersa.Value = "conferma"
            End If
            Cella2.Controls.Add(ButtonVersa)
            Riga2.Cells.Add(Cella2)
            Tabella2.Rows.Add(Riga2)

            ' Only now is the finished inner table nested in the padded cell and attached, so a
            ' failure above leaves no partial table in Window.
            Cella.Controls.Add(Tabella2)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)

            ' Closed here on success; the Finally below closes it as well whenever its state is
            ' not Closed, e.g. after an exception.
            Cn.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

        Finally
            If Cn.State Then Cn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Builds the header: an icon spanning two rows, the translated explanation across four
    ''' columns, then the depositable and stock quantities side by side.
    ''' </summary>
    Private Sub GeneraWindowMovimentaQuantita_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByVal QuantitaDaVersare As Decimal, ByVal QuantitaMaga As Decimal)

        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            'Aggiunge icona
            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.Width = Unit.Pixel(60)
            ' The icon cell spans both header rows, so the second row needs only the four label
            ' and value cells (20/30/20/30 percent widths).
            Cella.RowSpan = 2
            Dim iconaDiv As HtmlGenericControl = New HtmlGenericControl("DIV")
            iconaDiv.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cella.Controls.Add(iconaDiv)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.ColumnSpan = 4
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazionemovimentaquantita") Then
                Cella.Text = Language.Item("spiegazionemovimentaquantita")
            Else
                Cella.Text = "spiegazionemovimentaquantita"
            End If
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Riga = New TableRow
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Width = Unit.Percentage(20)
            If Language.ContainsKey("qtadaversare") Then
                Cella.Text = Language.Item("qtadaversare")
            Else
                Cella.Text = "qtadaversare"
            End If
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Percentage(30)
            ' Both figures use NumeroDecimali decimal places; with 2, a value of 1234.5 shows as
            ' "1,234.50" in an English culture.
            Cella.Text = QuantitaDaVersare.ToString("N" & NumeroDecimali)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Width = Unit.Percentage(20)
            If Language.ContainsKey("qtamagazzino") Then
                Cella.Text = Language.Item("qtamagazzino")
            Else
                Cella.Text = "qtamagazzino"
            End If
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Percentage(30)
            Cella.Text = QuantitaMaga.ToString("N" & NumeroDecimali)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Window.Controls.Add(Tabella)

        Catch ex As Exception
            ' Errors are logged for the current user and the header is simply left out; the caller
            ' goes on building the main table.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#End Region

End Class
