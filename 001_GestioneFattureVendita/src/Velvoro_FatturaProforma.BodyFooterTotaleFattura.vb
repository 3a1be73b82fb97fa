' Builds the closing block of a pro-forma invoice PDF by appending rows to a report table the
' caller supplies. The first two rows form a signature strip: preparer, preparation date, company
' name, and a totals block with the net, one VAT line per rate and the grand total. A fixed-height
' row follows with three parts: a nested VAT breakdown table with any exemption note, a nested
' due-date grid, and either an approval box or two blank cells. VAT is recomputed from the taxable
' amounts by reading each code's rate from an_assogiva. The VAT total from the totals block feeds
' the due-date calculation when no stored due dates exist. Rows and cells are added in reading
' order, so a failure part-way leaves the footer cut off at that point.
Imports System.Web.UI
Imports System.Web.HttpContext
Imports System.Web.HttpServerUtility
Imports System.Web.UI.WebControls
Imports System.Web.Mail
Imports System.Data.Odbc
Imports System.Web
Imports Siberix.Report
Imports System.Data.SqlClient
Imports System.Math
Imports Siberix.Report.Text
Imports Siberix.Report.Table

Imports TelnoVan

Imports PWKernel
Imports PWKernel.Utility
Imports PWKernel.Utility.Utility
Imports PWKernel.GestioneAziendale
Imports PWKernel.GestioneCongelamentoFattureVendita
Imports PWKernel.CustomFiles
Imports PWKernel.GestioneCorrispettivi
Imports PWKernel.GestioneAcquisizioneDate

Imports PWKernel.GestioneValuta
Imports PWKernel.GestioneClienti
Imports PWKernel.GestioneListini
Imports PWKernel.GestioneLingue
Imports PWKernel.GestioneClientiFornitori
Imports PWKernel.GestioneMagazzino
Imports PWKernel.GestioneMovimentoMagazzino
Imports PWKernel.GestioneFatture
Imports PWKernel.GestioneCatServizi
Imports PWKernel.GestioneElementi
Imports PWKernel.GestioneFatture.FatturaElettronica
Imports PWKernel.GestioneScadenziario
Imports PWKernel.GestioneFattureProForma
Imports PWKernel.GestioneArchiviDocumentali
Imports GestioneFattureVendita.Utility

Partial Public Class Velvoro_FatturaProForma
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Appends three outer rows to Table: captions, their values with the totals, then the VAT,
    ''' due-date and approval boxes. ElencoImponibili is keyed by the code looked up in an_assogiva,
    ''' with the taxable amount as value, and may be Nothing. Intestatario is read only for its
    ''' financial attributes, which reach the computed due dates. Every query and lookup below runs
    ''' on DBData, so it must already be open, apart from the preparer lookup, which goes through
    ''' Login.DBString.
    ''' </summary>
    Private Sub PDF_Body_Footer_TotaleFattura(ByRef DBData As OdbcConnection, ByRef Table As ITable, ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
        Try
            ' Styles are created afresh on each call. StyleBbig (Arial 8) carries the captions,
            ' the values and both nested tables. StyleTF and StyleTFBold (Arial 10) carry the
            ' totals block and the company name. StyleBTiny (Arial 6) sets the approval caption,
            ' and StyleBbold sets the blank cell that replaces it.
            Dim StyleBbold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleBbig As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StyleBsmall As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)
            Dim StyleBTiny As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)
            Dim StyleTFBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleTFUnderLine As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            Dim StyleTF As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10), Siberix.Graphics.Brushes.Black)
            Dim StyleTB8Bold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleTB8Underline As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            Dim StyleTB7 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)
            Dim StyleTBsmall As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)
            ' This row is added before the company header check below. When that check throws, the
            ' footer is left with this one empty row.
            Dim Row As IRow = Table.AddRow()
            ' Row, Cell and Text are reused for every outer row and cell. Each assignment moves
            ' them on, so code that adds to one must run before the next AddRow or AddCell
            ' replaces it.
            Dim Cell As ICell

            ' ASSPW is used only to read the company header just below.
            Dim ASSPW As New FunzioniPegasoWeb(Login)
            ' The company header is read for Login.Azienda. Its RagioneSociale is printed in bold
            ' next to the totals.
            Dim Intestazione As FunzioniPegasoWeb.IntestazioneAzienda = ASSPW.RecuperaIntestazioneAzienda(Login.Azienda)
            ' The header counts as missing when its Codice is Nothing or blank. The exception is
            ' caught by this method's own handler, which only logs it, so nothing after this point
            ' is drawn.
            If If(Intestazione.Codice, "").Trim = "" Then
                ' The message ends with Login.Azienda, so the logged entry names the company whose
                ' header could not be read.
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If
            ' First cell of the caption row. The borders here (left on this cell, top on all
            ' three, right on the last) open a box that the value row below continues with left
            ' and right edges only.
            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(26)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 5
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim Text As IText
            Text = Cell.AddText
            ' Captions sit at the near edge. The values under them in the next row are pushed to
            ' the far edge of the same width.
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Text.Style = StyleBbig
            ' When the language dictionary has no entry for a key, the key itself is printed as
            ' the label. Every label below uses the same fallback.
            If Language.ContainsKey("report_preparatoda") Then
                Text.AddContent(Language("report_preparatoda"))
            Else
                Text.AddContent("report_preparatoda")
            End If

            ' Widths in the first row are 26 + 26 + 48 = 100. The signature cell's 48 spans the
            ' company name and totals cells of the next row (18 + 30).
            Cell = Row.AddCell()
            ' The date caption cell has only a top border. The box's side edges come from the
            ' first and last cells of the row.
            Cell.Width = New Siberix.Report.RelativeWidth(26)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 5
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Text.Style = StyleBbig
            If Language.ContainsKey("report_data") Then
                Text.AddContent(Language("report_data"))
            Else
                Text.AddContent("report_data")
            End If

            Cell = Row.AddCell()
            ' The right border on this last caption cell closes the box on the right. The value
            ' row repeats it on its own last cell.
            Cell.Width = New Siberix.Report.RelativeWidth(48)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Text.Style = StyleBbig
            If Language.ContainsKey("report_firma") Then
                Text.AddContent(Language("report_firma"))
            Else
                Text.AddContent("report_firma")
            End If

            ' The second row holds the values for the labels above: preparer, date, then the
            ' company name and totals under the signature label.
            Row = Table.AddRow()
            ' In the value row only the first cell (left) and the last cell (right) have borders,
            ' with none on top or bottom. The row therefore reads as the lower half of the caption
            ' box, and the fixed-height row's top borders close it.
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(26)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Text.Style = StyleBbig
            ' The preparer code is looked up in an_utenti by CODICE and shown as first name, a
            ' space, then last name. A blank code leaves the cell empty and skips the lookup.
            If If(TestataFattura.PreparatoUser, "").Trim <> "" Then
                ' The select expression builds the full name inside the query, so a user whose
                ' NOME and COGNOME are both present prints as two words with one space between
                ' them. If the lookup returns Nothing, the ToString call throws and the handler
                ' ends the footer here.
                Text.AddContent(Utility.GetCodeValue(Login.DBString, "an_utenti", If(TestataFattura.PreparatoUser, "").Trim, "CODICE", "CONCAT(NOME,' ',COGNOME)", False).ToString)
            Else
                Text.AddContent("")
            End If

            ' Date value cell, sitting under the date caption with no borders of its own.
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(26)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Text.Style = StyleBbig
            ' PreparatoData is expected as yyyyMMdd, and the cell stays empty unless
            ' Utility.IsDate accepts the value. A fresh DateTimeFormatInfo keeps the parse
            ' independent of the server culture. In the output pattern "/" is replaced by the
            ' current culture's date separator, not kept as a literal slash.
            If Utility.IsDate(If(CStr(TestataFattura.PreparatoData), "").Trim) Then
                ' Day, month and year are reordered from the stored year-month-day digits. If
                ' Utility.IsDate accepts a value that is not exactly eight digits in that order,
                ' ParseExact throws and the handler ends the footer at this cell.
                Text.AddContent(System.DateTime.ParseExact(TestataFattura.PreparatoData, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            Else
                Text.AddContent("")
            End If

            ' Widths in this row are 26 + 26 + 18 + 30 = 100.
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(18)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            ' The company name is centred in bold Arial 10, which is larger than the 8-point
            ' values beside it.
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleTFBold
            Text.AddContent(Intestazione.RagioneSociale)
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleBbig

            Cell = Row.AddCell()
            ' This totals cell sets only a right border and gets no paddings or vertical
            ' alignment, unlike its neighbours. Its content therefore starts at the top of the
            ' cell.
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' One text block holds the whole totals area: the net, one line per positive VAT rate,
            ' then the grand total. Each line after the first starts with Environment.NewLine
            ' appended to the same block.
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Text.Style = StyleTF
            ' This label is a literal and does not go through the language dictionary, unlike the
            ' other captions.
            Text.AddContent("Total Net: ")
            ' Totals use NumeroDecimaliTotali decimal places. The breakdown table below instead
            ' uses the "N" default of the current culture, so the two can show different precision
            ' for the same amount.
            Text.AddContent(" " & Double.Parse(TestataFattura.Totale).ToString("N" & NumeroDecimaliTotali))
            ' TotaleIvaDefault is the running VAT over every positive rate. It is read twice: in
            ' the grand total below, and as the VAT argument of CalcoloScadenze when the due dates
            ' have to be computed. Two rates giving 220.00 and 10.00 leave it at 230.00.
            Dim TotaleIvaDefault As Decimal = 0
            ' With no taxable list, the totals block shows only the net, and the grand total
            ' equals the net.
            If Not ElencoImponibili Is Nothing Then
                ' dic.Current returns the Hashtable entry as a DictionaryEntry, boxed into the
                ' Object variable below.
                Dim dic As IDictionaryEnumerator = ElencoImponibili.GetEnumerator()
                While dic.MoveNext()
                    Dim Elemento As Object = dic.Current
                    ' Only rates with a positive taxable amount get a line here and count towards
                    ' the VAT total; zero and negative entries are skipped. Elemento is typed
                    ' Object, so key and value are resolved late, at run time, from the Hashtable
                    ' entry.
                    If Elemento.value > 0 Then
                        ' Catalogo is the rate's DESCRIZIONE in an_assogiva. It is used only in
                        ' the caption of this VAT line.
                        Dim Catalogo As String = Utility.GetCodeValue(DBData, "an_assogiva", Elemento.key, "CODICE", "DESCRIZIONE", False)
                        ' Each positive rate adds a line made of "Total", the code, a dash, the
                        ' description and a colon, followed by the rounded VAT amount.
                        Text.AddContent(Environment.NewLine & "Total " & Elemento.key.ToString & " - " & Catalogo & " : ")
                        Dim Imponibile As Decimal = Elemento.value
                        ' ALIQUOTA is treated as a percentage: the division by 100 below turns a
                        ' stored 22 into 22 per cent of the taxable amount.
                        Dim AliquotaIva As Decimal = Utility.GetCodeValue(DBData, "an_assogiva", Elemento.key, "CODICE", "ALIQUOTA", True)
                        ' VAT per rate is rounded to 2 decimals with midpoints away from zero.
                        ' Taxable 1234.56 at 22 gives 12.3456 * 22 = 271.6032, shown as 271.60.
                        ' Taxable 0.25 at 10 gives 0.025, which becomes 0.03 here where banker's
                        ' rounding would give 0.02. Each rate is rounded before summing, so the
                        ' VAT total can differ by cents from rounding the sum once.
                        Dim TotaleIva As Decimal = Math.Round(((Imponibile / 100) * AliquotaIva), 2, MidpointRounding.AwayFromZero)
                        ' The already-rounded per-rate amounts are added up. When
                        ' NumeroDecimaliTotali is at least 2, the VAT part of the grand total
                        ' therefore equals the sum of the VAT lines printed above it.
                        TotaleIvaDefault = TotaleIvaDefault + TotaleIva
                        ' Double.Parse receives the Decimal, which VB first turns into a string in
                        ' the current culture before parsing it back. The result is shown with
                        ' NumeroDecimaliTotali decimals, so 271.60 prints as 271.60 with 2 and as
                        ' 272 with 0.
                        Text.AddContent(" " & Double.Parse(TotaleIva).ToString("N" & NumeroDecimaliTotali))
                    End If
                End While
            End If
            Text.Style = StyleTFBold
            Text.AddContent(Environment.NewLine & "Total: ")
            ' The grand total is the net plus the summed rounded VAT, with TestataFattura.Valuta
            ' in front. Net 1000.00 with 220.00 VAT at one rate prints the currency, then
            ' 1,220.00, with separators per culture.
            Text.AddContent(" " & TestataFattura.Valuta & " " & Double.Parse(TotaleIvaDefault + TestataFattura.Totale).ToString("N" & NumeroDecimaliTotali))

            ' The height is fixed at 50 for the VAT breakdown, due dates and approval cells,
            ' whatever the number of VAT rates or due dates.
            Row = Table.AddRow
            Row.Height = New FixedHeight(50)
            ' First cell of the fixed-height row is the VAT box, weighted 33, with top, left and
            ' bottom borders. Its right edge comes from the left border of the due-date cell next
            ' to it.
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(33)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            ' Nested table for the VAT breakdown: a heading row with rate, taxable and tax
            ' captions weighted 50, 25 and 25. Below it come one row per rate and, when present,
            ' the exemption note.
            Dim Table1 As ITable = Cell.AddTable()
            ' The nested table sits inside this cell, so its relative weights share out the cell's
            ' width, not the footer's.
            Dim Row1 As IRow = Table1.AddRow()
            Dim Cell1 As ICell
            ' Text1 serves every text block inside both nested tables, the VAT breakdown and the
            ' due-date grid.
            Dim Text1 As IText = Nothing

            ' The heading weights of 50, 25 and 25 are repeated on every rate row below, so the
            ' description, taxable and VAT columns line up under their captions.
            Cell1 = Row1.AddCell()
            Cell1.Paddings.Vertical = 1
            Cell1.Paddings.Horizontal = 1
            Cell1.Width = New Siberix.Report.RelativeWidth(50)
            Text1 = Cell1.AddText
            Text1.Style = StyleBbig
            If Language.ContainsKey("htpdoc_iva") Then
                Text1.AddContent(Language("htpdoc_iva"))
            Else
                Text1.AddContent("htpdoc_iva")
            End If

            Cell1 = Row1.AddCell()
            Cell1.Paddings.Vertical = 1
            Cell1.Paddings.Horizontal = 1
            Cell1.Width = New Siberix.Report.RelativeWidth(25)
            ' This heading writes through the outer Text variable rather than Text1. From here on
            ' Text refers to this heading, not to the totals block, and the approval branch later
            ' reassigns it again.
            Text = Cell1.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Text.Style = StyleBbig
            If Language.ContainsKey("htpdoc_imponibile") Then
                Text.AddContent(Language("htpdoc_imponibile"))
            Else
                Text.AddContent("htpdoc_imponibile")
            End If

            Cell1 = Row1.AddCell()
            Cell1.Paddings.Vertical = 1
            Cell1.Paddings.Horizontal = 1
            Cell1.Width = New Siberix.Report.RelativeWidth(25)
            Text = Cell1.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Text.Style = StyleBbig
            If Language.ContainsKey("htpdoc_imposta") Then
                Text.AddContent(Language("htpdoc_imposta"))
            Else
                Text.AddContent("htpdoc_imposta")
            End If

            ' Rate rows need a list that is not Nothing. With Nothing, the breakdown keeps only
            ' its heading row and, when one applies, the exemption note.
            If Not ElencoImponibili Is Nothing Then

                ' Ass holds the current code's DESCRIZIONEAGGIUNTIVA and is overwritten on each
                ' pass of the loop.
                Dim Ass As String
                ' Hashtable enumeration order is unspecified, so rate rows are not sorted by code.
                ' Both loops read the same table, though, so they visit the entries in the same
                ' order.
                For Each Elemento As Object In ElencoImponibili
                    ' Unlike the totals loop above, every non-blank key is listed here, including
                    ' entries whose taxable amount is zero or negative.
                    If If(Elemento.key.ToString(), "").Trim <> "" Then

                        ' Each listed code gets its own row of three cells: the code with its
                        ' description, the taxable amount, then the VAT.
                        Row1 = Table1.AddRow()
                        Cell1 = Row1.AddCell()
                        Cell1.Paddings.Vertical = 1
                        Cell1.Paddings.Horizontal = 1
                        ' The 50 weight matches the rate heading cell above, keeping this
                        ' description under its caption.
                        Cell1.Width = New Siberix.Report.RelativeWidth(50)
                        Text1 = Cell1.AddText
                        Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                        Text1.Style = StyleBbig

                        ' Appending "" turns a Nothing lookup result into an empty string before
                        ' the blank test.
                        Ass = Utility.GetCodeValue(DBData, "an_assogiva", Elemento.key.ToString(), "CODICE", "DESCRIZIONEAGGIUNTIVA", True) & ""
                        If If(Ass, "").Trim <> "" Then
                            ' With an additional description, the cell uses rich content so the
                            ' "<br>" splits it into two lines: the code with the additional
                            ' description, then the description.
                            Text1.AddRichContent(Elemento.key.ToString() & " - " & Ass & "<br>" & Utility.GetCodeValue(DBData, "an_assogiva", Elemento.key, "CODICE", "DESCRIZIONE", True).ToString)
                        Else
                            ' Without an additional description, the cell shows the code, a dash
                            ' and DESCRIZIONE on one line as plain content. A Nothing lookup
                            ' result would make ToString throw, and the footer would stop at this
                            ' row.
                            Text1.AddContent(Elemento.key.ToString() & " - " & Utility.GetCodeValue(DBData, "an_assogiva", Elemento.key, "CODICE", "DESCRIZIONE", True).ToString)
                        End If

                        Dim TOTALE As Decimal = Elemento.value
                        ' ALIQUOTA is looked up again for each row here; the value read in the
                        ' totals loop is not reused.
                        Dim PERCUALIQUOTA As Decimal = Utility.GetCodeValue(DBData, "an_assogiva", Elemento.key, "CODICE", "ALIQUOTA", True)

                        ' This repeats the totals block's formula and midpoint rule, so for a
                        ' positive rate the amount computed here matches the one computed there. A
                        ' negative taxable amount gives a negative VAT: -100.00 at 22 gives
                        ' -22.00, and it is listed because this loop does not filter by value.
                        Dim TOTALEIVA As Decimal = Math.Round(((TOTALE / 100) * PERCUALIQUOTA), 2, MidpointRounding.AwayFromZero)

                        ' Taxable column, weighted 25 to match its heading.
                        Cell1 = Row1.AddCell()
                        Cell1.Paddings.Vertical = 1
                        Cell1.Paddings.Horizontal = 1
                        Cell1.Width = New Siberix.Report.RelativeWidth(25)
                        Text1 = Cell1.AddText
                        Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                        Text1.Style = StyleBbig
                        ' "N" with no precision follows the current culture's default number of
                        ' decimals.
                        Text1.AddContent(TOTALE.ToString("N"))

                        ' VAT column, weighted 25 to match its heading.
                        Cell1 = Row1.AddCell()
                        Cell1.Paddings.Vertical = 1
                        Cell1.Paddings.Horizontal = 1
                        Cell1.Width = New Siberix.Report.RelativeWidth(25)
                        Text1 = Cell1.AddText
                        Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                        Text1.Style = StyleBbig
                        ' Shown in the same culture-default N format as the taxable column beside
                        ' it. An amount of 271.60 therefore appears with that culture's group and
                        ' decimal separators, whatever NumeroDecimaliTotali is.
                        Text1.AddContent(TOTALEIVA.ToString("N"))
                    End If
                Next
            End If

            ' inizio inserimento dichiarazioni di esenzione
            Dim DichiarazioneEsenzione As New FunzioniElementi.DichiarazioneEsenzione

            ' The declaration is loaded only for a positive EsenzioneIVA. Otherwise the instance
            ' constructed just above is the one tested.
            If TestataFattura.EsenzioneIVA > 0 Then
                ' PrelevaDichiarazioneEsenzione replaces the instance created above with the
                ' declaration stored under EsenzioneIVA, read through DBData.
                DichiarazioneEsenzione = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIVA)
            End If

            ' The note is shown only when the declaration has a positive Codice. It goes into the
            ' VAT breakdown table as a single full-width row under the rates.
            If DichiarazioneEsenzione.Codice > 0 Then
                Row1 = Table1.AddRow
                Cell1 = Row1.AddCell()
                Cell1.Paddings.Vertical = 1
                Cell1.Paddings.Horizontal = 1
                ' Weight 100 in a one-cell row lets the note spread over the full width of the
                ' breakdown table rather than a single column.
                Cell1.Width = New Siberix.Report.RelativeWidth(100)
                Text1 = Cell1.AddText
                Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                Text1.Style = StyleBbig
                ' Nota is added as plain content, unlike the rich content used for rates with an
                ' additional description.
                Text1.AddContent(DichiarazioneEsenzione.Nota)
            End If

            ' Fine inserimento dichiarazioni di esenzione

            Cell = Row.AddCell()
            ' This is the middle cell of the fixed-height row. The widths come to 33 + 42 + 25 =
            ' 100 with the approval box, and 33 + 42 + 10 + 15 = 100 without it.
            Cell.Width = New Siberix.Report.RelativeWidth(42)
            ' Cell is added to Row, which still refers to the fixed-height row. The nested VAT
            ' table above added rows only through Table1 and Row1, so the outer row was left as it
            ' was.
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            ' Table1 is pointed at a new nested table for the due dates. The VAT table built above
            ' stays attached to its own cell.
            Table1 = Cell.AddTable()
            Row1 = Table1.AddRow()

            ' The due-date heading spans the whole nested table, above the grid of dates.
            Cell1 = Row1.AddCell()
            ' The heading row has a single cell of weight 100, while the grid rows below have
            ' three cells of 34 or 33 each.
            Cell1.Paddings.Vertical = 1
            Cell1.Paddings.Horizontal = 1
            Cell1.Width = New Siberix.Report.RelativeWidth(100)
            Text1 = Cell1.AddText
            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Text1.Style = StyleBbig
            If Language.ContainsKey("htpdoc_scadenze") Then
                Text1.AddContent(Language("htpdoc_scadenze"))
            Else
                Text1.AddContent("htpdoc_scadenze")
            End If

            ' Used only when neither stored list has entries and the dates must be computed from
            ' the payment terms.
            Dim ScadDocProfd As New FunzioniModalitaPagamento(Login)

            ' Ricavare le scadenza dì una fattura
            Dim CoeffIntestatario As Integer = 1

            ' Due dates are filled in only for an invoice with a positive Chiave. Otherwise the
            ' box holds just its heading.
            If TestataFattura.Chiave > 0 Then
                ' ODBC parameters are positional. The "?" takes the first parameter added, and the
                ' name given to AddWithValue plays no part in binding.
                Dim SelBollo As String = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA=?"

                ' The command runs on the caller's connection. The key is sent as text through
                ' CStr to fill the single positional parameter.
                Dim cmdbollo As New OdbcCommand(SelBollo)
                cmdbollo.Connection = DBData
                cmdbollo.Parameters.AddWithValue("CHIAVEFATTURA", CStr(TestataFattura.Chiave))
                ' For this aggregate query, ExecuteScalar returns the single sum of VALORE over
                ' the rows linked to this invoice.
                Dim resultbollo = cmdbollo.ExecuteScalar()
                ' total starts at 0, so an invoice with no linked rows subtracts nothing from the
                ' net when due dates are computed.
                Dim total As Decimal = 0
                ' SUM returns NULL when no rows match, which arrives as DBNull.Value, so the total
                ' stays 0. This sum is read only when the due dates are computed from the payment
                ' terms.
                If resultbollo IsNot DBNull.Value Then
                    ' CDec converts the provider's numeric result. The value matters only in the
                    ' computed branch, where it is taken off the net.
                    total = CDec(resultbollo)
                End If

                ' ScadDocFin reads the scheduler's due dates for this invoice key.
                Dim ScadDocFin As New FunzioniScadenziari(Login)
                ' Fetched before the branch below, but read only when the pro-forma has no stored
                ' due dates.
                Dim ScadenzeFatturaTotale = ScadDocFin.PrelevaScadenzeFattura(DBData, TestataFattura.Chiave, PWKernel.FunzioniScadenziari.TipoScadenziario.Cliente)
                Dim ScadenzeFatturaRimanenze = FunzioniFattureProforma.RecuperaListaScadenzeFatturaProforma(DBData, TestataFattura.Chiave)
                ' The source order is the pro-forma's own due dates first, then the scheduler's
                ' dates for the same key, then dates computed from the payment terms. The first
                ' non-empty list is used and the others are not merged in.
                If Not ScadenzeFatturaRimanenze Is Nothing AndAlso ScadenzeFatturaRimanenze.Count > 0 Then

                    ' Due dates fill a grid of up to three rows by three columns, filled down each
                    ' column: row 1 holds items 1, 4 and 7, row 2 items 2, 5 and 8, row 3 items 3,
                    ' 6 and 9. Items after the ninth are not shown. With 5 dates, row 1 shows 1
                    ' and 4, row 2 shows 2 and 5, row 3 shows 3, and each empty slot gets a single
                    ' space.
                    If ScadenzeFatturaRimanenze.Count >= 1 Then
                        ' Row 1 is built in full before row 2 starts, which is why its three cells
                        ' read indices 0, 3 and 6 of the zero-based list. Inside the non-empty
                        ' check Count >= 1 always holds, so this row is always built in this
                        ' branch.
                        Row1 = Table1.AddRow()

                        Cell1 = Row1.AddCell()
                        Cell1.Paddings.Vertical = 1
                        Cell1.Paddings.Horizontal = 1
                        Cell1.Width = New Siberix.Report.RelativeWidth(34)
                        Text1 = Cell1.AddText
                        Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                        Text1.Style = StyleBbig

                        ' CType requires each list element to be a ScadenzaFatturaProforma. An
                        ' element of another type raises InvalidCastException, and the handler
                        ' ends the footer here.
                        Dim Scadenza As FunzioniFattureProforma.ScadenzaFatturaProforma = CType(ScadenzeFatturaRimanenze(0), FunzioniFattureProforma.ScadenzaFatturaProforma)
                        ' Negative amounts are printed without their sign. DataScadenza must be
                        ' exactly yyyyMMdd. Any other value makes ParseExact throw, and the
                        ' handler at the end stops the footer at that point.
                        If Scadenza.Importo < 0 Then
                            ' Each cell reads as the date in day/month/year order, three spaces,
                            ' then the amount in the culture's default N format. An Importo of
                            ' -1234.5 appears as 1,234.50 under a culture such as en-US.
                            Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ((-1) * Scadenza.Importo).ToString("N"))
                        Else
                            Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        End If

                        ' Every slot is guarded by Count >= index + 1, so index 3 is read only
                        ' when a fourth date exists. With one to three dates, row 1 column 2 gets
                        ' the placeholder instead.
                        If ScadenzeFatturaRimanenze.Count >= 4 Then
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(34)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig

                            Scadenza = CType(ScadenzeFatturaRimanenze(3), FunzioniFattureProforma.ScadenzaFatturaProforma)
                            If Scadenza.Importo < 0 Then
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ((-1) * Scadenza.Importo).ToString("N"))
                            Else
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                            End If
                        Else
                            ' A placeholder cell holding a space keeps three cells in every row,
                            ' so columns stay aligned with the rows above and below.
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(34)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig
                            Text1.AddContent(" ")
                        End If


                        ' INSERIMENTO SOLO LE SCADENZE PARTENDO DALLA SETTIMA
                        If ScadenzeFatturaRimanenze.Count >= 7 Then
                            ' Column 3 of row 1 holds the seventh due date.
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(34)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig

                            Scadenza = CType(ScadenzeFatturaRimanenze(6), FunzioniFattureProforma.ScadenzaFatturaProforma)
                            If Scadenza.Importo < 0 Then
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ((-1) * Scadenza.Importo).ToString("N"))
                            Else
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                            End If
                        Else
                            ' With fewer than seven stored dates, row 1 column 3 holds only a
                            ' space.
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(34)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig
                            Text1.AddContent(" ")
                        End If

                    End If

                    If ScadenzeFatturaRimanenze.Count >= 2 Then
                        ' Row 2 holds items 2, 5 and 8. Row 1 cells are weighted 34 and rows 2 and
                        ' 3 use 33. Within a row all three cells are equal, so the weights only
                        ' matter relative to each other.
                        Row1 = Table1.AddRow()

                        Cell1 = Row1.AddCell()
                        Cell1.Paddings.Vertical = 1
                        Cell1.Paddings.Horizontal = 1
                        Cell1.Width = New Siberix.Report.RelativeWidth(33)
                        Text1 = Cell1.AddText
                        Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                        Text1.Style = StyleBbig

                        ' Scadenza is declared again in each row block. A Dim inside an If is
                        ' scoped to that block, so the three declarations do not clash.
                        Dim Scadenza As FunzioniFattureProforma.ScadenzaFatturaProforma = CType(ScadenzeFatturaRimanenze(1), FunzioniFattureProforma.ScadenzaFatturaProforma)
                        If Scadenza.Importo < 0 Then
                            Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ((-1) * Scadenza.Importo).ToString("N"))
                        Else
                            Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        End If

                        ' Index 4, the fifth date, goes in row 2 column 2. With two to four dates
                        ' that slot stays blank.
                        If ScadenzeFatturaRimanenze.Count >= 5 Then
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(33)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig

                            Scadenza = CType(ScadenzeFatturaRimanenze(4), FunzioniFattureProforma.ScadenzaFatturaProforma)
                            If Scadenza.Importo < 0 Then
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ((-1) * Scadenza.Importo).ToString("N"))
                            Else
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                            End If
                        Else
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(33)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig
                            Text1.AddContent(" ")
                        End If


                        ' INSERIMENTO SOLO LA SCADENZA 8 
                        If ScadenzeFatturaRimanenze.Count >= 8 Then
                            ' Index 7, the eighth date, fills row 2 column 3. With two to seven
                            ' dates that slot holds a space.
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(33)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig

                            Scadenza = CType(ScadenzeFatturaRimanenze(7), FunzioniFattureProforma.ScadenzaFatturaProforma)
                            If Scadenza.Importo < 0 Then
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ((-1) * Scadenza.Importo).ToString("N"))
                            Else
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                            End If
                        Else
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(33)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig
                            Text1.AddContent(" ")
                        End If

                    End If

                    If ScadenzeFatturaRimanenze.Count >= 3 Then
                        ' Row 3 holds items 3, 6 and 9. It is built only with at least three
                        ' dates, so with one or two dates the grid has fewer rows.
                        Row1 = Table1.AddRow()

                        Cell1 = Row1.AddCell()
                        Cell1.Paddings.Vertical = 1
                        Cell1.Paddings.Horizontal = 1
                        Cell1.Width = New Siberix.Report.RelativeWidth(33)
                        Text1 = Cell1.AddText
                        Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                        Text1.Style = StyleBbig

                        ' Index 2, the third date, always opens row 3, because this block runs
                        ' only when that date exists.
                        Dim Scadenza As FunzioniFattureProforma.ScadenzaFatturaProforma = CType(ScadenzeFatturaRimanenze(2), FunzioniFattureProforma.ScadenzaFatturaProforma)
                        If Scadenza.Importo < 0 Then
                            Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ((-1) * Scadenza.Importo).ToString("N"))
                        Else
                            Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        End If

                        ' Index 5, the sixth date, goes in row 3 column 2. With three to five
                        ' dates that slot stays blank.
                        If ScadenzeFatturaRimanenze.Count >= 6 Then
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(33)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig

                            Scadenza = CType(ScadenzeFatturaRimanenze(5), FunzioniFattureProforma.ScadenzaFatturaProforma)
                            If Scadenza.Importo < 0 Then
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ((-1) * Scadenza.Importo).ToString("N"))
                            Else
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                            End If
                        Else
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(33)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig
                            Text1.AddContent(" ")
                        End If

                        ' inserimento della nona scadenza 
                        If ScadenzeFatturaRimanenze.Count >= 9 Then
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(33)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig

                            Scadenza = CType(ScadenzeFatturaRimanenze(8), FunzioniFattureProforma.ScadenzaFatturaProforma)
                            If Scadenza.Importo < 0 Then
                                ' When the ninth date is present it sits in the last column of row
                                ' 3.
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ((-1) * Scadenza.Importo).ToString("N"))
                            Else
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                            End If
                        Else
                            ' With exactly eight dates this is the only blank slot in the grid.
                            ' Rows 1 and 2 are full, and row 3 holds the third and sixth dates.
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(33)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig
                            Text1.AddContent(" ")
                        End If

                    End If

                ElseIf Not ScadenzeFatturaTotale Is Nothing AndAlso ScadenzeFatturaTotale.Count <> 0 Then

                    ' This uses the same three-by-three, column-first layout as above, reading
                    ' scheduler entries.
                    If ScadenzeFatturaTotale.Count >= 1 Then
                        ' Row 1 of the scheduler grid reads indices 0, 3 and 6: the first, fourth
                        ' and seventh entries. As in the branch above, Count >= 1 always holds
                        ' inside the non-empty check.
                        Row1 = Table1.AddRow()

                        Cell1 = Row1.AddCell()
                        Cell1.Paddings.Vertical = 1
                        Cell1.Paddings.Horizontal = 1
                        Cell1.Width = New Siberix.Report.RelativeWidth(34)
                        Text1 = Cell1.AddText
                        Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                        Text1.Style = StyleBbig

                        ' Elements are cast to FunzioniScadenziari.Scadenza. A failed cast ends
                        ' the footer through the handler, as with the pro-forma list.
                        Dim Scadenza As FunzioniScadenziari.Scadenza = CType(ScadenzeFatturaTotale(0), FunzioniScadenziari.Scadenza)
                        ' Negative scheduler amounts are shown as their absolute value, the same
                        ' as for stored pro-forma dates.
                        If Scadenza.Importo < 0 Then
                            Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ((-1) * Scadenza.Importo).ToString("N"))
                        Else
                            Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        End If

                        ' Fourth scheduler entry in row 1 column 2, or a single space when the
                        ' list has three or fewer.
                        If ScadenzeFatturaTotale.Count >= 4 Then
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(34)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig

                            Scadenza = CType(ScadenzeFatturaTotale(3), FunzioniScadenziari.Scadenza)
                            If Scadenza.Importo < 0 Then
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ((-1) * Scadenza.Importo).ToString("N"))
                            Else
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                            End If
                        Else
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(34)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig
                            Text1.AddContent(" ")
                        End If

                        ' INSERIMENTO SOLO LE SCADENZE PARTENDO DALLA SETTIMA
                        If ScadenzeFatturaTotale.Count >= 7 Then
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(34)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig

                            ' Row 1 column 3 of the scheduler grid. Its DataScadenza must be
                            ' exactly yyyyMMdd, as for every other date in this grid.
                            Scadenza = CType(ScadenzeFatturaTotale(6), FunzioniScadenziari.Scadenza)
                            If Scadenza.Importo < 0 Then
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ((-1) * Scadenza.Importo).ToString("N"))
                            Else
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                            End If
                        Else
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(34)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig
                            Text1.AddContent(" ")
                        End If

                    End If

                    If ScadenzeFatturaTotale.Count >= 2 Then
                        ' Row 2 of the scheduler grid starts with the second entry and is built
                        ' only when there are two or more.
                        Row1 = Table1.AddRow()

                        Cell1 = Row1.AddCell()
                        Cell1.Paddings.Vertical = 1
                        Cell1.Paddings.Horizontal = 1
                        Cell1.Width = New Siberix.Report.RelativeWidth(33)
                        Text1 = Cell1.AddText
                        Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                        Text1.Style = StyleBbig

                        Dim Scadenza As FunzioniScadenziari.Scadenza = CType(ScadenzeFatturaTotale(1), FunzioniScadenziari.Scadenza)
                        If Scadenza.Importo < 0 Then
                            Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ((-1) * Scadenza.Importo).ToString("N"))
                        Else
                            Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        End If

                        ' Fifth scheduler entry in row 2 column 2, blank with two to four entries.
                        If ScadenzeFatturaTotale.Count >= 5 Then
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(33)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig

                            Scadenza = CType(ScadenzeFatturaTotale(4), FunzioniScadenziari.Scadenza)
                            If Scadenza.Importo < 0 Then
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ((-1) * Scadenza.Importo).ToString("N"))
                            Else
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                            End If
                        Else
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(33)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig
                            Text1.AddContent(" ")
                        End If

                        ' INSERIMENTO SOLO LA SCADENZA 8 
                        If ScadenzeFatturaTotale.Count >= 8 Then
                            ' Eighth scheduler entry in row 2 column 3, blank with two to seven
                            ' entries.
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(33)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig

                            Scadenza = CType(ScadenzeFatturaTotale(7), FunzioniScadenziari.Scadenza)
                            If Scadenza.Importo < 0 Then
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ((-1) * Scadenza.Importo).ToString("N"))
                            Else
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                            End If
                        Else
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(33)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig
                            Text1.AddContent(" ")
                        End If

                    End If

                    If ScadenzeFatturaTotale.Count >= 3 Then
                        ' With exactly three scheduler entries, this row shows only the third,
                        ' followed by two cells holding a space.
                        Row1 = Table1.AddRow()

                        Cell1 = Row1.AddCell()
                        Cell1.Paddings.Vertical = 1
                        Cell1.Paddings.Horizontal = 1
                        Cell1.Width = New Siberix.Report.RelativeWidth(33)
                        Text1 = Cell1.AddText
                        Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                        Text1.Style = StyleBbig

                        Dim Scadenza As FunzioniScadenziari.Scadenza = CType(ScadenzeFatturaTotale(2), FunzioniScadenziari.Scadenza)
                        If Scadenza.Importo < 0 Then
                            Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ((-1) * Scadenza.Importo).ToString("N"))
                        Else
                            Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        End If

                        ' Sixth scheduler entry in row 3 column 2.
                        If ScadenzeFatturaTotale.Count >= 6 Then
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(33)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig

                            Scadenza = CType(ScadenzeFatturaTotale(5), FunzioniScadenziari.Scadenza)
                            If Scadenza.Importo < 0 Then
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ((-1) * Scadenza.Importo).ToString("N"))
                            Else
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                            End If
                        Else
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(33)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig
                            Text1.AddContent(" ")
                        End If

                        ' inserimento della nona scadenza 
                        If ScadenzeFatturaTotale.Count >= 9 Then
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(33)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig

                            Scadenza = CType(ScadenzeFatturaTotale(8), FunzioniScadenziari.Scadenza)
                            If Scadenza.Importo < 0 Then
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ((-1) * Scadenza.Importo).ToString("N"))
                            Else
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                            End If
                        Else
                            ' With three to eight scheduler entries the grid's last cell is this
                            ' blank; only a ninth entry fills it.
                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(33)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig
                            Text1.AddContent(" ")
                        End If

                    End If

                Else
                    ' Dates are computed from the invoice date and payment mode. The amount passed
                    ' is the net total minus the sum read from dt_fatven_acco: net 1000.00 with
                    ' 200.00 there passes 800.00. The call also takes the VAT total of the totals
                    ' block above and the customer's financial attributes.
                    Dim ScadenzeFatturaRimanenze1 = ScadDocProfd.CalcoloScadenze(DBData, TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - CDec(total), TotaleIvaDefault, Intestatario.AttributiFinanziari, 0, 0)

                    ' An empty or Nothing result leaves the due-date box with only its heading.
                    If Not ScadenzeFatturaRimanenze1 Is Nothing AndAlso ScadenzeFatturaRimanenze1.Count > 0 Then

                        ' This is the third source, reached only when neither stored list had
                        ' entries. Inside the non-empty check Count >= 1 always holds, so row 1 is
                        ' always built.
                        If ScadenzeFatturaRimanenze1.Count >= 1 Then
                            Row1 = Table1.AddRow()

                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(34)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig

                            ' Computed entries are FunzioniModalitaPagamento.Scadenza. Their shown
                            ' amount comes from two fields rather than a single Importo.
                            Dim Scadenza As FunzioniModalitaPagamento.Scadenza = CType(ScadenzeFatturaRimanenze1(0), FunzioniModalitaPagamento.Scadenza)
                            ' Each computed instalment shows its instalment value plus its VAT
                            ' with the sign kept as returned. The stored lists above instead print
                            ' negative amounts as positive.
                            Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))


                            ' Fourth computed instalment in row 1 column 2. With three or fewer
                            ' instalments this slot holds a space.
                            If ScadenzeFatturaRimanenze1.Count >= 4 Then
                                Cell1 = Row1.AddCell()
                                Cell1.Paddings.Vertical = 1
                                Cell1.Paddings.Horizontal = 1
                                Cell1.Width = New Siberix.Report.RelativeWidth(34)
                                Text1 = Cell1.AddText
                                Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                Text1.Style = StyleBbig

                                Scadenza = CType(ScadenzeFatturaRimanenze1(3), FunzioniModalitaPagamento.Scadenza)
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                            Else
                                Cell1 = Row1.AddCell()
                                Cell1.Paddings.Vertical = 1
                                Cell1.Paddings.Horizontal = 1
                                Cell1.Width = New Siberix.Report.RelativeWidth(34)
                                Text1 = Cell1.AddText
                                Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                Text1.Style = StyleBbig
                                Text1.AddContent(" ")
                            End If


                            ' INSERIMENTO SOLO LE SCADENZE PARTENDO DALLA SETTIMA
                            If ScadenzeFatturaRimanenze1.Count >= 7 Then
                                Cell1 = Row1.AddCell()
                                Cell1.Paddings.Vertical = 1
                                Cell1.Paddings.Horizontal = 1
                                Cell1.Width = New Siberix.Report.RelativeWidth(34)
                                Text1 = Cell1.AddText
                                Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                Text1.Style = StyleBbig

                                Scadenza = CType(ScadenzeFatturaRimanenze1(6), FunzioniModalitaPagamento.Scadenza)
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                            Else
                                ' Fewer than seven computed instalments leave row 1 column 3
                                ' blank.
                                Cell1 = Row1.AddCell()
                                Cell1.Paddings.Vertical = 1
                                Cell1.Paddings.Horizontal = 1
                                Cell1.Width = New Siberix.Report.RelativeWidth(34)
                                Text1 = Cell1.AddText
                                Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                Text1.Style = StyleBbig
                                Text1.AddContent(" ")
                            End If

                        End If

                        ' Row 2 of the computed grid holds instalments 2, 5 and 8 and is built
                        ' only when there are two or more.
                        If ScadenzeFatturaRimanenze1.Count >= 2 Then
                            Row1 = Table1.AddRow()

                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(33)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig

                            Dim Scadenza As FunzioniModalitaPagamento.Scadenza = CType(ScadenzeFatturaRimanenze1(1), FunzioniModalitaPagamento.Scadenza)
                            ' With ValoreRata 500.00 and ValoreIva 110.00, the cell shows the
                            ' second date, three spaces, then 610.00.
                            Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))

                            If ScadenzeFatturaRimanenze1.Count >= 5 Then
                                Cell1 = Row1.AddCell()
                                Cell1.Paddings.Vertical = 1
                                Cell1.Paddings.Horizontal = 1
                                Cell1.Width = New Siberix.Report.RelativeWidth(33)
                                Text1 = Cell1.AddText
                                Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                Text1.Style = StyleBbig

                                Scadenza = CType(ScadenzeFatturaRimanenze1(4), FunzioniModalitaPagamento.Scadenza)
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                            Else
                                Cell1 = Row1.AddCell()
                                Cell1.Paddings.Vertical = 1
                                Cell1.Paddings.Horizontal = 1
                                Cell1.Width = New Siberix.Report.RelativeWidth(33)
                                Text1 = Cell1.AddText
                                Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                Text1.Style = StyleBbig
                                Text1.AddContent(" ")
                            End If


                            ' INSERIMENTO SOLO LA SCADENZA 8 
                            If ScadenzeFatturaRimanenze1.Count >= 8 Then
                                Cell1 = Row1.AddCell()
                                Cell1.Paddings.Vertical = 1
                                Cell1.Paddings.Horizontal = 1
                                Cell1.Width = New Siberix.Report.RelativeWidth(33)
                                Text1 = Cell1.AddText
                                Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                Text1.Style = StyleBbig

                                ' Eighth computed instalment in row 2 column 3.
                                Scadenza = CType(ScadenzeFatturaRimanenze1(7), FunzioniModalitaPagamento.Scadenza)
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                            Else
                                Cell1 = Row1.AddCell()
                                Cell1.Paddings.Vertical = 1
                                Cell1.Paddings.Horizontal = 1
                                Cell1.Width = New Siberix.Report.RelativeWidth(33)
                                Text1 = Cell1.AddText
                                Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                Text1.Style = StyleBbig
                                Text1.AddContent(" ")
                            End If

                        End If

                        ' Row 3 is added only for three or more instalments. With two, the
                        ' computed grid has two rows under its heading.
                        If ScadenzeFatturaRimanenze1.Count >= 3 Then
                            Row1 = Table1.AddRow()

                            Cell1 = Row1.AddCell()
                            Cell1.Paddings.Vertical = 1
                            Cell1.Paddings.Horizontal = 1
                            Cell1.Width = New Siberix.Report.RelativeWidth(33)
                            Text1 = Cell1.AddText
                            Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            Text1.Style = StyleBbig

                            Dim Scadenza As FunzioniModalitaPagamento.Scadenza = CType(ScadenzeFatturaRimanenze1(2), FunzioniModalitaPagamento.Scadenza)
                            Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))

                            If ScadenzeFatturaRimanenze1.Count >= 6 Then
                                Cell1 = Row1.AddCell()
                                Cell1.Paddings.Vertical = 1
                                Cell1.Paddings.Horizontal = 1
                                Cell1.Width = New Siberix.Report.RelativeWidth(33)
                                Text1 = Cell1.AddText
                                Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                Text1.Style = StyleBbig

                                ' Sixth computed instalment in row 3 column 2.
                                Scadenza = CType(ScadenzeFatturaRimanenze1(5), FunzioniModalitaPagamento.Scadenza)
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                            Else
                                Cell1 = Row1.AddCell()
                                Cell1.Paddings.Vertical = 1
                                Cell1.Paddings.Horizontal = 1
                                Cell1.Width = New Siberix.Report.RelativeWidth(33)
                                Text1 = Cell1.AddText
                                Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                Text1.Style = StyleBbig
                                Text1.AddContent(" ")
                            End If

                            ' inserimento della nona scadenza 
                            If ScadenzeFatturaRimanenze1.Count >= 9 Then
                                Cell1 = Row1.AddCell()
                                Cell1.Paddings.Vertical = 1
                                Cell1.Paddings.Horizontal = 1
                                Cell1.Width = New Siberix.Report.RelativeWidth(33)
                                Text1 = Cell1.AddText
                                Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                Text1.Style = StyleBbig

                                ' Ninth computed instalment. Any later ones returned by
                                ' CalcoloScadenze have no slot and are not printed.
                                Scadenza = CType(ScadenzeFatturaRimanenze1(8), FunzioniModalitaPagamento.Scadenza)
                                Text1.AddContent(System.DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                            Else
                                Cell1 = Row1.AddCell()
                                Cell1.Paddings.Vertical = 1
                                Cell1.Paddings.Horizontal = 1
                                Cell1.Width = New Siberix.Report.RelativeWidth(33)
                                Text1 = Cell1.AddText
                                Text1.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                Text1.Style = StyleBbig
                                Text1.AddContent(" ")
                            End If

                        End If
                    End If
                End If
            End If

            ' The approval box appears only on an invoice with a positive Chiave. Otherwise two
            ' bordered cells holding a space, weighted 10 and 15, take its place, so the row still
            ' totals 100.
            If TestataFattura.Chiave > 0 Then

                ' The approval cell is weighted 25 and has borders on all four sides. Its right
                ' border is also the right edge of the whole fixed-height row.
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(25)
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Near
                ' StyleBTiny (Arial 6) keeps the approval caption smaller than the 8-point text
                ' elsewhere in this row.
                Text.Style = StyleBTiny
                If Language.ContainsKey("report_approvatoda") Then
                    Text.AddContent(Language("report_approvatoda"))
                Else
                    Text.AddContent("report_approvatoda")
                End If
                ' A space is appended after the approval caption, leaving a short gap after the
                ' label.
                Text.AddContent(" ")
            Else
                ' Without a positive Chiave these cells hold only a space. They exist to close the
                ' box borders and fill the row width.
                Cell = Row.AddCell()
                ' This cell is weighted 10 and has no right border. The 15-weight cell after it
                ' has no left border, so together the two read as one empty box closed on all
                ' sides.
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Far
                Text.Style = StyleBbold
                Text.AddContent(" ")

                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(15)
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.Style = StyleBbig
                Text.AddContent(" ")
            End If

        Catch ex As Exception
            ' Every failure ends here: a missing company header, an unparsable date or a failed
            ' query. Each is only logged with the current user and nothing is rethrown, so the
            ' caller is not told and keeps the rows and cells added before the error.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
