' Builds the body rows of an invoice's PDF table, each split into seven columns. The rows come in
' a fixed order: header notes flagged for the invoice, then every invoice line, then footer notes,
' then one row per down-payment record, and last a fixed closing row. Before an invoice line, a
' reference row is added whenever the line's delivery-document key changes. Each line adds its
' taxable amount to the caller's ElencoImponibili hashtable, keyed by VAT code. Product lines are
' handed to the distinta helper, and every line to the detailed-row helper, right after their own
' row is added, so anything those helpers append follows it. Any failure is logged and rethrown.
Imports PdfSharp
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing
Imports Siberix
Imports Siberix.Report
Imports Siberix.Graphics
Imports Siberix.Utilities


Partial Public Class StampaFattura

    ''' <summary>
    ''' Table and ElencoImponibili are passed ByRef and both are changed in place: rows are appended
    ''' to Table, and sums are added to ElencoImponibili on top of any entries it already holds.
    ''' TestataFattura.Chiave is the only header field used, as the key for every query.
    ''' </summary>
    Private Sub Dallevan_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati(ByRef DBData As Odbc.OdbcConnection, _
               ByRef Table As Table.ITable, _
               ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, _
               ByRef ElencoImponibili As Hashtable)

        Try

            ' Built once per call from the shared Login and reused for every product lookup in the
            ' line loop.
            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)

            ' One Arial 8 black style is shared by every text block, so a change here restyles
            ' every column of every row added below.
            Dim Style As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)
            Dim Riga As Table.IRow
            Dim Cella As Table.ICell
            Dim Text As Siberix.Report.Text.IText

            ' NOTETESTATA INIZIO RIGA
            Dim ListaNote As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.NotaAsHTML, PWKernel.FunzioniCommenti.NoteDaRecuperare.SoloTestata)
            ' ListaNote is loaded once and scanned twice: here for header notes, and again after
            ' the lines for footer notes.
            For Each NotaStampa As PWKernel.FunzioniCommenti.Nota In ListaNote
                ' Appending "" turns a missing field value (Nothing) into an empty string, so Trim
                ' cannot fail on it. The checks are exact and case-sensitive: POSIZIONE must be
                ' "TESTATA" and FATTURA must be the lowercase text "true".
                If (NotaStampa.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" AndAlso (NotaStampa.CampiCodice("FATTURA") & "").Trim = "true" Then

                    Riga = Table.AddRow

                    Cella = Riga.AddCell
                    ' The relative widths of the seven cells are 50, 5, 10, 10, 10, 10 and 5,
                    ' which add up to 100. Every row type in this method repeats the same sequence
                    ' so the vertical borders line up down the page.
                    Cella.Width = New Siberix.Report.RelativeWidth(50)
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Borders.Left = New Border(Pens.Black)
                    Cella.Paddings.Vertical = 3
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Alignment.Middle
                    Text = Cella.AddText
                    Text.Alignment.Horizontal = Alignment.Left
                    Text.Style = Style
                    Text.AddContent(NotaStampa.Nota)

                    ' The remaining six cells carry only borders and padding, with no text, so the
                    ' note spans the description column while the grid lines stay continuous.
                    Cella = Riga.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New Siberix.Report.RelativeWidth(5)

                    Cella = Riga.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New Siberix.Report.RelativeWidth(10)

                    Cella = Riga.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New Siberix.Report.RelativeWidth(10)

                    Cella = Riga.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New Siberix.Report.RelativeWidth(10)

                    Cella = Riga.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Width = New Siberix.Report.RelativeWidth(10)
                    Cella.Borders.Right = New Border(Pens.Black)

                    Cella = Riga.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Width = New Siberix.Report.RelativeWidth(5)
                    Cella.Borders.Right = New Border(Pens.Black)

                End If

            Next
            ' NOTETESTATA FINE RIGA


            Dim FunzioniDDT As New PWKernel.FunzioniDDTVendita(Login)

            ' Holds the delivery-document key of the last line seen, as a string. A reference row
            ' is written only when the key differs from it, so lines must arrive grouped by key
            ' for one reference per document. For keys 5, 5, 7, 5 the loop writes three
            ' references: before the first 5, before 7, and before the last 5.
            Dim ddtnum As String = ""
            Dim ListaRighe As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.NotaAsHTML, "", "")
            For Each RigaFatturaVendita As PWKernel.FunzioniFattureVendita.RigaFattura In ListaRighe

                ' The key is compared as text. A line with key 0 still updates ddtnum to "0", so a
                ' later line with a non-zero key will trigger a new reference row.
                If ddtnum <> RigaFatturaVendita.ChiaveDDT.ToString Then

                    ddtnum = RigaFatturaVendita.ChiaveDDT.ToString

                    Dim TestataDDT As New PWKernel.FunzioniDDTVendita.TestataDDTVendita
                    ' A key of zero or less writes no reference row. The line is still printed
                    ' below.
                    If ddtnum > 0 Then
                        TestataDDT = FunzioniDDT.RecuperaTestataDDTVendita(DBData, ddtnum)
                        ' If no header comes back for the key, the exception goes to the Catch
                        ' below, which logs it and rethrows, so the rest of the table is not
                        ' built.
                        If TestataDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita")

                        Riga = Table.AddRow

                        Cella = Riga.AddCell
                        Cella.Width = New Siberix.Report.RelativeWidth(50)
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Borders.Left = New Border(Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle
                        Text = Cella.AddText
                        Text.Alignment.Horizontal = Alignment.Left
                        Text.Style = Style
                        Dim Dato As String = "Riferimento "
                        ' Missing translations fall back to the key text itself, so the row still
                        ' prints with "numddt" or "dataddt" in place of the label.
                        If Language.ContainsKey("numddt") Then
                            Dato = Dato & Language("numddt")
                        Else
                            Dato = Dato & "numddt"
                        End If
                        Dato = Dato & " " & TestataDDT.NumeroDDT & " "
                        If Language.ContainsKey("dataddt") Then
                            Dato = Dato & Language("dataddt")
                        Else
                            Dato = Dato & "dataddt"
                        End If
                        ' DataDDT must be an eight-digit yyyyMMdd string. It is reprinted as
                        ' dd/MM/yyyy; any other shape throws and ends the method through the
                        ' Catch.
                        Dato = Dato & " " & System.DateTime.ParseExact(TestataDDT.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                        Text.AddContent(Dato)

                        Cella = Riga.AddCell
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New Siberix.Report.RelativeWidth(5)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle

                        Cella = Riga.AddCell
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New Siberix.Report.RelativeWidth(10)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle

                        Cella = Riga.AddCell
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New Siberix.Report.RelativeWidth(10)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle

                        Cella = Riga.AddCell
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New Siberix.Report.RelativeWidth(10)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle

                        Cella = Riga.AddCell
                        Cella.Width = New Siberix.Report.RelativeWidth(10)
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle

                        Cella = Riga.AddCell
                        Cella.Width = New Siberix.Report.RelativeWidth(5)
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle
                    End If
                End If

                'Gestione Prodotto (per prima cosa va recuperata la descrizione del prodotto nella lingua di stampa)
                Dim Descrizione As String = ""
                ' Line types not listed in either Case leave Descrizione empty, so their row shows
                ' only the product field followed by a space.
                Select Case RigaFatturaVendita.TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaProdotto

                        ' Product lines take the first localized description whose language
                        ' matches Login.Lingua case-insensitively and whose type is In_Stampa or
                        ' Tutte. If none matches, or the list is Nothing, the description stays
                        ' empty.
                        Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, RigaFatturaVendita.Prodotto, True, True)
                        If Prodotto.DescrizioniInLingua IsNot Nothing Then
                            For Each DescriizonePRodotto As PWKernel.FunzioniProdotti.DescrizioneProdotto In Prodotto.DescrizioniInLingua
                                If DescriizonePRodotto.Lingua.ToLower = Login.Lingua.ToLower AndAlso (DescriizonePRodotto.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.In_Stampa OrElse DescriizonePRodotto.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.Tutte) Then
                                    Descrizione = DescriizonePRodotto.Valore
                                    Exit For
                                End If
                            Next
                        End If

                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaDescrittiva, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Splitter, TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaNota, TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaStampaDDT
                        Descrizione = RigaFatturaVendita.DescrizioneProdotto
                End Select

                Riga = Table.AddRow

                Cella = Riga.AddCell
                Cella.Width = New Siberix.Report.RelativeWidth(50)
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Borders.Left = New Border(Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                Text = Cella.AddText
                Text.Alignment.Horizontal = Alignment.Left
                Text.Style = Style
                ' The first column joins the line's product field and the chosen description with
                ' a single space.
                Text.AddContent(RigaFatturaVendita.Prodotto & " " & Descrizione)

                Cella = Riga.AddCell
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New Siberix.Report.RelativeWidth(5)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                Text = Cella.AddText
                Text.Alignment.Horizontal = Alignment.Center
                Text.Style = Style
                Text.AddContent(RigaFatturaVendita.UnitaMisura)

                Cella = Riga.AddCell
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New Siberix.Report.RelativeWidth(10)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                ' AndAlso binds tighter than OrElse, so this reads (Quantita > 0 AndAlso type is
                ' RigaStampaDDT or RigaProdotto) OrElse type is RigaNota. Quantity therefore
                ' prints when it is positive on product or DDT-print lines, and on note lines
                ' whatever its value. Other types leave the cell empty.
                If RigaFatturaVendita.Quantita > 0 AndAlso (Not (RigaFatturaVendita.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaStampaDDT AndAlso RigaFatturaVendita.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaProdotto) OrElse RigaFatturaVendita.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaNota) Then
                    Text = Cella.AddText
                    Text.Alignment.Horizontal = Alignment.Right
                    Text.Style = Style
                    ' "N" uses the current culture's group separator and default decimal count, so
                    ' 1234.5 prints as 1,234.50 under a culture with two default decimals and
                    ' comma grouping.
                    Text.AddContent(RigaFatturaVendita.Quantita.ToString("N"))
                End If

                Cella = Riga.AddCell
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New Siberix.Report.RelativeWidth(10)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                Text = Cella.AddText
                Text.Alignment.Horizontal = Alignment.Right
                Text.Style = Style
                ' A zero price leaves the text block empty. Non-zero prices always show four
                ' decimals, for example 2.5 prints as 2.5000 with "N4".
                If RigaFatturaVendita.Prezzo <> 0 Then
                    Text.AddContent(RigaFatturaVendita.Prezzo.ToString("N4"))
                End If

                Cella = Riga.AddCell
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New Siberix.Report.RelativeWidth(10)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                Text = Cella.AddText
                Text.Alignment.Horizontal = Alignment.Right
                Text.Style = Style
                ' Only non-zero discounts are listed, joined by commas and each followed by "%".
                ' With Sconto1 = 10, Sconto2 = 0 and Sconto3 = 5 and two default decimals, the
                ' cell reads 10.00%,5.00%. With all three at zero, an empty string is added.
                Dim varSconti As String = ""
                If RigaFatturaVendita.Sconto1 <> 0 Then
                    varSconti = varSconti & RigaFatturaVendita.Sconto1.ToString("N") & "%"
                End If
                If RigaFatturaVendita.Sconto2 <> 0 Then
                    varSconti = varSconti & If(varSconti = "", "", ",") & RigaFatturaVendita.Sconto2.ToString("N") & "%"
                End If
                If RigaFatturaVendita.Sconto3 <> 0 Then
                    varSconti = varSconti & If(varSconti = "", "", ",") & RigaFatturaVendita.Sconto3.ToString("N") & "%"
                End If
                Text.AddContent(varSconti)

                Cella = Riga.AddCell
                Cella.Width = New Siberix.Report.RelativeWidth(10)
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                Text = Cella.AddText
                Text.Alignment.Horizontal = Alignment.Right
                Text.Style = Style
                ' The amount is blank on note lines and on lines with a zero price. For gift lines
                ' it is the "omaggio" label; otherwise it is VaTot rounded to two decimals.
                ' Math.Round defaults to round-half-to-even, so 12.345 becomes 12.34 and 12.355
                ' becomes 12.36.
                If RigaFatturaVendita.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaNota AndAlso RigaFatturaVendita.Prezzo <> 0 Then
                    If RigaFatturaVendita.Omaggio Then
                        Text.AddContent(Language.Item("omaggio"))
                    Else
                        Text.AddContent(Math.Round(RigaFatturaVendita.VaTot, 2).ToString("N"))
                    End If
                End If

                Cella = Riga.AddCell
                Cella.Width = New Siberix.Report.RelativeWidth(5)
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                Text = Cella.AddText
                Text.Alignment.Horizontal = Alignment.Right
                Text.Style = Style
                Dim varAliquota As String = ""
                If (RigaFatturaVendita.CodiceIva & "").Trim <> "" Then
                    ' The VAT column shows the value returned for the line's code by this lookup
                    ' (table an_assogiva, key CODICE, field ESENZIONE). If the code is blank, or
                    ' the lookup returns blank, the raw CodiceIva is printed instead.
                    varAliquota = Utility.GetCodeValue(DBData, "an_assogiva", RigaFatturaVendita.CodiceIva, "CODICE", "ESENZIONE", True, Nothing, "", -1)
                End If
                If (varAliquota & "").ToString.Trim <> "" Then
                    Text.AddContent(varAliquota)
                Else
                    Text.AddContent(RigaFatturaVendita.CodiceIva)
                End If
                ' The sums follow the same rule as the amount column: no note lines and no
                ' zero-price lines. Gift lines are still added with their VaTot even though their
                ' amount cell shows the label.
                If RigaFatturaVendita.Prezzo <> 0 AndAlso RigaFatturaVendita.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaNota Then
                    ' Sums are keyed by the raw CodiceIva, not the printed exemption text. Two
                    ' lines coded 22 with VaTot 100 and 50.5 leave the entry for 22 at 150.5, on
                    ' top of whatever the caller's hashtable already held for that key.
                    If ElencoImponibili.ContainsKey(RigaFatturaVendita.CodiceIva) Then
                        Dim ImponibileIva As Decimal = ElencoImponibili(RigaFatturaVendita.CodiceIva)
                        ImponibileIva += RigaFatturaVendita.VaTot
                        ElencoImponibili(RigaFatturaVendita.CodiceIva) = ImponibileIva
                    Else
                        Dim ImponibileIva As Decimal = 0
                        ImponibileIva = RigaFatturaVendita.VaTot
                        ElencoImponibili.Add(RigaFatturaVendita.CodiceIva, ImponibileIva)
                    End If
                End If

                ' Called only for product lines, and right after the line's own row, so anything
                ' the helper appends sits directly under that product. The detailed-row helper
                ' below runs for every line type, after this one.
                If RigaFatturaVendita.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaProdotto Then
                    'Esplodo la distinta se è previsto
                    Dallevan_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(DBData, Table, RigaFatturaVendita)
                End If

                'RigaDettagliata
                Dallevan_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(Table, RigaFatturaVendita)

            Next

            ' NOTEFONDO INIZIO RIGA
            For Each NotaStampa As PWKernel.FunzioniCommenti.Nota In ListaNote
                ' Same filter as the header notes, but with POSIZIONE "FONDO". These rows come
                ' after all invoice lines and their helper rows.
                If (NotaStampa.CampiCodice("POSIZIONE") & "").Trim = "FONDO" AndAlso (NotaStampa.CampiCodice("FATTURA") & "").Trim = "true" Then
                    Riga = Table.AddRow

                    Cella = Riga.AddCell
                    Cella.Width = New Siberix.Report.RelativeWidth(50)
                    Cella.Borders.Left = New Border(Pens.Black)
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Paddings.Vertical = 3
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Alignment.Middle
                    Text = Cella.AddText
                    Text.Alignment.Horizontal = Alignment.Left
                    Text.Style = Style
                    Text.AddContent(NotaStampa.Nota)

                    Cella = Riga.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New Siberix.Report.RelativeWidth(5)

                    Cella = Riga.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New Siberix.Report.RelativeWidth(10)

                    Cella = Riga.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New Siberix.Report.RelativeWidth(10)

                    Cella = Riga.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New Siberix.Report.RelativeWidth(10)

                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Paddings.Vertical = 3
                    Cella.Width = New Siberix.Report.RelativeWidth(10)

                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Paddings.Vertical = 3
                    Cella.Width = New Siberix.Report.RelativeWidth(5)
                End If
            Next
            ' NOTEFONDO FINE RIGA

            Dim sSql As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"

            ' Create SQL command.

            Dim objcmd As Odbc.OdbcCommand
            ' ODBC binds parameters by position to the "?" placeholder, so only the order of
            ' AddWithValue calls matters here; the name passed is not used for matching.
            objcmd = New Odbc.OdbcCommand(sSql, DBData)
            objcmd.Parameters.AddWithValue("CHIAVEFATTURA", TestataFattura.Chiave)
            Dim objDataAdapter As Odbc.OdbcDataAdapter
            objDataAdapter = New Odbc.OdbcDataAdapter(objcmd)
            Dim objDataTable As DataTable = New DataTable
            ' The records are fully loaded into the DataTable before the command and adapter are
            ' disposed, so the loop below does not need them.
            objDataAdapter.Fill(objDataTable)
            objDataAdapter.Dispose()
            objcmd.Dispose()
            ' One row per down-payment record, with no sorting, in whatever order the query
            ' returns. With no records, nothing is added.
            For Each objDataRow As DataRow In objDataTable.Rows
                Riga = Table.AddRow

                Cella = Riga.AddCell
                Cella.Width = New Siberix.Report.RelativeWidth(50)
                Cella.Borders.Left = New Border(Pens.Black)
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                Text = Cella.AddText
                Text.Alignment.Horizontal = Alignment.Left
                Text.Style = Style
                ' DATA must be an eight-digit yyyyMMdd value. VALORE is parsed with the current
                ' culture and printed with "N", so both the decimal separator in the stored value
                ' and in the output depend on that culture.
                Text.AddContent("Già pagato con acconto in data " & System.DateTime.ParseExact(objDataRow("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(objDataRow("VALORE")).ToString("N"))

                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New Siberix.Report.RelativeWidth(5)

                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New Siberix.Report.RelativeWidth(10)

                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New Siberix.Report.RelativeWidth(10)

                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New Siberix.Report.RelativeWidth(10)

                Cella = Riga.AddCell
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Width = New Siberix.Report.RelativeWidth(10)

                Cella = Riga.AddCell
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Width = New Siberix.Report.RelativeWidth(5)
            Next

            ' NOTESTAMPA INIZIO RIGA
            Riga = Table.AddRow
            ' This closing row is added on every run, even when the invoice has no lines, notes or
            ' down payments. Its six trailing cells keep the border grid unbroken down to the end
            ' of the table.
            Cella = Riga.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(50)
            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            Text = Cella.AddText
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = Style
            Text.AddContent("CONTRIBUTO CONAI ASSOLTO OVE DOVUTO")
            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 3
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Width = New Siberix.Report.RelativeWidth(5)

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 3
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Width = New Siberix.Report.RelativeWidth(10)

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 3
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Width = New Siberix.Report.RelativeWidth(10)

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 3
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Width = New Siberix.Report.RelativeWidth(10)

            Cella = Riga.AddCell
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Width = New Siberix.Report.RelativeWidth(10)

            Cella = Riga.AddCell
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Width = New Siberix.Report.RelativeWidth(5)
            ' NOTESTAMPA FINE RIGA

        Catch ex1 As Exception
            ' The error is logged and then rethrown, so the caller knows the table and totals
            ' are incomplete.
            Utility.LogRecord(ex1, Login.Utente)
            ' A bare Throw rethrows the same exception with its original stack trace. Rows and
            ' sums already added before the failure remain in Table and ElencoImponibili.
            Throw
        End Try

    End Sub

End Class
