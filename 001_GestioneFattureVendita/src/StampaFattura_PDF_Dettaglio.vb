' Adds detail and footer content to a sales invoice PDF built with the Siberix report library. One
' method adds rows under an invoice line for its printable notes. Another adds the
' bill-of-materials components read from the ODBC connection, with quantities scaled by the line
' quantity. The rest add a divider carrying a continuation message and a footer holding the totals
' and bank details. Both detail methods use the same seven-cell grid with relative widths
' 50/5/10/10/10/10/5, and text comes from the class's Language and Login members. Every method
' logs and swallows its own exceptions, so a failure cuts output short without reaching the
' caller.
Imports System.Data.Odbc
Imports Siberix
Imports Siberix.Report
Imports Siberix.Report.Text
Imports Siberix.Report.Table
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniPegasoWeb

Partial Public Class StampaFattura
  '******************************************************************************
  ' Note della riga fattura da riportare in stampa
  '******************************************************************************
  Private Sub Tam_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef Table As ITable, ByVal RigaFattura As RigaFattura)
    ' Any exception is logged with the current user and swallowed, so rows already added for
    ' earlier notes stay in the table.
    Try
      ''''''''''''''''''''''''''''
      'STILI
      ''''''''''''''''''''''''''''
      Dim StileCommenti As New Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)
      ''''''''''''''''''''''''''''
      'RIGHE
      '''''''''''''''''''''''''''
      For Each Nota As Nota In RigaFattura.ListaNote
        ' Appending "" turns a missing flag into empty text, so only a flag reading "true" in any
        ' case passes. Prefixing "0" makes a missing note type read as zero, and "3" becomes "03",
        ' which still has the numeric value 3. Notes of the order-type kind are never printed.
        If (Nota.CampiCodice.Item("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" AndAlso ("0" & Nota.CampiCodice.Item("TIPONOTA")).Trim <> TipoNota.NotaDiCommessa Then

          ' Each qualifying note gets its own full row, so two printable notes add two rows in
          ' list order.
          Dim Riga As IRow = Table.AddRow()
          '----------
          Dim Cella1 As ICell = Riga.AddCell
          ' Widths 50+5+10+10+10+10+5 add up to 100. Changing one without the others, or without
          ' the matching cells in the bill-of-materials method, breaks the column grid.
          Cella1.Width = New RelativeWidth(50)
          ' Only the first cell draws a left border and every cell draws a right one, so the row
          ' shows vertical column lines but no horizontal rules.
          Cella1.Borders.Left = New Border(Graphics.Pens.Black)
          Cella1.Borders.Right = New Border(Graphics.Pens.Black)
          Cella1.Paddings.Vertical = 3
          Cella1.Paddings.Horizontal = 3
          Cella1.Alignment.Vertical = Alignment.Middle
          Dim TestoCella1 As IText = Cella1.AddText()
          TestoCella1.Alignment.Horizontal = Alignment.Left
          TestoCella1.Style = StileCommenti
          ' The note text goes through AddRichContent, unlike the plain AddContent used for the
          ' other texts in this file.
          TestoCella1.AddRichContent(Nota.Nota)
          '----------
          Dim Cella2 As ICell = Riga.AddCell
          ' Cells two to seven stay empty and exist only to carry widths and right borders so that
          ' the vertical lines continue through the note row.
          Cella2.Paddings.Vertical = 3
          Cella2.Borders.Right = New Border(Graphics.Pens.Black)
          Cella2.Width = New RelativeWidth(5)
          '----------
          Dim Cella3 As ICell = Riga.AddCell
          Cella3.Paddings.Vertical = 3
          Cella3.Borders.Right = New Border(Graphics.Pens.Black)
          Cella3.Width = New RelativeWidth(10)
          '----------
          Dim Cella4 As ICell = Riga.AddCell
          Cella4.Paddings.Vertical = 3
          Cella4.Borders.Right = New Border(Graphics.Pens.Black)
          Cella4.Width = New RelativeWidth(10)
          '----------
          Dim Cella5 As ICell = Riga.AddCell
          Cella5.Paddings.Vertical = 3
          Cella5.Borders.Right = New Border(Graphics.Pens.Black)
          Cella5.Width = New RelativeWidth(10)
          '----------
          Dim Cella6 As ICell = Riga.AddCell
          Cella6.Borders.Right = New Border(Graphics.Pens.Black)
          Cella6.Paddings.Vertical = 3
          Cella6.Width = New RelativeWidth(10)
          '----------
          Dim Cella7 As ICell = Riga.AddCell
          Cella7.Borders.Right = New Border(Graphics.Pens.Black)
          Cella7.Paddings.Vertical = 3
          Cella7.Width = New RelativeWidth(5)
        End If
      Next
    Catch Ex As Exception
      ' Logging happens inside the method, so the caller gets no signal that some notes were
      ' skipped.
      Utility.LogRecord(Ex, Login.Utente)
    End Try
  End Sub

  '******************************************************************************
  ' Esplosione della distinta base della riga fattura
  '******************************************************************************
  Private Sub Tam_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(ByRef DBData As Odbc.OdbcConnection, ByRef Table As ITable, ByVal RigaFattura As RigaFattura)
    ' A failure anywhere here, including a bad product lookup, ends the remaining component rows
    ' but leaves the rows already written.
    Try
      ''''''''''''''''''''''''''''
      'STILI
      ''''''''''''''''''''''''''''
      Dim StileCommenti As New Style(New Graphics.Font("Arial", 8), New Graphics.SolidBrush(Graphics.Color.Black))
      ' The product helper is created once and reused for every component row in the loop below.
      Dim FunzPro As New PWKernel.FunzioniProdotti(Login)
      '*** LISTA RIGHE DISTINTA (FIGLI)
      Dim SQL As String = "SELECT * FROM dt_fatven_rows_dis WHERE CHIAVERIGA=?"
      Dim DARigheDisFiglie As New OdbcDataAdapter(SQL, DBData)
      ' Appending "" sends empty text instead of Nothing when the line has no key.
      DARigheDisFiglie.SelectCommand.Parameters.AddWithValue("CHIAVERIGA", RigaFattura.Chiave & "")
      Dim DTRigheDisFiglie As New DataTable
      DARigheDisFiglie.Fill(DTRigheDisFiglie)
      '''''''''''''''''''''''''''
      'RIGHE
      '''''''''''''''''''''''''''
      If DTRigheDisFiglie.Rows.Count > 0 Then
        Dim Riga As IRow = Table.AddRow()
        '----------
        Dim Cella1 As ICell = Riga.AddCell
        Cella1.Width = New RelativeWidth(50)
        Cella1.Borders.Left = New Border(Graphics.Pens.Black)
        Cella1.Borders.Right = New Border(Graphics.Pens.Black)
        Cella1.Paddings.Vertical = 3
        Cella1.Paddings.Horizontal = 3
        Cella1.Alignment.Vertical = Alignment.Middle
        Dim TestoCella1 As IText = Cella1.AddText()
        TestoCella1.Alignment.Horizontal = Alignment.Left
        TestoCella1.Style = StileCommenti
        ' The heading text comes from the Language dictionary under the key "compostoda".
        TestoCella1.AddContent(Me.Language.Item("compostoda"))
        '----------
        Dim Cella2 As ICell = Riga.AddCell
        Cella2.Paddings.Vertical = 3
        Cella2.Borders.Right = New Border(Graphics.Pens.Black)
        Cella2.Width = New RelativeWidth(5)
        '----------
        Dim Cella3 As ICell = Riga.AddCell
        Cella3.Paddings.Vertical = 3
        Cella3.Borders.Right = New Border(Graphics.Pens.Black)
        Cella3.Width = New RelativeWidth(10)
        '----------
        Dim Cella4 As ICell = Riga.AddCell
        Cella4.Paddings.Vertical = 3
        Cella4.Borders.Right = New Border(Graphics.Pens.Black)
        Cella4.Width = New RelativeWidth(10)
        '----------
        Dim Cella5 As ICell = Riga.AddCell
        Cella5.Paddings.Vertical = 3
        Cella5.Borders.Right = New Border(Graphics.Pens.Black)
        Cella5.Width = New RelativeWidth(10)
        '----------
        Dim Cella6 As ICell = Riga.AddCell
        Cella6.Borders.Right = New Border(Graphics.Pens.Black)
        Cella6.Paddings.Vertical = 3
        Cella6.Width = New RelativeWidth(10)
        '----------
        Dim Cella7 As ICell = Riga.AddCell
        Cella7.Borders.Right = New Border(Graphics.Pens.Black)
        Cella7.Paddings.Vertical = 3
        Cella7.Width = New RelativeWidth(5)
      End If
      '----------
      '*** CICLO LE FIGLIE
      '----------
      For Each RigaFiglia As DataRow In DTRigheDisFiglie.Rows
        Dim DescrizioneFiglio As String = ""
        ' CStr on a null PRODOTTO value throws, which the outer Catch logs, ending the loop.
        Dim ProFiglio As PWKernel.FunzioniProdotti.Prodotto = FunzPro.PrelevaProdotto(DBData, CStr(RigaFiglia.Item("PRODOTTO")), True, True)
        '****************************
        '*** DESCRIZIONE OGGETTO
        '****************************
        For Each Descrizione As DescrizioneProdotto In ProFiglio.DescrizioniInLingua
          If Descrizione.Lingua.ToLower = Login.Lingua.ToLower AndAlso (Descrizione.TipoDescrizione = TipoDesc.DescUnica Or Descrizione.TipoDescrizione = TipoDesc.DescBreve) Then
            DescrizioneFiglio = Descrizione.Valore
            Exit For
          End If
        Next
        ' Each component gets one row, with code and description in the wide column, unit in the
        ' second and quantity in the third.
        Dim Riga As IRow = Table.AddRow()
        '----------
        Dim Cella8 As ICell = Riga.AddCell
        Cella8.Width = New RelativeWidth(50)
        Cella8.Borders.Left = New Border(Graphics.Pens.Black)
        Cella8.Borders.Right = New Border(Graphics.Pens.Black)
        Cella8.Paddings.Vertical = 3
        Cella8.Paddings.Horizontal = 3
        Cella8.Alignment.Vertical = Alignment.Middle
        Dim TestoCella8 As IText = Cella8.AddText()
        TestoCella8.Alignment.Horizontal = Alignment.Left
        TestoCella8.Style = StileCommenti
        TestoCella8.AddContent(RigaFiglia.Item("PRODOTTO").ToString & " - " & DescrizioneFiglio)
        '----------
        Dim Cella9 As ICell = Riga.AddCell
        Cella9.Paddings.Vertical = 3
        Cella9.Paddings.Horizontal = 3
        Cella9.Borders.Right = New Border(Graphics.Pens.Black)
        Cella9.Width = New RelativeWidth(5)
        Dim TestoCella9 As IText = Cella9.AddText()
        TestoCella9.Alignment.Horizontal = Alignment.Center
        TestoCella9.Style = StileCommenti
        TestoCella9.AddContent(ProFiglio.UnitaMisura)
        '----------
        Dim Cella10 As ICell = Riga.AddCell
        Cella10.Paddings.Vertical = 3
        Cella10.Paddings.Horizontal = 3
        Cella10.Borders.Right = New Border(Graphics.Pens.Black)
        Cella10.Width = New RelativeWidth(10)
        Dim TestoCella10 As IText = Cella10.AddText()
        TestoCella10.Alignment.Horizontal = Alignment.Center
        TestoCella10.Style = StileCommenti
        ' The component quantity is its coefficient times the invoice line quantity. A coefficient
        ' of 2.5 on a line of 4 gives 10, which N2 prints with two decimals, with separators that
        ' follow the current culture.
        TestoCella10.AddContent(Decimal.Parse(RigaFiglia.Item("COEFFICIENTE") * RigaFattura.Quantita).ToString("N2"))
        '----------
        Dim Cella11 As ICell = Riga.AddCell
        ' The remaining four cells carry only widths and borders to keep the grid intact.
        Cella11.Paddings.Vertical = 3
        Cella11.Borders.Right = New Border(Graphics.Pens.Black)
        Cella11.Width = New RelativeWidth(10)
        '----------
        Dim Cella12 As ICell = Riga.AddCell
        Cella12.Paddings.Vertical = 3
        Cella12.Borders.Right = New Border(Graphics.Pens.Black)
        Cella12.Width = New RelativeWidth(10)
        Dim Cella13 As ICell = Riga.AddCell
        Cella13.Borders.Right = New Border(Graphics.Pens.Black)
        Cella13.Paddings.Vertical = 3
        Cella13.Width = New RelativeWidth(10)
        Dim Cella14 As ICell = Riga.AddCell
        Cella14.Borders.Right = New Border(Graphics.Pens.Black)
        Cella14.Paddings.Vertical = 3
        Cella14.Width = New RelativeWidth(5)
      Next
    Catch Ex As Exception
      ' Errors are logged with the current user and not rethrown.
      Utility.LogRecord(Ex, Login.Utente)
    End Try
  End Sub

  '******************************************************************************
  ' Footer della fattura
  '******************************************************************************
  Private Sub Tam_GeneraDocumentoPDF_Divider(ByRef DBData As Odbc.OdbcConnection,
                                             ByRef TablePrincipale As ITable,
                                             ByVal TestataFattura As TestataFatturaVendita)
    ' Sets up the main table's divider as a single cell that holds a nested table with one centred
    ' line of text.
    Try
      ''''''''''''''''''''''''''''
      'STILI
      ''''''''''''''''''''''''''''
      Dim StileFooter As New Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)
      ''''''''''''''''''''''''''
      'BORDO SUPERIORE FOOTER 
      ''''''''''''''''''''''''''
      Dim FooterTable As IDivider = TablePrincipale.Divider
      ' The divider has a fixed height of 120 and is marked Inner. Its content is only the single
      ' text row added below.
      FooterTable.Height = New FixedHeight(120)
      FooterTable.Inner = True
      Dim FooterCell As ICell = FooterTable.AddCell
      ''''''''''''''''''''''''''''''
      'DATI
      ''''''''''''''''''''''''''''''
      Dim TabellaFooter As ITable = FooterCell.AddTable
      ' Zero spacing and padding let the nested table's top border run straight across the divider
      ' cell.
      TabellaFooter.Spacings.All = 0
      TabellaFooter.Paddings.All = 0
      ''''''''''''''''''''''''''''''
      'RIGHE DATI
      ''''''''''''''''''''''''''''''
      Dim Riga1 As IRow = TabellaFooter.AddRow
      Dim CellaFooter1 As ICell = Riga1.AddCell
      ' The top border draws a line above the continuation message.
      CellaFooter1.Borders.Top = New Border(Graphics.Pens.Black)
      CellaFooter1.Alignment.Vertical = Alignment.Middle
      Dim Testo As IText = CellaFooter1.AddText
      Testo.Style = StileFooter
      Testo.Alignment = TextAlignment.Center
      ' The message comes from Language under "dallevan_continuaallaprossimapagina" and is framed
      ' by runs of dashes on both sides.
      Testo.AddContent("--------------- " & Language.Item("dallevan_continuaallaprossimapagina") & " ---------------")
    Catch Ex As Exception
      Utility.LogRecord(Ex, Login.Utente)
    End Try
  End Sub

  '******************************************************************************
  ' Footer della fattura
  '******************************************************************************
  Private Sub Tam_GeneraDocumentoPDF_TabellaFooter(ByRef DBData As Odbc.OdbcConnection,
                                                   ByRef Table As ITable,
                                                   ByVal TestataFattura As TestataFatturaVendita,
                                                   ByVal ElencoImponibili As Hashtable,
                                                   ByVal Intestatario As AnagraficaElementi)
    ' The totals come first, followed by three full-width rows for the bank block, so the bank
    ' details always print below the totals in the same table.
    Try
      ''''''''''''''''''''''''''''
      'STILI
      ''''''''''''''''''''''''''''
      Dim Style_Dati As New Style(New Graphics.Font("Arial", 9, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
      Dim Style_Rate As New Style(New Graphics.Font("Arial", 9), Graphics.Brushes.Black)
      ' Totals are delegated to a separate method that receives the same table and tax-base list.
      Tam_GeneraDocumentoPDF_TabellaFooter_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)
      ''''''''''''''''''''
      'DATI BANCARI
      ''''''''''''''''''''
      Dim Style_Header As New Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)
      ' The five-point style is used for the small caption above the bank data and for the spacer
      ' row.
      Dim Style_Riferimenti As New Style(New Graphics.Font("Arial", 5), Graphics.Brushes.Black)
      'HEADER
      Dim Riga1 As IRow = Table.AddRow
      ' The caption row has top, left and right borders and the next row has bottom, left and
      ' right borders, so together they draw one closed box.
      Dim Cella1 As ICell = Riga1.AddCell
      Cella1.Width = New RelativeWidth(100)
      Cella1.Borders.Top = New Border(Graphics.Pens.Black)
      Cella1.Borders.Right = New Border(Graphics.Pens.Black)
      Cella1.Borders.Left = New Border(Graphics.Pens.Black)
      Cella1.Paddings.Vertical = 1
      Cella1.Paddings.Horizontal = 3
      Cella1.Alignment.Vertical = Alignment.Top
      Dim Testo As IText = Cella1.AddText()
      Testo.Alignment.Horizontal = Alignment.Left
      Testo.Style = Style_Riferimenti
      Testo.AddContent(Me.Language.Item("dallevan_bancaappoggio"))
      'INTESTAZIONE
      Dim Riga4 As IRow = Table.AddRow
      Dim Cella4 As ICell = Riga4.AddCell
      Cella4.Width = New RelativeWidth(100)
      Cella4.Borders.Bottom = New Border(Graphics.Pens.Black)
      Cella4.Borders.Right = New Border(Graphics.Pens.Black)
      Cella4.Borders.Left = New Border(Graphics.Pens.Black)
      Cella4.Paddings.Vertical = 1
      Cella4.Paddings.Horizontal = 3
      Cella4.Alignment.Vertical = Alignment.Top
      Dim Testo2 As IText = Cella4.AddText()
      Testo2.Alignment.Horizontal = Alignment.Left
      Testo2.Style = Style_Header
      ' In Visual Basic a Nothing string compares equal to "", so a missing bank code also takes
      ' the Else branch.
      If TestataFattura.BancaAppoggio <> "" Then
        Dim FunzPegW As New PWKernel.FunzioniPegasoWeb(Login)
        Dim StrutturaBanca As New StrutturaBancaAzienda
        ' The lookup result replaces the empty structure created on the previous line.
        StrutturaBanca = FunzPegW.RecuperaBancaAzienda(TestataFattura.BancaAppoggio, True)
        ' The printed text joins description, IBAN and BIC with "  --  ", so a bank "X" with IBAN
        ' "I" and BIC "B" prints "X  --  IBAN: I  --  BIC-SWIFT: B".
        Testo2.AddRichContent(StrutturaBanca.Descrizione & "  --  " &
                              "IBAN: " & StrutturaBanca.Iban & "  --  " &
                              "BIC-SWIFT: " & StrutturaBanca.Bic)
      Else
        ' Without a bank code, this fixed literal is printed in place of a lookup result.
        Testo2.AddRichContent("BANCA ESEMPIO  --  IBAN: IT 00 X 00000 00000 000000000000  --  BIC-SWIFT: XXXXITXXXXX")
      End If
      ' The last row has no borders and holds a single space, which adds a small gap after the
      ' bank box.
      Dim Riga2 As IRow = Table.AddRow
      Dim Cella2 As ICell = Riga2.AddCell
      Cella2.Width = New RelativeWidth(100)
      Cella2.Paddings.Vertical = 1
      Cella2.Paddings.Horizontal = 3
      Cella2.Alignment.Vertical = Alignment.Top
      Dim Testo3 As IText = Cella2.AddText()
      Testo3.Alignment.Horizontal = Alignment.Left
      Testo3.Style = Style_Riferimenti
      Testo3.AddContent(" ")
    Catch Ex As Exception
      ' Errors are logged with the current user. Any footer rows added before the failure stay in
      ' the table.
      Utility.LogRecord(Ex, Login.Utente)
    End Try
  End Sub
End Class
