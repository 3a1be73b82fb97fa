' Renders one sales-invoice line as a row of an ASP.NET Table inside the SchedaFattura user
' control, together with any follow-up rows that line needs. StampaTabellaRighe_Dati_Riga combines
' several sources to build the cells from left to right: the line object, company parameters in
' Login.ParametriAziendali, control parameters in ListaParametri, Language labels and query-string
' values. The caller passes in running totals and a commesse dictionary by reference, and these
' are carried through the whole call. Once the main row is in the table, helper methods append a
' sales-unit row, bill-of-materials expansions and detailed accounting rows, in that order, so
' they sit directly below their line. Any failure is logged and swallowed, so the caller can
' continue with the next line.
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Partial Public Class SchedaFattura
    Inherits System.Web.UI.UserControl

#Region "Property"
    ' Dizionario contenente il linguaggio
    ' Dizionario contenente i parametri personalizzati del pagamento
    ' Settaggio relativo alla modalita con quale e' stata aperta la scheda 
    ' Classe esenzione in corso

    ' Oggetto che gestisce le funzioni fatture vendita
    ' Oggetto che gestisce le funzioni ordini vendita
    ' Oggetto che gestisce le funzioni prodotti
    ' Oggetto che gestisce le funzioni controllo qualita
    ' Oggetto che gestisce le funzioni Campagne promozionali

    ' Parametri che indicano quanterimente  decimali ci sono in Valori
    ' Parametri che indicano quanterimente  decimali ci sono in Quantita
    ' Parametri che indicano quanterimente  decimali ci sono in Sconti
    ' Parametri che indicano quanterimente  decimali ci sono in Totali

#End Region

#Region "Tabella di riferimento: Dati"
    ''' <summary>
    ''' Does nothing unless StampaRiga is True. Every branch fills the same nine data columns
    ''' between the order/warehouse cells and the final cell. TotaleRighe and TotaleRiferimento grow
    ''' by the line's rounded VaTot, except for Commessa lines. HashCommesse is only handed on to
    ''' the detailed-row helper, and MaxOrdinamento only to the cascade menu.
    ''' </summary>
    Private Sub StampaTabellaRighe_Dati_Riga(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Table, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura, ByVal MaxOrdinamento As Integer, ByVal ObjCampagna As PWKernel.FunzioniCampagnePromozionali.CampagnaPromozionale, ByRef TotaleRighe As Decimal, ByRef StampaRiga As Boolean, ByVal FiltroOrdine As String, ByVal FiltroDdt As String, ByRef HashCommesse As Dictionary(Of String, String), ByRef TotaleRiferimento As Decimal)
        Try
            ' One variable serves the quality-control, discount and withholding buttons. Each use
            ' assigns a fresh HtmlInputButton, so controls already placed in earlier cells keep
            ' their own settings.
            Dim ButtonEsenzione As System.Web.UI.HtmlControls.HtmlInputButton = Nothing
            Dim tabella_Row As TableRow

            Dim tabella_Cell As TableCell

            ' When StampaRiga is False, nothing is rendered and neither running total changes.
            If StampaRiga Then

                ' Aggiunge la riga alla testata
                tabella_Row = New TableRow
                ' Cella relativa al CONTROLLO QUALITA'
                tabella_Cell = New TableCell
                tabella_Cell.Width = Unit.Percentage(2)
                ' RowSpan 2 is set when all of these hold: the company uses sales units
                ' (UTILIZZAUMVENDITA non-blank and parsing True), the line is a product, and its
                ' unit differs from UMVendita. In that case a second row follows this one and this
                ' cell stretches over it. The blank check runs before Boolean.Parse so an empty
                ' value does not throw; other non-boolean text would throw and end in the Catch.
                If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) = True AndAlso RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto AndAlso RigaFattura.UnitaMisura <> RigaFattura.UMVendita Then tabella_Cell.RowSpan = 2

                ' Creo la colonna solo se non sono in una riga di un ddt, in quel caso lo stato lo tengo
                'altrimenti potrei rischiare un errore in caso di prodotti senza distinta con piu ddt
                'a verifica in base alle quantita
                If RigaFattura.ChiaveRigaDDT = 0 Then
                    'Verifico se l'articolo e' in tracciabilita' per vedere se visualizzare il controllo qualita'
                    Dim ParametriControlloQualita As PWKernel.FunzioniProdotti.ParametriControlloQualita
                    ' Quality-control parameters are fetched only for product lines, looked up by
                    ' product code.
                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBData, RigaFattura.Prodotto)
                    ' Only items under traceability get a status marker, and only when the
                    ' document's Causale is not flagged NoMovMaga.
                    If ParametriControlloQualita.Tracciabilita Then
                        If Not Causale.NoMovMaga Then
                            'Verifico se il documento necessita di controllo qualita' di entrata e/o in uscita
                            Dim ControlPrel As PWKernel.FunzioniControlloQualita.ResultContrComplPrelievi
                            ' The result classifies the line's picking state. Each of the three
                            ' outcomes tested below places a ButtonError marker with its own
                            ' title; any other outcome leaves the cell empty.
                            ControlPrel = FunzioniControlloQualita.ControllaCompletamentoPrelievi(DBData, 2, RigaFattura.Chiave, RigaFattura.Magazzino, False)

                            If ControlPrel = PWKernel.FunzioniControlloQualita.ResultContrComplPrelievi.QuantitaNonSufficente Then
                                ButtonEsenzione = New HtmlInputButton
                                ButtonEsenzione.Attributes.Add("class", "ButtonError")
                                tabella_Cell.Controls.Add(ButtonEsenzione)
                                tabella_Cell.Attributes.Add("title", "Attenzione!!! Prelievo non completato")
                            ElseIf ControlPrel = PWKernel.FunzioniControlloQualita.ResultContrComplPrelievi.NecessitaControlloFinale Then
                                ButtonEsenzione = New HtmlInputButton
                                ButtonEsenzione.Attributes.Add("class", "ButtonError")
                                tabella_Cell.Controls.Add(ButtonEsenzione)
                                tabella_Cell.Attributes.Add("title", "Attenzione!!! Necessita controllo qualità finale")
                            ElseIf ControlPrel = PWKernel.FunzioniControlloQualita.ResultContrComplPrelievi.QtaNonSuffENecContrFinale Then
                                ButtonEsenzione = New HtmlInputButton
                                ButtonEsenzione.Attributes.Add("class", "ButtonError")
                                tabella_Cell.Controls.Add(ButtonEsenzione)
                                ' The combined outcome puts both warnings on separate lines of the
                                ' same title.
                                tabella_Cell.Attributes.Add("title", "Attenzione!!! Prelievo non completato" & System.Environment.NewLine &
                                                            "Attenzione!!! Necessita controllo qualità finale")
                            End If
                        End If
                    End If
                End If

                ' The quality cell is added even when empty, so the column stays aligned with the
                ' other rows.
                tabella_Row.Cells.Add(tabella_Cell)


                ' Cella relativa al campo prodotto
                If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) = True Then InserisciImmagine(DBData, tabella_Row, RigaFattura.Prodotto)

                ' Cella relativa al campo prodotto
                tabella_Cell = New TableCell
                ' Calcolo la size della cella
                Dim SizeDescrizione As Integer = 39
                ' Same sales-unit condition as the quality cell, so the description also spans the
                ' extra row.
                If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) = True AndAlso RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto AndAlso RigaFattura.UnitaMisura <> RigaFattura.UMVendita Then tabella_Cell.RowSpan = 2
                ' Worked widths: 39% by default, 33% with product photos, 29% with the warehouse
                ' column, 23% with both. The 10 removed for the warehouse equals the 10% width
                ' that column gets further down.
                If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) = True Then SizeDescrizione = SizeDescrizione - 6
                If ListaParametri.ContainsKey("VISUALIZZACAMPOMAGAZZINO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACAMPOMAGAZZINO")) = True Then SizeDescrizione = SizeDescrizione - 10
                tabella_Cell.Width = Unit.Percentage(SizeDescrizione)
                ' truncateDesc adds the textTruncate class to the cell; the full text is also
                ' placed in the tooltip below.
                If truncateDesc Then
                    tabella_Cell.CssClass = "textTruncate LinkCell"
                Else
                    tabella_Cell.CssClass = "LinkCell"
                End If
                Dim TestoDescrizione As String = ""
                ' Product and note lines show code plus description. Protocol, commessa and
                ' cost-detail lines show the description only. Any other type shows a kit marker
                ' when DistintaBase is filled, and nothing otherwise.
                Select Case RigaFattura.TipoRiga

                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
                        TestoDescrizione &= RigaFattura.Prodotto & " - " & RigaFattura.DescrizioneProdotto

                        ' The product code passes through Utility.ValidateString with the
                        ' letters-and-digits match type before being embedded. The quote-and-plus
                        ' fragments splice a browser-side encodeURIComponent call into the script
                        ' text that CreaScriptCambioTab produces.
                        Dim LinkNuovaScheda As String = "app=GestioneProdotti&page=3&codice='+ encodeURIComponent('" & Utility.ValidateString(If(RigaFattura.Prodotto, ""), TelnoVan.TelnoVan.MatchType.SoloLettereENumeri) & "') + '"
                        ' Double-click opens the product card (GestioneProdotti, page 3) in view
                        ' mode through CreaScriptCambioTab.
                        tabella_Cell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & LinkNuovaScheda & "&modalitascheda=visualizza", ""))

                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Protocollo, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commessa, TelnoVan.TelnoVan.TipoRigaCicloAttivo.DettaglioCosto
                        TestoDescrizione = RigaFattura.DescrizioneProdotto

                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Nota
                        TestoDescrizione = RigaFattura.Prodotto & " - " & RigaFattura.DescrizioneProdotto


                    Case Else
                        If RigaFattura.DistintaBase <> "" Then TestoDescrizione = "(Kit " & RigaFattura.DistintaBase & ")"
                End Select
                ' Text is HTML-encoded because a TableCell writes Text as raw markup; the tooltip
                ' receives the plain string.
                tabella_Cell.Text = System.Web.HttpUtility.HtmlEncode(TestoDescrizione)
                tabella_Cell.ToolTip = TestoDescrizione
                tabella_Row.Cells.Add(tabella_Cell)


                ' Cella relativa al numero ordine
                tabella_Cell = New TableCell
                tabella_Cell.Width = Unit.Percentage(14)

                ' Recupera il numero ordine
                Dim RigaOrdine As PWKernel.FunzioniOrdiniVendita.RigaOrdine = Nothing
                ' A key above zero means the invoice line comes from a sales-order line. Otherwise
                ' the order cell stays empty but is still added, keeping the column.
                If RigaFattura.ChiaveRigaOrdine > 0 Then
                    RigaOrdine = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBData, RigaFattura.ChiaveRigaOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.VAUOTA)
                    ' The order date is stored as yyyyMMdd text and shown as dd/MM/yyyy;
                    ' ParseExact throws on any other shape, which ends in the Catch. The text
                    ' carries markup, so NumeroOrdine is inserted unencoded.
                    tabella_Cell.Text = "<font class='BlueCell'>N.</font>" & RigaOrdine.NumeroOrdine & " <font class='BlueCell'>dt.</font> " & System.DateTime.ParseExact(RigaOrdine.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                    tabella_Cell.CssClass = "LinkCell"
                    ' Labels are taken from Language with the key itself as fallback, the same
                    ' pattern used for every label below.
                    If Language.ContainsKey("apriordine") Then
                        tabella_Cell.ToolTip = Language("apriordine")
                    Else
                        tabella_Cell.ToolTip = "apriordine"
                    End If
                    ' Double-click opens the linked order (GestioneOrdiniVendita, page 6) in view
                    ' mode, keyed by ChiaveOrdine rather than the order line.
                    tabella_Cell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneOrdiniVendita&page=6&chiaveordine=" & RigaOrdine.ChiaveOrdine & "&modalitascheda=visualizza", ""))
                End If

                tabella_Row.Cells.Add(tabella_Cell)

                ' Cella relativa al campo magazzino 
                If ListaParametri.ContainsKey("VISUALIZZACAMPOMAGAZZINO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACAMPOMAGAZZINO")) = True Then
                    tabella_Cell = New TableCell
                    tabella_Cell.Width = Unit.Percentage(10)
                    tabella_Cell.CssClass = "textTruncate"
                    ' A blank or Nothing warehouse leaves an empty cell, which is still added so
                    ' the column is kept.
                    If If(RigaFattura.Magazzino, "").Trim <> "" Then
                        ' Shows the code followed by the description looked up in an_magazzini by
                        ' CODICE. Appending "" turns a Nothing lookup result into an empty string.
                        Dim TestoMagazzino As String = RigaFattura.Magazzino & " - " & Utility.GetCodeValue(DBData, "an_magazzini", RigaFattura.Magazzino, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                        tabella_Cell.Text = System.Web.HttpUtility.HtmlEncode(TestoMagazzino)
                        tabella_Cell.ToolTip = TestoMagazzino
                    End If
                    tabella_Row.Cells.Add(tabella_Cell)
                End If

                ' Genera la riga dati relativa al TIPO 4 (Omaggio)
                If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commessa Then
                    ' Riga relativa alla commessa
                    tabella_Cell = New TableCell
                    ' Commessa lines use their own layout. This two-column blank replaces the
                    ' delivery-date and weight cells of other lines, and the four-column blank at
                    ' the end covers price, discount, total and VAT. Both layouts therefore fill
                    ' nine columns. Commessa lines never reach the totals.
                    tabella_Cell.ColumnSpan = 2
                    tabella_Cell.HorizontalAlign = HorizontalAlign.Center
                    tabella_Cell.Text = ""
                    tabella_Row.Cells.Add(tabella_Cell)

                    ' Cella relativa all'unita' di misura
                    tabella_Cell = New TableCell
                    tabella_Cell.Width = Unit.Percentage(2)
                    tabella_Cell.HorizontalAlign = HorizontalAlign.Center
                    tabella_Cell.Text = RigaFattura.UnitaMisura
                    tabella_Row.Cells.Add(tabella_Cell)

                    ' Cella relativa alla quantita'
                    tabella_Cell = New TableCell
                    tabella_Cell.Width = Unit.Percentage(6)
                    ' Quantity is printed only when positive, with NumeroDecimaliQuantita
                    ' decimals; with 2 decimals a quantity of 3 shows as 3.00 in the current
                    ' culture's format.
                    If RigaFattura.Quantita > 0 Then tabella_Cell.Text = RigaFattura.Quantita.ToString("N" & NumeroDecimaliQuantita)
                    tabella_Cell.HorizontalAlign = HorizontalAlign.Right
                    tabella_Row.Cells.Add(tabella_Cell)

                    ' Cella relativa alla promozione
                    tabella_Cell = New TableCell
                    tabella_Cell.Width = Unit.Percentage(2)
                    tabella_Cell.HorizontalAlign = HorizontalAlign.Right
                    ' Marker precedence is promotion plus gift, then promotion only, then gift
                    ' only. Both promotion branches read ObjCampagna.Descrizione, so the caller
                    ' must pass a campaign whenever Promozione is above zero. A Nothing campaign
                    ' would throw, and the Catch would drop the row.
                    If RigaFattura.Promozione > 0 AndAlso RigaFattura.Omaggio Then
                        Dim TooltipText As String = ""
                        If Language.ContainsKey("omaggiopromozione") Then
                            TooltipText = Language("omaggiopromozione")
                        Else
                            TooltipText = "omaggiopromozione"
                        End If
                        TooltipText &= ": " & ObjCampagna.Descrizione
                        Dim ButtonPromozione As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                        ButtonPromozione.Attributes.Add("class", "ButtonRegaloPromo")
                        ButtonPromozione.Attributes.Add("title", TooltipText)
                        tabella_Cell.Controls.Add(ButtonPromozione)
                    ElseIf RigaFattura.Promozione > 0 Then
                        Dim TooltipText As String = ""
                        If Language.ContainsKey("promozione") Then
                            TooltipText = Language("promozione")
                        Else
                            TooltipText = "promozione"
                        End If
                        TooltipText &= ": " & ObjCampagna.Descrizione
                        Dim ButtonPromozione As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                        ButtonPromozione.Attributes.Add("class", "ButtonPromo")
                        ButtonPromozione.Attributes.Add("title", TooltipText)
                        tabella_Cell.Controls.Add(ButtonPromozione)
                    ElseIf RigaFattura.Omaggio Then
                        Dim TooltipText As String = ""
                        If Language.ContainsKey("omaggio") Then
                            TooltipText = Language("omaggio")
                        Else
                            TooltipText = "omaggio"
                        End If
                        Dim ButtonPromozione As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                        ButtonPromozione.Attributes.Add("class", "ButtonRegalo")
                        ButtonPromozione.Attributes.Add("title", TooltipText)
                        tabella_Cell.Controls.Add(ButtonPromozione)
                    End If
                    tabella_Row.Cells.Add(tabella_Cell)

                    ' Inserisco due celle vuote per unire le colonne
                    tabella_Cell = New TableCell
                    ' Four merged blank columns stand in for price, discount, total and VAT.
                    tabella_Cell.ColumnSpan = 4
                    tabella_Cell.Text = ""
                    tabella_Cell.HorizontalAlign = HorizontalAlign.Right
                    tabella_Row.Cells.Add(tabella_Cell)

                Else
                    ' Cella relativa alla consegna richiesta
                    tabella_Cell = New TableCell
                    tabella_Cell.Width = Unit.Percentage(6)
                    tabella_Cell.HorizontalAlign = HorizontalAlign.Center
                    ' Utility.IsDate gates ParseExact, so a blank or unparsable requested delivery
                    ' date gives an empty cell instead of an exception.
                    If Utility.IsDate(RigaFattura.DataConsegnaRichiesta) Then
                        tabella_Cell.Text = System.DateTime.ParseExact(RigaFattura.DataConsegnaRichiesta, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                    Else
                        tabella_Cell.Text = ""
                    End If
                    tabella_Row.Cells.Add(tabella_Cell)

                    ' Cella relativa al peso/quantita. Solo se trattasi di spesa e non di testo o di piede (C31/U30)

                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.DettaglioCosto OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                        tabella_Cell = New TableCell
                        tabella_Cell.Width = Unit.Percentage(6)
                        ' Weight always uses two decimals and a KG suffix, independent of the
                        ' configured decimal counts.
                        tabella_Cell.Text = RigaFattura.Peso.ToString("N2") & " KG"
                        tabella_Cell.HorizontalAlign = HorizontalAlign.Right
                        tabella_Row.Cells.Add(tabella_Cell)

                        ' Cella relativa all'unita' di misura
                        tabella_Cell = New TableCell
                        tabella_Cell.HorizontalAlign = HorizontalAlign.Center
                        tabella_Cell.Width = Unit.Percentage(2)
                        tabella_Cell.Text = RigaFattura.UnitaMisura
                        tabella_Row.Cells.Add(tabella_Cell)

                        tabella_Cell = New TableCell
                        tabella_Cell.HorizontalAlign = HorizontalAlign.Right
                        tabella_Cell.Width = Unit.Percentage(6)
                        ' Unlike the Commessa layout, the quantity here is printed even when it is
                        ' zero.
                        tabella_Cell.Text = Decimal.Parse(RigaFattura.Quantita).ToString("N" & NumeroDecimaliQuantita)
                        tabella_Row.Cells.Add(tabella_Cell)

                    ElseIf RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commessa AndAlso RigaFattura.Quantita > 0 Then
                        tabella_Cell = New TableCell
                        tabella_Cell.Width = Unit.Percentage(6)
                        tabella_Cell.HorizontalAlign = HorizontalAlign.Right
                        tabella_Row.Cells.Add(tabella_Cell)

                        ' Cella relativa all'unita' di misura
                        tabella_Cell = New TableCell
                        tabella_Cell.HorizontalAlign = HorizontalAlign.Center
                        tabella_Cell.Width = Unit.Percentage(2)
                        tabella_Cell.Text = RigaFattura.UnitaMisura
                        tabella_Row.Cells.Add(tabella_Cell)

                        tabella_Cell = New TableCell
                        tabella_Cell.HorizontalAlign = HorizontalAlign.Right
                        tabella_Cell.Width = Unit.Percentage(6)
                        tabella_Cell.Text = Decimal.Parse(RigaFattura.Quantita).ToString("N" & NumeroDecimaliQuantita)
                        tabella_Row.Cells.Add(tabella_Cell)
                    Else
                        tabella_Cell = New TableCell
                        ' Lines that are neither products nor cost details get one blank cell
                        ' merged over the weight, unit and quantity columns, keeping the column
                        ' count.
                        tabella_Cell.ColumnSpan = 3
                        tabella_Cell.HorizontalAlign = HorizontalAlign.Right
                        tabella_Cell.Width = Unit.Percentage(14)
                        tabella_Cell.Text = ""
                        tabella_Row.Cells.Add(tabella_Cell)
                    End If

                    ' Cella relativa alla promozione
                    tabella_Cell = New TableCell
                    tabella_Cell.HorizontalAlign = HorizontalAlign.Right
                    tabella_Cell.Width = Unit.Percentage(2)
                    ' Same promotion/gift marker rules as in the Commessa layout, including the
                    ' need for ObjCampagna whenever Promozione is above zero.
                    If RigaFattura.Promozione > 0 AndAlso RigaFattura.Omaggio Then
                        Dim TooltipText As String = ""
                        If Language.ContainsKey("omaggiopromozione") Then
                            TooltipText = Language("omaggiopromozione")
                        Else
                            TooltipText = "omaggiopromozione"
                        End If
                        TooltipText &= ": " & ObjCampagna.Descrizione
                        Dim ButtonPromozione As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                        ButtonPromozione.Attributes.Add("class", "ButtonRegaloPromo")
                        ButtonPromozione.Attributes.Add("title", TooltipText)
                        tabella_Cell.Controls.Add(ButtonPromozione)
                    ElseIf RigaFattura.Promozione > 0 Then
                        Dim TooltipText As String = ""
                        If Language.ContainsKey("promozione") Then
                            TooltipText = Language("promozione")
                        Else
                            TooltipText = "promozione"
                        End If
                        TooltipText &= ": " & ObjCampagna.Descrizione
                        Dim ButtonPromozione As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                        ButtonPromozione.Attributes.Add("class", "ButtonPromo")
                        ButtonPromozione.Attributes.Add("title", TooltipText)
                        tabella_Cell.Controls.Add(ButtonPromozione)
                    ElseIf RigaFattura.Omaggio Then
                        Dim TooltipText As String = ""
                        If Language.ContainsKey("omaggio") Then
                            TooltipText = Language("omaggio")
                        Else
                            TooltipText = "omaggio"
                        End If
                        Dim ButtonPromozione As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                        ButtonPromozione.Attributes.Add("class", "ButtonRegalo")
                        ButtonPromozione.Attributes.Add("title", TooltipText)
                        tabella_Cell.Controls.Add(ButtonPromozione)
                    End If
                    tabella_Row.Cells.Add(tabella_Cell)

                    ' Cella relativa al prezzo
                    tabella_Cell = New TableCell
                    tabella_Cell.Width = Unit.Percentage(6)
                    ' Price uses NumeroDecimaliValori. The tooltip repeats unit and formatted
                    ' quantity, then currency and the unformatted price.
                    tabella_Cell.Text = RigaFattura.Prezzo.ToString("N" & NumeroDecimaliValori)
                    tabella_Cell.ToolTip = RigaFattura.UnitaMisura & " " & Decimal.Parse(RigaFattura.Quantita).ToString("N" & NumeroDecimaliQuantita) & System.Environment.NewLine & RigaFattura.Valuta & " " & RigaFattura.Prezzo
                    tabella_Cell.HorizontalAlign = HorizontalAlign.Right
                    tabella_Row.Cells.Add(tabella_Cell)

                    ' Cella relativa allo sconto
                    tabella_Cell = New TableCell
                    tabella_Cell.Width = Unit.Percentage(6)

                    ' Discounts 1 to 3 are joined with '+' and shown only when positive. For
                    ' example, Sconto1 10, Sconto2 5 and Sconto3 0 with zero decimals give '10+5'.
                    Dim LabelSconto As New Label
                    ' Recupera gli sconti fino ad ora calcolati
                    If RigaFattura.Sconto1 > 0 Then LabelSconto.Text &= RigaFattura.Sconto1.ToString("N" & NumeroDecimaliSconti)
                    If RigaFattura.Sconto2 > 0 Then LabelSconto.Text &= "+" & RigaFattura.Sconto2.ToString("N" & NumeroDecimaliSconti)
                    If RigaFattura.Sconto3 > 0 Then LabelSconto.Text &= "+" & RigaFattura.Sconto3.ToString("N" & NumeroDecimaliSconti)
                    tabella_Cell.Controls.Add(LabelSconto)
                    ' Discounts 4 to 9 and ScontoNC are not written out. Any non-zero value among
                    ' them, positive or negative, only adds a percentage marker button next to the
                    ' label.
                    If RigaFattura.Sconto4 <> 0 OrElse RigaFattura.Sconto5 <> 0 OrElse RigaFattura.Sconto6 <> 0 OrElse
                                RigaFattura.Sconto7 <> 0 OrElse RigaFattura.Sconto8 <> 0 OrElse RigaFattura.Sconto9 <> 0 OrElse
                                RigaFattura.ScontoNC <> 0 Then
                        ButtonEsenzione = New HtmlInputButton
                        ButtonEsenzione.Attributes.Add("class", "ButtonPercentage")
                        tabella_Cell.Controls.Add(ButtonEsenzione)
                    End If
                    tabella_Cell.HorizontalAlign = HorizontalAlign.Right
                    tabella_Row.Cells.Add(tabella_Cell)

                    ' Cella relativa al valore della riga (imponibile)
                    tabella_Cell = New TableCell
                    tabella_Cell.Width = Unit.Percentage(6)
                    ' Gift lines are grey whatever their value. For other lines, negative totals
                    ' are red, zero totals grey, and positive totals keep the default style.
                    If RigaFattura.Omaggio Then
                        tabella_Cell.CssClass = "GrayCell"
                    Else
                        If RigaFattura.VaTot < 0 Then
                            tabella_Cell.CssClass = "RedCell"
                        ElseIf RigaFattura.VaTot = 0 Then
                            tabella_Cell.CssClass = "GrayCell"

                        End If
                    End If
                    ' The cell uses NumeroDecimaliTotali, while the running totals below always
                    ' use two decimals.
                    tabella_Cell.Text = RigaFattura.VaTot.ToString("N" & NumeroDecimaliTotali)

                    tabella_Cell.HorizontalAlign = HorizontalAlign.Right
                    tabella_Row.Cells.Add(tabella_Cell)

                    ' Cella relativa al codice iva
                    tabella_Cell = New TableCell
                    tabella_Cell.Width = Unit.Percentage(3)
                    tabella_Cell.HorizontalAlign = HorizontalAlign.Center
                    ' Controlla se la dichiarazione è stata violata
                    If EsenzioneInCorso.Codice > 0 AndAlso RigaFattura.CodiceIva <> EsenzioneInCorso.AssoggettamentoFiscale Then
                        tabella_Cell.CssClass = "RedCell"
                        If Language.ContainsKey("nonrispettaesenzione") Then
                            tabella_Cell.ToolTip = Language("nonrispettaesenzione")
                        Else
                            tabella_Cell.ToolTip = "nonrispettaesenzione"
                        End If
                    End If
                    tabella_Cell.Text = RigaFattura.CodiceIva
                    tabella_Row.Cells.Add(tabella_Cell)

                    ' Both ByRef totals receive the same amount, rounded to two decimals with
                    ' midpoints away from zero: VaTot 10.005 adds 10.01 and -10.005 adds -10.01.
                    ' Because each line is rounded before summing, the total can differ from
                    ' rounding the sum of raw values.
                    TotaleRighe += Math.Round(RigaFattura.VaTot, 2, MidpointRounding.AwayFromZero)
                    'valuta estero 
                    TotaleRiferimento += Math.Round(RigaFattura.VaTot, 2, MidpointRounding.AwayFromZero)

                End If

                ' Se la modalita scheda è VISUALIZZA, allora è necessario stampare l'ultima cella
                ' Se la modalita scheda è INSERISCI, MODIFICA o ELIMINA, non stampa l'ultima cella piu le celle relativa al cascade
                If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizza AndAlso ((If(Request("modalitavisualizza"), "") & "").Trim = "ritenute" OrElse (If(Request("azione"), "") & "").Trim = "impostaesenzconai") Then
                    ' Reached only in view mode when the query asks for the withholding view or
                    ' the impostaesenzconai action; missing query values read as empty. It adds
                    ' one status cell in place of the cascade menu.
                    tabella_Cell = New TableCell
                    tabella_Cell.Width = Unit.Percentage(2)
                    ' Spans the sales-unit row, like the quality and description cells.
                    If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) = True AndAlso RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto AndAlso RigaFattura.UnitaMisura <> RigaFattura.UMVendita Then tabella_Cell.RowSpan = 2
                    ' Appending "" makes a Nothing withholding code count as blank.
                    If (RigaFattura.CodRitenuta & "").Trim <> "" Then
                        ButtonEsenzione = New HtmlInputButton
                        ' Appending the line key makes the button ID unique per row.
                        ButtonEsenzione.ID = "ButtonRowRit_" & RigaFattura.Chiave
                        ButtonEsenzione.Attributes.Add("class", "ButtonTick")
                        Dim TooltipText As String = ""
                        If Language.ContainsKey("codritenuta") Then
                            TooltipText = Language("codritenuta") & ":"
                        Else
                            TooltipText = "codritenuta:"
                        End If
                        TooltipText &= " " & (RigaFattura.CodRitenuta & "").Trim
                        ButtonEsenzione.Attributes.Add("title", TooltipText)
                        tabella_Cell.Controls.Add(ButtonEsenzione)
                    Else
                        ' A space keeps the cell present when the line has no withholding code.
                        tabella_Cell.Text = " "
                    End If
                    tabella_Row.Cells.Add(tabella_Cell)
                Else
                    ' Crea la
                    StampaTabellaRighe_Dati_Riga_CascadeMenu(DBData, tabella_Row, RigaFattura, MaxOrdinamento)
                End If


                ' Aggiunge la riga all'oggetto
                Table.Rows.Add(tabella_Row)

                ' The sales-unit row must be appended right after the main row, because the cells
                ' given RowSpan 2 expect it as the next table row.
                If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) = True AndAlso RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto AndAlso RigaFattura.UnitaMisura <> RigaFattura.UMVendita Then
                    StampaTabellaRighe_RigheDati_UMVendita(DBData, Table, RigaFattura)
                End If

                ' Stampa prodotti della distinta base mellalia
                If ListaParametri.ContainsKey("DISTINTABASEELOS") AndAlso Boolean.Parse(ListaParametri("DISTINTABASEELOS")) = True Then
                    ' Each bill-of-materials flag is checked separately. With both on, a product
                    ' line gets both expansions, the Elos one first.
                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then StampaTabellaRighe_Dati_EsplodiDistinta_Elos(DBData, Table, RigaFattura)
                End If

                ' Stampa prodotti della distinta base jalvevio
                If ListaParametri.ContainsKey("DISTINTABASEABACO") AndAlso Boolean.Parse(ListaParametri("DISTINTABASEABACO")) = True Then
                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then StampaTabellaRighe_Dati_EsplodiDistinta_Jalvevio(DBData, Table, RigaFattura)
                End If

                ' Se la modalita' di visualizzazione e' dettagliata, allora aggiunge la righe del dettaglio
                If (Request("modalitavisualizza") & "") = "dettagliata" Then
                    ' Stampa la riga relativa a COGE
                    StampaTabellaRighe_Riga_DettagliataCoge(DBData, Table, RigaFattura)

                    ' Aggiunge le righe dettagliate
                    StampaTabellaRighe_Dati_Riga_Dettagliata(DBData, Table, RigaFattura, HashCommesse)

                End If

            End If
        Catch ex As Exception
            ' Any exception is logged with the current user and swallowed, and the caller is not
            ' told. If it happens before the row is added, the line is missing from the table,
            ' though totals already updated stay updated. Rows appended before the failure remain
            ' in the table.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#End Region

End Class
