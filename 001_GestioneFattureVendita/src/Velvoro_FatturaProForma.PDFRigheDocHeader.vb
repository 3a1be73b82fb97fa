' Builds the item section of the pro-forma invoice PDF as a table nested inside one cell of the
' caller's main table. PDF_Body_Dati_RigheDoc drives the work: it adds the nested table, gives it
' a grey header row through PDF_Body_Dati_RigheDoc_Header, then adds rows in a fixed order:
' header-position notes, a blank row, text rows, product rows, another blank row and
' footer-position notes. The column widths in the header match the widths used for each row below
' it, so the vertical borders line up. PDF_DatiDoc_RigheDoc_Dati_Riferimenti adds one such row,
' showing the reference number and date of an invoice line.
Imports System.Data.Odbc

Imports Siberix.Report
Imports Siberix.Report.Table

Imports System.Drawing.Imaging

Partial Public Class Velvoro_FatturaProForma

    ''' <summary>
    ''' Filters the notes by their POSITION and FATTURA code fields and passes the item list and
    ''' ElencoIva on to the per-type row builder. Each block is added to CellRigheDoc in turn, so
    ''' changing the order of the calls changes the order of the printed blocks.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal ObjFatPro As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByRef ElencoIva As Hashtable, ByVal Cliente As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try

            Dim Row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell

            ' The whole item section sits in a single new row and cell of the caller's table, and
            ' that cell holds its own table.
            Row = TablePrincipale.AddRow
            Cell = Row.AddCell()

            Const POS_TESTATA As String = "TESTATA"
            Const POS_FONDO As String = "FONDO"

            ' Passed to the note writer for each matching note.
            Dim ConTestata As Boolean = True

            '-----------------------------------------------------------
            'intestazione tabella righe
            Dim CellRigheDoc As ITable
            ' The nested table is the target of every row added below, including the repeating
            ' header.
            CellRigheDoc = Cell.AddTable()
            CellRigheDoc.Spacings.Vertical = 1.0
            PDF_Body_Dati_RigheDoc_Header(CellRigheDoc)

            '-----------------------------------------------------------
            'estrazione righe documento
            Dim ElencoRigheFatturaPro As ArrayList = FunzioniFattureProforma.RecuperaRigheFatturaProforma(DBData, ObjFatPro.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Contenitore, "")

            Dim ConDescrizione As Boolean = True

            Dim R As Siberix.Report.Table.IRow
            Dim C As Siberix.Report.Table.ICell

            'Descrizione
            R = CellRigheDoc.AddRow
            C = R.AddCell

            '------------------------------------------------------------------------
            'note TESTATA
            Dim notefatpro As ArrayList = FunzioniFattureProforma.RecuperaNoteTestataFatturaProforma(DBData, ObjFatPro.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Contenitore, PWKernel.FunzioniCommenti.NoteDaRecuperare.SoloNoteTestata)
            For Each Obj As PWKernel.FunzioniCommenti.Nota In notefatpro
                ' Concatenating with "" turns a missing field value into an empty string, so Trim
                ' cannot fail on Nothing. The match is exact and case-sensitive: a FATTURA value
                ' of "True" or "1" is skipped.
                If (Obj.CampiCodice.Item("POSIZIONE") & "").Trim = POS_TESTATA AndAlso (Obj.CampiCodice.Item("FATTURA") & "").Trim = "true" Then
                    PDF_Body_Dati_RigheDoc_Dati_NoteTestataFondo(CellRigheDoc, Obj, ConTestata)
                End If

            Next

            ' A blank row separates the header notes from the item rows.
            PDF_Body_Dati_RigaVuota(CellRigheDoc)

            '---------------------------------------------------------------------------------
            'ripetizione dati
            PDF_Body_Dati_RigheDoc_Dati(DBData, CellRigheDoc, ObjFatPro, ElencoRigheFatturaPro, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Testo, Cliente, ElencoIva)

            '---------------------------------------------------------------------------------
            'Articoli
            PDF_Body_Dati_RigheDoc_Dati(DBData, CellRigheDoc, ObjFatPro, ElencoRigheFatturaPro, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto, Cliente, ElencoIva)

            ' A blank row separates the item rows from the footer notes.
            PDF_Body_Dati_RigaVuota(CellRigheDoc)

            '------------------------------------------------------------------------
            'note FONDO
            ConTestata = True
            ' Reuses the note list fetched for the header notes and keeps only those marked with
            ' the footer position. ConTestata is set back to True just above this loop, so
            ' whatever value the header loop left in it does not carry over.
            For Each Obj As PWKernel.FunzioniCommenti.Nota In notefatpro
                If (Obj.CampiCodice.Item("POSIZIONE") & "").Trim = POS_FONDO AndAlso (Obj.CampiCodice.Item("FATTURA") & "").Trim = "true" Then
                    PDF_Body_Dati_RigheDoc_Dati_NoteTestataFondo(CellRigheDoc, Obj, ConTestata)
                End If
            Next
            '------------------------------------------------------------------------
        Catch ex As Exception
            ' The exception is logged and then rethrown, so the caller learns that the items
            ' section is incomplete.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Writes one header row of nine labelled columns into the table's repeating header. The
    ''' relative widths add up to 102 (4+20+31+4+8+8+11+11+5). The row cells in
    ''' PDF_DatiDoc_RigheDoc_Dati_Riferimenti use a merged 55 (4+20+31) followed by 4, 8, 8, 11, 11
    ''' and 5, which is the same total of 102. Any change to a width here needs the same change
    ''' there.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)

        Try

            ' One bold 8-point style and one light grey brush are shared by all nine header cells.
            Dim Stile_Intestazione As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim Background As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(218, 218, 218))

            Dim HeaderT As Siberix.Report.Table.IHeader = TablePrincipale.Header
            ' Repeat is set again at the end of the method, so the header repeats on each page
            ' even if the cells are built in a different order.
            HeaderT.Repeat = True
            Dim cell As Table.ICell = HeaderT.AddCell
            ' The header holds one cell with its own zero-spacing table, so the nine cells touch
            ' and their borders meet without gaps.
            Dim Table As Table.ITable = cell.AddTable
            Table.Spacings.All = 0

            Dim Row As Table.IRow
            Dim cellh As Table.ICell
            Dim Text As Siberix.Report.Text.IText

            Row = Table.AddRow()
            ' A fixed height keeps the header at 25 units even when a translated label is short.
            Row.Height = New Siberix.Report.FixedHeight(25)

            'Pos Art.
            cellh = Row.AddCell
            cellh.Background.Brush = Background
            cellh.Width = New Siberix.Report.RelativeWidth(4)
            ' Each column draws top, bottom and left borders only. The left border of the next
            ' cell acts as the divider, and only the last column adds a right border to close the
            ' box.
            cellh.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Paddings.Vertical = 1
            cellh.Paddings.Horizontal = 0
            cellh.Alignment.Vertical = Alignment.Middle

            Text = cellh.AddText
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Stile_Intestazione
            ' Labels come from the Language dictionary. A missing key prints the key itself, so an
            ' untranslated column stays visible rather than blank.
            If Language.ContainsKey("head_pos") Then
                Text.AddContent(Language.Item("head_pos"))
            Else
                Text.AddContent("head_pos")
            End If


            'Cod.Art
            cellh = Row.AddCell
            cellh.Background.Brush = Background
            ' The code and description columns (20 and 31) are the widest, and together with the
            ' position column they make up the 55 that a reference row spans.
            cellh.Width = New Siberix.Report.RelativeWidth(20)
            cellh.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Paddings.Vertical = 1
            cellh.Paddings.Horizontal = 0
            cellh.Alignment.Vertical = Alignment.Middle

            Text = cellh.AddText
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Stile_Intestazione
            If Language.ContainsKey("head_codice") Then
                Text.AddContent(Language.Item("head_codice"))
            Else
                Text.AddContent("head_codice")
            End If

            'Descrizione
            cellh = Row.AddCell
            cellh.Background.Brush = Background
            cellh.Width = New Siberix.Report.RelativeWidth(31)
            cellh.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Paddings.Vertical = 1
            cellh.Paddings.Horizontal = 0
            cellh.Alignment.Vertical = Alignment.Middle

            Text = cellh.AddText
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Stile_Intestazione
            If Language.ContainsKey("head_descprod") Then
                Text.AddContent(Language.Item("head_descprod"))
            Else
                Text.AddContent("head_descprod")
            End If


            'um 
            cellh = Row.AddCell
            cellh.Background.Brush = Background
            cellh.Width = New Siberix.Report.RelativeWidth(4)
            cellh.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Paddings.Vertical = 1
            cellh.Paddings.Horizontal = 0
            cellh.Alignment.Vertical = Alignment.Middle

            Text = cellh.AddText
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Stile_Intestazione
            If Language.ContainsKey("report_um") Then
                Text.AddContent(Language.Item("report_um"))
            Else
                Text.AddContent("report_um")
            End If

            'qty
            cellh = Row.AddCell
            cellh.Background.Brush = Background
            cellh.Width = New Siberix.Report.RelativeWidth(8)
            cellh.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Paddings.Vertical = 1
            cellh.Paddings.Horizontal = 0
            cellh.Alignment.Vertical = Alignment.Middle

            Text = cellh.AddText
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Stile_Intestazione
            If Language.ContainsKey("report_velvoro_quantita") Then
                Text.AddContent(Language.Item("report_velvoro_quantita"))
            Else
                Text.AddContent("report_velvoro_quantita")
            End If

            'prezzo
            cellh = Row.AddCell
            cellh.Background.Brush = Background
            cellh.Width = New Siberix.Report.RelativeWidth(8)
            cellh.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Paddings.Vertical = 1
            cellh.Paddings.Horizontal = 0
            cellh.Alignment.Vertical = Alignment.Middle

            Text = cellh.AddText
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Stile_Intestazione
            If Language.ContainsKey("head_prezzo") Then
                Text.AddContent(Language.Item("head_prezzo"))
            Else
                Text.AddContent("head_prezzo")
            End If

            'sconto
            cellh = Row.AddCell
            cellh.Background.Brush = Background
            cellh.Width = New Siberix.Report.RelativeWidth(11)
            cellh.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Paddings.Vertical = 1
            cellh.Paddings.Horizontal = 0
            cellh.Alignment.Vertical = Alignment.Middle

            Text = cellh.AddText
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Stile_Intestazione
            If Language.ContainsKey("report_sconto") Then
                Text.AddContent(Language.Item("report_sconto"))
            Else
                Text.AddContent("report_sconto")
            End If

            'tot.netto
            cellh = Row.AddCell
            cellh.Background.Brush = Background
            cellh.Width = New Siberix.Report.RelativeWidth(11)
            cellh.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Paddings.Vertical = 1
            cellh.Paddings.Horizontal = 0
            cellh.Alignment.Vertical = Alignment.Middle

            Text = cellh.AddText
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Stile_Intestazione
            If Language.ContainsKey("head_totale") Then
                Text.AddContent(Language.Item("head_totale"))
            Else
                Text.AddContent("head_totale")
            End If

            'iva
            cellh = Row.AddCell
            cellh.Background.Brush = Background
            cellh.Width = New Siberix.Report.RelativeWidth(5)
            cellh.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Only the IVA column draws a right border, closing the right edge of the header box.
            cellh.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellh.Paddings.Vertical = 1
            cellh.Paddings.Horizontal = 0
            cellh.Alignment.Vertical = Alignment.Middle

            Text = cellh.AddText
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Stile_Intestazione
            If Language.ContainsKey("head_iva") Then
                Text.AddContent(Language.Item("head_iva"))
            Else
                Text.AddContent("head_iva")
            End If


            'l'intestazione della tabella si ripete su ogni pagina
            HeaderT.Repeat = True

        Catch ex As Exception
            ' Errors here are logged and not rethrown, so the document still builds, possibly with
            ' a partial or missing header.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Adds one row showing a line's reference. The first cell spans the position, code and
    ''' description columns, and the six cells that follow are empty, matching the remaining header
    ''' columns. Those six cells draw only left borders, plus a right border on the last, so the row
    ''' continues the vertical column lines without horizontal rules.
    ''' </summary>
    Private Sub PDF_DatiDoc_RigheDoc_Dati_Riferimenti(ByRef Table As Table.ITable, ByVal Riga As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)
        Try

            ' The style starts as italic, and Bold is then set on its font, so the reference text
            ' prints in bold italic.
            Dim Stile_Riferimenti_DatiDoc As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            Stile_Riferimenti_DatiDoc.Font.Bold = True

            Dim Row As Table.IRow
            Dim Cell As Table.ICell
            Dim Text As Siberix.Report.Text.IText


            'riferimenti
            Row = Table.AddRow
            Cell = Row.AddCell
            ' All five listed row types get the same width of 55, equal to 4+20+31 in the header.
            ' Any other TipoRiga leaves the cell at the table's default width.
            Select Case Riga.TipoRiga
                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaDescrittiva
                    Cell.Width = New Siberix.Report.RelativeWidth(55)
                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaTrasporto
                    Cell.Width = New Siberix.Report.RelativeWidth(55)
                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaOrdinaria
                    Cell.Width = New Siberix.Report.RelativeWidth(55)
                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaSconto
                    Cell.Width = New Siberix.Report.RelativeWidth(55)
                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaSpeseIncasso
                    Cell.Width = New Siberix.Report.RelativeWidth(55)
            End Select

            ' Only a left border is drawn; the extra horizontal padding of 9 indents the reference
            ' text from that border.
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Top = 5
            Cell.Paddings.Horizontal = 9
            Cell.Alignment.Vertical = Alignment.Middle


            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = Stile_Riferimenti_DatiDoc


            ' The label comes from the Language dictionary, with the key itself as the fallback,
            ' and is always followed by ": ".
            Dim mex As String = ""
            If Language.ContainsKey("htpdoc_riferimenti") Then
                mex = Language.Item("htpdoc_riferimenti")
            Else
                mex = "htpdoc_riferimenti"
            End If
            mex &= ": "
            ' If(…, "") handles a Nothing reference. With no reference, the row prints just the
            ' label and colon, and the date is left out even if it is valid.
            If If(Riga.Riferimenti, "").Trim <> "" Then
                mex &= Riga.Riferimenti
                mex &= " "

                ' The date is parsed strictly as yyyyMMdd and printed as dd/MM/yyyy. If IsDate
                ' accepts a value in another form, ParseExact throws a FormatException, which the
                ' Catch logs, and the row stops before its text is added. Since a space is
                ' appended both before and after "del", a reference ABC gives "label: ABC  del
                ' dd/MM/yyyy" with two spaces.
                If Utility.IsDate(Riga.DataRiferimenti) Then
                    mex &= " " & "del" & " " & Date.ParseExact(Riga.DataRiferimenti, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If
            End If

            Text.AddContent(mex)

            'um
            Cell = Row.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(4)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Stile_Riferimenti_DatiDoc
            ' The unit cell gets a single space while the later cells get an empty string.
            Text.AddContent(" ")


            'qty
            Cell = Row.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(8)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = Stile_Riferimenti_DatiDoc
            Text.AddContent("")

            'prezzo
            Cell = Row.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(8)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = Stile_Riferimenti_DatiDoc
            Text.AddContent("")

            'Sconto
            Cell = Row.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(11)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = Stile_Riferimenti_DatiDoc
            Text.AddContent("")

            'tot. netto
            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(11)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = Stile_Riferimenti_DatiDoc
            Text.AddContent("")

            'IVA
            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' The last cell closes the row's right edge, as the IVA header cell does.
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = Stile_Riferimenti_DatiDoc
            Text.AddContent("")

        Catch ex As Exception
            ' Errors are logged and swallowed, so a failure leaves this row partly built and the
            ' document goes on.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

End Class
