' Builds the body rows of the DorvaVia invoice PDF table. Rows are added in this order: header
' notes, one row per invoice line followed by that line's own notes, footer notes, down-payment
' rows and finally the VAT exemption declaration. Every row has seven cells with relative widths
' 50, 5, 10, 10, 10, 10 and 5, which sum to 100, and each cell carries a right border. The first
' cell also carries a left border, so the vertical rules stay continuous. While printing the
' lines, the main routine adds each line's amount to the caller's ElencoImponibili, keyed by VAT
' code. Both routines log and swallow any exception, so a failure leaves the rows added so far in
' the table and the totals only partly summed.
Imports System.Data
Imports System.Globalization
Imports System.Data.Odbc
Imports PWReport
Imports PWReport.PWReport
Imports Siberix.Report
Imports Siberix.Report.Text
Imports Siberix.Graphics
Imports Siberix.Report.Table
Imports PWKernel
Imports TelnoVan
Imports System.Collections.Generic

Partial Public Class StampaFattura

#Region "Generazione PDF DorvaVia"

    ''' <summary>
    ''' Writes every body row of the invoice into Table and accumulates taxable amounts per VAT code
    ''' into ElencoImponibili. Existing entries in that Hashtable are added to, not replaced, so a
    ''' caller that wants this invoice's totals alone must pass a fresh one. Because
    ''' ElencoImponibili is ByRef, the caller sees the updated totals after the call.
    ''' </summary>
    Private Sub DorvaVia_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable)
        Try
            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)

            ' Regular 8pt Arial shared by every text cell of the main rows. The per-line notes use
            ' their own 7pt italic style instead.
            Dim StileColonne As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim Row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim Contenuto As Siberix.Report.Text.IText

            ' The note list is fetched once and scanned twice: here for POSIZIONE "TESTATA" and
            ' after the lines for "FONDO". A note with any other position is never printed.
            Dim ElencoNoteTestata As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.ConRicerca, PWKernel.FunzioniCommenti.NoteDaRecuperare.SoloTestata)
            'Inseriamo le note di testata (solo quelle che hanno attivo il parametro "FATTURA")
            For Each NotaTestata As PWKernel.FunzioniCommenti.Nota In ElencoNoteTestata
                ' Appending "" turns a Nothing field into an empty string before Trim. The match
                ' on "true" is exact and case-sensitive, unlike the lowercased check used for line
                ' notes further down.
                If (NotaTestata.CampiCodice("POSIZIONE") & "").Trim() = "TESTATA" AndAlso (NotaTestata.CampiCodice("FATTURA") & "").Trim() = "true" Then
                    Row = Table.AddRow()
                    Cell = Row.AddCell()
                    ' Only the first cell of a row gets a left border. Together with every cell's
                    ' right border, this closes the box of each row on both sides.
                    Cell.Width = New Siberix.Report.RelativeWidth(50)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Alignment.Bottom

                    Contenuto = Cell.AddText()
                    Contenuto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Contenuto.Style = StileColonne
                    Contenuto.AddContent(NotaTestata.Nota)

                    ' The remaining six cells stay empty but must still be added with widths and
                    ' right borders. Without them the note row would not line up with the columns
                    ' of the line rows.
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3

                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(5)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3

                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3

                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3

                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3

                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3

                    Cell.Width = New Siberix.Report.RelativeWidth(5)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                End If
            Next

            ' The lines are printed in the order this call returns them. Each one produces its own
            ' row, then any component rows and its note rows, before the next line starts.
            Dim ElencoRigheDaStampare As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.SenzaRicerca, "", "")

            For Each RigaFatt As PWKernel.FunzioniFattureVendita.RigaFattura In ElencoRigheDaStampare

                Row = Table.AddRow()

                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(50)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Bottom

                Contenuto = Cell.AddText()
                Contenuto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Contenuto.Style = StileColonne
                ' Product and job-product lines show "code - description". The two note types and
                ' the title show the description alone. Any other row type leaves the description
                ' cell empty.
                Select Case RigaFatt.TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoConCommessa
                        Contenuto.AddContent(RigaFatt.Prodotto & " - " & RigaFatt.DescrizioneProdotto)
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.NotaNonRipetibile, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Titolo, TelnoVan.TelnoVan.TipoRigaCicloAttivo.NotaRipetibile
                        Contenuto.AddContent(RigaFatt.DescrizioneProdotto)
                End Select

                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(5)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Bottom
                ' Unit and quantity are printed only for Prodotto and NotaRipetibile rows. A
                ' ProdottoConCommessa row shows code, price and amount but leaves these two cells
                ' blank.
                If RigaFatt.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto OrElse RigaFatt.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.NotaRipetibile Then
                    Contenuto = Cell.AddText()
                    Contenuto.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    Contenuto.Style = StileColonne
                    Contenuto.AddContent(RigaFatt.UnitaMisura)
                End If

                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Bottom
                If RigaFatt.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto OrElse RigaFatt.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.NotaRipetibile Then
                    Contenuto = Cell.AddText()
                    Contenuto.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Contenuto.Style = StileColonne
                    ' "N" formats with the current culture's group separator and default decimal
                    ' digits. For example, 1500 gives "1,500.00" under en-US.
                    Contenuto.AddContent(RigaFatt.Quantita.ToString("N"))
                End If

                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Bottom
                ' Price is printed for every row type except Titolo, so note and job-product rows
                ' also show it.
                If RigaFatt.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Titolo Then
                    Contenuto = Cell.AddText()
                    Contenuto.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Contenuto.Style = StileColonne
                    Contenuto.AddContent(RigaFatt.Prezzo.ToString("N2"))
                End If

                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Bottom

                Contenuto = Cell.AddText()
                Contenuto.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Contenuto.Style = StileColonne
                ' Only non-zero discounts are joined, comma-separated, each with a "%" suffix. For
                ' example, Sconto1=10, Sconto2=0 and Sconto3=5 give "10.00%,5.00%" under en-US.
                ' With all three at zero the cell stays empty.
                Dim StrSconto As String = ""
                If RigaFatt.Sconto1 <> 0 Then StrSconto &= RigaFatt.Sconto1.ToString("N") & "%"
                If RigaFatt.Sconto2 <> 0 Then StrSconto &= If(StrSconto <> "", ",", "") & RigaFatt.Sconto2.ToString("N") & "%"
                If RigaFatt.Sconto3 <> 0 Then StrSconto &= If(StrSconto <> "", ",", "") & RigaFatt.Sconto3.ToString("N") & "%"
                Contenuto.AddContent(StrSconto)

                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Bottom

                Contenuto = Cell.AddText()
                Contenuto.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Contenuto.Style = StileColonne
                ' Title rows leave the amount empty. Free-of-charge rows show the translated
                ' "omaggio" label instead of a figure. Otherwise VaTot is rounded to two decimals
                ' for display only, so 12.3456 prints as "12.35".
                If RigaFatt.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Titolo Then
                    If RigaFatt.Omaggio Then
                        Contenuto.AddContent(Language("omaggio"))
                    Else
                        Contenuto.AddContent((Math.Round(RigaFatt.VaTot, 2)).ToString("N"))
                    End If
                End If

                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(5)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Bottom

                Contenuto = Cell.AddText()
                Contenuto.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Contenuto.Style = StileColonne

                ' The VAT column prefers the ESENZIONE value found for this VAT code in
                ' an_assogiva. The lookup runs only for a non-blank code, and when it yields
                ' nothing the raw VAT code is printed instead.
                Dim CodiceEsenzioneIva As String = ""
                If (RigaFatt.CodiceIva & "").Trim() <> "" Then
                    CodiceEsenzioneIva = CStr(Utility.GetCodeValue(DBData, "an_assogiva", RigaFatt.CodiceIva, "CODICE", "ESENZIONE", True, Nothing, "", -1))
                End If
                If (CodiceEsenzioneIva & "").ToString.Trim() <> "" Then
                    Contenuto.AddContent(CodiceEsenzioneIva)
                Else
                    Contenuto.AddContent(RigaFatt.CodiceIva)
                End If

                ' Running total per VAT code uses the unrounded VaTot, whatever the row type or
                ' Omaggio flag. For example, two lines with code "22" and VaTot 100 and 50.25
                ' leave ElencoImponibili("22") = 150.25.
                If ElencoImponibili.ContainsKey(RigaFatt.CodiceIva) Then
                    Dim ValoreImponilbile As Decimal = ElencoImponibili.Item(RigaFatt.CodiceIva)
                    ValoreImponilbile = ValoreImponilbile + RigaFatt.VaTot
                    ElencoImponibili.Item(RigaFatt.CodiceIva) = ValoreImponilbile
                Else
                    ' An empty VAT code is never added as a new key, so rows without a code do not
                    ' contribute to any total.
                    If RigaFatt.CodiceIva <> "" Then
                        Dim ValoreImponilbile As Decimal
                        ValoreImponilbile = 0
                        ValoreImponilbile = RigaFatt.VaTot
                        ElencoImponibili.Add(RigaFatt.CodiceIva, ValoreImponilbile)
                    End If
                End If

                ' Only plain Prodotto rows go to the component routine, and that happens before
                ' the line's notes are written. Whatever it adds therefore sits between the line
                ' and its notes.
                If RigaFatt.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                    DorvaVia_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(DBData, Table, RigaFatt)
                End If

                ' Line notes are processed for every row type, including titles and notes.
                DorvaVia_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(Table, RigaFatt)
            Next

            'Inseriamo le note di fondo fattura (solo quelle che hanno attivo il parametro "FATTURA")
            For Each NotaTestata As PWKernel.FunzioniCommenti.Nota In ElencoNoteTestata
                ' Same filter as the header loop, now for the notes whose POSIZIONE is "FONDO".
                ' These are placed after all invoice lines.
                If (NotaTestata.CampiCodice("POSIZIONE") & "").Trim() = "FONDO" AndAlso (NotaTestata.CampiCodice("FATTURA") & "").Trim() = "true" Then
                    Row = Table.AddRow()
                    Cell = Row.AddCell()
                    Cell.Width = New Siberix.Report.RelativeWidth(50)
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Alignment.Bottom

                    Contenuto = Cell.AddText()
                    Contenuto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Contenuto.Style = StileColonne
                    Contenuto.AddContent(NotaTestata.Nota)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3

                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(5)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3

                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3

                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)


                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3

                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(5)
                End If
            Next


            Dim Sql As String, Cmd As OdbcCommand, Adp As OdbcDataAdapter, Dt As DataTable
            ' ODBC binds "?" placeholders by position, so the parameter name given below is not
            ' what links the value. Only the order of added parameters counts.
            Sql = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"
            Cmd = New OdbcCommand(Sql, DBData)
            Cmd.Parameters.AddWithValue("@CHIAVEFATTURA", TestataFattura.Chiave)
            Adp = New OdbcDataAdapter(Cmd)
            Dt = New DataTable
            ' Fill opens the connection if it is closed and returns it to its previous state
            ' afterwards. The resulting DataTable is read after the command and adapter are
            ' disposed.
            Adp.Fill(Dt)
            Adp.Dispose()
            Cmd.Dispose()

            'Controlliamo se fattura già pagata con acconto
            For Each RowAcconto As DataRow In Dt.Rows
                Row = Table.AddRow()
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(50)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Bottom

                Contenuto = Cell.AddText()
                Contenuto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Contenuto.Style = StileColonne
                ' DATA must be text in yyyyMMdd form, and it is reprinted as dd/MM/yyyy. VALORE is
                ' parsed with the current culture. If either parse throws, the catch below ends
                ' the method, so later down payments and the exemption row are not printed.
                Contenuto.AddContent("Già pagato con acconto in data " & Date.ParseExact(RowAcconto.Item("DATA"), "yyyyMMdd", New DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(RowAcconto.Item("VALORE")).ToString("N"))

                Cell = Row.AddCell()
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(5)

                Cell = Row.AddCell()
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell()
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell()
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell()
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell()
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(5)

            Next

            ' The declaration is fetched only when the header's EsenzioneIva is a positive code.
            ' For zero or negative values the variable keeps its initial value.
            Dim DichiarazioneEsenzione As PWKernel.FunzioniElementi.DichiarazioneEsenzione = Nothing
            Dim FunzioniElementi As New PWKernel.FunzioniElementi(Login)
            If TestataFattura.EsenzioneIva > 0 Then
                DichiarazioneEsenzione = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIva)
            ElseIf TestataFattura.EsenzioneIva = -1 Then

            End If

            ' The exemption row is printed only when the fetched declaration has a positive code.
            ' Its note text fills the first cell, and the other six cells stay empty.
            If DichiarazioneEsenzione.Codice > 0 Then
                Row = Table.AddRow()
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(50)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Bottom

                Contenuto = Cell.AddText()
                Contenuto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Contenuto.Style = StileColonne
                Contenuto.AddContent(DichiarazioneEsenzione.Nota)

                Cell = Row.AddCell()
                Cell.Paddings.Vertical = 3

                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(5)

                Cell = Row.AddCell()
                Cell.Paddings.Vertical = 3

                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell()
                Cell.Paddings.Vertical = 3

                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell()
                Cell.Paddings.Vertical = 3

                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell()
                Cell.Paddings.Vertical = 3

                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                Cell = Row.AddCell()
                Cell.Paddings.Vertical = 3

                Cell.Width = New Siberix.Report.RelativeWidth(5)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            End If

        Catch ex As Exception
            ' The exception is logged with the current user and not rethrown. The caller receives
            ' the table and totals as they stood when the error happened.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Appends one indented italic row for each note of a single invoice line that is flagged for
    ''' the invoice. It is called once per line from the main routine, right after that line's row
    ''' and component rows.
    ''' </summary>
    Private Sub DorvaVia_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try
            ' This style is smaller and italic, which sets line notes apart from the 8pt regular
            ' text of the lines themselves.
            Dim StileColonne As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)

            Dim Row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim Contenuto As Siberix.Report.Text.IText

            For Each Nota As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote
                ' RIPORTASUFATTURA is lowercased before comparing, so "True" also passes.
                ' Prefixing TIPONOTA with "0" turns an empty value into "0" before it is compared.
                ' Notes of type FunzioneNonRipetibile are always left out.
                If (Nota.CampiCodice("RIPORTASUFATTURA") & "").ToString.Trim().ToLower() = "true" AndAlso ("0" & Nota.CampiCodice("TIPONOTA")).Trim() <> PWKernel.FunzioniCommenti.TipoNota.FunzioneNonRipetibile Then
                    Row = Table.AddRow()
                    Cell = Row.AddCell()
                    Cell.Width = New Siberix.Report.RelativeWidth(50)
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Right = 3
                    ' Left padding of 8 instead of the usual 3 indents the note under its invoice
                    ' line.
                    Cell.Paddings.Left = 8
                    Cell.Alignment.Vertical = Alignment.Bottom

                    Contenuto = Cell.AddText()
                    Contenuto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Contenuto.Style = StileColonne
                    ' Unlike the other cells, which use AddContent, the note text goes through
                    ' AddRichContent.
                    Contenuto.AddRichContent(Nota.Nota)

                    ' Six empty bordered cells follow so the note row keeps the same seven-column
                    ' grid as the line rows.
                    Cell = Row.AddCell()
                    Cell.Paddings.Vertical = 3

                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(5)

                    Cell = Row.AddCell()
                    Cell.Paddings.Vertical = 3

                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = Row.AddCell()
                    Cell.Paddings.Vertical = 3

                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = Row.AddCell()
                    Cell.Paddings.Vertical = 3

                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = Row.AddCell()
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = Row.AddCell()
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(5)
                End If
            Next
        Catch ex As Exception
            ' Errors are logged and swallowed here too. A failing note stops the remaining notes
            ' of this line only, and the main loop then continues with the next line.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
