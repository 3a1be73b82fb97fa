' Builds the closing row of a sales invoice's PDF table as four bordered cells: a VAT breakdown, a
' grid of due dates, a total label and the total amount. The VAT cell walks the taxable amounts
' keyed by VAT code, reads each code's descriptions and rate from an_assogiva, and adds the
' rounded tax into TotaleImposta. Two later steps use that sum. It is passed as the VAT to the
' payment-term calculation when no other source supplies due dates, and it is added to the
' invoice's Totale in the amount cell, so the breakdown has to be built before either. The
' due-date grid takes its entries from whichever source first has any and places them column by
' column into at most three rows.
Imports System.Globalization
Imports Siberix.Report
Imports Siberix.Report.Content
Imports Siberix.Report.Graphics
Imports Siberix.Report.Layout
Imports Siberix.Report.Table
Imports Siberix.Report.Text
Imports Siberix.Graphics
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing
Imports System.Xml.Serialization

Partial Public Class StampaFattura

#Region " Funzioni Calcolo Larghezza Tabella Body PDF"


#End Region

#Region " Funzioni Generazione PDF Body"


    ''' <summary>
    ''' Appends exactly one row to Table and fills it in place; nothing is returned, and none of the
    ''' ByRef parameters is reassigned. DBData serves both the an_assogiva lookups and the advance
    ''' query, which calls ExecuteScalar on it directly, so it must already be open.
    ''' ElencoImponibili pairs each VAT code with its taxable amount. TestataFattura supplies the
    ''' key, date, payment terms, currency and Totale. Intestatario is read only for its
    ''' AttributiFinanziari, and only when the due dates have to be calculated.
    ''' </summary>
    Private Sub Dallevan_GeneraDocumentoPDF_TabellaFooter_TotaleFattura(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' Any exception below ends the footer at that point. Examples are a missing VAT rate, a
        ' due date not in yyyyMMdd form, or a list element of another type. The catch only logs
        ' it, so the caller gets a row holding only the cells added so far.
        Try
            ' Both paddings are 1, and each is assigned to the vertical side in some cells and to
            ' the horizontal side in others. Changing either value therefore changes spacing in
            ' both directions somewhere in the row. The two total cells ignore both and use a
            ' literal 3.
            Dim PaddingOriz As Single = 1.0F
            Dim PaddingVert As Single = 1.0F
            ' The bold 9 pt style is used only for the total label. The amount beside it uses the
            ' 8 pt normal style below, and neither style is used inside the nested VAT or due-date
            ' tables.
            Dim StyleTesto_Grassetto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9.0F, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleTesto_Normal As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8.0F), Siberix.Graphics.Brushes.Black)
            ' The 4 pt style is used for column headings and the 6 pt style for the values under
            ' them.
            Dim StyleTesto_NormalMINI As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 4.0F), Siberix.Graphics.Brushes.Black)
            Dim StyleTesto_NormalPICCOLO As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6.0F), Siberix.Graphics.Brushes.Black)

            ' All four footer cells go into this one row. The row is given a fixed height of 40
            ' just below, whatever number of VAT or due-date rows is nested inside it.
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow

            ' Cell and Text are reused for each of the four outer cells. Each cell must be fully
            ' set up right after its AddCell, because until the next AddCell these variables still
            ' refer to the previous cell.
            Dim Cell As Siberix.Report.Table.ICell
            Dim Text As Siberix.Report.Text.IText

            ' IMPONIBILI
            Row.Height = New Siberix.Report.FixedHeight(40.0F)
            ' Cells appear in the order they are added. This VAT cell is always first, the
            ' due-date cell second, and the label and amount cells last, whichever of the final
            ' two branches runs.
            Cell = Row.AddCell
            ' The relative widths across the row are 30 for VAT, 45 for due dates, 10 for the
            ' total label and 15 for the amount, 100 in all. Both branches at the end add the last
            ' two cells, so the row keeps four cells.
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            ' The VAT, due-date and label cells draw only their top and left edges, while the
            ' amount cell draws top and right. No line therefore separates the label from the
            ' amount, and this row draws no bottom edge of its own.
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' These paddings inset the nested VAT table from the cell edge. The nested cells add
            ' their own paddings from the same two values, so the text sits inside two layers of
            ' spacing.
            Cell.Paddings.Vertical = PaddingOriz
            Cell.Paddings.Horizontal = PaddingVert
            ' Middle alignment centres the nested VAT table inside the fixed row height, whether
            ' it holds only the heading row or the heading plus several rate rows.
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            ' The breakdown is a table nested inside this cell: one heading row, then one row per
            ' VAT code, all with the same three-column split.
            Dim TableImpo As Siberix.Report.Table.ITable = Cell.AddTable
            Dim RowImpo As Siberix.Report.Table.IRow
            Dim CellImpo As Siberix.Report.Table.ICell
            Dim TextImpo As Siberix.Report.Text.IText

            ' The heading row is added before the loop, so it is printed even when
            ' ElencoImponibili is Nothing or has no entries.
            RowImpo = TableImpo.AddRow
            ' Iva
            CellImpo = RowImpo.AddCell
            ' Heading cells put PaddingOriz on the vertical side and PaddingVert on the horizontal
            ' side; the value rows below do the reverse.
            CellImpo.Paddings.Vertical = PaddingOriz
            CellImpo.Paddings.Horizontal = PaddingVert
            ' The inner VAT columns are 34 for the code, 33 for the taxable amount and 33 for the
            ' tax, matching the value rows below.
            CellImpo.Width = New Siberix.Report.RelativeWidth(34)
            TextImpo = CellImpo.AddText
            TextImpo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextImpo.Style = StyleTesto_NormalMINI
            ' The three heading labels index Language directly with their keys. The total label
            ' further down first checks ContainsKey and falls back to the key text.
            TextImpo.AddContent(Language("dallevan_iva"))

            ' Imponibile
            CellImpo = RowImpo.AddCell
            CellImpo.Paddings.Vertical = PaddingOriz
            CellImpo.Paddings.Horizontal = PaddingVert
            CellImpo.Width = New Siberix.Report.RelativeWidth(33)
            TextImpo = CellImpo.AddText
            ' Only the Imponibile heading is left aligned, while its values below are right
            ' aligned. The code and Imposta headings are centred.
            TextImpo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextImpo.Style = StyleTesto_NormalMINI
            TextImpo.AddContent(Language("dallevan_imponibile"))

            ' Imposta
            CellImpo = RowImpo.AddCell
            CellImpo.Paddings.Vertical = PaddingOriz
            CellImpo.Paddings.Horizontal = PaddingVert
            CellImpo.Width = New Siberix.Report.RelativeWidth(33)
            TextImpo = CellImpo.AddText
            TextImpo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextImpo.Style = StyleTesto_NormalMINI
            TextImpo.AddContent(Language("dallevan_imposta"))

            ' This is the sum of the rounded VAT per rate. It feeds both the calculated due dates
            ' and the printed total.
            Dim TotaleImposta As Decimal = 0
            ' With no breakdown, no rate rows are added and TotaleImposta stays 0. The total then
            ' shows Totale alone, and the calculated schedule gets no VAT.
            If ElencoImponibili IsNot Nothing Then
                ' Enumerating a Hashtable yields DictionaryEntry items in hash order, so the rate
                ' rows are not sorted by code. Key and Value are resolved at run time because elem
                ' is typed Object. Each key is looked up as CODICE in an_assogiva, and each value
                ' is taken as the taxable amount.
                For Each elem As Object In ElencoImponibili
                    ' Each Hashtable entry adds one row with exactly three cells: the code with
                    ' its description, the taxable amount and the tax.
                    RowImpo = TableImpo.AddRow
                    ' Codice Iva
                    CellImpo = RowImpo.AddCell
                    ' Value rows give PaddingVert to the vertical side and PaddingOriz to the
                    ' horizontal side, the reverse of the heading row. With both set to 1 the
                    ' spacing comes out the same.
                    CellImpo.Paddings.Vertical = PaddingVert
                    CellImpo.Paddings.Horizontal = PaddingOriz
                    CellImpo.Width = New Siberix.Report.RelativeWidth(34)
                    TextImpo = CellImpo.AddText
                    TextImpo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TextImpo.Style = StyleTesto_NormalPICCOLO
                    ' Appending "" makes the lookup result a String, so a Nothing result becomes
                    ' empty and the plain branch below is taken.
                    Dim DescrizioneAggiuntiva As String = Utility.GetCodeValue(DBData, "an_assogiva", elem.Key.ToString, "CODICE", "DESCRIZIONEAGGIUNTIVA", True, Nothing, "", -1) & ""
                    ' When there is an additional description, rich content is used so that <br>
                    ' puts the code and that description on the first line and the main
                    ' description on the second. Otherwise the code and the description share one
                    ' line.
                    If If(DescrizioneAggiuntiva, "").Trim <> "" Then
                        ' This lookup passes elem.Key as the raw Object, while the
                        ' DESCRIZIONEAGGIUNTIVA lookup passed elem.Key.ToString. ToString is
                        ' called straight on the DESCRIZIONE result, so a Nothing result throws
                        ' here and ends the footer. In the lookup above, the appended "" absorbs a
                        ' Nothing result instead.
                        TextImpo.AddRichContent(elem.Key.ToString & " - " & DescrizioneAggiuntiva & "<br>" & Utility.GetCodeValue(DBData, "an_assogiva", elem.Key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
                    Else
                        ' Each rate row therefore makes three GetCodeValue calls on an_assogiva
                        ' for the same code: DESCRIZIONEAGGIUNTIVA, DESCRIZIONE and ALIQUOTA. Here
                        ' AddContent is used, and the code, a dash and the description form one
                        ' string.
                        TextImpo.AddContent(elem.Key.ToString & " - " & Utility.GetCodeValue(DBData, "an_assogiva", elem.Key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
                    End If

                    ' The value must convert to Decimal; otherwise the exception ends the footer
                    ' before this rate's amounts are added.
                    Dim Imponibile As Decimal = CType(elem.Value, Decimal)
                    ' The rate comes from the ALIQUOTA column for the same code and must convert
                    ' to Decimal. A missing or non-numeric rate throws here.
                    Dim AliquotaIva As Decimal = CType(Utility.GetCodeValue(DBData, "an_assogiva", elem.Key, "CODICE", "ALIQUOTA", True, Nothing, "", -1), Decimal)
                    ' VAT for each rate is rounded to two decimals, half away from zero, before it
                    ' is added to the total. A taxable 0.25 at 10% gives 0.025, which is printed
                    ' and added as 0.03 rather than 0.02. A taxable 1234.56 at 22% gives 12.3456 ×
                    ' 22 = 271.6032, which becomes 271.60. Because each rate is rounded on its
                    ' own, TotaleImposta is a sum of rounded values.
                    Dim Iva As Decimal = Decimal.Round(Imponibile / 100 * AliquotaIva, 2, MidpointRounding.AwayFromZero)
                    ' Addition does not depend on order, so the hash order of the loop changes
                    ' only the order of the printed rows. It never changes TotaleImposta.
                    TotaleImposta += Iva

                    ' Imponibile
                    CellImpo = RowImpo.AddCell
                    CellImpo.Paddings.Vertical = PaddingVert
                    CellImpo.Paddings.Horizontal = PaddingOriz
                    CellImpo.Width = New Siberix.Report.RelativeWidth(33)
                    TextImpo = CellImpo.AddText
                    ' Both amount columns are right aligned, so their decimal places line up down
                    ' the column, since "N" gives every value the same number of decimals.
                    TextImpo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    TextImpo.Style = StyleTesto_NormalPICCOLO
                    ' "N" takes its group separator and number of decimals from the current
                    ' culture.
                    TextImpo.AddContent(Imponibile.ToString("N"))

                    ' Imposta
                    CellImpo = RowImpo.AddCell
                    CellImpo.Paddings.Vertical = PaddingVert
                    CellImpo.Paddings.Horizontal = PaddingOriz
                    CellImpo.Width = New Siberix.Report.RelativeWidth(33)
                    TextImpo = CellImpo.AddText
                    TextImpo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    TextImpo.Style = StyleTesto_NormalPICCOLO
                    ' The printed tax is the already rounded Iva, so the tax column adds up
                    ' exactly to TotaleImposta, which is the amount the total cell adds. Two rates
                    ' with tax 271.60 and 0.03 give TotaleImposta 271.63. With Totale 1000.00, the
                    ' amount cell then shows 1271.63 in the culture's format.
                    TextImpo.AddContent(Iva.ToString("N"))
                Next
            End If

            ' SCADENZE
            Cell = Row.AddCell
            ' The due-date cell is added whatever the value of Chiave, so an unsaved invoice keeps
            ' this column, holding only its heading.
            Cell.Width = New Siberix.Report.RelativeWidth(45)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = PaddingOriz
            Cell.Paddings.Horizontal = PaddingVert
            ' Middle alignment centres a grid that can have one to four rows, the heading plus up
            ' to three date rows, inside the fixed row height.
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            ' The due-date grid is a nested table of its own, so its row count does not depend on
            ' the VAT table beside it.
            Dim TableScad As Siberix.Report.Table.ITable = Cell.AddTable
            Dim RowScad As Siberix.Report.Table.IRow
            Dim CellScad As Siberix.Report.Table.ICell
            Dim TextScad As Siberix.Report.Text.IText

            ' The heading row has a single cell. Every date row added below has exactly three
            ' cells, with blank cells where no entry falls.
            RowScad = TableScad.AddRow
            ' Scadenza
            CellScad = RowScad.AddCell
            CellScad.Paddings.Vertical = PaddingOriz
            ' Like the VAT headings, this heading puts PaddingOriz on the vertical side; the date
            ' cells below reverse it.
            CellScad.Paddings.Horizontal = PaddingVert
            ' The heading spans the whole due-date table. The date rows below split it 34/34/34 in
            ' the first row and 33/33/33 in the others.
            CellScad.Width = New Siberix.Report.RelativeWidth(100)
            TextScad = CellScad.AddText
            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextScad.Style = StyleTesto_NormalMINI
            ' The heading key is indexed directly, with no ContainsKey fallback.
            TextScad.AddContent(Language("dallevan_scadenze"))

            ' This is used only by the calculation fallback.
            Dim FunzModPag As New PWKernel.FunzioniModalitaPagamento(Login)
            Dim NumScadenza As Integer = 1
            ' Due dates and the total are printed only for an invoice with a positive Chiave.
            ' Otherwise the due-date cell holds just its heading and the two total cells are
            ' blank.
            If TestataFattura.Chiave > 0 Then
                ' SUM over no rows returns NULL, which arrives as DBNull and leaves the advance
                ' total at 0. ODBC binds the ? placeholders by position, so the parameter name is
                ' not used but the order in which parameters are added matters.
                Dim sqlAcconti As String = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA=?"
                ' Holds the raw scalar from the query: a number when the invoice has advance rows,
                ' or DBNull when SUM finds none.
                Dim objTotaleAcconto As Object
                ' Using disposes the command as soon as the scalar has been read, before either
                ' instalment list is fetched on the same connection.
                Using CmdAcconti As New Odbc.OdbcCommand(sqlAcconti, DBData)
                    ' The key is passed as text.
                    CmdAcconti.Parameters.AddWithValue("CHIAVEFATTURA", CStr(TestataFattura.Chiave))
                    ' ExecuteScalar returns the first column of the first row, which for this
                    ' aggregate query is the single SUM of VALORE.
                    objTotaleAcconto = CmdAcconti.ExecuteScalar
                End Using
                ' The advance total is used only by the calculated fallback. The stored branch,
                ' the schedule branch and the printed total do not subtract it. 0.0 here is a
                ' Double literal that becomes a Decimal zero.
                Dim TotaleAcconto As Decimal = 0.0
                ' SQL NULL comes back from ExecuteScalar as DBNull.Value, so this comparison is
                ' what detects an invoice with no advance rows.
                If objTotaleAcconto IsNot DBNull.Value Then
                    ' The Object is converted to Decimal implicitly, which compiles only with
                    ' Option Strict off. A value that cannot convert throws here, before any due
                    ' date is printed. Advance rows of 200.00 and 300.00 give 500.00.
                    TotaleAcconto = objTotaleAcconto
                End If

                ' This schedule object is built with the same Login as FunzModPag. Its list is
                ' requested with TipoScadenziario.Venditore and Nothing as the second argument.
                Dim NewScadenziario As New PWKernel.FunzioniScadenziari(Login)
                ' This is fetched even when the stored instalments are used. In the last fallback
                ' the same variable is reused for the calculated list, whose elements are a
                ' different Scadenza type.
                Dim listScad As ArrayList = NewScadenziario.PrelevaScadenzeFattura(DBData, Nothing, TestataFattura.Chiave, PWKernel.FunzioniScadenziari.TipoScadenziario.Venditore)

                ' Elements are assigned to ScadenzaFatturaVendita below, so an element of another
                ' type throws when it is read.
                Dim ScadList As ArrayList = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)
                ' Three sources are tried in order: the instalments stored for the invoice, then
                ' the seller schedule fetched above, then a calculation from the payment terms.
                ' Only the first non-empty source is printed.
                If ScadList IsNot Nothing AndAlso ScadList.Count > 0 Then
                    ' Due dates fill three rows and three columns, column by column. Entry i goes
                    ' to row i mod 3 and column i \ 3, so the first column holds entries 0 to 2,
                    ' the second 3 to 5 and the third 6 to 8. Entries after the ninth are not
                    ' printed. With five entries, row one holds 0 and 3, row two holds 1 and 4,
                    ' and row three holds 2. The free slots get a space-only cell.
                    If ScadList.Count >= 1 Then
                        ' Scadenze Generate
                        RowScad = TableScad.AddRow
                        ' Scadenza
                        CellScad = RowScad.AddCell
                        ' Date cells use the 6 pt style and the same reversed paddings as the VAT
                        ' value rows.
                        CellScad.Paddings.Vertical = PaddingVert
                        CellScad.Paddings.Horizontal = PaddingOriz
                        CellScad.Width = New Siberix.Report.RelativeWidth(34)
                        TextScad = CellScad.AddText
                        TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TextScad.Style = StyleTesto_NormalPICCOLO
                        ' Each branch reads its own element type: ScadenzaFatturaVendita with
                        ' Importo here, FunzioniScadenziari.Scadenza with Importo in the schedule
                        ' branch, and FunzioniModalitaPagamento.Scadenza with ValoreRata and
                        ' ValoreIva in the calculated one.
                        Dim Scadenza As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = ScadList(0)
                        ' Stored instalments are printed without a sign: a negative Importo is
                        ' negated, so -150.00 shows as 150.00. The schedule branch and the
                        ' calculated branch below print their amounts as they come.
                        If Scadenza.Importo < 0 Then
                            ' DataScadenza must be exactly yyyyMMdd, or ParseExact throws and the
                            ' footer stops here. In the output format the "/" is replaced by the
                            ' current culture's date separator.
                            TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(Scadenza.Importo).ToString("N"))
                        Else
                            ' A newly built DateTimeFormatInfo is culture-independent, so the
                            ' yyyyMMdd parse behaves the same under any thread culture. Only the
                            ' dd/MM/yyyy output and the "N" amount follow the current culture.
                            ' Three spaces separate the date from the amount. An Importo of
                            ' exactly 0 is not negative, so it takes this branch.
                            TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        End If

                        ' Index 3 fills the second column of the first row, and index 6 below
                        ' fills the third.
                        If ScadList.Count >= 4 Then
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(34)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            ' Within a row block, Scadenza is reassigned rather than redeclared.
                            ' The entry already printed in the first cell is replaced by index 3
                            ' here and by index 6 further down.
                            Scadenza = ScadList(3)
                            If Scadenza.Importo < 0 Then
                                TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(Scadenza.Importo).ToString("N"))
                            Else
                                TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                            End If
                        Else
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            ' This blank is the first row's middle slot. It appears for one to
                            ' three entries, because index 3 needs four.
                            CellScad.Width = New Siberix.Report.RelativeWidth(34)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            ' A space-only cell keeps three cells in every row, so the columns
                            ' line up when there are fewer than nine dates.
                            TextScad.AddContent(" ")
                        End If

                        ' Index 6 exists only from seven entries up. Below that this slot gets a
                        ' blank, so the first row still has three cells.
                        If ScadList.Count >= 7 Then
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(34)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            Scadenza = ScadList(6)
                            If Scadenza.Importo < 0 Then
                                TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(Scadenza.Importo).ToString("N"))
                            Else
                                TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                            End If
                        Else
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(34)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            ' The first row's last slot is blank for one to six entries.
                            TextScad.AddContent(" ")
                        End If
                    End If
                    ' The second and third rows are added only when there are at least two and at
                    ' least three entries, so a single date gives a single row.
                    If ScadList.Count >= 2 Then
                        ' Scadenze Generate
                        RowScad = TableScad.AddRow
                        ' Scadenza
                        CellScad = RowScad.AddCell
                        ' The first date row uses relative widths of 34 and the later rows 33.
                        ' Within each row the three cells are equal, so the three columns stay the
                        ' same width.
                        CellScad.Paddings.Vertical = PaddingVert
                        CellScad.Paddings.Horizontal = PaddingOriz
                        CellScad.Width = New Siberix.Report.RelativeWidth(33)
                        TextScad = CellScad.AddText
                        TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TextScad.Style = StyleTesto_NormalPICCOLO
                        ' Scadenza is declared again in each row block because a Dim inside an If
                        ' block belongs to that block only. The first row's variable is not
                        ' visible here.
                        Dim Scadenza As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = ScadList(1)
                        If Scadenza.Importo < 0 Then
                            TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(Scadenza.Importo).ToString("N"))
                        Else
                            TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        End If
                        ' Index 4 needs five entries. With exactly five, this row shows entries 1
                        ' and 4 and a blank, and the third row shows entry 2 and two blanks.
                        If ScadList.Count >= 5 Then
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(33)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            Scadenza = ScadList(4)
                            If Scadenza.Importo < 0 Then
                                TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(Scadenza.Importo).ToString("N"))
                            Else
                                TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                            End If
                        Else
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(33)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            ' The second row's middle slot is blank for two to four entries.
                            TextScad.AddContent(" ")
                        End If

                        ' Index 7 needs eight entries. With exactly eight, the only blank left in
                        ' the whole grid is the last slot of the third row.
                        If ScadList.Count >= 8 Then
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(33)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            Scadenza = ScadList(7)
                            If Scadenza.Importo < 0 Then
                                TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(Scadenza.Importo).ToString("N"))
                            Else
                                TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                            End If
                        Else
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(33)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            ' The second row's last slot is blank for two to seven entries.
                            TextScad.AddContent(" ")
                        End If
                    End If
                    ' The third row takes indexes 2, 5 and 8, one from each column.
                    If ScadList.Count >= 3 Then
                        ' Scadenze Generate
                        RowScad = TableScad.AddRow
                        ' Scadenza
                        CellScad = RowScad.AddCell
                        CellScad.Paddings.Vertical = PaddingVert
                        CellScad.Paddings.Horizontal = PaddingOriz
                        CellScad.Width = New Siberix.Report.RelativeWidth(33)
                        TextScad = CellScad.AddText
                        TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TextScad.Style = StyleTesto_NormalPICCOLO
                        Dim Scadenza As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = ScadList(2)
                        If Scadenza.Importo < 0 Then
                            TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(Scadenza.Importo).ToString("N"))
                        Else
                            TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        End If
                        ' With exactly six entries, the third row shows entries 2 and 5, and each
                        ' of the three rows ends with a blank cell.
                        If ScadList.Count >= 6 Then
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(33)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            Scadenza = ScadList(5)
                            If Scadenza.Importo < 0 Then
                                TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(Scadenza.Importo).ToString("N"))
                            Else
                                TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                            End If
                        Else
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(33)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            ' The third row's middle slot is blank for three to five entries.
                            TextScad.AddContent(" ")
                        End If
                        ' With nine or more entries every slot is filled and no blank cells are
                        ' added.
                        If ScadList.Count >= 9 Then
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(33)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            Scadenza = ScadList(8)
                            If Scadenza.Importo < 0 Then
                                TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(Scadenza.Importo).ToString("N"))
                            Else
                                TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                            End If
                        Else
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(33)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            TextScad.AddContent(" ")
                        End If
                    End If
                ElseIf listScad IsNot Nothing AndAlso listScad.Count <> 0 Then
                    ' This test always holds here, because the ElseIf already required a non-empty
                    ' list. The three-by-three placement matches the stored branch, but there is
                    ' no sign test: Importo is printed as it is.
                    If listScad.Count >= 1 Then
                        ' Scadenze Generate
                        RowScad = TableScad.AddRow
                        ' Scadenza
                        CellScad = RowScad.AddCell
                        CellScad.Paddings.Vertical = PaddingVert
                        CellScad.Paddings.Horizontal = PaddingOriz
                        CellScad.Width = New Siberix.Report.RelativeWidth(34)
                        TextScad = CellScad.AddText
                        TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TextScad.Style = StyleTesto_NormalPICCOLO
                        ' An element that is not a FunzioniScadenziari.Scadenza throws on this
                        ' assignment and ends the footer, and so does a DataScadenza that is not
                        ' exactly yyyyMMdd.
                        Dim Scadenza As PWKernel.FunzioniScadenziari.Scadenza = listScad(0)
                        TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        If listScad.Count >= 4 Then
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(34)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            Scadenza = listScad(3)
                            TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        Else
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(34)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            TextScad.AddContent(" ")
                        End If

                        ' With six schedule entries, each of the three rows shows two dates (0 and
                        ' 3, then 1 and 4, then 2 and 5) followed by a blank cell.
                        If listScad.Count >= 7 Then
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(34)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            ' Entry 6 takes the first row's third column, the top of the last
                            ' column.
                            Scadenza = listScad(6)
                            TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        Else
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(34)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            TextScad.AddContent(" ")
                        End If
                    End If
                    ' The second row needs two entries. With a single schedule entry, the grid
                    ' stops after the heading and one date row.
                    If listScad.Count >= 2 Then
                        ' Scadenze Generate
                        RowScad = TableScad.AddRow
                        ' Scadenza
                        CellScad = RowScad.AddCell
                        CellScad.Paddings.Vertical = PaddingVert
                        CellScad.Paddings.Horizontal = PaddingOriz
                        CellScad.Width = New Siberix.Report.RelativeWidth(33)
                        TextScad = CellScad.AddText
                        TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TextScad.Style = StyleTesto_NormalPICCOLO
                        Dim Scadenza As PWKernel.FunzioniScadenziari.Scadenza = listScad(1)
                        TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        If listScad.Count >= 5 Then
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(33)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            Scadenza = listScad(4)
                            TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        Else
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(33)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            TextScad.AddContent(" ")
                        End If

                        ' Index 7 is the second row's third slot. With exactly seven entries it is
                        ' blank, while the first row's third slot already holds entry 6.
                        If listScad.Count >= 8 Then
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(33)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            Scadenza = listScad(7)
                            TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        Else
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(33)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            TextScad.AddContent(" ")
                        End If
                    End If

                    ' The third row, the fourth row of the grid counting the heading, exists only
                    ' from three schedule entries and begins with entry 2.
                    If listScad.Count >= 3 Then
                        ' Scadenze Generate
                        RowScad = TableScad.AddRow
                        ' Scadenza
                        CellScad = RowScad.AddCell
                        CellScad.Paddings.Vertical = PaddingVert
                        CellScad.Paddings.Horizontal = PaddingOriz
                        CellScad.Width = New Siberix.Report.RelativeWidth(33)
                        TextScad = CellScad.AddText
                        TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TextScad.Style = StyleTesto_NormalPICCOLO
                        Dim Scadenza As PWKernel.FunzioniScadenziari.Scadenza = listScad(2)
                        TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        If listScad.Count >= 6 Then
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(33)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            Scadenza = listScad(5)
                            TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        Else
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(33)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            TextScad.AddContent(" ")
                        End If
                        If listScad.Count >= 9 Then
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(33)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            Scadenza = listScad(8)
                            TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        Else
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(33)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            TextScad.AddContent(" ")
                        End If
                    End If
                Else
                    ' This runs only when neither the stored instalments nor the schedule has
                    ' entries. It must stay after the VAT loop, because TotaleImposta is only
                    ' complete there. The amount to split is Totale minus the advances summed
                    ' above, and the full VAT is passed separately.
                    listScad = FunzModPag.CalcoloScadenze(TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - TotaleAcconto, TotaleImposta, Intestatario.AttributiFinanziari, 0, 0)
                    ' A Nothing or empty result leaves only the heading in the due-date cell.
                    If listScad IsNot Nothing AndAlso listScad.Count > 0 Then
                        ' listScad now holds the calculated instalments, which replaced the empty
                        ' schedule list, so its elements are read as
                        ' FunzioniModalitaPagamento.Scadenza below.
                        If listScad.Count >= 1 Then
                            ' Scadenze Generate
                            RowScad = TableScad.AddRow
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(34)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            ' Only DataScadenza, ValoreRata and ValoreIva of each calculated
                            ' instalment are used here. The invoice date, payment terms,
                            ' AttributiFinanziari and the two trailing zeros go only to
                            ' CalcoloScadenze.
                            Dim Scadenza As PWKernel.FunzioniModalitaPagamento.Scadenza = listScad(0)
                            ' Each calculated instalment prints its share of the amount plus its
                            ' share of the VAT.
                            TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                            ' An instalment with ValoreRata 400.00 and ValoreIva 88.00 prints as
                            ' 488.00 in the culture's format.
                            If listScad.Count >= 4 Then
                                ' Scadenza
                                CellScad = RowScad.AddCell
                                CellScad.Paddings.Vertical = PaddingVert
                                CellScad.Paddings.Horizontal = PaddingOriz
                                CellScad.Width = New Siberix.Report.RelativeWidth(34)
                                TextScad = CellScad.AddText
                                TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextScad.Style = StyleTesto_NormalPICCOLO
                                Scadenza = listScad(3)
                                TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                            Else
                                ' Scadenza
                                CellScad = RowScad.AddCell
                                CellScad.Paddings.Vertical = PaddingVert
                                CellScad.Paddings.Horizontal = PaddingOriz
                                CellScad.Width = New Siberix.Report.RelativeWidth(34)
                                TextScad = CellScad.AddText
                                TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextScad.Style = StyleTesto_NormalPICCOLO
                                TextScad.AddContent(" ")
                            End If

                            ' As in the other branches, index 6 needs seven instalments; otherwise
                            ' the first row ends with a blank.
                            If listScad.Count >= 7 Then
                                ' Scadenza
                                CellScad = RowScad.AddCell
                                CellScad.Paddings.Vertical = PaddingVert
                                CellScad.Paddings.Horizontal = PaddingOriz
                                CellScad.Width = New Siberix.Report.RelativeWidth(34)
                                TextScad = CellScad.AddText
                                TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextScad.Style = StyleTesto_NormalPICCOLO
                                Scadenza = listScad(6)
                                TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                            Else
                                ' Scadenza
                                CellScad = RowScad.AddCell
                                CellScad.Paddings.Vertical = PaddingVert
                                CellScad.Paddings.Horizontal = PaddingOriz
                                CellScad.Width = New Siberix.Report.RelativeWidth(34)
                                TextScad = CellScad.AddText
                                TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextScad.Style = StyleTesto_NormalPICCOLO
                                TextScad.AddContent(" ")
                            End If
                        End If
                        ' A second calculated instalment opens the second row. A single instalment
                        ' leaves the grid with the heading and one date row.
                        If listScad.Count >= 2 Then
                            ' Scadenze Generate
                            RowScad = TableScad.AddRow
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(33)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            Dim Scadenza As PWKernel.FunzioniModalitaPagamento.Scadenza = listScad(1)
                            TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                            If listScad.Count >= 5 Then
                                ' Scadenza
                                CellScad = RowScad.AddCell
                                CellScad.Paddings.Vertical = PaddingVert
                                CellScad.Paddings.Horizontal = PaddingOriz
                                CellScad.Width = New Siberix.Report.RelativeWidth(33)
                                TextScad = CellScad.AddText
                                TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextScad.Style = StyleTesto_NormalPICCOLO
                                Scadenza = listScad(4)
                                TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                            Else
                                ' Scadenza
                                CellScad = RowScad.AddCell
                                CellScad.Paddings.Vertical = PaddingVert
                                CellScad.Paddings.Horizontal = PaddingOriz
                                CellScad.Width = New Siberix.Report.RelativeWidth(33)
                                TextScad = CellScad.AddText
                                TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextScad.Style = StyleTesto_NormalPICCOLO
                                TextScad.AddContent(" ")
                            End If

                            If listScad.Count >= 8 Then
                                ' Scadenza
                                CellScad = RowScad.AddCell
                                CellScad.Paddings.Vertical = PaddingVert
                                CellScad.Paddings.Horizontal = PaddingOriz
                                CellScad.Width = New Siberix.Report.RelativeWidth(33)
                                TextScad = CellScad.AddText
                                TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextScad.Style = StyleTesto_NormalPICCOLO
                                Scadenza = listScad(7)
                                TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                            Else
                                ' Scadenza
                                CellScad = RowScad.AddCell
                                CellScad.Paddings.Vertical = PaddingVert
                                CellScad.Paddings.Horizontal = PaddingOriz
                                CellScad.Width = New Siberix.Report.RelativeWidth(33)
                                TextScad = CellScad.AddText
                                TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextScad.Style = StyleTesto_NormalPICCOLO
                                TextScad.AddContent(" ")
                            End If
                        End If

                        ' The third grid row of dates exists only from three calculated
                        ' instalments and starts with instalment 2.
                        If listScad.Count >= 3 Then
                            ' Scadenze Generate
                            RowScad = TableScad.AddRow
                            ' Scadenza
                            CellScad = RowScad.AddCell
                            CellScad.Paddings.Vertical = PaddingVert
                            CellScad.Paddings.Horizontal = PaddingOriz
                            CellScad.Width = New Siberix.Report.RelativeWidth(33)
                            TextScad = CellScad.AddText
                            TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextScad.Style = StyleTesto_NormalPICCOLO
                            Dim Scadenza As PWKernel.FunzioniModalitaPagamento.Scadenza = listScad(2)
                            TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                            If listScad.Count >= 6 Then
                                ' Scadenza
                                CellScad = RowScad.AddCell
                                CellScad.Paddings.Vertical = PaddingVert
                                CellScad.Paddings.Horizontal = PaddingOriz
                                CellScad.Width = New Siberix.Report.RelativeWidth(33)
                                TextScad = CellScad.AddText
                                TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextScad.Style = StyleTesto_NormalPICCOLO
                                Scadenza = listScad(5)
                                TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                            Else
                                ' Scadenza
                                CellScad = RowScad.AddCell
                                CellScad.Paddings.Vertical = PaddingVert
                                CellScad.Paddings.Horizontal = PaddingOriz
                                CellScad.Width = New Siberix.Report.RelativeWidth(33)
                                TextScad = CellScad.AddText
                                TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextScad.Style = StyleTesto_NormalPICCOLO
                                TextScad.AddContent(" ")
                            End If
                            If listScad.Count >= 9 Then
                                ' Scadenza
                                CellScad = RowScad.AddCell
                                CellScad.Paddings.Vertical = PaddingVert
                                CellScad.Paddings.Horizontal = PaddingOriz
                                CellScad.Width = New Siberix.Report.RelativeWidth(33)
                                TextScad = CellScad.AddText
                                TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextScad.Style = StyleTesto_NormalPICCOLO
                                Scadenza = listScad(8)
                                TextScad.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                            Else
                                ' Scadenza
                                CellScad = RowScad.AddCell
                                CellScad.Paddings.Vertical = PaddingVert
                                CellScad.Paddings.Horizontal = PaddingOriz
                                CellScad.Width = New Siberix.Report.RelativeWidth(33)
                                TextScad = CellScad.AddText
                                TextScad.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextScad.Style = StyleTesto_NormalPICCOLO
                                TextScad.AddContent(" ")
                            End If
                        End If
                    End If

                End If

            End If

            ' Unsaved invoices still get the two total cells, left blank, so the row keeps the
            ' same four columns and borders.
            If TestataFattura.Chiave > 0 Then
                ' The label cell is the third outer cell, width 10. It uses a fixed padding of 3
                ' on each side rather than the values of 1 used elsewhere in the row.
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = Cell.AddText
                ' Right alignment pushes the label against the amount cell that follows.
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StyleTesto_Grassetto
                ' When no translation exists, the key text itself is printed.
                If Language.ContainsKey("totale") Then
                    ' The colon is added below as a second piece of content in the same text, so
                    ' the translated word and ": " stay together.
                    Text.AddContent(Language("totale"))
                Else
                    Text.AddContent("totale")
                End If

                Text.AddContent(": ")

                ' The amount cell is the only one with a right border, which closes the row on the
                ' right. It has no left border of its own.
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(15)
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                ' The amount is centred in the 8 pt normal style, beside the bold right-aligned
                ' label.
                Text.Style = StyleTesto_Normal

                ' The total is computed here as Totale plus the VAT summed in the breakdown, not
                ' read back from the invoice. With Totale 1000.00 and one 22% rate, the cell shows
                ' Valuta, a space and 1.220,00 under an Italian culture. The Decimal sum is turned
                ' into text and parsed back before it is formatted.
                Text.AddContent(TestataFattura.Valuta & " " & Decimal.Parse(TestataFattura.Totale + TotaleImposta).ToString("N2"))
            Else
                ' Unsaved invoices get the same two cells, with the same widths of 10 and 15,
                ' borders and paddings. The four relative widths therefore still add up to 100.
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StyleTesto_Grassetto

                ' The label holds a single space instead of the translated word and colon.
                Text.AddContent(" ")

                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(15)
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.Style = StyleTesto_Normal

                ' The amount cell also holds a single space, so neither the currency nor any
                ' amount is printed for an invoice without a positive Chiave.
                Text.AddContent(" ")
            End If
        Catch ex As Exception
            ' The exception is logged with the current user and is not rethrown.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
