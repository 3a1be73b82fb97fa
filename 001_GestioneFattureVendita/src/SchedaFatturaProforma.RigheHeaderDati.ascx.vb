' Builds the two tables that form the proforma invoice row grid: a header table with column
' captions and a search row, and a data table that lists the invoice rows grouped by reference
' with subtotals, optionally followed by order rows not yet invoiced. The header's search button
' sends an AJAX request with azione=caricatabellarighe that carries the filter values. Those same
' request values (cercaschedaproduct, findnumeroordine, findtiporiga) are read back here, so the
' filters keep their contents after the reload. Both methods use the control's shared Language,
' ListaParametri, Login and Request, and return Nothing after logging if anything throws.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class SchedaFatturaProforma
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Returns a table with exactly two rows, captions and search inputs, whose cells share the
    ''' same percentage widths so the two rows line up column by column.
    ''' </summary>
    Private Function StampaTabellaRighe_Header() As Table
        Try
            Dim TableTestata As New Table
            TableTestata.Width = Unit.Percentage(100)
            TableTestata.CellPadding = 0
            TableTestata.CellSpacing = 0
            TableTestata.CssClass = "TableGenerica"

            Dim TableRowTestata_Header As New TableRow
            TableRowTestata_Header.CssClass = "HeaderRow"

            'immagine
            Dim TableHeaderCellImg As TableHeaderCell
            ' The photo column exists only when VISUALIZZAFOTOPRODOTTO parses as True. A value
            ' that is not a valid boolean makes Boolean.Parse throw, and the whole header then
            ' comes back as Nothing.
            If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then
                TableHeaderCellImg = New TableHeaderCell
                TableHeaderCellImg.Width = Unit.Percentage(6)
                TableRowTestata_Header.Cells.Add(TableHeaderCellImg)
            End If

            Dim TableHeaderCell As New TableHeaderCell
            ' The article column gives up the photo column's 6%, so the widths always sum to 100.
            ' Without the photo: 43+14+6+6+6+2+6+6+6+3+2 = 100. With it: 6+37 plus the same rest =
            ' 100.
            Dim larghezza As Integer = 43
            If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then
                larghezza -= 6
            End If
            TableHeaderCell.Width = Unit.Percentage(larghezza)
            TableHeaderCell.Text = Language("articolo") & "&nbsp;"
            TableRowTestata_Header.Cells.Add(TableHeaderCell)

            TableHeaderCell = New TableHeaderCell
            TableHeaderCell.Width = Unit.Percentage(14)
            TableHeaderCell.Text = Language("ordine")
            TableRowTestata_Header.Cells.Add(TableHeaderCell)
            TableHeaderCell = New TableHeaderCell
            TableHeaderCell.Width = Unit.Percentage(6)
            ' The delivery date caption is a fixed abbreviation. The translation only goes into
            ' the tooltip, which falls back to the key itself when no translation exists.
            TableHeaderCell.Text = "Dt.Con"

            If Language.ContainsKey("dataconsegna") Then
                TableHeaderCell.Attributes.Add("title", Language("dataconsegna"))
            Else
                TableHeaderCell.Attributes.Add("title", "dataconsegna")
            End If
            TableRowTestata_Header.Cells.Add(TableHeaderCell)

            TableHeaderCell = New TableHeaderCell
            TableHeaderCell.Width = Unit.Percentage(6)
            ' Each remaining caption follows the same pattern: the translation when the key
            ' exists, otherwise the raw key as text.
            If Language.ContainsKey("peso") Then
                TableHeaderCell.Text = Language("peso")
            Else
                TableHeaderCell.Text = "peso"
            End If
            TableRowTestata_Header.Cells.Add(TableHeaderCell)

            TableHeaderCell = New TableHeaderCell
            TableHeaderCell.Width = Unit.Percentage(6)
            If Language.ContainsKey("quantita") Then
                TableHeaderCell.Text = Language("quantita")
            Else
                TableHeaderCell.Text = "quantita"
            End If
            TableRowTestata_Header.Cells.Add(TableHeaderCell)

            ' Untitled 2% spacer column, which the search row repeats at the same position.
            TableHeaderCell = New TableHeaderCell
            TableHeaderCell.Width = Unit.Percentage(2)
            TableRowTestata_Header.Cells.Add(TableHeaderCell)

            TableHeaderCell = New TableHeaderCell
            TableHeaderCell.Width = Unit.Percentage(6)
            If Language.ContainsKey("prezzo") Then
                TableHeaderCell.Text = Language("prezzo")
            Else
                TableHeaderCell.Text = "prezzo"
            End If
            TableRowTestata_Header.Cells.Add(TableHeaderCell)

            TableHeaderCell = New TableHeaderCell
            TableHeaderCell.Width = Unit.Percentage(6)
            If Language.ContainsKey("sconti") Then
                TableHeaderCell.Text = Language("sconti")
            Else
                TableHeaderCell.Text = "sconti"
            End If
            TableRowTestata_Header.Cells.Add(TableHeaderCell)

            TableHeaderCell = New TableHeaderCell
            TableHeaderCell.Width = Unit.Percentage(6)
            If Language.ContainsKey("totale") Then
                TableHeaderCell.Text = Language("totale")
            Else
                TableHeaderCell.Text = "totale"
            End If
            TableRowTestata_Header.Cells.Add(TableHeaderCell)


            TableHeaderCell = New TableHeaderCell
            TableHeaderCell.Width = Unit.Percentage(3)
            If Language.ContainsKey("iva") Then
                TableHeaderCell.Text = Language("iva")
            Else
                TableHeaderCell.Text = "iva"
            End If
            TableRowTestata_Header.Cells.Add(TableHeaderCell)

            ' Trailing 2% column, which in the search row holds the search button.
            TableHeaderCell = New TableHeaderCell
            TableHeaderCell.Width = Unit.Percentage(2)
            TableRowTestata_Header.Cells.Add(TableHeaderCell)
            TableTestata.Rows.Add(TableRowTestata_Header)


            'RIGA DI RICERCA

            Dim TableRowTestata_RiceraColonne As New TableRow
            TableRowTestata_RiceraColonne.CssClass = "TrSearch"
            Dim TableCellTestata_RicercaColonne As TableCell

            ' The search row must add its cells in the same order and with the same widths as the
            ' caption row, including the optional photo cell, or the inputs shift away from their
            ' captions.
            If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then
                'Immagine
                TableCellTestata_RicercaColonne = New TableCell
                TableCellTestata_RicercaColonne.Width = Unit.Percentage(6)
                TableRowTestata_RiceraColonne.Cells.Add(TableCellTestata_RicercaColonne)
            End If

            'articolo
            TableCellTestata_RicercaColonne = New TableCell
            ' Reuses larghezza, so the article search box stays as wide as its caption (37% with
            ' the photo column, 43% without).
            TableCellTestata_RicercaColonne.Width = Unit.Percentage(larghezza)
            ' The id RicercaSchedaProduct is the one the button script reads as
            ' ClientID_RicercaSchedaProduct_Hidden, so renaming it breaks the search URL.
            Dim SearchSchedaProduct As New PopUpRicerca.PopupRicerca(Login, "RicercaSchedaProduct", "an_prod", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
            SearchSchedaProduct.WidthWindow = 800
            SearchSchedaProduct.Width = Unit.Percentage(98)
            ' Restores the value sent by the previous search, so the filter survives the AJAX
            ' reload.
            If (Request("cercaschedaproduct") & "").Trim() <> "" Then SearchSchedaProduct.Value = Request("cercaschedaproduct")
            SearchSchedaProduct.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            SearchSchedaProduct.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]
            TableCellTestata_RicercaColonne.Controls.Add(SearchSchedaProduct)
            TableRowTestata_RiceraColonne.Cells.Add(TableCellTestata_RicercaColonne)

            'ordine
            TableCellTestata_RicercaColonne = New TableCell
            TableCellTestata_RicercaColonne.Width = Unit.Percentage(14)

            Dim TextCercaNumeroOrdine As New TextBox()
            ' This ID is part of the client element id that the search button script reads; keep
            ' the two in step.
            TextCercaNumeroOrdine.ID = "TextCercaNumeroOrdine"
            TextCercaNumeroOrdine.Width = Unit.Percentage(85)
            TextCercaNumeroOrdine.CssClass = "FieldSearch"
            If (Request("findnumeroordine") & "").Trim() <> "" Then TextCercaNumeroOrdine.Text = Request("findnumeroordine")
            TableCellTestata_RicercaColonne.Controls.Add(TextCercaNumeroOrdine)
            TableRowTestata_RiceraColonne.Cells.Add(TableCellTestata_RicercaColonne)

            'dataconsegna
            TableCellTestata_RicercaColonne = New TableCell
            TableCellTestata_RicercaColonne.Width = Unit.Percentage(6)
            TableRowTestata_RiceraColonne.Cells.Add(TableCellTestata_RicercaColonne)

            'peso
            TableCellTestata_RicercaColonne = New TableCell
            TableCellTestata_RicercaColonne.Width = Unit.Percentage(6)
            TableRowTestata_RiceraColonne.Cells.Add(TableCellTestata_RicercaColonne)

            'quantita
            TableCellTestata_RicercaColonne = New TableCell
            TableCellTestata_RicercaColonne.Width = Unit.Percentage(6)
            TableRowTestata_RiceraColonne.Cells.Add(TableCellTestata_RicercaColonne)

            'colonna uguale per tutti
            TableCellTestata_RicercaColonne = New TableCell
            TableCellTestata_RicercaColonne.Width = Unit.Percentage(2)
            TableRowTestata_RiceraColonne.Cells.Add(TableCellTestata_RicercaColonne)

            'prezzo
            TableCellTestata_RicercaColonne = New TableCell
            TableCellTestata_RicercaColonne.Width = Unit.Percentage(6)
            TableRowTestata_RiceraColonne.Cells.Add(TableCellTestata_RicercaColonne)

            'sconti
            TableCellTestata_RicercaColonne = New TableCell
            TableCellTestata_RicercaColonne.Width = Unit.Percentage(6)
            TableRowTestata_RiceraColonne.Cells.Add(TableCellTestata_RicercaColonne)

            'totale
            TableCellTestata_RicercaColonne = New TableCell
            TableCellTestata_RicercaColonne.Width = Unit.Percentage(6)
            TableRowTestata_RiceraColonne.Cells.Add(TableCellTestata_RicercaColonne)

            'iva
            TableCellTestata_RicercaColonne = New TableCell
            TableCellTestata_RicercaColonne.Width = Unit.Percentage(3)
            TableRowTestata_RiceraColonne.Cells.Add(TableCellTestata_RicercaColonne)

            ' The button is a plain HTML input, so clicking it runs only client script and causes
            ' no server postback.
            Dim TableCellTestata_BottoniColonna As New TableCell
            TableCellTestata_BottoniColonna.Width = Unit.Percentage(2)
            Dim ButtonTestataR As New HtmlControls.HtmlInputButton()
            ButtonTestataR.ID = "ButtonCercaR"
            ButtonTestataR.Attributes.Add("Class", "ButtonSearch")
            ButtonTestataR.Attributes.Add("Title", Language("search"))
            'qui ci mette l'URL
            Dim UrlAjax As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app") & "")
            ' Server-side values end up inside a single-quoted JavaScript string, which is why
            ' they go through JavaScriptStringEncode rather than URL encoding.
            UrlAjax &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page") & "")
            UrlAjax &= "&azione=" & "caricatabellarighe"
            ' Each of these pieces closes the JavaScript string literal with a quote, concatenates
            ' encodeURIComponent of the live field value, and reopens the literal. The filter
            ' values are therefore read in the browser at click time, not when the page is built.
            UrlAjax &= "&cercaschedaproduct='+encodeURIComponent($('" & Me.ClientID & "_RicercaSchedaProduct_Hidden').value)+'"
            UrlAjax &= "&findnumeroordine='+encodeURIComponent($('" & Me.ClientID & "_TextCercaNumeroOrdine').value)+'"
            UrlAjax &= "&tab=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("tab") & "")
            UrlAjax &= "&modalitavisualizza=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("modalitavisualizza") & "")
            ' The tipo riga filter goes through Utility.ValidateString with the
            ' alphanumeric-without-spaces match type before it is placed in the script.
            UrlAjax &= "&findtiporiga='+encodeURIComponent('" & Utility.ValidateString(Request("findtiporiga") & "", TelnoVan.TelnoVan.MatchType.AlfaNumericoSenzaSpazi) & "')+'"
            GeneraUrl(UrlAjax, True, True, False)
            ' Hands the query to AjaxExecute with POST, naming the element
            ' ClientID_ContainerTableDati as its target container.
            ButtonTestataR.Attributes.Add("OnClick", "AjaxExecute('" & UrlAjax & "','" & Me.ClientID & "_ContainerTableDati','POST');")
            TableCellTestata_BottoniColonna.Controls.Add(ButtonTestataR)
            TableRowTestata_RiceraColonne.Cells.Add(TableCellTestata_BottoniColonna)
            TableTestata.Rows.Add(TableRowTestata_RiceraColonne)

            Return TableTestata

        Catch ex As Exception
            ' Any failure is logged for the current user and Nothing is returned, so callers must
            ' handle a missing header.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks RigheFatturaProforma in the given order. It writes a reference banner whenever
    ''' Riferimenti or DataRiferimenti changes, and a subtotal row before each new banner and after
    ''' the last row. NumRighe and TotQta belong to the caller and are only added to, never reset,
    ''' so whatever they hold on entry carries into the result.
    ''' </summary>
    Private Function StampaTabellaRighe_Dati(ByRef DBData As Odbc.OdbcConnection, ByVal RigheFatturaProforma As ArrayList, ByRef NumRighe As Integer, ByVal TotQta As Dictionary(Of String, Decimal)) As Table
        Try
            'DATI
            Dim tabella As New Table
            tabella.CssClass = "CoolGridSmall"
            tabella.Width = Unit.Percentage(100)
            tabella.CellPadding = 1
            tabella.CellSpacing = 0

            Dim ordinamento As Integer = 0
            ' Reads MAX(ORDINAMENTO) of this invoice's rows in dt_fatpro_rows. A missing or DBNull
            ' result leaves ordinamento at 0, and the value is then passed to each row renderer.
            Dim tmp_ordinamento As Object = Utility.GetCodeValue(DBData, "dt_fatpro_rows", TestataFatturaProforma.Chiave, "CHIAVEFATTURA", "MAX(ORDINAMENTO)", False, Nothing, "", -1)
            If Not tmp_ordinamento Is Nothing AndAlso tmp_ordinamento IsNot DBNull.Value Then ordinamento = Integer.Parse(tmp_ordinamento)

            Dim ultimoriferimento As String = ""
            Dim ultimadatariferimento As Integer = 0
            ' This method resets totaleparziale after each subtotal but never adds to it; both it
            ' and sommatoriaimporto are passed to StampaTabellaRighe_Dati_Riga for every row.
            Dim totaleparziale As Double = 0
            Dim sommatoriaimporto As Double = 0
            Dim righeinserite As New ArrayList()
            'serve per mettere il form del totaleparziale solo quando esce una riga
            Dim NumRigheTotaleParziale As Integer = 0
            'composizione delle righe con le unità di misura. 'Qta[um1] UM1 Qta[um2] UM2 ...
            Dim QuantitaParziale As New Dictionary(Of String, Decimal)
            ' Becomes True after the first row. This means no subtotal is written before the first
            ' banner, and the closing subtotal appears only if at least one row was printed; an
            ' empty list yields a table with no rows.
            Dim giastampato As Boolean = False
            For Each rigafatturaproforma As PWKernel.FunzioniFattureProforma.RigaFatturaProforma In RigheFatturaProforma
                ' Grouping depends on input order, because only consecutive rows with the same
                ' reference and date share a banner. For references A, A, B the output is: banner
                ' A, two rows, subtotal A, banner B, one row, subtotal B. For A, B, A the
                ' reference A gets two separate banners.
                If rigafatturaproforma.Riferimenti <> ultimoriferimento OrElse rigafatturaproforma.DataRiferimenti <> ultimadatariferimento Then
                    'stampo TOTALEPARZIALE
                    If giastampato Then 'evita il totaleparziale iniziale e finale
                        ' The subtotal receives the group's row count and its per-unit quantities,
                        ' then all three accumulators restart for the next group.
                        StampaTabellaRighe_TotaleParziale(tabella, totaleparziale, NumRigheTotaleParziale, QuantitaParziale, If(Language.ContainsKey("totaleparziale"), Language("totaleparziale"), "totaleparziale"))
                        totaleparziale = 0
                        NumRigheTotaleParziale = 0
                        QuantitaParziale = New Dictionary(Of String, Decimal)
                    End If
                    Dim tablerow As New TableRow()
                    tablerow.CssClass = "OrangeRow"
                    Dim tablecell As New TableCell()
                    tablecell.CssClass = "BoldCell"
                    ' The banner spans 11 columns, followed by one empty right-aligned cell.
                    tablecell.ColumnSpan = 11
                    If Language.ContainsKey("riferimenti") Then
                        tablecell.Text = Language("riferimenti")
                    Else
                        tablecell.Text = "riferimenti"
                    End If
                    tablecell.Text &= ": " & rigafatturaproforma.Riferimenti
                    tablecell.Text &= " "
                    ' DataRiferimenti is an integer in yyyyMMdd form and is shown as dd/MM/yyyy. A
                    ' value of 0 means no date, so nothing is printed after the reference.
                    If rigafatturaproforma.DataRiferimenti <> 0 Then
                        tablecell.Text &= Date.ParseExact(rigafatturaproforma.DataRiferimenti, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                    End If
                    tablerow.Cells.Add(tablecell)
                    'cella vuota
                    tablecell = New TableCell()
                    tablecell.HorizontalAlign = HorizontalAlign.Right
                    tablerow.Cells.Add(tablecell)
                    tabella.Rows.Add(tablerow)
                    ultimoriferimento = rigafatturaproforma.Riferimenti
                    ultimadatariferimento = rigafatturaproforma.DataRiferimenti
                End If

                StampaTabellaRighe_Dati_Riga(DBData, tabella, rigafatturaproforma, ordinamento, sommatoriaimporto, totaleparziale)

                'aggiungo la chiave delle righe gia' inserite in modo da non duplicarle
                If Not righeinserite.Contains(rigafatturaproforma.ChiaveRigaOrdine) Then
                    ' Collects distinct ChiaveRigaOrdine values, so the order rows listed at the
                    ' end skip those already on this invoice.
                    righeinserite.Add(rigafatturaproforma.ChiaveRigaOrdine)
                End If
                giastampato = True
                ' Counted for every row, including operation rows that are left out of the
                ' quantity totals below.
                NumRighe += 1
                NumRigheTotaleParziale += 1


                'recupero la quantita'
                If rigafatturaproforma.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.OperazioneCliente OrElse rigafatturaproforma.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.OpertazioneTerzisti Then
                    'salto le righe di op per non appesantire la somma e perche' normalmente sono in forma libera
                Else
                    ' Quantities are summed per unit of measure into both the caller's grand total
                    ' and the current group, skipping OperazioneCliente and OpertazioneTerzisti
                    ' rows. Example: rows of 2 KG, 3 PZ and 1 KG give {KG: 3, PZ: 3} in both
                    ' dictionaries.
                    If Not TotQta.ContainsKey(rigafatturaproforma.UnitaMisura) Then
                        TotQta.Add(rigafatturaproforma.UnitaMisura, 0)
                    End If
                    If Not QuantitaParziale.ContainsKey(rigafatturaproforma.UnitaMisura) Then
                        QuantitaParziale.Add(rigafatturaproforma.UnitaMisura, 0)
                    End If
                    TotQta(rigafatturaproforma.UnitaMisura) += rigafatturaproforma.Quantita
                    QuantitaParziale(rigafatturaproforma.UnitaMisura) += rigafatturaproforma.Quantita
                End If
            Next
            'stampo lo sbarramento del totaleparziale finale
            If giastampato Then
                ' Closes the last group, since the loop writes a subtotal only when a new group
                ' starts.
                StampaTabellaRighe_TotaleParziale(tabella, totaleparziale, NumRigheTotaleParziale, QuantitaParziale, If(Language.ContainsKey("totaleparziale"), Language("totaleparziale"), "totaleparziale"))
            End If

            'stampo le righe dell'ordine non ancora inserite
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica AndAlso ListaParametri.ContainsKey("GESTISCIFATTUREPROFORMA") AndAlso Boolean.Parse(ListaParametri("GESTISCIFATTUREPROFORMA") & "") AndAlso ListaFunzioni.ContainsKey("GESTISCIFATTUREPROFORMA") AndAlso Boolean.Parse(ListaFunzioni("GESTISCIFATTUREPROFORMA") & "") Then
                'queste righe sono gestite solo in visualizzazione, quindi se l'azione sono modalita' visualizza allora li devo popolare generarle popolandole solo in modifica
                If (Request("azione") & "").Trim() <> "ordinarighefattura" Then
                    'qui devi caricare le righe dell'ordine
                    Dim tiporiga As String = ""
                    ' Order rows not yet invoiced are appended only when all of these hold: the
                    ' control is in Modifica mode, both the GESTISCIFATTUREPROFORMA parameter and
                    ' function flag parse as True, and azione is not ordinarighefattura. A flag
                    ' that is present but empty makes Boolean.Parse throw, so the method returns
                    ' Nothing.
                    If (Request("findtiporiga") & "").Trim() <> "" Then
                        tiporiga = Request("findtiporiga")
                    End If

                    ' Fetches order rows for the invoice's original holder and causale, filtered
                    ' by the request's numeroordine, findprodotto, magazzino and tipo riga values.
                    Dim RigheNonInserite As ArrayList = FunzioniAllestimentiVendita.RecuperaRigheOrdinePerAllestimentoNiU(DBData, TestataFatturaProforma.IntestatarioOriginale, TestataFatturaProforma.Causale, Request("numeroordine") & "", Request("findprodotto") & "", Request("magazzino") & "", tiporiga, 0, False)
                    For Each rigaordine As PWKernel.FunzioniOrdiniVendita.RigaOrdine In RigheNonInserite
                        If Not righeinserite.Contains(rigaordine.Chiave) Then
                            'devo controllare anche il numero ordine
                            If (Request("findnumeroordine") & "").Trim() = "" OrElse ((Request("findnumeroordine") & "").Trim() <> "" AndAlso (Request("findnumeroordine") & "").Trim() = rigaordine.NumeroOrdine) Then
                                ' A row is printed only if its key is not in righeinserite and,
                                ' when findnumeroordine is filled, its NumeroOrdine equals the
                                ' trimmed filter exactly.
                                StampaTabellaRighe_Dati_RigaOrdine(DBData, tabella, rigaordine)
                            End If
                        Else
                            Continue For
                        End If
                    Next
                End If
            End If

            Return tabella
        Catch ex As Exception
            ' On any exception the partly built table is dropped, the error is logged and Nothing
            ' is returned. The ByRef NumRighe and TotQta may already hold counts from the rows
            ' processed before the failure.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
