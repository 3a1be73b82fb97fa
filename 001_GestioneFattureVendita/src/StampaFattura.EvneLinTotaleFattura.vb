' Draws the closing row of a sale invoice's PDF table as four cells: a VAT summary by rate, a grid
' of up to nine due dates, a total label and the total value. The VAT loop runs first and builds
' TotaleIva, which the payment-terms calculation and the grand total both read later, so its
' position in the method matters. For a saved invoice the due dates come from at most one of three
' sources, tried in turn: instalments saved on the invoice, the collections maturity schedule, or
' instalments computed from the payment terms after subtracting amounts already recorded in
' dt_fatven_acco. All lookups use the ODBC connection passed in. Any exception is logged rather
' than raised, so the caller may receive a row with fewer than four cells.
Imports PWKernel.FunzioniDocumenti
Imports System.Globalization
Imports Siberix.Report
Imports Siberix.Graphics
Imports System.Math
Imports PWKernel.FunzioniLibere
Imports PWKernel.FunzioniFatturaria
Imports PWKernel.FunzioniPianoScadenze
Imports PWKernel.FunzioniPuntiVendita
Imports PWKernel.FunzioniListini
Imports PWKernel.FunzioniPromemoria
Imports PWKernel.FunzioniAnagrafica
Imports System.Enum
Imports PWKernel.FunzioniOfferte
Imports PWKernel.FunzioniBackGround
Imports PWKernel.FunzioniJobServer
Imports PWKernel.FunzioniOspiti
Imports PWKernel.FunzioniContiGenerici
Imports PWKernel.FunzioniElementi
Imports System.Xml.Serialization
Imports PWKernel.FunzioniFattureVendita

Partial Public Class StampaFattura

#Region "Generazione del documento"

#Region "Elementi specifici - RenvoMex"

#Region "Generazione del documento"

#Region "Tabella footer - TotaleFattura"

  ''' <summary>
  ''' Builds the footer row of the invoice: a VAT summary per rate, up to nine payment due dates,
  ''' and the grand total. ElencoImponibili must map VAT codes (an_assogiva CODICE) to taxable
  ''' amounts convertible to Decimal. If it is Nothing, no VAT rows are drawn and the VAT total
  ''' stays 0 for everything below. Any exception is only logged, and whatever cells were already
  ''' added stay in Table.
  ''' </summary>
  Private Sub EvneLin_GeneraDocumentoPDF_TabellaFooter_TotaleFattura(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Collections.Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
    ' One Try covers the whole footer, and cells are added to Table as they are built. A failure
    ' therefore leaves the row short of cells. For example, if a VAT rate lookup throws, the row
    ' holds only the first cell with a partial VAT table, and neither the due dates nor the total
    ' appear.
    Try
      ' StyleBig is used only for the label of the grand total, and StyleNormal only for its
      ' value. The cells of both nested tables use the two smaller styles declared below.
      Dim StyleBig As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
      Dim StyleNormal As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
      ' The 4-point style is used for the column headings, and the 6-point style below is used for
      ' the data lines.
      Dim StyleMicro As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)
      Dim StyleNano As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)

      ' NewRow is the single footer row added to the caller's Table. NewCell is reused for each of
      ' its four outer cells, while NewCellScadenze is reused for every cell of both nested
      ' tables, so each assignment replaces the previous reference.
      Dim NewRow As Siberix.Report.Table.IRow
      Dim NewCell, NewCellScadenze, NewCellScadenzeIntestazione As Siberix.Report.Table.ICell
      ' NewText is reassigned for every cell, and each AddText starts a new text block in that
      ' cell. That is why alignment and style are set again right after every AddText call.
      Dim NewText As Siberix.Report.Text.IText

      ' The footer row's cell widths are relative: 30 for VAT, 45 for due dates, 10 for the total
      ' label and 15 for the total value, adding up to 100.
      NewRow = Table.AddRow
      ' The footer row height is fixed at 40, whatever the number of VAT rates or due dates.
      NewRow.Height = New Siberix.Report.FixedHeight(40)

      ' First outer cell, holding the VAT summary. It draws top and left borders, as do the second
      ' and third cells. Only the fourth draws a right border, and no outer cell draws a bottom
      ' border.
      NewCell = NewRow.AddCell
      NewCell.Width = New Siberix.Report.RelativeWidth(30)
      NewCell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
      NewCell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
      ' A padding of 1 on both axes is used by the two grid cells and by every nested cell. The
      ' two total cells use 3 instead.
      NewCell.Paddings.Vertical = 1
      NewCell.Paddings.Horizontal = 1
      ' Bottom alignment keeps the nested VAT table at the foot of the fixed-height cell when
      ' there are only a few rates.
      NewCell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

      '---Nuova tabella per il riepilogo IVA
      Dim TableScadenze As Siberix.Report.Table.ITable
      ' The VAT summary is a table nested inside the first cell, with columns weighted 34/33/33
      ' for code, taxable amount and tax.
      TableScadenze = NewCell.AddTable

      'riga di intestazione
      Dim NewRowScadenza As Siberix.Report.Table.IRow
      ' Header row of the VAT table. Its three cells label the columns that the loop below fills
      ' with code and description, taxable amount and tax.
      NewRowScadenza = TableScadenze.AddRow
      NewCellScadenze = NewRowScadenza.AddCell
      NewCellScadenze.Paddings.Vertical = 1
      NewCellScadenze.Paddings.Horizontal = 1
      NewCellScadenze.Width = New Siberix.Report.RelativeWidth(34)

      NewText = NewCellScadenze.AddText
      NewText.Alignment.Horizontal = Siberix.Report.Alignment.Center
      NewText.Style = StyleMicro
      NewText.AddContent("IVA")

      NewCellScadenze = NewRowScadenza.AddCell
      NewCellScadenze.Paddings.Vertical = 1
      NewCellScadenze.Paddings.Horizontal = 1
      NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

      NewText = NewCellScadenze.AddText
      ' The IMPONIBILE heading is left-aligned, while the values beneath it are right-aligned. The
      ' other two headings are centred.
      NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
      NewText.Style = StyleMicro
      NewText.AddContent("IMPONIBILE")

      NewCellScadenze = NewRowScadenza.AddCell
      NewCellScadenze.Paddings.Vertical = 1
      NewCellScadenze.Paddings.Horizontal = 1
      NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

      NewText = NewCellScadenze.AddText
      NewText.Alignment.Horizontal = Siberix.Report.Alignment.Center
      NewText.Style = StyleMicro
      NewText.AddContent("IMPOSTA")

      ' This holds the sum of the per-rate taxes, each rounded on its own. It is read later by the
      ' payment-terms calculation and by the grand total. The VAT loop must therefore run before
      ' both of them, or they would see 0.
      Dim TotaleIva As Decimal = 0

      'righe con gli imponibili per aliquota
      If ElencoImponibili IsNot Nothing Then
        ' Each entry is a DictionaryEntry reached by late binding (.key and .value), which needs
        ' Option Strict Off. Rows follow the Hashtable's enumeration order, which is not sorted by
        ' code or rate.
        For Each Imponibile As Object In ElencoImponibili
          ' Adds one row per Hashtable entry. An empty Hashtable leaves only the header row, and
          ' TotaleIva stays 0, exactly as when ElencoImponibili is Nothing.
          NewRowScadenza = TableScadenze.AddRow
          NewCellScadenze = NewRowScadenza.AddCell
          NewCellScadenze.Paddings.Vertical = 1
          NewCellScadenze.Paddings.Horizontal = 1
          NewCellScadenze.Width = New Siberix.Report.RelativeWidth(34)

          NewText = NewCellScadenze.AddText
          NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
          NewText.Style = StyleNano

          ' Appending "" turns a Nothing lookup result into an empty string, so Trim and the
          ' comparison never see Nothing.
          Dim DescrizioneAggiuntiva As String = Utility.GetCodeValue(DBData, "an_assogiva", Imponibile.key.ToString(), "CODICE", "DESCRIZIONEAGGIUNTIVA", True, Nothing, "", -1) & ""
          ' Because of Trim, a description made only of spaces counts as empty and takes the
          ' single-line form below.
          If Trim(DescrizioneAggiuntiva) <> "" Then
            ' When an additional description exists, rich content is used so that <br> puts the
            ' main description on a second line.
            NewText.AddRichContent(Imponibile.key.ToString() & " - " & DescrizioneAggiuntiva & "<br>" & Utility.GetCodeValue(DBData, "an_assogiva", Imponibile.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString())
          Else
            ' Plain content is used here, so the line reads code, a spaced dash, then the main
            ' description. This lookup's result must not be Nothing, because ToString on Nothing
            ' throws and the outer handler would end the footer at this cell.
            NewText.AddContent(Imponibile.key.ToString() & " - " & Utility.GetCodeValue(DBData, "an_assogiva", Imponibile.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString())
          End If

          ' CDec converts the late-bound value from whatever numeric type the caller stored. A
          ' value that cannot be converted throws, and the rest of the footer is skipped.
          Dim ValoreImponibile As Decimal = CDec(Imponibile.value)
          ' ALIQUOTA is read as a percentage, so 22 means 22% in the formula below.
          Dim Aliquota As Decimal = CDec(Utility.GetCodeValue(DBData, "an_assogiva", Imponibile.key, "CODICE", "ALIQUOTA", True, Nothing, "", -1))
          ' The tax is rounded to cents per rate, with midpoints going away from zero. For
          ' example, 123.45 at 22 gives 27.159, which becomes 27.16. A taxable 12.25 at 10 gives
          ' 1.225, which becomes 1.23, not 1.22.
          Dim Imposta As Decimal = Math.Round(ValoreImponibile / 100 * Aliquota, 2, MidpointRounding.AwayFromZero)
          ' Tax is rounded before it is summed, so TotaleIva can differ by cents from rounding the
          ' tax once on the whole invoice. Two rates each giving 1.225 become 1.23 each and add up
          ' to 2.46, while their unrounded sum 2.45 would print 2.45.
          TotaleIva = TotaleIva + Imposta

          ' Second cell: the taxable amount exactly as received, with no rounding here. Any
          ' rounding of extra decimals happens only in the display format below.
          NewCellScadenze = NewRowScadenza.AddCell
          NewCellScadenze.Paddings.Vertical = 1
          NewCellScadenze.Paddings.Horizontal = 1
          NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

          NewText = NewCellScadenze.AddText
          NewText.Alignment.Horizontal = Siberix.Report.Alignment.Right
          ' Right alignment with the same number of decimals in every row keeps the decimal
          ' separators lined up down the column.
          NewText.Style = StyleNano
          ' "N" uses the current culture's group and decimal separators and its default number of
          ' decimal digits.
          NewText.AddContent(ValoreImponibile.ToString("N"))

          ' Third cell: the rounded tax, the same figure added to TotaleIva. The column therefore
          ' adds up to the VAT used in the payment terms and the grand total.
          NewCellScadenze = NewRowScadenza.AddCell
          NewCellScadenze.Paddings.Vertical = 1
          NewCellScadenze.Paddings.Horizontal = 1
          NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

          NewText = NewCellScadenze.AddText
          NewText.Alignment.Horizontal = Siberix.Report.Alignment.Right
          NewText.Style = StyleNano
          ' The tax uses the same "N" format as the taxable amount, so both columns show the same
          ' number of decimals.
          NewText.AddContent(Imposta.ToString("N"))
        Next
      End If

      ' The second cell holds the due-date grid under its own nested table.
      NewCell = NewRow.AddCell
      ' The due-date cell takes 45 of the 100 relative units. Like the VAT cell it is
      ' bottom-aligned, so the two nested tables sit at the foot of the row.
      NewCell.Width = New Siberix.Report.RelativeWidth(45)
      NewCell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
      NewCell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
      NewCell.Paddings.Vertical = 1
      NewCell.Paddings.Horizontal = 1
      NewCell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

      '---Nuova tabella per le scadenze
      TableScadenze = NewCell.AddTable

      'riga di intestazione
      NewRowScadenza = TableScadenze.AddRow
      ' The header row has a single full-width cell, while data rows have three cells.
      NewCellScadenzeIntestazione = NewRowScadenza.AddCell
      NewCellScadenzeIntestazione.Paddings.Vertical = 1
      NewCellScadenzeIntestazione.Paddings.Horizontal = 1
      NewCellScadenzeIntestazione.Width = New Siberix.Report.RelativeWidth(100)

      NewText = NewCellScadenzeIntestazione.AddText
      NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
      NewText.Style = StyleMicro
      ' The SCADENZE heading is added whatever follows, so it appears even for unsaved invoices
      ' and even when no source yields any date.
      NewText.AddContent("SCADENZE")

      ' ModalitaPagamento is built from the session's Login before the key check. Only the third
      ' source branch uses it, to compute instalments from the payment terms.
      Dim ModalitaPagamento As New PWKernel.FunzioniModalitaPagamento(Login)
      Dim Prima As Integer = 1

      ' Due dates are looked up only for an invoice that has a key, since all three sources are
      ' queried or computed from a saved invoice.
      If TestataFattura.Chiave > 0 Then

        'mi recupero il valore totale del pagamento tramite il conto
        Dim ApplCommand As Odbc.OdbcCommand = Nothing
        Dim SelectString As String
        Dim SqlValue As Object

        ' Sums everything already recorded against this invoice in dt_fatven_acco. ODBC binds "?"
        ' by position, so the parameter name is only a label, and the order of AddWithValue calls
        ' is what counts.
        SelectString = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA=?"

        ' ApplCommand is created before the inner Try, so the Finally below always has an object
        ' to dispose, even when the query throws.
        ApplCommand = New Odbc.OdbcCommand(SelectString, DBData)
        Try
          ' The key is passed as text.
          ApplCommand.Parameters.AddWithValue("CHIAVEFATTURA", CStr(TestataFattura.Chiave))

          ' ExecuteScalar returns the single aggregate cell. If the query fails, Finally still
          ' disposes the command and the exception reaches the outer handler, so no due dates or
          ' total cells are drawn.
          SqlValue = ApplCommand.ExecuteScalar
        Finally
          ApplCommand.Dispose()
        End Try

        ' TotaleRate is used only by the third source, to reduce the amount passed to the
        ' payment-terms calculation. The printed grand total does not subtract it.
        Dim TotaleRate As Decimal = 0
        ' SUM over no rows returns NULL, which arrives as DBNull. Leaving TotaleRate at 0 here
        ' means nothing is deducted.
        If SqlValue Is System.DBNull.Value Then
        Else
          ' CDec converts whatever numeric type the driver returns for SUM(VALORE).
          TotaleRate = CDec(SqlValue)
        End If


        ' The Scadenziario object and its query run for every saved invoice, before it is known
        ' which source the branch below will choose.
        Dim Scadenziario As New PWKernel.FunzioniScadenziari(Login)
        Dim Scadenze As ArrayList
        ' The maturity schedule is read for collections (Incassi) on every saved invoice. It is
        ' printed only when no saved instalments exist.
        Scadenze = Scadenziario.PrelevaScadenzeFattura(DBData, Nothing, TestataFattura.Chiave, PWKernel.FunzioniScadenziari.TipoScadenziario.Incassi)

        Dim ListaScadenze As ArrayList
        ' Both lookups run before the choice below. A failure in either one therefore stops the
        ' footer, even when the other source would have supplied the dates.
        ListaScadenze = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)


        ' Due dates come from one source only, in this order of priority. First the instalments
        ' saved on the invoice, then the maturity schedule, and only when both are empty they are
        ' computed from the payment terms.
        If ListaScadenze IsNot Nothing AndAlso ListaScadenze.Count > 0 Then

          ' Each source has its own element type, so each branch declares its own ScadenzaCorrente
          ' and converts with CType. An element of any other type would throw
          ' InvalidCastException.
          Dim ScadenzaCorrente As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita


          'prima riga delle scadenze

          If ListaScadenze.Count >= 1 Then

            ' The nine slots form a 3x3 grid filled column by column. Row one shows items 0, 3 and
            ' 6, row two shows 1, 4 and 7, and row three shows 2, 5 and 8, so the dates read top
            ' to bottom, then left to right. Items after the ninth are never printed.
            NewRowScadenza = TableScadenze.AddRow
            NewCellScadenze = NewRowScadenza.AddCell
            NewCellScadenze.Paddings.Vertical = 1
            NewCellScadenze.Paddings.Horizontal = 1
            ' Row one's cells are weighted 34 each and the later rows' cells 33 each. Since all
            ' cells in a row share one weight, each row is split into equal thirds.
            NewCellScadenze.Width = New Siberix.Report.RelativeWidth(34)

            NewText = NewCellScadenze.AddText
            NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
            NewText.Style = StyleNano

            ' Index 0 is simply the first element in the order RecuperaListaScadenzeFattura
            ' returned. No sorting by date happens here.
            ScadenzaCorrente = CType(ListaScadenze(0), PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita)
            ' Saved instalments may be stored with a negative sign. They are printed as the
            ' absolute amount, so -150 shows as 150.
            If ScadenzaCorrente.Importo < 0 Then
              ' DataScadenza must be an eight-digit yyyyMMdd string, or ParseExact throws and the
              ' rest of the footer is skipped. In the output pattern, "/" is replaced by the
              ' current culture's date separator.
              NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (-ScadenzaCorrente.Importo).ToString("N"))
            Else
              ' Amounts of zero or above are printed as stored. Three spaces separate the date
              ' from the amount within one text block.
              NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaCorrente.Importo.ToString("N"))
            End If


            ' The second column of row one needs at least four items, since it shows index 3.
            If ListaScadenze.Count >= 4 Then

              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(34)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano

              ' The Count test around each access keeps the ArrayList index in range. Without it,
              ' a list of two items would throw ArgumentOutOfRangeException at index 3.
              ScadenzaCorrente = CType(ListaScadenze(3), PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita)
              If ScadenzaCorrente.Importo < 0 Then
                NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (-ScadenzaCorrente.Importo).ToString("N"))
              Else
                NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaCorrente.Importo.ToString("N"))
              End If

            Else
              ' A blank cell keeps three cells in every row, so the columns of the grid stay
              ' aligned when fewer than nine dates exist.
              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(34)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano
              NewText.AddContent(" ")
            End If


            ' The third column of row one needs at least seven items, since it shows index 6.
            If ListaScadenze.Count >= 7 Then

              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(34)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano

              ' Index 6 is the seventh item, at the top of the third column.
              ScadenzaCorrente = CType(ListaScadenze(6), PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita)
              If ScadenzaCorrente.Importo < 0 Then
                NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (-ScadenzaCorrente.Importo).ToString("N"))
              Else
                NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaCorrente.Importo.ToString("N"))
              End If

            Else
              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(34)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano
              NewText.AddContent(" ")
            End If

          End If


          'seconda riga
          If ListaScadenze.Count >= 2 Then

            ' Row two exists only from two items on and shows indexes 1, 4 and 7.
            NewRowScadenza = TableScadenze.AddRow
            NewCellScadenze = NewRowScadenza.AddCell
            NewCellScadenze.Paddings.Vertical = 1
            NewCellScadenze.Paddings.Horizontal = 1
            NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

            NewText = NewCellScadenze.AddText
            NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
            NewText.Style = StyleNano

            ' Index 1 is the second item, the first cell of row two.
            ScadenzaCorrente = CType(ListaScadenze(1), PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita)
            If ScadenzaCorrente.Importo < 0 Then
              NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (-ScadenzaCorrente.Importo).ToString("N"))
            Else
              NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaCorrente.Importo.ToString("N"))
            End If


            ' With exactly five items this test passes and the next one (eight or more) fails. Row
            ' two then reads index 1, index 4, then a blank cell.
            If ListaScadenze.Count >= 5 Then

              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano

              ScadenzaCorrente = CType(ListaScadenze(4), PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita)
              If ScadenzaCorrente.Importo < 0 Then
                NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (-ScadenzaCorrente.Importo).ToString("N"))
              Else
                NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaCorrente.Importo.ToString("N"))
              End If

            Else
              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano
              NewText.AddContent(" ")
            End If


            ' Index 7 needs eight items. With seven, row two ends in a blank cell, while row one's
            ' third cell still shows index 6.
            If ListaScadenze.Count >= 8 Then

              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano

              ScadenzaCorrente = CType(ListaScadenze(7), PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita)
              If ScadenzaCorrente.Importo < 0 Then
                NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (-ScadenzaCorrente.Importo).ToString("N"))
              Else
                NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaCorrente.Importo.ToString("N"))
              End If

            Else
              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano
              NewText.AddContent(" ")
            End If
          End If


          'terza riga
          If ListaScadenze.Count >= 3 Then

            ' Row three exists only from three items on and shows indexes 2, 5 and 8.
            NewRowScadenza = TableScadenze.AddRow
            ' With exactly three items, each of the three rows shows one date in its first cell
            ' and two blanks, so the dates run straight down the first column.
            NewCellScadenze = NewRowScadenza.AddCell
            NewCellScadenze.Paddings.Vertical = 1
            NewCellScadenze.Paddings.Horizontal = 1
            NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

            NewText = NewCellScadenze.AddText
            NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
            NewText.Style = StyleNano

            ScadenzaCorrente = CType(ListaScadenze(2), PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita)
            If ScadenzaCorrente.Importo < 0 Then
              NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (-ScadenzaCorrente.Importo).ToString("N"))
            Else
              NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaCorrente.Importo.ToString("N"))
            End If


            ' Index 5 is the bottom of the middle column.
            If ListaScadenze.Count >= 6 Then

              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano

              ScadenzaCorrente = CType(ListaScadenze(5), PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita)
              If ScadenzaCorrente.Importo < 0 Then
                NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (-ScadenzaCorrente.Importo).ToString("N"))
              Else
                NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaCorrente.Importo.ToString("N"))
              End If

            Else
              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano
              NewText.AddContent(" ")
            End If


            ' Index 8 is the bottom of the third column, the last of the nine slots.
            If ListaScadenze.Count >= 9 Then

              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano

              ScadenzaCorrente = CType(ListaScadenze(8), PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita)
              If ScadenzaCorrente.Importo < 0 Then
                NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (-ScadenzaCorrente.Importo).ToString("N"))
              Else
                NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaCorrente.Importo.ToString("N"))
              End If

            Else
              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano
              NewText.AddContent(" ")
            End If
          End If

        ElseIf Scadenze IsNot Nothing AndAlso Scadenze.Count <> 0 Then
          ' Here the elements are PWKernel.FunzioniScadenziari.Scadenza items as returned by
          ' PrelevaScadenzeFattura.
          Dim ScadenzaCorrente As PWKernel.FunzioniScadenziari.Scadenza


          ' The same 3x3 column-by-column layout as for saved instalments, here using
          ' maturity-schedule entries.
          If Scadenze.Count >= 1 Then

            ' This branch runs only when no saved instalments exist, so these dates come from the
            ' Incassi maturity schedule fetched above.
            NewRowScadenza = TableScadenze.AddRow
            NewCellScadenze = NewRowScadenza.AddCell
            NewCellScadenze.Paddings.Vertical = 1
            NewCellScadenze.Paddings.Horizontal = 1
            NewCellScadenze.Width = New Siberix.Report.RelativeWidth(34)

            NewText = NewCellScadenze.AddText
            NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
            NewText.Style = StyleNano
            ScadenzaCorrente = CType(Scadenze(0), PWKernel.FunzioniScadenziari.Scadenza)
            ' Unlike saved instalments, maturity-schedule amounts are printed with their sign as
            ' stored.
            NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaCorrente.Importo.ToString("N"))

            If Scadenze.Count >= 4 Then

              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(34)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano

              ScadenzaCorrente = CType(Scadenze(3), PWKernel.FunzioniScadenziari.Scadenza)

              ' Index 3, the top of the middle column, as in the saved-instalment grid.
              NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaCorrente.Importo.ToString("N"))
            Else
              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(34)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano
              NewText.AddContent(" ")
            End If

            ' Seven or more schedule entries are needed to fill the top of the third column. With
            ' fewer, a blank cell keeps the row at three cells.
            If Scadenze.Count >= 7 Then

              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(34)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano

              ScadenzaCorrente = CType(Scadenze(6), PWKernel.FunzioniScadenziari.Scadenza)

              NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaCorrente.Importo.ToString("N"))
            Else
              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(34)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano
              NewText.AddContent(" ")
            End If
          End If


          ' Row two of the maturity-schedule grid shows indexes 1, 4 and 7.
          If Scadenze.Count >= 2 Then

            ' From row two on the weights drop to 33, as in the other grids.
            NewRowScadenza = TableScadenze.AddRow
            NewCellScadenze = NewRowScadenza.AddCell
            NewCellScadenze.Paddings.Vertical = 1
            NewCellScadenze.Paddings.Horizontal = 1
            NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

            NewText = NewCellScadenze.AddText
            NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
            NewText.Style = StyleNano
            ScadenzaCorrente = CType(Scadenze(1), PWKernel.FunzioniScadenziari.Scadenza)
            ' As for every entry here, DataScadenza must parse as yyyyMMdd, or the outer handler
            ' ends the footer at this cell.
            NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaCorrente.Importo.ToString("N"))

            If Scadenze.Count >= 5 Then

              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano

              ScadenzaCorrente = CType(Scadenze(4), PWKernel.FunzioniScadenziari.Scadenza)

              NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaCorrente.Importo.ToString("N"))
            Else
              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano
              NewText.AddContent(" ")
            End If
            ' With eight schedule entries, row two is fully filled (indexes 1, 4, 7), while row
            ' three ends in a blank because index 8 needs nine entries.
            If Scadenze.Count >= 8 Then

              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano

              ScadenzaCorrente = CType(Scadenze(7), PWKernel.FunzioniScadenziari.Scadenza)

              NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaCorrente.Importo.ToString("N"))
            Else
              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano
              NewText.AddContent(" ")
            End If
          End If


          ' Row three of the maturity-schedule grid shows indexes 2, 5 and 8.
          If Scadenze.Count >= 3 Then

            NewRowScadenza = TableScadenze.AddRow
            NewCellScadenze = NewRowScadenza.AddCell
            NewCellScadenze.Paddings.Vertical = 1
            NewCellScadenze.Paddings.Horizontal = 1
            NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

            NewText = NewCellScadenze.AddText
            NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
            NewText.Style = StyleNano
            ScadenzaCorrente = CType(Scadenze(2), PWKernel.FunzioniScadenziari.Scadenza)
            ' Row three's first cell shows index 2, the third entry of the schedule.
            NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaCorrente.Importo.ToString("N"))

            If Scadenze.Count >= 6 Then

              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano

              ScadenzaCorrente = CType(Scadenze(5), PWKernel.FunzioniScadenziari.Scadenza)

              NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaCorrente.Importo.ToString("N"))
            Else
              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano
              NewText.AddContent(" ")
            End If
            ' Nine or more entries fill the final slot at index 8.
            If Scadenze.Count >= 9 Then

              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano

              ScadenzaCorrente = CType(Scadenze(8), PWKernel.FunzioniScadenziari.Scadenza)

              NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaCorrente.Importo.ToString("N"))
            Else
              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano
              NewText.AddContent(" ")
            End If

          End If

        Else
          ' Only the part not yet covered by dt_fatven_acco is split into due dates. For example,
          ' with Totale 1000 and 200 recorded, 1000 - 200 = 800 is passed, along with the VAT
          ' total from the summary above.
          Scadenze = ModalitaPagamento.CalcoloScadenze(TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - TotaleRate, TotaleIva, Intestatario.AttributiFinanziari, 0, 0)


          ' If the payment terms yield no dates, the SCADENZE header is left with no rows under
          ' it.
          If Scadenze IsNot Nothing AndAlso Scadenze.Count > 0 Then
            ' The Scadenze variable now holds the third element type,
            ' FunzioniModalitaPagamento.Scadenza, and the earlier maturity-schedule result is no
            ' longer referenced. In the call above only the amount is reduced by TotaleRate, and
            ' TotaleIva is passed in full.
            Dim ScadenzaCorrente As PWKernel.FunzioniModalitaPagamento.Scadenza


            'prima riga delle scadenze

            If Scadenze.Count >= 1 Then

              ' The same 3x3 layout again, using the computed instalments.
              NewRowScadenza = TableScadenze.AddRow
              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(34)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano
              ScadenzaCorrente = CType(Scadenze(0), PWKernel.FunzioniModalitaPagamento.Scadenza)
              ' A computed instalment shows its share of the amount plus its share of VAT as a
              ' single figure.
              NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaCorrente.ValoreRata + ScadenzaCorrente.ValoreIva).ToString("N"))

              ' For example, three computed instalments with ValoreRata 300 and ValoreIva 66 each
              ' show their date and 366 in "N" format, filling only the first column of three
              ' rows.
              If Scadenze.Count >= 4 Then

                NewCellScadenze = NewRowScadenza.AddCell
                NewCellScadenze.Paddings.Vertical = 1
                NewCellScadenze.Paddings.Horizontal = 1
                NewCellScadenze.Width = New Siberix.Report.RelativeWidth(34)

                NewText = NewCellScadenze.AddText
                NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                NewText.Style = StyleNano

                ScadenzaCorrente = CType(Scadenze(3), PWKernel.FunzioniModalitaPagamento.Scadenza)

                NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaCorrente.ValoreRata + ScadenzaCorrente.ValoreIva).ToString("N"))
              Else
                NewCellScadenze = NewRowScadenza.AddCell
                NewCellScadenze.Paddings.Vertical = 1
                NewCellScadenze.Paddings.Horizontal = 1
                NewCellScadenze.Width = New Siberix.Report.RelativeWidth(34)

                NewText = NewCellScadenze.AddText
                NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                NewText.Style = StyleNano
                NewText.AddContent(" ")
              End If

              ' Index 6 needs seven computed instalments. With fewer, the top of the third column
              ' is a blank cell.
              If Scadenze.Count >= 7 Then

                NewCellScadenze = NewRowScadenza.AddCell
                NewCellScadenze.Paddings.Vertical = 1
                NewCellScadenze.Paddings.Horizontal = 1
                NewCellScadenze.Width = New Siberix.Report.RelativeWidth(34)

                NewText = NewCellScadenze.AddText
                NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                NewText.Style = StyleNano

                ScadenzaCorrente = CType(Scadenze(6), PWKernel.FunzioniModalitaPagamento.Scadenza)

                NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaCorrente.ValoreRata + ScadenzaCorrente.ValoreIva).ToString("N"))
              Else
                NewCellScadenze = NewRowScadenza.AddCell
                NewCellScadenze.Paddings.Vertical = 1
                NewCellScadenze.Paddings.Horizontal = 1
                NewCellScadenze.Width = New Siberix.Report.RelativeWidth(34)

                NewText = NewCellScadenze.AddText
                NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                NewText.Style = StyleNano
                NewText.AddContent(" ")
              End If
            End If


            'seconda riga
            If Scadenze.Count >= 2 Then

              NewRowScadenza = TableScadenze.AddRow
              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano
              ' ValoreRata and ValoreIva are added before formatting, so any display rounding
              ' applies to their sum and not to each part.
              ScadenzaCorrente = CType(Scadenze(1), PWKernel.FunzioniModalitaPagamento.Scadenza)
              NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaCorrente.ValoreRata + ScadenzaCorrente.ValoreIva).ToString("N"))

              If Scadenze.Count >= 5 Then

                NewCellScadenze = NewRowScadenza.AddCell
                NewCellScadenze.Paddings.Vertical = 1
                NewCellScadenze.Paddings.Horizontal = 1
                NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

                NewText = NewCellScadenze.AddText
                NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                NewText.Style = StyleNano

                ScadenzaCorrente = CType(Scadenze(4), PWKernel.FunzioniModalitaPagamento.Scadenza)

                NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaCorrente.ValoreRata + ScadenzaCorrente.ValoreIva).ToString("N"))
              Else
                NewCellScadenze = NewRowScadenza.AddCell
                NewCellScadenze.Paddings.Vertical = 1
                NewCellScadenze.Paddings.Horizontal = 1
                NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

                NewText = NewCellScadenze.AddText
                NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                NewText.Style = StyleNano
                NewText.AddContent(" ")
              End If
              ' Index 7 needs eight instalments, as in the other grids.
              If Scadenze.Count >= 8 Then

                NewCellScadenze = NewRowScadenza.AddCell
                NewCellScadenze.Paddings.Vertical = 1
                NewCellScadenze.Paddings.Horizontal = 1
                NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

                NewText = NewCellScadenze.AddText
                NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                NewText.Style = StyleNano

                ScadenzaCorrente = CType(Scadenze(7), PWKernel.FunzioniModalitaPagamento.Scadenza)

                NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaCorrente.ValoreRata + ScadenzaCorrente.ValoreIva).ToString("N"))
              Else
                NewCellScadenze = NewRowScadenza.AddCell
                NewCellScadenze.Paddings.Vertical = 1
                NewCellScadenze.Paddings.Horizontal = 1
                NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

                NewText = NewCellScadenze.AddText
                NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                NewText.Style = StyleNano
                NewText.AddContent(" ")
              End If
            End If


            'terza riga
            If Scadenze.Count >= 3 Then

              NewRowScadenza = TableScadenze.AddRow
              NewCellScadenze = NewRowScadenza.AddCell
              NewCellScadenze.Paddings.Vertical = 1
              NewCellScadenze.Paddings.Horizontal = 1
              NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

              NewText = NewCellScadenze.AddText
              NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
              NewText.Style = StyleNano
              ScadenzaCorrente = CType(Scadenze(2), PWKernel.FunzioniModalitaPagamento.Scadenza)
              NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaCorrente.ValoreRata + ScadenzaCorrente.ValoreIva).ToString("N"))

              ' Index 5, the middle column of row three.
              If Scadenze.Count >= 6 Then

                NewCellScadenze = NewRowScadenza.AddCell
                NewCellScadenze.Paddings.Vertical = 1
                NewCellScadenze.Paddings.Horizontal = 1
                NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

                NewText = NewCellScadenze.AddText
                NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                NewText.Style = StyleNano

                ScadenzaCorrente = CType(Scadenze(5), PWKernel.FunzioniModalitaPagamento.Scadenza)

                NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaCorrente.ValoreRata + ScadenzaCorrente.ValoreIva).ToString("N"))
              Else
                NewCellScadenze = NewRowScadenza.AddCell
                NewCellScadenze.Paddings.Vertical = 1
                NewCellScadenze.Paddings.Horizontal = 1
                NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

                NewText = NewCellScadenze.AddText
                NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                NewText.Style = StyleNano
                NewText.AddContent(" ")
              End If
              ' Index 8 closes the grid for computed instalments as well.
              If Scadenze.Count >= 9 Then

                NewCellScadenze = NewRowScadenza.AddCell
                NewCellScadenze.Paddings.Vertical = 1
                NewCellScadenze.Paddings.Horizontal = 1
                NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

                NewText = NewCellScadenze.AddText
                NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                NewText.Style = StyleNano

                ScadenzaCorrente = CType(Scadenze(8), PWKernel.FunzioniModalitaPagamento.Scadenza)

                NewText.AddContent(Date.ParseExact(ScadenzaCorrente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaCorrente.ValoreRata + ScadenzaCorrente.ValoreIva).ToString("N"))
              Else
                NewCellScadenze = NewRowScadenza.AddCell
                NewCellScadenze.Paddings.Vertical = 1
                NewCellScadenze.Paddings.Horizontal = 1
                NewCellScadenze.Width = New Siberix.Report.RelativeWidth(33)

                NewText = NewCellScadenze.AddText
                NewText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                NewText.Style = StyleNano
                NewText.AddContent(" ")
              End If

            End If
          End If

        End If

      End If


      ' Unsaved invoices (key not above 0) get the same two cells filled with a space. This keeps
      ' the row at four cells and keeps the closing borders, but shows no total.
      If TestataFattura.Chiave > 0 Then

        ' Third outer cell, holding the label. It takes 10 relative units and uses padding 3,
        ' larger than the 1 used by the grid cells.
        NewCell = NewRow.AddCell
        NewCell.Width = New Siberix.Report.RelativeWidth(10)
        NewCell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
        NewCell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
        NewCell.Paddings.Vertical = 3
        NewCell.Paddings.Horizontal = 3
        NewCell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

        NewText = NewCell.AddText
        NewText.Alignment.Horizontal = Siberix.Report.Alignment.Right
        NewText.Style = StyleBig

        ' Falls back to the plain key text when the current language has no translation.
        If Language.ContainsKey("totale") Then
          NewText.AddContent(Language("totale"))
        Else
          NewText.AddContent("totale")
        End If
        ' The colon is a separate piece of content, added after either branch of the translation
        ' check.
        NewText.AddContent(": ")

        ' The fourth outer cell closes the row and is the only cell with a right border.
        NewCell = NewRow.AddCell
        NewCell.Width = New Siberix.Report.RelativeWidth(15)
        NewCell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
        NewCell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
        NewCell.Paddings.Vertical = 3
        NewCell.Paddings.Horizontal = 3
        NewCell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

        NewText = NewCell.AddText
        ' The value is centred in its cell, while the label before it is right-aligned.
        NewText.Alignment.Horizontal = Siberix.Report.Alignment.Center
        NewText.Style = StyleNormal
        ' The grand total is Totale plus the summed VAT from the summary. For example, Totale 1000
        ' with VAT 220 prints the currency code followed by 1,220.00, with separators taken from
        ' the current culture.
        NewText.AddContent(TestataFattura.Valuta & " " & Decimal.Parse(TestataFattura.Totale + TotaleIva).ToString("N2"))

      Else

        ' Same geometry and borders as the saved-invoice label cell, so the row keeps its
        ' proportions and frame.
        NewCell = NewRow.AddCell
        NewCell.Width = New Siberix.Report.RelativeWidth(10)
        NewCell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
        NewCell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
        NewCell.Paddings.Vertical = 3
        NewCell.Paddings.Horizontal = 3
        NewCell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

        NewText = NewCell.AddText
        NewText.Alignment.Horizontal = Siberix.Report.Alignment.Right
        NewText.Style = StyleBig


        ' A space takes the place of the label, so neither the translated word nor the colon
        ' appears.
        NewText.AddContent(" ")


        ' Same as the saved-invoice value cell, including the right border that closes the row.
        NewCell = NewRow.AddCell
        NewCell.Width = New Siberix.Report.RelativeWidth(15)
        NewCell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
        NewCell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
        NewCell.Paddings.Vertical = 3
        NewCell.Paddings.Horizontal = 3
        NewCell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

        NewText = NewCell.AddText
        NewText.Alignment.Horizontal = Siberix.Report.Alignment.Center
        NewText.Style = StyleNormal
        ' No currency or amount is printed, even though TotaleIva may already have been computed
        ' from ElencoImponibili.
        NewText.AddContent(" ")

      End If


    Catch ex As Exception
      ' Errors are logged for the current user and not rethrown. The caller gets a partly built
      ' footer instead of a failure.
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

#End Region

#End Region


#End Region

#End Region

End Class
