' Builds the header block of this invoice layout and adds it to the header section of the main PDF
' table, as part of the partial StampaFattura class. The one method receives an open ODBC
' connection, the main table and the invoice head record, and adds a single header cell that holds
' two tables. It first resolves the original holder, the billing customer and the shipping
' customer through FunzioniElementi lookups, and translates causale and method codes into
' descriptions with Utility.GetCodeValue. It then writes captions from Language keys and the
' matching values row by row. A holder or billing customer that cannot be found raises an
' exception, which the catch block logs and rethrows.
Imports PWKernel
Imports Siberix.Report
Imports Siberix.Graphics
Imports Siberix.Report.Table
Imports Siberix.Report.Text
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing.Imaging
Imports Siberix.Report.Graphics
Imports System.Drawing.Drawing2D
Imports VB = Microsoft.VisualBasic


Partial Public Class StampaFattura

#Region " Layout Fattura"

#Region "Invoice Layout Pelsavia Spagna"

#Region "Generazione PDF"

#Region "Documento Dati (aggiunta al documento!!)"

#Region "Intestazione"

    ''' <summary>
    ''' Nothing is returned. The result is the cells added to TablePrincipale.Header, filled from
    ''' TestataFattura plus lookups made on DBData. The header cell and the first row are created
    ''' before any customer lookup runs.
    ''' </summary>
    Private Sub PelsaviaSpagna_GeneraDocumentoPDF_DatiDoc_Intestazione(ByRef DBData As Odbc.OdbcConnection, ByRef TablePrincipale As ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita)
        Try

            ' Text sizes used below: 9 pt bold for the document title, 5 pt regular for the small
            ' captions at the top of each box, and 8 pt regular for the values written under them.
            Dim StileTesto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileTestoTitoloTabella As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileTestoIntestazioni As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StileTestoTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)

            ' Every table this method builds goes into one cell of this header section, and Repeat
            ' is set on the header as a whole, not on individual rows.
            Dim HeaderTable As IHeader = TablePrincipale.Header
            HeaderTable.Repeat = True

            ' Cless is the single header cell that receives both tables built below, in order.
            Dim Cless = HeaderTable.AddCell


            ' The causale type picks the document title below. Appending an empty string turns a
            ' Nothing lookup result into an empty string, so the comparison with "N" always gets a
            ' string, and a causale with no type falls into the invoice branch.
            Dim isNC As String = Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE", True, Nothing, "", -1) & ""

            Dim TabellaPrincipale = Cless.AddTable

            ' First table, one row: the document title on the left, and on the right a nested box
            ' with the billing and delivery addresses.
            Dim Riga = TabellaPrincipale.AddRow
            Dim Cella = Riga.AddCell
            ' The relative widths in this row add up to 100: 40 for the title cell and 60 for the
            ' address box.
            Cella.Width = New RelativeWidth(40)
            Cella.Paddings.Top = 8
            Cella.Paddings.Left = 3
            Cella.Alignment.Vertical = CType(6, Siberix.Report.Alignment)

            Dim ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Spacings.Bottom = 3
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTesto

            ' Only the value "N" selects the credit-note caption. Any other type, including the
            ' empty string from an unknown causale, prints the invoice caption.
            If isNC = "N" Then
                ParagrafoInvioDest.AddContent(Language("pelsaviaspagna_notacredito"))
            Else
                ParagrafoInvioDest.AddContent(Language("pelsaviaspagna_fattura"))
            End If

            ' Right part of the first row, 60 of the 100 units. It holds no text of its own, only
            ' the nested table.
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(60)

            ' Nested table inside the 60-unit cell. Its two 50-unit cells each take half of that
            ' width, so each gets 30% of the full row. The first row holds captions and the second
            ' holds the address texts.
            Dim Tabella = Cella.AddTable

            Riga = Tabella.AddRow
            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            ' The left cell draws its left, right and top lines, while the cell next to it draws
            ' only right and top, because its left edge is the neighbour's right line. Every
            ' bordered row in this method follows this pattern: only the first cell sets
            ' Borders.Left.
            Cella.Borders.Left = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)
            Cella.Width = New RelativeWidth(50)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoTitolo
            ParagrafoInvioDest.AddContent(Language("pelsaviaspagna_intestatario"))

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(50)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoTitolo
            ParagrafoInvioDest.AddContent(Language("pelsaviaspagna_indirizzoalternativo"))


            ' Second row of the nested box: the billing customer's address on the left and the
            ' delivery address on the right. Only side borders are set here.
            Riga = Tabella.AddRow
            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 5
            Cella.Width = New RelativeWidth(50)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoIntestazioni

            Dim AnagraficaElementiDest As FunzioniElementi.AnagraficaElementi
            ' The holder is the only record fetched with ModalitaRecuperoindirizzi.Tutti, and it
            ' is the only one whose Indirizzi list is read later, as a fallback delivery address.
            ' Its PartitaIVA and CodiceFiscale also fill the last row of the header.
            AnagraficaElementiDest = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Tutti, False, True, False, False, False)

            ' An empty code means the holder was not found. The catch below logs the error and
            ' rethrows it to the caller.
            If Trim(AnagraficaElementiDest.Codice) = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If

            Dim AnagraficaElementi As FunzioniElementi.AnagraficaElementi
            ' The billing customer is fetched with Nessuno because only its RagioneSociale is
            ' read. Its street address is loaded separately from IndirizzoClieFatt. An empty
            ' Codice aborts here in the same way as for the holder.
            AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.ClienteFatturazione, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Nessuno, False, True, False, False, False)

            If Trim(AnagraficaElementi.Codice) = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If

            'CLIENTE SPEDIZIONE	

            Dim AnagraficaElementiSped As New FunzioniElementi.AnagraficaElementi

            ' Splitting a string that has no comma gives one element, so this test is true for a
            ' single code and also for an empty string. A Nothing RifClieSped would throw at this
            ' point and end in the catch block.
            If TestataFattura.RifClieSped.Split(",").Count = 1 Then
                AnagraficaElementiSped = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.RifClieSped, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Nessuno, False, True, False, False, False)

                ' When the shipping customer cannot be resolved, the billing customer's record
                ' takes its place, so that name heads the delivery address printed below.
                If Trim(AnagraficaElementiSped.Codice) = "" Then
                    AnagraficaElementiSped = AnagraficaElementi
                End If
            End If


            ' A positive address id gives a four-line block: the name, then street and house
            ' number, then postal code with locality and province, then the nation description. A
            ' zero or negative id prints the billing customer's name alone.
            If TestataFattura.IndirizzoClieFatt > 0 Then

                Dim AnagraficaIndirizzo As FunzioniElementi.AnagraficaIndirizzo
                AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, TestataFattura.IndirizzoClieFatt)

                Dim Indirizzo As String
                Indirizzo = AnagraficaElementi.RagioneSociale
                Indirizzo += Environment.NewLine
                Indirizzo += AnagraficaIndirizzo.Via & ", " & AnagraficaIndirizzo.Civico
                Indirizzo += Environment.NewLine
                Indirizzo += AnagraficaIndirizzo.CAP & " " & AnagraficaIndirizzo.Localita & " " & AnagraficaIndirizzo.Provincia
                Indirizzo += Environment.NewLine
                ' The nation code is turned into its description. The appended empty string makes
                ' a Nothing result into an empty last line.
                Indirizzo += Utility.GetCodeValue(DBData, "an_nazioni", AnagraficaIndirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""

                ParagrafoInvioDest.AddContent(Indirizzo.ToString())

            Else

                Dim Indirizzo As String
                Indirizzo = AnagraficaElementi.RagioneSociale
                ParagrafoInvioDest.AddContent(Indirizzo)

            End If

            ' Right cell of the second row. It shows the delivery address, taken from the first of
            ' three cases that applies.
            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 5
            Cella.Width = New RelativeWidth(50)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoIntestazioni

            ' First case: a single shipping reference together with a positive shipping address id
            ' prints that address under the shipping customer's name. That name may be the billing
            ' customer's after the fallback above.
            If TestataFattura.RifClieSped.Split(",").Count = 1 AndAlso TestataFattura.IndirizzoClieSped > 0 Then
                Dim AnagraficaIndirizzoSped As FunzioniElementi.AnagraficaIndirizzo
                AnagraficaIndirizzoSped = FunzioniElementi.PrelevaAnagraficaIndirizzo(TestataFattura.IndirizzoClieSped)

                Dim Indirizzo As String
                Indirizzo = AnagraficaElementiSped.RagioneSociale
                Indirizzo += Environment.NewLine
                Indirizzo += AnagraficaIndirizzoSped.Via & ", " & AnagraficaIndirizzoSped.Civico
                Indirizzo += Environment.NewLine
                Indirizzo += AnagraficaIndirizzoSped.CAP & " " & AnagraficaIndirizzoSped.Localita & " " & AnagraficaIndirizzoSped.Provincia
                Indirizzo += Environment.NewLine
                Indirizzo += Utility.GetCodeValue(DBData, "an_nazioni", AnagraficaIndirizzoSped.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""

                ParagrafoInvioDest.AddContent(Indirizzo.ToString())
            ElseIf AnagraficaElementiDest.Indirizzi.Count > 0 Then
                Dim AnagraficaIndirizzo As FunzioniElementi.AnagraficaIndirizzo
                AnagraficaIndirizzo = AnagraficaElementiDest.Indirizzi(0)

                Dim Indirizzo As String
                Indirizzo = AnagraficaElementiDest.RagioneSociale
                Indirizzo += Environment.NewLine
                Indirizzo += AnagraficaIndirizzo.Via & ", " & AnagraficaIndirizzo.Civico
                Indirizzo += Environment.NewLine
                Indirizzo += AnagraficaIndirizzo.CAP & " " & AnagraficaIndirizzo.Localita & " " & AnagraficaIndirizzo.Provincia
                Indirizzo += Environment.NewLine
                Indirizzo += Utility.GetCodeValue(DBData, "an_nazioni", AnagraficaIndirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""

                ParagrafoInvioDest.AddContent(Indirizzo.ToString())
            Else
                ' Third case: if the holder has no stored address, only its name is printed,
                ' followed by a line break.
                Dim Indirizzo As String
                Indirizzo = AnagraficaElementiDest.RagioneSociale
                Indirizzo += Environment.NewLine
                ParagrafoInvioDest.AddContent(Indirizzo.ToString())

            End If


            ' Second table, added to the same header cell after the first. Its rows come in
            ' caption/value pairs, and each value row repeats the widths of its caption row so the
            ' columns line up. For example, 18+22+30+30 = 100 for the customer code, causale,
            ' invoice number and invoice date.
            TabellaPrincipale = Cless.AddTable

            Riga = TabellaPrincipale.AddRow
            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(18)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoTitolo
            ParagrafoInvioDest.AddContent(Language("pelsaviaspagna_cliente"))

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(22)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoTitolo
            ParagrafoInvioDest.AddContent(Language("pelsaviaspagna_causale"))

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoTitolo
            ParagrafoInvioDest.AddContent(Language("pelsaviaspagna_numerofattura"))

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoTitolo
            ParagrafoInvioDest.AddContent(Language("pelsaviaspagna_datafattura"))


            ' Value row under the four captions. It sets no top line because the caption cells
            ' above draw their top edges and the next caption row starts with top lines of its
            ' own.
            Riga = TabellaPrincipale.AddRow
            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(18)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoIntestazioni
            ' The customer box shows the holder code stored on the invoice, not the billing
            ' customer's code.
            ParagrafoInvioDest.AddContent(TestataFattura.IntestatarioOriginale)

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(22)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoIntestazioni
            ' Unlike the other optional values, a blank causale adds no content at all, not even a
            ' single space.
            If Trim(TestataFattura.Causale) <> "" Then
                ParagrafoInvioDest.AddContent((Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString())
            End If

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoIntestazioni
            ' NumeroFattura is written exactly as stored on the head record, with no formatting.
            ParagrafoInvioDest.AddContent(TestataFattura.NumeroFattura)

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoIntestazioni
            ' DataFattura is read as eight digits in year, month, day order. It is parsed with a
            ' new DateTimeFormatInfo and rewritten as day/month/year. In that output pattern each
            ' slash becomes the current culture's date separator. A value that Utility.IsDate
            ' rejects prints a single space.
            If Utility.IsDate(CStr(TestataFattura.DataFattura)) Then
                ParagrafoInvioDest.AddContent(Date.ParseExact(CStr(TestataFattura.DataFattura), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            Else
                ParagrafoInvioDest.AddContent(" ")
            End If

            ' Caption row for ModalitaPagamento, ModalitaConsegna and ModalitaSpedizione, with
            ' widths 40/30/30 = 100.
            Riga = TabellaPrincipale.AddRow
            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(40)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoTitolo
            ParagrafoInvioDest.AddContent(Language("pelsaviaspagna_modalitapagamento"))

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoTitolo
            ParagrafoInvioDest.AddContent(Language("pelsaviaspagna_modalitaconsegna"))

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoTitolo
            ParagrafoInvioDest.AddContent(Language("pelsaviaspagna_modalitaspedizione"))


            ' Value row that closes this block with bottom borders. Each code is translated
            ' through its own lookup table (an_modpag, an_modcons, an_modsped), and a blank code
            ' prints a single space.
            Riga = TabellaPrincipale.AddRow
            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(40)
            Cella.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoIntestazioni
            If Trim(TestataFattura.ModalitaPagamento) <> "" Then
                ParagrafoInvioDest.AddContent((Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString())
            Else
                ParagrafoInvioDest.AddContent(" ")
            End If

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(30)
            Cella.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoIntestazioni
            If Trim(TestataFattura.ModalitaConsegna) <> "" Then
                ParagrafoInvioDest.AddContent((Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString())
            Else
                ParagrafoInvioDest.AddContent(" ")
            End If

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(30)
            Cella.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoIntestazioni
            If Trim(TestataFattura.ModalitaSpedizione) <> "" Then
                ParagrafoInvioDest.AddContent((Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString())
            Else
                ParagrafoInvioDest.AddContent(" ")
            End If

            ' Caption row with six columns, 10+10+20+30+10+20 = 100, read from left to right as
            ' weight, colli, carrier, appearance of goods, VAT number and fiscal code.
            Riga = TabellaPrincipale.AddRow

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(10)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoTitolo
            ParagrafoInvioDest.AddContent(Language("pelsaviaspagna_peso"))

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(10)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoTitolo
            ParagrafoInvioDest.AddContent(Language("pelsaviaspagna_colli"))

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(20)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoTitolo
            ParagrafoInvioDest.AddContent(Language("pelsaviaspagna_vettore"))

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoTitolo
            ParagrafoInvioDest.AddContent(Language("pelsaviaspagna_aspettobeni"))

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(10)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoTitolo
            ParagrafoInvioDest.AddContent(Language("pelsaviaspagna_piva"))

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(20)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoTitolo
            ParagrafoInvioDest.AddContent(Language("pelsaviaspagna_codfis"))

            ' Matching value row. Bottom borders close the whole second table.
            Riga = TabellaPrincipale.AddRow

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(10)
            Cella.Borders.Left = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ' Numeric cells are right-aligned with Far. PesoNetto uses the N2 format of the
            ' current culture. For example, 1234.5 becomes "1,234.50 KG" in a culture that groups
            ' with commas and uses a point for decimals.
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Far
            ParagrafoInvioDest.Style = StileTestoIntestazioni
            ParagrafoInvioDest.AddContent(TestataFattura.PesoNetto.ToString("N2") & " KG")

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(10)
            Cella.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Far
            ParagrafoInvioDest.Style = StileTestoIntestazioni
            ' Colli goes through CStr and Decimal.Parse so it prints with two decimals like the
            ' weight. For example, 3 becomes "3.00". Both conversions follow the current culture.
            ParagrafoInvioDest.AddContent(Decimal.Parse(CStr(TestataFattura.Colli)).ToString("N2"))

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(20)
            Cella.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Far
            ParagrafoInvioDest.Style = StileTestoIntestazioni
            ' The column under pelsaviaspagna_vettore always gets a single space, because no
            ' carrier value is written by this method.
            ParagrafoInvioDest.AddContent(" ")


            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(30)
            Cella.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Near
            ParagrafoInvioDest.Style = StileTestoIntestazioni
            ' Each of the two appearance codes is translated through an_aspbeni. The line break
            ' between them is added even when either code is blank, so the cell always holds two
            ' lines, and either line may be empty.
            If Trim(TestataFattura.AspettoEsterioreDeiBeni1) <> "" Then
                ParagrafoInvioDest.AddContent((Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni1, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString())
            End If
            ParagrafoInvioDest.AddContent(Environment.NewLine)

            If Trim(TestataFattura.AspettoEsterioreDeiBeni2) <> "" Then
                ParagrafoInvioDest.AddContent((Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni2, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString())
            End If

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(10)
            Cella.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Center
            ParagrafoInvioDest.Style = StileTestoIntestazioni
            ' The VAT number and fiscal code come from the holder's record, not the billing
            ' customer's. An empty value or the literal "0" counts as missing and prints a single
            ' space. These two cells are centred.
            If AnagraficaElementiDest.PartitaIVA.ToString() <> "" AndAlso AnagraficaElementiDest.PartitaIVA.ToString() <> "0" Then
                ParagrafoInvioDest.AddContent(AnagraficaElementiDest.PartitaIVA)
            Else
                ParagrafoInvioDest.AddContent(" ")
            End If

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New RelativeWidth(20)
            Cella.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Pens.Black)

            ParagrafoInvioDest = Cella.AddText
            ParagrafoInvioDest.Alignment.Horizontal = Alignment.Center
            ParagrafoInvioDest.Style = StileTestoIntestazioni
            If AnagraficaElementiDest.CodiceFiscale.ToString() <> "" AndAlso AnagraficaElementiDest.CodiceFiscale.ToString() <> "0" Then
                ParagrafoInvioDest.AddContent(AnagraficaElementiDest.CodiceFiscale)
            Else
                ParagrafoInvioDest.AddContent(" ")
            End If

        Catch ex As Exception
            ' Any failure in this method is logged with the current user and then rethrown, so
            ' the caller does not print a header holding only the cells added before the error.
            Utility.LogRecord(ex, Login.Utente)
            ' A bare Throw passes on the same exception object with its original stack trace,
            ' after LogRecord has recorded it.
            Throw
        End Try

    End Sub

#End Region

#End Region

#End Region

#End Region

#End Region


End Class
