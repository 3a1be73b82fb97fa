' Builds sales product labels into a Siberix report, and each method adds one page section to the
' report passed in. The two small-label methods first resolve the element's record and a product
' reference for the customer. That reference comes from the allestimento, DDT or product reference
' tables, chosen by the label's reference type. They then lay out one table of caption/value rows.
' The INT variant also reads the lot header and the source document's references and date, adding
' Order and Batch rows. The large-label method prints the recipient's name and first shipping
' address in big type, or fixed text when no element is set. Every method logs and rethrows, and
' the key checks that throw run before AddSection.
Imports System.Data.Odbc

Partial Public Class StampaEtichetta

#Region " Dichiarazioni "


#End Region

#Region " Stampa MiriVan Piccola (Vendita) "

    ''' <summary>
    ''' Small label with six row groups: two header lines, the fixed reference, the element's
    ''' reference, order, quantity and batch. The date used for the product reference lookup is the
    ''' source document's date when it has one, otherwise today's. A zero lot key prints an empty
    ''' batch; a positive lot key that does not resolve throws.
    ''' </summary>
    Private Sub Stampa_GALDANEX_VENDITA_EST_INT(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal Etichetta As PWKernel.FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String)

        Try

            Dim IndirizziElemento As PWKernel.FunzioniElementi.AnagraficaElementi
            ' Only Sigla is read from this record, to build the caption of the customer-reference
            ' row.
            IndirizziElemento = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Etichetta.Elemento, Nothing, False, False, False, False, False)

            Dim DataOggi As Integer
            ' The eight-digit yyyyMMdd text becomes an Integer, so dates compare as plain numbers
            ' (year×10000 + month×100 + day). It can be replaced below by the document's own date
            ' and is then passed to RecuperaReferenza.
            DataOggi = DateTime.Now.ToString("yyyyMMdd")

            ' Recupero testata lotto
            Dim TestataLotto As PWKernel.FunzioniControlloQualita.TestataLotto
            ' Starts as a fresh empty header, so when the label has no lot key the Batch row reads
            ' LottoInterno from this blank instance instead of failing.
            TestataLotto = New PWKernel.FunzioniControlloQualita.TestataLotto
            ' The lookup runs only for a positive key. A header that comes back with Chiave ≤ 0
            ' aborts the label before any section is added to the report.
            If Etichetta.ChiaveTestataLotto > 0 Then
                TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, Etichetta.ChiaveTestataLotto)
                If Not TestataLotto.Chiave > 0 Then
                    Throw New Exception("er_TestataLotto")
                End If
            End If

            ' Stays empty when the reference type matches no Case below, so the Order row then
            ' prints blank.
            Dim RifOrdine As String = ""

            ' Provenienza della riga dell'etichetta
            Select Case Etichetta.TipoRiferimento

                ' Allestimenti
                Case PWKernel.FunzioniEtichette.TipoRiferimento.Allestimento

                    Dim RigaAllestimento As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento
                    ' The row's Riferimenti text feeds the Order row. A positive DataAllestimento
                    ' replaces today's date for the product reference lookup, while zero keeps
                    ' today's.
                    RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, Nothing)

                    RifOrdine = RigaAllestimento.Riferimenti
                    If RigaAllestimento.DataAllestimento > 0 Then DataOggi = RigaAllestimento.DataAllestimento

                    ' DDT
                Case PWKernel.FunzioniEtichette.TipoRiferimento.DDT

                    Dim RigaDDT As PWKernel.FunzioniDDTVendita.RigaDDT
                    ' Same pattern for a DDT row: Riferimenti becomes the order text, and a
                    ' positive DataDDT overrides the lookup date.
                    RigaDDT = FunzioniDDTVendita.RecuperaRigaDDTVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, Nothing)

                    RifOrdine = RigaDDT.Riferimenti
                    If RigaDDT.DataDDT > 0 Then DataOggi = RigaDDT.DataDDT

                    ' Fatture
                Case PWKernel.FunzioniEtichette.TipoRiferimento.Fattura

                    Dim RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura
                    ' Same pattern for an invoice row. An invoice label still resolves its product
                    ' through the Else branch below, so the invoice date set here is the date that
                    ' lookup uses.
                    RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, Nothing)

                    RifOrdine = RigaFattura.Riferimenti
                    If RigaFattura.DataFattura > 0 Then DataOggi = RigaFattura.DataFattura

            End Select

            ' Recupera codice prodotto in caso di prodotto rispetto alla data indicata
            Dim CodiceProdotto As String = ""
            ' Filled from the same reference as CodiceProdotto, but no row of this label prints
            ' it.
            Dim FlushDescrizioneProdotto As String = ""

            ' Picks the product reference source. An allestimento row with a key goes through its
            ' sales-order line, and a DDT row with a key uses the DDT line's own reference. Every
            ' other case, including invoices and any zero key, searches the product reference
            ' table by code, element and date. When nothing is found, CodiceProdotto stays empty
            ' and the value cell prints a single space.
            If Etichetta.TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.Allestimento AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then

                Dim RigaAllestimento As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento
                RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, Nothing)

                ' In this branch a missing allestimento row throws, with its key in the message.
                ' For example, key 57 gives er_RecuperaRigaAllestimentoVendita_57.
                If Not RigaAllestimento.Chiave > 0 Then
                    Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & Etichetta.ChiaveRigaRiferimento)
                End If

                ' An allestimento row with no order line leaves the code empty rather than
                ' failing.
                If RigaAllestimento.ChiaveRigaOrdine > 0 Then

                    Dim ReferenzaRigaOrdine As PWKernel.FunzioniOrdiniVendita.ReferenzaRiga
                    ReferenzaRigaOrdine = FunzioniOrdiniVendita.RecuperaReferenzaRiga(DBData, RigaAllestimento.ChiaveRigaOrdine)
                    If ReferenzaRigaOrdine.Chiave > 0 Then
                        CodiceProdotto = ReferenzaRigaOrdine.CodiceReferenza
                        FlushDescrizioneProdotto = ReferenzaRigaOrdine.DescrizioneReferenza
                    End If

                End If

            ElseIf Etichetta.TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.DDT AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then

                Dim ReferenzaRigaDDT As PWKernel.FunzioniDDTVendita.ReferenzaRiga
                ReferenzaRigaDDT = FunzioniDDTVendita.RecuperaReferenzaRiga(DBData, Etichetta.ChiaveRigaRiferimento)
                If ReferenzaRigaDDT.Chiave > 0 Then
                    CodiceProdotto = ReferenzaRigaDDT.CodiceReferenza
                    FlushDescrizioneProdotto = ReferenzaRigaDDT.DescrizioneReferenza
                End If

            Else

                Dim ReferenzaProdotto As PWKernel.FunzioniProdotti.ReferenzaProdotto
                ' Example: an invoice label whose DataFattura is positive reaches here, and the
                ' reference valid at that invoice date is chosen rather than today's.
                ReferenzaProdotto = FunzioniProdotti.RecuperaReferenza(DBData, Etichetta.CodiceProdotto, Etichetta.Elemento, DataOggi)

                If ReferenzaProdotto.Chiave > 0 Then
                    CodiceProdotto = ReferenzaProdotto.CodiceReferenzaProdotto
                    FlushDescrizioneProdotto = ReferenzaProdotto.DescrizioneReferenzaProdotto
                End If

            End If

            Dim SezioneEtichetta As Siberix.Report.Section.ISection
            ' The section is created only after every lookup above, so a lookup error leaves the
            ' report without a new page. Height 130 and width 200 are set directly on the
            ' section's page size.
            SezioneEtichetta = Report.AddSection
            SezioneEtichetta.PageSize.Height = 130
            SezioneEtichetta.PageSize.Width = 200

            Dim StileCodice39 As Siberix.Report.Text.Style
            Dim StileTitolo As Siberix.Report.Text.Style
            Dim StileDescrizione As Siberix.Report.Text.Style

            Dim StileDescrizioneBold As Siberix.Report.Text.Style
            Dim StileDescrizioneBoldLarge As Siberix.Report.Text.Style

            ' The barcode style loads its font from a file inside IndirizzoCartellaFont, joined
            ' with a forward slash.
            StileCodice39 = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("IDAutomationHC39M", 11, IndirizzoCartellaFont & "/IDAutomationHC39M.ttf"), Siberix.Graphics.Brushes.Black)
            StileTitolo = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            StileDescrizione = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)

            ' Despite its name, StileDescrizioneBold is regular-weight Arial 10. Captions use it,
            ' while values use the bold Arial 10 of StileDescrizioneBoldLarge.
            StileDescrizioneBold = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10), Siberix.Graphics.Brushes.Black)
            StileDescrizioneBoldLarge = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim TabellaPrincipale As Siberix.Report.Table.ITable
            Dim RigaTabella As Siberix.Report.Table.IRow
            Dim CellaTabella As Siberix.Report.Table.ICell
            Dim TestoCella As Siberix.Report.Text.IText

            ' The table is set to fill the whole section in both directions, and each row's cell
            ' widths add up to 100 per cent.
            TabellaPrincipale = SezioneEtichetta.AddTable()
            TabellaPrincipale.Width = New Siberix.Report.RelativeWidth(100)
            TabellaPrincipale.Height = New Siberix.Report.RelativeHeight(100)

            RigaTabella = TabellaPrincipale.AddRow()

            ' The first two rows hold a single full-width cell each, with the company name in the
            ' 6-point bold title style and the tagline below it in regular 6-point type.
            CellaTabella = RigaTabella.AddCell()
            CellaTabella.Width = New Siberix.Report.RelativeWidth(100)
            CellaTabella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellaTabella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellaTabella.Paddings.Top = 4
            CellaTabella.Paddings.Left = 4

            TestoCella = CellaTabella.AddText
            TestoCella.Style = StileTitolo
            TestoCella.Alignment = Siberix.Report.TextAlignment.Left
            TestoCella.AddContent("MiriVan S.r.l.")

            RigaTabella = TabellaPrincipale.AddRow()

            CellaTabella = RigaTabella.AddCell()
            CellaTabella.Width = New Siberix.Report.RelativeWidth(100)
            CellaTabella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellaTabella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ' Top padding 1 keeps the tagline close to the title, and bottom padding 4 separates
            ' it from the data rows.
            CellaTabella.Paddings.Top = 1
            CellaTabella.Paddings.Left = 4
            CellaTabella.Paddings.Bottom = 4

            TestoCella = CellaTabella.AddText
            TestoCella.Style = StileDescrizione
            TestoCella.Alignment = Siberix.Report.TextAlignment.Left
            TestoCella.AddContent("Sealing Technology")

            ' Riga 2
            ' --------------------

            RigaTabella = TabellaPrincipale.AddRow()

            CellaTabella = RigaTabella.AddCell()
            ' Each data row splits 35/65: caption on the left with 4 units of left indent, value
            ' on the right with 2 units of padding all round.
            CellaTabella.Width = New Siberix.Report.RelativeWidth(35)
            CellaTabella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellaTabella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellaTabella.Paddings.Left = 4
            CellaTabella.Paddings.Top = 2
            CellaTabella.Paddings.Bottom = 2

            TestoCella = CellaTabella.AddText
            TestoCella.Style = StileDescrizioneBold
            TestoCella.Alignment = Siberix.Report.TextAlignment.Left
            TestoCella.AddContent("Ref. GALDANEX")

            CellaTabella = RigaTabella.AddCell()
            CellaTabella.Width = New Siberix.Report.RelativeWidth(65)
            CellaTabella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellaTabella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellaTabella.Paddings.All = 2

            TestoCella = CellaTabella.AddText
            TestoCella.Style = StileDescrizioneBoldLarge
            TestoCella.Alignment = Siberix.Report.TextAlignment.Left
            ' Appending a space means a Nothing product code still gives the cell a one-space
            ' string.
            TestoCella.AddContent(Etichetta.CodiceProdotto & " ")

            ' Riga 3
            ' --------------------

            RigaTabella = TabellaPrincipale.AddRow()

            CellaTabella = RigaTabella.AddCell()
            CellaTabella.Width = New Siberix.Report.RelativeWidth(35)
            CellaTabella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellaTabella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellaTabella.Paddings.Left = 4
            CellaTabella.Paddings.Bottom = 2
            CellaTabella.Paddings.Top = 2

            TestoCella = CellaTabella.AddText
            TestoCella.Style = StileDescrizioneBold
            TestoCella.Alignment = Siberix.Report.TextAlignment.Left
            ' The trailing & "" turns a Nothing Sigla into an empty string, so the caption is at
            ' least "Ref. ".
            TestoCella.AddContent("Ref. " & IndirizziElemento.Sigla & "")

            CellaTabella = RigaTabella.AddCell()
            CellaTabella.Width = New Siberix.Report.RelativeWidth(65)
            CellaTabella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellaTabella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellaTabella.Paddings.All = 2

            TestoCella = CellaTabella.AddText
            TestoCella.Style = StileDescrizioneBoldLarge
            TestoCella.Alignment = Siberix.Report.TextAlignment.Left
            ' This is the customer's reference code resolved above, which is not the same field as
            ' the label's own product code two rows up.
            TestoCella.AddContent(CodiceProdotto & " ")

            ' Riga 4
            ' --------------------

            RigaTabella = TabellaPrincipale.AddRow()

            CellaTabella = RigaTabella.AddCell()
            CellaTabella.Width = New Siberix.Report.RelativeWidth(35)
            CellaTabella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellaTabella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellaTabella.Paddings.Left = 4
            CellaTabella.Paddings.Top = 2
            CellaTabella.Paddings.Bottom = 2

            TestoCella = CellaTabella.AddText
            TestoCella.Style = StileDescrizioneBold
            TestoCella.Alignment = Siberix.Report.TextAlignment.Left
            TestoCella.AddContent("Order")

            CellaTabella = RigaTabella.AddCell()
            CellaTabella.Width = New Siberix.Report.RelativeWidth(65)
            CellaTabella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellaTabella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellaTabella.Paddings.All = 2

            TestoCella = CellaTabella.AddText
            TestoCella.Style = StileDescrizioneBoldLarge
            TestoCella.Alignment = Siberix.Report.TextAlignment.Left
            ' Holds the source row's Riferimenti, or an empty string when the reference type is
            ' not allestimento, DDT or invoice.
            TestoCella.AddContent(RifOrdine)

            ' Riga 5
            ' --------------------

            RigaTabella = TabellaPrincipale.AddRow()

            CellaTabella = RigaTabella.AddCell()
            CellaTabella.Width = New Siberix.Report.RelativeWidth(35)
            CellaTabella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellaTabella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellaTabella.Paddings.Left = 4
            CellaTabella.Paddings.Top = 2
            CellaTabella.Paddings.Bottom = 2

            TestoCella = CellaTabella.AddText
            TestoCella.Style = StileDescrizioneBold
            TestoCella.Alignment = Siberix.Report.TextAlignment.Left
            TestoCella.AddContent("Quantity")

            CellaTabella = RigaTabella.AddCell()
            CellaTabella.Width = New Siberix.Report.RelativeWidth(65)
            CellaTabella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellaTabella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellaTabella.Paddings.All = 2

            TestoCella = CellaTabella.AddText
            TestoCella.Style = StileDescrizioneBoldLarge
            TestoCella.Alignment = Siberix.Report.TextAlignment.Left
            ' The "N0" format drops decimals and groups thousands by the current culture. For
            ' example, 1234 prints as 1,234 under en-US and 1.234 under it-IT.
            TestoCella.AddContent(Etichetta.Quantita.ToString("N0"))

            ' Riga 6
            ' --------------------

            RigaTabella = TabellaPrincipale.AddRow()

            CellaTabella = RigaTabella.AddCell()
            CellaTabella.Width = New Siberix.Report.RelativeWidth(35)
            CellaTabella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellaTabella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellaTabella.Paddings.Left = 4
            CellaTabella.Paddings.Bottom = 2
            CellaTabella.Paddings.Top = 2

            TestoCella = CellaTabella.AddText
            TestoCella.Style = StileDescrizioneBold
            TestoCella.Alignment = Siberix.Report.TextAlignment.Left
            TestoCella.AddContent("Batch")

            CellaTabella = RigaTabella.AddCell()
            CellaTabella.Width = New Siberix.Report.RelativeWidth(65)
            CellaTabella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellaTabella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellaTabella.Paddings.All = 2

            TestoCella = CellaTabella.AddText
            TestoCella.Style = StileDescrizioneBoldLarge
            TestoCella.Alignment = Siberix.Report.TextAlignment.Left
            ' LottoInterno of the resolved lot header, or of the empty header when the label has
            ' no lot key. The appended space covers a Nothing value.
            TestoCella.AddContent(TestataLotto.LottoInterno & " ")
        Catch ex As Exception
            ' The error is logged and rethrown, so the caller can tell a missing or half-built
            ' label from a good one. A failure after AddSection leaves a section holding only the
            ' rows added so far.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Shorter small label with the same header and reference rows and a quantity row, but no Order
    ''' or Batch rows. It reads no lot header and no source document row for dates, so the product
    ''' reference is always resolved as of today.
    ''' </summary>
    Private Sub Stampa_GALDANEX_VENDITA_EST_EST(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal Etichetta As PWKernel.FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String)

        Try

            Dim IndirizziElemento As PWKernel.FunzioniElementi.AnagraficaElementi
            IndirizziElemento = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Etichetta.Elemento, Nothing, False, False, False, False, False)

            Dim DataOggi As Integer
            ' Nothing below replaces this value, so the product reference lookup in the Else
            ' branch always uses the current date.
            DataOggi = DateTime.Now.ToString("yyyyMMdd")

            ' Recupera codice prodotto in caso di prodotto rispetto alla data indicata
            Dim CodiceProdotto As String = ""
            Dim FlushDescrizioneProdotto As String = ""

            ' Same selection of the reference source as in the INT variant: allestimento via its
            ' order line, DDT via its own line, and everything else by code, element and date.
            If Etichetta.TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.Allestimento AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then

                Dim RigaAllestimento As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento
                RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, Nothing)

                ' A missing allestimento row aborts the label before the section is added.
                If Not RigaAllestimento.Chiave > 0 Then
                    Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & Etichetta.ChiaveRigaRiferimento)
                End If

                If RigaAllestimento.ChiaveRigaOrdine > 0 Then

                    Dim ReferenzaRigaOrdine As PWKernel.FunzioniOrdiniVendita.ReferenzaRiga
                    ReferenzaRigaOrdine = FunzioniOrdiniVendita.RecuperaReferenzaRiga(DBData, RigaAllestimento.ChiaveRigaOrdine)
                    If ReferenzaRigaOrdine.Chiave > 0 Then
                        CodiceProdotto = ReferenzaRigaOrdine.CodiceReferenza
                        FlushDescrizioneProdotto = ReferenzaRigaOrdine.DescrizioneReferenza
                    End If

                End If

            ElseIf Etichetta.TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.DDT AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then

                Dim ReferenzaRigaDDT As PWKernel.FunzioniDDTVendita.ReferenzaRiga
                ReferenzaRigaDDT = FunzioniDDTVendita.RecuperaReferenzaRiga(DBData, Etichetta.ChiaveRigaRiferimento)
                If ReferenzaRigaDDT.Chiave > 0 Then
                    CodiceProdotto = ReferenzaRigaDDT.CodiceReferenza
                    FlushDescrizioneProdotto = ReferenzaRigaDDT.DescrizioneReferenza
                End If

            Else

                Dim ReferenzaProdotto As PWKernel.FunzioniProdotti.ReferenzaProdotto
                ' Invoice labels and labels with no reference row land here, looked up with
                ' today's date.
                ReferenzaProdotto = FunzioniProdotti.RecuperaReferenza(DBData, Etichetta.CodiceProdotto, Etichetta.Elemento, DataOggi)

                If ReferenzaProdotto.Chiave > 0 Then
                    CodiceProdotto = ReferenzaProdotto.CodiceReferenzaProdotto
                    FlushDescrizioneProdotto = ReferenzaProdotto.DescrizioneReferenzaProdotto
                End If

            End If

            Dim SezioneEtichetta As Siberix.Report.Section.ISection
            ' Same page size as the INT variant, so both small labels share one format.
            SezioneEtichetta = Report.AddSection
            SezioneEtichetta.PageSize.Height = 130
            SezioneEtichetta.PageSize.Width = 200

            Dim StileCodice39 As Siberix.Report.Text.Style
            Dim StileTitolo As Siberix.Report.Text.Style
            Dim StileDescrizione As Siberix.Report.Text.Style

            Dim StileDescrizioneBold As Siberix.Report.Text.Style
            Dim StileDescrizioneBoldLarge As Siberix.Report.Text.Style

            ' Same style set as the INT variant. StileDescrizioneBold is regular weight, and the
            ' bold value style is StileDescrizioneBoldLarge.
            StileCodice39 = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("IDAutomationHC39M", 11, IndirizzoCartellaFont & "/IDAutomationHC39M.ttf"), Siberix.Graphics.Brushes.Black)
            StileTitolo = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            StileDescrizione = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)

            StileDescrizioneBold = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10), Siberix.Graphics.Brushes.Black)
            StileDescrizioneBoldLarge = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim TabellaPrincipale As Siberix.Report.Table.ITable
            Dim RigaTabella As Siberix.Report.Table.IRow
            Dim CellaTabella As Siberix.Report.Table.ICell
            Dim TestoCella As Siberix.Report.Text.IText

            ' A full-size table with the same two full-width header rows as the INT variant.
            TabellaPrincipale = SezioneEtichetta.AddTable()
            TabellaPrincipale.Width = New Siberix.Report.RelativeWidth(100)
            TabellaPrincipale.Height = New Siberix.Report.RelativeHeight(100)

            RigaTabella = TabellaPrincipale.AddRow()

            CellaTabella = RigaTabella.AddCell()
            CellaTabella.Width = New Siberix.Report.RelativeWidth(100)
            CellaTabella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellaTabella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellaTabella.Paddings.Top = 4
            CellaTabella.Paddings.Left = 4

            TestoCella = CellaTabella.AddText
            TestoCella.Style = StileTitolo
            TestoCella.Alignment = Siberix.Report.TextAlignment.Left
            TestoCella.AddContent("MiriVan S.r.l.")

            RigaTabella = TabellaPrincipale.AddRow()

            CellaTabella = RigaTabella.AddCell()
            CellaTabella.Width = New Siberix.Report.RelativeWidth(100)
            CellaTabella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellaTabella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellaTabella.Paddings.Top = 1
            CellaTabella.Paddings.Left = 4
            ' Bottom padding 6 here, against 4 in the INT variant, is the only layout difference
            ' in the header block.
            CellaTabella.Paddings.Bottom = 6

            TestoCella = CellaTabella.AddText
            TestoCella.Style = StileDescrizione
            TestoCella.Alignment = Siberix.Report.TextAlignment.Left
            TestoCella.AddContent("Sealing Technology")

            ' Riga 2
            ' --------------------

            RigaTabella = TabellaPrincipale.AddRow()

            CellaTabella = RigaTabella.AddCell()
            ' Caption and value cells use the same 35/65 split and paddings as the INT variant.
            CellaTabella.Width = New Siberix.Report.RelativeWidth(35)
            CellaTabella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellaTabella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellaTabella.Paddings.Left = 4
            CellaTabella.Paddings.Top = 2
            CellaTabella.Paddings.Bottom = 2

            TestoCella = CellaTabella.AddText
            TestoCella.Style = StileDescrizioneBold
            TestoCella.Alignment = Siberix.Report.TextAlignment.Left
            TestoCella.AddContent("Ref. GALDANEX")

            CellaTabella = RigaTabella.AddCell()
            CellaTabella.Width = New Siberix.Report.RelativeWidth(65)
            CellaTabella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellaTabella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellaTabella.Paddings.All = 2

            TestoCella = CellaTabella.AddText
            TestoCella.Style = StileDescrizioneBoldLarge
            TestoCella.Alignment = Siberix.Report.TextAlignment.Left
            ' The label's product code goes in as is, without the trailing space that the INT
            ' variant appends.
            TestoCella.AddContent(Etichetta.CodiceProdotto)

            ' Riga 3
            ' --------------------

            RigaTabella = TabellaPrincipale.AddRow()

            CellaTabella = RigaTabella.AddCell()
            CellaTabella.Width = New Siberix.Report.RelativeWidth(35)
            CellaTabella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellaTabella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellaTabella.Paddings.Left = 4
            CellaTabella.Paddings.Top = 2
            CellaTabella.Paddings.Bottom = 2

            TestoCella = CellaTabella.AddText
            TestoCella.Style = StileDescrizioneBold
            TestoCella.Alignment = Siberix.Report.TextAlignment.Left
            TestoCella.AddContent("Ref. " & IndirizziElemento.Sigla & "")

            CellaTabella = RigaTabella.AddCell()
            CellaTabella.Width = New Siberix.Report.RelativeWidth(65)
            CellaTabella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellaTabella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellaTabella.Paddings.All = 2

            TestoCella = CellaTabella.AddText
            TestoCella.Style = StileDescrizioneBoldLarge
            TestoCella.Alignment = Siberix.Report.TextAlignment.Left
            ' This is the reference resolved above, and it prints a single space when no reference
            ' was found.
            TestoCella.AddContent(CodiceProdotto & " ")

            ' Riga 4
            ' --------------------

            RigaTabella = TabellaPrincipale.AddRow()

            CellaTabella = RigaTabella.AddCell()
            CellaTabella.Width = New Siberix.Report.RelativeWidth(35)
            CellaTabella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellaTabella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellaTabella.Paddings.Left = 4
            CellaTabella.Paddings.Top = 2
            CellaTabella.Paddings.Bottom = 2

            TestoCella = CellaTabella.AddText
            TestoCella.Style = StileDescrizioneBold
            TestoCella.Alignment = Siberix.Report.TextAlignment.Left
            TestoCella.AddContent("Quantity")

            CellaTabella = RigaTabella.AddCell()
            CellaTabella.Width = New Siberix.Report.RelativeWidth(65)
            CellaTabella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellaTabella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellaTabella.Paddings.All = 2

            TestoCella = CellaTabella.AddText
            TestoCella.Style = StileDescrizioneBoldLarge
            TestoCella.Alignment = Siberix.Report.TextAlignment.Left
            ' Quantity formatted with "N0", so it is rounded to whole units with culture-dependent
            ' grouping.
            TestoCella.AddContent(Etichetta.Quantita.ToString("N0"))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try

    End Sub

#End Region

#Region " Stampa Prodotti (Vendita) "

    ''' <summary>
    ''' Large landscape shipping label with two text rows, the recipient name and the address block.
    ''' It takes no connection: the element lookup uses an overload without one, asking for shipping
    ''' addresses, and the country name comes from the company database connection string.
    ''' </summary>
    Private Sub Stampa_GALDANEX_JALBEREL_INDESTER(ByRef Report As Siberix.Report.Report, ByVal Etichetta As PWKernel.FunzioniEtichette.Etichetta)

        Try

            ' Name and address use bold Times New Roman at 44 and 40, far larger than the small
            ' labels.
            Dim StileGrande As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Times New Roman", 44, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileAzienda As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Times New Roman", 40, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim AziendaEtichetta As PWKernel.FunzioniElementi.AnagraficaElementi
            ' Starts as an empty record, so that with no element the blank Codice checks below
            ' select the fixed name and address.
            AziendaEtichetta = New PWKernel.FunzioniElementi.AnagraficaElementi

            ' Concatenating with "" and trimming treats Nothing, empty and whitespace-only element
            ' codes alike, and none of them triggers a lookup.
            If (Etichetta.Elemento & "").Trim() <> "" Then
                AziendaEtichetta = FunzioniElementi.PrelevaAnagraficaElementi(Etichetta.Elemento, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoSpedizione, False, False, False, False, False)
                If (AziendaEtichetta.Codice & "").Trim() = "" Then
                    ' The section is added only after this check, so this throw adds nothing to
                    ' the report.
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & Etichetta.Elemento)
                End If
            End If

            Dim SezioneEtichetta As Siberix.Report.Section.ISection
            ' The section is added after the recipient lookup, as in the small labels.
            SezioneEtichetta = Report.AddSection

            ' Height 566, width 377 and landscape orientation are set on the section before the
            ' table is added.
            SezioneEtichetta.PageSize.Height = 566
            SezioneEtichetta.PageSize.Width = 377
            SezioneEtichetta.PageOrientation = Siberix.Report.PageOrientation.Landscape

            Dim TabellaPrincipale As Siberix.Report.Table.ITable
            TabellaPrincipale = SezioneEtichetta.AddTable

            TabellaPrincipale.Width = New Siberix.Report.RelativeWidth(100)
            ' The table fills the section, with one single-cell row for the name and one for the
            ' address.
            TabellaPrincipale.Height = New Siberix.Report.RelativeHeight(100)

            Dim RigaDestinatario As Siberix.Report.Table.IRow
            RigaDestinatario = TabellaPrincipale.AddRow

            Dim CellaDestinatario As Siberix.Report.Table.ICell
            CellaDestinatario = RigaDestinatario.AddCell

            CellaDestinatario.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellaDestinatario.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ' Top padding 50 pushes the name well below the top edge, and 20 units of side padding
            ' frame both rows.
            CellaDestinatario.Paddings.Top = 50
            CellaDestinatario.Paddings.Bottom = 10
            CellaDestinatario.Paddings.Left = 20
            CellaDestinatario.Paddings.Right = 20

            Dim TestoDestinatario As Siberix.Report.Text.IText
            TestoDestinatario = CellaDestinatario.AddText
            TestoDestinatario.Style = StileGrande
            TestoDestinatario.Alignment = Siberix.Report.TextAlignment.Left
            ' The fixed name prints when no element was given. Otherwise the record's
            ' RagioneSociale prints.
            If (AziendaEtichetta.Codice & "").Trim() = "" Then
                TestoDestinatario.AddContent("JALBEREL")
            Else
                TestoDestinatario.AddContent(AziendaEtichetta.RagioneSociale)
            End If

            RigaDestinatario = TabellaPrincipale.AddRow
            CellaDestinatario = RigaDestinatario.AddCell

            CellaDestinatario.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellaDestinatario.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellaDestinatario.Paddings.Top = 5
            CellaDestinatario.Paddings.Bottom = 10
            CellaDestinatario.Paddings.Left = 20
            CellaDestinatario.Paddings.Right = 20

            TestoDestinatario = CellaDestinatario.AddText
            TestoDestinatario.Style = StileAzienda
            TestoDestinatario.Alignment = Siberix.Report.TextAlignment.Left
            ' OrElse stops at a blank Codice, so Indirizzi.Count is read only on a record that
            ' came from the lookup. A record with no addresses also prints the fixed block.
            If (AziendaEtichetta.Codice & "").Trim() = "" OrElse AziendaEtichetta.Indirizzi.Count = 0 Then
                TestoDestinatario.AddContent("STABILIMENTO ESEMPIO" & Environment.NewLine &
                                             "VIA ESEMPIO 1, ED 2, UFF 3" & Environment.NewLine &
                                             "000000  CITTA ESEMPIO" & Environment.NewLine &
                                             "RUSSIA")
            Else
                ' Only the first address in the list is printed, even when the record holds
                ' several.
                Dim Indirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo = AziendaEtichetta.Indirizzi(0)
                ' Street and house number form the first line, then postcode and locality, each
                ' followed by a line break and each upper-cased.
                TestoDestinatario.AddContent(Indirizzo.Via.ToUpper() & " " & Indirizzo.Civico.ToUpper())
                TestoDestinatario.AddContent(Environment.NewLine)
                TestoDestinatario.AddContent(Indirizzo.CAP.ToUpper() & " " & Indirizzo.Localita.ToUpper())
                TestoDestinatario.AddContent(Environment.NewLine)

                ' A zero nation key omits the country line and leaves the block ending in a line
                ' break. Otherwise the DESCRIZIONE of the an_nazioni row whose CODICE matches is
                ' printed, with & "" turning a Nothing result into an empty string before ToUpper.
                If Indirizzo.Nazione > 0 Then
                    TestoDestinatario.AddContent((Utility.GetCodeValue(Login.DBAziendaString, "an_nazioni", Indirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "") & "").ToString.ToUpper)
                End If
            End If

        Catch ex As Exception
            ' Any failure, including the element check above, is logged with the current user and
            ' rethrown to the caller.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try

    End Sub

#End Region

End Class
