' Builds one HTML table row for an invoice line that comes from a sales order, and appends it to
' the table it is given. Which cells the row gets depends on the line type. Header rows show only
' unit and quantity. Comment and set-up description rows show price, discounts, a total computed
' from price alone, and the VAT code. All other rows also show requested delivery date, weight and
' residual quantity, and compute the total on the ordered quantity. Display switches come from
' ListaParametri, labels from Language, and decimal counts from the NumeroDecimali members of the
' partial class. Any exception is logged with the current user and the row is dropped, because the
' row is appended to the table only as the very last step.
Imports PWKernel
Imports Siberix.ReportWriter
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports PWReport
Imports System.Globalization
Imports System.IO
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports System.Drawing

Partial Public Class SchedaFattura
  Inherits System.Web.UI.UserControl

#Region "Proprieta'"

  'Dichiaro e riempio le variabili leggendo i parametri

  'Parametro per le righe

#End Region

  ''' <summary>
  ''' Every branch adds cells in a fixed order with percentage widths, so adding or removing a cell
  ''' in one branch shifts the later columns of that row out of line with rows built by the other
  ''' branches.
  ''' </summary>
  Private Sub StampaTabellaRighe_Dati_RigaOrdine(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Table, ByVal RigaOrdine As PWKernel.FunzioniOrdiniVendita.RigaOrdine, ByVal ObjCampagna As PWKernel.FunzioniCampagnePromozionali.CampagnaPromozionale)
    Try
      Dim tr As TableRow
      Dim tc As TableCell

      Dim lb As Label
      Dim TotaleRiga As Decimal

      ' The first cell of every row is left empty.
      tr = New TableRow
      tr.CssClass = "GrayRow"
      tc = New TableCell
      tr.Cells.Add(tc)

      Dim Prodotto As New PWKernel.FunzioniProdotti.Prodotto
      ' When the photo switch is on, InserisciImmagine adds its content to the row before the
      ' product cell. Boolean.Parse throws on any text other than True or False, which ends in the
      ' catch block and drops the row.
      If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then
        InserisciImmagine(DBData, tr, RigaOrdine.Prodotto)
      End If

      tc = New TableCell

      ' The product column absorbs the space of the optional columns: 39 percent by default, 33
      ' with the photo, and 23 with both the photo and the warehouse column.
      Dim WidthProdotti As Integer = 39
      If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then
        WidthProdotti = WidthProdotti - 6
      End If
      If ListaParametri.ContainsKey("VISUALIZZACAMPOMAGAZZINO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACAMPOMAGAZZINO")) Then WidthProdotti = WidthProdotti - 10 'Se visualizzo il campo magazzino la larghezza dei prodotti si riduce
      tc.Width = Unit.Percentage(WidthProdotti)

      If truncateDesc Then
        tc.CssClass = "textTruncate LinkCell"
      Else
        tc.CssClass = "LinkCell"
      End If
      Dim TestoProdotto As String = ""
      ' The product text depends on the line type: code and description for standard and comment
      ' lines, description only for set-up, header and sub-category lines.
      Select Case RigaOrdine.TipoRiga
        Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaStandard
          TestoProdotto = RigaOrdine.Prodotto & " - " & RigaOrdine.DescrizioneProdotto
          ' The product code is stripped of quotes on the server and then URL-encoded in the
          ' browser by encodeURIComponent; the quotes around the concatenation close and reopen
          ' the script's string literal.
          Dim strScript As String = "app=GestioneProdotti&page=3&codice='+ encodeURIComponent('" & Utility.ValidateString(RigaOrdine.Prodotto & "", TelnoVan.TelnoVan.MatchType.NoQuotes) & "') + '"
          ' Double-clicking a standard line opens the product card in view mode; comment lines get
          ' no such handler.
          tc.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & strScript & "&modalitascheda=visualizza", ""))
        Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaCommento
          TestoProdotto = RigaOrdine.Prodotto & " - " & RigaOrdine.DescrizioneProdotto
        Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaDescrizioneAllestimento, _
             TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaTestata, _
             TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaSottocategoria2
          TestoProdotto = RigaOrdine.DescrizioneProdotto
        ' Every other line type shows only the kit reference, and only when DistintaBase is not
        ' empty; otherwise the cell stays blank.
        Case Else
          If RigaOrdine.DistintaBase <> "" Then
            TestoProdotto = "(Kit " & RigaOrdine.DistintaBase & ")"
          End If
      End Select
      ' Text is HTML-encoded for the cell body, while the same raw text is used as the tooltip.
      tc.Text = System.Web.HttpUtility.HtmlEncode(TestoProdotto)
      tc.ToolTip = TestoProdotto
      tr.Cells.Add(tc)

      'Pezzo Documento verso Ordine
      tc = New TableCell
      tc.Width = Unit.Percentage(14)
      tc.CssClass = "textTruncate"
      ' DataOrdine must be eight digits in year, month, day order; ParseExact throws on anything
      ' else and the row is lost through the catch. The order number is inserted without encoding,
      ' next to fixed font markup.
      tc.Text = "<font class='BlueCell'>N.</font>" & RigaOrdine.NumeroOrdine & " <font class='BlueCell'>dt.</font> " & DateTime.ParseExact(RigaOrdine.DataOrdine, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")
      ' Double-clicking opens the originating sales order, looked up by ChiaveOrdine, in view
      ' mode.
      tc.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneOrdiniVendita&page=6&chiaveordine=" & RigaOrdine.ChiaveOrdine & "&modalitascheda=visualizza", ""))
      tr.Cells.Add(tc)

      ' This cell exists only under the same switch that took 10 percent off the product width, so
      ' the row widths stay balanced.
      If ListaParametri.ContainsKey("VISUALIZZACAMPOMAGAZZINO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACAMPOMAGAZZINO")) Then
        tc = New TableCell
        tc.Width = Unit.Percentage(10)
        tc.CssClass = "textTruncate"
        If (RigaOrdine.Magazzino & "").Trim <> "" Then
          ' The description is fetched from an_magazzini by CODICE; appending an empty string
          ' turns a missing result into empty text.
          Dim TestoMagazzino As String = RigaOrdine.Magazzino & " - " & Utility.GetCodeValue(DBData, "an_magazzini", RigaOrdine.Magazzino, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
          tc.Text = System.Web.HttpUtility.HtmlEncode(TestoMagazzino)
          tc.ToolTip = TestoMagazzino
        End If
        tr.Cells.Add(tc)
      End If
      ' Header rows: two empty cells, then unit and quantity, then the promotion icon, then one
      ' blank cell spanning the rest.
      If RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaTestata Then
        tc = New TableCell
        tc.Width = Unit.Percentage(6)
        tc.Text = ""
        tr.Cells.Add(tc)

        tc = New TableCell
        tc.Width = Unit.Percentage(6)
        tc.Text = ""
        tr.Cells.Add(tc)

        tc = New TableCell
        tc.Width = Unit.Percentage(2)
        tc.HorizontalAlign = HorizontalAlign.Center
        ' Unit and quantity stay blank unless the quantity is positive.
        If RigaOrdine.Quantita > 0 Then
          tc.Text = RigaOrdine.UnitaMisura
        End If
        tr.Cells.Add(tc)

        'Quantità
        tc = New TableCell
        tc.Width = Unit.Percentage(6)
        tc.HorizontalAlign = HorizontalAlign.Right
        If RigaOrdine.Quantita > 0 Then tc.Text = RigaOrdine.Quantita.ToString("N" & NumeroDecimaliQuantita)
        tr.Cells.Add(tc)

        'Promozione
        Dim Descrizione As String = ""
        tc = New TableCell
        tc.HorizontalAlign = HorizontalAlign.Right
        tc.Width = Unit.Percentage(2)
        ' The icon order is: promotion plus gift, then promotion alone, then gift alone. The title
        ' falls back to the bare key when Language lacks it. Both promotion cases read
        ' ObjCampagna.Descrizione, so a campaign object is needed whenever Promozione is above
        ' zero.
        If RigaOrdine.Promozione > 0 AndAlso RigaOrdine.Omaggio Then
          Descrizione = ""
          If Language.ContainsKey("omaggiopromozione") Then Descrizione = Language("omaggiopromozione") Else Descrizione = "omaggiopromozione"
          Descrizione &= ": " & ObjCampagna.Descrizione
          Dim ctl As New HtmlGenericControl("div")
          ctl.Attributes.Add("class", "ButtonRegaloPromo")
          ctl.Attributes.Add("title", Descrizione)
          tc.Controls.Add(ctl)
        ElseIf RigaOrdine.Promozione > 0 Then
          Descrizione = ""
          If Language.ContainsKey("promozione") Then Descrizione = Language("promozione") Else Descrizione = "promozione"
          Descrizione &= ": " & ObjCampagna.Descrizione
          Dim ctl As New HtmlGenericControl("div")
          ctl.Attributes.Add("class", "ButtonPromo")
          ctl.Attributes.Add("title", Descrizione)
          tc.Controls.Add(ctl)
        ElseIf RigaOrdine.Omaggio Then
          Descrizione = ""
          If Language.ContainsKey("omaggio") Then Descrizione = Language("omaggio") Else Descrizione = "omaggio"
          Dim ctl As New HtmlGenericControl("div")
          ctl.Attributes.Add("class", "ButtonRegalo")
          ctl.Attributes.Add("title", Descrizione)
          tc.Controls.Add(ctl)
        End If
        tr.Cells.Add(tc)

        tc = New TableCell
        ' One cell spanning four columns takes the place of the price, discount, total and VAT
        ' cells that the other branches add.
        tc.ColumnSpan = 4
        tc.Text = ""
        tr.Cells.Add(tc)

      Else
        ' Comment and set-up description lines have no delivery date, weight, unit or quantity,
        ' but they still show price, discounts, total and VAT.
        If RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaCommento OrElse
           RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaDescrizioneAllestimento Then
          ' These four empty cells keep the date, weight, unit and quantity columns aligned with
          ' standard rows.
          tc = New TableCell
          tc.Width = Unit.Percentage(6)
          tc.Text = ""
          tr.Cells.Add(tc)

          tc = New TableCell
          tc.Width = Unit.Percentage(6)
          tc.Text = ""
          tr.Cells.Add(tc)

          tc = New TableCell
          tc.Width = Unit.Percentage(2)
          tc.HorizontalAlign = HorizontalAlign.Center
          tc.Text = ""
          tr.Cells.Add(tc)

          tc = New TableCell
          tc.Width = Unit.Percentage(6)
          tc.Text = ""
          tc.HorizontalAlign = HorizontalAlign.Right
          tr.Cells.Add(tc)

          Dim Descrizione As String = ""
          tc = New TableCell
          tc.HorizontalAlign = HorizontalAlign.Right
          tc.Width = Unit.Percentage(2)
          If RigaOrdine.Promozione > 0 AndAlso RigaOrdine.Omaggio Then
            Descrizione = ""
            If Language.ContainsKey("omaggiopromozione") Then Descrizione = Language("omaggiopromozione") Else Descrizione = "omaggiopromozione"
            Descrizione &= ": " & ObjCampagna.Descrizione
            Dim ctl As New HtmlGenericControl("div")
            ctl.Attributes.Add("class", "ButtonRegaloPromo")
            ctl.Attributes.Add("title", Descrizione)
            tc.Controls.Add(ctl)
          ElseIf RigaOrdine.Promozione > 0 Then
            Descrizione = ""
            If Language.ContainsKey("promozione") Then Descrizione = Language("promozione") Else Descrizione = "promozione"
            Descrizione &= ": " & ObjCampagna.Descrizione
            Dim ctl As New HtmlGenericControl("div")
            ctl.Attributes.Add("class", "ButtonPromo")
            ctl.Attributes.Add("title", Descrizione)
            tc.Controls.Add(ctl)
          ElseIf RigaOrdine.Omaggio Then
            Descrizione = ""
            If Language.ContainsKey("omaggio") Then Descrizione = Language("omaggio") Else Descrizione = "omaggio"
            Dim ctl As New HtmlGenericControl("div")
            ctl.Attributes.Add("class", "ButtonRegalo")
            ctl.Attributes.Add("title", Descrizione)
            tc.Controls.Add(ctl)
          End If
          tr.Cells.Add(tc)

          tc = New TableCell
          tc.Width = Unit.Percentage(6)
          tc.Text = RigaOrdine.Prezzo.ToString("N" & NumeroDecimaliValori)
          tc.HorizontalAlign = HorizontalAlign.Right
          tr.Cells.Add(tc)

          tc = New TableCell
          tc.Width = Unit.Percentage(6)
          lb = New Label
          ' Only positive values among the first three discounts are listed, joined by a plus
          ' sign; for example, 10 and 5 with zero decimals give "10+5". A zero or negative first
          ' discount is skipped, which can leave a leading plus.
          If RigaOrdine.Sconto1 > 0 Then lb.Text += RigaOrdine.Sconto1.ToString("N" & NumeroDecimaliSconti)
          If RigaOrdine.Sconto2 > 0 Then lb.Text += "+" & RigaOrdine.Sconto2.ToString("N" & NumeroDecimaliSconti)
          If RigaOrdine.Sconto3 > 0 Then lb.Text += "+" & RigaOrdine.Sconto3.ToString("N" & NumeroDecimaliSconti)
          tc.Controls.Add(lb)
          ' Any non-zero value among discounts four to nine or ScontoNC adds a ButtonPercentage
          ' button instead of listing those values.
          If RigaOrdine.Sconto4 <> 0 OrElse
             RigaOrdine.Sconto5 <> 0 OrElse
             RigaOrdine.Sconto6 <> 0 OrElse
             RigaOrdine.Sconto7 <> 0 OrElse
             RigaOrdine.Sconto8 <> 0 OrElse
             RigaOrdine.Sconto9 <> 0 OrElse
             RigaOrdine.ScontoNC <> 0 Then
            Dim Button As New System.Web.UI.HtmlControls.HtmlInputButton
            Button.Attributes.Add("class", "ButtonPercentage")
            tc.Controls.Add(Button)
          End If
          tc.HorizontalAlign = HorizontalAlign.Right
          tr.Cells.Add(tc)

          ' On these lines the total starts from the unit price alone, with no quantity.
          TotaleRiga = Decimal.Parse(RigaOrdine.Prezzo)

          ' Discounts cascade: each one applies to the amount left by the previous one. A price of
          ' 100 with 10 then 5 gives 90, then 85.5. A negative discount raises the amount, and
          ' ScontoNC never enters the total.
          If RigaOrdine.Sconto1 <> 0 Then TotaleRiga -= (TotaleRiga / 100) * RigaOrdine.Sconto1
          If RigaOrdine.Sconto2 <> 0 Then TotaleRiga -= (TotaleRiga / 100) * RigaOrdine.Sconto2
          If RigaOrdine.Sconto3 <> 0 Then TotaleRiga -= (TotaleRiga / 100) * RigaOrdine.Sconto3
          If RigaOrdine.Sconto4 <> 0 Then TotaleRiga -= (TotaleRiga / 100) * RigaOrdine.Sconto4
          If RigaOrdine.Sconto5 <> 0 Then TotaleRiga -= (TotaleRiga / 100) * RigaOrdine.Sconto5
          If RigaOrdine.Sconto6 <> 0 Then TotaleRiga -= (TotaleRiga / 100) * RigaOrdine.Sconto6
          If RigaOrdine.Sconto7 <> 0 Then TotaleRiga -= (TotaleRiga / 100) * RigaOrdine.Sconto7
          If RigaOrdine.Sconto8 <> 0 Then TotaleRiga -= (TotaleRiga / 100) * RigaOrdine.Sconto8
          If RigaOrdine.Sconto9 <> 0 Then TotaleRiga -= (TotaleRiga / 100) * RigaOrdine.Sconto9

          tc = New TableCell
          tc.Width = Unit.Percentage(6)
          ' The total cell is grey for gift lines, red when negative, grey when zero, and unstyled
          ' otherwise; the gift check comes first.
          If RigaOrdine.Omaggio Then tc.CssClass = "GrayCell" Else If TotaleRiga < 0 Then tc.CssClass = "RedCell" Else If TotaleRiga = 0 Then tc.CssClass = "GrayCell"
          tc.Text = TotaleRiga.ToString("N" & NumeroDecimaliTotali)
          tc.HorizontalAlign = HorizontalAlign.Right
          tr.Cells.Add(tc)

          tc = New TableCell
          tc.Width = Unit.Percentage(3)
          tc.HorizontalAlign = HorizontalAlign.Center
          ' When an exemption is active (Codice above zero), the line's VAT code is compared as
          ' text with the exemption's AssoggettamentoFiscale. A mismatch turns the cell red and
          ' adds the localized warning as tooltip.
          If EsenzioneInCorso.Codice > 0 Then
            If System.Convert.ToString(RigaOrdine.CodiceIva) <> EsenzioneInCorso.AssoggettamentoFiscale Then
              tc.CssClass = "RedCell"
              If Language.ContainsKey("nonrispettaesenzione") Then tc.ToolTip = Language("nonrispettaesenzione") Else tc.ToolTip = "nonrispettaesenzione"
            End If
          End If
          tc.Text = System.Convert.ToString(RigaOrdine.CodiceIva)
          tr.Cells.Add(tc)
        Else

          ' Standard lines: the requested delivery date is shown only when Utility.IsDate accepts
          ' it, so a blank or invalid value leaves the cell empty instead of throwing.
          tc = New TableCell
          tc.Width = Unit.Percentage(6)
          If Utility.IsDate(RigaOrdine.DataConsegnaRichiesta) Then
            tc.Text = Date.ParseExact(RigaOrdine.DataConsegnaRichiesta, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
          Else
            tc.Text = ""
          End If
          tr.Cells.Add(tc)

          tc = New TableCell
          tc.Width = Unit.Percentage(6)
          ' The weight is the residual quantity times a factor derived from the product's weight
          ' unit and weight. For example, 12 ordered minus 2 in set-up and 0 in delivery notes
          ' leaves 10; with a factor of 0.5 the cell shows 5 followed by KG.
          Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, RigaOrdine.Prodotto)
          Dim FattoreConversionePeso As Decimal = Utility.ConversionePesoProdotti(DBData, Prodotto.UnitaMisuraPeso, Prodotto.Peso)
          tc.Text = ((RigaOrdine.Quantita - RigaOrdine.QuantitaAllestimento - RigaOrdine.QuantitaBollettazione) * FattoreConversionePeso).ToString("N" & NumeroDecimaliQuantita) & " KG"
          tc.HorizontalAlign = HorizontalAlign.Right
          tr.Cells.Add(tc)

          tc = New TableCell
          tc.Width = Unit.Percentage(2)
          tc.HorizontalAlign = HorizontalAlign.Center
          tc.Text = RigaOrdine.UnitaMisura
          tr.Cells.Add(tc)

          tc = New TableCell
          tc.Width = Unit.Percentage(6)
          ' The quantity column shows the same residual, not the ordered quantity.
          tc.Text = (RigaOrdine.Quantita - RigaOrdine.QuantitaAllestimento - RigaOrdine.QuantitaBollettazione).ToString("N" & NumeroDecimaliQuantita)
          tc.HorizontalAlign = HorizontalAlign.Right
          tr.Cells.Add(tc)

          Dim Descrizione As String = ""
          tc = New TableCell
          tc.HorizontalAlign = HorizontalAlign.Right
          tc.Width = Unit.Percentage(2)
          If RigaOrdine.Promozione > 0 AndAlso RigaOrdine.Omaggio Then
            Descrizione = ""
            If Language.ContainsKey("omaggiopromozione") Then Descrizione = Language("omaggiopromozione") Else Descrizione = "omaggiopromozione"
            Descrizione &= ": " & ObjCampagna.Descrizione
            Dim ctl As New HtmlGenericControl("div")
            ctl.Attributes.Add("class", "ButtonRegaloPromo")
            ctl.Attributes.Add("title", Descrizione)
            tc.Controls.Add(ctl)
          ElseIf RigaOrdine.Promozione > 0 Then
            Descrizione = ""
            If Language.ContainsKey("promozione") Then Descrizione = Language("promozione") Else Descrizione = "promozione"
            Descrizione &= ": " & ObjCampagna.Descrizione
            Dim ctl As New HtmlGenericControl("div")
            ctl.Attributes.Add("class", "ButtonPromo")
            ctl.Attributes.Add("title", Descrizione)
            tc.Controls.Add(ctl)
          ElseIf RigaOrdine.Omaggio Then
            Descrizione = ""
            If Language.ContainsKey("omaggio") Then Descrizione = Language("omaggio") Else Descrizione = "omaggio"
            Dim ctl As New HtmlGenericControl("div")
            ctl.Attributes.Add("class", "ButtonRegalo")
            ctl.Attributes.Add("title", Descrizione)
            tc.Controls.Add(ctl)
          End If
          tr.Cells.Add(tc)

          tc = New TableCell
          tc.Width = Unit.Percentage(6)
          tc.Text = RigaOrdine.Prezzo.ToString("N" & NumeroDecimaliValori)
          tc.HorizontalAlign = HorizontalAlign.Right
          tr.Cells.Add(tc)

          tc = New TableCell
          tc.Width = Unit.Percentage(6)
          lb = New Label
          If RigaOrdine.Sconto1 > 0 Then lb.Text += RigaOrdine.Sconto1.ToString("N" & NumeroDecimaliSconti)
          If RigaOrdine.Sconto2 > 0 Then lb.Text += "+" & RigaOrdine.Sconto2.ToString("N" & NumeroDecimaliSconti)
          If RigaOrdine.Sconto3 > 0 Then lb.Text += "+" & RigaOrdine.Sconto3.ToString("N" & NumeroDecimaliSconti)
          tc.Controls.Add(lb)
          If RigaOrdine.Sconto4 <> 0 OrElse
             RigaOrdine.Sconto5 <> 0 OrElse
             RigaOrdine.Sconto6 <> 0 OrElse
             RigaOrdine.Sconto7 <> 0 OrElse
             RigaOrdine.Sconto8 <> 0 OrElse
             RigaOrdine.Sconto9 <> 0 OrElse
             RigaOrdine.ScontoNC <> 0 Then
            Dim Button As New System.Web.UI.HtmlControls.HtmlInputButton
            Button.Attributes.Add("class", "ButtonPercentage")
            tc.Controls.Add(Button)
          End If
          tc.HorizontalAlign = HorizontalAlign.Right
          tr.Cells.Add(tc)

          ' Unlike the displayed residual, the total uses the full ordered quantity: 4 at 25 gives
          ' 100, and a 10 percent first discount brings it to 90.
          TotaleRiga = Decimal.Parse(RigaOrdine.Quantita * RigaOrdine.Prezzo)

          If RigaOrdine.Sconto1 <> 0 Then TotaleRiga -= (TotaleRiga / 100) * RigaOrdine.Sconto1
          If RigaOrdine.Sconto2 <> 0 Then TotaleRiga -= (TotaleRiga / 100) * RigaOrdine.Sconto2
          If RigaOrdine.Sconto3 <> 0 Then TotaleRiga -= (TotaleRiga / 100) * RigaOrdine.Sconto3
          If RigaOrdine.Sconto4 <> 0 Then TotaleRiga -= (TotaleRiga / 100) * RigaOrdine.Sconto4
          If RigaOrdine.Sconto5 <> 0 Then TotaleRiga -= (TotaleRiga / 100) * RigaOrdine.Sconto5
          If RigaOrdine.Sconto6 <> 0 Then TotaleRiga -= (TotaleRiga / 100) * RigaOrdine.Sconto6
          If RigaOrdine.Sconto7 <> 0 Then TotaleRiga -= (TotaleRiga / 100) * RigaOrdine.Sconto7
          If RigaOrdine.Sconto8 <> 0 Then TotaleRiga -= (TotaleRiga / 100) * RigaOrdine.Sconto8
          If RigaOrdine.Sconto9 <> 0 Then TotaleRiga -= (TotaleRiga / 100) * RigaOrdine.Sconto9

          tc = New TableCell
          tc.Width = Unit.Percentage(6)
          ' The same colour rule as the price-only branch applies here.
          If RigaOrdine.Omaggio Then tc.CssClass = "GrayCell" Else If TotaleRiga < 0 Then tc.CssClass = "RedCell" Else If TotaleRiga = 0 Then tc.CssClass = "GrayCell"
          tc.Text = TotaleRiga.ToString("N" & NumeroDecimaliTotali)
          tc.HorizontalAlign = HorizontalAlign.Right
          tr.Cells.Add(tc)

          tc = New TableCell
          tc.Width = Unit.Percentage(3)
          tc.HorizontalAlign = HorizontalAlign.Center
          ' The exemption check matches the one in the comment-line branch.
          If EsenzioneInCorso.Codice > 0 Then
            If System.Convert.ToString(RigaOrdine.CodiceIva) <> EsenzioneInCorso.AssoggettamentoFiscale Then
              tc.CssClass = "RedCell"
              If Language.ContainsKey("nonrispettaesenzione") Then tc.ToolTip = Language("nonrispettaesenzione") Else tc.ToolTip = "nonrispettaesenzione"
            End If
          End If
          tc.Text = System.Convert.ToString(RigaOrdine.CodiceIva)
          tr.Cells.Add(tc)
        End If

      End If

      ' The last cell is common to every line type: a lone space when ProporzionaValoreSuFatt
      ' converts to true, otherwise the menu built by
      ' StampaTabellaRighe_Dati_RigaOrdine_CascadeMenu.
      tc = New TableCell
      tc.Width = Unit.Percentage(2)
      tc.HorizontalAlign = HorizontalAlign.Center
      If Convert.ToBoolean(RigaOrdine.ProporzionaValoreSuFatt) Then
        tc.Text = " "
      Else
        StampaTabellaRighe_Dati_RigaOrdine_CascadeMenu(tc, RigaOrdine)
      End If
      tr.Cells.Add(tc)

      ' The row reaches the table only once all cells are built, so an exception anywhere above
      ' leaves the table unchanged.
      Table.Rows.Add(tr)
    Catch ex As Exception
      ' Errors are logged with the current user and not rethrown; the caller carries on with the
      ' next line.
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub


End Class
