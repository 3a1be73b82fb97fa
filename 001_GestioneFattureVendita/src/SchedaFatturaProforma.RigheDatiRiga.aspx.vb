' Builds the table rows for the lines of a proforma invoice: one main row per line and, when
' needed, a second row with the sale unit and a detailed row. StampaTabellaRighe_Dati_Riga decides
' whether a line is shown, fills its cells by line type and computes the discounted line total. It
' adds that total to the two ByRef accumulators the caller passes in. It then calls the helper
' below for the sale-unit row, so both methods must keep the same column layout.
Imports System.Web.UI.WebControls
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports TelnoVan.TelnoVan
Imports PWKernel
Imports System.Drawing
Imports System.Globalization

Partial Public Class SchedaFatturaProforma
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"

#End Region


    ''' <summary>
    ''' Appends the rows for one invoice line to Table and adds its discounted amount to
    ''' ValoreTotale and TotaleParziale. Rows filtered out by the order-number search add nothing to
    ''' either total. Any exception, including Boolean.Parse failing on a parameter that is not True
    ''' or False, is logged and ends the method. In that case the line may be left out of the table.
    ''' </summary>
    Private Sub StampaTabellaRighe_Dati_Riga(ByRef DBData As OdbcConnection, ByRef Table As Table, _
                                             ByVal RigaFatturaProforma As FunzioniFattureProforma.RigaFatturaProforma, _
                                             ByVal MaxOrdinamento As Integer, ByRef ValoreTotale As Decimal, ByRef TotaleParziale As Decimal)

        Try

            ' The linked sales-order line is loaded only when the invoice line references one.
            ' Otherwise the variable keeps its default value, which the order-reference cell below
            ' checks through Chiave.
            Dim RigaOrdineVendita As FunzioniOrdiniVendita.RigaOrdine = Nothing

            If RigaFatturaProforma.ChiaveRigaOrdine > 0 Then
                RigaOrdineVendita = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBData, RigaFatturaProforma.ChiaveRigaOrdine, False, 0)
            End If

            ' Filtering by the findnumeroordine request value: when it is blank, every line is
            ' printed; when it is set, only lines whose linked order number matches it exactly
            ' after trimming are printed.
            Dim DaStampare As Boolean = False
            If (Request("findnumeroordine") & "").Trim <> "" AndAlso (Request("findnumeroordine") & "").Trim = RigaOrdineVendita.NumeroOrdine Then
                DaStampare = True
            ElseIf (Request("findnumeroordine") & "").Trim = "" Then
                DaStampare = True
            End If


            If DaStampare = True Then
                Dim tablerow As New TableRow
                Dim tablecell As TableCell
                ' With product photos enabled, the image cell comes first in the row, before the
                ' description.
                If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then
                    InserisciImmagine(DBData, tablerow, RigaFatturaProforma.Prodotto)
                End If

                tablecell = New TableCell
                ' The description column takes 43% of the width, or 37% when the photo cell is
                ' present, so the row's percentages still add up the same way.
                Dim percentcolumn As Integer = 43
                If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then
                    percentcolumn = percentcolumn - 6
                End If


                ' When sale units are enabled and a standard line's unit differs from its sale
                ' unit, the description cell spans two rows. This leaves room for the extra row
                ' added after the main row, which therefore has one cell fewer than the main row.
                If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso RigaFatturaProforma.TipoRiga = TipoRigaCicloAttivo.Standard AndAlso RigaFatturaProforma.UnitaMisura <> RigaFatturaProforma.UMVendita Then
                    tablecell.RowSpan = 2
                End If

                tablecell.Width = Unit.Percentage(percentcolumn)

                If truncateDesc = True Then
                    tablecell.CssClass = "textTruncate LinkCell"
                Else
                    tablecell.CssClass = "LinkCell"
                End If

                ' Only standard lines get the double-click link to the product card. Blank,
                ' attachment and comment lines show just the description, while descriptive lines
                ' show code and description without a link.
                Select Case RigaFatturaProforma.TipoRiga
                    Case TipoRigaCicloAttivo.Standard
                        tablecell.Text += Server.HtmlEncode(RigaFatturaProforma.Prodotto & " - " & RigaFatturaProforma.DescrizioneProdotto)
                        ' The quote-and-plus sequence splices an encodeURIComponent call into the
                        ' single-quoted script string that CreaScriptCambioTab builds. This way
                        ' the product code is URL-encoded in the browser.
                        Dim link As String = "app=GestioneProdotti&page=3&" & _
                                             "codice='+ encodeURIComponent('" & Utility.ValidateString(RigaFatturaProforma.Prodotto & "", MatchType.Stringa) & "') + '"
                        tablecell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & link & "&modalitascheda=visualizza", ""))
                    Case TipoRigaCicloAttivo.Blanck, TipoRigaCicloAttivo.Allegato, TipoRigaCicloAttivo.Commento

                        tablecell.Text = Server.HtmlEncode(RigaFatturaProforma.DescrizioneProdotto & "")

                    Case TipoRigaCicloAttivo.Descrittiva
                        tablecell.Text = Server.HtmlEncode(RigaFatturaProforma.Prodotto & " - " & RigaFatturaProforma.DescrizioneProdotto)
                End Select
                ' The cell text is HTML-encoded above. Decoding it here keeps the tooltip from
                ' showing entities such as &amp;.
                tablecell.ToolTip = Server.HtmlDecode(tablecell.Text)
                tablerow.Cells.Add(tablecell)

                ' Order reference cell, shown as "N.<number> dt. <date>". The order date is stored
                ' as yyyyMMdd and is reformatted to dd/MM/yyyy.
                tablecell = New TableCell
                tablecell.Width = Unit.Percentage(14)
                If RigaOrdineVendita.Chiave > 0 Then
                    tablecell.Text = "<font class='BlueCell'>N.</font>" & Server.HtmlEncode(RigaOrdineVendita.NumeroOrdine & "") & " <font class='BlueCell'>dt.</font> " & Date.ParseExact(RigaOrdineVendita.DataOrdine, "yyyyMMdd", New DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                End If


                ' Clicking the reference opens the sales order's card in a tab, keyed by the
                ' order's ChiaveOrdine rather than by the order line key.
                If RigaFatturaProforma.ChiaveRigaOrdine > 0 Then
                    tablecell.CssClass = "LinkCell"
                    tablecell.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneOrdiniVendita&page=6&chiaveordine=" & RigaOrdineVendita.ChiaveOrdine & "&modalitascheda=visualizza", ""))
                End If
                tablerow.Cells.Add(tablecell)


                ' Attachment lines get one empty cell spanning the nine columns from requested
                ' delivery date to VAT code. They get no amount and never reach the total
                ' computation below.
                If RigaFatturaProforma.TipoRiga = TipoRigaCicloAttivo.Allegato Then
                    tablecell = New TableCell
                    tablecell.Width = Unit.Percentage(41)
                    tablecell.ColumnSpan = 9
                    tablerow.Cells.Add(tablecell)


                Else
                    tablecell = New TableCell
                    tablecell.Width = Unit.Percentage(6)
                    tablecell.HorizontalAlign = HorizontalAlign.Center

                    ' The requested delivery date is reformatted from yyyyMMdd only when
                    ' Utility.IsDate accepts it; otherwise the cell stays empty.
                    If Utility.IsDate(RigaFatturaProforma.DataConsegnaRichiesta) Then
                        tablecell.Text = Date.ParseExact(RigaFatturaProforma.DataConsegnaRichiesta, "yyyyMMdd", New DateTimeFormatInfo()).ToString("dd/MM/yyyy")

                    Else
                        tablecell.Text = ""
                    End If

                    tablerow.Cells.Add(tablecell)

                    ' Comment and standard lines fill the weight, unit and quantity cells. Weight
                    ' always uses two decimals plus " KG", and quantity uses
                    ' NumeroDecimaliQuantita.
                    If RigaFatturaProforma.TipoRiga = TipoRigaCicloAttivo.Commento OrElse RigaFatturaProforma.TipoRiga = TipoRigaCicloAttivo.Standard Then

                        tablecell = New TableCell
                        tablecell.Width = Unit.Percentage(6)

                        tablecell.Text = RigaFatturaProforma.Peso.ToString("N2") & " KG"

                        tablecell.HorizontalAlign = HorizontalAlign.Right
                        tablerow.Cells.Add(tablecell)

                        tablecell = New TableCell
                        tablecell.HorizontalAlign = HorizontalAlign.Center
                        tablecell.Width = Unit.Percentage(2)
                        tablecell.Text = Server.HtmlEncode(RigaFatturaProforma.UnitaMisura & "")
                        tablerow.Cells.Add(tablecell)

                        tablecell = New TableCell
                        tablecell.HorizontalAlign = HorizontalAlign.Right
                        tablecell.Width = Unit.Percentage(4)
                        tablecell.Text = Decimal.Parse(RigaFatturaProforma.Quantita).ToString("N" & NumeroDecimaliQuantita)
                        tablerow.Cells.Add(tablecell)
                    ElseIf RigaFatturaProforma.TipoRiga = TipoRigaCicloAttivo.Allegato AndAlso RigaFatturaProforma.Quantita > 0 Then

                        tablecell = New TableCell
                        tablecell.Width = Unit.Percentage(6)
                        tablecell.HorizontalAlign = HorizontalAlign.Right
                        tablerow.Cells.Add(tablecell)

                        tablecell = New TableCell
                        tablecell.HorizontalAlign = HorizontalAlign.Center
                        tablecell.Width = Unit.Percentage(2)
                        tablecell.Text = Server.HtmlEncode(RigaFatturaProforma.UnitaMisura & "")
                        tablerow.Cells.Add(tablecell)

                        tablecell = New TableCell
                        tablecell.HorizontalAlign = HorizontalAlign.Right
                        tablecell.Width = Unit.Percentage(4)
                        tablecell.Text = Decimal.Parse(RigaFatturaProforma.Quantita).ToString("N" & NumeroDecimaliQuantita)
                        tablerow.Cells.Add(tablecell)

                    Else
                        ' Blank and descriptive lines get a single empty cell spanning the three
                        ' weight, unit and quantity columns, so the following columns stay
                        ' aligned.
                        tablecell = New TableCell
                        tablecell.ColumnSpan = 3
                        tablecell.HorizontalAlign = HorizontalAlign.Right
                        tablecell.Width = Unit.Percentage(12)
                        tablecell.Text = ""
                        tablerow.Cells.Add(tablecell)
                    End If

                    tablecell = New TableCell
                    tablecell.HorizontalAlign = HorizontalAlign.Right
                    tablecell.Width = Unit.Percentage(2)

                    ' A gift line shows a gift icon div in this narrow cell, and its total cell is
                    ' grayed further down.
                    If RigaFatturaProforma.Omaggio Then
                        Dim button As New HtmlGenericControl("div")
                        button.Attributes.Add("class", "ButtonRegalo")

                        tablecell.Controls.Add(button)
                    End If
                    tablerow.Cells.Add(tablecell)

                    ''PREZZO
                    tablecell = New TableCell
                    tablecell.Width = Unit.Percentage(6)
                    ' Unit price, formatted with NumeroDecimaliValori decimals, shown as stored
                    ' and before any discount.
                    tablecell.Text = RigaFatturaProforma.Prezzo.ToString("N" & NumeroDecimaliValori)
                    tablecell.HorizontalAlign = HorizontalAlign.Right

                    tablerow.Cells.Add(tablecell)

                    'SCONTI
                    tablecell = New TableCell
                    tablecell.Width = Unit.Percentage(6)

                    ' The label lists only the first three discounts, joined with "+" and
                    ' formatted with NumeroDecimaliSconti. For example, 10 and 5 appear as "10+5"
                    ' with zero sconti decimals. Discounts equal to zero are left out.
                    Dim percentlabel As New Label

                    If RigaFatturaProforma.Sconto1 > 0 Then
                        percentlabel.Text += RigaFatturaProforma.Sconto1.ToString("N" & NumeroDecimaliSconti)
                    End If
                    If RigaFatturaProforma.Sconto2 > 0 Then
                        percentlabel.Text += "+" & RigaFatturaProforma.Sconto2.ToString("N" & NumeroDecimaliSconti)
                    End If
                    If RigaFatturaProforma.Sconto3 > 0 Then
                        percentlabel.Text += "+" & RigaFatturaProforma.Sconto3.ToString("N" & NumeroDecimaliSconti)
                    End If

                    tablecell.Controls.Add(percentlabel)

                    ' Discounts 4 to 9, or a non-zero ScontoNC, are not written out; they only add
                    ' a percentage button to the cell. ScontoNC affects only this button and is
                    ' not applied in the total computation below.
                    If Not (RigaFatturaProforma.Sconto4 = 0 AndAlso RigaFatturaProforma.Sconto5 = 0 AndAlso RigaFatturaProforma.Sconto6 = 0 AndAlso RigaFatturaProforma.Sconto7 = 0 AndAlso RigaFatturaProforma.Sconto8 = 0 AndAlso RigaFatturaProforma.Sconto9 = 0) _
                       OrElse RigaFatturaProforma.ScontoNC <> 0 Then
                        Dim button As New HtmlInputButton()
                        button.Attributes.Add("class", "ButtonPercentage")

                        tablecell.Controls.Add(button)

                    End If

                    tablecell.HorizontalAlign = HorizontalAlign.Right
                    tablerow.Cells.Add(tablecell)

                    ' The base amount is quantity times price for comment and standard lines. For
                    ' other line types it is the price alone, since they carry no quantity here.
                    Dim RigaTotale As Decimal = 0
                    If RigaFatturaProforma.TipoRiga = TipoRigaCicloAttivo.Commento OrElse RigaFatturaProforma.TipoRiga = TipoRigaCicloAttivo.Standard Then
                        RigaTotale = Decimal.Parse(RigaFatturaProforma.Quantita * RigaFatturaProforma.Prezzo)
                    Else
                        RigaTotale = Decimal.Parse(RigaFatturaProforma.Prezzo)
                    End If


                    'sconti
                    If RigaFatturaProforma.Sconto1 <> 0 Then
                        RigaTotale = RigaTotale - ((RigaTotale / 100) * RigaFatturaProforma.Sconto1)
                    End If
                    If RigaFatturaProforma.Sconto2 <> 0 Then
                        RigaTotale = RigaTotale - ((RigaTotale / 100) * RigaFatturaProforma.Sconto2)
                    End If
                    If RigaFatturaProforma.Sconto3 <> 0 Then
                        RigaTotale = RigaTotale - ((RigaTotale / 100) * RigaFatturaProforma.Sconto3)
                    End If
                    If RigaFatturaProforma.Sconto4 <> 0 Then
                        RigaTotale = RigaTotale - ((RigaTotale / 100) * RigaFatturaProforma.Sconto4)
                    End If
                    If RigaFatturaProforma.Sconto5 <> 0 Then
                        RigaTotale = RigaTotale - ((RigaTotale / 100) * RigaFatturaProforma.Sconto5)
                    End If
                    If RigaFatturaProforma.Sconto6 <> 0 Then
                        RigaTotale = RigaTotale - ((RigaTotale / 100) * RigaFatturaProforma.Sconto6)
                    End If
                    If RigaFatturaProforma.Sconto7 <> 0 Then
                        RigaTotale = RigaTotale - ((RigaTotale / 100) * RigaFatturaProforma.Sconto7)
                    End If
                    If RigaFatturaProforma.Sconto8 <> 0 Then
                        RigaTotale = RigaTotale - ((RigaTotale / 100) * RigaFatturaProforma.Sconto8)
                    End If
                    If RigaFatturaProforma.Sconto9 <> 0 Then
                        RigaTotale = RigaTotale - ((RigaTotale / 100) * RigaFatturaProforma.Sconto9)
                    End If

                    ' Both accumulators receive the same discounted line total. It is added even
                    ' for gift lines, which are only shown grayed.
                    ValoreTotale += RigaTotale
                    TotaleParziale += RigaTotale

                    tablecell = New TableCell
                    tablecell.Width = Unit.Percentage(6)

                    ' The total cell is styled by priority: a gift line is always gray; otherwise
                    ' a negative total is red and a zero total is gray. Positive totals keep the
                    ' default style.
                    If RigaFatturaProforma.Omaggio Then
                        tablecell.CssClass = "GrayCell"
                    Else
                        If RigaTotale < 0 Then
                            tablecell.CssClass = "RedCell"
                        ElseIf RigaTotale = 0 Then
                            tablecell.CssClass = "GrayCell"
                        End If
                    End If

                    ' The line total is formatted with NumeroDecimaliTotali, which may differ from
                    ' the decimals used for the unit price.
                    tablecell.Text = RigaTotale.ToString("N" & NumeroDecimaliTotali)
                    tablecell.HorizontalAlign = HorizontalAlign.Right
                    tablerow.Cells.Add(tablecell)

                    tablecell = New TableCell
                    tablecell.Width = Unit.Percentage(3)
                    tablecell.HorizontalAlign = HorizontalAlign.Center

                    tablecell.Text = Server.HtmlEncode(RigaFatturaProforma.CodiceIva & "")

                    tablerow.Cells.Add(tablecell)
                End If


                ' The cascade menu cells are added to the row before the row goes into the table.
                ' The sale-unit row and the detailed row are appended only after it, so they
                ' appear directly beneath their main row.
                StampaTabellaRighe_Dati_Riga_CascadeMenu(tablerow, RigaFatturaProforma, MaxOrdinamento)
                Table.Rows.Add(tablerow)

                ' Same condition as the description cell's RowSpan. The two must stay in step, or
                ' the extra row will not line up under the main row.
                If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso RigaFatturaProforma.TipoRiga = TipoRigaCicloAttivo.Standard AndAlso RigaFatturaProforma.UnitaMisura <> RigaFatturaProforma.UMVendita Then
                    StampaTabellaRighe_RigheDati_UMVendita(DBData, Table, RigaFatturaProforma)
                End If


                ' In detailed view mode, a further row with the line's details follows the main
                ' row and any sale-unit row.
                If Request("modalitavisualizza") & "" = "dettagliata" Then
                    StampaTabellaRighe_Dati_Riga_Dettagliata(Table, RigaFatturaProforma)
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Appends the second row of a standard line whose unit differs from its sale unit. Its ten
    ''' cells sit under the main row's columns from the order reference to the VAT code, because the
    ''' description cell spans both rows. Only the sale unit, the sale quantity and the sale price
    ''' are filled; the rest are non-breaking spaces. Errors are logged and the row is not added.
    ''' </summary>
    Private Sub StampaTabellaRighe_RigheDati_UMVendita(ByRef DBData As OdbcConnection, ByRef Table As Table, ByVal Riga As FunzioniFattureProforma.RigaFatturaProforma)
        Try
            Dim tablerow As New TableRow
            ' NoHover keeps this continuation row from highlighting on its own like a normal line
            ' row.
            tablerow.CssClass = "NoHover"

            Dim tablecell As New TableCell
            tablecell.Text = "&nbsp;"
            tablerow.Cells.Add(tablecell)

            tablecell = New TableCell
            tablecell.Text = "&nbsp;"
            tablerow.Cells.Add(tablecell)

            tablecell = New TableCell
            tablecell.Text = "&nbsp;"
            tablerow.Cells.Add(tablecell)

            tablecell = New TableCell
            tablecell.HorizontalAlign = HorizontalAlign.Right
            ' Sale unit and sale quantity fall under the main row's unit and quantity columns. The
            ' quantity uses the same NumeroDecimaliQuantita decimals.
            tablecell.Text = Server.HtmlEncode(Riga.UMVendita & "")
            tablerow.Cells.Add(tablecell)

            tablecell = New TableCell
            tablecell.HorizontalAlign = HorizontalAlign.Right
            tablecell.Text = Decimal.Parse(Riga.QuantitaVendita).ToString("N" & NumeroDecimaliQuantita)
            tablerow.Cells.Add(tablecell)

            ' Empty cell under the gift icon column, keeping the sale price under the main row's
            ' price.
            tablecell = New TableCell
            tablecell.Text = "&nbsp;"
            tablerow.Cells.Add(tablecell)

            tablecell = New TableCell
            tablecell.HorizontalAlign = HorizontalAlign.Right
            ' Sale price styling mirrors the main total cell: negative is red, zero is gray, and
            ' there is no gift check here.
            If Riga.PrezzoVendita < 0 Then
                tablecell.CssClass = "RedCell"
            ElseIf Riga.PrezzoVendita = 0 Then
                tablecell.CssClass = "GrayCell"
            End If
            tablecell.Text = Decimal.Parse(Riga.PrezzoVendita).ToString("N" & NumeroDecimaliValori)
            tablerow.Cells.Add(tablecell)

            tablecell = New TableCell
            tablecell.Text = "&nbsp;"
            tablerow.Cells.Add(tablecell)

            tablecell = New TableCell
            tablecell.Text = "&nbsp;"
            tablerow.Cells.Add(tablecell)

            tablecell = New TableCell
            tablecell.Text = "&nbsp;"
            tablerow.Cells.Add(tablecell)

            Table.Rows.Add(tablerow)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
End Class
