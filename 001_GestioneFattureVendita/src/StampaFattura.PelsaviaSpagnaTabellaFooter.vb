' Builds parts of a PDF invoice table with Siberix.Report: rows that break an invoice line into
' its bill-of-materials components, a table divider, and the closing footer. Component rows are
' read over ODBC from dt_fatven_rows_dis by the invoice row key, and their descriptions come from
' PWKernel.FunzioniProdotti, filtered by the login language. The divider builds a nested table and
' calls the footer routine with a placeholder header whose Chiave is -1 and with Nothing for the
' taxable list. Every routine catches any exception and logs it with the current user, so a
' failure leaves the table partly built instead of stopping the print.
Imports Siberix.Graphics
Imports Siberix.Report
Imports System.Data.Odbc

Partial Public Class StampaFattura

#Region " Procedura per la compilazione del documento "
  ''' <summary>
  ''' Adds one caption row, then one row per component, to the caller's table. Every row has seven
  ''' cells with relative widths 50, 5, 10, 10, 10, 10 and 5, which add up to 100. Only the first
  ''' three cells ever carry text.
  ''' </summary>
  Private Sub PelsaviaSpagna_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
    Try

      Dim MyStyleDescrizioneProdotto As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)
      Dim pwFunzioniProdotti As New PWKernel.FunzioniProdotti(Me.Login)

      ' The ODBC provider binds "?" placeholders by position, so the order of AddWithValue calls
      ' matters and the parameter name does not.
      Dim strSQL As String = "SELECT * FROM dt_fatven_rows_dis WHERE CHIAVERIGA=?"
      Dim DaComponenti As New OdbcDataAdapter(strSQL, DBData)
      ' The row key is sent as a string, so the database compares CHIAVERIGA against text.
      DaComponenti.SelectCommand.Parameters.AddWithValue("CHIAVERIGA", CStr(RigaFattura.Chiave))
      Dim TableComponenti As New DataTable
      DaComponenti.Fill(TableComponenti)

      ' The caption row is added only when at least one component exists, so an invoice line with
      ' no components adds nothing.
      If TableComponenti.Rows.Count > 0 Then
        Dim RigaComposto As Siberix.Report.Table.IRow = Table.AddRow
        Dim Cell As Siberix.Report.Table.ICell

        ' Only the first cell gets a left border. Every other cell draws only its right border, so
        ' together they give one outer edge and one vertical rule per column.
        Cell = RigaComposto.AddCell
        Cell.Width = New RelativeWidth(50)
        Cell.Borders.Left = New Siberix.Report.Border(Pens.Black)
        Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
        Cell.Paddings.Vertical = 3
        Cell.Paddings.Horizontal = 3
        Cell.Alignment.Vertical = CType(5, Siberix.Report.Alignment)
        Dim TextHeader As Siberix.Report.Text.IText = Cell.AddText
        TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Start
        TextHeader.Style = MyStyleDescrizioneProdotto
        TextHeader.AddContent(Language("compostoda"))

        ' These cells stay empty but keep the column widths and vertical rules in line with the
        ' component rows below.
        Cell = RigaComposto.AddCell
        Cell.Paddings.Vertical = 3
        Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
        Cell.Width = New RelativeWidth(5)
        Cell = RigaComposto.AddCell
        Cell.Paddings.Vertical = 3
        Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
        Cell.Width = New RelativeWidth(10)
        Cell = RigaComposto.AddCell
        Cell.Paddings.Vertical = 3
        Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
        Cell.Width = New RelativeWidth(10)
        Cell = RigaComposto.AddCell
        Cell.Paddings.Vertical = 3
        Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
        Cell.Width = New RelativeWidth(10)
        Cell = RigaComposto.AddCell
        Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
        Cell.Paddings.Vertical = 3
        Cell.Width = New RelativeWidth(10)
        Cell = RigaComposto.AddCell
        Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
        Cell.Paddings.Vertical = 3
        Cell.Width = New RelativeWidth(5)

      End If

      ' With an empty result the loop does not run, so nothing after the caption logic is added.
      For Each ComponenteDistinta As Object In TableComponenti.Rows

        ' If no description matches, Descrizione stays empty and the first cell shows only the
        ' product code followed by " - ".
        Dim Descrizione As String = ""
        Dim DatiProdotto As PWKernel.FunzioniProdotti.Prodotto = pwFunzioniProdotti.PrelevaProdotto(DBData, ComponenteDistinta("PRODOTTO"), True, True)
        For Each DescrizioneProdotto As PWKernel.FunzioniProdotti.DescrizioneProdotto In DatiProdotto.DescrizioniInLingua
          ' Languages are compared case-insensitively. Exit For keeps the first match, so
          ' whichever of Descrizione or DescrizioneBreve comes first in DescrizioniInLingua is
          ' printed.
          If DescrizioneProdotto.Lingua.ToLower = Me.Login.Lingua.ToLower AndAlso (DescrizioneProdotto.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.Descrizione OrElse DescrizioneProdotto.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.DescrizioneBreve) Then
            Descrizione = DescrizioneProdotto.Valore
            Exit For
          End If
        Next

        Dim RigaComposto As Siberix.Report.Table.IRow = Table.AddRow
        Dim Cell As Siberix.Report.Table.ICell

        Cell = RigaComposto.AddCell
        Cell.Width = New RelativeWidth(50)
        Cell.Borders.Left = New Siberix.Report.Border(Pens.Black)
        Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
        Cell.Paddings.Vertical = 3
        Cell.Paddings.Horizontal = 3
        Cell.Alignment.Vertical = CType(5, Siberix.Report.Alignment)
        Dim TextHeader As Siberix.Report.Text.IText = Cell.AddText
        TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Start
        TextHeader.Style = MyStyleDescrizioneProdotto
        TextHeader.AddContent(ComponenteDistinta("PRODOTTO").ToString & " - " & Descrizione)

        Cell = RigaComposto.AddCell
        Cell.Paddings.Vertical = 3
        Cell.Paddings.Horizontal = 3
        Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
        Cell.Width = New RelativeWidth(5)
        TextHeader = Cell.AddText
        TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Center
        TextHeader.Style = MyStyleDescrizioneProdotto
        TextHeader.AddContent(DatiProdotto.UnitaMisura)

        Cell = RigaComposto.AddCell
        Cell.Paddings.Vertical = 3
        Cell.Paddings.Horizontal = 3
        Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
        Cell.Width = New RelativeWidth(10)
        TextHeader = Cell.AddText
        TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Center
        TextHeader.Style = MyStyleDescrizioneProdotto
        ' The printed quantity is the component coefficient times the invoice line quantity. For
        ' example, a coefficient of 2.5 and a quantity of 4 give 10, shown with two decimals as
        ' 10.00, using the current culture's separators. A value that cannot be multiplied or
        ' parsed throws, and the Catch then skips every remaining component.
        TextHeader.AddContent(Decimal.Parse(CStr(ComponenteDistinta("COEFFICIENTE") * RigaFattura.Quantita)).ToString("N2"))

        ' The last four cells are empty, keeping the rule and width layout of the caption row.
        Cell = RigaComposto.AddCell
        Cell.Paddings.Vertical = 3
        Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
        Cell.Width = New RelativeWidth(10)
        Cell = RigaComposto.AddCell
        Cell.Paddings.Vertical = 3
        Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
        Cell.Width = New RelativeWidth(10)
        Cell = RigaComposto.AddCell
        Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
        Cell.Paddings.Vertical = 3
        Cell.Width = New RelativeWidth(10)
        Cell = RigaComposto.AddCell
        Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
        Cell.Paddings.Vertical = 3
        Cell.Width = New RelativeWidth(5)

      Next

    Catch ex As Exception
      ' Rows already added to the table stay there after the exception is logged.
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Sets up the table's divider, which has a fixed height of 70 and Inner set to True. Inside it
  ''' goes a nested table with a continuation message, followed by the same footer that closes the
  ''' invoice.
  ''' </summary>
  Private Sub PelsaviaSpagna_GeneraDocumentoPDF_Divider(ByRef DBData As OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
    Try
      Dim MyStyleDatiPiccoli As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)

      ' Inserisco Il Divider
      Dim MyDivider As Siberix.Report.Table.IDivider = TablePrincipale.Divider
      MyDivider.Height = New FixedHeight(70)
      MyDivider.Inner = True

      Dim DividerCell As Siberix.Report.Table.ICell = MyDivider.AddCell

      ' Spacings and paddings are set to zero so the nested table fills the divider cell.
      Dim DettagliInclusiFooter As Siberix.Report.Table.ITable = DividerCell.AddTable
      DettagliInclusiFooter.Spacings.All = 0
      DettagliInclusiFooter.Paddings.All = 0

      Dim DettaglioDividerRighe As Siberix.Report.Table.IRow = DettagliInclusiFooter.AddRow
      Dim Cell As Siberix.Report.Table.ICell = DettaglioDividerRighe.AddCell
      Cell.Borders.Top = New Siberix.Report.Border(Pens.Black)
      Cell.Alignment.Vertical = CType(5, Siberix.Report.Alignment)
      Dim MyText As Siberix.Report.Text.IText = Cell.AddText
      MyText.Style = MyStyleDatiPiccoli
      MyText.Alignment = TextAlignment.Center
      ' The message is framed by fixed dash strings around a text looked up through Language.
      MyText.AddContent("--------------- " & Language("pelsaviaspagna_continuaallaprossimapagina") & " ---------------")

      ' The footer is given a fresh header with Chiave set to -1 and Nothing for ElencoImponibili.
      ' How the totals section reacts to these values is decided inside
      ' PelsaviaSpagna_GeneraDocumentoPDF_TabellaFooter_TotaleFattura.
      Dim Dati As New PWKernel.FunzioniFattureVendita.TestataFatturaVendita
      Dati.Chiave = -1
      Me.PelsaviaSpagna_GeneraDocumentoPDF_TabellaFooter(DBData, DettagliInclusiFooter, Dati, Nothing, Intestatario)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Calls the totals section first, then appends three full-width rows (relative width 100): an
  ''' annotations label, a bordered blank row, and a fixed sales-conditions note. The Table passed
  ''' in is either the invoice's main table or the divider's nested table.
  ''' </summary>
  Private Sub PelsaviaSpagna_GeneraDocumentoPDF_TabellaFooter(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

    Try
      Dim MyStyleTitoliPiccoli As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Brushes.Black)
      Dim MyStyleDatiMedio As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Brushes.Black)

      PelsaviaSpagna_GeneraDocumentoPDF_TabellaFooter_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)

      Dim MyStyleDatiColonne As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)
      Dim MyStyleAnnotazione As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Brushes.Black)

      ' The label row has top, left and right borders, and the next row has bottom, left and right
      ' borders. Together the two rows form one closed box.
      Dim TableRow As Siberix.Report.Table.IRow = Table.AddRow
      Dim Cell As Siberix.Report.Table.ICell = TableRow.AddCell
      Cell.Width = New RelativeWidth(100)
      Cell.Borders.Top = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Left = New Siberix.Report.Border(Pens.Black)
      Cell.Paddings.Vertical = 1
      Cell.Paddings.Horizontal = 3
      Cell.Alignment.Vertical = CType(4, Siberix.Report.Alignment)
      Dim TextHeader As Siberix.Report.Text.IText = Cell.AddText
      TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Start
      TextHeader.Style = MyStyleAnnotazione
      TextHeader.AddContent(Language("pelsaviaspagna_annotazioni"))

      TableRow = Table.AddRow
      Cell = TableRow.AddCell
      Cell.Width = New RelativeWidth(100)
      Cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Left = New Siberix.Report.Border(Pens.Black)
      Cell.Paddings.Vertical = 1
      Cell.Paddings.Horizontal = 3
      Cell.Alignment.Vertical = CType(4, Siberix.Report.Alignment)
      TextHeader = Cell.AddText
      TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Start
      TextHeader.Style = MyStyleDatiColonne
      ' A single space gives the blank row one line of text height inside the box.
      TextHeader.AddContent(" ")

      ' This row has no borders. Its text is a fixed Spanish string that is not passed through
      ' Language, so it prints the same whatever the login language is.
      TableRow = Table.AddRow
      Cell = TableRow.AddCell
      Cell.Width = New RelativeWidth(100)
      Cell.Paddings.Vertical = 1
      Cell.Paddings.Horizontal = 3
      Cell.Alignment.Vertical = CType(4, Siberix.Report.Alignment)
      TextHeader = Cell.AddText
      TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Start
      TextHeader.Style = MyStyleAnnotazione
      TextHeader.AddContent("CONDICIONES DE VENTA: la mercancìa viaja a riesgo y peligro del cliente, aunque si se vende franco destino, eventuales reclamaciones deben serhechas los 8 dias de reception de la mercancia.")

    Catch ex As Exception
      ' Any exception, including one from the totals section, is logged here, and rows added
      ' before it stay in the table.
      Utility.LogRecord(ex, Login.Utente)
    End Try

  End Sub

#End Region

End Class
