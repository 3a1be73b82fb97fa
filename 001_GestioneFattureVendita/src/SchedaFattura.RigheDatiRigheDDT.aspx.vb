' Renders the lines of one DDT as rows of a web Table inside the SchedaFattura user control. When
' StampaRiga is true, it loads the lines through FunzioniDDTVendita.RecuperaRigheDDTVendita and
' hands the list back to the caller through the ByRef RigheDDT. For each line it resolves the
' promotional campaign with RecuperaCampagnaPromozionale, passing the two hashtables it receives,
' and then builds a TableRow. Which cells the row gets depends on the line type and on the
' ListaParametri flags VISUALIZZAFOTOPRODOTTO and VISUALIZZACAMPOMAGAZZINO. Any exception ends the
' loop and is logged, so rows added before the failure stay in the table.
Imports System.Data.Odbc
Imports System.Collections.Generic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PWKernel
Partial Public Class SchedaFattura
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Appends one row to Table for each line of the DDT identified by ChiaveDDT. RigheDDT is
    ''' overwritten only when StampaRiga is true; otherwise nothing is loaded or drawn and the list
    ''' passed in is left as it was. The two hashtables are passed unchanged to
    ''' RecuperaCampagnaPromozionale on every iteration.
    ''' </summary>
    Sub StampaTabellaRighe_Dati_RigheDDT(ByRef DBData As OdbcConnection, ByRef Table As Table, ByVal ChiaveDDT As Integer, ByRef RigheDDT As ArrayList, ByRef HashDettagliPromo As Hashtable, ByRef HashCampagnePromozionali As Hashtable, ByRef StampaRiga As Boolean)
        Try

            If StampaRiga Then
                ' An empty filter is passed when the findtiporiga request value is missing or
                ' blank; otherwise the untrimmed value is forwarded to the loader.
                Dim RigaFiltro As String = ""
                If (Request("findtiporiga") Is Nothing) OrElse (Request("findtiporiga").Trim() = "") Then
                Else
                    RigaFiltro = Request("findtiporiga")
                End If
                ' The result is written back into the ByRef RigheDDT, so the caller can reuse the
                ' same list after the table is drawn.
                RigheDDT = FunzioniDDTVendita.RecuperaRigheDDTVendita(DBData, ChiaveDDT, "", True, , RigaFiltro, 0, "")


                For Each Riga As PWKernel.FunzioniDDTVendita.RigaDDT In RigheDDT
                    ' The campaign is fetched for every line, but its Descrizione is read only
                    ' when Riga.Promozione is greater than zero.
                    Dim CampagnaPromozionale As PWKernel.FunzioniCampagnePromozionali.CampagnaPromozionale = RecuperaCampagnaPromozionale(DBData, HashDettagliPromo, HashCampagnePromozionali, Riga.Promozione)
                    Dim TabRow As New TableRow


                    ' The first cell is a blank spacer placed before the optional photo cell and
                    ' the description cell.
                    TabRow.CssClass = "GrayRow"
                    Dim TabCell As New TableCell
                    TabCell.Text = " "
                    TabRow.Cells.Add(TabCell)
                    ' Boolean.Parse throws on any value other than True or False, and the outer
                    ' Catch then stops the whole table.
                    If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then
                        InserisciImmagine(DBData, TabRow, Riga.Prodotto)
                    End If
                    TabCell = New TableCell
                    ' The value is used as the description cell's width percentage. The base is
                    ' 39, 33 with the photo, 23 with both photo and warehouse, and 29 with the
                    ' warehouse alone, so the added columns do not widen the row.
                    Dim AltezzaColonna As Integer = 39
                    '----> riduciamo l'altezza della colonna per la presenza della foto
                    If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then
                        AltezzaColonna = AltezzaColonna - 6
                    End If

                    '-----> riduciamo l'altezza della colonna per la presenza di magazzino
                    If ListaParametri.ContainsKey("VISUALIZZACAMPOMAGAZZINO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACAMPOMAGAZZINO")) Then
                        AltezzaColonna = AltezzaColonna - 10
                    End If
                    TabCell.Width = Unit.Percentage(AltezzaColonna)

                    ' truncateDesc is read from the control and switches on the CSS truncation
                    ' class for long descriptions.
                    If truncateDesc Then
                        TabCell.CssClass = "textTruncate LinkCell"
                    Else
                        TabCell.CssClass = "LinkCell"
                    End If


                    Dim Ordine As PWKernel.FunzioniOrdiniVendita.RigaOrdine
                    Dim TestoCella As String = ""
                    ' Deleted standard lines show code and description and open the product card
                    ' on double-click. Opening and closing comment lines show only their
                    ' description. Any other type shows the kit label when DistintaBase is set and
                    ' an empty cell otherwise.
                    Select Case Riga.TipoRiga
                        Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.StandardEliminato
                            TestoCella = Riga.Prodotto & " - " & Riga.DescrizioneProdotto
                            ' The product code is inserted into a JavaScript string that calls
                            ' encodeURIComponent in the browser, so it is passed through
                            ' Utility.ValidateString first.
                            Dim parametri As String = "app=GestioneProdotti&page=3&codice='+ encodeURIComponent('" & Utility.ValidateString(Riga.Prodotto & "") & "') + '"
                            TabCell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & parametri & "&modalitascheda=visualizza", ""))
                        Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.CommentoIniziale, TelnoVan.TelnoVan.TipoRigaCicloAttivo.CommentoFinale
                            TestoCella = Riga.DescrizioneProdotto
                        Case Else
                            If Riga.DistintaBase <> "" Then
                                TestoCella = "(Kit " & Riga.DistintaBase & ")"
                            End If
                    End Select
                    ' The cell text is HTML-encoded, while the tooltip gets the raw string.
                    TabCell.Text = Server.HtmlEncode(TestoCella)
                    TabCell.ToolTip = TestoCella
                    TabRow.Cells.Add(TabCell)

                    ' numero di ordine e data ordine
                    TabCell = New TableCell
                    TabCell.Width = Unit.Percentage(14)
                    Ordine = Nothing
                    ' The order cell is added even when there is no linked order line, so the
                    ' column count stays the same on every row.
                    If Riga.ChiaveRigaOrdine > 0 Then
                        TabCell.CssClass = "textTruncate"
                        Ordine = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBData, Riga.ChiaveRigaOrdine, False)
                        ' The text holds literal font tags, so it is not encoded. DataOrdine must
                        ' be an eight-digit yyyyMMdd string, or ParseExact throws and drawing
                        ' stops; it is shown as dd/MM/yyyy.
                        TabCell.Text = "<font class='BlueCell'>N.</font>" & Ordine.NumeroOrdine & " <font class='BlueCell'>dt.</font> " & Date.ParseExact(Ordine.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                        TabCell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneOrdiniVendita&page=6&chiaveordine=" & Ordine.ChiaveOrdine & "&modalitascheda=visualizza", ""))
                    End If
                    TabRow.Cells.Add(TabCell)

                    'magazzino****************************************

                    If ListaParametri.ContainsKey("VISUALIZZACAMPOMAGAZZINO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACAMPOMAGAZZINO")) Then
                        TabCell = New TableCell
                        TabCell.Width = Unit.Percentage(10)
                        TabCell.CssClass = "textTruncate"
                        ' The warehouse cell stays empty for a null or blank code but is still
                        ' added, so the column stays aligned.
                        If Not (Riga.Magazzino Is Nothing OrElse Riga.Magazzino.Trim() = String.Empty) Then
                            ' The description is looked up by CODICE in an_magazzini. Appending an
                            ' empty string turns a Nothing result into text.
                            Dim TestoMagazzino As String = Riga.Magazzino & " - " & Utility.GetCodeValue(DBData, "an_magazzini", Riga.Magazzino, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                            TabCell.Text = Server.HtmlEncode(TestoMagazzino)
                            TabCell.ToolTip = TestoMagazzino
                        End If
                        TabRow.Cells.Add(TabCell)
                    End If
                    'fine magazzino********************************

                    If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.CommentoIniziale Then
                        TabCell = New TableCell
                        TabCell.ColumnSpan = 2
                        TabCell.Text = ""
                        TabRow.Cells.Add(TabCell)
                        TabCell = New TableCell
                        TabCell.Width = Unit.Percentage(2)
                        TabCell.HorizontalAlign = HorizontalAlign.Center
                        TabCell.Text = Riga.UnitaMisura
                        TabRow.Cells.Add(TabCell)
                        TabCell = New TableCell
                        TabCell.Width = Unit.Percentage(6)
                        ' A zero or negative quantity leaves the cell empty. Otherwise it is
                        ' formatted with NumeroDecimaliQuantita decimals, for example N2 gives
                        ' 1,234.50 under an English culture.
                        If Riga.Quantita > 0 Then
                            TabCell.Text = Riga.Quantita.ToString("N" & NumeroDecimaliQuantita)
                        End If

                        TabCell.HorizontalAlign = HorizontalAlign.Right
                        TabRow.Cells.Add(TabCell)
                        TabCell = New TableCell
                        TabCell.Width = Unit.Percentage(2)
                        TabCell.HorizontalAlign = HorizontalAlign.Right
                        'prmozioneregalo
                        If Riga.Promozione > 0 AndAlso Riga.Omaggio Then
                            Dim testo As String = ""
                            If Language.ContainsKey("omaggiopromozione") Then
                                testo = Language("omaggiopromozione")
                            Else
                                testo = "omaggiopromozione"
                            End If
                            testo &= ": " & CampagnaPromozionale.Descrizione
                            Dim divOmaggioPromozione As New HtmlControls.HtmlGenericControl("div")
                            divOmaggioPromozione.Attributes.Add("class", "ButtonRegaloPromo")
                            divOmaggioPromozione.Attributes.Add("title", testo)
                            TabCell.Controls.Add(divOmaggioPromozione)
                        Else
                            'prmozione
                            If Riga.Promozione > 0 Then
                                Dim testo As String = ""
                                If Language.ContainsKey("promozione") Then
                                    testo = Language("promozione")
                                Else
                                    testo = "promozione"
                                End If
                                testo &= ": " & CampagnaPromozionale.Descrizione
                                Dim divPromozione As New HtmlControls.HtmlGenericControl("div")
                                divPromozione.Attributes.Add("class", "ButtonPromo")
                                divPromozione.Attributes.Add("title", testo)
                                TabCell.Controls.Add(divPromozione)

                            Else
                                If Riga.Omaggio Then
                                    Dim testo As String = ""
                                    If Language.ContainsKey("omaggio") Then
                                        testo = Language("omaggio")
                                    Else
                                        testo = "omaggio"
                                    End If
                                    Dim divOmaggio As New HtmlControls.HtmlGenericControl("div")
                                    divOmaggio.Attributes.Add("class", "ButtonRegalo")
                                    divOmaggio.Attributes.Add("title", testo)
                                    TabCell.Controls.Add(divOmaggio)
                                End If
                            End If
                        End If
                        'prmozioneregalo
                        TabRow.Cells.Add(TabCell)
                        TabCell = New TableCell
                        TabCell.ColumnSpan = 4
                        TabCell.Text = ""
                        TabCell.HorizontalAlign = HorizontalAlign.Right
                        TabRow.Cells.Add(TabCell)
                    Else

                        ' The requested delivery date is shown only when Utility.IsDate accepts
                        ' it, and it is parsed as yyyyMMdd.
                        TabCell = New TableCell
                        TabCell.Width = Unit.Percentage(6)
                        If Utility.IsDate(Riga.DataConsegnaRichiesta) Then
                            TabCell.Text = Date.ParseExact(Riga.DataConsegnaRichiesta, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                        Else
                            TabCell.Text = ""
                        End If
                        TabRow.Cells.Add(TabCell)
                        ' Closing comments and deleted standard lines show weight, unit and
                        ' quantity. Any other line type reaching this point gets a single empty
                        ' cell spanning the same three columns.
                        If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.CommentoFinale OrElse Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.StandardEliminato Then
                            TabCell = New TableCell
                            TabCell.Width = Unit.Percentage(6)

                            ' Weight is always shown with two decimals and a KG prefix, even when
                            ' it is zero.
                            TabCell.Text = "KG " & Riga.Peso.ToString("N2")
                            TabCell.HorizontalAlign = HorizontalAlign.Right
                            TabRow.Cells.Add(TabCell)
                            TabCell = New TableCell
                            TabCell.HorizontalAlign = HorizontalAlign.Right
                            TabCell.Width = Unit.Percentage(2)
                            TabCell.Text = Riga.UnitaMisura
                            TabRow.Cells.Add(TabCell)
                            TabCell = New TableCell
                            TabCell.HorizontalAlign = HorizontalAlign.Right
                            TabCell.Width = Unit.Percentage(6)
                            TabCell.Text = CDec(Riga.Quantita).ToString("N" & NumeroDecimaliQuantita)
                            TabRow.Cells.Add(TabCell)
                        Else
                            If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.CommentoIniziale AndAlso Riga.Quantita > 0 Then
                                TabCell = New TableCell
                                TabCell.Width = Unit.Percentage(6)
                                TabCell.HorizontalAlign = HorizontalAlign.Right
                                TabRow.Cells.Add(TabCell)
                                TabCell = New TableCell
                                TabCell.HorizontalAlign = HorizontalAlign.Right
                                TabCell.Width = Unit.Percentage(2)
                                TabCell.Text = Riga.UnitaMisura
                                TabRow.Cells.Add(TabCell)
                                TabCell = New TableCell
                                TabCell.HorizontalAlign = HorizontalAlign.Right
                                TabCell.Width = Unit.Percentage(6)
                                TabCell.Text = CDec(Riga.Quantita).ToString("N" & NumeroDecimaliQuantita)
                                TabRow.Cells.Add(TabCell)
                            Else
                                TabCell = New TableCell
                                TabCell.ColumnSpan = 3
                                TabCell.HorizontalAlign = HorizontalAlign.Right
                                TabCell.Text = ""
                                TabRow.Cells.Add(TabCell)
                            End If

                        End If
                        Dim TestoInformativo As String = ""
                        TabCell = New TableCell
                        TabCell.HorizontalAlign = HorizontalAlign.Right
                        TabCell.Width = Unit.Percentage(2)
                        'prmozioneregalo
                        If Riga.Promozione > 0 AndAlso Riga.Omaggio Then
                            TestoInformativo = ""
                            If Language.ContainsKey("omaggiopromozione") Then
                                TestoInformativo = Language("omaggiopromozione")
                            Else
                                TestoInformativo = "omaggiopromozione"
                            End If
                            TestoInformativo &= ": " & CampagnaPromozionale.Descrizione
                            Dim divOmaggioPromozione As New HtmlControls.HtmlGenericControl("div")
                            divOmaggioPromozione.Attributes.Add("class", "ButtonRegaloPromo")
                            divOmaggioPromozione.Attributes.Add("title", TestoInformativo)
                            TabCell.Controls.Add(divOmaggioPromozione)
                        Else
                            'prmozioneregalo
                            If Riga.Promozione > 0 Then
                                TestoInformativo = ""
                                If Language.ContainsKey("promozione") Then
                                    TestoInformativo = Language("promozione")
                                Else
                                    TestoInformativo = "promozione"
                                End If
                                TestoInformativo &= ": " & CampagnaPromozionale.Descrizione
                                Dim divPromozione As New HtmlControls.HtmlGenericControl("div")
                                divPromozione.Attributes.Add("class", "ButtonPromo")
                                divPromozione.Attributes.Add("title", TestoInformativo)
                                TabCell.Controls.Add(divPromozione)
                            Else
                                If Riga.Omaggio Then
                                    TestoInformativo = ""
                                    If Language.ContainsKey("omaggio") Then
                                        TestoInformativo = Language("omaggio")
                                    Else
                                        TestoInformativo = "omaggio"
                                    End If
                                    Dim divOmaggio As New HtmlControls.HtmlGenericControl("div")
                                    divOmaggio.Attributes.Add("class", "ButtonRegalo")
                                    divOmaggio.Attributes.Add("title", TestoInformativo)
                                    TabCell.Controls.Add(divOmaggio)
                                End If
                            End If
                        End If
                        TabRow.Cells.Add(TabCell)
                        TabCell = New TableCell
                        TabCell.Width = Unit.Percentage(6)
                        ' The tooltip combines unit and formatted quantity on one line and
                        ' currency with the unformatted price on the next.
                        TabCell.Text = Riga.Prezzo.ToString("N" & NumeroDecimaliValori)
                        TabCell.ToolTip = Riga.UnitaMisura & " " & CDec(Riga.Quantita).ToString("N" & NumeroDecimaliQuantita) & Environment.NewLine & Riga.Valuta & " " & Riga.Prezzo
                        TabCell.HorizontalAlign = HorizontalAlign.Right
                        TabRow.Cells.Add(TabCell)
                        TabCell = New TableCell
                        TabCell.Width = Unit.Percentage(6)


                        ' The first three discounts are joined with plus signs and zeros are
                        ' skipped, so 10, 0 and 5 display as 10+5. If only the second and third
                        ' are set, the text starts with a plus.
                        Dim lblSconto As New Label
                        If Riga.Sconto1 > 0 Then lblSconto.Text &= Riga.Sconto1.ToString("N" & NumeroDecimaliSconti)
                        If Riga.Sconto2 > 0 Then lblSconto.Text &= "+" & Riga.Sconto2.ToString("N" & NumeroDecimaliSconti)
                        If Riga.Sconto3 > 0 Then lblSconto.Text &= "+" & Riga.Sconto3.ToString("N" & NumeroDecimaliSconti)
                        TabCell.Controls.Add(lblSconto)

                        ' Discounts 4 to 9 and ScontoNC are not written out. A percentage button
                        ' appears when any of them is non-zero.
                        If Not (Riga.Sconto4 = 0 AndAlso Riga.Sconto5 = 0 AndAlso Riga.Sconto6 = 0 AndAlso Riga.Sconto7 = 0 AndAlso Riga.Sconto8 = 0 AndAlso Riga.Sconto9 = 0) OrElse Riga.ScontoNC <> 0 Then
                            Dim ButtonPerCentage As New HtmlControls.HtmlInputButton
                            ButtonPerCentage.Attributes.Add("class", "ButtonPercentage")
                            TabCell.Controls.Add(ButtonPerCentage)
                        End If
                        TabCell.HorizontalAlign = HorizontalAlign.Right
                        TabRow.Cells.Add(TabCell)
                        Dim ValoreCalcolato As Decimal = 0
                        ' The line amount is quantity times price only for closing comments and
                        ' deleted standard lines. For other types the price alone is used as the
                        ' starting amount.
                        If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.CommentoFinale OrElse Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.StandardEliminato Then

                            ValoreCalcolato = CDec(Riga.Quantita * Riga.Prezzo)
                        Else
                            ValoreCalcolato = CDec(Riga.Prezzo)
                        End If
                        ' The discounts compound, each taken on the amount left by the previous
                        ' ones. For example, 100 with 10 and 5 gives 100 → 90 → 85.5, not 85.
                        If Riga.Sconto1 <> 0 Then
                            ValoreCalcolato -= ((ValoreCalcolato) / 100) * Riga.Sconto1
                        End If
                        If Riga.Sconto2 <> 0 Then
                            ValoreCalcolato -= ((ValoreCalcolato) / 100) * Riga.Sconto2
                        End If
                        If Riga.Sconto3 <> 0 Then
                            ValoreCalcolato -= ((ValoreCalcolato) / 100) * Riga.Sconto3
                        End If
                        If Riga.Sconto4 <> 0 Then
                            ValoreCalcolato -= ((ValoreCalcolato) / 100) * Riga.Sconto4
                        End If
                        If Riga.Sconto5 <> 0 Then
                            ValoreCalcolato -= ((ValoreCalcolato) / 100) * Riga.Sconto5
                        End If
                        If Riga.Sconto6 <> 0 Then
                            ValoreCalcolato -= ((ValoreCalcolato) / 100) * Riga.Sconto6
                        End If
                        If Riga.Sconto7 <> 0 Then
                            ValoreCalcolato -= ((ValoreCalcolato) / 100) * Riga.Sconto7
                        End If
                        If Riga.Sconto8 <> 0 Then
                            ValoreCalcolato -= ((ValoreCalcolato) / 100) * Riga.Sconto8
                        End If
                        If Riga.Sconto9 <> 0 Then
                            ValoreCalcolato -= ((ValoreCalcolato) / 100) * Riga.Sconto9
                        End If

                        TabCell = New TableCell
                        TabCell.Width = Unit.Percentage(6)
                        ' Gift lines are always grey, whatever their value. Otherwise a negative
                        ' amount is red, zero is grey and a positive amount keeps the default
                        ' style.
                        If Riga.Omaggio Then
                            TabCell.CssClass = "GrayCell"

                        Else

                            If ValoreCalcolato < 0 Then
                                TabCell.CssClass = "RedCell"
                            Else
                                If ValoreCalcolato = 0 Then
                                    TabCell.CssClass = "GrayCell"
                                End If
                            End If
                        End If
                        TabCell.Text = ValoreCalcolato.ToString("N" & NumeroDecimaliTotali)
                        TabCell.HorizontalAlign = HorizontalAlign.Right
                        TabRow.Cells.Add(TabCell)

                        TabCell = New TableCell
                        TabCell.Width = Unit.Percentage(3)
                        TabCell.HorizontalAlign = HorizontalAlign.Center
                        ' The check runs only while an exemption is active (Codice greater than
                        ' zero). A VAT code that differs from the exemption's
                        ' AssoggettamentoFiscale is marked red, with a translated tooltip or the
                        ' key as fallback.
                        If EsenzioneInCorso.Codice > 0 Then
                            If Riga.CodiceIva <> EsenzioneInCorso.AssoggettamentoFiscale Then
                                TabCell.CssClass = "RedCell"


                                If Language.ContainsKey("nonrispettaesenzione") Then
                                    TabCell.ToolTip = Language("nonrispettaesenzione")
                                Else
                                    TabCell.ToolTip = "nonrispettaesenzione"
                                End If

                            End If
                        End If

                        TabCell.Text = Riga.CodiceIva

                        TabRow.Cells.Add(TabCell)
                    End If
                    ' Every row ends with a 2% empty cell, and the row is appended only after all
                    ' its cells are built.
                    TabCell = New TableCell
                    TabCell.Width = Unit.Percentage(2)
                    TabRow.Cells.Add(TabCell)
                    Table.Rows.Add(TabRow)
                Next
            End If
        Catch ex As Exception
            ' The error is logged against the current user and not rethrown. Rows added before the
            ' failure remain, and later lines are not drawn.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

End Class
