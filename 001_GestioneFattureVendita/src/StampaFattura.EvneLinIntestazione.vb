' Builds the repeating page header of a sales invoice or credit note PDF with the Siberix report
' library, filling one cell of the main table's header with two nested tables. The invoice header
' and the customer record passed in give the printed values. Codes for cause, country, payment,
' delivery, shipping and goods appearance are turned into descriptions through
' Utility.GetCodeValue on the given ODBC connection. The first nested table holds the document
' title and two address boxes; the second holds pairs of rows, small labels above their values.
' Any exception is logged and rethrown to the caller.
Imports System.Web
Imports System.Web.HttpContext
Imports System.Data.Odbc
Imports Siberix
Imports Siberix.Report
Imports Siberix.Report.Text
Imports Siberix.Report.Table
Imports Siberix.Report.Section
Imports Siberix.Report.Writer.Pfd
Imports Siberix.Report.Writer
Imports Siberix.Graphics

Partial Public Class StampaFattura

    ''' <summary>
    ''' Adds exactly one cell to TablePrincipale.Header and builds everything inside it, so the
    ''' caller must pass a connection that is already open, since every description lookup runs on
    ''' DBData. TestataFattura supplies the document fields and Intestatario the customer name,
    ''' first address, VAT number and tax code; neither is modified here.
    ''' </summary>
    Private Sub EvneLin_GeneraDocumentoPDF_DatiDoc_Intestazione(ByRef DBData As OdbcConnection, ByRef TablePrincipale As ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            ' Labels use the 5pt style and values the 8pt normal style, which keeps every label
            ' row visibly smaller than the value row beneath it; the 9pt bold style is used only
            ' for the title.
            Dim TitoleSystyle As New Style(New Graphics.Font("Arial", 9, FontStyle.Bold), Graphics.Brushes.Black)
            Dim DefautstyleBold As New Style(New Graphics.Font("Arial", 8, FontStyle.Bold), Graphics.Brushes.Black)
            Dim DefautstyleNormal As New Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)
            Dim Defautsystylesmall As New Style(New Graphics.Font("Arial", 5), Graphics.Brushes.Black)

            'HEADER
            Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            ' With Repeat set, the header is drawn again on each page the main table spans. Its
            ' content is still built only once, so each database lookup below runs once per
            ' document and not once per page.
            Header.Repeat = True
            Dim Header_cel1 As Siberix.Report.Table.ICell = Header.AddCell
            ' The cause code is looked up in an_causaliven and its TIPOCAUSALE column is returned.
            ' Appending "" turns a Nothing result into an empty string, so the comparison below
            ' cannot fail on a missing cause.
            Dim TipoCausale As String = Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE", True) & ""
            ' First nested table: a single row split 40/60, with the title on the left and the two
            ' address boxes on the right.
            Dim tabletemp = Header_cel1.AddTable
            Dim tbtemprow1 = tabletemp.AddRow
            Dim tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Width = New RelativeWidth(40.0F)
            tbtempcel1.Paddings.Top = 8
            tbtempcel1.Paddings.Left = 3
            tbtempcel1.Alignment.Vertical = Alignment.Top
            Dim assr = tbtempcel1.AddText
            assr.Spacings.Bottom = 3
            assr.Alignment.Horizontal = Alignment.Left
            assr.Style = TitoleSystyle
            ' Only a cause type of exactly "N" prints the credit note title; any other value,
            ' including an empty one when the cause is blank or not found, prints the invoice
            ' title.
            If TipoCausale = "N" Then
                assr.AddContent("NOTA ACCREDITO / CREDIT NOTE")
            Else
                assr.AddContent("FATTURA VENDITA / INVOICE")
            End If

            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Width = New RelativeWidth(60.0F)
            ' Inner table with two equal 50/50 columns: its first row holds the labels and its
            ' second row holds the customer address and the alternative address. Left, right and
            ' top borders frame the labels, and the value row repeats only the side borders, so
            ' within this table the box has no bottom line.
            Dim t1 = tbtempcel1.AddTable
            Dim t1row1 = t1.AddRow
            Dim t1cell1 = t1row1.AddCell
            t1cell1.Paddings.Vertical = 2
            t1cell1.Paddings.Horizontal = 3
            t1cell1.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
            t1cell1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            t1cell1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            t1cell1.Width = New RelativeWidth(50.0F)
            Dim aa = t1cell1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = Defautsystylesmall
            aa.AddContent("intestatario/ costumer")
            t1cell1 = t1row1.AddCell
            t1cell1.Paddings.Vertical = 2
            t1cell1.Paddings.Horizontal = 3
            t1cell1.Width = New RelativeWidth(50.0F)
            t1cell1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            t1cell1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = t1cell1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = Defautsystylesmall
            aa.AddContent("indirizzo alternativo / alternative address")

            t1row1 = t1.AddRow
            t1cell1 = t1row1.AddCell
            t1cell1.Paddings.Vertical = 2
            t1cell1.Paddings.Horizontal = 5
            t1cell1.Width = New RelativeWidth(50.0F)
            t1cell1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            t1cell1.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = t1cell1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = DefautstyleNormal
            ' Only the first address of the customer is printed. When the customer has no stored
            ' address, only the company name is printed.
            Dim str As String = Intestatario.RagioneSociale
            ' Checking for Nothing before Count avoids an exception for customers whose address
            ' list was never loaded.
            If Intestatario.Indirizzi IsNot Nothing AndAlso Intestatario.Indirizzi.Count > 0 Then
                Dim Indi As PWKernel.FunzioniElementi.AnagraficaIndirizzo = Intestatario.Indirizzi(0)
                ' The text grows to four lines: company name, then street and house number, then
                ' postal code, locality and province, and finally the country description. When
                ' the country code is not found, the appended "" makes that last line empty
                ' instead of failing.
                str = str & Environment.NewLine & Indi.Via & ", " & Indi.Civico
                str = str & Environment.NewLine & Indi.CAP & " " & Indi.Localita & " " & Indi.Provincia
                str = str & Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", Indi.Nazione, "CODICE", "DESCRIZIONE") & "").ToString
            End If
            aa.AddContent(str)
            t1cell1 = t1row1.AddCell
            t1cell1.Paddings.Vertical = 2
            t1cell1.Paddings.Horizontal = 5
            t1cell1.Width = New RelativeWidth(50.0F)
            t1cell1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = t1cell1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = DefautstyleNormal
            ' A value of 0 means no alternative address was chosen. Any other value is treated as
            ' an address id and loaded through PrelevaAnagraficaIndirizzo. Unlike the customer
            ' box, this box prints no company name, only three address lines built the same way.
            If TestataFattura.IndirizzoClieSped <> 0 Then
                Dim IndiSped As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, TestataFattura.IndirizzoClieSped)
                Dim Indirizzo As String = IndiSped.Via & ", " & IndiSped.Civico
                Indirizzo = Indirizzo & Environment.NewLine & IndiSped.CAP & " " & IndiSped.Localita & " " & IndiSped.Provincia
                Indirizzo = Indirizzo & Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", IndiSped.Nazione, "CODICE", "DESCRIZIONE") & "").ToString
                aa.AddContent(Indirizzo)
            Else
                ' Across this method, absent values are written as a single space; the cause,
                ' carrier and goods-appearance cells are the only ones that may be left with no
                ' content at all.
                aa.AddContent(" ")
            End If

            ' Second nested table, added below the first in the same header cell. It holds four
            ' pairs of rows, each a label row and then a value row. The relative widths in each
            ' row add up to 100: 18+22+30+30, then 40+30+30, then 10+10+20+30+10+20. If a column
            ' is added or removed, the widths of the label row and its value row must be changed
            ' together, or the labels will no longer line up with their values.
            tabletemp = Header_cel1.AddTable
            tbtemprow1 = tabletemp.AddRow
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(18.0F)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = Defautsystylesmall
            ' Label rows draw a top border on every cell and a left border only on the first, so
            ' each cell's right border acts as the divider between columns.
            aa.AddContent("CLIENTE / COSTUMER")
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(22.0F)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = Defautsystylesmall
            aa.AddContent("CAUSALE / CAUSAL")
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(30.0F)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = Defautsystylesmall
            aa.AddContent("NUMERO FATTURA / INVOICE NUMBER")
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(30.0F)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = Defautsystylesmall
            aa.AddContent("DATA FATTURA / INVOICE DATE")

            ' Value row for customer, cause, number and date. It has no top border of its own; the
            ' label row above supplies the line between the label and value parts.
            tbtemprow1 = tabletemp.AddRow
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(18.0F)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = DefautstyleNormal
            ' IntestatarioOriginale is printed as stored, with no lookup and no placeholder.
            aa.AddContent(TestataFattura.IntestatarioOriginale)

            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(22.0F)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = DefautstyleNormal
            ' The If(…, "") guard lets Trim run even when Causale is Nothing. The description
            ' lookup runs only for a non-blank code, and when the code is blank the cell gets no
            ' text at all.
            If (If(TestataFattura.Causale, "")).Trim <> "" Then
                aa.AddContent((Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True) & "").ToString)
            End If
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(30.0F)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = DefautstyleNormal
            aa.AddContent(TestataFattura.NumeroFattura)
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(30.0F)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = DefautstyleNormal
            ' DataFattura is stored as an eight-digit yyyyMMdd string and printed as dd/MM/yyyy,
            ' so the day moves to the front and the year to the end. A new DateTimeFormatInfo is
            ' culture-independent, so parsing does not depend on the server's culture. Values that
            ' Utility.IsDate rejects are printed as a space.
            If Utility.IsDate(TestataFattura.DataFattura) Then
                aa.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            Else
                aa.AddContent(" ")
            End If

            ' Label row for payment, delivery and shipping terms, split 40/30/30.
            tbtemprow1 = tabletemp.AddRow
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(40.0F)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = Defautsystylesmall
            aa.AddContent("MODALITA' DI PAGAMENTO / PAYMENT TERMS")
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(30.0F)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = Defautsystylesmall
            aa.AddContent("MODALITA CONSEGNA")
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(30.0F)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = Defautsystylesmall
            aa.AddContent("MODALITA SPEDIZIONE")

            ' Value row for the three terms. The bottom borders here close off the upper part of
            ' the grid before the next label row starts.
            tbtemprow1 = tabletemp.AddRow
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(40.0F)
            tbtempcel1.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = DefautstyleNormal
            ' Each of the three terms is looked up in its own code table (an_modpag, an_modcons,
            ' an_modsped) only when its code is not blank, so no query runs for an empty field.
            If (If(TestataFattura.ModalitaPagamento, "")).Trim <> "" Then
                aa.AddContent((Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True) & "").ToString)
            Else
                aa.AddContent(" ")
            End If
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(30.0F)
            tbtempcel1.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = DefautstyleNormal
            If (If(TestataFattura.ModalitaConsegna, "")).Trim <> "" Then
                aa.AddContent((Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True) & "").ToString)
            Else
                aa.AddContent(" ")
            End If
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(30.0F)
            tbtempcel1.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = DefautstyleNormal
            If (If(TestataFattura.ModalitaSpedizione, "")).Trim <> "" Then
                aa.AddContent((Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True) & "").ToString)
            Else
                aa.AddContent(" ")
            End If

            ' Fourth pair, six columns: weight, packages, carrier, goods appearance, VAT number
            ' and tax code. Only the last two come from the customer record; the rest come from
            ' the invoice header.
            tbtemprow1 = tabletemp.AddRow
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(10.0F)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = Defautsystylesmall
            aa.AddContent("PESO / PESO")
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(10.0F)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = Defautsystylesmall
            aa.AddContent("COLLI")
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(20.0F)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = Defautsystylesmall
            aa.AddContent("VETTORE")
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(30.0F)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = Defautsystylesmall
            aa.AddContent("ASPETTO BENI")
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(10.0F)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = Defautsystylesmall
            aa.AddContent("P.IVA")
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(20.0F)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = Defautsystylesmall
            aa.AddContent("COD.FIS.")

            tbtemprow1 = tabletemp.AddRow
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(10.0F)
            tbtempcel1.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Right
            aa.Style = DefautstyleNormal
            ' The N2 format uses the current culture's separators and always shows two decimals,
            ' so a net weight of 1234.5 prints as "1,234.50 KG" under en-US and as "1.234,50 KG"
            ' under it-IT.
            aa.AddContent(TestataFattura.PesoNetto.ToString("N2") & " KG")
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(10.0F)
            tbtempcel1.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Right
            aa.Style = DefautstyleNormal
            ' Colli is parsed with Decimal.Parse in the current culture before formatting, so "3"
            ' prints as "3.00". A blank or non-numeric value throws a FormatException, which
            ' reaches the Catch below, so the whole header build stops.
            aa.AddContent(Decimal.Parse(TestataFattura.Colli).ToString("N2"))
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(20.0F)
            tbtempcel1.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Right
            aa.Style = DefautstyleNormal
            ' The carrier cell always gets a single space; nothing from the invoice header is
            ' printed in it.
            aa.AddContent(" ")
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(30.0F)
            tbtempcel1.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Left
            aa.Style = DefautstyleNormal
            ' The goods-appearance cell holds up to two descriptions from an_aspbeni. The newline
            ' between them is always added, so the second description always sits on the second
            ' line, and when the first code is blank the first line is simply left empty.
            If (If(TestataFattura.AspettoEsterioreDeiBeni1, "")).Trim <> "" Then
                aa.AddContent((Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni1, "CODICE", "DESCRIZIONE", True) & "").ToString)
            End If
            aa.AddContent(Environment.NewLine)
            If (If(TestataFattura.AspettoEsterioreDeiBeni2, "")).Trim <> "" Then
                aa.AddContent((Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni2, "CODICE", "DESCRIZIONE", True) & "").ToString)
            End If
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(10.0F)
            tbtempcel1.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Center
            aa.Style = DefautstyleNormal
            ' Both an empty VAT number and the value "0" are treated as absent and printed as a
            ' space. The value is centred, unlike the weight and package columns, which are
            ' right-aligned.
            If Intestatario.PartitaIVA.ToString <> "" AndAlso Intestatario.PartitaIVA.ToString <> "0" Then
                aa.AddContent(Intestatario.PartitaIVA)
            Else
                aa.AddContent(" ")
            End If
            tbtempcel1 = tbtemprow1.AddCell
            tbtempcel1.Paddings.Vertical = 2
            tbtempcel1.Paddings.Horizontal = 3
            tbtempcel1.Width = New RelativeWidth(20.0F)
            tbtempcel1.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            tbtempcel1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            aa = tbtempcel1.AddText
            aa.Alignment.Horizontal = Alignment.Center
            aa.Style = DefautstyleNormal
            ' The tax code follows the same rule as the VAT number: an empty value or "0" prints
            ' as a space.
            If Intestatario.CodiceFiscale.ToString <> "" AndAlso Intestatario.CodiceFiscale.ToString <> "0" Then
                aa.AddContent(Intestatario.CodiceFiscale)
            Else
                aa.AddContent(" ")
            End If

        Catch ex As Exception
            ' Errors are logged against the current user and then rethrown, so the caller knows
            ' the header is incomplete.
            Utility.LogRecord(ex, Login.Utente)
            ' A bare Throw rethrows the same exception with its original stack trace, so the
            ' logged error and the one the caller sees match.
            Throw
        End Try
    End Sub

End Class
