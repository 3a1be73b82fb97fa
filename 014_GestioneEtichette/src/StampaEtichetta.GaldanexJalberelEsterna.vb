' Builds one printed label inside a Siberix report from a label record. It loads the product, an
' optional quality-control batch header and, depending on the label's reference type, a document
' row that supplies the customer's order references and a yyyyMMdd date. It then resolves a
' customer reference code from a linked order row, a delivery-note row or the product's own
' reference lookup. With that data it adds one portrait section holding a single full-size table:
' a fixed sender header, two-column caption and value rows, and two extra text rows for one
' specific element code. Any failure is logged and rethrown.
Imports System.Web
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniDDTVendita
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniEtichette
Imports PWKernel.FunzioniAllestimentiVendita
Imports PWKernel.FunzioniOrdiniVendita
Imports PWKernel.FunzioniPackingList
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniControlloQualita
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniRilavorazioni
Imports Siberix.Drawing
Imports Siberix.Report
Imports Siberix.Report.Table
Imports PWKernel.FunzioniPrelieviVendita
Imports PWKernel
Imports PWKernel.FunzioniUnitaDiProduzione
Imports System.Data.SqlClient
Imports PWKernel.FunzioniUtility

Partial Public Class StampaEtichetta

#Region "Metodi GALDANEX"
    ''' <summary>
    ''' Stampa di una etichetta di tipo GALDANEX_JALBEREL_ESTERNA
    ''' </summary>
    ''' <param name="DBData">Connessione al database dati</param>
    ''' <param name="Report">Istanza del report</param>
    ''' <param name="Etichetta">Dati dell'etichetta da stampare</param>
    Private Sub Stampa_GALDANEX_JALBEREL_ESTERNA(ByRef DBData As Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal Etichetta As Etichetta, ByVal IndirizzoCartellaFont As String)
        ' Every database lookup below runs before the section is added, so a missing product,
        ' batch header or preparation row throws before Report gains a page. Only failures during
        ' layout, such as an unparsable date, leave a partly built section behind.
        Try
            Dim Elemento As AnagraficaElementi
            Elemento = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Etichetta.Elemento, ModalitaRecuperoindirizzi.indirizzo, False, False, False, False, False)
            Dim Data As Integer
            ' Today's date as an integer in yyyyMMdd form, the same shape as the row dates read
            ' below, so either can go to the product-reference lookup. A date of year Y, month M
            ' and day D becomes Y*10000 + M*100 + D.
            Data = CInt(System.DateTime.Now.ToString("yyyyMMdd"))

            ' A batch key of zero or less skips the lookup and keeps this empty instance, so the
            ' batch row still prints. A positive key whose header comes back with Chiave zero or
            ' less aborts the label with "er_TestataLotto".
            Dim TestataLotto As TestataLotto = New TestataLotto
            If Etichetta.ChiaveTestataLotto > 0 Then
                TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, Etichetta.ChiaveTestataLotto)
                If TestataLotto.Chiave <= 0 Then
                    Throw New Exception("er_TestataLotto")
                End If
            End If

            Dim Prodotto As Prodotto
            ' The product is mandatory: a code that is blank after trimming means nothing was
            ' found, and the label is refused. Concatenating with "" turns a Nothing code into an
            ' empty string, so Trim never runs on Nothing.
            Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, Etichetta.CodiceProdotto, False, False)
            If (Prodotto.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaProdotto")
            End If
            Dim Materiale As String
            ' The same concatenation gives the MATERIAL cell a string even when the product has no
            ' material.
            Materiale = Prodotto.Materiale & ""

            ' Zero means no document date. It stays zero for reference types other than the four
            ' handled below, and for a packing-list row linked to neither a delivery note nor a
            ' preparation. A zero later leaves the Date cell blank.
            Dim DataRichiestaSpedizione As Integer = 0
            Dim Riferimenti As String = ""

            ' Each reference type supplies the customer's order references and the document date.
            ' Data is overwritten only here, by a date the row has. For any other reference type it
            ' keeps today's date.
            If Etichetta.TipoRiferimento = TipoRiferimento.Allestimento Then
                Dim RigaAllestimento As RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, ModalitaRestituzioneNota.Nessuna)
                Riferimenti = RigaAllestimento.Riferimenti
                DataRichiestaSpedizione = RigaAllestimento.DataAllestimento
                If DataRichiestaSpedizione > 0 Then Data = DataRichiestaSpedizione
            ElseIf Etichetta.TipoRiferimento = TipoRiferimento.DDT Then
                Dim RigaDDT As RigaDDT = FunzioniDDTVendita.RecuperaRigaDDTVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, ModalitaRestituzioneNota.Nessuna)
                Riferimenti = RigaDDT.Riferimenti
                DataRichiestaSpedizione = RigaDDT.DataDDT
                If DataRichiestaSpedizione > 0 Then Data = DataRichiestaSpedizione
            ElseIf Etichetta.TipoRiferimento = FunzioniEtichette.TipoRiferimento.Fattura Then
                Dim RigaFattura As RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, ModalitaRestituzioneNota.Nessuna)
                Riferimenti = RigaFattura.Riferimenti
                DataRichiestaSpedizione = RigaFattura.DataFattura
                If DataRichiestaSpedizione > 0 Then Data = DataRichiestaSpedizione
            ElseIf Etichetta.TipoRiferimento = FunzioniEtichette.TipoRiferimento.PackingList Then
                ' The packing-list helper is an instance built from the current login rather than
                ' a shared call. Inside this branch, this local name hides the imported type of
                ' the same name.
                Dim FunzioniPackingList As New FunzioniPackingList(Login)
                Dim RigaPackingList As RigaPackingList = FunzioniPackingList.RecuperaRigaPackingList(DBData, Etichetta.ChiaveRigaRiferimento)
                ' When a packing-list row carries both links, the delivery-note link wins over the
                ' preparation link.
                If RigaPackingList.ChiaveRigaDDT > 0 Then
                    Dim RigaDDT As RigaDDT
                    RigaDDT = FunzioniDDTVendita.RecuperaRigaDDTVendita(DBData, RigaPackingList.ChiaveRigaDDT, False, ModalitaRestituzioneNota.Nessuna)
                    Riferimenti = RigaDDT.Riferimenti
                    DataRichiestaSpedizione = RigaDDT.DataDDT
                    ' Unlike the three branches above, Data takes the row date without a positive
                    ' check. A zero date here therefore replaces today's date, and that zero is
                    ' what the product-reference lookup later receives.
                    Data = DataRichiestaSpedizione
                ElseIf RigaPackingList.ChiaveRigaAllestimento > 0 Then
                    Dim RigaAllestimento As RigaAllestimento
                    RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, RigaPackingList.ChiaveRigaAllestimento, False, ModalitaRestituzioneNota.Nessuna)
                    Riferimenti = RigaAllestimento.Riferimenti
                    DataRichiestaSpedizione = RigaAllestimento.DataAllestimento
                    Data = DataRichiestaSpedizione
                End If
            End If

            Dim CodiceReferenza As String = ""
            Dim DescrizioneFase As String = ""
            ' The reference key must also be positive. A preparation or delivery-note label with
            ' key zero falls through to the product-reference lookup in the Else branch, dated by
            ' Data.
            If Etichetta.TipoRiferimento = TipoRiferimento.Allestimento AndAlso (Etichetta.ChiaveRigaRiferimento > 0) Then
                Dim RA As RigaAllestimento
                ' The preparation row is read again here and, this time, checked. A missing row
                ' aborts with its key appended to the message, so key 42 gives
                ' "er_RecuperaRigaAllestimentoVendita_42".
                RA = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, ModalitaRestituzioneNota.Nessuna)
                If RA.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & Etichetta.ChiaveRigaRiferimento)
                End If
                ' The customer code comes from the linked sales-order row. A preparation row with
                ' no order link, or an order row with no reference, leaves both strings empty.
                If RA.ChiaveRigaOrdine > 0 Then
                    Dim Referenza As FunzioniOrdiniVendita.ReferenzaRiga
                    Referenza = FunzioniOrdiniVendita.RecuperaReferenzaRiga(DBData, RA.ChiaveRigaOrdine)
                    If Referenza.Chiave > 0 Then
                        CodiceReferenza = Referenza.CodiceReferenza
                        DescrizioneFase = Referenza.DescrizioneReferenza
                    End If
                End If
            ElseIf Etichetta.TipoRiferimento = TipoRiferimento.DDT AndAlso (Etichetta.ChiaveRigaRiferimento > 0) Then
                Dim Referenza As FunzioniDDTVendita.ReferenzaRiga
                ' For delivery notes the reference is read directly by the note row key. No
                ' existence check is made; a Chiave of zero or less just leaves the code empty.
                Referenza = FunzioniDDTVendita.RecuperaReferenzaRiga(DBData, Etichetta.ChiaveRigaRiferimento)

                If Referenza.Chiave > 0 Then
                    CodiceReferenza = Referenza.CodiceReferenza
                    DescrizioneFase = Referenza.DescrizioneReferenza
                End If
            Else
                Dim Referenza As ReferenzaProdotto
                ' Every other case, including invoices and packing lists, looks the reference up
                ' by product code, element and the date in Data. Here the document date chosen
                ' above decides which reference applies; with none found, the customer code cell
                ' shows only a space.
                Referenza = FunzioniProdotti.RecuperaReferenza(DBData, Etichetta.CodiceProdotto, Etichetta.Elemento, Data)
                If Referenza.Chiave > 0 Then
                    CodiceReferenza = Referenza.CodiceReferenzaProdotto
                    DescrizioneFase = Referenza.DescrizioneReferenzaProdotto
                End If
            End If


            ' The section is added to the caller's report, so calling this repeatedly on one
            ' report yields one section per label.
            Dim Section As Section.ISection = Report.AddSection()

            ' Imposto il formato del report
            Section.PageSize.Height = 566
            ' Height 566 and width 377 in the report library's page units give a portrait page
            ' about one and a half times taller than wide.
            Section.PageSize.Width = 377
            '======================================================================
            ' Imposto gli stili del testo
            Dim styleCodiceEAN13 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("IDAutomationHC39M", 11, IndirizzoCartellaFont & "/IDAutomationHC39M.ttf"), Siberix.Graphics.Brushes.Black)

            Dim styleTitoloBig As New Text.Style(New Siberix.Graphics.Font("Arial", 18, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim styleTitolinoNormal As New Text.Style(New Siberix.Graphics.Font("Arial", 10), Siberix.Graphics.Brushes.Black)
            Dim styleCampiGrandi As New Text.Style(New Siberix.Graphics.Font("Arial", 16, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim styleCampiText As New Text.Style(New Siberix.Graphics.Font("Arial", 12, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            ' One table fills the whole section at 100% width and height, with 5 units of spacing.
            ' Every row below is appended to it in print order.
            Dim Table As Table.ITable = Section.AddTable()
            Table.Width = New RelativeWidth(100)
            Table.Height = New RelativeHeight(100)
            Table.Spacings.All = 5

            Dim Row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim Text As Text.IText

            '======================================================================
            Row = Table.AddRow()
            ' The sender header is five full-width rows: two title lines in 18 pt bold, then three
            ' 10 pt address and phone lines. The larger bottom padding on the second and fifth
            ' rows separates the two groups.
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(100)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.LowerCenter
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Paddings.Top = 10
            Cell.Paddings.Left = 10
            Text = Cell.AddText()
            Text.Style = styleTitoloBig
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent("MiriVan S.r.l.")
            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(100)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.LowerCenter
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Paddings.Top = 1
            Cell.Paddings.Left = 10
            Cell.Paddings.Bottom = 4
            Text = Cell.AddText()
            Text.Style = styleTitoloBig
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent("Sealing Technology")
            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(100)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.LowerCenter
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Paddings.Top = 1
            Cell.Paddings.Left = 10
            Cell.Paddings.Bottom = 1
            Text = Cell.AddText()
            Text.Style = styleTitolinoNormal
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent("Via Esempio 1")
            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(100)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.LowerCenter
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Paddings.Top = 1
            Cell.Paddings.Left = 10
            Cell.Paddings.Bottom = 1
            Text = Cell.AddText()
            Text.Style = styleTitolinoNormal
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent("00000 Esempio (XX) ITALY")
            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(100)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.LowerCenter
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Paddings.Top = 1
            Cell.Paddings.Left = 10
            Cell.Paddings.Bottom = 4
            Text = Cell.AddText()
            Text.Style = styleTitolinoNormal
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent("Tel. +39/000/0000000           Fax +39/000/0000001")

            '======================================================================
            Row = Table.AddRow()
            ' From here each data row is a caption cell at 35% and a value cell at 65%, summing to
            ' the table's full width. Captions keep the header's 10-unit left indent, while values
            ' have only 2 on each side.
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(35)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.LowerCenter
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Paddings.Left = 10

            Cell.Paddings.Top = 12
            Cell.Paddings.Bottom = 2
            Text = Cell.AddText()
            Text.Style = styleCampiGrandi
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent("GALDANEX REF")
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(65)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.LowerCenter
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Paddings.Top = 12
            Cell.Paddings.Bottom = 2
            Cell.Paddings.Left = 2
            Cell.Paddings.Right = 2
            Text = Cell.AddText()
            Text.Style = styleCampiGrandi
            Text.Alignment = Siberix.Report.TextAlignment.Left
            ' The trailing space means the value cell always receives some content, even when the
            ' product code is empty. Dimensions, batch and customer code use the same pattern.
            Text.AddContent(Etichetta.CodiceProdotto & " ")
            '======================================================================
            If (Prodotto.Dimensioni & "").Trim <> "" Then
                Row = Table.AddRow()
                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(35)
                Cell.Alignment.Vertical = Siberix.Report.Alignment.LowerCenter
                Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Cell.Paddings.Left = 10
                Cell.Paddings.Top = 12
                Cell.Paddings.Bottom = 2
                Text = Cell.AddText()
                Text.Style = styleCampiGrandi
                Text.Alignment = Siberix.Report.TextAlignment.Left
                Text.AddContent("DIMENSIONS")
                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(65)
                Cell.Alignment.Vertical = Siberix.Report.Alignment.LowerCenter
                Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Cell.Paddings.Top = 12
                Cell.Paddings.Bottom = 2
                Cell.Paddings.Left = 2
                Cell.Paddings.Right = 2
                Text = Cell.AddText()
                Text.Style = styleCampiGrandi
                Text.Alignment = Siberix.Report.TextAlignment.Left
                Text.AddContent(Prodotto.Dimensioni & " ")
            End If
            '======================================================================
            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(35)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.LowerCenter
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Paddings.Left = 10
            Cell.Paddings.Bottom = 2
            Cell.Paddings.Top = 12
            Text = Cell.AddText()
            Text.Style = styleCampiGrandi
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent("MATERIAL")
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(65)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.LowerCenter
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Paddings.Top = 12
            Cell.Paddings.Bottom = 2
            Cell.Paddings.Left = 2
            Cell.Paddings.Right = 2
            Text = Cell.AddText()
            Text.Style = styleCampiGrandi
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(Materiale)
            ' QUANTITY and BATCH NR always print after MATERIAL, whatever data was found.
            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(35)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.LowerCenter
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Paddings.Left = 10
            Cell.Paddings.Top = 12
            Cell.Paddings.Bottom = 2
            Text = Cell.AddText()
            Text.Style = styleCampiGrandi
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent("QUANTITY")
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(65)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.LowerCenter
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Paddings.Top = 12
            Cell.Paddings.Bottom = 2
            Cell.Paddings.Left = 2
            Cell.Paddings.Right = 2
            Text = Cell.AddText()
            Text.Style = styleCampiGrandi
            Text.Alignment = Siberix.Report.TextAlignment.Left
            ' N0 prints the quantity with group separators and no decimals under the current
            ' culture. For example, 12500 becomes "12,500" with an English culture and "12.500"
            ' with an Italian one; a fractional quantity is rounded.
            Text.AddContent(Etichetta.Quantita.ToString("N0"))
            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(35)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.LowerCenter
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Paddings.Left = 10
            Cell.Paddings.Bottom = 2
            Cell.Paddings.Top = 12
            Text = Cell.AddText()
            Text.Style = styleCampiGrandi
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent("BATCH NR")
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(65)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.LowerCenter
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Paddings.Top = 12
            Cell.Paddings.Bottom = 2
            Cell.Paddings.Left = 2
            Cell.Paddings.Right = 2
            Text = Cell.AddText()
            Text.Style = styleCampiGrandi
            Text.Alignment = Siberix.Report.TextAlignment.Left
            ' With no batch key, this prints whatever a newly constructed TestataLotto holds in
            ' LottoInterno, followed by a space.
            Text.AddContent(TestataLotto.LottoInterno & " ")

            '======================================================================
            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(35)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.LowerCenter
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Paddings.Left = 10
            Cell.Paddings.Bottom = 2
            Cell.Paddings.Top = 12
            Text = Cell.AddText()
            Text.Style = styleCampiGrandi
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent("Date")
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(65)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.LowerCenter
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Paddings.Top = 12
            Cell.Paddings.Bottom = 2
            Cell.Paddings.Left = 2
            Cell.Paddings.Right = 2
            Text = Cell.AddText()
            Text.Style = styleCampiGrandi
            Text.Alignment = Siberix.Report.TextAlignment.Left
            ' The integer date is turned into text, parsed as yyyyMMdd with a default format info,
            ' and shown as month and year only, so month 3 of year Y prints as 03/Y. A value that
            ' is not a valid eight-digit date throws a FormatException, which the Catch logs and
            ' rethrows. Today's date is never printed here; with no document date the cell stays
            ' empty.
            If DataRichiestaSpedizione <> 0 Then Text.AddContent(Date.ParseExact(DataRichiestaSpedizione, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("MM/yyyy"))
            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(35)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.LowerCenter
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Paddings.Left = 10
            Cell.Paddings.Bottom = 2
            Cell.Paddings.Top = 12
            Text = Cell.AddText()
            Text.Style = styleCampiGrandi
            Text.Alignment = Siberix.Report.TextAlignment.Left
            ' Environment.NewLine puts the caption on two lines within the narrow caption column.
            Text.AddContent("CUSTOMER" & System.Environment.NewLine & "ORDER NO")
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(65)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.LowerCenter
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Paddings.Top = 12
            Cell.Paddings.Bottom = 2
            Cell.Paddings.Left = 2
            Cell.Paddings.Right = 2
            Text = Cell.AddText()
            Text.Style = styleCampiGrandi
            Text.Alignment = Siberix.Report.TextAlignment.Left
            ' The references are printed as read, with no trailing space, and are empty when no
            ' document row supplied them.
            Text.AddContent(Riferimenti)
            '======================================================================
            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(35)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.LowerCenter
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Paddings.Left = 10
            Cell.Paddings.Bottom = 2
            Cell.Paddings.Top = 12
            Text = Cell.AddText()
            Text.Style = styleCampiGrandi
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent("COSTUMER" & System.Environment.NewLine & "CODE")
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(65)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.LowerCenter
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Paddings.Top = 12
            Cell.Paddings.Bottom = 2
            Cell.Paddings.Left = 2
            Cell.Paddings.Right = 2
            Text = Cell.AddText()
            Text.Style = styleCampiGrandi
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(CodiceReferenza & " ")
            '======================================================================

            If Etichetta.Elemento = "C000022" Then
                Row = Table.AddRow()
                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(100)
                Cell.Alignment.Vertical = Siberix.Report.Alignment.LowerCenter
                Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Cell.Paddings.Top = 20
                Cell.Paddings.Left = 10
                Cell.Paddings.Bottom = 4
                Text = Cell.AddText()
                Text.Style = styleCampiText
                Text.Alignment = Siberix.Report.TextAlignment.Left
                ' AddRichContent interprets the inline b and BR tags as bold text and line breaks.
                ' The doubled quotes are Visual Basic's escape for a literal quote, and the
                ' 20-unit top padding sets these rows apart from the data rows.
                Text.AddRichContent("<b>The licensee:</b> Limited liability companies ""JALBEREL""<BR>Sampletown, The Russian Federation (A code 643)<BR>An INN 0000000000, phone/fax 7(000)0-000-000")
                Row = Table.AddRow()
                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(100)
                Cell.Alignment.Vertical = Siberix.Report.Alignment.LowerCenter
                Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Cell.Paddings.Top = 20
                Cell.Paddings.Left = 10
                Cell.Paddings.Bottom = 4
                Text = Cell.AddText()
                Text.Style = styleCampiText
                Text.Alignment = Siberix.Report.TextAlignment.Left
                Text.AddRichContent("<b>The licensor:</b> Sampleson A.B., etc Sampletown<BR>The Russian Federation (a code 643)<BR>an INN 000000000000")
            End If
        Catch ex As Exception
            ' The exception is logged with the current user and rethrown to the caller. Any
            ' section already added stays in Report.
            Utility.LogRecord(ex, Login.Utente)
            ' A bare Throw rethrows the same exception with its original stack trace. Callers
            ' therefore receive messages such as "er_PrelevaProdotto" or "er_TestataLotto"
            ' unchanged.
            Throw
        End Try
    End Sub
#End Region


End Class
