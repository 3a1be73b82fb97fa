' Builds parts of an invoice PDF on Siberix report tables: extra rows under an invoice line for
' its printable notes and its bill-of-materials components, a divider block, and a footer with the
' company bank details. The line-level builders add rows of seven cells with relative widths 50,
' 5, 10, 10, 10, 10 and 5, which sum to 100. Only the first cell, and for components also the next
' two, carry text; the rest only draw right borders so the column lines run on unbroken. The
' divider reuses the footer builder with an empty invoice header, and the footer builder calls the
' totals builder before adding its own rows. Every method catches any exception and passes it to
' Utility.LogRecord with the current user, so rows added before the failure stay in the table.
Imports PWKernel
Imports Siberix.Graphics
Imports Siberix.Report
Imports Siberix.Report.Table
Imports Siberix.Report.Text

Partial Public Class StampaFattura

    ''' <summary>
    ''' Adds one row per note of the invoice line that is flagged for printing and is not of the
    ''' internal type; notes that fail either test add nothing, and an empty ListaNote adds no rows.
    ''' </summary>
    Private Sub Dallevan_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef Table As ITable, ByVal RigaFattura As FunzioniFattureVendita.RigaFattura)
        Try
            ' One style object is built before the loop and shared by every note row.
            Dim NoteStyle As New Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)
            For Each NotaElem As FunzioniCommenti.Nota In RigaFattura.ListaNote
                ' Concatenating "" turns a missing RIPORTASUFATTURA into an empty string before
                ' Trim and ToLower, so only a value reading "true" in any case passes. The "0"
                ' prefix makes a missing TIPONOTA read as "0" and leaves a number's value
                ' unchanged, e.g. "3" becomes "03".
                If (NotaElem.CampiCodice("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" AndAlso ("0" & NotaElem.CampiCodice("TIPONOTA")).Trim <> FunzioniCommenti.TipoNota.Interna Then

                    Dim NewRow As IRow = Table.AddRow()

                    Dim NewCell As ICell = NewRow.AddCell
                    ' The 50-unit first cell has both left and right borders and holds the text;
                    ' the six cells after it must keep the same widths as the other line rows or
                    ' the columns misalign.
                    NewCell.Width = New RelativeWidth(50)
                    NewCell.Borders.Left = New Border(Pens.Black)
                    NewCell.Borders.Right = New Border(Pens.Black)
                    NewCell.Paddings.Vertical = 3
                    NewCell.Paddings.Horizontal = 3
                    NewCell.Alignment.Vertical = Alignment.Bottom

                    Dim NewText As IText = NewCell.AddText
                    NewText.Alignment.Horizontal = Alignment.Left
                    NewText.Style = NoteStyle
                    ' The note text goes in as rich content, not plain content as in the component
                    ' rows.
                    NewText.AddRichContent(NotaElem.Nota)

                    NewCell = NewRow.AddCell
                    NewCell.Paddings.Vertical = 3
                    NewCell.Borders.Right = New Border(Pens.Black)
                    NewCell.Width = New RelativeWidth(5)

                    NewCell = NewRow.AddCell
                    NewCell.Paddings.Vertical = 3
                    NewCell.Borders.Right = New Border(Pens.Black)
                    NewCell.Width = New RelativeWidth(10)

                    NewCell = NewRow.AddCell
                    NewCell.Paddings.Vertical = 3
                    NewCell.Borders.Right = New Border(Pens.Black)
                    NewCell.Width = New RelativeWidth(10)

                    NewCell = NewRow.AddCell
                    NewCell.Paddings.Vertical = 3
                    NewCell.Borders.Right = New Border(Pens.Black)
                    NewCell.Width = New RelativeWidth(10)

                    NewCell = NewRow.AddCell
                    NewCell.Borders.Right = New Border(Pens.Black)
                    NewCell.Paddings.Vertical = 3
                    NewCell.Width = New RelativeWidth(10)

                    NewCell = NewRow.AddCell
                    NewCell.Borders.Right = New Border(Pens.Black)
                    NewCell.Paddings.Vertical = 3
                    NewCell.Width = New RelativeWidth(5)

                End If
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Prints the components of an invoice line: it reads dt_fatven_rows_dis for the line's key,
    ''' adds a heading row, then one row per component with code and description, unit of measure
    ''' and quantity.
    ''' </summary>
    Private Sub Dallevan_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As ITable, ByVal RigaFattura As FunzioniFattureVendita.RigaFattura)
        Try
            Dim ElementoStyle As New Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)

            Dim Prodotti As New FunzioniProdotti(Login)
            '*******************************
            'Cerco gli elementi della distinta
            '*******************************
            Dim Sql As String = "SELECT * FROM dt_fatven_rows_dis WHERE CHIAVERIGA=?"
            ' The ODBC "?" placeholder is positional, so the single parameter added below fills it
            ' whatever its name.
            Dim AdapterArticoli As New System.Data.Odbc.OdbcDataAdapter(Sql, DBData)
            AdapterArticoli.SelectCommand.Parameters.AddWithValue("CHIAVERIGA", CStr(RigaFattura.Chiave))
            Dim DatasetArticoli As New DataTable
            AdapterArticoli.Fill(DatasetArticoli)
            ' The heading row appears only when at least one component exists; with none, the loop
            ' below also runs zero times and the line gets no extra rows.
            If DatasetArticoli.Rows.Count > 0 Then
                'Intestazioni
                Dim NewRow As IRow = Table.AddRow()

                Dim NewCell As ICell = NewRow.AddCell
                NewCell.Width = New RelativeWidth(50)
                NewCell.Borders.Left = New Border(Pens.Black)
                NewCell.Borders.Right = New Border(Pens.Black)
                NewCell.Paddings.Vertical = 3
                NewCell.Paddings.Horizontal = 3
                NewCell.Alignment.Vertical = Alignment.Bottom

                Dim NewText As IText = NewCell.AddText
                NewText.Alignment.Horizontal = Alignment.Left
                NewText.Style = ElementoStyle
                NewText.AddContent(Language("compostoda"))

                NewCell = NewRow.AddCell
                NewCell.Paddings.Vertical = 3
                NewCell.Borders.Right = New Border(Pens.Black)
                NewCell.Width = New RelativeWidth(5)

                NewCell = NewRow.AddCell
                NewCell.Paddings.Vertical = 3
                NewCell.Borders.Right = New Border(Pens.Black)
                NewCell.Width = New RelativeWidth(10)

                NewCell = NewRow.AddCell
                NewCell.Paddings.Vertical = 3
                NewCell.Borders.Right = New Border(Pens.Black)
                NewCell.Width = New RelativeWidth(10)

                NewCell = NewRow.AddCell
                NewCell.Paddings.Vertical = 3
                NewCell.Borders.Right = New Border(Pens.Black)
                NewCell.Width = New RelativeWidth(10)

                NewCell = NewRow.AddCell
                NewCell.Borders.Right = New Border(Pens.Black)
                NewCell.Paddings.Vertical = 3
                NewCell.Width = New RelativeWidth(10)

                NewCell = NewRow.AddCell
                NewCell.Borders.Right = New Border(Pens.Black)
                NewCell.Paddings.Vertical = 3
                NewCell.Width = New RelativeWidth(5)

            End If


            For Each DettaglioArticolo As Object In DatasetArticoli.Rows
                Dim NotaDescrizione As String = ""
                ' The product record is read once per component row, giving the description list
                ' and unit of measure.
                Dim SchedaArticolo As FunzioniProdotti.Prodotto = Prodotti.PrelevaProdotto(DBData, CStr(DettaglioArticolo("PRODOTTO")), True, True)
                For Each DescrizioneElement As FunzioniProdotti.DescrizioneProdotto In SchedaArticolo.DescrizioniInLingua
                    ' The loop does not stop at the first match, so the last description in the
                    ' user's language of type FatturePreventivi or Default wins. If none match,
                    ' NotaDescrizione stays empty and the cell shows only the code followed by " -
                    ' ".
                    If DescrizioneElement.Lingua.ToLower = Login.Lingua.ToLower AndAlso (DescrizioneElement.TipoDescrizione = FunzioniProdotti.TipoDesc.FatturePreventivi OrElse DescrizioneElement.TipoDescrizione = FunzioniProdotti.TipoDesc.Default) Then
                        NotaDescrizione = DescrizioneElement.Valore
                    End If
                Next
                Dim NewRow As IRow = Table.AddRow()

                Dim NewCell As ICell = NewRow.AddCell
                NewCell.Width = New RelativeWidth(50)
                NewCell.Borders.Left = New Border(Pens.Black)
                NewCell.Borders.Right = New Border(Pens.Black)
                NewCell.Paddings.Vertical = 3
                NewCell.Paddings.Horizontal = 3
                NewCell.Alignment.Vertical = Alignment.Bottom

                Dim NewText As IText = NewCell.AddText
                NewText.Alignment.Horizontal = Alignment.Left
                NewText.Style = ElementoStyle
                NewText.AddContent(DettaglioArticolo("PRODOTTO").ToString & " - " & NotaDescrizione)

                NewCell = NewRow.AddCell
                NewCell.Paddings.Vertical = 3
                NewCell.Paddings.Horizontal = 3
                NewCell.Borders.Right = New Border(Pens.Black)
                NewCell.Width = New RelativeWidth(5)
                NewText = NewCell.AddText
                NewText.Alignment.Horizontal = Alignment.Right
                NewText.Style = ElementoStyle
                NewText.AddContent(SchedaArticolo.UnitaMisura)

                NewCell = NewRow.AddCell
                NewCell.Paddings.Vertical = 3
                NewCell.Paddings.Horizontal = 3
                NewCell.Borders.Right = New Border(Pens.Black)
                NewCell.Width = New RelativeWidth(10)
                NewText = NewCell.AddText
                NewText.Alignment.Horizontal = Alignment.Right
                NewText.Style = ElementoStyle
                ' The printed quantity is the component's coefficient times the invoice line
                ' quantity, e.g. coefficient 2.5 and quantity 4 give 10, shown as "10.00" by N2.
                ' The product is converted to a string and parsed back to Decimal.
                NewText.AddContent(Decimal.Parse(CStr(DettaglioArticolo("COEFFICIENTE") * RigaFattura.Quantita)).ToString("N2"))


                ' The remaining four cells are empty and only continue the column borders.
                NewCell = NewRow.AddCell
                NewCell.Paddings.Vertical = 3
                NewCell.Borders.Right = New Border(Pens.Black)
                NewCell.Width = New RelativeWidth(10)

                NewCell = NewRow.AddCell
                NewCell.Paddings.Vertical = 3
                NewCell.Borders.Right = New Border(Pens.Black)
                NewCell.Width = New RelativeWidth(10)

                NewCell = NewRow.AddCell
                NewCell.Borders.Right = New Border(Pens.Black)
                NewCell.Paddings.Vertical = 3
                NewCell.Width = New RelativeWidth(10)

                NewCell = NewRow.AddCell
                NewCell.Borders.Right = New Border(Pens.Black)
                NewCell.Paddings.Vertical = 3
                NewCell.Width = New RelativeWidth(5)
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the main table's divider, a fixed 80-unit-high inner block with one cell holding a
    ''' nested table with no spacing or padding. That nested table gets a top-bordered line with the
    ''' localized text under the continue-on-next-page key between dashes, then the full footer.
    ''' </summary>
    Private Sub Dallevan_GeneraDocumentoPDF_Divider(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef TablePrincipale As ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
        Try
            Dim FontFooterStyleBold As New Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)

            Dim Divider As IDivider = TablePrincipale.Divider
            Divider.Height = New FixedHeight(80)
            Divider.Inner = True

            Dim DividerCell As ICell = Divider.AddCell

            Dim Tabella As ITable = DividerCell.AddTable
            Tabella.Spacings.All = 0
            Tabella.Paddings.All = 0

            'Prima riga
            Dim EmptyRow As IRow = Tabella.AddRow()
            Dim EmptyCell As ICell = EmptyRow.AddCell
            EmptyCell.Borders.Top = New Border(Pens.Black)
            EmptyCell.Alignment.Vertical = Alignment.Bottom
            Dim FooterText As IText = EmptyCell.AddText
            FooterText.Style = FontFooterStyleBold
            FooterText.Alignment = TextAlignment.Center
            FooterText.AddContent("--------------- " & Language("dallevan_continuaallaprossimapagina") & " ---------------")

            ' The footer is given a fresh header with only Chiave set to -1 and no taxable
            ' amounts, in place of the real invoice header received here. Whatever TotaleFattura
            ' writes for it is what appears in the divider.
            Dim TestataFatturaVuota As New FunzioniFattureVendita.TestataFatturaVendita
            TestataFatturaVuota.Chiave = -1
            ' The footer rows are added to the nested divider table, not to TablePrincipale.
            Dallevan_GeneraDocumentoPDF_TabellaFooter(DBData, Tabella, TestataFatturaVuota, Nothing, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the footer: totals first, through TotaleFattura with the same arguments, then three
    ''' full-width rows for the bank caption, the bank line and a small spacer.
    ''' </summary>
    Private Sub Dallevan_GeneraDocumentoPDF_TabellaFooter(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
        Try
            Dim FontFooterStyleBold As New Style(New Siberix.Graphics.Font("Arial", 9, FontStyle.Bold), Brushes.Black)
            Dim FontFooterStyle As New Style(New Siberix.Graphics.Font("Arial", 9), Brushes.Black)
            Dallevan_GeneraDocumentoPDF_TabellaFooter_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)

            Dim BancaStyle As New Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)
            Dim SmallStyle As New Style(New Siberix.Graphics.Font("Arial", 5), Brushes.Black)

            ' This caption row has top, left and right borders and the next row has bottom, left
            ' and right borders. Together the two rows draw one framed box around the bank caption
            ' and bank details.
            Dim NewRow As IRow = Table.AddRow()
            Dim NewCell As ICell = NewRow.AddCell
            NewCell.Width = New RelativeWidth(100)
            NewCell.Borders.Top = New Border(Pens.Black)
            NewCell.Borders.Right = New Border(Pens.Black)
            NewCell.Borders.Left = New Border(Pens.Black)
            NewCell.Paddings.Vertical = 1
            NewCell.Paddings.Horizontal = 3
            NewCell.Alignment.Vertical = Alignment.Middle

            Dim NewText As IText = NewCell.AddText

            NewText.Alignment.Horizontal = Alignment.Left
            NewText.Style = SmallStyle
            NewText.AddContent(Language("dallevan_bancaappoggio"))

            NewRow = Table.AddRow()
            NewCell = NewRow.AddCell
            NewCell.Width = New RelativeWidth(100)
            NewCell.Borders.Bottom = New Border(Pens.Black)
            NewCell.Borders.Right = New Border(Pens.Black)
            NewCell.Borders.Left = New Border(Pens.Black)
            NewCell.Paddings.Vertical = 1
            NewCell.Paddings.Horizontal = 3
            NewCell.Alignment.Vertical = Alignment.Middle

            NewText = NewCell.AddText

            NewText.Alignment.Horizontal = Alignment.Left
            NewText.Style = BancaStyle
            ' With a bank code set on the header, the company bank is looked up and its
            ' description, IBAN and BIC are joined with "  --  ". Otherwise the fixed text in the
            ' Else branch is printed.
            If TestataFattura.BancaAppoggio <> "" Then
                Dim Pagamenti As New FunzioniPegasoWeb(Me.Login)
                Dim StrutturaBanca As FunzioniPegasoWeb.StrutturaBancaAzienda
                StrutturaBanca = Pagamenti.RecuperaBancaAzienda(TestataFattura.BancaAppoggio, True)

                NewText.AddRichContent(StrutturaBanca.Descrizione + "  --  IBAN: " + StrutturaBanca.Iban + "  --  BIC-SWIFT: " + StrutturaBanca.Bic)
            Else
                NewText.AddRichContent("BANCA ESEMPIO  --  IBAN: IT 00 X 00000 00000 000000000000  --  BIC-SWIFT: XXXXITXX000")
            End If

            ' A borderless row holding a single space in the 5-point style leaves a small gap
            ' after the bank box.
            NewRow = Table.AddRow()
            NewCell = NewRow.AddCell
            NewCell.Width = New RelativeWidth(100)
            NewCell.Paddings.Vertical = 1
            NewCell.Paddings.Horizontal = 3
            NewCell.Alignment.Vertical = Alignment.Middle

            NewText = NewCell.AddText

            NewText.Alignment.Horizontal = Alignment.Left
            NewText.Style = SmallStyle
            NewText.AddContent(" ")

        Catch ex As Exception
            ' A failed bank lookup ends up here, so the bank row may stay empty and the spacer row
            ' is not added.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
End Class
