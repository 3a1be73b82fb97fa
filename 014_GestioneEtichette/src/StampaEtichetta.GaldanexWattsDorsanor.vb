' Builds two printed label layouts by adding content to a Siberix report that the caller passes
' in. Each method looks up its data through PWKernel functions over the ODBC connection, then lays
' out one table that fills the page: two header rows, then rows that pair a caption with a value.
' Both methods follow the same rules. A batch header is loaded only when the label carries a batch
' key, and it must then exist. The reference code is chosen from the label's reference type, with
' a product-level lookup as the fallback branch. Any failure is logged and rethrown. Neither
' method renders or saves the report.
Imports PWKernel
Imports Siberix.Report
Imports Siberix.Report.Section
Imports Siberix.Graphics
Imports Siberix.Report.Table
Imports Siberix
Imports Siberix.Report.Shape


Partial Public Class StampaEtichetta

#Region "Soluzione Esterna"
    ''' <summary>
    ''' Adds one A5 landscape label with large type: two header rows, then five caption/value rows
    ''' holding the product code, the reference code, the order reference, the quantity and the
    ''' internal batch. The order reference and the date used for the product lookup come from the
    ''' sales document row that the label points to.
    ''' </summary>
    Private Sub Stampa_GALDANEX_WATTS_ESTERNA(ByRef DBData As Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal Etichetta As PWKernel.FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String)

        Try

            ' The section is added before any lookup runs. If a later step throws, Report already
            ' holds this section, partly built or empty.
            Dim Sezione As ISection = Report.AddSection

            Sezione.PageSize = PageSizes.A5
            Sezione.PageOrientation = PageOrientation.Landscape

            Dim Codice39 As New Text.Style(New Font("IDAutomationHC39M", 11, IndirizzoCartellaFont & "/IDAutomationHC39M.ttf"), Brushes.Black)
            ' The two smaller bold styles are for the header rows. In the data rows, captions use
            ' the regular 26-point style and values use the bold one.
            Dim Testo14 As New Text.Style(New Font("Arial", 14, FontStyle.Bold), Brushes.Black)
            Dim Testo12 As New Text.Style(New Font("Arial", 12, FontStyle.Bold), Brushes.Black)

            Dim Testo26 As New Text.Style(New Font("Arial", 26), Brushes.Black)
            Dim Testo26Bold As New Text.Style(New Font("Arial", 26, FontStyle.Bold), Brushes.Black)

            ' The "yyyyMMdd" text is converted implicitly to an eight-digit integer. A later
            ' calendar day therefore always compares as a larger number, and any positive document
            ' date below can replace it.
            Dim DataOrdine As Integer = DateTime.Now.ToString("yyyyMMdd")
            Dim RiferimentoOrdineVendita As String = ""

            ' Only these three reference types set the order reference and can change the date.
            ' Any other type leaves the Order cell empty and keeps today. The lookup runs even
            ' when ChiaveRigaRiferimento is zero or negative, and each helper is built with the
            ' current Login.
            Select Case Etichetta.TipoRiferimento

                Case FunzioniEtichette.TipoRiferimento.AllestimentoVendita
                    Dim PFunzioniAllestimentoVendita As New PWKernel.FunzioniAllestimentiVendita(Login)
                    Dim RigaAllestimentoVendita As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento = PFunzioniAllestimentoVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento)
                    RiferimentoOrdineVendita = RigaAllestimentoVendita.Riferimenti
                    ' A document date of zero or less is treated as absent, so today's date stays
                    ' in place.
                    If RigaAllestimentoVendita.DataAllestimento > 0 Then DataOrdine = RigaAllestimentoVendita.DataAllestimento

                Case FunzioniEtichette.TipoRiferimento.DDTVendita
                    Dim PFunzioniDDTVendita As New PWKernel.FunzioniDDTVendita(Login)
                    Dim RigaDDTVendita As PWKernel.FunzioniDDTVendita.RigaDDT = PFunzioniDDTVendita.RecuperaRigaDDTVendita(DBData, Etichetta.ChiaveRigaRiferimento)
                    RiferimentoOrdineVendita = RigaDDTVendita.Riferimenti
                    If RigaDDTVendita.DataDDT > 0 Then DataOrdine = RigaDDTVendita.DataDDT

                Case FunzioniEtichette.TipoRiferimento.FatturaVendita
                    Dim PFunzioniFattureVendita As New PWKernel.FunzioniFattureVendita(Login)
                    Dim RigaFattureVendita As PWKernel.FunzioniFattureVendita.RigaFattura = PFunzioniFattureVendita.RecuperaRigaFatturaVendita(DBData, Etichetta.ChiaveRigaRiferimento)
                    RiferimentoOrdineVendita = RigaFattureVendita.Riferimenti
                    If RigaFattureVendita.DataFattura > 0 Then DataOrdine = RigaFattureVendita.DataFattura

            End Select


            Dim ReferenzaOrdine As String = ""
            Dim DescrizioneReferenzaOrdine As String = ""

            ' Each branch requires a positive row key. A label with a matching type but a key of
            ' zero or less falls through to the product lookup in the Else branch.
            If Etichetta.TipoRiferimento = FunzioniEtichette.TipoRiferimento.AllestimentoVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then

                Dim RigaAllestimentoVendita As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento)

                ' A missing preparation row aborts the whole label. The catch below logs the
                ' exception and passes it on.
                If RigaAllestimentoVendita.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & Etichetta.ChiaveRigaRiferimento)

                ' A preparation row that has no order line leaves both reference strings empty.
                ' This branch has no fallback to the product reference.
                If RigaAllestimentoVendita.ChiaveRigaOrdine > 0 Then
                    'Carico la referenza dalla riga ordine
                    Dim ReferenzaOrdineVendita As PWKernel.FunzioniOrdiniVendita.ReferenzaRiga = FunzioniOrdiniVendita.RecuperaReferenzaRiga(DBData, RigaAllestimentoVendita.ChiaveRigaOrdine)
                    If ReferenzaOrdineVendita.Chiave > 0 Then
                        ReferenzaOrdine = ReferenzaOrdineVendita.CodiceReferenza
                        DescrizioneReferenzaOrdine = ReferenzaOrdineVendita.DescrizioneReferenza
                    End If
                End If

            ElseIf Etichetta.TipoRiferimento = FunzioniEtichette.TipoRiferimento.DDTVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then

                ' The DDT reference is read with the label's own row key. If no row is found, both
                ' strings stay empty.
                Dim ReferenzaDDTVendita As PWKernel.FunzioniDDTVendita.ReferenzaRiga = FunzioniDDTVendita.RecuperaReferenzaRiga(DBData, Etichetta.ChiaveRigaRiferimento)
                If ReferenzaDDTVendita.Chiave > 0 Then
                    ReferenzaOrdine = ReferenzaDDTVendita.CodiceReferenza
                    DescrizioneReferenzaOrdine = ReferenzaDDTVendita.DescrizioneReferenza
                End If

            ElseIf Etichetta.TipoRiferimento = FunzioniEtichette.TipoRiferimento.FatturaVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then

                ' This branch works like the DDT one. An invoice row with no reference leaves the
                ' reference cell blank rather than trying the product lookup.
                Dim ReferenzaFatturaVendita As PWKernel.FunzioniFattureVendita.ReferenzaRiga = FunzioniFattureVendita.RecuperaReferenzaRiga(DBData, Etichetta.ChiaveRigaRiferimento)
                If ReferenzaFatturaVendita.Chiave > 0 Then
                    ReferenzaOrdine = ReferenzaFatturaVendita.CodiceReferenza
                    DescrizioneReferenzaOrdine = ReferenzaFatturaVendita.DescrizioneReferenza
                End If

            Else

                ' DataOrdine reaches only this lookup. This branch runs only when the type is none
                ' of the three, or when the row key is not positive; a row that was not found
                ' leaves today's date.
                Dim ReferenzaProdotto As PWKernel.FunzioniProdotti.ReferenzaProdotto = FunzioniProdotti.RecuperaReferenza(DBData, Etichetta.CodiceProdotto, Etichetta.Elemento, DataOrdine)
                ' A key of zero or less means no product reference matched the code, element and
                ' date, so the strings stay empty.
                If ReferenzaProdotto.Chiave > 0 Then
                    ReferenzaOrdine = ReferenzaProdotto.CodiceReferenzaProdotto
                    DescrizioneReferenzaOrdine = ReferenzaProdotto.DescrizioneReferenzaProdotto
                End If

            End If

            ' A default header is built first, so the Batch cell still has an object to read when
            ' the label has no batch key.
            Dim TestataLotto As New PWKernel.FunzioniControlloQualita.TestataLotto

            If Etichetta.ChiaveTestataLotto > 0 Then

                TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, Etichetta.ChiaveTestataLotto)
                ' Unlike the preparation-row error, this message does not carry the key that
                ' failed.
                If TestataLotto.Chiave <= 0 Then Throw New Exception("er_TestataLotto")

            End If

            ' The table takes the whole section in both directions. Spacings of 10 separate the
            ' cells.
            Dim TabellaIntestazione As ITable = Sezione.AddTable
            TabellaIntestazione.Width = New RelativeWidth(100)
            TabellaIntestazione.Height = New RelativeHeight(100)
            TabellaIntestazione.Spacings.All = 10


            'GALDANEX
            Dim Riga As IRow = TabellaIntestazione.AddRow
            ' Header rows use a single cell at 100 percent. Each data row uses two cells, 35 for
            ' the caption and 65 for the value, which together fill the same width.
            Dim Cella As ICell = Riga.AddCell
            Cella.Width = New RelativeWidth(100)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            Dim TestoCella As Text.IText = Cella.AddText
            TestoCella.Style = Testo14
            TestoCella.Alignment = TextAlignment.Left
            TestoCella.AddContent("MiriVan S.r.l.")

            'SEALING TECHNOLOGY
            Riga = TabellaIntestazione.AddRow
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(100)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            ' The small top padding keeps the tagline close to the name above it. The larger
            ' bottom padding separates the header from the data rows.
            Cella.Paddings.Top = 1
            Cella.Paddings.Bottom = 10
            TestoCella = Cella.AddText
            TestoCella.Style = Testo12
            TestoCella.Alignment = TextAlignment.Left
            TestoCella.AddContent("Sealing Technology")

            'REF. GALDANEX:
            Riga = TabellaIntestazione.AddRow
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(35)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            ' Every data row uses the same 16/2 padding on both of its cells, so the caption and
            ' the value share one baseline band.
            Cella.Paddings.Top = 16
            Cella.Paddings.Bottom = 2
            TestoCella = Cella.AddText
            TestoCella.Style = Testo26
            TestoCella.Alignment = TextAlignment.Left
            TestoCella.AddContent("Ref. GALDANEX")
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(65)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Top = 16
            Cella.Paddings.Bottom = 2
            TestoCella = Cella.AddText
            TestoCella.Style = Testo26Bold
            TestoCella.Alignment = TextAlignment.Left
            ' The product code is printed exactly as it is stored on the label.
            TestoCella.AddContent(Etichetta.CodiceProdotto)


            'Ref. cliente:
            Riga = TabellaIntestazione.AddRow
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(35)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Top = 16
            Cella.Paddings.Bottom = 2
            TestoCella = Cella.AddText
            TestoCella.Style = Testo26
            TestoCella.Alignment = TextAlignment.Left
            TestoCella.AddContent("Ref. NORDAX")
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(65)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Top = 16
            Cella.Paddings.Bottom = 2
            TestoCella = Cella.AddText
            TestoCella.Style = Testo26Bold
            TestoCella.Alignment = TextAlignment.Left
            ' The trailing space means the cell always gets non-empty content, even when no
            ' reference was found.
            TestoCella.AddContent(ReferenzaOrdine & " ")

            'Order:
            Riga = TabellaIntestazione.AddRow
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(35)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Top = 16
            Cella.Paddings.Bottom = 2
            TestoCella = Cella.AddText
            TestoCella.Style = Testo26
            TestoCella.Alignment = TextAlignment.Left
            TestoCella.AddContent("Order")
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(65)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Top = 16
            Cella.Paddings.Bottom = 2
            TestoCella = Cella.AddText
            TestoCella.Style = Testo26Bold
            TestoCella.Alignment = TextAlignment.Left
            ' This value stays empty when the reference type is not one of the three handled in
            ' the Select, or when the row has no references.
            TestoCella.AddContent(RiferimentoOrdineVendita)


            'Quantity:
            Riga = TabellaIntestazione.AddRow
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(35)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Top = 16
            Cella.Paddings.Bottom = 2
            TestoCella = Cella.AddText
            TestoCella.Style = Testo26
            TestoCella.Alignment = TextAlignment.Left
            TestoCella.AddContent("Quantity")
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(65)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Top = 16
            Cella.Paddings.Bottom = 2
            TestoCella = Cella.AddText
            TestoCella.Style = Testo26Bold
            TestoCella.Alignment = TextAlignment.Left
            ' "N0" uses the current culture's group separator and shows no decimals. For example,
            ' 12500 prints as "12,500" under en-US and as "12.500" under it-IT.
            TestoCella.AddContent(Etichetta.Quantita.ToString("N0"))

            'Batch:
            Riga = TabellaIntestazione.AddRow
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(35)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Top = 16
            Cella.Paddings.Bottom = 2
            TestoCella = Cella.AddText
            TestoCella.Style = Testo26
            TestoCella.Alignment = TextAlignment.Left
            TestoCella.AddContent("Batch")
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(65)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Top = 16
            Cella.Paddings.Bottom = 2
            TestoCella = Cella.AddText
            TestoCella.Style = Testo26Bold
            TestoCella.Alignment = TextAlignment.Left
            ' When the label has no batch key, this reads the field from the default header built
            ' above.
            TestoCella.AddContent(TestataLotto.LottoInterno)


        Catch ex As Exception
            ' The error is logged and passed on, so the caller does not print this label missing
            ' or incomplete. Utility and Login must be set, or this handler itself throws.
            Utility.LogRecord(ex, Login.Utente)
            ' A bare Throw rethrows the same exception object and keeps its original stack trace.
            Throw
        End Try

    End Sub

#End Region

#Region "Soluzione INT"

    ''' <summary>
    ''' Builds a small label, 200 by 130 in the report's page units. It shows the element's code in
    ''' one caption and adds a Material row taken from the product master. It has no Order row, and
    ''' its date for the product lookup is always today.
    ''' </summary>
    Private Sub Stampa_GALDANEX_DORSANOR_INT(ByRef DBData As Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal Etichetta As PWKernel.FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String)

        Try

            ' The element master is loaded with its default addresses. Only its Sigla is used, to
            ' build the second caption, and no check is made that the element was found.
            Dim Elemento As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Etichetta.Elemento, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Predefiniti)

            ' No sales document is read in this method, so this value is always today's date. It
            ' only feeds the product reference lookup.
            Dim DataOrdine As Integer = DateTime.Now.ToString("yyyyMMdd")

            Dim TestataLotto As New PWKernel.FunzioniControlloQualita.TestataLotto

            ' The batch is resolved before the reference and the product, so a missing batch stops
            ' the method before any other lookup runs.
            If Etichetta.ChiaveTestataLotto > 0 Then

                TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, Etichetta.ChiaveTestataLotto)
                If TestataLotto.Chiave <= 0 Then Throw New Exception("er_TestataLotto")

            End If

            '/////////////////////////// RECUPERO REFERENZA PRODOTTO /////////////////////////// 

            Dim ReferenzaOrdine As String = ""
            Dim DescrizioneReferenzaOrdine As String = ""

            ' Only preparation and DDT rows are handled here. An invoice label falls into the Else
            ' branch and takes the product reference, even when it has a positive row key.
            If Etichetta.TipoRiferimento = FunzioniEtichette.TipoRiferimento.AllestimentoVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then

                Dim RigaAllestimentoVendita As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento)

                ' As in the external layout, a missing preparation row aborts the label. The
                ' exception message carries the row key that failed.
                If RigaAllestimentoVendita.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & Etichetta.ChiaveRigaRiferimento)

                If RigaAllestimentoVendita.ChiaveRigaOrdine > 0 Then
                    'Carico la referenza dalla riga ordine
                    Dim ReferenzaOrdineVendita As PWKernel.FunzioniOrdiniVendita.ReferenzaRiga = FunzioniOrdiniVendita.RecuperaReferenzaRiga(DBData, RigaAllestimentoVendita.ChiaveRigaOrdine)
                    If ReferenzaOrdineVendita.Chiave > 0 Then
                        ReferenzaOrdine = ReferenzaOrdineVendita.CodiceReferenza
                        DescrizioneReferenzaOrdine = ReferenzaOrdineVendita.DescrizioneReferenza
                    End If
                End If

            ElseIf Etichetta.TipoRiferimento = FunzioniEtichette.TipoRiferimento.DDTVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then

                Dim ReferenzaDDTVendita As PWKernel.FunzioniDDTVendita.ReferenzaRiga = FunzioniDDTVendita.RecuperaReferenzaRiga(DBData, Etichetta.ChiaveRigaRiferimento)
                If ReferenzaDDTVendita.Chiave > 0 Then
                    ReferenzaOrdine = ReferenzaDDTVendita.CodiceReferenza
                    DescrizioneReferenzaOrdine = ReferenzaDDTVendita.DescrizioneReferenza
                End If

            Else

                ' For every label that reaches this branch, the lookup uses today's date, because
                ' DataOrdine is never replaced in this method.
                Dim ReferenzaProdotto As PWKernel.FunzioniProdotti.ReferenzaProdotto = FunzioniProdotti.RecuperaReferenza(DBData, Etichetta.CodiceProdotto, Etichetta.Elemento, DataOrdine)
                If ReferenzaProdotto.Chiave > 0 Then
                    ReferenzaOrdine = ReferenzaProdotto.CodiceReferenzaProdotto
                    DescrizioneReferenzaOrdine = ReferenzaProdotto.DescrizioneReferenzaProdotto
                End If

            End If


            '/////////////////////////// RECUPERO MATERIALE PRODOTTO ///////////////////////////

            Dim MaterialeProdotto As String = ""

            ' The product master is read only to get the material.
            Dim ProdottoOrdinato As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, Etichetta.CodiceProdotto)

            ' Concatenating with "" turns a Nothing code into an empty string before Trim. A
            ' missing product therefore leaves the material blank instead of throwing.
            If (ProdottoOrdinato.Codice & "").Trim <> "" Then
                MaterialeProdotto = ProdottoOrdinato.Materiale
            End If

            ' Here the section is added after every lookup has succeeded. A failure earlier in the
            ' method leaves Report unchanged.
            Dim Sezione As ISection = Report.AddSection
            ' Height and width are set one at a time on the section's existing PageSize, rather
            ' than by assigning a predefined size.
            Sezione.PageSize.Height = 130
            Sezione.PageSize.Width = 200


            '/////////////////////////// CREAZIONE STILI TESTO ETICHETTA ///////////////////////////

            Dim Codice39 As New Text.Style(New Font("IDAutomationHC39M", 11, IndirizzoCartellaFont & "/IDAutomationHC39M.ttf"), Brushes.Black)
            ' On the small page, 6-point type is used for the two header lines and 10-point type
            ' for the caption/value rows.
            Dim Testo6Bold As New Text.Style(New Font("Arial", 6, FontStyle.Bold), Brushes.Black)
            Dim Testo6 As New Text.Style(New Font("Arial", 6), Brushes.Black)
            Dim Testo10 As New Text.Style(New Font("Arial", 10), Brushes.Black)
            Dim Testo10Bold As New Text.Style(New Font("Arial", 10, FontStyle.Bold), Brushes.Black)


            '///////////////////////////// CREO TABELLA ETICHETTA //////////////////////////////


            Dim TabellaIntestazione As ITable = Sezione.AddTable
            ' No cell spacing is set here, so the gaps between rows come only from the cell
            ' paddings below.
            TabellaIntestazione.Width = New RelativeWidth(100)
            TabellaIntestazione.Height = New RelativeHeight(100)


            Dim Riga As IRow = TabellaIntestazione.AddRow
            Dim Cella As ICell = Riga.AddCell
            Cella.Width = New RelativeWidth(100)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Top = 4
            ' The left padding of 4 matches the caption cells below, so the header lines up with
            ' the first column.
            Cella.Paddings.Left = 4
            Dim TestoCella As Text.IText = Cella.AddText
            TestoCella.Style = Testo6Bold
            TestoCella.Alignment = TextAlignment.Left
            TestoCella.AddContent("MiriVan S.r.l.")

            Riga = TabellaIntestazione.AddRow
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(100)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Top = 1
            Cella.Paddings.Left = 4
            Cella.Paddings.Bottom = 4
            TestoCella = Cella.AddText
            TestoCella.Style = Testo6
            TestoCella.Alignment = TextAlignment.Left
            TestoCella.AddContent("Sealing Technology")

            Riga = TabellaIntestazione.AddRow
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(35)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Left = 4
            ' Vertical padding sets top and bottom together, giving every data row 4 above and 4
            ' below.
            Cella.Paddings.Vertical = 4
            TestoCella = Cella.AddText
            TestoCella.Style = Testo10
            TestoCella.Alignment = TextAlignment.Left
            TestoCella.AddContent("Ref. GALDANEX")

            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(65)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            ' Value cells get 2 on the left and right instead of the caption's 4 on the left only.
            Cella.Paddings.Horizontal = 2
            Cella.Paddings.Vertical = 4
            TestoCella = Cella.AddText
            TestoCella.Style = Testo10Bold
            TestoCella.Alignment = TextAlignment.Left
            ' The trailing space means the cell always gets non-empty content, even when the
            ' product code is empty.
            TestoCella.AddContent(Etichetta.CodiceProdotto & " ")

            Riga = TabellaIntestazione.AddRow
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(35)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Left = 4
            Cella.Paddings.Vertical = 4
            TestoCella = Cella.AddText
            TestoCella.Style = Testo10
            TestoCella.Alignment = TextAlignment.Left
            ' The caption comes from the element master, so its text changes with the element on
            ' the label.
            TestoCella.AddContent("Ref. " & Elemento.Sigla & "")

            Cella = Riga.AddCell
            ' This value cell is 60 wide, while the value cells in the other rows are 65.
            Cella.Width = New RelativeWidth(60)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Horizontal = 2
            Cella.Paddings.Vertical = 4
            TestoCella = Cella.AddText
            TestoCella.Style = Testo10Bold
            TestoCella.Alignment = TextAlignment.Left
            TestoCella.AddContent(ReferenzaOrdine & " ")


            Riga = TabellaIntestazione.AddRow
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(35)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Left = 4
            Cella.Paddings.Vertical = 4
            TestoCella = Cella.AddText
            TestoCella.Style = Testo10
            TestoCella.Alignment = TextAlignment.Left
            TestoCella.AddContent("Material")

            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(65)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Horizontal = 2
            Cella.Paddings.Vertical = 4
            TestoCella = Cella.AddText
            TestoCella.Style = Testo10Bold
            TestoCella.Alignment = TextAlignment.Left
            ' The material is blank when the product was not found or has no material set.
            TestoCella.AddContent(MaterialeProdotto & " ")


            Riga = TabellaIntestazione.AddRow
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(35)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Left = 4
            Cella.Paddings.Vertical = 4
            TestoCella = Cella.AddText
            TestoCella.Style = Testo10
            TestoCella.Alignment = TextAlignment.Left
            TestoCella.AddContent("Quantity")

            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(65)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Horizontal = 2
            Cella.Paddings.Vertical = 4
            TestoCella = Cella.AddText
            TestoCella.Style = Testo10Bold
            TestoCella.Alignment = TextAlignment.Left
            ' The format works as on the external label: culture-dependent group separators and no
            ' decimals.
            TestoCella.AddContent(Etichetta.Quantita.ToString("N0"))

            Riga = TabellaIntestazione.AddRow
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(35)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Left = 4
            Cella.Paddings.Vertical = 4
            TestoCella = Cella.AddText
            TestoCella.Style = Testo10
            TestoCella.Alignment = TextAlignment.Left
            TestoCella.AddContent("Batch")

            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(65)
            Cella.Alignment.Vertical = Alignment.Middle
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Horizontal = 2
            Cella.Paddings.Vertical = 4
            TestoCella = Cella.AddText
            TestoCella.Style = Testo10Bold
            TestoCella.Alignment = TextAlignment.Left
            ' When the label has no batch key, this reads the field from the default header built
            ' at the start.
            TestoCella.AddContent(TestataLotto.LottoInterno & " ")

        Catch ex As Exception
            ' Failures from the element, batch, reference and product lookups, and from the layout
            ' steps, all end here. They are logged and then passed on to the caller unchanged.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try

    End Sub

#End Region

End Class
