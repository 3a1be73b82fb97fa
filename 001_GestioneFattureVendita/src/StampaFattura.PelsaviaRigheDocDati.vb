' Builds the body rows of a sales-invoice PDF table in a fixed order: header notes, then each
' invoice line with an optional delivery-note reference row before it, then footer notes, then one
' row per advance payment. Every row has seven cells with relative widths 50, 5, 10, 10, 10, 10
' and 5, so the vertical borders line up whatever the row holds. While lines are rendered, the
' main method adds each line's rounded total to the caller's ElencoImponibili map, keyed by VAT
' code. The caller must pass a live Hashtable and read the per-code totals only after the call
' returns. The second method renders one line's notes that are flagged for the invoice as extra
' text rows.
Imports PWKernel.FunzioniCommenti
Imports TelnoVan.TelnoVan
Imports Siberix
Imports Siberix.Graphics
Imports Siberix.Report
Imports Siberix.Report.Text
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Globalization

Partial Public Class StampaFattura

#Region "Variabili"

#End Region

    ''' <summary>
    ''' Appends rows to Table for the invoice identified by TestataFattura.Chiave, reading notes,
    ''' lines, delivery-note headers, products, VAT descriptions and advance payments through
    ''' DBData. ElencoImponibili is both read and written: existing entries are added to, not
    ''' replaced, so a map that already holds totals keeps growing.
    ''' </summary>
    Private Sub Pelsavia_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable)

        Try
            ' One product helper is created and reused for every product line in the loop below.
            Dim oFunzioniProdotti As New PWKernel.FunzioniProdotti(Login)
            ' A single Arial 8 black style is shared by every text block the method adds.
            Dim StandardStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim TableRow As Table.IRow
            Dim TableCell As Table.ICell
            Dim Text As Siberix.Report.Text.IText

            'Righe Bianche e Note
            Dim ElencoNote As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.RtfFromClob, PWKernel.FunzioniCommenti.NoteDaRecuperare.SoloTestata)
            For Each Nota As PWKernel.FunzioniCommenti.Nota In ElencoNote
                ' Concatenating with "" turns a missing code value into an empty string, so Trim
                ' cannot fail. The match is exact and case-sensitive on "TESTATA", and the FATTURA
                ' flag must be exactly "true".
                If ((Nota.CampiCodice("POSIZIONE") & "").Trim = "TESTATA") Then
                    If ((Nota.CampiCodice("FATTURA") & "").Trim = "true") Then
                        TableRow = Table.AddRow
                        TableCell = TableRow.AddCell
                        ' The first cell gets both a left and a right border and takes half the
                        ' row width; only this cell carries text.
                        TableCell.Width = New RelativeWidth(50)
                        TableCell.Borders.Right = New Border(Pens.Black)
                        TableCell.Borders.Left = New Border(Pens.Black)
                        TableCell.Paddings.Vertical = 3
                        TableCell.Paddings.Horizontal = 3
                        TableCell.Alignment.Vertical = 5
                        Text = TableCell.AddText
                        Text.Alignment.Horizontal = 0
                        Text.Style = StandardStyle
                        Text.AddContent(Nota.Nota)
                        ' The six following cells stay empty but keep their right borders and
                        ' widths, so the note row continues the column lines of the line rows.
                        TableCell = TableRow.AddCell
                        TableCell.Paddings.Vertical = 3
                        TableCell.Borders.Right = New Border(Pens.Black)
                        TableCell.Width = New RelativeWidth(5)

                        TableCell = TableRow.AddCell
                        TableCell.Paddings.Vertical = 3
                        TableCell.Borders.Right = New Border(Pens.Black)
                        TableCell.Width = New RelativeWidth(10)

                        TableCell = TableRow.AddCell
                        TableCell.Paddings.Vertical = 3
                        TableCell.Borders.Right = New Border(Pens.Black)
                        TableCell.Width = New RelativeWidth(10)

                        TableCell = TableRow.AddCell
                        TableCell.Paddings.Vertical = 3
                        TableCell.Borders.Right = New Border(Pens.Black)
                        TableCell.Width = New RelativeWidth(10)
                        TableCell = TableRow.AddCell
                        TableCell.Paddings.Vertical = 3
                        TableCell.Width = New RelativeWidth(10)
                        TableCell.Borders.Right = New Border(Pens.Black)

                        TableCell = TableRow.AddCell
                        TableCell.Paddings.Vertical = 3
                        TableCell.Width = New RelativeWidth(5)
                        TableCell.Borders.Right = New Border(Pens.Black)

                    End If
                End If
            Next

            'Riferimento a DDT
            Dim FunzioniDDTVendita As New PWKernel.FunzioniDDTVendita(Login)
            ' Holds the DDT key of the previous line, as a string. A reference row is emitted only
            ' when this value changes.
            Dim ChiaveDDT As String = ""
            ' Lines are processed in the order this call returns them, and that order decides
            ' where DDT reference rows appear.
            Dim RigheFattura As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.RtfFromClob, "", "")
            For Each RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura In RigheFattura
                ' A reference row is written only when the key differs from the previous line's
                ' key. For keys 7, 7, 0, 9 it appears before the first 7 and before 9. If the same
                ' DDT returns after another key, its reference is printed again.
                If (ChiaveDDT <> RigaFattura.ChiaveDDT.ToString) Then
                    ChiaveDDT = RigaFattura.ChiaveDDT.ToString
                    Dim TestataDDTVendita As PWKernel.FunzioniDDTVendita.TestataDDTVendita = Nothing
                    ' A key of 0 still updates ChiaveDDT but produces no reference row, so lines
                    ' without a DDT are printed with no heading.
                    If (ChiaveDDT > 0) Then
                        TestataDDTVendita = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, ChiaveDDT)
                        ' A header that comes back without a positive key aborts the whole table
                        ' through the outer Catch, which logs and rethrows.
                        If Not (TestataDDTVendita.Chiave > 0) Then Throw New Exception("er_RecuperaTestataDDTVendita")
                        TableRow = Table.AddRow
                        TableCell = TableRow.AddCell
                        TableCell.Width = New RelativeWidth(50)
                        TableCell.Borders.Right = New Border(Pens.Black)
                        TableCell.Borders.Left = New Border(Pens.Black)
                        TableCell.Paddings.Vertical = 3
                        TableCell.Paddings.Horizontal = 3
                        TableCell.Alignment.Vertical = 5
                        Text = TableCell.AddText
                        Text.Alignment.Horizontal = 0
                        Text.Style = StandardStyle
                        Dim ContenutoCella As String = "Riferimento "
                        ' If the translation is missing, the key text itself is printed, so the
                        ' row still renders.
                        If Language.ContainsKey("numddt") Then
                            ContenutoCella = ContenutoCella & Language("numddt")
                        Else
                            ContenutoCella = ContenutoCella & "numddt"
                        End If
                        ContenutoCella = ContenutoCella & " " & TestataDDTVendita.NumeroDDT & " "
                        If Language.ContainsKey("dataddt") Then
                            ContenutoCella = ContenutoCella & Language("dataddt")
                        Else
                            ContenutoCella = ContenutoCella & "dataddt"
                        End If
                        ' DataDDT must be an eight-digit yyyyMMdd string; any other value makes
                        ' ParseExact throw, and the whole method fails. It is printed as
                        ' dd/MM/yyyy.
                        ContenutoCella = ContenutoCella & " " & Date.ParseExact(TestataDDTVendita.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                        Text.AddContent(ContenutoCella)

                        ' The remaining six cells of the reference row are empty, but they carry
                        ' the same borders, paddings and widths as a line row.
                        TableCell = TableRow.AddCell
                        TableCell.Borders.Right = New Border(Pens.Black)
                        TableCell.Width = New RelativeWidth(5)
                        TableCell.Paddings.Vertical = 3
                        TableCell.Paddings.Horizontal = 3
                        TableCell.Alignment.Vertical = 5
                        TableCell = TableRow.AddCell
                        TableCell.Borders.Right = New Border(Pens.Black)
                        TableCell.Width = New RelativeWidth(10)
                        TableCell.Paddings.Vertical = 3
                        TableCell.Paddings.Horizontal = 3
                        TableCell.Alignment.Vertical = 5
                        TableCell = TableRow.AddCell
                        TableCell.Borders.Right = New Border(Pens.Black)
                        TableCell.Width = New RelativeWidth(10)
                        TableCell.Paddings.Vertical = 3
                        TableCell.Paddings.Horizontal = 3
                        TableCell.Alignment.Vertical = 5
                        TableCell = TableRow.AddCell
                        TableCell.Borders.Right = New Border(Pens.Black)
                        TableCell.Width = New RelativeWidth(10)
                        TableCell.Paddings.Vertical = 3
                        TableCell.Paddings.Horizontal = 3
                        TableCell.Alignment.Vertical = 5
                        TableCell = TableRow.AddCell
                        TableCell.Width = New RelativeWidth(10)
                        TableCell.Borders.Right = New Border(Pens.Black)
                        TableCell.Paddings.Vertical = 3
                        TableCell.Paddings.Horizontal = 3
                        TableCell.Alignment.Vertical = 5
                        TableCell = TableRow.AddCell
                        TableCell.Width = New RelativeWidth(5)
                        TableCell.Borders.Right = New Border(Pens.Black)
                        TableCell.Paddings.Vertical = 3
                        TableCell.Paddings.Horizontal = 3
                        TableCell.Alignment.Vertical = 5

                    End If

                End If

                ' The description stays empty for row types that neither Case covers, and then
                ' only the product code is printed.
                Dim DescrizioneProdotto As String = ""
                Select Case RigaFattura.TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
                        ' For product lines, the description comes from the product's per-language
                        ' descriptions, not from the invoice line.
                        Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = oFunzioniProdotti.PrelevaProdotto(DBData, RigaFattura.Prodotto, True, True)
                        If (Prodotto.DescrizioniInLingua IsNot Nothing) Then
                            For Each DescrizioneProdottoInLingua As PWKernel.FunzioniProdotti.DescrizioneProdotto In Prodotto.DescrizioniInLingua
                                ' The first entry whose language matches the login language,
                                ' ignoring case, and whose type is BREVE or NORMALE wins. The loop
                                ' exits there, so later matching entries are ignored.
                                If (DescrizioneProdottoInLingua.Lingua.ToLower = Login.Lingua.ToLower) Then
                                    If (DescrizioneProdottoInLingua.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.BREVE OrElse DescrizioneProdottoInLingua.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.NORMALE) Then
                                        DescrizioneProdotto = DescrizioneProdottoInLingua.Valore
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    ' Row types 2 through 5 use the description stored on the invoice line itself.
                    Case 2 To 5
                        DescrizioneProdotto = RigaFattura.DescrizioneProdotto
                End Select

                ' Every invoice line gets exactly one main row, whatever its type, made of the
                ' seven standard cells.
                TableRow = Table.AddRow
                TableCell = TableRow.AddCell
                TableCell.Width = New RelativeWidth(50)
                TableCell.Borders.Right = New Border(Pens.Black)
                TableCell.Borders.Left = New Border(Pens.Black)
                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Alignment.Vertical = 5
                Text = TableCell.AddText
                Text.Alignment.Horizontal = 0
                Text.Style = StandardStyle
                ' The code and the description are joined with a space. If no description was
                ' found, the cell shows the code followed by a trailing space.
                Text.AddContent(RigaFattura.Prodotto & " " & DescrizioneProdotto)

                TableCell = TableRow.AddCell
                TableCell.Borders.Right = New Border(Pens.Black)
                TableCell.Width = New RelativeWidth(5)
                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Alignment.Vertical = 5
                Text = TableCell.AddText
                Text.Alignment.Horizontal = 1 'centrato
                Text.Style = StandardStyle
                ' The unit of measure is printed as stored, centred in the narrow second column.
                Text.AddContent(RigaFattura.UnitaMisura)


                TableCell = TableRow.AddCell
                TableCell.Borders.Right = New Border(Pens.Black)
                TableCell.Width = New RelativeWidth(10)
                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Alignment.Vertical = 5
                ' Quantity is printed only when it is positive and the row type is Descrizione, 1
                ' or ContoServizio. In every other case the cell is left with no text at all.
                If (RigaFattura.Quantita > 0) Then
                    Select Case RigaFattura.TipoRiga
                        Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrizione, 1, TelnoVan.TelnoVan.TipoRigaCicloAttivo.ContoServizio
                            Text = TableCell.AddText
                            Text.Alignment.Horizontal = 2 'destra
                            Text.Style = StandardStyle
                            ' The "N" format uses the current culture with two decimals and group
                            ' separators, so 1234.5 prints as 1,234.50 in an en-US culture.
                            Text.AddContent(RigaFattura.Quantita.ToString("N"))
                    End Select
                End If


                TableCell = TableRow.AddCell
                TableCell.Borders.Right = New Border(Pens.Black)
                TableCell.Width = New RelativeWidth(10)
                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Alignment.Vertical = 5
                Text = TableCell.AddText
                Text.Alignment.Horizontal = 2 'destra
                Text.Style = StandardStyle
                ' A zero price leaves the text block empty. A nonzero price prints with four
                ' decimals, so 12.5 becomes 12.5000 in an en-US culture.
                If (RigaFattura.Prezzo <> 0) Then
                    Text.AddContent(RigaFattura.Prezzo.ToString("N4"))
                End If

                TableCell = TableRow.AddCell
                TableCell.Borders.Right = New Border(Pens.Black)
                TableCell.Width = New RelativeWidth(10)
                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Alignment.Vertical = 5
                Text = TableCell.AddText
                Text.Alignment.Horizontal = 2 'destra
                Text.Style = StandardStyle
                ' Nonzero discounts are joined with commas and each gets a % sign. With Sconto1 =
                ' 10, Sconto2 = 0 and Sconto3 = 5, the result is 10.00%,5.00% in an en-US culture.
                ' With no discounts the cell is empty.
                Dim StrSconto As String = ""
                If RigaFattura.Sconto1 <> 0 Then
                    StrSconto = StrSconto & RigaFattura.Sconto1.ToString("N") & "%"
                End If
                If (RigaFattura.Sconto2 <> 0) Then
                    StrSconto = StrSconto & If(StrSconto = "", "", ",") & RigaFattura.Sconto2.ToString("N") & "%"
                End If
                If (RigaFattura.Sconto3 <> 0) Then
                    StrSconto = StrSconto & If(StrSconto = "", "", ",") & RigaFattura.Sconto3.ToString("N") & "%"
                End If
                Text.AddContent(StrSconto)

                TableCell = TableRow.AddCell
                TableCell.Width = New RelativeWidth(10)
                TableCell.Borders.Right = New Border(Pens.Black)
                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Alignment.Vertical = 5
                Text = TableCell.AddText
                Text.Alignment.Horizontal = 2 'destra
                Text.Style = StandardStyle

                ' The amount cell stays empty for ContoServizio lines and for zero-price lines.
                ' The line total is still added to ElencoImponibili below in every case.
                If (RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.ContoServizio AndAlso RigaFattura.Prezzo <> 0) Then
                    If (RigaFattura.Omaggio) Then
                        ' Gift lines show the translated label, read directly from Language, in
                        ' place of an amount.
                        Text.AddContent(Language("omaggio"))
                    Else
                        ' The total is rounded to two decimals with Math.Round's default
                        ' midpoint-to-even rule and then formatted with "N".
                        Text.AddContent(Math.Round(RigaFattura.VaTot, 2).ToString("N"))
                    End If
                End If

                TableCell = TableRow.AddCell
                TableCell.Width = New RelativeWidth(5)
                TableCell.Borders.Right = New Border(Pens.Black)
                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Alignment.Vertical = 5
                Text = TableCell.AddText
                Text.Alignment.Horizontal = 2 'destra
                Text.Style = StandardStyle
                'Posso mettere eventuale dizione al posto del codice iva in questione, recuperandolo dal codice iva
                Dim DescrizioneIva As String = ""
                ' The description lookup runs only when the line has a non-blank VAT code. If(…,
                ' "") treats a Nothing code as blank.
                If ((If(RigaFattura.CodiceIva, "")).Trim <> "") Then
                    ' Looks up the code in an_assogiva by CODICE and takes its ESENZIONE column.
                    ' When that comes back blank or Nothing, the raw code is printed instead.
                    DescrizioneIva = CType(Utility.GetCodeValue(DBData, "an_assogiva", RigaFattura.CodiceIva, "CODICE", "ESENZIONE", True, Nothing, "", -1), String)
                End If
                If ((If(DescrizioneIva, "")).ToString.Trim <> "") Then
                    Text.AddContent(DescrizioneIva)
                Else
                    Text.AddContent(RigaFattura.CodiceIva)
                End If

                'Aggiorno ElencoImponibili per poter gestire poi quanto scritto in basso al documento
                If (ElencoImponibili.ContainsKey(RigaFattura.CodiceIva)) Then
                    ' The running total for this VAT code is updated with the line total rounded
                    ' to two decimals. Rows are rounded one by one before they are summed, so
                    ' 100.456 plus 50.004 gives 100.46 plus 50.00, which is 150.46.
                    Dim ImportoImponibile As Decimal = CType(ElencoImponibili.Item(RigaFattura.CodiceIva), Decimal)
                    ImportoImponibile += Math.Round(RigaFattura.VaTot, 2)
                    ElencoImponibili.Item(RigaFattura.CodiceIva) = ImportoImponibile
                Else
                    ' The first line with a given VAT code creates its entry, starting from that
                    ' line's rounded total. Gift and zero-price lines are included as well.
                    Dim ImportoImponibile As Decimal = 0
                    ImportoImponibile = Math.Round(RigaFattura.VaTot, 2)
                    ElencoImponibili.Add(RigaFattura.CodiceIva, ImportoImponibile)
                End If

                'Presento Esplosione : Distinta Base
                If (RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto) Then
                    ' Only product lines are handed to the distinta helper, and the table and line
                    ' are passed as they are. Its rows follow the main line row, before the detail
                    ' call below.
                    EvneLin_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(DBData, Table, RigaFattura)
                End If

                'Presento Riga di Dettaglio della Fatturazione
                EvneLin_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(Table, RigaFattura)

            Next

            'Righe Bianche e Note
            For Each Nota As PWKernel.FunzioniCommenti.Nota In ElencoNote
                ' Footer notes come from the same list read at the start and follow the same
                ' exact-match rules as the header notes, but with position FONDO.
                If ((Nota.CampiCodice("POSIZIONE") & "").Trim = "FONDO") Then
                    If ((Nota.CampiCodice("FATTURA") & "").Trim = "true") Then
                        TableRow = Table.AddRow
                        TableCell = TableRow.AddCell
                        TableCell.Width = New RelativeWidth(50)
                        TableCell.Borders.Left = New Border(Pens.Black)
                        TableCell.Borders.Right = New Border(Pens.Black)
                        TableCell.Paddings.Vertical = 3
                        TableCell.Paddings.Horizontal = 3
                        TableCell.Alignment.Vertical = 5
                        Text = TableCell.AddText
                        Text.Alignment.Horizontal = 0
                        Text.Style = StandardStyle
                        Text.AddContent(Nota.Nota)

                        ' These empty, bordered cells keep the seven-column grid intact under the
                        ' note text.
                        TableCell = TableRow.AddCell
                        TableCell.Paddings.Vertical = 3
                        TableCell.Borders.Right = New Border(Pens.Black)
                        TableCell.Width = New RelativeWidth(5)
                        TableCell = TableRow.AddCell
                        TableCell.Paddings.Vertical = 3
                        TableCell.Borders.Right = New Border(Pens.Black)
                        TableCell.Width = New RelativeWidth(10)
                        TableCell = TableRow.AddCell
                        TableCell.Paddings.Vertical = 3
                        TableCell.Borders.Right = New Border(Pens.Black)
                        TableCell.Width = New RelativeWidth(10)
                        TableCell = TableRow.AddCell
                        TableCell.Paddings.Vertical = 3
                        TableCell.Borders.Right = New Border(Pens.Black)
                        TableCell.Width = New RelativeWidth(10)
                        TableCell = TableRow.AddCell
                        TableCell.Borders.Right = New Border(Pens.Black)
                        TableCell.Paddings.Vertical = 3
                        TableCell.Width = New RelativeWidth(10)
                        TableCell = TableRow.AddCell
                        TableCell.Borders.Right = New Border(Pens.Black)
                        TableCell.Paddings.Vertical = 3
                        TableCell.Width = New RelativeWidth(5)


                    End If
                End If
            Next

            'Acconto 
            Dim Query As String
            ' Selects every advance-payment record linked to this invoice key. The number of rows
            ' returned decides how many payment rows follow.
            Query = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = " & TestataFattura.Chiave

            ' The command and adapter are disposed right after Fill, because the DataTable keeps
            ' its own copy of the rows and needs no open reader.
            Dim CommandSql As New Data.Odbc.OdbcCommand(Query, DBData)
            Dim DataAdapterDataTableSql As New Data.Odbc.OdbcDataAdapter(CommandSql)
            Dim DataTableSql As New DataTable
            DataAdapterDataTableSql.Fill(DataTableSql)
            DataAdapterDataTableSql.Dispose()
            CommandSql.Dispose()

            ' Rows are walked with a plain enumerator, so Current is read as an untyped row and
            ' its columns are indexed by name.
            Dim EnumeratorRowDataTableSql As IEnumerator = DataTableSql.Rows.GetEnumerator()

            ' Each advance-payment record becomes one row with its text in the wide first cell. No
            ' payment rows appear when the query returns none.
            While EnumeratorRowDataTableSql.MoveNext()
                'NOTA: colonna ACCONTO 
                TableRow = Table.AddRow
                TableCell = TableRow.AddCell
                TableCell.Width = New RelativeWidth(50)
                TableCell.Borders.Left = New Border(Pens.Black)
                TableCell.Borders.Right = New Border(Pens.Black)
                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Alignment.Vertical = 5
                Text = TableCell.AddText
                Text.Alignment.Horizontal = 0
                Text.Style = StandardStyle
                ' DATA must be a yyyyMMdd string and VALORE must parse as a decimal in the current
                ' culture; otherwise an exception goes to the outer Catch. The amount is printed
                ' with "N" after the formatted date.
                Text.AddContent("Già pagato con acconto in data " & Date.ParseExact(CType(EnumeratorRowDataTableSql.Current("DATA"), String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(CType(EnumeratorRowDataTableSql.Current("VALORE"), String)).ToString("N"))

                ' Six empty bordered cells complete the row to the standard seven columns.
                TableCell = TableRow.AddCell
                TableCell.Paddings.Vertical = 3
                TableCell.Borders.Right = New Border(Pens.Black)
                TableCell.Width = New RelativeWidth(5)
                TableCell = TableRow.AddCell
                TableCell.Paddings.Vertical = 3
                TableCell.Borders.Right = New Border(Pens.Black)
                TableCell.Width = New RelativeWidth(10)
                TableCell = TableRow.AddCell
                TableCell.Paddings.Vertical = 3
                TableCell.Borders.Right = New Border(Pens.Black)
                TableCell.Width = New RelativeWidth(10)
                TableCell = TableRow.AddCell
                TableCell.Paddings.Vertical = 3
                TableCell.Borders.Right = New Border(Pens.Black)
                TableCell.Width = New RelativeWidth(10)
                TableCell = TableRow.AddCell
                TableCell.Borders.Right = New Border(Pens.Black)
                TableCell.Paddings.Vertical = 3
                TableCell.Width = New RelativeWidth(10)
                TableCell = TableRow.AddCell
                TableCell.Borders.Right = New Border(Pens.Black)
                TableCell.Paddings.Vertical = 3
                TableCell.Width = New RelativeWidth(5)

            End While


        Catch ex As Exception
            ' Any failure is logged and passed on, so no partly built table or partial VAT totals
            ' are printed.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Adds one text row for each note on RigaFattura that is flagged for the invoice, in list
    ''' order. Each row uses the same seven-column layout as the main method, so it sits cleanly
    ''' inside the same table.
    ''' </summary>
    Private Sub Pelsavia_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef Table As Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try
            ' The style is built here and not shared with the caller, but it is the same Arial 8
            ' black style, so the note rows match the line rows.
            Dim StandardStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            'Note di Riga
            For Each Nota As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote
                ' Unlike the header and footer notes, RIPORTASUFATTURA is lowercased before the
                ' compare, so True and TRUE also match. Prefixing "0" turns a missing TIPONOTA
                ' into "0" and a value like "3" into "03", which still compares as 3 against the
                ' excluded TipoNota member.
                If ((Nota.CampiCodice("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true") AndAlso
                    (("0" & Nota.CampiCodice("TIPONOTA")).Trim <> PWKernel.FunzioniCommenti.TipoNota.Istruzioni_Impegni_Graziella) Then
                    ' Row, cell and text variables are local to each loop pass, so nothing carries
                    ' over from one note to the next.
                    Dim TableRow As Table.IRow = Table.AddRow
                    Dim TableCell As Table.ICell = TableRow.AddCell
                    TableCell.Width = New RelativeWidth(50)
                    TableCell.Borders.Left = New Border(Pens.Black)
                    TableCell.Borders.Right = New Border(Pens.Black)
                    TableCell.Paddings.Vertical = 3
                    TableCell.Paddings.Horizontal = 3
                    TableCell.Alignment.Vertical = 5
                    Dim Text As Siberix.Report.Text.IText = TableCell.AddText
                    Text.Alignment.Horizontal = 0
                    Text.Style = StandardStyle
                    ' Note text is added as rich content, unlike the header and footer notes,
                    ' which go through AddContent.
                    Text.AddRichContent(Nota.Nota)

                    ' The note text takes only the first cell. The rest of the row is empty
                    ' bordered cells with the standard widths.
                    TableCell = TableRow.AddCell
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Border(Pens.Black)
                    TableCell.Width = New RelativeWidth(5)
                    TableCell = TableRow.AddCell
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Border(Pens.Black)
                    TableCell.Width = New RelativeWidth(10)
                    TableCell = TableRow.AddCell
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Border(Pens.Black)
                    TableCell.Width = New RelativeWidth(10)
                    TableCell = TableRow.AddCell
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Border(Pens.Black)
                    TableCell.Width = New RelativeWidth(10)
                    TableCell = TableRow.AddCell
                    TableCell.Borders.Right = New Border(Pens.Black)
                    TableCell.Paddings.Vertical = 3
                    TableCell.Width = New RelativeWidth(10)
                    TableCell = TableRow.AddCell
                    TableCell.Borders.Right = New Border(Pens.Black)
                    TableCell.Paddings.Vertical = 3
                    TableCell.Width = New RelativeWidth(5)
                End If
            Next

        Catch ex As Exception
            ' A failure here is logged but not rethrown, so the caller goes on, with the table
            ' keeping whatever note rows were added before the error.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
