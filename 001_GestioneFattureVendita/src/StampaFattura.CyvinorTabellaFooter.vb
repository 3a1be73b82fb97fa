' Builds the footer block of a sales-invoice PDF by appending three rows to a Siberix report table
' supplied by the caller. The first row holds column captions. The second holds the invoice total
' beside a nested table of taxable amounts and taxes for each VAT code. The third holds a payment
' panel (payment method, customer and company bank, due dates) beside a totals panel. Net tax from
' the VAT loop goes into one running sum that the due-date calculation and the grand total reuse,
' so the VAT rows must be built before the later panels; lookups use DBData, except the
' company-bank fallback, which opens its own connection.
Imports PWKernel
Imports System.Drawing

Partial Public Class StampaFattura


    ''' <summary>
    ''' Appends rows to Table in place. ElencoImponibili maps a VAT code (key) to the discounted
    ''' taxable amount for that code (value), and Intestatario supplies the financial attributes
    ''' passed to the due-date calculation. DBData is used directly for commands and lookups and is
    ''' never opened here, so it must already be open when this runs.
    ''' </summary>
    Private Sub Cyvinor_GeneraDocumentoPDF_TabellaFooter(ByRef Table As Siberix.Report.Table.ITable, ByRef DBData As Odbc.OdbcConnection, TestataFatturaVendita As FunzioniFattureVendita.TestataFatturaVendita,
                                                       ElencoImponibili As Hashtable, Intestatario As FunzioniElementi.AnagraficaElementi)
        ' Separate connection that is opened only in the company-bank fallback branch; the Finally
        ' block closes it whichever path was taken.
        Dim Connessione As New Odbc.OdbcConnection
        Try
            Connessione.ConnectionString = Login.DBString
            Dim Sql As String = ""
            Dim MyCommand As Odbc.OdbcCommand = Nothing
            ' Text styles shared by every cell: bold 8pt for captions, bold 12pt for headline
            ' totals, regular 8pt for values, all Arial in black.
            Dim StileBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileBig As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 12, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileNorm As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StileSmall As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)


            ' Riga, Cella and Testo address the outer table. TablePdf, RowPdf and CellPdf are
            ' reassigned to each nested table in turn, so they always point at the most recently
            ' created nested table.
            Dim Riga As Siberix.Report.Table.IRow
            Dim Cella As Siberix.Report.Table.ICell
            Dim Testo As Siberix.Report.Text.IText

            Dim TablePdf As Siberix.Report.Table.ITable
            Dim RowPdf As Siberix.Report.Table.IRow
            Dim CellPdf As Siberix.Report.Table.ICell

            ' Caption row: four cells of relative width 12 plus one of 52 add up to 100, and the
            ' value row below repeats the same split so the columns line up. Only this first cell
            ' has a left border, which closes the block's outer edge; the other cells draw only
            ' top and right borders.
            Riga = Table.AddRow
            Cella = Riga.AddCell
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Width = New Siberix.Report.RelativeWidth(12)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cella.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo.Style = StileBold
            ' Captions come from the Language dictionary. When a key is missing, the key itself is
            ' printed, so an untranslated caption appears as the raw key instead of raising an
            ' error. Every caption below follows the same pattern.
            If Language.ContainsKey("scammdoc_importo") Then
                Testo.AddContent(Language("scammdoc_importo"))
            Else
                Testo.AddContent("scammdoc_importo")
            End If


            Cella = Riga.AddCell
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Width = New Siberix.Report.RelativeWidth(12)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cella.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo.Style = StileBold
            If Language.ContainsKey("scammdoc_sconto") Then
                Testo.AddContent(Language("scammdoc_sconto"))
            Else
                Testo.AddContent("scammdoc_sconto")
            End If

            Cella = Riga.AddCell
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Width = New Siberix.Report.RelativeWidth(12)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cella.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo.Style = StileBold
            If Language.ContainsKey("scammdoc_spesevarie") Then
                Testo.AddContent(Language("scammdoc_spesevarie"))
            Else
                Testo.AddContent("scammdoc_spesevarie")
            End If

            Cella = Riga.AddCell
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Width = New Siberix.Report.RelativeWidth(12)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cella.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo.Style = StileBold
            If Language.ContainsKey("scammdoc_speseincasso") Then
                Testo.AddContent(Language("scammdoc_speseincasso"))
            Else
                Testo.AddContent("scammdoc_speseincasso")
            End If

            ' This wide cell has zero padding because it hosts a nested table whose own cells
            ' carry the padding. The nested columns 40/20/40 match the VAT rows built under it in
            ' the next outer row.
            Cella = Riga.AddCell
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Width = New Siberix.Report.RelativeWidth(52)
            Cella.Paddings.Vertical = 0
            Cella.Paddings.Horizontal = 0
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TablePdf = Cella.AddTable()

            RowPdf = TablePdf.AddRow
            CellPdf = RowPdf.AddCell
            CellPdf.Paddings.Vertical = 3
            CellPdf.Paddings.Horizontal = 3
            CellPdf.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPdf.Width = New Siberix.Report.RelativeWidth(40)
            Testo = CellPdf.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Testo.Style = StileBold

            If Language.ContainsKey("scammdoc_imponibile") Then
                Testo.AddContent(Language("scammdoc_imponibile"))
            Else
                Testo.AddContent("scammdoc_imponibile")
            End If

            CellPdf = RowPdf.AddCell
            CellPdf.Paddings.Vertical = 3
            CellPdf.Paddings.Horizontal = 3
            CellPdf.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPdf.Width = New Siberix.Report.RelativeWidth(20)
            Testo = CellPdf.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Testo.Style = StileBold
            If Language.ContainsKey("scammdoc_aliquota") Then
                Testo.AddContent(Language("scammdoc_aliquota"))
            Else
                Testo.AddContent("scammdoc_aliquota")
            End If

            CellPdf = RowPdf.AddCell
            CellPdf.Paddings.Vertical = 3
            CellPdf.Paddings.Horizontal = 3
            CellPdf.Width = New Siberix.Report.RelativeWidth(40)
            Testo = CellPdf.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Testo.Style = StileBold
            If Language.ContainsKey("scammdoc_imposta") Then
                Testo.AddContent(Language("scammdoc_imposta"))
            Else
                Testo.AddContent("scammdoc_imposta")
            End If

            ' Value row: only the amount column is filled. The next three cells hold a single
            ' space, so every cell still gets a text block and keeps its right border aligned with
            ' the caption row.
            Riga = Table.AddRow
            Cella = Riga.AddCell
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Width = New Siberix.Report.RelativeWidth(12)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cella.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo.Style = StileNorm
            ' Totale goes through Decimal.Parse, which uses the current culture. A value that does
            ' not parse throws and lands in the Catch at the end, stopping the footer at this
            ' point. N2 always shows two decimals.
            Testo.AddContent(Decimal.Parse(TestataFatturaVendita.Totale).ToString("N2"))

            Cella = Riga.AddCell
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Width = New Siberix.Report.RelativeWidth(12)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cella.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo.Style = StileNorm
            Testo.AddContent(" ")

            Cella = Riga.AddCell
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Width = New Siberix.Report.RelativeWidth(12)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cella.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo.Style = StileNorm
            Testo.AddContent(" ")

            Cella = Riga.AddCell
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Width = New Siberix.Report.RelativeWidth(12)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cella.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo.Style = StileNorm
            Testo.AddContent(" ")

            ' Unlike the caption row, this cell keeps default padding. Its nested table receives
            ' one row per VAT code in the loop below.
            Cella = Riga.AddCell
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Width = New Siberix.Report.RelativeWidth(52)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TablePdf = Cella.AddTable

            ' C counts the VAT rows written. SommaImposte accumulates net tax (VAT minus the
            ' split-payment share), which is later used for the computed installments, the
            ' total-tax cell and the amount to pay.
            Dim C As Integer
            Dim SommaImposte As Decimal
            C = 0
            SommaImposte = 0
            ' A Nothing dictionary leaves C and SommaImposte at 0, so the nested table stays empty
            ' and no filler row is added. Rows appear in Hashtable enumeration order, which is not
            ' sorted by code.
            If ElencoImponibili IsNot Nothing Then
                For Each Art As Object In ElencoImponibili
                    ' The Hashtable is untyped, so each entry arrives as Object and its Value is
                    ' converted with CDec.
                    Dim ImportoScontato As Decimal = CDec(Art.Value)
                    ' The rate and the split-payment percentage both come from the an_assogiva row
                    ' whose CODICE equals the dictionary key. CDec throws if a lookup returns
                    ' something non-numeric, which aborts the footer through the Catch.
                    Dim AliquotaIva As Decimal = CDec(Utility.GetCodeValue(DBData, "an_assogiva", Art.Key, "CODICE", "ALIQUOTA", True, Nothing, "", -1))
                    Dim AliquotaSplit As Decimal = CDec(Utility.GetCodeValue(DBData, "an_assogiva", Art.Key, "CODICE", "SPLITPAYMENT", True, Nothing, "", -1))
                    ' Tax is rounded to cents with halves away from zero. For example, 1000 at
                    ' rate 22 gives 1000 / 100 * 22 = 220.00, and 1.25 at rate 10 gives 0.125,
                    ' which becomes 0.13 rather than the 0.12 that banker's rounding would give.
                    Dim ivaRiga As Decimal = Math.Round(((ImportoScontato / 100) * AliquotaIva), 2, MidpointRounding.AwayFromZero)
                    ' The split-payment share is a percentage of the already rounded tax and is
                    ' rounded again. With tax 220.00 and a split value of 100, the share is 220.00
                    ' and the net tax added is 0. With a split value of 0, the full 220.00 is
                    ' added.
                    Dim RitenutaRiga As Decimal = Math.Round(((ivaRiga / 100) * AliquotaSplit), 2, MidpointRounding.AwayFromZero)
                    SommaImposte += ivaRiga - RitenutaRiga

                    RowPdf = TablePdf.AddRow
                    CellPdf = RowPdf.AddCell
                    CellPdf.Paddings.Vertical = 3
                    CellPdf.Paddings.Horizontal = 3
                    CellPdf.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellPdf.Width = New Siberix.Report.RelativeWidth(40)

                    Testo = CellPdf.AddText()
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
                    Testo.Style = StileNorm
                    ' The N format without a precision uses the current culture's default number
                    ' of decimals.
                    Testo.AddContent(ImportoScontato.ToString("N"))

                    CellPdf = RowPdf.AddCell
                    CellPdf.Paddings.Vertical = 3
                    CellPdf.Paddings.Horizontal = 3
                    CellPdf.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellPdf.Width = New Siberix.Report.RelativeWidth(20)
                    Testo = CellPdf.AddText()
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
                    Testo.Style = StileNorm
                    ' The middle column shows the VAT code key itself, not the percentage read
                    ' above.
                    Testo.AddContent(Art.Key.ToString)

                    CellPdf = RowPdf.AddCell
                    CellPdf.Paddings.Vertical = 3
                    CellPdf.Paddings.Horizontal = 3
                    CellPdf.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellPdf.Width = New Siberix.Report.RelativeWidth(40)
                    Testo = CellPdf.AddText()
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
                    Testo.Style = StileNorm
                    ' A zero tax leaves the cell without text, so codes with a zero rate show a
                    ' blank tax column instead of 0.00.
                    If ivaRiga <> 0 Then
                        Testo.AddContent(ivaRiga.ToString("N"))
                    End If
                    C += 1
                Next
            End If

            ' Filler is added only when exactly one VAT row was written; zero rows or several rows
            ' get none.
            If C = 1 Then
                'Se c'è un solo elemento nella tabella aggiungo una riga vuota in modo tale che la cella si sviluppi per tutta la pagina
                RowPdf = TablePdf.AddRow
                CellPdf = RowPdf.AddCell
                CellPdf.Paddings.Vertical = 3
                CellPdf.Paddings.Horizontal = 3
                CellPdf.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellPdf.Width = New Siberix.Report.RelativeWidth(40)
                Testo = CellPdf.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
                Testo.Style = StileNorm
                Testo.AddContent(" ")

                CellPdf = RowPdf.AddCell
                CellPdf.Paddings.Vertical = 3
                CellPdf.Paddings.Horizontal = 3
                CellPdf.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellPdf.Width = New Siberix.Report.RelativeWidth(20)
                Testo = CellPdf.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
                Testo.Style = StileNorm
                Testo.AddContent(" ")

                CellPdf = RowPdf.AddCell
                CellPdf.Paddings.Vertical = 3
                CellPdf.Paddings.Horizontal = 3
                CellPdf.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellPdf.Width = New Siberix.Report.RelativeWidth(40)
                Testo = CellPdf.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
                Testo.Style = StileNorm
                Testo.AddContent(" ")
            End If

            ' Third outer row: a 48-wide payment panel here and, further down, a 52-wide totals
            ' panel added to the same row, again summing to 100. This cell draws all four borders.
            Riga = Table.AddRow
            Cella = Riga.AddCell
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Cella.Width = New Siberix.Report.RelativeWidth(48)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TablePdf = Cella.AddTable

            RowPdf = TablePdf.AddRow
            CellPdf = RowPdf.AddCell
            CellPdf.Paddings.Vertical = 3
            CellPdf.Paddings.Horizontal = 3
            CellPdf.Width = New Siberix.Report.RelativeWidth(40)
            Testo = CellPdf.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Testo.Style = StileBold

            If Language.ContainsKey("scammdoc_pagamento") Then
                Testo.AddContent(Language("scammdoc_pagamento"))
            Else
                Testo.AddContent("scammdoc_pagamento")
            End If

            CellPdf = RowPdf.AddCell
            CellPdf.Paddings.Vertical = 3
            CellPdf.Paddings.Horizontal = 3
            CellPdf.Width = New Siberix.Report.RelativeWidth(60)
            Testo = CellPdf.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Testo.Style = StileNorm
            ' Concatenating with an empty string turns Nothing into an empty string, so a missing
            ' or blank payment code prints a space. Otherwise the description is looked up in
            ' an_modpag by CODICE, with the same concatenation guarding a Nothing result.
            If Not (TestataFatturaVendita.ModalitaPagamento & "").Trim() = "" Then
                Testo.AddContent((Utility.GetCodeValue(DBData, "an_modpag", TestataFatturaVendita.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString())
            Else
                Testo.AddContent(" ")
            End If

            ' Customer-bank section: a caption with an empty value cell, then an IBAN caption with
            ' another empty value cell.
            RowPdf = TablePdf.AddRow
            CellPdf = RowPdf.AddCell
            CellPdf.Paddings.Vertical = 3
            CellPdf.Paddings.Horizontal = 3
            CellPdf.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPdf.Width = New Siberix.Report.RelativeWidth(25)
            Testo = CellPdf.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Testo.Style = StileBold

            If Language.ContainsKey("scammdoc_vostrabanca") Then
                Testo.AddContent(Language("scammdoc_vostrabanca"))
            Else
                Testo.AddContent("scammdoc_vostrabanca")
            End If

            CellPdf = RowPdf.AddCell
            CellPdf.Paddings.Vertical = 3
            CellPdf.Paddings.Horizontal = 3
            CellPdf.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPdf.Width = New Siberix.Report.RelativeWidth(75)
            Testo = CellPdf.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Testo.Style = StileNorm
            Testo.AddContent(" ")

            RowPdf = TablePdf.AddRow
            CellPdf = RowPdf.AddCell
            CellPdf.Paddings.Vertical = 3
            CellPdf.Paddings.Horizontal = 3
            CellPdf.Width = New Siberix.Report.RelativeWidth(25)
            Testo = CellPdf.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Testo.Style = StileBold

            If Language.ContainsKey("scammdoc_iban") Then
                Testo.AddContent(Language("scammdoc_iban"))
            Else
                Testo.AddContent("scammdoc_iban")
            End If

            CellPdf = RowPdf.AddCell
            CellPdf.Paddings.Vertical = 3
            CellPdf.Paddings.Horizontal = 3
            CellPdf.Width = New Siberix.Report.RelativeWidth(75)
            Testo = CellPdf.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Testo.Style = StileNorm
            Testo.AddContent(" ")

            Dim B As String = ""
            Dim I As String = ""
            Dim D As String = ""

            'SP-410
            Dim FunzioniPW As New PWKernel.FunzioniPegasoWeb(Login)
            ' A bank set on the invoice header takes priority. Otherwise the first active company
            ' bank found in an_aziende_bank is used.
            If Not TestataFatturaVendita.BancaAppoggio = "" Then
                Dim StrutturaBanca As PWKernel.FunzioniPegasoWeb.StrutturaBancaAzienda = FunzioniPW.RecuperaBancaAzienda(TestataFatturaVendita.BancaAppoggio, True)
                ' A lookup that returns a blank bank code leaves all three values empty and does
                ' not fall back to the table query.
                If Not StrutturaBanca.CodiceBanca.Trim = "" Then
                    B = StrutturaBanca.CodiceBanca
                    I = StrutturaBanca.Iban
                    D = StrutturaBanca.Descrizione
                End If
            Else
                ' Active rows have a null or empty STATO. Rows with no company code are shared by
                ' every company, while the others must match the logged-in company. The query has
                ' no ORDER BY, so which row comes first depends on the database.
                Connessione.Open()
                Sql = "SELECT * FROM an_aziende_bank WHERE (STATO IS NULL OR STATO='') AND " &
                    "(CODICEAZIENDA IS NULL OR CODICEAZIENDA='' OR CODICEAZIENDA=?)"
                MyCommand = New Odbc.OdbcCommand(Sql, Connessione)
                MyCommand.Parameters.AddWithValue("CODICEAZIENDA", Login.Azienda & "")
                Dim MyReader As Odbc.OdbcDataReader = MyCommand.ExecuteReader
                While MyReader.Read
                    B = MyReader.Item("CODICEBANCA") & ""
                    I = MyReader.Item("IBAN") & ""
                    D = MyReader.Item("DESCRIZIONE") & ""
                    ' Only the first returned row is taken; the loop stops after one read.
                    Exit While
                End While
                Connessione.Close()
            End If

            ' Company-bank section: the bank description sits under its caption, followed by the
            ' IBAN row.
            RowPdf = TablePdf.AddRow
            CellPdf = RowPdf.AddCell
            CellPdf.Paddings.Vertical = 3
            CellPdf.Paddings.Horizontal = 3
            CellPdf.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPdf.Width = New Siberix.Report.RelativeWidth(25)
            Testo = CellPdf.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Testo.Style = StileBold

            If Language.ContainsKey("scammdoc_nostrabanca") Then
                Testo.AddContent(Language("scammdoc_nostrabanca"))
            Else
                Testo.AddContent("scammdoc_nostrabanca")
            End If

            CellPdf = RowPdf.AddCell
            CellPdf.Paddings.Vertical = 3
            CellPdf.Paddings.Horizontal = 3
            CellPdf.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPdf.Width = New Siberix.Report.RelativeWidth(75)
            Testo = CellPdf.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Testo.Style = StileNorm
            Testo.AddContent(D)

            RowPdf = TablePdf.AddRow
            CellPdf = RowPdf.AddCell
            CellPdf.Paddings.Vertical = 3
            CellPdf.Paddings.Horizontal = 3
            CellPdf.Width = New Siberix.Report.RelativeWidth(25)
            Testo = CellPdf.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Testo.Style = StileBold

            If Language.ContainsKey("scammdoc_iban") Then
                Testo.AddContent(Language("scammdoc_iban"))
            Else
                Testo.AddContent("scammdoc_iban")
            End If

            CellPdf = RowPdf.AddCell
            CellPdf.Paddings.Vertical = 3
            CellPdf.Paddings.Horizontal = 3
            CellPdf.Width = New Siberix.Report.RelativeWidth(75)
            Testo = CellPdf.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Testo.Style = StileNorm
            Testo.AddContent(I)

            ' The due-dates caption spans the full nested width. The installment rows below it
            ' split into one column per installment.
            RowPdf = TablePdf.AddRow
            CellPdf = RowPdf.AddCell
            CellPdf.Paddings.Vertical = 3
            CellPdf.Paddings.Horizontal = 3
            CellPdf.Width = New Siberix.Report.RelativeWidth(100)
            CellPdf.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellPdf.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Testo.Style = StileBold

            If Language.ContainsKey("scammdoc_scadenze") Then
                Testo.AddContent(Language("scammdoc_scadenze"))
            Else
                Testo.AddContent("scammdoc_scadenze")
            End If

            Dim FM As New FunzioniModalitaPagamento(Login)
            ' Advances already recorded for this invoice are summed so that only the remaining
            ' balance is spread over computed installments. SUM returns DBNull when no rows match,
            ' which leaves TotAcconto at 0.
            Sql = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA=?"
            MyCommand = New Odbc.OdbcCommand(Sql, DBData)
            MyCommand.Parameters.AddWithValue("CHIAVEFATTURA", CStr(TestataFatturaVendita.Chiave))
            Dim Somma As Object = MyCommand.ExecuteScalar()
            MyCommand.Dispose()
            Dim TotAcconto As Decimal = 0
            If Not Somma Is DBNull.Value Then
                TotAcconto = CDec(Somma)
            End If
            ' Installments already stored for the invoice take priority. They are computed from
            ' the payment terms only when the list is Nothing or empty.
            Dim ListaScadenze As ArrayList = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFatturaVendita.Chiave)
            If Not ListaScadenze Is Nothing AndAlso ListaScadenze.Count > 0 Then
                RowPdf = TablePdf.AddRow
                ' Two rows are built from the same list, dates first and amounts below, so column
                ' k of both rows belongs to installment k. Every cell gets relative width 20, so
                ' the installment columns come out equal.
                For Each Scad As FunzioniFattureVendita.ScadenzaFatturaVendita In ListaScadenze
                    CellPdf = RowPdf.AddCell
                    CellPdf.Paddings.Vertical = 3
                    CellPdf.Paddings.Horizontal = 3
                    CellPdf.Width = New Siberix.Report.RelativeWidth(20)
                    Testo = CellPdf.AddText()
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
                    Testo.Style = StileNorm
                    ' Dates are stored as yyyyMMdd strings and shown as dd/MM/yyyy. ParseExact
                    ' throws on any other shape, which ends the footer through the Catch.
                    Testo.AddContent(Date.ParseExact(Scad.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                Next
                ' Amount row for the stored installments, one cell per installment in the same
                ' order as the dates above.
                RowPdf = TablePdf.AddRow
                For Each Scad As FunzioniFattureVendita.ScadenzaFatturaVendita In ListaScadenze
                    CellPdf = RowPdf.AddCell
                    CellPdf.Paddings.Vertical = 3
                    CellPdf.Paddings.Horizontal = 3
                    CellPdf.Width = New Siberix.Report.RelativeWidth(20)
                    Testo = CellPdf.AddText()
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
                    Testo.Style = StileNorm
                    Testo.AddContent(Scad.Importo.ToString("N"))
                Next
            Else
                ' Computed installments receive the total minus advances as the amount to spread
                ' and SommaImposte as the tax, together with the customer's financial attributes.
                Dim Scadenze As ArrayList = FM.CalcoloScadenze(TestataFatturaVendita.DataFattura,
                                                               TestataFatturaVendita.ModalitaPagamento,
                                                               TestataFatturaVendita.Totale - TotAcconto, SommaImposte, Intestatario.AttributiFinanziari,
                                                               0, 0)

                RowPdf = TablePdf.AddRow
                For Each Scad As FunzioniModalitaPagamento.Scadenza In Scadenze
                    CellPdf = RowPdf.AddCell
                    CellPdf.Paddings.Vertical = 3
                    CellPdf.Paddings.Horizontal = 3
                    CellPdf.Width = New Siberix.Report.RelativeWidth(20)
                    Testo = CellPdf.AddText()
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
                    Testo.Style = StileNorm
                    Testo.AddContent(Date.ParseExact(Scad.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                Next
                RowPdf = TablePdf.AddRow
                For Each Scad As FunzioniModalitaPagamento.Scadenza In Scadenze
                    CellPdf = RowPdf.AddCell
                    CellPdf.Paddings.Vertical = 3
                    CellPdf.Paddings.Horizontal = 3
                    CellPdf.Width = New Siberix.Report.RelativeWidth(20)
                    Testo = CellPdf.AddText()
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
                    Testo.Style = StileNorm
                    ' Each computed installment shows its share of the amount plus its share of
                    ' the tax, whereas the stored installments above print their single Importo.
                    Testo.AddContent((Scad.ValoreRata + Scad.ValoreIva).ToString("N"))
                Next

            End If

            ' Riga still refers to the third outer row, so this 52-wide totals panel sits beside
            ' the payment panel. It has no left border because the payment panel already draws one
            ' on that edge.
            Cella = Riga.AddCell
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Cella.Width = New Siberix.Report.RelativeWidth(52)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TablePdf = Cella.AddTable

            RowPdf = TablePdf.AddRow
            CellPdf = RowPdf.AddCell
            CellPdf.Paddings.Top = 10
            CellPdf.Paddings.Bottom = 3
            CellPdf.Paddings.Horizontal = 3
            ' With a withholding amount the panel uses three columns of 33/33/34; otherwise it
            ' uses two columns of 50/50. The same test is repeated for every cell of the caption
            ' and value rows, so changing it in one place without the others misaligns the
            ' columns.
            If TestataFatturaVendita.TotRitenuta <> 0 Then
                CellPdf.Width = New Siberix.Report.RelativeWidth(33)
            Else
                CellPdf.Width = New Siberix.Report.RelativeWidth(50)
            End If
            Testo = CellPdf.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = StileBold

            If Language.ContainsKey("scammdoc_totaleimponibile") Then
                Testo.AddContent(Language("scammdoc_totaleimponibile"))
            Else
                Testo.AddContent("scammdoc_totaleimponibile")
            End If

            CellPdf = RowPdf.AddCell
            CellPdf.Paddings.Top = 10
            CellPdf.Paddings.Bottom = 3
            CellPdf.Paddings.Horizontal = 3
            If TestataFatturaVendita.TotRitenuta <> 0 Then
                CellPdf.Width = New Siberix.Report.RelativeWidth(33)
            Else
                CellPdf.Width = New Siberix.Report.RelativeWidth(50)
            End If
            Testo = CellPdf.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = StileBold

            If Language.ContainsKey("scammdoc_totaleimposta") Then
                Testo.AddContent(Language("scammdoc_totaleimposta"))
            Else
                Testo.AddContent("scammdoc_totaleimposta")
            End If

            ' The third caption appears only when a withholding amount exists, matching the third
            ' value cell added in the next row.
            If TestataFatturaVendita.TotRitenuta <> 0 Then
                CellPdf = RowPdf.AddCell
                CellPdf.Paddings.Top = 10
                CellPdf.Paddings.Bottom = 3
                CellPdf.Paddings.Horizontal = 3
                CellPdf.Width = New Siberix.Report.RelativeWidth(34)
                Testo = CellPdf.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Testo.Style = StileBold

                If Language.ContainsKey("scammdoc_totaleritenute") Then
                    Testo.AddContent(Language("scammdoc_totaleritenute"))
                Else
                    Testo.AddContent("scammdoc_totaleritenute")
                End If
            End If

            RowPdf = TablePdf.AddRow
            CellPdf = RowPdf.AddCell
            CellPdf.Paddings.Top = 3
            CellPdf.Paddings.Bottom = 10
            CellPdf.Paddings.Horizontal = 3
            If TestataFatturaVendita.TotRitenuta <> 0 Then
                CellPdf.Width = New Siberix.Report.RelativeWidth(33)
            Else
                CellPdf.Width = New Siberix.Report.RelativeWidth(50)
            End If
            Testo = CellPdf.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = StileBig
            ' This is the same Totale shown in the value row of the outer table, parsed the same
            ' way.
            Testo.AddContent(Decimal.Parse(TestataFatturaVendita.Totale).ToString("N2"))

            CellPdf = RowPdf.AddCell
            CellPdf.Paddings.Top = 3
            CellPdf.Paddings.Bottom = 10
            CellPdf.Paddings.Horizontal = 3
            If TestataFatturaVendita.TotRitenuta <> 0 Then
                CellPdf.Width = New Siberix.Report.RelativeWidth(33)
            Else
                CellPdf.Width = New Siberix.Report.RelativeWidth(50)
            End If
            Testo = CellPdf.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = StileBig
            ' Total tax is the net SommaImposte from the VAT loop, so split-payment shares are
            ' already removed.
            Testo.AddContent(Decimal.Parse(SommaImposte).ToString("N2"))
            If TestataFatturaVendita.TotRitenuta <> 0 Then
                CellPdf = RowPdf.AddCell
                CellPdf.Paddings.Top = 3
                CellPdf.Paddings.Bottom = 10
                CellPdf.Paddings.Horizontal = 3
                CellPdf.Width = New Siberix.Report.RelativeWidth(34)
                Testo = CellPdf.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Testo.Style = StileBig
                Testo.AddContent(Decimal.Parse(TestataFatturaVendita.TotRitenuta).ToString("N2"))
            End If

            ' The amount-to-pay caption spans the whole panel width (100) below a top border that
            ' separates it from the totals above.
            RowPdf = TablePdf.AddRow
            CellPdf = RowPdf.AddCell
            CellPdf.Paddings.Top = 10
            CellPdf.Paddings.Bottom = 3
            CellPdf.Paddings.Horizontal = 3
            CellPdf.Width = New Siberix.Report.RelativeWidth(100)
            CellPdf.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellPdf.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = StileBold

            If Language.ContainsKey("scammdoc_totaleapagare") Then
                Testo.AddContent(Language("scammdoc_totaleapagare"))
            Else
                Testo.AddContent("scammdoc_totaleapagare")
            End If

            RowPdf = TablePdf.AddRow
            CellPdf = RowPdf.AddCell
            CellPdf.Paddings.Top = 3
            CellPdf.Paddings.Bottom = 10
            CellPdf.Paddings.Horizontal = 3
            CellPdf.Width = New Siberix.Report.RelativeWidth(100)
            Testo = CellPdf.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = StileBig
            ' Amount to pay is Totale plus net tax minus withholding, prefixed with the currency
            ' and a space. For example, Totale 1000, SommaImposte 220 and TotRitenuta 200 give
            ' 1000 + 220 - 200 = 1020, shown with two decimals in the current culture's format.
            Testo.AddContent(TestataFatturaVendita.Valuta & " " & Decimal.Parse(TestataFatturaVendita.Totale + SommaImposte - TestataFatturaVendita.TotRitenuta).ToString("N2"))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' ConnectionState.Closed is 0, so this closes the fallback connection whenever it was
            ' opened, including when an exception left it open during the read.
            If Connessione.State <> 0 Then
                Connessione.Close()
            End If
        End Try
    End Sub

End Class
