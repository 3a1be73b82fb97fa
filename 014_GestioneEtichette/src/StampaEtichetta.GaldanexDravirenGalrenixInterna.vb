' Each of the two private methods turns one label record into one new section of the Siberix
' report passed in. It reads the rest of its data through the shared ODBC connection. Both follow
' the same order: an optional lot header check, then the choice of the customer reference from the
' label's reference type and key, then a single full-size table whose rows pair a 35% caption cell
' with a 65% value cell. The DRAVIREN layout also looks up the previous reference and draws two
' CODE128 barcodes with OnBarcode, while the GALRENIX layout reads the product's material instead.
' All database lookups and their checks run before Report.AddSection, so a lookup failure leaves
' Report without a new section.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Drawing.Imaging
Imports System.Drawing

Partial Public Class StampaEtichetta

    ''' <summary>
    ''' Builds one label section in the DRAVIREN layout: company header, product code, current
    ''' reference with barcode, previous reference with barcode, quantity and batch. Errors are
    ''' logged and rethrown. A failure after the section is added leaves a partly filled section
    ''' in Report.
    ''' </summary>
    Private Sub Stampa_GALDANEX_DRAVIREN_INTERNA(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report, Etichetta As PWKernel.FunzioniEtichette.Etichetta, IndirizzoCartellaFont As String)

        ' Everything from the first lookup to the last cell runs inside one Try, so any failure is
        ' logged once in the Catch below.
        Try


            ' The element record is loaded with addresses in TUTTI mode and all other flags off;
            ' below, only its Codice is read, as the key for the previous-reference lookup.
            Dim Elemento As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Etichetta.Elemento, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.TUTTI, False, False, False, False, False)
            ' The yyyyMMdd text becomes an Integer by implicit conversion, so the value has eight
            ' digits and later days compare greater. It is only a default: a document date below
            ' can replace it, and it matters only when the reference falls through to the product
            ' lookup.
            Dim DataOdierna As Integer = DateTime.Now.ToString("yyyyMMdd")
            Dim TestataLotto As PWKernel.FunzioniControlloQualita.TestataLotto = Nothing
            ' The lot header is read only for a positive key; a positive key whose header comes
            ' back with Chiave <= 0 stops the label here with "er_TestataLotto", before any
            ' section exists.
            If Etichetta.ChiaveTestataLotto > 0 Then
                TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, Etichetta.ChiaveTestataLotto)
                If TestataLotto.Chiave <= 0 Then
                    Throw New Exception("er_TestataLotto")
                End If
            End If


            ' Besides collecting the line's references text, this Select moves DataOdierna to the
            ' source document's date when that date is positive. The product-reference lookup
            ' below runs for every case other than a keyed preparation or DDT line, so an invoice
            ' label with a positive DataFattura gets the product reference valid on the invoice
            ' date rather than today.
            Dim Riferimenti As String = ""
            Select Case Etichetta.TipoRiferimento
                Case PWKernel.FunzioniEtichette.TipoRiferimento.Allestimenti
                    Dim RigaAllestimento As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento
                    RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                    Riferimenti = RigaAllestimento.Riferimenti
                    If RigaAllestimento.DataAllestimento > 0 Then DataOdierna = RigaAllestimento.DataAllestimento
                Case PWKernel.FunzioniEtichette.TipoRiferimento.DDTVendita
                    Dim RigaDDT As PWKernel.FunzioniDDTVendita.RigaDDT
                    RigaDDT = FunzioniDDTVendita.RecuperaRigaDDTVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                    Riferimenti = RigaDDT.Riferimenti
                    If RigaDDT.DataDDT > 0 Then DataOdierna = RigaDDT.DataDDT
                Case PWKernel.FunzioniEtichette.TipoRiferimento.Fattura
                    Dim RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura
                    RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                    Riferimenti = RigaFattura.Riferimenti
                    If RigaFattura.DataFattura > 0 Then DataOdierna = RigaFattura.DataFattura
            End Select
            ' All three start empty and stay empty when no branch finds a record with a positive
            ' key; the empty value then reaches both the printed text and the barcode data.
            Dim ReferenzaGALDANEX As String = ""
            Dim DescrizioneReferenza As String = ""
            Dim OldReferenzaGALDANEX As String = ""
            ' Branch order fixes the priority: a preparation line with a positive key, then a DDT
            ' line with a positive key, otherwise the product's reference on DataOdierna. A zero
            ' or negative ChiaveRigaRiferimento sends even preparation and DDT labels to the
            ' product lookup.
            If Etichetta.TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.Allestimenti AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then 'ALLESTIMENTI
                Dim RigaAllestimento As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento
                RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                ' Unlike the DDT branch, a missing preparation line is an error; the message
                ' carries the requested key so the log shows which line was not found.
                If RigaAllestimento.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & Etichetta.ChiaveRigaRiferimento)
                End If
                ' The customer reference comes from the sales order line linked to the
                ' preparation. A preparation line with no order line keeps the reference empty and
                ' does not fall back to the product reference.
                If RigaAllestimento.ChiaveRigaOrdine > 0 Then
                    Dim ReferenzaCliente As PWKernel.FunzioniOrdiniVendita.ReferenzaRiga
                    ReferenzaCliente = FunzioniOrdiniVendita.RecuperaReferenzaRiga(DBData, RigaAllestimento.ChiaveRigaOrdine)
                    If ReferenzaCliente.Chiave > 0 Then
                        ReferenzaGALDANEX = ReferenzaCliente.CodiceReferenza
                        DescrizioneReferenza = ReferenzaCliente.DescrizioneReferenza
                    End If
                End If
            ElseIf Etichetta.TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.DDTVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then 'DDT Vendita
                ' Here the reference is read straight from the DDT line; if none is found, the
                ' label prints with an empty reference rather than failing.
                Dim ReferenzaCliente As PWKernel.FunzioniDDTVendita.ReferenzaRiga = FunzioniDDTVendita.RecuperaReferenzaRiga(DBData, Etichetta.ChiaveRigaRiferimento)
                If ReferenzaCliente.Chiave > 0 Then
                    ReferenzaGALDANEX = ReferenzaCliente.CodiceReferenza
                    DescrizioneReferenza = ReferenzaCliente.DescrizioneReferenza
                End If
            Else 'SENZA ALLESTIMENTI E DDT E' LA TIPICA ANONIMA
                ' The lookup is keyed on product code, the label's element and DataOdierna, so its
                ' result depends on the date chosen in the Select above.
                Dim ReferenzaCliente As PWKernel.FunzioniProdotti.ReferenzaProdotto = FunzioniProdotti.RecuperaReferenza(DBData, Etichetta.CodiceProdotto, Etichetta.Elemento, DataOdierna)  'prendo la referenza corrente
                If ReferenzaCliente.Chiave > 0 Then
                    ReferenzaGALDANEX = ReferenzaCliente.CodiceReferenzaProdotto
                    DescrizioneReferenza = ReferenzaCliente.DescrizioneReferenzaProdotto
                End If
            End If
            ' This lookup runs for every reference type and uses the code of the element record
            ' loaded at the start. An empty result is what hides the "Ref. OLD" caption and the
            ' second barcode further down.
            OldReferenzaGALDANEX = FunzioniProdotti.RecuperaPenultimaReferenza(DBData, Etichetta.CodiceProdotto, Elemento.Codice)  'prendo la referenza del penultimo cliente
            'creo la sezione
            Dim Sezione As Siberix.Report.Section.ISection = Report.AddSection()
            'impostazioni formato pagina
            Sezione.PageSize.Height = 130
            Sezione.PageSize.Width = 200


            ' Each style pairs a font with a black brush. The barcode font is loaded from a .ttf
            ' file whose path is IndirizzoCartellaFont followed by a slash and the file name,
            ' which is the only use of that parameter.
            Dim Style1 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("BC C128 Narrow", 14, IndirizzoCartellaFont + "/c128n.ttf"), Siberix.Graphics.Brushes.Black)
            Dim Style2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style2_1 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)
            Dim Style2_2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10), Siberix.Graphics.Brushes.Black)
            Dim Style3 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            ' The table fills the whole section; each later AddRow appends one line of the label
            ' from top to bottom, and each AddCell adds a cell to the right within that row.
            Dim Tabella As Siberix.Report.Table.ITable = Sezione.AddTable
            Tabella.Width = New Siberix.Report.RelativeWidth(100)
            Tabella.Height = New Siberix.Report.RelativeHeight(100)
            Dim Riga As Siberix.Report.Table.IRow = Tabella.AddRow
            Dim Cella As Siberix.Report.Table.ICell = Riga.AddCell

            ' The header row spans the full width; its left padding of 4 matches every caption
            ' cell below, so all left-hand text lines up.
            Cella.Width = New Siberix.Report.RelativeWidth(100)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.Top = 4
            Cella.Paddings.Left = 4
            Dim Testo As Siberix.Report.Text.IText = Cella.AddText
            Testo.Style = Style2
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent("MiriVan S.r.l.")

            ' The subtitle row's bottom padding of 3 separates the header block from the data
            ' rows.
            Riga = Tabella.AddRow
            Cella = Riga.AddCell

            Cella.Width = New Siberix.Report.RelativeWidth(100)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.Top = 1
            Cella.Paddings.Left = 4
            Cella.Paddings.Bottom = 3
            Testo = Cella.AddText
            Testo.Style = Style2_1
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent("Sealing Technology")

            Riga = Tabella.AddRow
            Cella = Riga.AddCell

            ' Caption cells take 35 and value cells 65 relative width, so every two-cell row adds
            ' up to the 100 used by the header rows.
            Cella.Width = New Siberix.Report.RelativeWidth(35)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.Left = 4
            Cella.Paddings.Top = 2
            Cella.Paddings.Bottom = 2

            Testo = Cella.AddText
            Testo.Style = Style2_2
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent("Ref. GALDANEX")

            Cella = Riga.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(65)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.All = 2

            Testo = Cella.AddText
            Testo.Style = Style3
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            ' The row captioned "Ref. GALDANEX" shows the label's internal product code, and the
            ' customer reference goes in the next row captioned "Ref.". The trailing space means
            ' the content is never an empty string, even when the value is.
            Testo.AddContent(Etichetta.CodiceProdotto + " ")

            Riga = Tabella.AddRow
            Cella = Riga.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(35)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.Left = 4
            Cella.Paddings.Bottom = 2
            Cella.Paddings.Top = 2

            Testo = Cella.AddText
            Testo.Style = Style2_2
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent("Ref.")

            Cella = Riga.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(65)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.Vertical = 2

            Testo = Cella.AddText
            Testo.Style = Style3
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent(ReferenzaGALDANEX + " ")

            ' The barcode row has one centred cell with no explicit width, so the image spans the
            ' area under both the caption and value columns.
            Riga = Tabella.AddRow
            Cella = Riga.AddCell
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ' The barcode encodes the same reference printed in the row above. ShowText is False,
            ' so the library draws no readable text under the bars and the reference does not
            ' appear twice.
            Dim Barcode As New OnBarcode.Barcode.Linear
            Barcode.Type = OnBarcode.Barcode.BarcodeType.CODE128
            Barcode.Data = ReferenzaGALDANEX
            Barcode.BarcodeHeight = 5
            Barcode.BarcodeWidth = 10
            Barcode.X = 1
            Barcode.Y = 40

            Barcode.ShowText = False

            ' drawBarcode renders the bars to an image, which is wrapped as a Siberix image. Its
            ' final size on the label comes from the relative width of 95 and the fixed height of
            ' 12 given to the image element.
            Dim ImmaginaBarcode As Siberix.Graphics.Image = New Siberix.Graphics.Image(Barcode.drawBarcode)
            Dim ImmaginedelBarcode As Siberix.Report.IImage = Cella.AddImage(ImmaginaBarcode)
            ImmaginedelBarcode.Width = New Siberix.Report.RelativeWidth(95)
            ImmaginedelBarcode.Height = New Siberix.Report.FixedHeight(12)

            Riga = Tabella.AddRow
            Cella = Riga.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(35)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.Left = 4
            Cella.Paddings.Bottom = 2
            ' A top padding of 6 instead of 2 leaves extra space between the first barcode and the
            ' previous-reference block.
            Cella.Paddings.Top = 6

            Testo = Cella.AddText
            Testo.Style = Style2_2
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            ' The caption appears only when a previous reference exists; otherwise a single space
            ' keeps the caption cell in the row.
            If OldReferenzaGALDANEX <> "" Then
                Testo.AddContent("Ref. OLD")
            Else
                Testo.AddContent(" ")
            End If
            Cella = Riga.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(65)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.Bottom = 2
            Cella.Paddings.Top = 6
            Testo = Cella.AddText
            Testo.Style = Style3
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent(OldReferenzaGALDANEX + " ")
            Riga = Tabella.AddRow
            Cella = Riga.AddCell
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Center

            ' A new Linear object is built for the second barcode, so its settings are set afresh
            ' rather than carried over from the first.
            Barcode = New OnBarcode.Barcode.Linear
            Barcode.Type = OnBarcode.Barcode.BarcodeType.CODE128
            Barcode.Data = OldReferenzaGALDANEX
            Barcode.BarcodeHeight = 5
            Barcode.BarcodeWidth = 10
            Barcode.X = 1
            Barcode.Y = 40

            Barcode.ShowText = False

            ' With a previous reference, the bars are drawn. Without one, the cell gets a fixed
            ' height of 12 and a single space, the same height given to a barcode image, so the
            ' rows below sit in the same place either way.
            If OldReferenzaGALDANEX <> "" Then
                ImmaginaBarcode = New Siberix.Graphics.Image(Barcode.drawBarcode)
                ImmaginedelBarcode = Cella.AddImage(ImmaginaBarcode)
            Else
                Cella.Height = New Siberix.Report.FixedHeight(12)
                Testo = Cella.AddText
                Testo.AddContent(" ")
            End If
            ImmaginedelBarcode.Width = New Siberix.Report.RelativeWidth(95)
            ImmaginedelBarcode.Height = New Siberix.Report.FixedHeight(12)
            ' The Quantity and Batch rows reuse the 35/65 split and the paddings of the reference
            ' rows above.
            Riga = Tabella.AddRow
            Cella = Riga.AddCell

            Cella.Width = New Siberix.Report.RelativeWidth(35)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.Left = 4
            Cella.Paddings.Top = 2
            Cella.Paddings.Bottom = 2

            Testo = Cella.AddText
            Testo.Style = Style2_2
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent("Quantity")

            Cella = Riga.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(65)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.All = 2

            Testo = Cella.AddText
            Testo.Style = Style3
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            ' "N0" formats with group separators and no decimals in the current culture; for
            ' example, 1234.6 becomes "1,235" under en-US and "1.235" under it-IT.
            Testo.AddContent(Etichetta.Quantita.ToString("N0"))

            Riga = Tabella.AddRow
            Cella = Riga.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(35)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.Left = 4
            Cella.Paddings.Bottom = 2
            Cella.Paddings.Top = 2

            Testo = Cella.AddText
            Testo.Style = Style2_2
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent("Batch")

            Cella = Riga.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(65)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.All = 2

            Testo = Cella.AddText
            Testo.Style = Style3
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            ' The batch row prints the internal lot code from the lot header read at the start.
            Testo.AddContent(TestataLotto.LottoInterno + " ")


        Catch ex As Exception
            ' The exception is logged with the current user and then rethrown, so the caller
            ' does not carry on with the next label.
            Utility.LogRecord(ex, Login.Utente)
            ' A bare Throw rethrows the same exception with its original stack trace, so the
            ' caller sees where the lookup or layout call failed.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds one label section in the GALRENIX layout: company header, customer reference as text,
    ''' material, quantity and lot. It has no barcodes and no previous reference. Errors are logged
    ''' and rethrown.
    ''' </summary>
    Private Sub Stampa_GALDANEX_GALRENIX_INTERNA(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report, Etichetta As PWKernel.FunzioniEtichette.Etichetta, IndirizzoCartellaFont As String)

        ' As in the DRAVIREN layout, one Try covers every lookup and layout call.
        Try

            ' This is the same lot header check as the DRAVIREN layout: only a positive key is
            ' read, and a header that is not found stops the label before any section is created.
            Dim TestataLotto As PWKernel.FunzioniControlloQualita.TestataLotto = Nothing
            If Etichetta.ChiaveTestataLotto > 0 Then
                TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, Etichetta.ChiaveTestataLotto)
                If TestataLotto.Chiave <= 0 Then
                    Throw New Exception("er_TestataLotto")
                End If
            End If

            ' Unlike the DRAVIREN layout, nothing here replaces today's date with a document date.
            ' A label that falls through to the product lookup always gets the reference valid
            ' today, invoice labels included.
            Dim DataOdierna As Integer = DateTime.Now.ToString("yyyyMMdd")


            ' The product record supplies only the material; a product whose code comes back null,
            ' empty or blank stops the label with "er_PrelevaProdotto".
            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, Etichetta.CodiceProdotto, False, False)
            If If(Prodotto.Codice, "").Trim = "" Then
                Throw New Exception("er_PrelevaProdotto")
            End If

            ' A null material becomes an empty string, so the value cell below is added with empty
            ' content; no space is appended to it, unlike the other value cells.
            Dim Materiale As String = If(Prodotto.Materiale, "")


            Dim ReferenzaGALDANEX As String = ""
            Dim DescrizioneReferenza As String = ""
            ' The reference source follows the same priority as the DRAVIREN layout: preparation
            ' line, then DDT line, then the product's reference on DataOdierna.
            If Etichetta.TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.Allestimenti AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then 'ALLESTIMENTI
                Dim RigaAllestimento As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento
                RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                ' A missing preparation line is an error whose message carries the requested key;
                ' a found line without an order line leaves the code empty.
                If RigaAllestimento.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & Etichetta.ChiaveRigaRiferimento)
                End If
                If RigaAllestimento.ChiaveRigaOrdine > 0 Then
                    Dim ReferenzaCliente As PWKernel.FunzioniOrdiniVendita.ReferenzaRiga
                    ReferenzaCliente = FunzioniOrdiniVendita.RecuperaReferenzaRiga(DBData, RigaAllestimento.ChiaveRigaOrdine)
                    If ReferenzaCliente.Chiave > 0 Then
                        ReferenzaGALDANEX = ReferenzaCliente.CodiceReferenza
                        DescrizioneReferenza = ReferenzaCliente.DescrizioneReferenza
                    End If
                End If
            ElseIf Etichetta.TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.DDTVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then 'DDT Vendita
                ' A DDT line without a reference leaves the code empty, and the label still
                ' prints.
                Dim ReferenzaCliente As PWKernel.FunzioniDDTVendita.ReferenzaRiga = FunzioniDDTVendita.RecuperaReferenzaRiga(DBData, Etichetta.ChiaveRigaRiferimento)
                If ReferenzaCliente.Chiave > 0 Then
                    ReferenzaGALDANEX = ReferenzaCliente.CodiceReferenza
                    DescrizioneReferenza = ReferenzaCliente.DescrizioneReferenza
                End If
            Else 'SENZA ALLESTIMENTI E DDT E' LA TIPICA ANONIMA
                Dim ReferenzaCliente As PWKernel.FunzioniProdotti.ReferenzaProdotto = FunzioniProdotti.RecuperaReferenza(DBData, Etichetta.CodiceProdotto, Etichetta.Elemento, DataOdierna)
                If ReferenzaCliente.Chiave > 0 Then
                    ReferenzaGALDANEX = ReferenzaCliente.CodiceReferenzaProdotto
                    DescrizioneReferenza = ReferenzaCliente.DescrizioneReferenzaProdotto
                End If
            End If
            'creo la sezione
            Dim Sezione As Siberix.Report.Section.ISection = Report.AddSection()
            'impostazioni formato pagina
            Sezione.PageSize.Height = 130
            ' The page size is the same as for the DRAVIREN section.
            Sezione.PageSize.Width = 200


            Dim Style1 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("IDAutomationHC39M", 11, IndirizzoCartellaFont + "/IDAutomationHC39M.ttf"), Siberix.Graphics.Brushes.Black)
            ' Here the header uses 12-point bold and the subtitle 8-point bold, both larger than
            ' in the DRAVIREN header, while every caption and value below uses the same 10-point
            ' bold Style3.
            Dim Style2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 12, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style2_1 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style3 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            ' As in the other layout, the table fills the section and rows are appended top to
            ' bottom.
            Dim Tabella As Siberix.Report.Table.ITable = Sezione.AddTable
            Tabella.Width = New Siberix.Report.RelativeWidth(100)
            Tabella.Height = New Siberix.Report.RelativeHeight(100)
            Dim Riga As Siberix.Report.Table.IRow = Tabella.AddRow
            Dim Cella As Siberix.Report.Table.ICell = Riga.AddCell

            Cella.Width = New Siberix.Report.RelativeWidth(100)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.Top = 4
            Cella.Paddings.Left = 4
            Dim Testo As Siberix.Report.Text.IText = Cella.AddText
            Testo.Style = Style2
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent("Esempio Guarnizioni S.r.l.")

            Riga = Tabella.AddRow
            Cella = Riga.AddCell

            Cella.Width = New Siberix.Report.RelativeWidth(100)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.Top = 1
            Cella.Paddings.Left = 4
            ' A bottom padding of 4 separates the two header lines from the data rows.
            Cella.Paddings.Bottom = 4
            Testo = Cella.AddText
            Testo.Style = Style2_1
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent("Guarnizioni industriali")

            Riga = Tabella.AddRow
            Cella = Riga.AddCell

            Cella.Width = New Siberix.Report.RelativeWidth(35)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.Left = 4
            Cella.Paddings.Top = 2
            Cella.Paddings.Bottom = 2

            Testo = Cella.AddText
            Testo.Style = Style3
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent("Cod.")
            Cella = Riga.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(65)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.All = 2

            Testo = Cella.AddText
            Testo.Style = Style3
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            ' The "Cod." row shows the customer reference resolved above, not the internal product
            ' code that the DRAVIREN layout prints. The trailing space keeps the content
            ' non-empty.
            Testo.AddContent(ReferenzaGALDANEX + " ")

            Riga = Tabella.AddRow
            Cella = Riga.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(35)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.Left = 4
            Cella.Paddings.Bottom = 2
            Cella.Paddings.Top = 2

            Testo = Cella.AddText
            Testo.Style = Style3
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent("Materiale")

            Cella = Riga.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(65)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.All = 2

            Testo = Cella.AddText
            Testo.Style = Style3
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent(Materiale)
            Riga = Tabella.AddRow
            Cella = Riga.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(35)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.Left = 4
            Cella.Paddings.Top = 2
            Cella.Paddings.Bottom = 2

            Testo = Cella.AddText
            Testo.Style = Style3
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent("Quantità")

            Cella = Riga.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(65)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.All = 2

            Testo = Cella.AddText
            Testo.Style = Style3
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            ' This uses the same "N0" formatting as the DRAVIREN layout: grouped thousands, no
            ' decimals, current culture.
            Testo.AddContent(Etichetta.Quantita.ToString("N0"))

            Riga = Tabella.AddRow
            Cella = Riga.AddCell

            Cella.Width = New Siberix.Report.RelativeWidth(35)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.Left = 4
            Cella.Paddings.Bottom = 2
            Cella.Paddings.Top = 2

            Testo = Cella.AddText
            Testo.Style = Style3
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent("Lotto")


            Cella = Riga.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(65)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.All = 2


            Testo = Cella.AddText
            Testo.Style = Style3
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            ' The lot row prints the internal lot code from the header read at the start of the
            ' method.
            Testo.AddContent(TestataLotto.LottoInterno + " ")
        Catch ex As Exception
            ' The exception is logged with the current user and rethrown. Any section already
            ' added stays in Report.
            Utility.LogRecord(ex, Login.Utente)
            ' As in the DRAVIREN layout, the bare Throw keeps the original stack trace for the
            ' caller.
            Throw
        End Try
    End Sub

End Class
