' Builds the header block of a sales-invoice PDF inside the Siberix report table it is given, so
' the document title, customer data and shipping data sit above the invoice rows. Everything goes
' into one header cell that holds two nested tables stacked one below the other. The first table
' has the document title and two boxes: the holder's name with its first address, and an optional
' alternative address. The second table is a grid of caption rows, each followed by a value row,
' for customer, causale, number, date, payment, delivery and shipping modes, weight, parcels,
' carrier, goods appearance, VAT number and tax code. Stored codes become descriptions through
' Utility.GetCodeValue on the open ODBC connection, and captions come from Language.Item.
Imports System.Web
Imports Siberix.Report
Imports Siberix.Report.Barcode
Imports Siberix.Graphics
Imports Siberix.Report.Section
Imports Siberix.Report.Table
Imports Siberix.Report.Text

Partial Public Class StampaFattura
#Region "Variabili Private"
#End Region

#Region "Private Style"
    ''' <summary>
    ''' Works only by side effect on TablePrincipale.Header and returns nothing. TestataFattura
    ''' supplies the document fields. Intestatario supplies the company name, the first address, the
    ''' VAT number and the tax code. DBData is used only for the code-to-description lookups. Any
    ''' exception stops the build part way: it is logged and not rethrown, so the caller gets no
    ''' sign that the header is incomplete.
    ''' </summary>
    Private Sub Tam_GeneraDocumentoPDF_DatiDoc_Intestazione(ByRef DBData As Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            ' Captions use the 5pt StileTesto and values use the 8pt StileIntestatario, so each
            ' boxed field shows a small label above larger data. The 9pt bold style is used only
            ' for the document title.
            Dim StileNumFattura As New Style(New Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Brushes.Black)
            Dim StileTitoloIntestatario As New Style(New Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Brushes.Black)
            Dim StileIntestatario As New Style(New Font("Arial", 8), Brushes.Black)
            Dim StileTesto As New Style(New Font("Arial", 5), Brushes.Black)

            Dim TestataRighe As Table.IHeader
            Dim intestazione As Table.ICell



            TestataRighe = TablePrincipale.Header
            ' Repeat makes the table print this header again on each page it continues onto, so
            ' the header shows on every page of a long invoice.
            TestataRighe.Repeat = True
            ' This single header cell is the container for every nested table added below. The
            ' tables are stacked vertically inside it in the order they are added.
            intestazione = TestataRighe.AddCell

            ' The causale type decides the title further down. Concatenating with "" turns a
            ' Nothing result from the lookup into an empty string, so the comparison with "N"
            ' never meets Nothing.
            Dim tipoCausale As String = Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE", True) & ""

            ' First nested table: one row with a 40-wide title cell and a 60-wide cell for the
            ' address boxes. Relative widths split the row in proportion, here 40 + 60 = 100.
            Dim TabellaIntestazione As Table.ITable = intestazione.AddTable
            Dim Riga As Table.IRow = TabellaIntestazione.AddRow

            Dim Cella As Table.ICell = Riga.AddCell
            Dim Testo As Siberix.Report.Text.IText
            Cella.Width = New Siberix.Report.RelativeWidth(40)
            Cella.Paddings.Top = 8
            Cella.Paddings.Left = 3

            ' Vertical centring keeps the title level with the taller address boxes beside it.
            Cella.Alignment.Vertical = Alignment.Middle

            'Aggiungo Tipo fattura
            Testo = Cella.AddText

            Testo.Spacings.Bottom = 3

            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileNumFattura

            ' A causale of type "N" always gives the credit-note caption, even when PreFattura is
            ' set. Only for other types does the PreFattura flag choose between the pro-forma
            ' caption and the normal invoice caption.
            If tipoCausale = "N" Then
                Testo.AddContent(Language.Item("dallevan_notacredito"))
            Else
                If TestataFattura.PreFattura Then
                    Testo.AddContent(Language.Item("dallevan_prefattura"))
                Else
                    Testo.AddContent(Language.Item("dallevan_fattura"))
                End If

            End If


            'Aggiungo Intestatario
            Cella = Riga.AddCell
            ' The right-hand cell holds its own 2x2 table: a caption row for holder and
            ' alternative address, then a value row with the two address blocks.
            Cella.Width = New Siberix.Report.RelativeWidth(60)

            Dim TabellaIntestAll As Table.ITable = Cella.AddTable
            Riga = TabellaIntestAll.AddRow

            'Testo intestazione fattura
            Cella = Riga.AddCell
            ' In the caption row, both cells draw top and right borders and only the first draws a
            ' left border. Neighbouring cells therefore share one vertical line instead of drawing
            ' two.
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Borders.Left = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)
            Cella.Width = New Siberix.Report.RelativeWidth(50)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileTesto
            Testo.AddContent(Language.Item("dallevan_intestatario"))


            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(50)

            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileTesto
            'Aggiungo indirizzo alternativo
            Testo.AddContent(Language.Item("dallevan_indirizzoalternativo"))

            ' The value row draws only side borders and no top, so caption and value look like one
            ' box. It has no bottom border either: the top borders of the first row of the next
            ' table close the box.
            Riga = TabellaIntestAll.AddRow
            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 5
            Cella.Width = New Siberix.Report.RelativeWidth(50)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Pens.Black)

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileIntestatario
            ' The first entry of Intestatario.Indirizzi is taken as the holder's address. When the
            ' list is empty the variable is Nothing.
            Dim IndirizzoSede As PWKernel.FunzioniElementi.AnagraficaIndirizzo = If(Intestatario.Indirizzi.Count > 0, Intestatario.Indirizzi(0), Nothing)

            ' The block is the company name, then street and number, then postal code, town and
            ' province, then the country description. For example, Via = A, Civico = 3, CAP = 100,
            ' Localita = L and Provincia = P gives the name, then "A, 3", then "100 L P", then the
            ' country.
            Dim stringaIntestatario As String = Intestatario.RagioneSociale & Environment.NewLine

            stringaIntestatario = stringaIntestatario + IndirizzoSede.Via & ", " & IndirizzoSede.Civico
            stringaIntestatario = stringaIntestatario + Environment.NewLine & IndirizzoSede.CAP & " " & IndirizzoSede.Localita & " " & IndirizzoSede.Provincia
            ' The country code is resolved through an_nazioni. This call passes False as the last
            ' argument, while the causale and mode lookups pass True.
            stringaIntestatario = stringaIntestatario + Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoSede.Nazione, "CODICE", "DESCRIZIONE", False) & ""

            Testo.AddContent(stringaIntestatario.ToString)

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 5
            Cella.Width = New Siberix.Report.RelativeWidth(50)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileIntestatario

            ' An IndirizzoClieSped greater than zero is the id of an alternative address, loaded
            ' with FunzioniElementi.PrelevaAnagraficaIndirizzo and printed in the same three-line
            ' format but without the company name. Zero or a negative value leaves just a single
            ' space in the cell.
            If TestataFattura.IndirizzoClieSped > 0 Then
                Dim indirizzoAlternativoClie As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(TestataFattura.IndirizzoClieSped)
                Dim stringaIntestatarioAlternativo As String = indirizzoAlternativoClie.Via & ", " & indirizzoAlternativoClie.Civico
                stringaIntestatarioAlternativo = stringaIntestatarioAlternativo + Environment.NewLine & indirizzoAlternativoClie.CAP & " " & indirizzoAlternativoClie.Localita & " " & indirizzoAlternativoClie.Provincia
                stringaIntestatarioAlternativo = stringaIntestatarioAlternativo + Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", indirizzoAlternativoClie.Nazione, "CODICE", "DESCRIZIONE", False) & ""

                Testo.AddContent(stringaIntestatarioAlternativo.ToString)
            Else
                Testo.AddContent(" ")
            End If
            'Tabella seconda riga intestazione
            TabellaIntestazione = intestazione.AddTable
            Riga = TabellaIntestazione.AddRow
            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            ' Caption row widths are 18 + 22 + 30 + 30 = 100. The value row below repeats the same
            ' widths so the values line up under their captions.
            Cella.Width = New Siberix.Report.RelativeWidth(18)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileTesto
            Testo.AddContent(Language.Item("dallevan_cliente"))

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(22)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileTesto
            Testo.AddContent(Language.Item("dallevan_causale"))

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileTesto
            Testo.AddContent(Language.Item("dallevan_numerofattura"))

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileTesto
            Testo.AddContent(Language.Item("dallevan_datafattura"))

            Riga = TabellaIntestazione.AddRow
            ' The value row has side borders only. Only the first cell draws the left edge, and
            ' the top borders of the next caption row close the box.
            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(18)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileIntestatario
            ' IntestatarioOriginale is printed as stored, with no lookup.
            Testo.AddContent(TestataFattura.IntestatarioOriginale)

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(22)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileIntestatario
            ' The causale description is looked up only for a code that is not blank. A blank code
            ' leaves this cell with no content, while the other optional cells get a single space.
            If (TestataFattura.Causale & "").Trim <> "" Then
                Testo.AddContent(Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True) & "")
            End If


            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileIntestatario
            Testo.AddContent(TestataFattura.NumeroFattura)

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileIntestatario

            ' DataFattura is stored as yyyyMMdd text and is reformatted only when Utility.IsDate
            ' accepts it. Otherwise a space is printed.
            If Utility.IsDate(TestataFattura.DataFattura) Then
                ' ToString gets no format provider, so the "/" in the output pattern becomes the
                ' current culture's date separator. Only the parse side uses the
                ' DateTimeFormatInfo instance passed here.
                Testo.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            Else
                Testo.AddContent(" ")
            End If

            'Tabella terza riga intestazione
            Riga = TabellaIntestazione.AddRow

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            ' Third block captions are payment, delivery and shipping modes, with widths 40 + 30 +
            ' 30 = 100.
            Cella.Width = New Siberix.Report.RelativeWidth(40)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileTesto
            Testo.AddContent(Language.Item("dallevan_modalitapagamento"))

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileTesto
            Testo.AddContent(Language.Item("dallevan_modalitaconsegna"))

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileTesto
            Testo.AddContent(Language.Item("dallevan_modalitaspedizione"))

            Riga = TabellaIntestazione.AddRow
            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(40)
            ' The bottom borders on this value row close the payment and delivery block on its
            ' own. The caption row that follows still draws its own top line.
            Cella.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileIntestatario
            ' The same pattern is used for each mode. A blank code gives a single space; otherwise
            ' the description comes from the mode's own table (an_modpag, an_modcons or
            ' an_modsped), with & "" turning a Nothing lookup result into empty text.
            If (TestataFattura.ModalitaPagamento & "").Trim <> "" Then
                Testo.AddContent(Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True) & "")
            Else
                Testo.AddContent(" ")
            End If


            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileIntestatario
            If (TestataFattura.ModalitaConsegna & "").Trim <> "" Then
                ' The delivery mode resolves through an_modcons.
                Testo.AddContent(Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True) & "")
            Else
                Testo.AddContent(" ")
            End If

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileIntestatario
            If (TestataFattura.ModalitaSpedizione & "").Trim <> "" Then
                ' The shipping mode resolves through an_modsped.
                Testo.AddContent(Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True) & "")
            Else
                Testo.AddContent(" ")
            End If


            'Tabella quarta riga intestazione
            Riga = TabellaIntestazione.AddRow

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            ' Last block captions are weight, parcels, carrier, goods appearance, VAT number and
            ' tax code, with widths 10 + 10 + 20 + 30 + 10 + 20 = 100.
            Cella.Width = New Siberix.Report.RelativeWidth(10)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileTesto
            Testo.AddContent(Language.Item("dallevan_peso"))

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(10)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileTesto
            Testo.AddContent(Language.Item("dallevan_colli"))

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(20)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileTesto
            Testo.AddContent(Language.Item("dallevan_vettore"))

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileTesto
            Testo.AddContent(Language.Item("dallevan_aspettobeni"))


            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(10)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileTesto
            Testo.AddContent(Language.Item("dallevan_piva"))

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(20)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileTesto
            Testo.AddContent(Language.Item("dallevan_codfis"))

            Riga = TabellaIntestazione.AddRow
            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(10)
            ' The final row draws bottom borders on every cell and the left edge on the first,
            ' which closes the outer frame of the whole header.
            Cella.Borders.Left = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            ' Numeric values are right-aligned, while text values stay left-aligned and the VAT
            ' and tax codes are centred.
            Testo.Alignment.Horizontal = Alignment.Far
            Testo.Style = StileIntestatario
            ' N2 gives two decimals with the current culture's group and decimal separators. For
            ' example, 1234.5 prints as "1,234.50 KG" in an English culture and "1.234,50 KG" in
            ' an Italian one.
            Testo.AddContent(TestataFattura.PesoNetto.ToString("N2") & " KG")

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(10)
            Cella.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Far
            Testo.Style = StileIntestatario
            ' Colli is text parsed with the current culture and shown with two decimals, so "3"
            ' prints as 3.00 or 3,00. Text that does not parse as a number throws, and control
            ' jumps to the Catch below.
            Testo.AddContent(Decimal.Parse(TestataFattura.Colli).ToString("N2"))

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(20)
            Cella.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Far
            Testo.Style = StileIntestatario
            ' The carrier cell always holds a single space.
            Testo.AddContent(" ")

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Near
            Testo.Style = StileIntestatario
            ' Each of the two appearance codes is resolved separately through an_aspbeni. The line
            ' break is always added, so the second description always sits on the second line.
            ' With both codes blank the cell holds only the break.
            If (TestataFattura.AspettoEsterioreDeiBeni1 & "").Trim <> "" Then
                Testo.AddContent(Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni1, "CODICE", "DESCRIZIONE", True) & "")
            End If
            Testo.AddContent(Environment.NewLine)
            If (TestataFattura.AspettoEsterioreDeiBeni2 & "").Trim <> "" Then
                Testo.AddContent(Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni2, "CODICE", "DESCRIZIONE", True) & "")
            End If


            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(10)
            Cella.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = StileIntestatario
            ' A VAT number that converts to empty text or to "0" is shown as a space.
            If Intestatario.PartitaIVA.ToString <> "" AndAlso Intestatario.PartitaIVA.ToString <> "0" Then
                Testo.AddContent(Intestatario.PartitaIVA)
            Else
                Testo.AddContent(" ")
            End If


            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(20)
            Cella.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = StileIntestatario
            ' The tax code follows the same rule: empty text or "0" prints as a space.
            If Intestatario.CodiceFiscale.ToString <> "" AndAlso Intestatario.CodiceFiscale.ToString <> "0" Then
                Testo.AddContent(Intestatario.CodiceFiscale)
            Else
                Testo.AddContent(" ")
            End If


        Catch ex As Exception
            ' Any exception raised while building is logged with the current user from
            ' Login.Utente and not rethrown. Cells added before the failure stay in the header.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


#End Region

End Class
