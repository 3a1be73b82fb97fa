' Builds the closing block of a pro forma invoice PDF and a blank spacer row for the main table.
' PDF_Body_Dati_TabellaFooter_TotaleOrdine adds a one-column bordered table to the given
' container. It holds a payment note, the net total, one VAT line per entry of ElencoIva, and the
' grand total including that VAT. A nested signature grid follows, with preparer, date, company
' name and approval. PDF_Body_Dati_RigaVuota appends one row of empty bordered cells to an
' existing table. Both methods use the class members Language, Utility, Login and
' NumeroDecimaliTotali, and both log exceptions instead of rethrowing them.
#Region "Imports"
Imports System.Web
Imports Siberix.Report
Imports Siberix.Report.Text
Imports Siberix.Report.Table
Imports Siberix.Graphics
Imports Microsoft.VisualBasic

Imports PWKernel.FunzioniPegasoWeb.Documenti
#End Region
Partial Public Class Velvoro_FatturaProForma

#Region "PDF_Body"

    'ATTENZIONE E' IDENTICA ALLA FUNZIONE IN FATTPROFORMACLI DA CAMBIARE INSIEME
    Private Sub PDF_Body_Dati_TabellaFooter_TotaleOrdine(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                                        ByVal Container As Siberix.Report.IContainer, _
                                                        ByVal ObjFatPro As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, _
                                                        ByRef ElencoIva As Hashtable, _
                                                        ByVal IntestazioneAzienda As PWKernel.FunzioniPegasoWeb.IntestazioneAzienda)
        ' Any exception is logged, not propagated, so rows already added to Container stay there
        ' and a failure part way through leaves a shortened footer in the PDF.
        Try

            ' Only some of these styles are applied below. The bold 10pt style marks the grand
            ' total and the company name, the plain 10pt style the net and VAT lines, and the 8pt
            ' style the labels and signature fields.
            Dim Style_Totale_NomeCampos As Style = New Text.Style(New Font("Arial", 10, FontStyle.Bold), Brushes.Black)
            Dim Style_Totale_Italic_Bold As Style = New Text.Style(New Font("Arial", 10, FontStyle.Italic), Brushes.Black)
            Dim Style_Totale_NomeCampi_SenzaBordo As Style = New Text.Style(New Font("Arial", 10), Brushes.Black)
            Dim StylePreview_Italic As Style = New Text.Style(New Font("Arial", 8), Brushes.Black)
            Dim StylePreview_Bold As Style = New Text.Style(New Font("Arial", 8, FontStyle.Bold), Brushes.Black)
            Dim StylePreview_BoldItalic As Style = New Text.Style(New Font("Arial", 8, FontStyle.Italic), Brushes.Black)
            Dim StylePreview_Normal As Style = New Text.Style(New Font("Arial", 7), Brushes.Black)
            Dim StylePreview_Normal_Small As Style = New Text.Style(New Font("Arial", 6), Brushes.Black)
            Dim StylePreview_Bold_Small As Style = New Text.Style(New Font("Arial", 6), Brushes.Black)

            ' Loads the invoice rows by the invoice key, with notes returned as strings.
            Dim RecordSetRighe As ArrayList = FunzioniFattureProforma.RecuperaRigheFatturaProforma(DBData, _
                                                             ObjFatPro.Chiave, _
                                                             "", _
                                                             True, _
                                                             PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Stringa, _
                                                             "")


            ' Each row of this table has a single full-width cell. The borders are set row by row
            ' so the rows draw one box together: the first row has left, top and right borders,
            ' the middle rows left and right, and the grand total row left, bottom and right.
            Dim TableTotaliEPiede As Siberix.Report.Table.ITable = Container.AddTable



            TableTotaliEPiede.Spacings.Right = 20
            TableTotaliEPiede.Spacings.Left = 20
#Region "Footer"

            Dim Row As Table.IRow

            Dim Cell As Table.ICell
            Dim Text As Text.IText

            Row = TableTotaliEPiede.AddRow
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(100)
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Top = New Border(Pens.Black)
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 5
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            Text.Style = StylePreview_Italic
            ' For payment mode "AN" the localized text under report_customporpose is printed. If
            ' the key is missing, the key itself is printed. Any other mode gets a single space so
            ' the row keeps its height.
            If ObjFatPro.ModalitaPagamento = "AN" Then
                If Language.ContainsKey("report_customporpose") Then
                    Text.AddContent(Language.Item("report_customporpose"))
                Else
                    Text.AddContent("report_customporpose")
                End If
            Else
                Text.AddContent(" ")
            End If

            ' The net total row appears only when Totale converts to a nonzero decimal. The "N"
            ' format with NumeroDecimaliTotali decimals adds group separators from the current
            ' culture: with 2 decimals and Totale "1234.5", an en-US culture shows "1,234.50".
            If Convert.ToDecimal(ObjFatPro.Totale) <> 0 Then

                Row = TableTotaliEPiede.AddRow
                Cell = Row.AddCell
                Cell.Borders.Left = New Border(Pens.Black)
                Cell.Borders.Right = New Border(Pens.Black)
                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Far
                Text.Style = Style_Totale_NomeCampi_SenzaBordo
                Text.AddContent("Total Net: ")

                Text.AddContent(" " & System.Double.Parse(ObjFatPro.Totale).ToString("N" & NumeroDecimaliTotali))

            End If


            ' Sum of the rounded VAT amounts of every printed rate, added to the net total in the
            ' grand total row.
            Dim TotaleIva As Decimal = 0
            'iva 

            If IsNothing(ElencoIva) = False Then

                ' Keys of ElencoIva are VAT codes matched against CODICE in an_assogiva, and
                ' values are the taxable amounts for each code. Hashtable enumeration follows no
                ' insertion order, so the VAT lines may appear in any order.
                Dim Ite As IDictionaryEnumerator = ElencoIva.GetEnumerator

                While (Ite.MoveNext())


                    ' Current is read late-bound as a DictionaryEntry. Only entries with a
                    ' positive taxable amount get a row and count toward TotaleIva; zero or
                    ' negative amounts are skipped entirely.
                    If Ite.Current.value > 0 Then

                        Row = TableTotaliEPiede.AddRow
                        Cell = Row.AddCell
                        Cell.Borders.Left = New Border(Pens.Black)
                        Cell.Borders.Right = New Border(Pens.Black)
                        Text = Cell.AddText
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Far
                        Text.Style = Style_Totale_NomeCampi_SenzaBordo


                        ' The description is the DESCRIZIONE of the an_assogiva record whose
                        ' CODICE equals the key, giving a label such as "Total <code> -
                        ' <description> : ".
                        Dim TEsto As String = Me.Utility.GetCodeValue(DBData, "an_assogiva", Ite.Current.key, "CODICE", "DESCRIZIONE")

                        Text.AddContent("Total " & Ite.Current.key.ToString & " - " & TEsto & " : ")

                        Dim Imponibile As Decimal = Ite.Current.value

                        ' ALIQUOTA is taken as a percentage rate for the same code.
                        Dim iva As Decimal = Me.Utility.GetCodeValue(DBData, "an_assogiva", Ite.Current.key, "CODICE", "ALIQUOTA", True)

                        ' VAT is always rounded to 2 decimals, whatever NumeroDecimaliTotali is.
                        ' Example: taxable 333.33 at 22 gives 3.3333 * 22 = 73.3326, which becomes
                        ' 73.33. A midpoint such as 0.125 becomes 0.13, because AwayFromZero
                        ' rounds halves up in magnitude.
                        Dim ValoreIva As Decimal = Math.Round((Imponibile / 100) * iva, 2, MidpointRounding.AwayFromZero)
                        TotaleIva += ValoreIva
                        ' Only the VAT amount is printed; the taxable base is not shown on the
                        ' line.
                        Text.AddContent(" " & System.Double.Parse(ValoreIva).ToString("N" & NumeroDecimaliTotali))


                    End If

                End While

            End If


            ' The grand total row closes the box with a bottom border and uses the bold style.
            Row = TableTotaliEPiede.AddRow
            Cell = Row.AddCell
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)
            Cell.Borders.Right = New Border(Pens.Black)
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Text.Style = Style_Totale_NomeCampos

            Text.AddContent("Total: ")

            ' Currency code, then net plus VAT. Example: Totale 1000, TotaleIva 220, Valuta "EUR"
            ' and 2 decimals give "EUR 1,220.00", with separators from the current culture.
            Text.AddContent(" " & ObjFatPro.Valuta & " " & System.Double.Parse(ObjFatPro.Totale + TotaleIva).ToString("N" & NumeroDecimaliTotali))

            'Sezione 
            Row = TableTotaliEPiede.AddRow
            ' The signature section sits inside this full-width cell as a nested table. In each of
            ' its label and value rows the cell widths are 26, 26, 18 and 30, which total 100.
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(100)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle


            Dim TableFirme As Siberix.Report.Table.ITable = Cell.AddTable

            Dim RowFirme As Siberix.Report.Table.IRow

            Dim CellFirme As Siberix.Report.Table.ICell
            Dim TextFirme As Siberix.Report.Text.IText

            ' The first nested row is a 5-unit-high spacer that separates the totals box from the
            ' signature grid.
            RowFirme = TableFirme.AddRow
            CellFirme = RowFirme.AddCell
            CellFirme.Height = New FixedHeight(5)
            CellFirme.Width = New RelativeWidth(100)

            TextFirme = CellFirme.AddText
            TextFirme.Alignment.Horizontal = Siberix.Report.Alignment.Near
            TextFirme.Style = StylePreview_Italic
            TextFirme.AddContent(" ")

#Region "Row1 PreparatoDa / Data / Firma / Approvato Da "

            ' Header row of labels (prepared by, date, signature, approved by). Each label is
            ' resolved from Language and falls back to printing its key. The first cell carries
            ' the outer left border and the last cell is fully boxed.
            RowFirme = TableFirme.AddRow
            CellFirme = RowFirme.AddCell
            CellFirme.Width = New RelativeWidth(26)
            CellFirme.Borders.Left = New Border(Pens.Black)
            CellFirme.Borders.Top = New Border(Pens.Black)
            CellFirme.Borders.Bottom = New Border(Pens.Black)
            CellFirme.Paddings.Vertical = 3
            CellFirme.Paddings.Horizontal = 3
            CellFirme.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextFirme = CellFirme.AddText
            TextFirme.Alignment.Horizontal = Siberix.Report.Alignment.Near
            TextFirme.Style = StylePreview_Italic
            If Language.ContainsKey("report_preparatoda") Then
                TextFirme.AddContent(Language.Item("report_preparatoda"))
            Else
                TextFirme.AddContent("report_preparatoda")
            End If


            CellFirme = RowFirme.AddCell
            CellFirme.Width = New RelativeWidth(26)
            CellFirme.Borders.Top = New Border(Pens.Black)
            CellFirme.Borders.Bottom = New Border(Pens.Black)
            CellFirme.Paddings.Vertical = 3
            CellFirme.Paddings.Horizontal = 3
            CellFirme.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextFirme = CellFirme.AddText
            TextFirme.Alignment.Horizontal = Siberix.Report.Alignment.Near
            TextFirme.Style = StylePreview_Italic
            If Language.ContainsKey("report_data") Then
                TextFirme.AddContent(Language.Item("report_data"))
            Else
                TextFirme.AddContent("report_data")
            End If

            CellFirme = RowFirme.AddCell
            CellFirme.Width = New RelativeWidth(18)
            CellFirme.Borders.Top = New Border(Pens.Black)
            CellFirme.Borders.Bottom = New Border(Pens.Black)
            CellFirme.Paddings.Vertical = 3
            CellFirme.Paddings.Horizontal = 3
            CellFirme.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextFirme = CellFirme.AddText
            TextFirme.Alignment.Horizontal = Siberix.Report.Alignment.Near
            TextFirme.Style = StylePreview_Italic
            If Language.ContainsKey("report_firma") Then
                TextFirme.AddContent(Language.Item("report_firma"))
            Else
                TextFirme.AddContent("report_firma")
            End If

            CellFirme = RowFirme.AddCell
            CellFirme.Width = New RelativeWidth(30)
            CellFirme.Borders.Left = New Border(Pens.Black)
            CellFirme.Borders.Top = New Border(Pens.Black)
            CellFirme.Borders.Right = New Border(Pens.Black)
            CellFirme.Borders.Bottom = New Border(Pens.Black)
            CellFirme.Paddings.Vertical = 3
            CellFirme.Paddings.Horizontal = 3
            CellFirme.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextFirme = CellFirme.AddText
            TextFirme.Alignment.Horizontal = Siberix.Report.Alignment.Near
            TextFirme.Style = StylePreview_Italic
            If Language.ContainsKey("report_approvatoda") Then
                TextFirme.AddContent(Language.Item("report_approvatoda"))
            Else
                TextFirme.AddContent("report_approvatoda")
            End If


#End Region
#Region "Row2 Riga nome / cognome / Data / Riga Codice Prodotto "

            ' The value row sits under the labels, in the same cell widths so the columns line up
            ' with the header row.
            RowFirme = TableFirme.AddRow

            CellFirme = RowFirme.AddCell
            CellFirme.Width = New RelativeWidth(26)
            CellFirme.Borders.Left = New Border(Pens.Black)
            CellFirme.Borders.Bottom = New Border(Pens.Black)
            CellFirme.Paddings.Vertical = 3
            CellFirme.Paddings.Horizontal = 3
            CellFirme.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextFirme = CellFirme.AddText
            TextFirme.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextFirme.Style = StylePreview_Italic
            Dim Name As String = ""


            ' Appending "" turns Nothing into an empty string before Trim. The name lookup reads
            ' an_utenti through Login.DBString rather than the DBData connection, and returns
            ' first name and surname joined by a space.
            If (ObjFatPro.PreparatoUser & "").trim <> "" Then
                Name = Me.Utility.GetCodeValue(Login.DBString, "an_utenti", (ObjFatPro.PreparatoUser & "").trim, "CODICE", "CONCAT(NOME,' ',COGNOME)").ToString
            End If

            TextFirme.AddContent(Name)
            ' The three newline-plus-space lines make this cell taller. Because a row takes the
            ' height of its tallest cell, they give the whole row room for handwritten signatures.
            TextFirme.AddContent(Environment.NewLine & " ")
            TextFirme.AddContent(Environment.NewLine & " ")
            TextFirme.AddContent(Environment.NewLine & " ")

            CellFirme = RowFirme.AddCell
            CellFirme.Width = New RelativeWidth(26)
            CellFirme.Borders.Bottom = New Border(Pens.Black)
            CellFirme.Paddings.Vertical = 3
            CellFirme.Paddings.Horizontal = 3
            CellFirme.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextFirme = CellFirme.AddText
            TextFirme.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextFirme.Style = StylePreview_Italic
            ' PreparatoData is expected in yyyyMMdd form and is shown as dd/MM/yyyy. The "/" in
            ' the output format is replaced by the current culture's date separator. If IsDate
            ' accepts a string not in yyyyMMdd form, ParseExact throws and the outer Catch ends
            ' the footer there.
            If Me.Utility.IsDate((ObjFatPro.PreparatoData & "").trim) Then
                TextFirme.AddContent(System.DateTime.ParseExact(ObjFatPro.PreparatoData, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy"))
            Else
                TextFirme.AddContent("")
            End If

            ' The third cell shows the company name in bold under the signature label. It has top
            ' and bottom borders but no sides.
            CellFirme = RowFirme.AddCell
            CellFirme.Width = New RelativeWidth(18)
            CellFirme.Borders.Bottom = New Border(Pens.Black)
            CellFirme.Borders.Top = New Border(Pens.Black)
            CellFirme.Paddings.Vertical = 3
            CellFirme.Paddings.Horizontal = 3
            CellFirme.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextFirme = CellFirme.AddText
            TextFirme.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextFirme.Style = Style_Totale_NomeCampos

            TextFirme.AddContent(IntestazioneAzienda.RagioneSociale)
            ' A second text block in the italic style is added to the same cell without any
            ' content.
            TextFirme = CellFirme.AddText
            TextFirme.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextFirme.Style = StylePreview_Italic


            ' Boxed on all sides and left with a single space, as room for the approver's
            ' signature.
            CellFirme = RowFirme.AddCell
            CellFirme.Width = New RelativeWidth(30)
            CellFirme.Borders.Left = New Border(Pens.Black)
            CellFirme.Borders.Bottom = New Border(Pens.Black)
            CellFirme.Borders.Right = New Border(Pens.Black)
            CellFirme.Borders.Top = New Border(Pens.Black)


            CellFirme.Paddings.Vertical = 3
            CellFirme.Paddings.Horizontal = 3
            CellFirme.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextFirme = CellFirme.AddText
            TextFirme.Alignment.Horizontal = Siberix.Report.Alignment.Near
            TextFirme.Style = StylePreview_Italic
            TextFirme.AddContent(" ")



#End Region

#End Region

        Catch ex As Exception
            ' The error is recorded together with the current user from Login.
            Me.Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Adds one empty row to TablePrincipale. Its cells have only vertical borders, so they
    ''' continue the table's column lines with no horizontal rule. The relative widths, in order,
    ''' are 4, 20, 31, 4, 8, 8, 11, 11 and 5, and each cell holds a single space so the row keeps a
    ''' text height.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigaVuota(ByVal TablePrincipale As Siberix.Report.Table.ITable)
        ' Failures are logged and swallowed, so a partly built row may remain in the table.
        Try


            Dim RowRigaNote As Siberix.Report.Table.IRow
            RowRigaNote = TablePrincipale.AddRow

            Dim CellRigaNoteDescrizione As Siberix.Report.Table.ICell
            Dim TextDescrizioneilVostroOrdine As Siberix.Report.Text.IText

            ' 8pt Arial, the font size of the blank content that sets the row height.
            Dim StylePreview_Normal As Text.Style = New Text.Style(New Font("Arial", 8), Brushes.Black)

            CellRigaNoteDescrizione = RowRigaNote.AddCell
            CellRigaNoteDescrizione.Width = New RelativeWidth(4)
            CellRigaNoteDescrizione.Borders.Left = New Border(Pens.Black)
            TextDescrizioneilVostroOrdine = CellRigaNoteDescrizione.AddText
            TextDescrizioneilVostroOrdine.Style = StylePreview_Normal
            TextDescrizioneilVostroOrdine.Alignment.Horizontal = Siberix.Report.Alignment.Near
            TextDescrizioneilVostroOrdine.AddContent(" ")


            CellRigaNoteDescrizione = RowRigaNote.AddCell
            CellRigaNoteDescrizione.Width = New RelativeWidth(20)
            CellRigaNoteDescrizione.Borders.Left = New Border(Pens.Black)
            TextDescrizioneilVostroOrdine = CellRigaNoteDescrizione.AddText
            TextDescrizioneilVostroOrdine.Style = StylePreview_Normal
            TextDescrizioneilVostroOrdine.Alignment.Horizontal = Siberix.Report.Alignment.Near
            TextDescrizioneilVostroOrdine.AddContent(" ")


            CellRigaNoteDescrizione = RowRigaNote.AddCell
            CellRigaNoteDescrizione.Width = New RelativeWidth(31) 'era 45
            CellRigaNoteDescrizione.Borders.Left = New Border(Pens.Black)
            TextDescrizioneilVostroOrdine = CellRigaNoteDescrizione.AddText
            TextDescrizioneilVostroOrdine.Style = StylePreview_Normal
            TextDescrizioneilVostroOrdine.Alignment.Horizontal = Siberix.Report.Alignment.Near
            TextDescrizioneilVostroOrdine.AddContent(" ")


            CellRigaNoteDescrizione = RowRigaNote.AddCell
            CellRigaNoteDescrizione.Borders.Left = New Border(Pens.Black)
            CellRigaNoteDescrizione.Width = New RelativeWidth(4)
            CellRigaNoteDescrizione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextDescrizioneilVostroOrdine = CellRigaNoteDescrizione.AddText
            TextDescrizioneilVostroOrdine.Style = StylePreview_Normal
            TextDescrizioneilVostroOrdine.Alignment.Horizontal = Siberix.Report.Alignment.Near
            TextDescrizioneilVostroOrdine.AddContent(" ")

            CellRigaNoteDescrizione = RowRigaNote.AddCell
            CellRigaNoteDescrizione.Borders.Left = New Border(Pens.Black)
            CellRigaNoteDescrizione.Width = New RelativeWidth(8)
            CellRigaNoteDescrizione.Alignment.Horizontal = Siberix.Report.Alignment.Near
            TextDescrizioneilVostroOrdine = CellRigaNoteDescrizione.AddText
            TextDescrizioneilVostroOrdine.Style = StylePreview_Normal
            TextDescrizioneilVostroOrdine.Alignment.Horizontal = Siberix.Report.Alignment.Near
            TextDescrizioneilVostroOrdine.AddContent(" ")

            CellRigaNoteDescrizione = RowRigaNote.AddCell
            CellRigaNoteDescrizione.Borders.Left = New Border(Pens.Black)
            CellRigaNoteDescrizione.Width = New RelativeWidth(8)
            CellRigaNoteDescrizione.Alignment.Horizontal = Siberix.Report.Alignment.Near
            TextDescrizioneilVostroOrdine = CellRigaNoteDescrizione.AddText
            TextDescrizioneilVostroOrdine.Style = StylePreview_Normal
            TextDescrizioneilVostroOrdine.Alignment.Horizontal = Siberix.Report.Alignment.Near
            TextDescrizioneilVostroOrdine.AddContent(" ")

            CellRigaNoteDescrizione = RowRigaNote.AddCell
            CellRigaNoteDescrizione.Borders.Left = New Border(Pens.Black)
            CellRigaNoteDescrizione.Width = New RelativeWidth(11)
            CellRigaNoteDescrizione.Alignment.Horizontal = Siberix.Report.Alignment.Near
            TextDescrizioneilVostroOrdine = CellRigaNoteDescrizione.AddText
            TextDescrizioneilVostroOrdine.Alignment.Horizontal = Siberix.Report.Alignment.Near
            TextDescrizioneilVostroOrdine.AddContent(" ")

            CellRigaNoteDescrizione = RowRigaNote.AddCell
            CellRigaNoteDescrizione.Borders.Left = New Border(Pens.Black)
            CellRigaNoteDescrizione.Width = New RelativeWidth(11)
            CellRigaNoteDescrizione.Alignment.Horizontal = Siberix.Report.Alignment.Near
            TextDescrizioneilVostroOrdine = CellRigaNoteDescrizione.AddText
            TextDescrizioneilVostroOrdine.Style = StylePreview_Normal
            TextDescrizioneilVostroOrdine.Alignment.Horizontal = Siberix.Report.Alignment.Near
            TextDescrizioneilVostroOrdine.AddContent(" ")


            ' The last column is the only one with a right border, which closes the grid on the
            ' right edge.
            CellRigaNoteDescrizione = RowRigaNote.AddCell
            CellRigaNoteDescrizione.Borders.Right = New Border(Pens.Black)
            CellRigaNoteDescrizione.Borders.Left = New Border(Pens.Black)
            CellRigaNoteDescrizione.Width = New RelativeWidth(5)
            CellRigaNoteDescrizione.Alignment.Horizontal = Siberix.Report.Alignment.Near
            TextDescrizioneilVostroOrdine = CellRigaNoteDescrizione.AddText
            TextDescrizioneilVostroOrdine.Style = StylePreview_Normal
            TextDescrizioneilVostroOrdine.Alignment.Horizontal = Siberix.Report.Alignment.Near
            TextDescrizioneilVostroOrdine.AddContent(" ")

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub


#End Region

End Class
