' Fills the body of the invoice PDF table. For one invoice it reads notes, lines, delivery-note
' headers, product descriptions, VAT exemption texts and advance payments through PWKernel helpers
' and ODBC, and writes each as a row into the Siberix table. The main routine fixes the row order.
' For each invoice line it calls the EsplodiDistinta routine for product lines and the detail-note
' routine below for that line's notes. Every row drawn here uses the same seven relative cell
' widths, 50, 5, 10, 10, 10, 10 and 5, which add up to 100 so columns and borders line up. The
' main routine also sums rounded line totals per VAT code into the caller's Hashtable; it logs and
' rethrows errors, while the detail-note routine logs and swallows them.
Imports System.Collections.Generic
Imports Siberix.Report
Imports Siberix.Pdf
Imports PdfSharp.Pdf
Imports System.Globalization
Imports Siberix.Report.Table
Imports PdfSharp
Imports System.Text

Partial Public Class StampaFattura

#Region " GeneraDocumentoPDF "

    ''' ******************************************************************************************
    ''' <summary>Disegna i dati sulla Tabella prevista per le righe dei documenti
    ''' </summary>
    ''' <param name="DBData">parametro necessario alla riformulazione del riferimento agli estremi di Fattura (id e data)</param>
    ''' <param name="Table">Parametro in cui viene disegnato il documento</param>
    ''' <param name="TestataFattura">Contiene gli estremi della fattura</param>
    ''' *****************************************************************************************

    Private Sub EvneLin_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable)

        ' Rows are drawn in a fixed order. Header notes come first. Each invoice line then gets an
        ' optional delivery-note reference, the line itself, its exploded components and its
        ' notes. Footer notes and advance payments come last. Any exception is logged and
        ' raised again, so the caller does not go on with a partial table or with the
        ' incomplete totals in ElencoImponibili.
        Try
            ' One product helper and one 8-point black Arial style are created once and shared by
            ' every product lookup and every text cell below, so the look of all text drawn here
            ' is set in this one place.
            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Me.Login)
            Dim Font As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            ' Disegno le note riportabili a Fattura per Fattura
            Dim ListaNote As ArrayList = Me.FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.SoloLeRiportabiliSuFattura, PWKernel.FunzioniCommenti.NoteDaRecuperare.SoloTestata)

            ' ListaNote is fetched once and read twice: here for notes with POSIZIONE "TESTATA",
            ' and again after the invoice lines for notes with POSIZIONE "FONDO". A Nothing list
            ' skips both passes without drawing anything.
            If Not ListaNote Is Nothing Then

                For Each Record As PWKernel.FunzioniCommenti.Nota In ListaNote

                    ' Appending "" turns a missing code field into an empty string, so Trim never
                    ' runs on Nothing. The FATTURA test is a case-sensitive match on "true", so a
                    ' value of "True" or "TRUE" leaves the note off the printout.
                    If (Record.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" AndAlso (Record.CampiCodice("FATTURA") & "").Trim = "true" Then

                        Dim Row As Siberix.Report.Table.IRow
                        Dim Cella As Siberix.Report.Table.ICell

                        Row = Table.AddRow

                        Cella = Row.AddCell
                        ' A note row fills only the widest cell, 50 of the 100 relative units. The
                        ' six empty cells after it keep the widths and right borders of the line
                        ' rows, so the column separators run unbroken through the notes.
                        Cella.Width = New RelativeWidth(50)
                        ' Only the first cell gets a left border while every cell draws its right
                        ' border. Each row therefore shows one outer left line plus one separator
                        ' after every column.
                        Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cella.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Dim ContenutoTesto As Siberix.Report.Text.IText = Cella.AddText
                        ContenutoTesto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        ContenutoTesto.Style = Font
                        ContenutoTesto.AddContent(Record.Nota)

                        ' The widths 5, 10, 10, 10, 10 and 5 match the unit, quantity, price,
                        ' discount, total and VAT cells of the invoice line rows drawn further
                        ' down.
                        Cella = Row.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cella.Width = New RelativeWidth(5)

                        Cella = Row.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cella.Width = New RelativeWidth(10)

                        Cella = Row.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cella.Width = New RelativeWidth(10)

                        Cella = Row.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cella.Width = New RelativeWidth(10)

                        Cella = Row.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Width = New RelativeWidth(10)
                        Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)

                        Cella = Row.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Width = New RelativeWidth(5)
                        Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)

                    End If

                Next

            End If

            ' NumDDT remembers the delivery-note key of the previous line. It starts empty, so the
            ' first line always counts as a change, and a reference row is drawn only when the key
            ' differs from the line before.
            Dim FunzioniDoc As New PWKernel.FunzioniDDTVendita(Me.Login)
            Dim NumDDT As String = ""
            ' Lines are read by the invoice key in TestataFattura. A Nothing result skips the
            ' whole line section, but footer notes and advance payments are still drawn.
            Dim ListaRighe As ArrayList = Me.FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.SoloLeRiportabiliSuFattura, "", "")

            If Not ListaRighe Is Nothing Then

                For Each RigaFattura As PWKernel.fUNZIONIfattureVendita.RigaFattura In ListaRighe

                    ' Gestione visualizzazione riferimento a Documento ////////////////////////

                    If NumDDT <> RigaFattura.ChiaveDDT.ToString Then

                        ' The key is stored before the greater-than-zero test, so a line with no
                        ' delivery note (key 0) also resets the tracking. Example: keys 5, 5, 0, 5
                        ' draw a reference above the first line and again above the fourth, and
                        ' none above the second or third.
                        NumDDT = RigaFattura.ChiaveDDT.ToString
                        Dim TestataDDT As New PWKernel.FunzioniDDTVendita.TestataDDTVendita

                        ' NumDDT is text here, so this test depends on Visual Basic converting the
                        ' key string to a number before comparing it with 0.
                        If NumDDT > 0 Then

                            ' The header returned for the key replaces the empty one created just
                            ' above. Only its key, number and date are read below.
                            TestataDDT = FunzioniDoc.RecuperaTestataDDTVendita(DBData, NumDDT)

                            ' A key of 0 or less means the delivery note could not be read. The
                            ' exception goes to the catch block, which logs and rethrows it, so
                            ' the table stays unfinished and the error reaches the caller.
                            If TestataDDT.Chiave <= 0 Then

                                Throw New Exception("er_RecuperaTestataDDTVendita")

                            End If

                            Dim Row As Siberix.Report.Table.IRow
                            Dim Cella As Siberix.Report.Table.ICell

                            Row = Table.AddRow

                            Cella = Row.AddCell
                            Cella.Width = New RelativeWidth(50)
                            Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                            Cella.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                            Cella.Paddings.Vertical = 3
                            Cella.Paddings.Horizontal = 3
                            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                            Dim ContenutoTesto As Siberix.Report.Text.IText = Cella.AddText
                            ContenutoTesto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            ContenutoTesto.Style = Font
                            Dim Riferimento As String = ""

                            Riferimento = "Riferimento "

                            ' Each Language lookup falls back to the raw key, so a missing
                            ' translation prints "numddt" or "dataddt" instead of failing. The
                            ' finished text is "Riferimento", the number label, the note number,
                            ' the date label and the date, separated by single spaces.
                            If Language.ContainsKey("numddt") Then

                                Riferimento = Riferimento & Language.Item("numddt")

                            Else

                                Riferimento = Riferimento & "numddt"

                            End If

                            Riferimento = Riferimento & " " & TestataDDT.NumeroDDT & " "

                            If Language.ContainsKey("dataddt") Then

                                Riferimento = Riferimento & Language.Item("dataddt")

                            Else

                                Riferimento = Riferimento & "dataddt"

                            End If

                            ' DataDDT must be an eight-digit yyyyMMdd string, or ParseExact throws
                            ' and the whole method aborts. A new DateTimeFormatInfo carries
                            ' invariant settings, so the "/" in the output pattern stays a slash
                            ' whatever the user's culture.
                            Riferimento = Riferimento & " " & Date.ParseExact(CType(TestataDDT.DataDDT, String), "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")

                            ContenutoTesto.AddContent(Riferimento)

                            Cella = Row.AddCell
                            Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                            Cella.Width = New RelativeWidth(5)
                            Cella.Paddings.Vertical = 3
                            Cella.Paddings.Horizontal = 3
                            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                            Cella = Row.AddCell
                            Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                            Cella.Width = New RelativeWidth(10)
                            Cella.Paddings.Vertical = 3
                            Cella.Paddings.Horizontal = 3
                            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                            Cella = Row.AddCell
                            Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                            Cella.Width = New RelativeWidth(10)
                            Cella.Paddings.Vertical = 3
                            Cella.Paddings.Horizontal = 3
                            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                            Cella = Row.AddCell
                            Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                            Cella.Width = New RelativeWidth(10)
                            Cella.Paddings.Vertical = 3
                            Cella.Paddings.Horizontal = 3
                            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                            Cella = Row.AddCell
                            Cella.Width = New RelativeWidth(10)
                            Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                            Cella.Paddings.Vertical = 3
                            Cella.Paddings.Horizontal = 3
                            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                            Cella = Row.AddCell
                            Cella.Width = New RelativeWidth(5)
                            Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                            Cella.Paddings.Vertical = 3
                            Cella.Paddings.Horizontal = 3
                            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                        End If

                    End If

                    ' -----------------------------------------------------------------------------------------

                    ' ////////////////////////////////////////////////////////////////////////////////////////
                    ' Disegno la riga descrizione di interesse del CLIENTE se prevista
                    ' ////////////////////////////////////////////////////////////////////////////////////////

                    If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrizione Then

                        ' Lines of type Descrizione never enter this block. No row is drawn for
                        ' them, nothing of theirs is added to ElencoImponibili, and only their
                        ' detail notes are printed further down.
                        Dim DescrizioneProdotto As String = ""

                        If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then

                            ' Only Prodotto lines look the product up. Every other non-description
                            ' line prints its code followed by a space and an empty description.
                            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, RigaFattura.Prodotto, True, True)

                            For Each DescrizioneRecord As PWKernel.FunzioniProdotti.DescrizioneProdotto In Prodotto.DescrizioniInLingua

                                ' The first description in the user's language (compared
                                ' case-insensitively) with either of the two accepted types wins,
                                ' and Exit For stops there. The order of DescrizioniInLingua
                                ' therefore decides between the two types; if nothing matches, the
                                ' text stays empty.
                                If DescrizioneRecord.Lingua.ToLower = Me.Login.Lingua.ToLower AndAlso (DescrizioneRecord.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.DescrizioneAggiuntiva OrElse DescrizioneRecord.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.DescrizioneVelvaniaIntestazione) Then

                                    DescrizioneProdotto = DescrizioneRecord.Valore
                                    Exit For

                                End If

                            Next

                        End If

                        Dim Row As Siberix.Report.Table.IRow
                        Dim Cella As Siberix.Report.Table.ICell

                        Row = Table.AddRow

                        Cella = Row.AddCell
                        Cella.Width = New RelativeWidth(50)
                        Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cella.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Dim ContenutoTesto As Siberix.Report.Text.IText = Cella.AddText
                        ContenutoTesto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        ContenutoTesto.Style = Font
                        ' The first cell holds the line's product code, one space, then the
                        ' description found above.
                        ContenutoTesto.AddContent(RigaFattura.Prodotto & " " & DescrizioneProdotto)

                        Cella = Row.AddCell
                        Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cella.Width = New RelativeWidth(5)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        ' Only Prodotto lines show a unit of measure. Other types leave this cell
                        ' empty but bordered, so the column still lines up.
                        If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                            ContenutoTesto = Cella.AddText
                            ContenutoTesto.Alignment.Horizontal = Siberix.Report.Alignment.Center
                            ContenutoTesto.Style = Font
                            ContenutoTesto.AddContent(RigaFattura.UnitaMisura)
                        End If

                        Cella = Row.AddCell
                        Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cella.Width = New RelativeWidth(10)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrizione Then
                            ContenutoTesto = Cella.AddText
                            ContenutoTesto.Alignment.Horizontal = Siberix.Report.Alignment.Right
                            ContenutoTesto.Style = Font
                            ' The "N" format gives two decimals with group separators of the
                            ' current culture. For example, 1234.5 prints as "1,234.50" under a
                            ' US-style culture.
                            ContenutoTesto.AddContent(RigaFattura.Quantita.ToString("N"))
                        End If

                        Cella = Row.AddCell
                        Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cella.Width = New RelativeWidth(10)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        ContenutoTesto = Cella.AddText
                        ContenutoTesto.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        ContenutoTesto.Style = Font
                        ' The price uses four decimals ("N4"), so 2.5 prints as "2.5000". This is
                        ' more precision than the two-decimal total next to it.
                        ContenutoTesto.AddContent(RigaFattura.Prezzo.ToString("N4"))

                        Cella = Row.AddCell
                        Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cella.Width = New RelativeWidth(10)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        ContenutoTesto = Cella.AddText
                        ContenutoTesto.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        ContenutoTesto.Style = Font
                        ' Only non-zero discounts are listed, joined by commas without spaces,
                        ' each with two decimals and a percent sign. Example: Sconto1 10, Sconto2
                        ' 0 and Sconto3 5 give "10.00%,5.00%", with separators set by the current
                        ' culture. A line with no discounts leaves the cell empty.
                        Dim Sconto As String = ""
                        If RigaFattura.Sconto1 <> 0 Then
                            Sconto = Sconto & RigaFattura.Sconto1.ToString("N") & "%"
                        End If
                        If RigaFattura.Sconto2 <> 0 Then
                            Sconto = Sconto & If(Sconto = "", "", ",") & RigaFattura.Sconto2.ToString("N") & "%"
                        End If
                        If RigaFattura.Sconto3 <> 0 Then
                            Sconto = Sconto & If(Sconto = "", "", ",") & RigaFattura.Sconto3.ToString("N") & "%"
                        End If
                        ContenutoTesto.AddContent(Sconto)

                        Cella = Row.AddCell
                        Cella.Width = New RelativeWidth(10)
                        Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        ContenutoTesto = Cella.AddText
                        ContenutoTesto.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        ContenutoTesto.Style = Font
                        If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrizione Then
                            ' The total is rounded to two decimals before formatting, and the same
                            ' rounded figure is added to ElencoImponibili, so the VAT sums match
                            ' the printed amounts. Math.Round's default rounds a midpoint to the
                            ' even digit, so 2.125 becomes 2.12.
                            ContenutoTesto.AddContent(Math.Round(RigaFattura.VaTot, 2).ToString("N"))
                        End If

                        Cella = Row.AddCell
                        Cella.Width = New RelativeWidth(5)
                        Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        ContenutoTesto = Cella.AddText
                        ContenutoTesto.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        ContenutoTesto.Style = Font
                        Dim DescrizioneIva As String = ""
                        ' The exemption text is looked up only for a non-blank VAT code. The call
                        ' passes the table an_assogiva, key column CODICE and value column
                        ' ESENZIONE to Utility.GetCodeValue.
                        If CType(RigaFattura.CodiceIva & "", String).Trim <> "" Then
                            DescrizioneIva = CType(Utility.GetCodeValue(DBData, "an_assogiva", RigaFattura.CodiceIva, "CODICE", "ESENZIONE", True, Nothing, "", -1), String)
                        End If
                        ' When the lookup returns nothing usable, the raw VAT code is printed in
                        ' its place.
                        If CType(DescrizioneIva & "", String).ToString.Trim <> "" Then
                            ContenutoTesto.AddContent(DescrizioneIva)
                        Else
                            ContenutoTesto.AddContent(RigaFattura.CodiceIva)
                        End If
                        ' ElencoImponibili is the caller's Hashtable and is only added to here, so
                        ' entries already in it are kept and extended. Each VAT code collects the
                        ' sum of its lines' rounded totals. Example: two lines with the same code
                        ' and totals 10.004 and 5.006 add 10.00 and 5.01, giving 15.01.
                        If ElencoImponibili.ContainsKey(RigaFattura.CodiceIva) Then
                            ' Hashtable values come back as Object and are converted to Decimal on
                            ' this assignment.
                            Dim varElementoCorrente As Decimal = ElencoImponibili.Item(RigaFattura.CodiceIva)
                            varElementoCorrente += Math.Round(RigaFattura.VaTot, 2)
                            ElencoImponibili.Item(RigaFattura.CodiceIva) = varElementoCorrente
                        Else
                            Dim varElementoCorrente As Decimal
                            varElementoCorrente = Math.Round(RigaFattura.VaTot, 2)
                            ElencoImponibili.Add(RigaFattura.CodiceIva, varElementoCorrente)
                        End If

                    End If

                    ' -----------------------------------------------------------------------------------------

                    '////////////////////////////////////////////////////////////////////////////////////////
                    'Disegno la lista degli eventuali ESPLOSI del prodotto 
                    '////////////////////////////////////////////////////////////////////////////////////////

                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then

                        ' Component rows are drawn right after their product row and before that
                        ' line's notes, so the components appear beneath the product they belong
                        ' to. Only Prodotto lines reach this call.
                        Me.EvneLin_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(DBData, Table, RigaFattura)

                    End If

                    ' -----------------------------------------------------------------------------------------

                    ' ////////////////////////////////////////////////////////////////////////////////////////
                    ' Disegno le note dettagliate associate alla riga in corso
                    ' ////////////////////////////////////////////////////////////////////////////////////////

                    Me.EvneLin_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(Table, RigaFattura)

                    ' -----------------------------------------------------------------------------------------

                Next

            End If

            ' Disegno le note di fondo testata
            If Not ListaNote Is Nothing Then

                ' Footer notes use the same filter as the header notes but with POSIZIONE "FONDO".
                ' They come after every invoice line and before the advance-payment rows.
                For Each Record As PWKernel.FunzioniCommenti.Nota In ListaNote

                    If (Record.CampiCodice("POSIZIONE") & "").Trim = "FONDO" AndAlso (Record.CampiCodice("FATTURA") & "").Trim = "true" Then

                        Dim Row As Siberix.Report.Table.IRow
                        Dim Cella As Siberix.Report.Table.ICell

                        Row = Table.AddRow

                        Cella = Row.AddCell
                        Cella.Width = New RelativeWidth(50)
                        Cella.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                        Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Dim ContenutoTesto As Siberix.Report.Text.IText = Cella.AddText
                        ContenutoTesto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        ContenutoTesto.Style = Font
                        ContenutoTesto.AddContent(Record.Nota)

                        Cella = Row.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cella.Width = New RelativeWidth(5)

                        Cella = Row.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cella.Width = New RelativeWidth(10)

                        Cella = Row.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cella.Width = New RelativeWidth(10)

                        Cella = Row.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cella.Width = New RelativeWidth(10)

                        Cella = Row.AddCell
                        Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Width = New RelativeWidth(10)

                        Cella = Row.AddCell
                        Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Width = New RelativeWidth(5)

                    End If

                Next
            End If

            ' Verifica esistenza acconto per la fattura se esiste apro una riga nuova e lo esplodo : segnalo cioe' che c'e' stato un acconto 
            Dim stAccontoConAnalitico As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"
            ' Each record in dt_fatven_acco with this invoice's key adds one row. An invoice with
            ' no advance payments adds nothing here.
            Dim dtAccontoConAnalitico As DataTable = New DataTable
            Using commandAccontoConAnalitico As System.Data.Odbc.OdbcCommand = New System.Data.Odbc.OdbcCommand(stAccontoConAnalitico, DBData)
                ' ODBC binds "?" placeholders by position, so this value fills the single
                ' placeholder and the "@CHIAVEFATTURA" name is not matched against the SQL text.
                commandAccontoConAnalitico.Parameters.AddWithValue("@CHIAVEFATTURA", TestataFattura.Chiave)
                Using daAccontoConAnalitico As System.Data.Odbc.OdbcDataAdapter = New System.Data.Odbc.OdbcDataAdapter(commandAccontoConAnalitico)
                    ' Fill opens DBData if it is closed and leaves it in the state it found it.
                    ' The Using blocks dispose of the command and the adapter even when Fill
                    ' throws.
                    daAccontoConAnalitico.Fill(dtAccontoConAnalitico)
                End Using
            End Using
            For Each riga As DataRow In dtAccontoConAnalitico.Rows
                ' disegno riga acconto
                Dim Row As Siberix.Report.Table.IRow
                Dim Cella As Siberix.Report.Table.ICell
                ' The rows follow whatever order the query returns, since the query sets no
                ' ordering. Each row uses the same seven-cell layout as the invoice lines.
                Row = Table.AddRow
                Cella = Row.AddCell
                Cella.Width = New RelativeWidth(50)
                Cella.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Dim ContenutoTesto As Siberix.Report.Text.IText = Cella.AddText
                ContenutoTesto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                ContenutoTesto.Style = Font
                ' The row text is a fixed Italian phrase, the payment date as dd/MM/yyyy, two
                ' spaces, then the amount with two decimals.
                Dim strProvenienza As New StringBuilder("Già pagato con acconto in data ")
                ' DATA must convert to an eight-digit yyyyMMdd string. Any other form makes
                ' ParseExact throw, and the whole method aborts through the catch block.
                strProvenienza.Append(Date.ParseExact(CType(riga("DATA"), String), "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                strProvenienza.Append("  ")
                ' VALORE is turned into text and parsed back as Decimal under the current culture,
                ' then printed with the "N" format.
                strProvenienza.Append(Decimal.Parse(CType(riga("VALORE"), String)).ToString("N"))
                ContenutoTesto.AddContent(strProvenienza.ToString)

                Cella = Row.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                Cella.Width = New RelativeWidth(5)

                Cella = Row.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                Cella.Width = New RelativeWidth(10)

                Cella = Row.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                Cella.Width = New RelativeWidth(10)

                Cella = Row.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                Cella.Width = New RelativeWidth(10)

                Cella = Row.AddCell
                Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Width = New RelativeWidth(10)

                Cella = Row.AddCell
                Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Width = New RelativeWidth(5)

            Next

        Catch ex As Exception

            ' The bare Throw rethrows the same exception with its original stack trace. Rows
            ' already added stay in Table, and ElencoImponibili keeps any sums made before the
            ' failure.
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Throw

        End Try

    End Sub

    ''' ******************************************************************************************
    ''' <summary>Disegna le sole RIGHE DI DETTAGLIO associate alla Riga in corso
    ''' </summary>
    ''' <param name="Table">Parametro in cui viene disegnato il documento</param>
    ''' <param name="RigaFattura">Riga sulla quale mi devo posizionare per ricercare i dettagli associati</param>
    ''' *****************************************************************************************

    Private Sub EvneLin_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)

        ' This routine runs once per invoice line, after that line's row and component rows. It
        ' adds one row per qualifying note, using only the notes already held in
        ' RigaFattura.ListaNote, and makes no database call.
        Try
            Dim Font As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            ' Inizio disegno delle note dettagliate del prodotto

            For Each Record As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote

                ' Stampo solamente quelle previste

                If (Record.CampiCodice("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" AndAlso ("0" & Record.CampiCodice("TIPONOTA")).Trim <> PWKernel.FunzioniCommenti.TipoNota.NotaInterna Then

                    ' RIPORTASUFATTURA is compared case-insensitively, unlike the FATTURA flag on
                    ' invoice-level notes. The "0" prefix makes an empty TIPONOTA read as "0" and
                    ' leaves other numbers with the same value ("3" becomes "03"), so the
                    ' comparison with NotaInterna still gets a number. Notes of the internal type
                    ' are never printed.
                    Dim Row As Siberix.Report.Table.IRow
                    Dim Cella As Siberix.Report.Table.ICell

                    Row = Table.AddRow

                    Cella = Row.AddCell
                    Cella.Width = New RelativeWidth(50)
                    Cella.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                    Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    Cella.Paddings.Vertical = 3
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Dim ContenutoTesto As Siberix.Report.Text.IText = Cella.AddText
                    ContenutoTesto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    ContenutoTesto.Style = Font
                    ' Line notes go through AddRichContent, while invoice-level notes and other
                    ' texts use AddContent. This is the one place where note text gets the
                    ' library's rich-text handling.
                    ContenutoTesto.AddRichContent(Record.Nota)

                    Cella = Row.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    Cella.Width = New RelativeWidth(5)

                    Cella = Row.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    Cella.Width = New RelativeWidth(10)

                    Cella = Row.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    Cella.Width = New RelativeWidth(10)

                    Cella = Row.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    Cella.Width = New RelativeWidth(10)

                    Cella = Row.AddCell
                    Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    Cella.Paddings.Vertical = 3
                    Cella.Width = New RelativeWidth(10)

                    Cella = Row.AddCell
                    Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    Cella.Paddings.Vertical = 3
                    Cella.Width = New RelativeWidth(5)

                End If

            Next

            ' Termine disegno delle note dettagliate del prodotto

        Catch ex As Exception

            ' Unlike the main routine, errors here are logged and not rethrown. A failure,
            ' including a Nothing ListaNote that makes For Each throw, ends only this line's
            ' notes. Rows drawn so far remain, and the caller goes on to the next invoice line.
            Me.Utility.LogRecord(ex, Me.Login.Utente)

        End Try

    End Sub

#End Region

End Class
