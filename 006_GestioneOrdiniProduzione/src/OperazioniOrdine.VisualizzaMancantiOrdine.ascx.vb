' Builds the WebControls tables for a production-order window. One block is a summary of the
' order, the other is the two-row column header of a grid. The first method loads the product,
' fills a table of label/value rows from the order, optionally adds a linked sales-order row, and
' appends the table to the WebWindow it receives. It also makes that window taller when the extra
' row appears. The second method only builds and returns the header table, leaving data rows to
' its caller. Both read labels from the shared Language dictionary, falling back to the key text
' itself, and both log failures through Utility.LogRecord with Login.Utente instead of rethrowing.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PWKernel.FunzioniOrdiniProduzione
Imports TelnoVan.Extensions

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region " Dichiarazione delle variabili private della pagina "
#End Region


#Region " Metodi privati della pagina "
    ''' <summary>
    ''' Adds a summary table to Window in a fixed row order: the explanation row with icon, then
    ''' number/dates/planned time, then production line/effective time, then product/quantity, then
    ''' an optional sales-order row. Everything is built into a local table and attached only at the
    ''' very end, so any failure part-way leaves Window without the table.
    ''' </summary>
    Private Sub GeneraWindowVisualizzaMancantiOrdine_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByVal DBData As Odbc.OdbcConnection, ByVal Ordine As OrdineProduzione)
        Try

            '***** ANAGRAFICA MATERIALI *****
            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, Ordine.CodiceProdotto, False, False)
            ' A product with a missing or blank code ends the method here; the Catch below logs
            ' the exception and Window receives nothing.
            If (Prodotto.Codice Is Nothing OrElse Prodotto.Codice.Trim = "") Then
                Throw New Exception("er_PrelevaProdotto_" & Ordine.CodiceProdotto)
            End If

            '***** CREO TABELLA MAIN *****
            Dim TableMain As New Table
            TableMain.CssClass = "WhiteTable"
            TableMain.Width = Unit.Percentage(100)
            TableMain.CellPadding = 3
            TableMain.CellSpacing = 3

            '***** AREA CON ICONE *****
            Dim TRIcone As New TableRow
            Dim TCIcone As New TableCell
            TCIcone.Width = Unit.Pixel(60)
            Dim DivIcone As New HtmlControls.HtmlGenericControl("DIV")
            ' The div gets the fixed class IconDivSmall plus whatever class name Login.Icona holds
            ' for the current session.
            DivIcone.Attributes.Add("Class", "IconDivSmall " & Login.Icona)
            TCIcone.Controls.Add(DivIcone)
            TRIcone.Cells.Add(TCIcone)
            TCIcone = New TableCell
            TCIcone.CssClass = "BlueCell"
            TCIcone.ColumnSpan = 5
            ' Missing translations show the raw key instead of failing; every label in this file
            ' follows the same ContainsKey fallback.
            If Language.ContainsKey("spiegazionemancantiordine") Then
                TCIcone.Text = Language.Item("spiegazionemancantiordine")
            Else
                TCIcone.Text = "spiegazionemancantiordine"
            End If
            TRIcone.Cells.Add(TCIcone)
            TableMain.Rows.Add(TRIcone)

            '***** NUMERO ORDINE *****
            Dim TRNumero As New TableRow
            Dim TCNumero As TableCell
            Dim TCValore As TableCell

            TCNumero = New TableCell
            TCNumero.CssClass = "BlueCell"
            TCNumero.Text = If(Language.ContainsKey("numeroordine"), Language("numeroordine"), "numeroordine")
            TCNumero.Width = Unit.Percentage(6)
            TRNumero.Cells.Add(TCNumero)

            TCValore = New TableCell
            TCValore.Text = Ordine.NumeroOrdine
            ' Query string for the order detail: the current request's app value, page 6, the
            ' order key and the dettagli tab. It is passed through GeneraUrl before being embedded
            ' in the script.
            Dim UrlRedirect As String = "app=" & Request.Item("app")
            UrlRedirect = UrlRedirect & "&page=6"
            UrlRedirect = UrlRedirect & "&chiaveordine=" & Ordine.Chiave
            UrlRedirect = UrlRedirect & "&tab=dettagli"
            GeneraUrl(UrlRedirect, False, True, False)
            ' Double-clicking the order number runs the script from Utility.CreaScriptCambioTab,
            ' which targets default.aspx with the query above plus modalitascheda=visualizza.
            TCValore.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & UrlRedirect & "&modalitascheda=visualizza", ""))
            TCValore.CssClass = "LinkCell"
            TCValore.Width = Unit.Percentage(19)
            TRNumero.Cells.Add(TCValore)

            '***** DATA ORDINE *****
            TCNumero = New TableCell
            TCNumero.CssClass = "BlueCell"
            TCNumero.Text = If(Language.ContainsKey("dataordine"), Language("dataordine"), "dataordine")
            TCNumero.Width = Unit.Percentage(6)
            TRNumero.Cells.Add(TCNumero)

            TCValore = New TableCell
            ' When Utility.IsDate rejects the stored value, the cell stays empty instead of
            ' showing an unparsed date; valid values render as dd/MM/yyyy.
            If Utility.IsDate(Ordine.DataOrdine) Then
                TCValore.Text = DateTimeExtensions.DateFromString(Ordine.DataOrdine).ToString("dd/MM/yyyy")
            End If
            TCValore.Width = Unit.Percentage(19)
            TRNumero.Cells.Add(TCValore)

            '***** DATA CONSEGNA ORDINE *****
            TCNumero = New TableCell
            TCNumero.CssClass = "BlueCell"
            TCNumero.Text = If(Language.ContainsKey("dtconsegnarichiesta"), Language("dtconsegnarichiesta"), "dtconsegnarichiesta")
            TCNumero.Width = Unit.Percentage(6)
            TRNumero.Cells.Add(TCNumero)

            TCValore = New TableCell
            If Utility.IsDate(Ordine.DataConsegnaRichiesta) Then
                TCValore.Text = DateTimeExtensions.DateFromString(Ordine.DataConsegnaRichiesta).ToString("dd/MM/yyyy")
            End If
            TCValore.Width = Unit.Percentage(19)
            TRNumero.Cells.Add(TCValore)

            '***** TEMPO PREVISTO *****
            TCNumero = New TableCell
            TCNumero.CssClass = "BlueCell"
            TCNumero.Text = If(Language.ContainsKey("tempoprevisto"), Language("tempoprevisto"), "tempoprevisto")
            TCNumero.Width = Unit.Percentage(10)
            TRNumero.Cells.Add(TCNumero)

            'calcolo percentuale di abbassamento
            Dim PercProd As Integer = 100
            ' PercProd is delivered over ordered quantity as a percentage, capped at 100 and left
            ' at 100 when Quantita is 0. Example: QuantitaVersata 30 of Quantita 40 gives 75.
            If Ordine.Quantita > 0 Then PercProd = Math.Min(100, Convert.ToInt32((Ordine.QuantitaVersata / Ordine.Quantita) * 100))
            Dim PercTemp As Integer = 100
            ' PercTemp is hours spent over planned hours as a percentage, capped at 100 and left
            ' at 100 when nothing is planned. Example: TotaleOre 6 against TempoTotalePrevisto 10
            ' gives 60.
            If Ordine.TempoTotalePrevisto > 0 Then PercTemp = Math.Min(100, Convert.ToInt32((Ordine.TotaleOre / Ordine.TempoTotalePrevisto) * 100))

            TCValore = New TableCell
            Dim NumTempo As New Label
            ' With no planned time the value is still shown, but greyed out.
            If Ordine.TempoTotalePrevisto = 0 Then
                NumTempo.CssClass += " GrayCell"
            End If
            NumTempo.Text = Utility.ConvertFromHHCCToHHMM(Ordine.TempoTotalePrevisto)
            TCValore.Controls.Add(NumTempo)

            NumTempo = New Label
            ' Per-unit planned time is shown only when both divisors are positive. The seconds per
            ' unit are TempoTotalePrevisto*3600/Quantita, so 10 hours over 40 pieces gives 900
            ' seconds, formatted by ToFormattedString and followed by the product's unit of
            ' measure.
            If Ordine.TempoTotalePrevisto > 0 AndAlso Ordine.Quantita > 0 Then
                NumTempo = New Label
                NumTempo.Controls.Add(New Label With {.ForeColor = Drawing.Color.Black, .Text = "&nbsp;&nbsp;&nbsp;("})
                NumTempo.Controls.Add(New Literal With {.Text = TimeSpan.FromSeconds(Convert.ToDouble((Ordine.TempoTotalePrevisto * 3600) / Ordine.Quantita)).ToFormattedString(True, False) & " / " & Prodotto.UnitaMisura})
                NumTempo.Controls.Add(New Label With {.ForeColor = Drawing.Color.Black, .Text = ")"})
                TCValore.Controls.Add(NumTempo)
            End If
            TCValore.Controls.Add(NumTempo)

            TCValore.Width = Unit.Percentage(15)
            TRNumero.Cells.Add(TCValore)

            TableMain.Rows.Add(TRNumero)

            '***** LINEA PRODUZIONE *****
            Dim TRLinea As New TableRow
            Dim TCLinea As TableCell
            Dim TCDato As TableCell

            TCLinea = New TableCell
            TCLinea.CssClass = "BlueCell"
            TCLinea.Text = If(Language.ContainsKey("lineaprod"), Language("lineaprod"), "lineaprod")
            TCLinea.Width = Unit.Percentage(6)
            TRLinea.Cells.Add(TCLinea)

            TCDato = New TableCell
            ' The line code is followed by its DESCRIZIONE, looked up by CODICE in an_prz_linee;
            ' an empty line code shows a single dash.
            If Ordine.LineaProduzione.IsNotEmpty Then
                TCDato.Text = Ordine.LineaProduzione & " - " & Utility.GetCodeValue(DBData, "an_prz_linee", Ordine.LineaProduzione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
            Else
                TCDato.Text = "-"
            End If
            TCDato.Width = Unit.Percentage(19)
            TRLinea.Cells.Add(TCDato)

            TCLinea = New TableCell
            TCLinea.CssClass = "BlueCell"
            ' These blank label/value cells fill the row so that the effective-time pair lands in
            ' the seventh and eighth cells, under the planned-time pair of the row above.
            TCLinea.Text = ""
            TCLinea.Width = Unit.Percentage(6)
            TRLinea.Cells.Add(TCLinea)

            TCDato = New TableCell
            TCDato.Text = ""
            TCDato.Width = Unit.Percentage(19)
            TRLinea.Cells.Add(TCDato)

            TCLinea = New TableCell
            TCLinea.CssClass = "BlueCell"
            TCLinea.Text = ""
            TCLinea.Width = Unit.Percentage(6)
            TRLinea.Cells.Add(TCLinea)

            TCDato = New TableCell
            TCDato.Width = Unit.Percentage(15)
            TRLinea.Cells.Add(TCDato)

            '***** TEMPO EFFETTIVO *****
            TCNumero = New TableCell
            TCNumero.CssClass = "BlueCell"
            TCNumero.Text = If(Language.ContainsKey("tempoeffettivo"), Language("tempoeffettivo"), "tempoeffettivo")
            TCNumero.Width = Unit.Percentage(10)
            TRLinea.Cells.Add(TCNumero)

            TCValore = New TableCell
            Dim Progresso As Integer
            NumTempo = New Label
            ' The colour compares output progress with time consumed: Progresso = PercProd -
            ' PercTemp. Above -5 is green, above -10 is orange, anything lower is red. Example: 75
            ' - 60 = 15 is green, 50 - 58 = -8 is orange, and 50 - 70 = -20 is red. It is grey
            ' when no hours are booked or nothing is planned.
            If Ordine.TotaleOre = 0 OrElse Not Ordine.TempoTotalePrevisto > 0 Then
                NumTempo.CssClass += " GrayCell"
            Else
                Progresso = PercProd - PercTemp
                If Progresso > -5 Then
                    NumTempo.CssClass += " GreenCell"
                ElseIf Progresso > -10 Then
                    NumTempo.CssClass += " OrangeCell"
                Else
                    NumTempo.CssClass += " RedCell"
                End If
            End If
            NumTempo.Text = Utility.ConvertFromHHCCToHHMM(Ordine.TotaleOre)
            TCValore.Controls.Add(NumTempo)

            ' Per-unit effective time needs produced quantity above zero, because it divides
            ' TotaleOre*3600 by QuantitaProdotta. Example: 6 hours over 24 pieces gives 900
            ' seconds per unit.
            If Ordine.QuantitaProdotta > 0 Then
                NumTempo = New Label
                NumTempo.Controls.Add(New Label With {.ForeColor = Drawing.Color.Black, .Text = "&nbsp;&nbsp;&nbsp;("})
                ' The same grey/green/orange/red rule as the total is repeated, so the per-unit
                ' figure shares the total's colour.
                If Ordine.TotaleOre = 0 OrElse Not Ordine.TempoTotalePrevisto > 0 Then
                    NumTempo.CssClass += " GrayCell"
                Else
                    Progresso = PercProd - PercTemp
                    If Progresso > -5 Then
                        NumTempo.CssClass += " GreenCell"
                    ElseIf Progresso > -10 Then
                        NumTempo.CssClass += " OrangeCell"
                    Else
                        NumTempo.CssClass += " RedCell"
                    End If
                End If

                NumTempo.Controls.Add(New Literal With {.Text = TimeSpan.FromSeconds(Convert.ToDouble((Ordine.TotaleOre * 3600) / Ordine.QuantitaProdotta)).ToFormattedString(True, False) & " / " & Prodotto.UnitaMisura})
                NumTempo.Controls.Add(New Label With {.ForeColor = Drawing.Color.Black, .Text = ")"})
                TCValore.Controls.Add(NumTempo)
            End If
            TCValore.Controls.Add(NumTempo)

            TCValore.Width = Unit.Percentage(15)
            TRLinea.Cells.Add(TCValore)

            TableMain.Rows.Add(TRLinea)

            '***** PRODOTTO *****
            Dim TRMerce As New TableRow
            Dim TCMerce As TableCell
            Dim TCRif As TableCell

            TCMerce = New TableCell
            TCMerce.CssClass = "BlueCell"
            TCMerce.Text = If(Language.ContainsKey("prodotto"), Language("prodotto"), "prodotto")
            TCMerce.Width = Unit.Percentage(6)
            TRMerce.Cells.Add(TCMerce)

            TCRif = New TableCell
            TCRif.CssClass = "textTruncate"
            ' Code and description share one cell spanning five columns; textTruncate may clip the
            ' text, so the tooltip carries the full string.
            TCRif.Text = Ordine.CodiceProdotto & " - " & Ordine.DescProd
            TCRif.ToolTip = TCRif.Text
            TCRif.ColumnSpan = 5
            TRMerce.Cells.Add(TCRif)

            TCMerce = New TableCell
            TCMerce.CssClass = "BlueCell"
            TCMerce.Text = If(Language.ContainsKey("quantita"), Language("quantita"), "quantita")
            TCMerce.Width = Unit.Percentage(10)
            TRMerce.Cells.Add(TCMerce)

            TCRif = New TableCell
            TCRif.CssClass = "textTruncate"
            ' Produced over ordered quantity, each formatted with NumeroDecimali decimals. For
            ' example, with NumeroDecimali 2, 12.5 and 40 become "12.50 / 40.00", with separators
            ' following the current culture.
            TCRif.Text = Ordine.QuantitaProdotta.ToString("N" & NumeroDecimali) & " / " & Ordine.Quantita.ToString("N" & NumeroDecimali)
            TCRif.ToolTip = TCRif.Text
            TCRif.Width = Unit.Percentage(19)
            TRMerce.Cells.Add(TCRif)

            TableMain.Rows.Add(TRMerce)

            '***** ORDINE CLIENTE *****
            Dim ChiaveOrdine As Integer = 0
            Dim NumeroOrdineVendita As String = ""
            Dim DataOrdine As Integer = 0
            Dim NomeCliente As String = ""

            Dim RigaOrdine As PWKernel.FunzioniOrdiniVendita.RigaOrdine = FunzioniOrdiniVendita.RecuperaRigaOrdineVenditaDaOrdineProduzione(DBData, Ordine.Chiave, False)
            If RigaOrdine.Chiave > 0 Then
                ChiaveOrdine = RigaOrdine.ChiaveOrdine
                NumeroOrdineVendita = RigaOrdine.NumeroOrdine
                DataOrdine = RigaOrdine.DataXAppr
                ' The customer text comes from an_enti as the SQL expression CONCAT(CODICE, ' - ',
                ' RAGIONE), matched on the row's customer code.
                NomeCliente = Utility.GetCodeValue(DBData, "an_enti", RigaOrdine.CodiceCliente, "CODICE", "CONCAT(CODICE, ' - ', RAGIONE)", True, Nothing, "", -1)
            ElseIf Ordine.CodiceCommessa.IsNotEmpty Then
                Dim TestataOrdine As PWKernel.FunzioniOrdiniVendita.TestataOrdineVendita = FunzioniOrdiniVendita.RecuperaTestataOrdineVenditaDaNumOrdine(DBData, Ordine.CodiceCommessa)
                If TestataOrdine.Chiave > 0 Then
                    ChiaveOrdine = TestataOrdine.Chiave
                    NumeroOrdineVendita = TestataOrdine.NumeroOrdine
                    ' From the header, the confirmed delivery date is preferred when it passes
                    ' Utility.IsDate; otherwise the requested delivery date is used.
                    DataOrdine = If(Utility.IsDate(TestataOrdine.DataConsegnaConfermata), TestataOrdine.DataConsegnaConfermata, TestataOrdine.DataConsegnaRichiesta)
                    NomeCliente = Utility.GetCodeValue(DBData, "an_enti", TestataOrdine.IntestatarioOriginale, "CODICE", "CONCAT(CODICE, ' - ', RAGIONE)", True, Nothing, "", -1)
                End If
            End If
            If ChiaveOrdine > 0 Then
                ' The window grows by 20 units to make room for the extra row added below; the
                ' other rows never change its height.
                Window.Height += 20
                TRMerce = New TableRow
                TCMerce = New TableCell
                TCMerce.CssClass = "BlueCell"
                TCMerce.Text = If(Language.ContainsKey("ordvendita"), Language("ordvendita"), "ordvendita")
                TCMerce.Width = Unit.Percentage(6)
                TRMerce.Cells.Add(TCMerce)

                TCRif = New TableCell
                TCRif.Text = NumeroOrdineVendita
                TCRif.Width = Unit.Percentage(19)
                TRMerce.Cells.Add(TCRif)

                TCMerce = New TableCell
                TCMerce.CssClass = "BlueCell"
                TCMerce.Text = If(Language.ContainsKey("dtconsegna"), Language("dtconsegna"), "dtconsegna")
                TCMerce.Width = Unit.Percentage(6)
                TRMerce.Cells.Add(TCMerce)

                TCRif = New TableCell
                ' DataOrdine may still be 0 or invalid here, so the same IsDate check leaves the
                ' cell empty instead of formatting a bad value.
                If Utility.IsDate(DataOrdine) Then
                    TCRif.Text = DateTimeExtensions.DateFromString(DataOrdine).ToString("dd/MM/yyyy")
                End If
                TCRif.Width = Unit.Percentage(19)
                TRMerce.Cells.Add(TCRif)

                TCMerce = New TableCell
                TCMerce.CssClass = "BlueCell"
                TCMerce.Text = If(Language.ContainsKey("cliente"), Language("cliente"), "cliente")
                TCMerce.Width = Unit.Percentage(6)
                TRMerce.Cells.Add(TCMerce)

                TCRif = New TableCell
                TCRif.Text = NomeCliente
                TCRif.ToolTip = TCRif.Text
                TCRif.Width = Unit.Percentage(19)
                ' The customer cell spans three columns so the row reaches the same width as the
                ' rows above.
                TCRif.ColumnSpan = 3
                TRMerce.Cells.Add(TCRif)

                TableMain.Rows.Add(TRMerce)
            End If

            '***** AGGIUNGO LA TABELLA ALLA WINDOW *****
            Window.Controls.Add(TableMain)
        Catch ex As Exception
            ' The error is logged with the current user and swallowed; the caller gets no signal
            ' beyond the missing table.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a table with two header rows and 11 columns. The first row groups the columns: a
    ''' blank cell over the first six, the primoappr label over the next four, and a narrow blank
    ''' cell at the end. The second row holds the ten column labels plus a matching blank cell. The
    ''' second-row widths add up to 100 percent, from 25 + 5×8 + 3 + 9 + 6 + 15 + 2.
    ''' </summary>
    Private Function GeneraWindowVisualizzaMancantiOrdine_Tabella_Header() As Table
        Try
            '***** CREO TABELLA MAIN *****
            Dim TableMain As New Table
            TableMain.CssClass = "CoolGrid"
            TableMain.Width = Unit.Percentage(100)
            TableMain.CellPadding = 0
            TableMain.CellSpacing = 0

            '***** CREO PRIMA RIGA MAIN *****
            Dim TRHeader As New TableRow
            TRHeader.CssClass = "HeaderRow"

            Dim TCHeader As New TableCell
            TCHeader.CssClass = "BlueCell"
            ' Spans the six columns from prodotto through giacmagacq, which have no group label.
            TCHeader.ColumnSpan = 6
            TRHeader.Cells.Add(TCHeader)

            TCHeader = New TableCell
            TCHeader.CssClass = "BlueCell"
            ' Spans the four columns from tpprimoapp through fornprimoappr, putting the group
            ' label above them.
            TCHeader.ColumnSpan = 4
            If Language.ContainsKey("primoappr") Then
                TCHeader.Text = Language.Item("primoappr")
            Else
                TCHeader.Text = "primoappr"
            End If
            TRHeader.Cells.Add(TCHeader)

            TCHeader = New TableCell
            TCHeader.CssClass = "BlueCell"
            TCHeader.Width = Unit.Percentage(2)
            TCHeader.Text = ""
            TRHeader.Cells.Add(TCHeader)

            TableMain.Rows.Add(TRHeader)

            '***** CREO LINEA INTESTAZIONI *****
            TRHeader = New TableRow
            TRHeader.CssClass = "HeaderRow"

            TCHeader = New TableCell
            TCHeader.CssClass = "BlueCell"
            TCHeader.Width = Unit.Percentage(25)
            If Language.ContainsKey("prodotto") Then
                TCHeader.Text = Language("prodotto")
            Else
                TCHeader.Text = "prodotto"
            End If
            TRHeader.Cells.Add(TCHeader)

            TCHeader = New TableCell
            TCHeader.Width = Unit.Percentage(8)
            TCHeader.CssClass = "BlueCell"
            If Language.ContainsKey("quantita") Then
                TCHeader.Text = Language("quantita")
            Else
                TCHeader.Text = "quantita"
            End If
            TRHeader.Cells.Add(TCHeader)

            TCHeader = New TableCell
            TCHeader.CssClass = "BlueCell"
            TCHeader.Width = Unit.Percentage(8)
            If Language.ContainsKey("mancordine") Then
                TCHeader.Text = Language("mancordine")
            Else
                TCHeader.Text = "mancordine"
            End If
            TRHeader.Cells.Add(TCHeader)

            TCHeader = New TableCell
            TCHeader.CssClass = "BlueCell"
            TCHeader.Width = Unit.Percentage(8)
            If Language.ContainsKey("mancsett") Then
                TCHeader.Text = Language("mancsett")
            Else
                TCHeader.Text = "mancsett"
            End If
            TRHeader.Cells.Add(TCHeader)

            TCHeader = New TableCell
            TCHeader.Width = Unit.Percentage(8)
            TCHeader.CssClass = "BlueCell"
            If Language.ContainsKey("giacaltrimaga") Then
                TCHeader.Text = Language("giacaltrimaga")
            Else
                TCHeader.Text = "giacaltrimaga"
            End If
            TRHeader.Cells.Add(TCHeader)

            TCHeader = New TableCell
            TCHeader.Width = Unit.Percentage(8)
            TCHeader.CssClass = "BlueCell"
            If Language.ContainsKey("giacmagacq") Then
                TCHeader.Text = Language("giacmagacq")
            Else
                TCHeader.Text = "giacmagacq"
            End If
            TRHeader.Cells.Add(TCHeader)

            ' This column is only 3 percent wide, so its short label may be clipped by
            ' textTruncate; the tooltip shows the longer label from the separate tipoprimoappr
            ' key.
            TCHeader = New TableCell
            TCHeader.CssClass = "BlueCell textTruncate"
            TCHeader.Width = Unit.Percentage(3)
            If Language.ContainsKey("tpprimoapp") Then
                TCHeader.Text = Language("tpprimoapp")
            Else
                TCHeader.Text = "tpprimoapp"
            End If
            TCHeader.ToolTip = If(Language.ContainsKey("tipoprimoappr"), Language("tipoprimoappr"), "tipoprimoappr")
            TRHeader.Cells.Add(TCHeader)

            TCHeader = New TableCell
            TCHeader.CssClass = "BlueCell"
            TCHeader.Width = Unit.Percentage(9)
            If Language.ContainsKey("qtaprimoappr") Then
                TCHeader.Text = Language("qtaprimoappr")
            Else
                TCHeader.Text = "qtaprimoappr"
            End If
            TRHeader.Cells.Add(TCHeader)

            TCHeader = New TableCell
            TCHeader.CssClass = "BlueCell"
            TCHeader.Width = Unit.Percentage(6)
            If Language.ContainsKey("dataprimoappr") Then
                TCHeader.Text = Language("dataprimoappr")
            Else
                TCHeader.Text = "dataprimoappr"
            End If
            TRHeader.Cells.Add(TCHeader)

            TCHeader = New TableCell
            TCHeader.CssClass = "BlueCell"
            TCHeader.Width = Unit.Percentage(15)
            If Language.ContainsKey("fornprimoappr") Then
                TCHeader.Text = Language("fornprimoappr")
            Else
                TCHeader.Text = "fornprimoappr"
            End If
            TRHeader.Cells.Add(TCHeader)

            ' This trailing blank cell sits under the blank 2 percent cell of the first row,
            ' keeping both rows at 11 columns.
            TCHeader = New TableCell
            TCHeader.CssClass = "BlueCell"
            TCHeader.Width = Unit.Percentage(2)
            TCHeader.Text = ""
            TRHeader.Cells.Add(TCHeader)
            TableMain.Rows.Add(TRHeader)

            Return TableMain

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On failure the caller gets Nothing rather than a table and must check for it before
            ' adding rows or attaching it.
            Return Nothing
        End Try
    End Function

#End Region

End Class
