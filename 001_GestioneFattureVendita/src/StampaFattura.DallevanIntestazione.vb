' Builds the repeating page header of the invoice PDF inside the main report table: a title chosen
' by document kind, a boxed pair of addresses, and a grid of caption/value rows holding customer,
' causale, number, date, payment, delivery, shipping, weight, parcels, goods appearance, VAT
' number and tax code. The single method reads the invoice head record and turns its codes into
' descriptions through Utility.GetCodeValue on the open ODBC connection. The original addressee's
' registry record is loaded once and feeds both the billing address block and the last two cells
' of the grid. Captions come from Language keys. Any exception is logged, not raised, so the
' header can be left partly built.
Imports Siberix.Report
Imports Siberix.Report.Text
Imports Siberix.Report.Table
Imports Siberix.Report.Section

Partial Public Class StampaFattura

#Region "Procedure Specifiche Clienti"

#Region "DALLEVAN"

    ''' <summary>
    ''' Everything is added into one cell of TablePrincipale.Header, first a title/address table and
    ''' then the caption/value grid, so the order of the AddTable and AddRow calls is the order in
    ''' which the blocks appear. DBData is used only for description lookups, and TestataFattura
    ''' supplies every printed value.
    ''' </summary>
    Private Sub Dallevan_GeneraDocumentoPDF_DatiDoc_Intestazione(ByRef DBData As Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)

        ' The catch logs and swallows the exception, so the caller carries on with whatever rows
        ' were added before the failure.
        Try

            ' Font sizes set the visual hierarchy: 9 pt bold for the title, 8 pt regular for
            ' values, and 5 pt for the small captions above each value box.
            Dim stileTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim stileIntestazione As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim stileDescrittori As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim stileDescrittoriCorpiccoli As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)
            ' These four variables are reused as cursors: each AddCell, AddRow or AddText call
            ' reassigns them, so every property set below applies to the element created just
            ' before.
            Dim cell As Siberix.Report.Table.ICell
            Dim table As Siberix.Report.Table.ITable
            Dim row As Siberix.Report.Table.IRow
            Dim text As Siberix.Report.Text.IText

            Dim header As Siberix.Report.Table.IHeader
            header = TablePrincipale.Header
            ' With Repeat on, the header is drawn again at the top of every page the main table
            ' spans, so every block built here appears on each page.
            header.Repeat = True

            ' A single header cell holds both stacked sub-tables built below.
            Dim cellHeader As Siberix.Report.Table.ICell = header.AddCell

            Dim NotaCredito As Boolean
            ' The TIPOCAUSALE of the invoice causale decides the title. Appending "" turns a
            ' Nothing result into an empty string, so the comparison on the next line cannot fail
            ' on a missing value.
            Dim Emissione As String = Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE", True, Nothing, "", -1) & ""
            ' Only the value "N" marks a credit note. Any other value, including an empty one from
            ' an unknown causale, is treated as an invoice.
            If Emissione = "N" Then NotaCredito = True Else NotaCredito = False

            ' First sub-table: one row split 40/60 between the title and the two address boxes.
            Dim t As Siberix.Report.Table.ITable = cellHeader.AddTable
            row = t.AddRow()
            cell = row.AddCell()
            cell.Width = New RelativeWidth(40)
            cell.Paddings.Top = 8
            cell.Paddings.Left = 3
            cell.Alignment.Vertical = Alignment.Middle
            text = cell.AddText
            text.Spacings.Bottom = 3
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileTitolo
            ' Credit note takes priority over the pre-invoice flag. For example, a causale of type
            ' "N" on a head record with PreFattura set still prints the credit note title.
            If NotaCredito Then
                text.AddContent(Language("dallevan_notacredito"))
            Else
                If TestataFattura.PreFattura Then
                    text.AddContent(Language("dallevan_prefattura"))
                Else
                    text.AddContent(Language("dallevan_fattura"))
                End If
            End If

            cell = row.AddCell()
            cell.Width = New RelativeWidth(60)
            ' A nested two-by-two grid: captions on the first row, addresses on the second. The
            ' left cells carry the Left and Right borders and the right cells carry only Right, so
            ' the shared middle edge is drawn once.
            Dim sub2 As Siberix.Report.Table.ITable = cell.AddTable
            Dim row2 As Siberix.Report.Table.IRow = sub2.AddRow()
            Dim cell2 As Siberix.Report.Table.ICell = row2.AddCell()
            cell2.Paddings.Vertical = 2
            cell2.Paddings.Horizontal = 3
            cell2.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell2.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell2.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell2.Width = New RelativeWidth(50)
            text = cell2.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittoriCorpiccoli
            text.AddContent(Language("dallevan_intestatario"))
            cell2 = row2.AddCell()
            cell2.Paddings.Vertical = 2
            cell2.Paddings.Horizontal = 3
            cell2.Width = New RelativeWidth(50)
            cell2.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell2.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell2.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittoriCorpiccoli
            text.AddContent(Language("dallevan_indirizzoalternativo"))

            ' Second row of the address box: the values under the two captions, with wider
            ' horizontal padding (5) than the caption row.
            row2 = sub2.AddRow()
            cell2 = row2.AddCell()
            cell2.Paddings.Vertical = 2
            cell2.Paddings.Horizontal = 5
            cell2.Width = New RelativeWidth(50)
            cell2.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell2.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell2.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittori
            ' The addressee registry is loaded with billing-address retrieval. The same record is
            ' read again at the end for the VAT number and tax code, so it must stay in scope for
            ' the whole method.
            Dim datiElementoOriginale As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Fatturazione, False, True, False, False, False)
            ' An empty Codice is treated as a failed lookup. The throw goes to the catch, so the
            ' header stops after the title and captions, and none of the grid below is built.
            If Not (datiElementoOriginale.Codice & "").Trim = "" Then
                Dim DatiIndirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo
                ' Only the first entry of Indirizzi is used for the billing block.
                If datiElementoOriginale.Indirizzi.Count > 0 Then DatiIndirizzo = datiElementoOriginale.Indirizzi(0)
                Dim indirizzo As String
                ' The billing block has four lines: company name, "street, number", "CAP locality
                ' province", and the country description looked up by code in an_nazioni.
                indirizzo = datiElementoOriginale.RagioneSociale & System.Environment.NewLine & DatiIndirizzo.Via & ", " & DatiIndirizzo.Civico
                indirizzo = indirizzo & System.Environment.NewLine & DatiIndirizzo.CAP & " " & DatiIndirizzo.Localita & " " & DatiIndirizzo.Provincia
                indirizzo = indirizzo & System.Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", DatiIndirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""
                text.AddContent(indirizzo)
            Else
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If
            cell2 = row2.AddCell()
            cell2.Paddings.Vertical = 2
            cell2.Paddings.Horizontal = 5
            cell2.Width = New RelativeWidth(50)
            cell2.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell2.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittori
            ' A positive IndirizzoClieSped is the id of a separate shipping address, loaded on its
            ' own. Zero or a negative value leaves the right box holding a single space, the same
            ' placeholder used for the other blank values below.
            If TestataFattura.IndirizzoClieSped > 0 Then
                Dim DatiIndirizzoClieSped As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(TestataFattura.IndirizzoClieSped)
                Dim indirizzo As String
                ' Unlike the billing block, the shipping block has no name line, only street,
                ' place and country.
                indirizzo = DatiIndirizzoClieSped.Via & ", " & DatiIndirizzoClieSped.Civico
                indirizzo = indirizzo & System.Environment.NewLine & DatiIndirizzoClieSped.CAP & " " & DatiIndirizzoClieSped.Localita & " " & DatiIndirizzoClieSped.Provincia
                indirizzo = indirizzo & System.Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", DatiIndirizzoClieSped.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""
                text.AddContent(indirizzo)
            Else
                text.AddContent(" ")
            End If

            '------------------------------------
            table = cellHeader.AddTable()
            ' Second sub-table: a grid of caption rows, each followed by its value row. Each row's
            ' relative widths add up to 100: 18+22+30+30 here, 40+30+30 for the payment rows, and
            ' 10+10+20+30+10+20 for the goods rows. The column layout can therefore change from
            ' one row pair to the next.
            row = table.AddRow
            'riga1
            cell = row.AddCell()
            ' Caption rows draw a Top border and the first cell also draws Left. Every cell draws
            ' Right, so the vertical lines close each box. A value row draws Bottom only when no
            ' caption row follows it to supply the dividing line.
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(18)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittoriCorpiccoli
            text.AddContent(Language("dallevan_cliente"))
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(22)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittoriCorpiccoli
            text.AddContent(Language("dallevan_causale"))
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(30)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittoriCorpiccoli
            text.AddContent(Language("dallevan_numerofattura"))
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(30)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittoriCorpiccoli
            text.AddContent(Language("dallevan_datafattura"))
            'dati uno 
            row = table.AddRow
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(18)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittori
            ' The customer code is printed as stored on the head record, without a description
            ' lookup.
            text.AddContent(TestataFattura.IntestatarioOriginale)

            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(22)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittori
            ' A blank causale leaves this cell's text empty rather than a space. The row still has
            ' height from its neighbouring cells.
            If Not (TestataFattura.Causale & "").Trim = "" Then
                text.AddContent(Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            End If
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(30)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittori
            text.AddContent(TestataFattura.NumeroFattura)
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(30)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittori
            ' DataFattura is held as an eight-digit year-month-day string and reprinted as
            ' day/month/year. The new DateTimeFormatInfo is culture-invariant, so parsing does not
            ' depend on the machine's regional settings. Text that Utility.IsDate rejects prints a
            ' space.
            If Utility.IsDate(TestataFattura.DataFattura) Then
                text.AddContent(DateTime.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            Else
                text.AddContent(" ")
            End If
            'riga nuova 2
            row = table.AddRow
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(40)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittoriCorpiccoli
            text.AddContent(Language("dallevan_modalitapagamento"))
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(30)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittoriCorpiccoli
            text.AddContent(Language("dallevan_modalitaconsegna"))
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(30)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittoriCorpiccoli
            text.AddContent(Language("dallevan_modalitaspedizione"))

            'riga nuova 3
            row = table.AddRow
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(40)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittori
            ' Each term code is looked up in its own table (an_modpag, an_modcons, an_modsped). A
            ' blank code prints a space.
            If Not (TestataFattura.ModalitaPagamento & "").Trim = "" Then
                text.AddContent(Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            Else
                text.AddContent(" ")
            End If
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(30)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittori
            If Not (TestataFattura.ModalitaConsegna & "").Trim = "" Then
                text.AddContent(Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            Else
                text.AddContent(" ")
            End If
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(30)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittori
            If Not (TestataFattura.ModalitaSpedizione & "").Trim = "" Then
                text.AddContent(Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            Else
                text.AddContent(" ")
            End If
            '----------------------
            row = table.AddRow
            'riga1
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(10)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittoriCorpiccoli
            text.AddContent(Language("dallevan_peso"))
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(10)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittoriCorpiccoli
            text.AddContent(Language("dallevan_colli"))
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(20)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittoriCorpiccoli
            text.AddContent(Language("dallevan_vettore"))
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(30)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittoriCorpiccoli
            text.AddContent(Language("dallevan_aspettobeni"))
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(10)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittoriCorpiccoli
            text.AddContent(Language("dallevan_piva"))
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(20)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittoriCorpiccoli
            text.AddContent(Language("dallevan_codfis"))
            'dati
            row = table.AddRow
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(10)
            cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Right
            text.Style = stileDescrittori
            ' Net weight is formatted with two decimals in the current culture, then " KG" is
            ' appended. For example, 1234.5 becomes "1,234.50 KG" under en-US and "1.234,50 KG"
            ' under it-IT.
            text.AddContent(TestataFattura.PesoNetto.ToString("N2") & " KG")
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(10)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Right
            text.Style = stileDescrittori
            ' Colli is parsed as a Decimal and shown with two decimals, so "3" prints as "3.00".
            ' Text that is not a number in the current culture makes Parse throw, and the catch
            ' then leaves the remaining cells of this row unbuilt.
            text.AddContent(System.Decimal.Parse(TestataFattura.Colli).ToString("N2"))
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(20)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Right
            text.Style = stileDescrittori
            ' The carrier box is always printed blank.
            text.AddContent(" ")
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(30)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Left
            text.Style = stileDescrittori
            ' Up to two goods-appearance codes are each looked up in an_aspbeni. The newline is
            ' added unconditionally, so the second description always sits on the second line,
            ' even when the first code is blank.
            If Not (TestataFattura.AspettoEsterioreDeiBeni1 & "").Trim = "" Then
                text.AddContent(Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni1, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            End If
            text.AddContent(System.Environment.NewLine)
            If Not (TestataFattura.AspettoEsterioreDeiBeni2 & "").Trim = "" Then
                text.AddContent(Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni2, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            End If
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(10)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Center
            text.Style = stileDescrittori
            ' A VAT number equal to "0" is treated as absent, the same as an empty one, and prints
            ' a space. The registry record is known to be valid here because an empty Codice would
            ' already have thrown.
            If datiElementoOriginale.PartitaIVA.ToString <> "" AndAlso datiElementoOriginale.PartitaIVA.ToString <> "0" Then
                text.AddContent(datiElementoOriginale.PartitaIVA)
            Else
                text.AddContent(" ")
            End If
            cell = row.AddCell()
            cell.Paddings.Vertical = 2
            cell.Paddings.Horizontal = 3
            cell.Width = New RelativeWidth(20)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            text = cell.AddText
            text.Alignment.Horizontal = Alignment.Center
            text.Style = stileDescrittori
            ' The tax code follows the same rule: an empty value or "0" prints a space.
            If datiElementoOriginale.CodiceFiscale.ToString <> "" AndAlso datiElementoOriginale.CodiceFiscale.ToString <> "0" Then
                text.AddContent(datiElementoOriginale.CodiceFiscale)
            Else
                text.AddContent(" ")
            End If

        Catch ex As Exception
            ' The failure is recorded with the current user and not rethrown, so the PDF
            ' generation that called this method goes on with a partial header.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#End Region

#End Region

End Class
