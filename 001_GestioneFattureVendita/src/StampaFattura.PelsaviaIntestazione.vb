' Builds the top block of a sales invoice PDF and places it in the repeating header of the
' caller's main table. Customer records, addresses and code descriptions are read through the ODBC
' connection via PWKernel helpers. Two tables are stacked in one header cell. The first holds the
' document title beside a pair of boxes: the bill-to address and an alternative address. The
' second is a grid of label rows, each followed by its value row, covering customer, causal,
' number, date, payment, delivery, shipping, weight, parcels, carrier, goods appearance and tax
' identifiers. Any exception is logged and swallowed.
Imports PWKernel
Imports Siberix.Report
Imports Siberix.Graphics
Imports Siberix.Report.Table
Imports Siberix.Report.Text
Imports OfficeOpenXml
Imports System.Globalization
Imports System.Drawing.Printing
Imports TelnoVan

Partial Public Class StampaFattura

    ''' <summary>
    ''' Adds the header content to TablePrincipale using the invoice head record and the open
    ''' connection DBData; neither ByRef argument is reassigned here. The method returns normally
    ''' even when a lookup fails: the Catch at the end logs the exception and keeps whatever part of
    ''' the header was already built.
    ''' </summary>
    Private Sub Pelsavia_GeneraDocumentoPDF_DatiDoc_Intestazione(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)
        Try

            ' Text styles shared by every cell below: t (9pt bold) is used only for the title,
            ' tB8Bianco (8pt regular black) for values, and tLow (5pt) for the small captions
            ' above each value.
            Dim t As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, FontStyle.Bold), Brushes.Black)
            Dim tB8 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, FontStyle.Bold), Brushes.Black)
            Dim tB8Bianco As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)
            Dim tLow As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Brushes.Black)

            ' Repeat is set on the header itself, so everything added to cell c below belongs to
            ' the repeated header of the main table.
            Dim h As Siberix.Report.Table.IHeader = TablePrincipale.Header
            h.Repeat = True

            ' This single header cell hosts both tables; each c.AddTable call places a new table
            ' under the previous one.
            Dim c As Siberix.Report.Table.ICell = h.AddCell


            'GESTIONE INTESTAZIONE TIPO DOCUMENTO E NUMERO
            Dim TipoCausale As String = Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE", True, Nothing, "", -1) & ""

            ' TipoCausale (read just above from an_causaliven, with Nothing turned into "" by the
            ' & "") selects the title later. The intestatario record is fetched with the
            ' billing-address mode; its name, addresses and tax codes feed the alternative-address
            ' box and the tax cells.
            Dim AnagraficaElementiIntestatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoFatturazione, False, True, False, False, False)

            ' A record without a code raises an exception. The method's own Catch logs it, so the
            ' caller receives a header cell holding no tables.
            If ((AnagraficaElementiIntestatario.Codice) & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")

            ' The billing customer record supplies the name in the bill-to box. It is validated in
            ' the same way, so a missing billing customer also stops the header before any table
            ' is added.
            Dim AnagraficaElementiCliFatt As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.ClienteFatturazione, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoFatturazione, False, True, False, False, False)
            If ((AnagraficaElementiCliFatt.Codice) & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")


            ' Starts as a new, empty instance so the variable is never Nothing. It keeps that
            ' empty value when RifClieSped holds several comma-separated references; the check
            ' before the shipping box uses the same Split test, so that empty value is never
            ' printed.
            Dim AnagraficaElementiClieSpe As New PWKernel.FunzioniElementi.AnagraficaElementi

            ' Split(",") yields one element when there is no comma, including for an empty string.
            ' In both cases a single shipping reference is looked up.
            If TestataFattura.RifClieSped.Split(",").Count = 1 Then
                AnagraficaElementiClieSpe = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.RifClieSped, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoFatturazione, False, True, False, False, False)
                ' When the shipping reference finds no record, the billing customer is used
                ' instead. For example, an empty RifClieSped gives an empty Codice, and the
                ' billing customer's name is printed in the shipping box.
                If ((AnagraficaElementiClieSpe.Codice) & "").Trim = "" Then AnagraficaElementiClieSpe = AnagraficaElementiCliFatt
            End If

            ' First table: a single row with the title cell on the left and a nested two-by-two
            ' table of address boxes on the right.
            Dim TableIntestazione As Siberix.Report.Table.ITable = c.AddTable

            With TableIntestazione
                Dim h2 As Siberix.Report.Table.IRow = .AddRow
                Dim c2 As Siberix.Report.Table.ICell = h2.AddCell
                ' Relative widths 40 and 60 split the row in proportion, so the title takes two
                ' fifths of the header width.
                c2.Width = New Siberix.Report.RelativeWidth(40)
                c2.Paddings.Top = 8
                c2.Paddings.Left = 3

                ' Bottom alignment plus the 8pt top padding lowers the title so it lines up with
                ' the foot of the address boxes.
                c2.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                With c2.AddText
                    .Spacings.Bottom = 3
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = t
                    ' Only the causal type "N" prints the credit-note title. Any other type,
                    ' including an empty one from a missing causal, prints the invoice title.
                    If TipoCausale = "N" Then
                        .AddContent("NOTA ACCREDITO / CREDIT NOTE")
                    Else
                        .AddContent("FATTURA VENDITA / INVOICE")
                    End If

                End With

                ' The right cell holds its own table: a caption row and a value row, each with two
                ' equal 50/50 columns.
                c2 = h2.AddCell
                c2.Width = New Siberix.Report.RelativeWidth(60)

                Dim TableIntestatarioIndirizzo As Siberix.Report.Table.ITable = c2.AddTable

                Dim h3 As Siberix.Report.Table.IRow = TableIntestatarioIndirizzo.AddRow

                Dim c3 As Siberix.Report.Table.ICell = h3.AddCell
                c3.Paddings.Vertical = 2
                c3.Paddings.Horizontal = 3
                ' The left caption cell draws left, right and top lines. The right caption cell
                ' draws only right and top, because the left cell's right border already forms the
                ' shared divider.
                c3.Borders.Left = New Siberix.Report.Border(Pens.Black)
                c3.Borders.Right = New Siberix.Report.Border(Pens.Black)
                c3.Borders.Top = New Siberix.Report.Border(Pens.Black)
                c3.Width = New Siberix.Report.RelativeWidth(50)
                With c3.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tLow
                    .AddContent("intestatario/ costumer")
                End With

                ' The second caption cell belongs to the alternative address shown in the value
                ' cell directly beneath it.
                c3 = h3.AddCell
                c3.Paddings.Vertical = 2
                c3.Paddings.Horizontal = 3
                c3.Width = New Siberix.Report.RelativeWidth(50)
                c3.Borders.Right = New Siberix.Report.Border(Pens.Black)
                c3.Borders.Top = New Siberix.Report.Border(Pens.Black)
                With c3.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tLow
                    .AddContent("indirizzo alternativo / alternative address")
                End With


                ' The value row sets no top border, so each caption and its value read as one box.
                ' No bottom border is set either; the line under the boxes comes from the top
                ' borders of the second table's first row, which is added below in the same header
                ' cell.
                Dim h4 As Siberix.Report.Table.IRow = TableIntestatarioIndirizzo.AddRow

                Dim c4 As Siberix.Report.Table.ICell = h4.AddCell
                c4.Paddings.Vertical = 2
                c4.Paddings.Horizontal = 5
                c4.Width = New Siberix.Report.RelativeWidth(50)
                c4.Borders.Right = New Siberix.Report.Border(Pens.Black)
                c4.Borders.Left = New Siberix.Report.Border(Pens.Black)

                With c4.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tB8Bianco


                    ' A positive billing-address id loads that specific address. Zero or a
                    ' negative id prints only the billing customer's name.
                    If TestataFattura.IndirizzoClieFatt > 0 Then

                        Dim IndirizzoClienteFatturazione As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, TestataFattura.IndirizzoClieFatt)

                        ' Address block layout: name, then "Via, Civico", then "CAP Localita
                        ' Provincia", then the country description, separated by
                        ' Environment.NewLine. For example, a street "Roma" with number "10"
                        ' becomes the line "Roma, 10".
                        Dim FormattazioneTableClienteIndirizzo As String = AnagraficaElementiCliFatt.RagioneSociale & System.Environment.NewLine & IndirizzoClienteFatturazione.Via & ", " & IndirizzoClienteFatturazione.Civico
                        FormattazioneTableClienteIndirizzo = FormattazioneTableClienteIndirizzo & System.Environment.NewLine & IndirizzoClienteFatturazione.CAP & " " & IndirizzoClienteFatturazione.Localita & " " & IndirizzoClienteFatturazione.Provincia
                        ' The country code is translated through an_nazioni. A missing description
                        ' becomes "" through & "", leaving an empty last line rather than failing.
                        FormattazioneTableClienteIndirizzo = FormattazioneTableClienteIndirizzo & System.Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoClienteFatturazione.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString


                        .AddContent(FormattazioneTableClienteIndirizzo)
                    Else
                        ' Without an address id the box contains the name alone, with no address
                        ' lines.
                        .AddContent(AnagraficaElementiCliFatt.RagioneSociale)
                    End If
                End With

                c4 = h4.AddCell
                c4.Paddings.Vertical = 2
                c4.Paddings.Horizontal = 5
                c4.Width = New Siberix.Report.RelativeWidth(50)
                c4.Borders.Right = New Siberix.Report.Border(Pens.Black)
                With c4.AddText

                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tB8Bianco
                    ' Three-way choice for the alternative box. A single shipping reference with a
                    ' positive shipping-address id prints that address. Otherwise, if the
                    ' intestatario has any addresses, the first one is printed. Otherwise only the
                    ' intestatario name is printed.
                    If TestataFattura.RifClieSped.Split(",").Count = 1 AndAlso TestataFattura.IndirizzoClieSped > 0 Then

                        ' The name comes from AnagraficaElementiClieSpe, which may be the billing
                        ' customer through the fallback above, while the street lines come from
                        ' the shipping address id.
                        Dim IndirizzoClienteSpedizione As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(TestataFattura.IndirizzoClieSped)

                        Dim FormattazioneTableClienteIndirizzoSped As String = AnagraficaElementiClieSpe.RagioneSociale & System.Environment.NewLine & IndirizzoClienteSpedizione.Via & ", " & IndirizzoClienteSpedizione.Civico
                        FormattazioneTableClienteIndirizzoSped = FormattazioneTableClienteIndirizzoSped & System.Environment.NewLine & IndirizzoClienteSpedizione.CAP & " " & IndirizzoClienteSpedizione.Localita & " " & IndirizzoClienteSpedizione.Provincia
                        FormattazioneTableClienteIndirizzoSped = FormattazioneTableClienteIndirizzoSped & System.Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoClienteSpedizione.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString


                        .AddContent(FormattazioneTableClienteIndirizzoSped)
                    ElseIf AnagraficaElementiIntestatario.Indirizzi.Count > 0 Then

                        ' Indirizzi(0) is safe here only because the ElseIf has already checked
                        ' that the list has at least one entry.
                        Dim IndirizzoIntestarioSpedizione As PWKernel.FunzioniElementi.AnagraficaIndirizzo = AnagraficaElementiIntestatario.Indirizzi(0)
                        Dim FormattazioneTableIntestarioIndirizzoSped As String = AnagraficaElementiIntestatario.RagioneSociale & System.Environment.NewLine & IndirizzoIntestarioSpedizione.Via & ", " & IndirizzoIntestarioSpedizione.Civico
                        FormattazioneTableIntestarioIndirizzoSped = FormattazioneTableIntestarioIndirizzoSped & System.Environment.NewLine & IndirizzoIntestarioSpedizione.CAP & " " & IndirizzoIntestarioSpedizione.Localita & " " & IndirizzoIntestarioSpedizione.Provincia
                        FormattazioneTableIntestarioIndirizzoSped = FormattazioneTableIntestarioIndirizzoSped & System.Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoIntestarioSpedizione.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString


                        .AddContent(FormattazioneTableIntestarioIndirizzoSped)

                    Else
                        ' Last fallback: the name followed by a newline, with no address lines.
                        Dim FormattazioneTableIntestarioIndirizzoSped As String = AnagraficaElementiIntestatario.RagioneSociale & System.Environment.NewLine

                        .AddContent(FormattazioneTableIntestarioIndirizzoSped)

                    End If

                End With
            End With

            ' Second table, stacked under the first one. Each row defines its own cells, and the
            ' widths within each row add up to 100.
            TableIntestazione = c.AddTable

            With TableIntestazione

                ' Caption row: 18 + 22 + 30 + 30 = 100. Only the first cell draws a left border;
                ' the others rely on their neighbour's right border.
                Dim h3 As Siberix.Report.Table.IRow = TableIntestazione.AddRow

                Dim c3 As Siberix.Report.Table.ICell = h3.AddCell
                c3.Paddings.Vertical = 2
                c3.Paddings.Horizontal = 3
                c3.Width = New Siberix.Report.RelativeWidth(18)
                c3.Borders.Right = New Siberix.Report.Border(Pens.Black)
                c3.Borders.Top = New Siberix.Report.Border(Pens.Black)
                c3.Borders.Left = New Siberix.Report.Border(Pens.Black)
                With c3.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tLow
                    .AddContent("CLIENTE / COSTUMER")
                End With

                c3 = h3.AddCell
                c3.Paddings.Vertical = 2
                c3.Paddings.Horizontal = 3
                c3.Width = New Siberix.Report.RelativeWidth(22)
                c3.Borders.Right = New Siberix.Report.Border(Pens.Black)
                c3.Borders.Top = New Siberix.Report.Border(Pens.Black)
                With c3.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tLow
                    .AddContent("CAUSALE / CAUSAL")
                End With

                c3 = h3.AddCell
                c3.Paddings.Vertical = 2
                c3.Paddings.Horizontal = 3
                c3.Width = New Siberix.Report.RelativeWidth(30)
                c3.Borders.Right = New Siberix.Report.Border(Pens.Black)
                c3.Borders.Top = New Siberix.Report.Border(Pens.Black)
                With c3.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tLow
                    .AddContent("NUMERO FATTURA / INVOICE NUMBER")
                End With

                c3 = h3.AddCell
                c3.Paddings.Vertical = 2
                c3.Paddings.Horizontal = 3
                c3.Width = New Siberix.Report.RelativeWidth(30)
                c3.Borders.Right = New Siberix.Report.Border(Pens.Black)
                c3.Borders.Top = New Siberix.Report.Border(Pens.Black)
                With c3.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tLow
                    .AddContent("DATA FATTURA / INVOICE DATE")
                End With


                ' The value row mirrors the caption widths and has no top border, so each value
                ' sits in the same box as its caption.
                Dim h4 As Siberix.Report.Table.IRow = TableIntestazione.AddRow

                Dim c4 As Siberix.Report.Table.ICell = h4.AddCell
                c4.Paddings.Vertical = 2
                c4.Paddings.Horizontal = 3
                c4.Width = New Siberix.Report.RelativeWidth(18)
                c4.Borders.Right = New Siberix.Report.Border(Pens.Black)
                c4.Borders.Left = New Siberix.Report.Border(Pens.Black)
                With c4.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tB8Bianco

                    ' The intestatario code is printed as stored, not its company name.
                    .AddContent(TestataFattura.IntestatarioOriginale)
                End With


                c4 = h4.AddCell
                c4.Paddings.Vertical = 2
                c4.Paddings.Horizontal = 3
                c4.Width = New Siberix.Report.RelativeWidth(22)
                c4.Borders.Right = New Siberix.Report.Border(Pens.Black)
                With c4.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tB8Bianco
                    ' The causal description is looked up only for a non-blank code. Unlike the
                    ' other value cells, a blank code adds no content at all, not even a space.
                    If (TestataFattura.Causale & "").Trim <> "" Then
                        .AddContent((Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
                    End If
                End With

                c4 = h4.AddCell
                c4.Paddings.Vertical = 2
                c4.Paddings.Horizontal = 3
                c4.Width = New Siberix.Report.RelativeWidth(30)
                c4.Borders.Right = New Siberix.Report.Border(Pens.Black)
                With c4.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tB8Bianco

                    .AddContent(TestataFattura.NumeroFattura)
                End With

                c4 = h4.AddCell
                c4.Paddings.Vertical = 2
                c4.Paddings.Horizontal = 3
                c4.Width = New Siberix.Report.RelativeWidth(30)
                c4.Borders.Right = New Siberix.Report.Border(Pens.Black)
                With c4.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tB8Bianco
                    ' DataFattura is stored as a yyyyMMdd string and is parsed with an invariant
                    ' DateTimeFormatInfo. In the output pattern the "/" is the current culture's
                    ' date separator, not a fixed slash.
                    If Utility.IsDate(TestataFattura.DataFattura) Then
                        .AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                    Else
                        ' A single space is added instead of nothing when the date is not valid,
                        ' so the cell still gets text content.
                        .AddContent(" ")
                    End If
                End With

                ' Caption row for payment, delivery and shipping terms: 40 + 30 + 30 = 100.
                Dim h5 As Siberix.Report.Table.IRow = TableIntestazione.AddRow

                Dim c5 As Siberix.Report.Table.ICell = h5.AddCell
                c5.Paddings.Vertical = 2
                c5.Paddings.Horizontal = 3
                c5.Width = New Siberix.Report.RelativeWidth(40)
                c5.Borders.Right = New Siberix.Report.Border(Pens.Black)
                c5.Borders.Top = New Siberix.Report.Border(Pens.Black)
                c5.Borders.Left = New Siberix.Report.Border(Pens.Black)
                With c5.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tLow
                    .AddContent("MODALITA' DI PAGAMENTO / PAYMENT TERMS")
                End With

                c5 = h5.AddCell
                c5.Paddings.Vertical = 2
                c5.Paddings.Horizontal = 3
                c5.Width = New Siberix.Report.RelativeWidth(30)
                c5.Borders.Right = New Siberix.Report.Border(Pens.Black)
                c5.Borders.Top = New Siberix.Report.Border(Pens.Black)
                With c5.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tLow
                    .AddContent("MODALITA CONSEGNA")

                End With

                c5 = h5.AddCell
                c5.Paddings.Vertical = 2
                c5.Paddings.Horizontal = 3
                c5.Width = New Siberix.Report.RelativeWidth(30)
                c5.Borders.Right = New Siberix.Report.Border(Pens.Black)
                c5.Borders.Top = New Siberix.Report.Border(Pens.Black)
                With c5.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tLow
                    .AddContent("MODALITA SPEDIZIONE")
                End With


                ' These value cells also draw a bottom border, which closes this group of boxes.
                ' The next caption row draws its own top border as well.
                Dim h6 As Siberix.Report.Table.IRow = TableIntestazione.AddRow


                Dim c6 As Siberix.Report.Table.ICell = h6.AddCell
                c6.Paddings.Vertical = 2
                c6.Paddings.Horizontal = 3
                c6.Width = New Siberix.Report.RelativeWidth(40)
                c6.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
                c6.Borders.Right = New Siberix.Report.Border(Pens.Black)
                c6.Borders.Left = New Siberix.Report.Border(Pens.Black)
                With c6.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tB8Bianco

                    ' Each of the three terms is printed as its description from its own code
                    ' table (an_modpag, an_modcons, an_modsped), or as a single space when the
                    ' code is blank.
                    If (TestataFattura.ModalitaPagamento & "").Trim <> "" Then
                        .AddContent((Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
                    Else
                        .AddContent(" ")
                    End If
                End With

                c6 = h6.AddCell
                c6.Paddings.Vertical = 2
                c6.Paddings.Horizontal = 3
                c6.Width = New Siberix.Report.RelativeWidth(30)
                c6.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
                c6.Borders.Right = New Siberix.Report.Border(Pens.Black)
                With c6.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tB8Bianco
                    If (TestataFattura.ModalitaConsegna & "").Trim <> "" Then
                        .AddContent((Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
                    Else
                        .AddContent(" ")

                    End If

                End With

                c6 = h6.AddCell
                c6.Paddings.Vertical = 2
                c6.Paddings.Horizontal = 3
                c6.Width = New Siberix.Report.RelativeWidth(30)
                c6.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
                c6.Borders.Right = New Siberix.Report.Border(Pens.Black)
                With c6.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tB8Bianco
                    If (TestataFattura.ModalitaSpedizione & "").Trim <> "" Then
                        .AddContent((Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
                    Else
                        .AddContent(" ")

                    End If
                End With


                ' Caption row for logistics and tax data, with six cells: 10 + 10 + 20 + 30 + 10 +
                ' 20 = 100.
                Dim h8 As Siberix.Report.Table.IRow = TableIntestazione.AddRow

                Dim c8 As Siberix.Report.Table.ICell = h8.AddCell
                c8.Paddings.Vertical = 2
                c8.Paddings.Horizontal = 3
                c8.Width = New Siberix.Report.RelativeWidth(10)
                c8.Borders.Right = New Siberix.Report.Border(Pens.Black)
                c8.Borders.Top = New Siberix.Report.Border(Pens.Black)
                c8.Borders.Left = New Siberix.Report.Border(Pens.Black)
                With c8.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tLow
                    .AddContent("PESO / PESO")
                End With

                c8 = h8.AddCell
                c8.Paddings.Vertical = 2
                c8.Paddings.Horizontal = 3
                c8.Width = New Siberix.Report.RelativeWidth(10)
                c8.Borders.Right = New Siberix.Report.Border(Pens.Black)
                c8.Borders.Top = New Siberix.Report.Border(Pens.Black)
                With c8.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tLow
                    .AddContent("COLLI")
                End With

                c8 = h8.AddCell
                c8.Paddings.Vertical = 2
                c8.Paddings.Horizontal = 3
                c8.Width = New Siberix.Report.RelativeWidth(20)
                c8.Borders.Right = New Siberix.Report.Border(Pens.Black)
                c8.Borders.Top = New Siberix.Report.Border(Pens.Black)
                With c8.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tLow
                    .AddContent("VETTORE")
                End With

                c8 = h8.AddCell
                c8.Paddings.Vertical = 2
                c8.Paddings.Horizontal = 3
                c8.Width = New Siberix.Report.RelativeWidth(30)
                c8.Borders.Right = New Siberix.Report.Border(Pens.Black)
                c8.Borders.Top = New Siberix.Report.Border(Pens.Black)
                With c8.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tLow
                    .AddContent("ASPETTO BENI")
                End With

                c8 = h8.AddCell
                c8.Paddings.Vertical = 2
                c8.Paddings.Horizontal = 3
                c8.Width = New Siberix.Report.RelativeWidth(10)
                c8.Borders.Right = New Siberix.Report.Border(Pens.Black)
                c8.Borders.Top = New Siberix.Report.Border(Pens.Black)
                With c8.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tLow
                    .AddContent("P.IVA")
                End With



                c8 = h8.AddCell
                c8.Paddings.Vertical = 2
                c8.Paddings.Horizontal = 3
                c8.Width = New Siberix.Report.RelativeWidth(20)
                c8.Borders.Right = New Siberix.Report.Border(Pens.Black)
                c8.Borders.Top = New Siberix.Report.Border(Pens.Black)
                With c8.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tLow
                    .AddContent("COD.FIS.")
                End With


                ' This value row closes the whole grid with bottom borders. Weight, parcels and
                ' carrier are right-aligned; the tax codes are centred.
                Dim h9 As Siberix.Report.Table.IRow = TableIntestazione.AddRow

                Dim c9 As Siberix.Report.Table.ICell = h9.AddCell
                c9.Paddings.Vertical = 2
                c9.Paddings.Horizontal = 3
                c9.Width = New Siberix.Report.RelativeWidth(10)
                c9.Borders.Left = New Siberix.Report.Border(Pens.Black)
                c9.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
                c9.Borders.Right = New Siberix.Report.Border(Pens.Black)
                With c9.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Far
                    .Style = tB8Bianco

                    ' "N2" formats with group separators and two decimals in the current culture.
                    ' For example, 1234.5 becomes "1,234.50 KG" under en-US and "1.234,50 KG"
                    ' under it-IT.
                    .AddContent((TestataFattura.PesoNetto).ToString("N2") & " KG")

                End With

                c9 = h9.AddCell
                c9.Paddings.Vertical = 2
                c9.Paddings.Horizontal = 3
                c9.Width = New Siberix.Report.RelativeWidth(10)
                c9.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
                c9.Borders.Right = New Siberix.Report.Border(Pens.Black)

                With c9.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Far
                    .Style = tB8Bianco

                    ' Colli is a string parsed with the current culture, then shown with two
                    ' decimals, so "3" prints as "3.00". Text that does not parse throws, and the
                    ' Catch then leaves out the carrier, appearance and tax cells of this row.
                    .AddContent((Decimal.Parse(TestataFattura.Colli)).ToString("N2"))

                End With

                c9 = h9.AddCell
                c9.Paddings.Vertical = 2
                c9.Paddings.Horizontal = 3
                c9.Width = New Siberix.Report.RelativeWidth(20)
                c9.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
                c9.Borders.Right = New Siberix.Report.Border(Pens.Black)
                With c9.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Far
                    .Style = tB8Bianco

                    ' The carrier value is always a blank space; no carrier field is read.
                    .AddContent(" ")

                End With

                c9 = h9.AddCell
                c9.Paddings.Vertical = 2
                c9.Paddings.Horizontal = 3
                c9.Width = New Siberix.Report.RelativeWidth(30)
                c9.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
                c9.Borders.Right = New Siberix.Report.Border(Pens.Black)
                With c9.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Near
                    .Style = tB8Bianco

                    ' Up to two goods-appearance codes are each translated through an_aspbeni. A
                    ' blank code adds nothing for its line.
                    If (TestataFattura.AspettoEsterioreDeiBeni1 & "").Trim <> "" Then .AddContent((Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni1, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
                    ' The newline is added unconditionally, so the second description is always on
                    ' a second line, even when the first code is blank.
                    .AddContent(System.Environment.NewLine)
                    If (TestataFattura.AspettoEsterioreDeiBeni2 & "").Trim <> "" Then .AddContent((Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni2, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
                End With

                c9 = h9.AddCell
                c9.Paddings.Vertical = 2
                c9.Paddings.Horizontal = 3
                c9.Width = New Siberix.Report.RelativeWidth(10)
                c9.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
                c9.Borders.Right = New Siberix.Report.Border(Pens.Black)
                With c9.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Center
                    .Style = tB8Bianco
                    ' The VAT number comes from the intestatario, not from the billing customer
                    ' shown in the address box. An empty value or the literal "0" prints a space
                    ' instead.
                    If AnagraficaElementiIntestatario.PartitaIVA.ToString <> "" AndAlso AnagraficaElementiIntestatario.PartitaIVA.ToString <> "0" Then .AddContent(AnagraficaElementiIntestatario.PartitaIVA) Else .AddContent(" ")
                End With


                c9 = h9.AddCell
                c9.Paddings.Vertical = 2
                c9.Paddings.Horizontal = 3
                c9.Width = New Siberix.Report.RelativeWidth(20)
                c9.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
                c9.Borders.Right = New Siberix.Report.Border(Pens.Black)
                With c9.AddText
                    .Alignment.Horizontal = Siberix.Report.Alignment.Center
                    .Style = tB8Bianco
                    ' The fiscal code follows the same rule as the VAT number: it is taken from
                    ' the intestatario, and an empty value or "0" becomes a blank space.
                    If AnagraficaElementiIntestatario.CodiceFiscale.ToString <> "" AndAlso AnagraficaElementiIntestatario.CodiceFiscale.ToString <> "0" Then .AddContent(AnagraficaElementiIntestatario.CodiceFiscale) Else .AddContent(" ")
                End With

            End With

        Catch ex As Exception
            ' The exception is recorded together with the current Login.Utente and not rethrown.
            ' Tables and cells already added to the header remain, so a failure partway through
            ' yields a partial header rather than an error for the caller.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
