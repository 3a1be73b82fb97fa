' Fills the body of a sales invoice PDF table with one seven-column row per invoice line,
' surrounded by note, delivery-note reference, down-payment and closing rows, and totals the
' taxable amounts per VAT code for the caller. The single method reads invoice notes and lines
' through FunzioniFattureVendita, delivery-note headers through FunzioniDDTVendita and products
' through FunzioniProdotti, all on the caller's ODBC connection. The output order is fixed: header
' notes first, then each line, preceded by a reference row whenever its delivery note changes and
' followed by whatever the two helper methods append. After the lines come footer notes, down
' payments and a final fixed text row. The caller-owned Hashtable ElencoImponibili is the only
' result besides the table rows, and any exception is logged and swallowed, which can leave both
' partly filled.
Imports System
Imports Siberix
Imports System.Drawing
Imports Siberix.Report
Imports Siberix.Graphics
Imports System.Collections
Imports System.Data.Odbc
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.DBConcurrencyException
Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization.Formatters.Binary
Partial Public Class StampaFattura


    ''' <summary>
    ''' Every row built here adds exactly seven cells with relative widths 50, 5, 10, 10, 10, 10 and
    ''' 5, which sum to 100, so the table grid stays aligned; cells with no content are still added
    ''' for that reason. Table and ElencoImponibili are changed in place. ElencoImponibili must
    ''' already exist, since only ContainsKey, Item and Add are called on it.
    ''' </summary>
    Private Sub Tam_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable)

        ' Every failure below ends in the catch, including the deliberate throw for a missing
        ' delivery-note header. Rows already appended stay in the table and no later section is
        ' produced.
        Try

            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)

            ' One shared style, Arial 8 in black, is reused for every text cell so all body rows
            ' render alike.
            Dim StyleCampo As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim Row As Siberix.Report.Table.IRow, Cell As Siberix.Report.Table.ICell, Text As Siberix.Report.Text.IText

            ' Notes are fetched once and scanned twice: TESTATA notes are printed before the lines
            ' and FONDO notes after them. A note matching neither position is never printed.
            Dim ElencoCampiNota As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.TestoCriptato, PWKernel.FunzioniCommenti.NoteDaRecuperare.Inizio)
            For Each CampoNota As PWKernel.FunzioniCommenti.Nota In ElencoCampiNota
                ' Appending an empty string turns a missing code value into empty text before
                ' Trim. The FATTURA flag must be exactly lowercase true after trimming, so True or
                ' 1 would hide the note.
                If (CampoNota.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" AndAlso (CampoNota.CampiCodice("FATTURA") & "").Trim = "true" Then
                    Row = Table.AddRow

                    ' Only the first cell of each row sets a left border; together with the right
                    ' borders on all seven cells, this draws the outer frame and the column
                    ' separators.
                    Cell = Row.AddCell
                    Cell.Width = New RelativeWidth(50)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = Cell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StyleCampo
                    Text.AddContent(CampoNota.Nota)

                    ' The remaining six cells carry no text but keep the note row aligned with the
                    ' seven-column grid.
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New RelativeWidth(5)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New RelativeWidth(10)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New RelativeWidth(5)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                End If


            Next

            ' The DDT helper is created once, outside the loop, and reused for every header
            ' lookup.
            Dim FunzioniDDT As New PWKernel.FunzioniDDTVendita(Login)
            ' Starts empty so the first line always differs and runs the change check; after that
            ' it holds the previous line's delivery-note key as text.
            Dim ChiaveDDT As String = ""
            Dim ElencoCampiRiga As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.TestoCriptato, "", "")
            For Each CampiRiga As PWKernel.FunzioniFattureVendita.RigaFattura In ElencoCampiRiga

                ' A reference row is emitted only when the key changes from the previous line, so
                ' consecutive lines of the same delivery note share one header. If lines from two
                ' delivery notes alternate, the header repeats each time.
                If ChiaveDDT <> CampiRiga.ChiaveDDT.ToString Then
                    ChiaveDDT = CampiRiga.ChiaveDDT.ToString

                    ' A fresh empty header is created so RecTestataDDT is never Nothing, but it is
                    ' only read when the key is positive.
                    Dim RecTestataDDT As New PWKernel.FunzioniDDTVendita.TestataDDTVendita
                    ' A key of zero means the line has no delivery note, so no header row is
                    ' printed. ChiaveDDT still records the zero, so the following unlinked lines
                    ' match it and skip the lookup too.
                    If ChiaveDDT > 0 Then
                        RecTestataDDT = FunzioniDDT.RecuperaTestataDDTVendita(DBData, ChiaveDDT)
                        ' A lookup that returns no record aborts the whole method through the
                        ' catch rather than printing an incomplete reference.
                        If RecTestataDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita")

                        Row = Table.AddRow
                        Cell = Row.AddCell
                        Cell.Width = New RelativeWidth(50)
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Text = Cell.AddText
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Text.Style = StyleCampo
                        Dim DescRifDDT As String = "Riferimento "
                        ' A missing translation key falls back to the key text itself, so the row
                        ' still reads, for example, Riferimento numddt 15 dataddt followed by the
                        ' date, instead of failing.
                        If Language.ContainsKey("numddt") Then
                            DescRifDDT &= Language("numddt")
                        Else
                            DescRifDDT &= "numddt"
                        End If
                        DescRifDDT &= " " & RecTestataDDT.NumeroDDT & " "
                        If Language.ContainsKey("dataddt") Then
                            DescRifDDT &= Language("dataddt")
                        Else
                            DescRifDDT &= "dataddt"
                        End If
                        ' DataDDT is expected as an eight-digit yyyyMMdd string and is reformatted
                        ' day first. A value in any other shape makes ParseExact throw a
                        ' FormatException, which ends the method.
                        DescRifDDT &= " " & DateTime.ParseExact(RecTestataDDT.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                        Text.AddContent(DescRifDDT)

                        ' Six empty cells complete the reference row so it matches the grid.
                        Cell = Row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                        Cell.Width = New RelativeWidth(5)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                        Cell = Row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                        Cell.Width = New RelativeWidth(10)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                        Cell = Row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                        Cell.Width = New RelativeWidth(10)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                        Cell = Row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                        Cell.Width = New RelativeWidth(10)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                        Cell = Row.AddCell
                        Cell.Width = New RelativeWidth(10)
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                        Cell = Row.AddCell
                        Cell.Width = New RelativeWidth(5)
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    End If

                End If

                ' Line types not listed in the Select keep this empty description, so only the
                ' product code is printed for them.
                Dim DescrizioneProdotto As String = ""
                Select Case CampiRiga.TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaDaOrdine
                        ' For order-derived lines the text comes from the product master rather
                        ' than from the invoice line itself.
                        Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, CampiRiga.Prodotto, True, True)

                        If Prodotto.DescrizioniInLingua IsNot Nothing Then
                            For Each Desc As PWKernel.FunzioniProdotti.DescrizioneProdotto In Prodotto.DescrizioniInLingua
                                ' The first entry in the user's language, compared
                                ' case-insensitively, whose type is Descrizione or DescAggiuntiva
                                ' wins. With no match the description stays empty.
                                If Desc.Lingua.ToLower = Login.Lingua.ToLower Then
                                    If Desc.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.Descrizione OrElse Desc.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.DescAggiuntiva Then
                                        DescrizioneProdotto = Desc.Valore
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    ' Free-text, no-stock, reference and YRiga lines print the description stored
                    ' on the invoice line.
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaLibera, TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaLiberaNoMag, TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaDocRiferimento, TelnoVan.TelnoVan.TipoRigaCicloAttivo.YRiga
                        DescrizioneProdotto = CampiRiga.DescrizioneProdotto
                End Select

                ' Each invoice line yields exactly one seven-cell row here, whatever its type. The
                ' columns are description, unit, quantity, price, discounts, total and VAT.
                Row = Table.AddRow
                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(50)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleCampo
                ' The code and description are joined by one space, so an empty code leaves a
                ' leading space and an empty description leaves a trailing one.
                Text.AddContent(CampiRiga.Prodotto & " " & DescrizioneProdotto)

                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                Cell.Width = New RelativeWidth(5)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText
                Text.Alignment.Horizontal = Alignment.Center
                Text.Style = StyleCampo
                Text.AddContent(CampiRiga.UnitaMisura)

                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                Cell.Width = New RelativeWidth(10)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                ' Quantity appears only when it is positive and only for free, order-derived and
                ' YRiga lines; otherwise the cell stays blank. The N format uses the current
                ' culture's separators with two decimals.
                If CampiRiga.Quantita > 0 AndAlso (CampiRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaLibera Or CampiRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaDaOrdine Or CampiRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.YRiga) Then
                    Text = Cell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Text.Style = StyleCampo
                    Text.AddContent(CampiRiga.Quantita.ToString("N"))
                End If




                ' The price cell always gets a text element, even when it is left empty.
                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                Cell.Width = New RelativeWidth(10)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StyleCampo
                ' Price uses four decimals and is left blank when zero. The same zero test also
                ' gates the total column and the taxable sum below.
                If CampiRiga.Prezzo <> 0 Then
                    Text.AddContent(CampiRiga.Prezzo.ToString("N4"))
                End If

                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                Cell.Width = New RelativeWidth(10)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StyleCampo
                ' Discounts are chained with commas, and zero values are skipped. For example,
                ' Sconto1 10, Sconto2 0 and Sconto3 5 give 10.00%,5.00%, with separators following
                ' the current culture; if all three are zero, the string stays empty.
                Dim Sconti As String = ""
                If CampiRiga.Sconto1 <> 0 Then Sconti &= CampiRiga.Sconto1.ToString("N") & "%"
                If CampiRiga.Sconto2 <> 0 Then Sconti &= If(Sconti = "", "", ",") & CampiRiga.Sconto2.ToString("N") & "%"
                If CampiRiga.Sconto3 <> 0 Then Sconti &= If(Sconti = "", "", ",") & CampiRiga.Sconto3.ToString("N") & "%"
                Text.AddContent(Sconti)

                ' The total cell is left empty for YRiga lines and for zero prices.
                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(10)

                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StyleCampo

                'Se la riga è di Yriga non stampo il Valore totale
                If CampiRiga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.YRiga AndAlso CampiRiga.Prezzo <> 0 Then
                    ' Free-of-charge lines print the translated omaggio label instead of the
                    ' amount.
                    If CampiRiga.Omaggio = True Then
                        Text.AddContent(Language("omaggio"))
                    Else
                        ' VaTot is rounded to two places before formatting. Math.Round's default
                        ' midpoint mode rounds to even, so 12.345 becomes 12.34.
                        Text.AddContent(Math.Round(CampiRiga.VaTot, 2).ToString("N"))
                    End If
                End If

                ' The last column shows the VAT exemption description, or the VAT code when no
                ' description is found.
                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(5)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StyleCampo

                Dim DescrizioneCodiceIva As String = ""
                ' If(..., "") guards against a Nothing code before Trim. A blank code skips the
                ' lookup, and that blank code is printed as is.
                If If(CampiRiga.CodiceIva, "").Trim <> "" Then
                    ' The code is passed to Utility.GetCodeValue together with the an_assogiva
                    ' table and the CODICE and ESENZIONE columns. Any non-blank text it returns
                    ' replaces the raw code in the cell.
                    DescrizioneCodiceIva = Utility.GetCodeValue(DBData, "an_assogiva", CampiRiga.CodiceIva, "CODICE", "ESENZIONE", True, Nothing, "", -1)
                End If
                ' A Nothing or blank lookup result falls back to printing the raw VAT code.
                If If(DescrizioneCodiceIva, "").ToString.Trim <> "" Then
                    Text.AddContent(DescrizioneCodiceIva)
                Else
                    Text.AddContent(CampiRiga.CodiceIva)
                End If

                'calcolo imponibili
                If CampiRiga.Prezzo <> 0 AndAlso CampiRiga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.YRiga Then
                    ' This keeps a running total per VAT code: two lines with code 22 and VaTot
                    ' 100 and 50 leave that entry at 150. The unrounded VaTot is added, and
                    ' omaggio lines still contribute even though their cell shows the label.
                    If ElencoImponibili.ContainsKey(CampiRiga.CodiceIva) Then
                        ' The Hashtable stores Object values, so the stored amount is converted
                        ' back to Decimal before the addition.
                        Dim dImp As Decimal = ElencoImponibili.Item(CampiRiga.CodiceIva)
                        dImp = dImp + CampiRiga.VaTot
                        ElencoImponibili.Item(CampiRiga.CodiceIva) = dImp
                    Else
                        Dim dImp As Decimal = 0
                        dImp = CampiRiga.VaTot
                        ElencoImponibili.Add(CampiRiga.CodiceIva, dImp)
                    End If
                End If

                'devo dettagliare gli articoli che compongono la lavorazione
                If CampiRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaDaOrdine Then
                    ' Called only for order-derived lines, after this line's row exists, so
                    ' anything it appends to Table lands beneath the line.
                    Me.Tam_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(DBData, Table, CampiRiga)
                End If

                ' Runs for every line type, after any distinta output, so whatever it appends for
                ' the line comes last.
                Me.Tam_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(Table, CampiRiga)

            Next

            ' A second pass over the same note list prints FONDO notes after all invoice lines,
            ' using the same FATTURA rule as the header notes.
            For Each CampoNota As PWKernel.FunzioniCommenti.Nota In ElencoCampiNota
                If (CampoNota.CampiCodice("POSIZIONE") & "").Trim = "FONDO" AndAlso (CampoNota.CampiCodice("FATTURA") & "").Trim = "true" Then
                    Row = Table.AddRow

                    Cell = Row.AddCell
                    Cell.Width = New RelativeWidth(50)
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = Cell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StyleCampo
                    Text.AddContent(CampoNota.Nota)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New RelativeWidth(5)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New RelativeWidth(5)

                End If


            Next

            '*********************************************************************************
            'Acconti - Pagamenti anticipati ricevuti dal cliente successivamente all'ordine
            '*********************************************************************************

            Dim SQLString As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"
            Dim DataTable As New DataTable
            Dim DataEnum As IEnumerator

            ' The ? placeholder is positional in ODBC, so the parameter name is not matched to
            ' anything; only its order counts.
            Using DbCommand As New OdbcCommand(SQLString, DBData)
                DbCommand.Parameters.AddWithValue("@CHIAVEFATTURA", TestataFattura.Chiave)
                Using DBAdapter As New OdbcDataAdapter(DbCommand)
                    ' Fill leaves an already-open connection open and only opens, then closes, a
                    ' connection it found closed.
                    DBAdapter.Fill(DataTable)
                End Using
            End Using
            DataEnum = DataTable.Rows.GetEnumerator

            ' One row is added per down payment recorded for the invoice; with none, this section
            ' adds nothing.
            While DataEnum.MoveNext
                Row = Table.AddRow
                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(50)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleCampo
                ' DATA must be an eight-digit yyyyMMdd value and VALORE must be text that parses
                ' as a decimal in the current culture. If either fails, the method ends in the
                ' catch before the closing row.
                Text.AddContent("Già pagato con acconto in data " & DateTime.ParseExact(DataEnum.Current("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(DataEnum.Current("VALORE")).ToString("N"))

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New RelativeWidth(5)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New RelativeWidth(5)

            End While

            ' The closing row is always printed when nothing earlier threw, with fixed text in the
            ' first column and six blank cells.
            Row = Table.AddRow
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(50)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleCampo
            Text.AddContent("CONTRIBUTO CONAI ASSOLTO OVE DOVUTO")

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 3
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(5)

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 3
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(10)

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 3
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(10)

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 3
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(10)


            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Width = New RelativeWidth(10)

            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Width = New RelativeWidth(5)

        Catch ex As Exception
            ' Logs the error with the current user and swallows it, so the caller gets no signal
            ' that the table or the totals are incomplete.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


End Class
