' Lays out sales labels as Siberix report pages, in an internal and an external variant that share
' one layout. Each method first reads the element record and resolves a customer reference code.
' The reference comes from the label's reference type: an assembly row's order line, a
' dispatch-note row or an invoice row, and failing those the product catalogue as of today. It
' then adds one section to the caller's report and fills a single table with two header rows and a
' set of name-value rows. The internal variant also reads the batch header up front and adds a
' batch row at the end. Every lookup runs on the caller's ODBC connection before AddSection, so a
' failed lookup adds no page to the report.
Imports Siberix.Report
Imports Siberix.Report.Section
Imports Siberix.Report.Text
Imports Siberix.Report.Table
Imports Siberix.Report.Image
Imports Siberix.Report.Draw
Imports Siberix.Graphics
Imports System.Data.Odbc

Partial Public Class StampaEtichetta

#Region "Vendita"

    ''' <summary>
    ''' Builds the internal label: the same header, product, customer-reference and quantity rows as
    ''' the external label, plus a batch row. Any failure is logged and passed on to the caller.
    ''' If the failure comes after AddSection, the report keeps a partly filled page.
    ''' </summary>
    Private Sub Stampa_GALDANEX_VENDITA_ITA_INT(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal Etichetta As PWKernel.FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String)
        Try
            ' The element record is read first because its Sigla becomes the caption of the
            ' customer-reference row further down.
            Dim AnagraficaElemento As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Etichetta.Elemento)
            ' The yyyyMMdd text is implicitly converted to an Integer of eight digits, year then
            ' month then day, so a later day always gives a larger number. It is only passed to
            ' the catalogue lookup.
            Dim DataOdierna As Integer = Date.Now.ToString("yyyyMMdd")

            ' Starting from an empty-constructed header means the batch row at the end always has
            ' an object to read, even when the label has no batch key (zero or negative) and no
            ' lookup is made.
            Dim Lotto As PWKernel.FunzioniControlloQualita.TestataLotto = New PWKernel.FunzioniControlloQualita.TestataLotto
            If Etichetta.ChiaveTestataLotto > 0 Then
                Lotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, Etichetta.ChiaveTestataLotto)
                ' A positive batch key that resolves to no record is treated as an error rather
                ' than printed as a blank batch, and it stops before any page is added.
                If Lotto.Chiave <= 0 Then
                    Throw New Exception("er_TestataLotto")
                End If
            End If

            'recupero cliente se ordine
            Dim CodiceReferenza As String = ""
            Dim DescrizioneReferenza As String = ""
            ' A branch is taken only when the type matches and the row key is positive. A label of
            ' one of these three row types whose key is zero or less falls through to the
            ' catalogue lookup in the final Else, not to empty strings.
            If Etichetta.TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.RigaAllestimentoVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then
                Dim RigaAllestimentoVendita As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento)
                If RigaAllestimentoVendita.Chiave <= 0 Then
                    ' The failing key is appended to the message, so key 57 gives
                    ' "er_RecuperaRigaAllestimentoVendita_57" in the log.
                    Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & Etichetta.ChiaveRigaRiferimento)
                Else
                    ' If the assembly row is found but has no order line, both reference strings
                    ' stay empty. Only a missing assembly row itself raises an error.
                    If RigaAllestimentoVendita.ChiaveRigaOrdine > 0 Then
                        Dim Riferimento As PWKernel.FunzioniOrdiniVendita.ReferenzaRiga = FunzioniOrdiniVendita.RecuperaReferenzaRiga(DBData, RigaAllestimentoVendita.ChiaveRigaOrdine)
                        If Riferimento.Chiave > 0 Then
                            CodiceReferenza = Riferimento.CodiceReferenza
                            DescrizioneReferenza = Riferimento.DescrizioneReferenza
                        End If
                    End If
                End If
            ElseIf Etichetta.TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.RigaDDTVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then
                ' Dispatch-note and invoice rows are looked up directly by the label's row key. A
                ' result with Chiave zero or less is not an error and just leaves the reference
                ' blank.
                Dim Riferimento As PWKernel.FunzioniDDTVendita.ReferenzaRiga = FunzioniDDTVendita.RecuperaReferenzaRiga(DBData, Etichetta.ChiaveRigaRiferimento)
                If Riferimento.Chiave > 0 Then
                    CodiceReferenza = Riferimento.CodiceReferenza
                    DescrizioneReferenza = Riferimento.DescrizioneReferenza
                End If
            ElseIf Etichetta.TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.RigaFatturaVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then
                Dim Riferimento As PWKernel.FunzioniFattureVendita.ReferenzaRiga = FunzioniFattureVendita.RecuperaReferenzaRiga(DBData, Etichetta.ChiaveRigaRiferimento)
                If Riferimento.Chiave > 0 Then
                    CodiceReferenza = Riferimento.CodiceReferenza
                    DescrizioneReferenza = Riferimento.DescrizioneReferenza
                End If
            Else
                ' The catalogue lookup is keyed on product code, element and today's number.
                Dim Riferimento As PWKernel.FunzioniProdotti.ReferenzaProdotto = FunzioniProdotti.RecuperaReferenza(DBData, Etichetta.CodiceProdotto, Etichetta.Elemento, DataOdierna)
                ' Catalogue results use differently named fields (CodiceReferenzaProdotto) from
                ' the row-based lookups, so each branch copies its own pair.
                If Riferimento.Chiave > 0 Then
                    CodiceReferenza = Riferimento.CodiceReferenzaProdotto
                    DescrizioneReferenza = Riferimento.DescrizioneReferenzaProdotto
                End If
            End If

            ' The section is added only after every lookup has succeeded. Each call adds exactly
            ' one section, 200 wide by 130 high in report units, so one label fills one page.
            Dim Sezione As Siberix.Report.Section.ISection = Report.AddSection()
            Sezione.PageSize.Height = 130
            Sezione.PageSize.Width = 200

            Dim Font_39 As New Style(New Font("IDAutomationHC39M", 11, IndirizzoCartellaFont & "/IDAutomationHC39M.ttf"), Brushes.Black)
            ' Header lines use 6-point Arial, the bold one for the second line. Captions use
            ' regular 14-point and values bold 14-point, so a value stands out from its caption in
            ' the same row.
            Dim Font_ElementoReferenza As New Style(New Font("Arial", 6, FontStyle.Bold), Brushes.Black)
            Dim Font_Testata As New Style(New Font("Arial", 6), Brushes.Black)
            Dim Font_Nome As New Style(New Font("Arial", 14), Brushes.Black)
            Dim Font_Value As New Style(New Font("Arial", 14, FontStyle.Bold), Brushes.Black)

            'Testata
            Dim Tabella As ITable = Sezione.AddTable()
            ' The table spans the full section width and height, so its rows share the whole label
            ' page.
            Tabella.Width = New RelativeWidth(100) 'OVERRIDE: RIGA 399 PWReport
            Tabella.Height = New RelativeHeight(100) 'OVERRIDE: RIGA 131 PWReport

            'PRIMA RIGA
            Dim Riga As IRow = Tabella.AddRow()
            Dim Cella As ICell

            ' MiriVan s.r.l.
            Cella = Riga.AddCell()
            Cella.Width = New RelativeWidth(100) 'OVERRIDE: RIGA 325 PWReport
            Cella.Alignment.Vertical = 4
            Cella.Alignment.Horizontal = 0
            Cella.Paddings.Top = 4
            Cella.Paddings.Left = 4

            Dim Testo As IText
            Testo = Cella.AddText()
            Testo.Style = Font_Testata
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent("MiriVan S.r.l.")

            ' The second header line sits in its own full-width row. Its 4 points of bottom
            ' padding separate the header from the name-value rows.
            Riga = Tabella.AddRow()
            Cella = Riga.AddCell()
            Cella.Width = New RelativeWidth(100) 'OVERRIDE: RIGA 325 PWReport
            Cella.Alignment.Vertical = 4
            Cella.Alignment.Horizontal = 0
            Cella.Paddings.Top = 1
            Cella.Paddings.Left = 4
            Cella.Paddings.Bottom = 4

            Testo = Cella.AddText()
            Testo.Style = Font_ElementoReferenza
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent("Sealing Technology")

            'NOMI - VALORI
            Riga = Tabella.AddRow()

            ' Each name-value row puts the caption in a cell 35 wide, relative to the table width,
            ' with the value in the cell that follows it.
            Cella = Riga.AddCell()
            Cella.Width = New RelativeWidth(35) 'OVERRIDE: RIGA 325 PWReport
            Cella.Alignment.Vertical = 4
            Cella.Alignment.Horizontal = 0
            Cella.Paddings.Left = 4
            Cella.Paddings.Vertical = 4

            Testo = Cella.AddText()
            Testo.Style = Font_Nome
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent("Ref. GALDANEX")

            Cella = Riga.AddCell()
            Cella.Width = New RelativeWidth(65) 'OVERRIDE: RIGA 325 PWReport
            Cella.Alignment.Vertical = 4
            Cella.Alignment.Horizontal = 0
            Cella.Paddings.Horizontal = 2
            Cella.Paddings.Vertical = 4

            Testo = Cella.AddText()
            Testo.Style = Font_Value
            Testo.Alignment = TextAlignment.Left
            ' The printed product code comes straight from the label, not from any lookup.
            Testo.AddContent(Etichetta.CodiceProdotto & " ")

            'NOMI - VALORI
            Riga = Tabella.AddRow()

            Cella = Riga.AddCell()
            Cella.Width = New RelativeWidth(35) 'OVERRIDE: RIGA 325 PWReport
            Cella.Alignment.Vertical = 4
            Cella.Alignment.Horizontal = 0
            Cella.Paddings.Left = 4
            Cella.Paddings.Vertical = 4

            Testo = Cella.AddText()
            Testo.Style = Font_Nome
            Testo.Alignment = TextAlignment.Left
            ' The caption is built from the element's Sigla, so a Sigla of "AB" prints "Ref. AB".
            Testo.AddContent("Ref. " & AnagraficaElemento.Sigla & "")

            Cella = Riga.AddCell()
            Cella.Width = New RelativeWidth(60) 'OVERRIDE: RIGA 325 PWReport
            Cella.Alignment.Vertical = 4
            Cella.Alignment.Horizontal = 0
            Cella.Paddings.Horizontal = 2
            Cella.Paddings.Vertical = 4

            Testo = Cella.AddText()
            Testo.Style = Font_Value
            Testo.Alignment = TextAlignment.Left
            ' CodiceReferenza is still "" when no lookup found a reference, and the cell then
            ' shows only the appended space.
            Testo.AddContent(CodiceReferenza & " ")

            'NOMI - VALORI
            Riga = Tabella.AddRow()

            Cella = Riga.AddCell()
            Cella.Width = New RelativeWidth(35) 'OVERRIDE: RIGA 325 PWReport
            Cella.Alignment.Vertical = 4
            Cella.Alignment.Horizontal = 0
            Cella.Paddings.Left = 4
            Cella.Paddings.Vertical = 4

            Testo = Cella.AddText()
            Testo.Style = Font_Nome
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent("Quantity")

            Cella = Riga.AddCell()
            Cella.Width = New RelativeWidth(65) 'OVERRIDE: RIGA 325 PWReport
            Cella.Alignment.Vertical = 4
            Cella.Alignment.Horizontal = 0
            Cella.Paddings.Horizontal = 2
            Cella.Paddings.Vertical = 4

            Testo = Cella.AddText()
            Testo.Style = Font_Value
            Testo.Alignment = TextAlignment.Left
            ' N0 formats with group separators and no decimal places under the current culture, so
            ' 12500 prints as "12,500" under an English culture or "12.500" under an Italian one.
            Testo.AddContent(Etichetta.Quantita.ToString("N0"))

            'NOMI - VALORI
            Riga = Tabella.AddRow()

            Cella = Riga.AddCell()
            Cella.Width = New RelativeWidth(35) 'OVERRIDE: RIGA 325 PWReport
            Cella.Alignment.Vertical = 4
            Cella.Alignment.Horizontal = 0
            Cella.Paddings.Left = 4
            Cella.Paddings.Vertical = 4

            Testo = Cella.AddText()
            Testo.Style = Font_Nome
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent("Batch")

            Cella = Riga.AddCell()
            Cella.Width = New RelativeWidth(65) 'OVERRIDE: RIGA 325 PWReport
            Cella.Alignment.Vertical = 4
            Cella.Alignment.Horizontal = 0
            Cella.Paddings.Horizontal = 2
            Cella.Paddings.Vertical = 4

            Testo = Cella.AddText()
            Testo.Style = Font_Value
            Testo.Alignment = TextAlignment.Left
            ' LottoInterno is read from the batch header chosen at the top. With no batch key it
            ' is whatever a newly constructed header holds.
            Testo.AddContent(Lotto.LottoInterno & " ")

        Catch ex As Exception
            ' Logged against the current user and rethrown, so the caller does not carry on with
            ' the next label.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds the external label with the same reference resolution and rows as the internal one,
    ''' without the batch lookup and batch row. It also prints the product code without a trailing
    ''' space and leaves 6 points below the header. On failure it logs, rethrows and may leave a
    ''' partly filled page.
    ''' </summary>
    Private Sub Stampa_GALDANEX_VENDITA_ITA_EST(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal Etichetta As PWKernel.FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String)
        Try
            Dim AnagraficaElemento As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Etichetta.Elemento)
            ' As in the internal label, the eight-digit year-month-day number serves only the
            ' catalogue lookup in the Else branch.
            Dim DataOdierna As Integer = Date.Now.ToString("yyyyMMdd")

            'recupero cliente se ordine
            Dim CodiceReferenza As String = ""
            Dim DescrizioneReferenza As String = ""
            ' The branch order and the positive-key rule match the internal label. A row-type
            ' label with no row key ends in the catalogue lookup.
            If Etichetta.TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.RigaAllestimentoVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then
                Dim RigaAllestimentoVendita As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento)
                If RigaAllestimentoVendita.Chiave <= 0 Then
                    ' A missing assembly row is the only reference case that raises an error. The
                    ' other not-found cases leave the reference code empty.
                    Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & Etichetta.ChiaveRigaRiferimento)
                Else
                    If RigaAllestimentoVendita.ChiaveRigaOrdine > 0 Then
                        Dim Riferimento As PWKernel.FunzioniOrdiniVendita.ReferenzaRiga = FunzioniOrdiniVendita.RecuperaReferenzaRiga(DBData, RigaAllestimentoVendita.ChiaveRigaOrdine)
                        If Riferimento.Chiave > 0 Then
                            CodiceReferenza = Riferimento.CodiceReferenza
                            DescrizioneReferenza = Riferimento.DescrizioneReferenza
                        End If
                    End If
                End If
            ElseIf Etichetta.TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.RigaDDTVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then
                Dim Riferimento As PWKernel.FunzioniDDTVendita.ReferenzaRiga = FunzioniDDTVendita.RecuperaReferenzaRiga(DBData, Etichetta.ChiaveRigaRiferimento)
                If Riferimento.Chiave > 0 Then
                    CodiceReferenza = Riferimento.CodiceReferenza
                    DescrizioneReferenza = Riferimento.DescrizioneReferenza
                End If
            ElseIf Etichetta.TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.RigaFatturaVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then
                Dim Riferimento As PWKernel.FunzioniFattureVendita.ReferenzaRiga = FunzioniFattureVendita.RecuperaReferenzaRiga(DBData, Etichetta.ChiaveRigaRiferimento)
                If Riferimento.Chiave > 0 Then
                    CodiceReferenza = Riferimento.CodiceReferenza
                    DescrizioneReferenza = Riferimento.DescrizioneReferenza
                End If
            Else
                ' The catalogue lookup takes the label's product code, its element and today's
                ' number, and supplies a reference only when the result has a positive Chiave.
                Dim Riferimento As PWKernel.FunzioniProdotti.ReferenzaProdotto = FunzioniProdotti.RecuperaReferenza(DBData, Etichetta.CodiceProdotto, Etichetta.Elemento, DataOdierna)
                If Riferimento.Chiave > 0 Then
                    CodiceReferenza = Riferimento.CodiceReferenzaProdotto
                    DescrizioneReferenza = Riferimento.DescrizioneReferenzaProdotto
                End If
            End If

            ' No batch header is read in this variant, so the only database work before the page
            ' is added is the element and reference lookups.
            Dim Sezione As Siberix.Report.Section.ISection = Report.AddSection()
            Sezione.PageSize.Height = 130
            Sezione.PageSize.Width = 200

            Dim Font_39 As New Style(New Font("IDAutomationHC39M", 11, IndirizzoCartellaFont & "/IDAutomationHC39M.ttf"), Brushes.Black)
            Dim Font_ElementoReferenza As New Style(New Font("Arial", 6, FontStyle.Bold), Brushes.Black)
            Dim Font_Testata As New Style(New Font("Arial", 6), Brushes.Black)
            Dim Font_Nome As New Style(New Font("Arial", 14), Brushes.Black)
            Dim Font_Value As New Style(New Font("Arial", 14, FontStyle.Bold), Brushes.Black)

            'Testata
            Dim Tabella As ITable = Sezione.AddTable()
            Tabella.Width = New RelativeWidth(100) 'OVERRIDE: RIGA 399 PWReport
            ' The full relative height lets the rows spread over the 130-unit page height.
            Tabella.Height = New RelativeHeight(100) 'OVERRIDE: RIGA 131 PWReport

            'PRIMA RIGA
            Dim Riga As IRow = Tabella.AddRow()
            Dim Cella As ICell

            ' MiriVan s.r.l.
            Cella = Riga.AddCell()
            Cella.Width = New RelativeWidth(100) 'OVERRIDE: RIGA 325 PWReport
            Cella.Alignment.Vertical = 4
            Cella.Alignment.Horizontal = 0
            Cella.Paddings.Top = 4
            Cella.Paddings.Left = 4

            Dim Testo As IText
            Testo = Cella.AddText()
            Testo.Style = Font_Testata
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent("MiriVan S.r.l.")

            Riga = Tabella.AddRow()
            Cella = Riga.AddCell()
            Cella.Width = New RelativeWidth(100) 'OVERRIDE: RIGA 325 PWReport
            Cella.Alignment.Vertical = 4
            Cella.Alignment.Horizontal = 0
            Cella.Paddings.Top = 1
            Cella.Paddings.Left = 4
            ' The 6 points of bottom padding here, instead of 4, are the only layout difference in
            ' the header rows between the two variants.
            Cella.Paddings.Bottom = 6

            Testo = Cella.AddText()
            Testo.Style = Font_ElementoReferenza
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent("Sealing Technology")

            'NOMI - VALORI
            Riga = Tabella.AddRow()

            Cella = Riga.AddCell()
            Cella.Width = New RelativeWidth(35) 'OVERRIDE: RIGA 325 PWReport
            Cella.Alignment.Vertical = 4
            Cella.Alignment.Horizontal = 0
            Cella.Paddings.Left = 4
            Cella.Paddings.Vertical = 4

            Testo = Cella.AddText()
            Testo.Style = Font_Nome
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent("Ref. GALDANEX")

            Cella = Riga.AddCell()
            Cella.Width = New RelativeWidth(65) 'OVERRIDE: RIGA 325 PWReport
            Cella.Alignment.Vertical = 4
            Cella.Alignment.Horizontal = 0
            Cella.Paddings.Horizontal = 2
            Cella.Paddings.Vertical = 4

            Testo = Cella.AddText()
            Testo.Style = Font_Value
            Testo.Alignment = TextAlignment.Left
            ' Unlike the internal label, the product code is added without a trailing space.
            Testo.AddContent(Etichetta.CodiceProdotto)

            'NOMI - VALORI
            Riga = Tabella.AddRow()

            Cella = Riga.AddCell()
            Cella.Width = New RelativeWidth(35) 'OVERRIDE: RIGA 325 PWReport
            Cella.Alignment.Vertical = 4
            Cella.Alignment.Horizontal = 0
            Cella.Paddings.Left = 4
            Cella.Paddings.Vertical = 4

            Testo = Cella.AddText()
            Testo.Style = Font_Nome
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent("Ref. " & AnagraficaElemento.Sigla & "")

            Cella = Riga.AddCell()
            Cella.Width = New RelativeWidth(65) 'OVERRIDE: RIGA 325 PWReport
            Cella.Alignment.Vertical = 4
            Cella.Alignment.Horizontal = 0
            Cella.Paddings.Horizontal = 2
            Cella.Paddings.Vertical = 4

            Testo = Cella.AddText()
            Testo.Style = Font_Value
            Testo.Alignment = TextAlignment.Left
            ' Empty when no reference was found, so the value cell then holds just a space.
            Testo.AddContent(CodiceReferenza & " ")

            'NOMI - VALORI
            Riga = Tabella.AddRow()

            Cella = Riga.AddCell()
            Cella.Width = New RelativeWidth(35) 'OVERRIDE: RIGA 325 PWReport
            Cella.Alignment.Vertical = 4
            Cella.Alignment.Horizontal = 0
            Cella.Paddings.Left = 4
            Cella.Paddings.Vertical = 4

            Testo = Cella.AddText()
            Testo.Style = Font_Nome
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent("Quantity")

            Cella = Riga.AddCell()
            Cella.Width = New RelativeWidth(65) 'OVERRIDE: RIGA 325 PWReport
            Cella.Alignment.Vertical = 4
            Cella.Alignment.Horizontal = 0
            Cella.Paddings.Horizontal = 2
            Cella.Paddings.Vertical = 4

            Testo = Cella.AddText()
            Testo.Style = Font_Value
            Testo.Alignment = TextAlignment.Left
            ' The last row on this label. With the same N0 format, 1000 prints as "1,000" under an
            ' English culture.
            Testo.AddContent(Etichetta.Quantita.ToString("N0"))

        Catch ex As Exception
            ' Logged against the current user and rethrown; a failure after AddSection leaves
            ' a partly built page in the report.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

#End Region

End Class
