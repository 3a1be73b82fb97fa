' Builds the repeating header block of a sales invoice PDF in the Siberix report model, as one
' private step of the partial StampaFattura class. The single method receives an open ODBC
' connection, the target table, the invoice head and the holder's master record, and nests tables
' inside one header cell of that table. A top table holds the title, number and date on the left
' and the billing and shipping addresses on the right; a lower grid of labelled boxes holds
' customer, reason, payment, carrier, delivery, shipping, weight, parcels, goods appearance, VAT
' number and tax code. Stored codes become readable text through Utility.GetCodeValue on the same
' connection, labels come from Language by key, and any exception is logged, leaving the header as
' far as it got.
Imports PWKernel.FunzioniFattureVendita.TestataFatturaVendita
Imports PWKernel.FunzioniFattureVendita.DettaglioFatturaVendita
Imports PWKernel.FunzioniElementi.AnagraficaElementi
Imports System.Globalization
Imports Siberix.ReportWriter
Imports System.Data.Odbc
Imports PWKernel

Partial Public Class StampaFattura

#Region "Stampa Fattura Vendita"

#Region "DorvaVia"

#Region "Genera PDF"

    '*******************************************************************************************************************************
    '* Nome: DorvaVia_GeneraDocumentoPDF_DatiDoc_Intestazione
    '* Parametri: 
    '*      DBData As ref odbcConnection
    '*      TablePrincipale As Siberix.Report.Table.ITable
    '*      TestataFattura As TestataFatturaVendita
    '*      Intestatario As AnagraficaElementi
    '* Funzione: 
    '*      Generazione della intestazione del documento PDF
    '*******************************************************************************************************************************
    Private Sub DorvaVia_GeneraDocumentoPDF_DatiDoc_Intestazione(ByRef DBData As OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, _
                                                                     ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        ' Every step below runs inside this Try, so a failure at any point stops building and
        ' leaves already-added rows and cells in the document.
        Try
            ' Four styles are created on each call: 9-point bold for the document title, 8-point
            ' bold, 8-point regular for printed values, and 5-point for the small captions at the
            ' top of each box.
            Dim TitoliTitoli As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim TitoliSub As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim ContenutoSub As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim ContenutoQuadrato As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)

            Dim AddCell As Siberix.Report.Table.ICell
            Dim TableHeader As Siberix.Report.Table.ITable
            Dim RowHeader As Siberix.Report.Table.IRow
            Dim CellHeaderTitolo As Siberix.Report.Table.ICell
            Dim CellHeaderInfo As Siberix.Report.Table.ICell
            Dim TableHeaderInfo As Siberix.Report.Table.ITable
            Dim RowHeaderInfo As Siberix.Report.Table.IRow

            'IMPOSTAZIONI HEADER DELLA TABELLA
            'CELLA PRINCIPALE CONTENTE IL CONTENUTO
            With TablePrincipale.Header
                ' Repeat is set on the principal table's header, and everything that follows hangs
                ' under its single cell AddCell, so the whole invoice head belongs to that header
                ' rather than to the table body.
                .Repeat = True
                AddCell = .AddCell
            End With

            ' Read once up front because it decides the title. The call passes table
            ' an_causaliven, key column CODICE and result column TIPOCAUSALE; appending "" turns a
            ' Nothing result into an empty string, so the comparison with "N" below never meets
            ' Nothing.
            Dim TipoCausale As String = Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE", True, Nothing, "", -1) & ""

            'TABELLA PRINCIPALE PER LA SUDDIVISIONE IN PIU COLONNE
            TableHeader = AddCell.AddTable
            ' prima riga
            RowHeader = TableHeader.AddRow

            ' CELLA SINISTRA TESTATA E DATI FATTURA
            CellHeaderTitolo = RowHeader.AddCell
            ' The top table has two columns, this one at relative width 40 and the right one at
            ' 60, so together they split the full width 40% to 60%.
            CellHeaderTitolo.Width = New Siberix.Report.RelativeWidth(40)
            CellHeaderTitolo.Alignment.Vertical = Siberix.Report.Alignment.Middle

            ' The left column gets its own nested table: a first row with one full-width cell for
            ' the title, then a caption row and a value row split 50/50 for number and date.
            Dim TableHeaderTitolo As Siberix.Report.Table.ITable = CellHeaderTitolo.AddTable
            Dim RowHeaderTitolo As Siberix.Report.Table.IRow = TableHeaderTitolo.AddRow

            Dim CellaTitolo As Siberix.Report.Table.ICell = RowHeaderTitolo.AddCell
            CellaTitolo.Width = New Siberix.Report.RelativeWidth(100)
            CellaTitolo.Paddings.Left = 3
            Dim TextTitolo As Siberix.Report.Text.IText = CellaTitolo.AddText
            TextTitolo.Spacings.Bottom = 3
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = TitoliTitoli

            ' A causal type of exactly "N" prints the fixed credit-note title whatever PreFattura
            ' says; only for any other type does PreFattura choose between the pro-forma label and
            ' the plain invoice label.
            If TipoCausale = "N" Then
                TextTitolo.AddContent("NOTA ACCREDITO")
            Else
                If TestataFattura.PreFattura Then
                    TextTitolo.AddContent(Language("jalvevio_prefatturavendita"))
                Else
                    TextTitolo.AddContent(Language("jalvevio_fatturavendita"))
                End If
            End If

            ' Caption row in the 5-point style; the value row that follows uses the same 50/50
            ' split so each value sits under its caption.
            RowHeaderTitolo = TableHeaderTitolo.AddRow
            CellaTitolo = RowHeaderTitolo.AddCell
            CellaTitolo.Paddings.Vertical = 2
            CellaTitolo.Paddings.Horizontal = 3
            CellaTitolo.Width = New Siberix.Report.RelativeWidth(50)
            ' The number caption box draws left, right and top borders, while the date caption
            ' beside it draws only the top one.
            CellaTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTitolo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellaTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoQuadrato
            TextTitolo.AddContent(Language("jalvevio_numerofattura"))

            CellaTitolo = RowHeaderTitolo.AddCell
            CellaTitolo.Paddings.Vertical = 2
            CellaTitolo.Paddings.Horizontal = 3
            CellaTitolo.Width = New Siberix.Report.RelativeWidth(50)
            CellaTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellaTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoQuadrato
            TextTitolo.AddContent(Language("jalvevio_datafattura"))

            RowHeaderTitolo = TableHeaderTitolo.AddRow
            CellaTitolo = RowHeaderTitolo.AddCell
            CellaTitolo.Paddings.Vertical = 2
            CellaTitolo.Paddings.Horizontal = 3
            CellaTitolo.Width = New Siberix.Report.RelativeWidth(50)
            CellaTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTitolo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellaTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoSub
            ' NumeroFattura is printed as stored, with no formatting or lookup.
            TextTitolo.AddContent(TestataFattura.NumeroFattura)

            CellaTitolo = RowHeaderTitolo.AddCell
            CellaTitolo.Paddings.Vertical = 2
            CellaTitolo.Paddings.Horizontal = 3
            CellaTitolo.Width = New Siberix.Report.RelativeWidth(50)
            TextTitolo = CellaTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoSub
            ' DataFattura is held as an eight-character year-month-day string. Only when
            ' Utility.IsDate accepts it is it parsed with the exact pattern yyyyMMdd and rewritten
            ' as dd/MM/yyyy; otherwise a single space is written. The fresh DateTimeFormatInfo
            ' makes parsing culture-independent, but the "/" in the output pattern is replaced by
            ' the current culture's date separator.
            If Utility.IsDate(TestataFattura.DataFattura) Then
                TextTitolo.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            Else
                TextTitolo.AddContent(" ")
            End If

            ' CELLA DESTRA TESTATA E DATI INDIRIZZI
            CellHeaderInfo = RowHeader.AddCell
            ' Right column at relative width 60, holding a nested table with two 50/50 columns:
            ' holder address on the left, shipping address on the right.
            CellHeaderInfo.Width = New Siberix.Report.RelativeWidth(60)
            TableHeaderInfo = CellHeaderInfo.AddTable

            RowHeaderInfo = TableHeaderInfo.AddRow
            CellaTitolo = RowHeaderInfo.AddCell
            CellaTitolo.Paddings.Vertical = 2
            CellaTitolo.Paddings.Horizontal = 3
            CellaTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTitolo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTitolo.Width = New Siberix.Report.RelativeWidth(50)
            TextTitolo = CellaTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoQuadrato
            TextTitolo.AddContent(Language("jalvevio_intestatario"))

            CellaTitolo = RowHeaderInfo.AddCell
            CellaTitolo.Paddings.Vertical = 2
            CellaTitolo.Paddings.Horizontal = 3
            CellaTitolo.Width = New Siberix.Report.RelativeWidth(50)
            CellaTitolo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellaTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoQuadrato
            TextTitolo.AddContent(Language("htpdoc_indirizzospedizione"))

            RowHeaderInfo = TableHeaderInfo.AddRow
            CellaTitolo = RowHeaderInfo.AddCell
            CellaTitolo.Paddings.Vertical = 2
            ' Address cells use horizontal padding 5 instead of the 3 used by the other boxes.
            CellaTitolo.Paddings.Horizontal = 5
            CellaTitolo.Width = New Siberix.Report.RelativeWidth(50)
            CellaTitolo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellaTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoSub
            ' The first entry of Indirizzi is taken as the billing address. With an empty list the
            ' address lines stay blank.
            Dim Indirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo = If(Intestatario.Indirizzi.Count > 0, DirectCast(Intestatario.Indirizzi(0), PWKernel.FunzioniElementi.AnagraficaIndirizzo), Nothing)
            ' The billing text is four lines joined with Environment.NewLine: company name;
            ' street, house number; postcode, locality and province; then the country description.
            Dim stringa As String = Intestatario.RagioneSociale & Environment.NewLine & Indirizzo.Via & ", " & Indirizzo.Civico
            stringa &= Environment.NewLine & Indirizzo.Cap & " " & Indirizzo.Localita & " " & Indirizzo.Provincia
            ' The country code is looked up in an_nazioni by CODICE to get DESCRIZIONE, and & ""
            ' makes a Nothing result print as empty.
            stringa &= Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString
            TextTitolo.AddContent(stringa)

            CellaTitolo = RowHeaderInfo.AddCell
            CellaTitolo.Paddings.Vertical = 2
            CellaTitolo.Paddings.Horizontal = 5
            CellaTitolo.Width = New Siberix.Report.RelativeWidth(50)
            CellaTitolo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellaTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoSub
            ' The shipping column is filled only when the head carries a positive shipping-address
            ' id. That id is loaded through FunzioniElementi.PrelevaAnagraficaIndirizzo and
            ' printed in the same four-line layout as the billing one, still headed by the
            ' holder's RagioneSociale; zero or a negative id gives a single space. Indirizzo and
            ' stringa are reused here, overwriting the billing values.
            If TestataFattura.IndirizzoClieSped > 0 Then
                Indirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(TestataFattura.IndirizzoClieSped)
                stringa = Intestatario.RagioneSociale & Environment.NewLine & Indirizzo.Via & ", " & Indirizzo.Civico
                stringa &= Environment.NewLine & Indirizzo.Cap & " " & Indirizzo.Localita & " " & Indirizzo.Provincia
                stringa &= Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString
                TextTitolo.AddContent(stringa)
            Else
                TextTitolo.AddContent(" ")
            End If

            'TABELLA INFERIORE COLONNA DI SINISTRA
            TableHeader = AddCell.AddTable
            ' prima riga
            RowHeader = TableHeader.AddRow

            ' Lower grid, first pair of rows: customer, reason and payment at relative widths 20,
            ' 20 and 60, which add up to 100.
            CellHeaderTitolo = RowHeader.AddCell
            CellHeaderTitolo.Paddings.Vertical = 2
            CellHeaderTitolo.Paddings.Horizontal = 3
            CellHeaderTitolo.Width = New Siberix.Report.RelativeWidth(20)
            ' In this grid each box draws its left border and only the last box of a row adds the
            ' right one. Caption rows also draw the top border and the final value row the bottom
            ' one, so every shared edge is drawn once.
            CellHeaderTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellHeaderTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoQuadrato
            TextTitolo.AddContent(Language("jalvevio_cliente"))

            CellHeaderTitolo = RowHeader.AddCell
            CellHeaderTitolo.Paddings.Vertical = 2
            CellHeaderTitolo.Paddings.Horizontal = 3
            CellHeaderTitolo.Width = New Siberix.Report.RelativeWidth(20)
            CellHeaderTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellHeaderTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoQuadrato
            TextTitolo.AddContent(Language("jalvevio_causale"))

            CellHeaderTitolo = RowHeader.AddCell
            CellHeaderTitolo.Paddings.Vertical = 2
            CellHeaderTitolo.Paddings.Horizontal = 3
            CellHeaderTitolo.Width = New Siberix.Report.RelativeWidth(60)
            CellHeaderTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderTitolo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellHeaderTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoQuadrato
            TextTitolo.AddContent(Language("jalvevio_modalitapagamento"))

            RowHeader = TableHeader.AddRow
            CellHeaderTitolo = RowHeader.AddCell
            CellHeaderTitolo.Paddings.Vertical = 2
            CellHeaderTitolo.Paddings.Horizontal = 3
            CellHeaderTitolo.Width = New Siberix.Report.RelativeWidth(20)
            CellHeaderTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellHeaderTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoSub
            ' IntestatarioOriginale is printed as stored, without any lookup.
            TextTitolo.AddContent(TestataFattura.IntestatarioOriginale)

            ' causale

            CellHeaderTitolo = RowHeader.AddCell
            CellHeaderTitolo.Paddings.Vertical = 2
            CellHeaderTitolo.Paddings.Horizontal = 3
            CellHeaderTitolo.Width = New Siberix.Report.RelativeWidth(20)
            CellHeaderTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellHeaderTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoSub
            ' Adding "" before Trim turns a Nothing code into an empty string. A blank code skips
            ' the lookup and leaves this cell with no content at all; otherwise the code is
            ' resolved to its DESCRIZIONE in an_causaliven.
            If (TestataFattura.Causale + "").Trim <> "" Then
                TextTitolo.AddContent((Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
            End If

            ' modalita' pagamento
            CellHeaderTitolo = RowHeader.AddCell
            CellHeaderTitolo.Paddings.Vertical = 2
            CellHeaderTitolo.Paddings.Horizontal = 3
            CellHeaderTitolo.Width = New Siberix.Report.RelativeWidth(60)
            CellHeaderTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderTitolo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellHeaderTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoSub
            ' Same pattern for the payment method, resolved in an_modpag, except that a blank code
            ' writes a single space.
            If (TestataFattura.ModalitaPagamento + "").Trim <> "" Then
                TextTitolo.AddContent((Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
            Else
                TextTitolo.AddContent(" ")
            End If

            RowHeader = TableHeader.AddRow
            CellHeaderTitolo = RowHeader.AddCell
            CellHeaderTitolo.Paddings.Vertical = 2
            CellHeaderTitolo.Paddings.Horizontal = 3
            ' Second caption row: carrier, delivery and shipping at relative widths 40, 30 and 30,
            ' again totalling 100.
            CellHeaderTitolo.Width = New Siberix.Report.RelativeWidth(40)
            CellHeaderTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellHeaderTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoQuadrato
            TextTitolo.AddContent(Language("jalvevio_vettore"))

            CellHeaderTitolo = RowHeader.AddCell
            CellHeaderTitolo.Paddings.Vertical = 2
            CellHeaderTitolo.Paddings.Horizontal = 3
            CellHeaderTitolo.Width = New Siberix.Report.RelativeWidth(30)
            CellHeaderTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellHeaderTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoQuadrato
            TextTitolo.AddContent(Language("jalvevio_modalitaconsegna"))

            CellHeaderTitolo = RowHeader.AddCell
            CellHeaderTitolo.Paddings.Vertical = 2
            CellHeaderTitolo.Paddings.Horizontal = 3
            CellHeaderTitolo.Width = New Siberix.Report.RelativeWidth(30)
            CellHeaderTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderTitolo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellHeaderTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoQuadrato
            TextTitolo.AddContent(Language("jalvevio_modalitaspedizione"))

            RowHeader = TableHeader.AddRow
            CellHeaderTitolo = RowHeader.AddCell
            CellHeaderTitolo.Paddings.Vertical = 2
            CellHeaderTitolo.Paddings.Horizontal = 3
            CellHeaderTitolo.Width = New Siberix.Report.RelativeWidth(40)
            CellHeaderTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellHeaderTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoSub
            ' Unlike the neighbouring boxes, the carrier code is not trimmed. VB treats Nothing as
            ' equal to "", so only a missing or empty code gives a space; any other value,
            ' including spaces, is looked up in an_enti by CODICE and printed as RAGIONE.
            If TestataFattura.Vettore <> "" Then
                TextTitolo.AddContent((Utility.GetCodeValue(DBData, "an_enti", TestataFattura.Vettore, "CODICE", "RAGIONE", True, Nothing, "", -1) & "").ToString)
            Else
                TextTitolo.AddContent(" ")
            End If

            CellHeaderTitolo = RowHeader.AddCell
            CellHeaderTitolo.Paddings.Vertical = 2
            CellHeaderTitolo.Paddings.Horizontal = 3
            CellHeaderTitolo.Width = New Siberix.Report.RelativeWidth(30)
            CellHeaderTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellHeaderTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoSub
            ' Delivery method code is resolved in an_modcons when it is non-blank after Trim,
            ' otherwise a space is written.
            If (TestataFattura.ModalitaConsegna + "").Trim <> "" Then
                TextTitolo.AddContent((Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
            Else
                TextTitolo.AddContent(" ")
            End If

            ' modalita' spedizione
            CellHeaderTitolo = RowHeader.AddCell
            CellHeaderTitolo.Paddings.Vertical = 2
            CellHeaderTitolo.Paddings.Horizontal = 3
            CellHeaderTitolo.Width = New Siberix.Report.RelativeWidth(30)
            CellHeaderTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderTitolo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellHeaderTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoSub
            ' Shipping method code is resolved in an_modsped under the same blank rule.
            If (TestataFattura.ModalitaSpedizione + "").Trim <> "" Then
                TextTitolo.AddContent((Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
            Else
                TextTitolo.AddContent(" ")
            End If

            'RICHIESTO X ESIGENZE FUTURE
            RowHeader = TableHeader.AddRow

            ' PESO
            CellHeaderTitolo = RowHeader.AddCell
            CellHeaderTitolo.Paddings.Vertical = 2
            CellHeaderTitolo.Paddings.Horizontal = 3
            ' Last caption row: weight, parcels, goods appearance, VAT number and tax code at
            ' relative widths 10, 10, 50, 15 and 15, totalling 100.
            CellHeaderTitolo.Width = New Siberix.Report.RelativeWidth(10)
            CellHeaderTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellHeaderTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoQuadrato
            TextTitolo.AddContent(Language("jalvevio_peso"))

            ' COLLI
            CellHeaderTitolo = RowHeader.AddCell
            CellHeaderTitolo.Paddings.Vertical = 2
            CellHeaderTitolo.Paddings.Horizontal = 3
            CellHeaderTitolo.Width = New Siberix.Report.RelativeWidth(10)
            CellHeaderTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellHeaderTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoQuadrato
            TextTitolo.AddContent(Language("jalvevio_colli"))

            ' ASPETTO ESTERIORE DEI BENI
            CellHeaderTitolo = RowHeader.AddCell
            CellHeaderTitolo.Paddings.Vertical = 2
            CellHeaderTitolo.Paddings.Horizontal = 3
            CellHeaderTitolo.Width = New Siberix.Report.RelativeWidth(50)
            CellHeaderTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellHeaderTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoQuadrato
            TextTitolo.AddContent(Language("jalvevio_aspettoesteriore"))

            'Partita IVa
            CellHeaderTitolo = RowHeader.AddCell
            CellHeaderTitolo.Paddings.Vertical = 2
            CellHeaderTitolo.Paddings.Horizontal = 3
            CellHeaderTitolo.Width = New Siberix.Report.RelativeWidth(15)
            CellHeaderTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellHeaderTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoQuadrato
            TextTitolo.AddContent(Language("jalvevio_partitaiva"))

            ' codice fiscale
            CellHeaderTitolo = RowHeader.AddCell
            CellHeaderTitolo.Paddings.Vertical = 2
            CellHeaderTitolo.Paddings.Horizontal = 3
            CellHeaderTitolo.Width = New Siberix.Report.RelativeWidth(15)
            CellHeaderTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderTitolo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellHeaderTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoQuadrato
            TextTitolo.AddContent(Language("jalvevio_codicefiscale"))

            ' Value row for the captions above; each of its boxes draws the bottom border, which
            ' closes the whole grid.
            RowHeader = TableHeader.AddRow

            ' PESO
            CellHeaderTitolo = RowHeader.AddCell
            CellHeaderTitolo.Paddings.Vertical = 2
            CellHeaderTitolo.Paddings.Horizontal = 3
            CellHeaderTitolo.Width = New Siberix.Report.RelativeWidth(10)
            CellHeaderTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderTitolo.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellHeaderTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextTitolo.Style = ContenutoSub
            ' A zero net weight leaves the cell empty. Otherwise "N2" gives two decimals with the
            ' current culture's separators, so 12.5 prints as "12.50 KG" under an English culture
            ' and "12,50 KG" under an Italian one.
            If TestataFattura.PesoNetto <> 0 Then
                TextTitolo.AddContent(TestataFattura.PesoNetto.ToString("N2") & " KG")
            End If

            ' COLLI
            CellHeaderTitolo = RowHeader.AddCell
            CellHeaderTitolo.Paddings.Vertical = 2
            CellHeaderTitolo.Paddings.Horizontal = 3
            CellHeaderTitolo.Width = New Siberix.Report.RelativeWidth(10)
            CellHeaderTitolo.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellHeaderTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextTitolo.Style = ContenutoSub
            ' Colli is a string parsed with Decimal.Parse under the current culture and reprinted
            ' with two decimals, so "3" shows as "3.00" under an English culture; unlike the
            ' weight there is no zero check, and 0 prints as "0.00".
            TextTitolo.AddContent(Decimal.Parse(TestataFattura.Colli).ToString("N2"))

            ' ASPETTO ESTERIORE DEI BENI
            CellHeaderTitolo = RowHeader.AddCell
            CellHeaderTitolo.Paddings.Vertical = 2
            CellHeaderTitolo.Paddings.Horizontal = 3
            CellHeaderTitolo.Width = New Siberix.Report.RelativeWidth(50)
            CellHeaderTitolo.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellHeaderTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Style = ContenutoSub
            ' Two appearance codes share this box, each resolved in an_aspbeni when non-blank
            ' after Trim.
            If (TestataFattura.AspettoEsterioreDeiBeni1 + "").Trim <> "" Then
                TextTitolo.AddContent((Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni1, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
            End If
            ' The line break is always added, so the second description always starts on the
            ' second line, even when the first code is blank.
            TextTitolo.AddContent(Environment.NewLine)
            If (TestataFattura.AspettoEsterioreDeiBeni2 + "").Trim <> "" Then
                TextTitolo.AddContent((Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni2, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
            End If

            'Partita IVa
            CellHeaderTitolo = RowHeader.AddCell
            CellHeaderTitolo.Paddings.Vertical = 2
            CellHeaderTitolo.Paddings.Horizontal = 3
            CellHeaderTitolo.Width = New Siberix.Report.RelativeWidth(15)
            CellHeaderTitolo.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellHeaderTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextTitolo.Style = ContenutoSub
            ' The VAT number is printed centred unless its text form is empty or exactly "0", in
            ' which case a single space is written.
            If Intestatario.PartitaIVA.ToString <> "" AndAlso Intestatario.PartitaIVA.ToString <> "0" Then
                TextTitolo.AddContent(Intestatario.PartitaIVA)
            Else
                TextTitolo.AddContent(" ")
            End If

            ' codice fiscale
            CellHeaderTitolo = RowHeader.AddCell
            CellHeaderTitolo.Paddings.Vertical = 2
            CellHeaderTitolo.Paddings.Horizontal = 3
            CellHeaderTitolo.Width = New Siberix.Report.RelativeWidth(15)
            CellHeaderTitolo.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderTitolo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitolo = CellHeaderTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextTitolo.Style = ContenutoSub
            ' Same rule for the tax code: an empty value or "0" gives a single space.
            If Intestatario.CodiceFiscale.ToString <> "" AndAlso Intestatario.CodiceFiscale.ToString <> "0" Then
                TextTitolo.AddContent(Intestatario.CodiceFiscale)
            Else
                TextTitolo.AddContent(" ")
            End If

        Catch ex As Exception
            ' The exception is logged together with Login.Utente and not rethrown, so the caller
            ' carries on and the PDF is produced with whatever part of the header was already
            ' built.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#End Region


#End Region

End Class
