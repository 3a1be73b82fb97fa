' Builds two parts of a sales-invoice PDF with the Siberix report library, both writing into a
' main table that the caller supplies. The header method loads the billing customer over the ODBC
' connection. It then fills the main table's repeating header with nested tables: a top band with
' title, number, date, a fixed salutation and the billing name and address, and a boxed second
' band with customer codes, shipping and delivery modes and the destination address. The
' line-items method adds one row with its own table and hands the headings, item rows and divider
' to other methods of the class. Captions come from the shared Language dictionary when it holds
' the key, otherwise from a built-in text. Header errors are only logged, while line-item errors
' are logged and rethrown.
Imports Siberix.Report
Imports Microsoft.VisualBasic
Imports System.Collections.Generic
Imports System.Data.Odbc
Imports Siberix.Report.Table
Imports Siberix.Report.Text

Partial Public Class StampaFattura

    ''' <summary>
    ''' Fills the header of TablePrincipale for one invoice. Two customer records feed it: the one
    ''' reloaded here from TestataFatturaVendita.ClienteFatturazione supplies the billing name,
    ''' billing address, VAT and fiscal codes, while the Intestatario argument supplies the printed
    ''' customer code and the fallback destination address. Any exception, including the one thrown
    ''' for a missing customer, is caught and logged and is not rethrown, so the caller goes on with
    ''' a header that stops wherever the failure happened.
    ''' </summary>
    Private Sub Cyvinor_GeneraDocumentoPDF_DatiDoc_Intestazione(ByRef DBData As OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFatturaVendita As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            'Prelevo Anagrafico dalla Banca Dati
            Dim AnagraficaIntestatario As PWKernel.FunzioniElementi.AnagraficaElementi
            ' The customer is loaded with principal addresses only, so the billing-address
            ' fallback further down can only pick among those addresses.
            AnagraficaIntestatario = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFatturaVendita.ClienteFatturazione, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.SoloPrincipali, False, True, False, False, False)
            ' A record with a blank code counts as not found. The exception is caught by this
            ' method's own Catch, so nothing of the header is built, but the error reaches the
            ' log.
            If (AnagraficaIntestatario.Codice Is Nothing OrElse AnagraficaIntestatario.Codice.Trim = "") Then Throw New Exception("er_PrelevaAnagraficaElementi")

            ' Four text styles are shared by every cell below: bold 11 pt for the title, bold 8 pt
            ' for captions and emphasised values, plain 8 pt for ordinary values, and a 5 pt style
            ' that no cell here uses.
            Dim Style_TitoloDoc As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 11, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style_Riferimento As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style_NomeCampo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim Style_NuovoSpazio As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)

            ' Setting Repeat on the main table's header makes the whole customer block, built
            ' entirely inside this header, print again on every page the table spans.
            Dim RowHeader As Siberix.Report.Table.IHeader = TablePrincipale.Header
            RowHeader.Repeat = True

            '-------------------------------------------------------------------
            Dim CellHeader As Siberix.Report.Table.ICell = RowHeader.AddCell

            '------------------------------
            Dim TableSXHeader As Siberix.Report.Table.ITable = CellHeader.AddTable
            ' The outer table has two rows. The first row is title/number/date, salutation, and
            ' billing name and address, with relative widths 40, 20 and 40. The second row is the
            ' boxed block of codes, modes and destination, with widths 30, 30 and 40.
            Dim RowHeaderSX As Siberix.Report.Table.IRow = TableSXHeader.AddRow

            '-------------------------------------------------------------------
            Dim CellHeaderSX1 As Siberix.Report.Table.ICell = RowHeaderSX.AddCell
            ' Relative widths are shares of the row they sit in, so 40 here means 40 of the 100
            ' units summed by this row's three cells.
            CellHeaderSX1.Width = New Siberix.Report.RelativeWidth(40)

            Dim TableSX1Header As Siberix.Report.Table.ITable = CellHeaderSX1.AddTable
            Dim RowHeaderSX1 As Siberix.Report.Table.IRow = TableSX1Header.AddRow

            Dim CellHeaderSX11 As Siberix.Report.Table.ICell = RowHeaderSX1.AddCell
            ' Inside this nested table the title row has a single full-width cell. The number and
            ' date rows below split into a 20-unit caption and an 80-unit value.
            CellHeaderSX11.Width = New Siberix.Report.RelativeWidth(100)
            CellHeaderSX11.Paddings.Top = 5
            CellHeaderSX11.Paddings.Left = 5

            ' The title text chosen below depends on the type code of the invoice's causale, and
            ' for some types also on the causale code itself and the PreFattura flag.
            Dim TextTitolo As Siberix.Report.Text.IText = CellHeaderSX11.AddText
            TextTitolo.Alignment.Horizontal = 0
            TextTitolo.Alignment.Vertical = 6
            TextTitolo.Style = Style_TitoloDoc

            ' The type code is looked up in an_causaliven by the causale code. Appending an empty
            ' string turns a Nothing result into "", which then falls into the final Else branch.
            Dim TipoCausale As String = Utility.GetCodeValue(DBData, "an_causaliven", TestataFatturaVendita.Causale, "CODICE", "TIPOCAUSALE", True, Nothing, "", -1) & ""
            ' The type decides the title. "A" gives the advance-invoice title and "N" gives the
            ' credit-note title. "V" and any unknown or empty type first check for causale "036"
            ' (debit note), then the PreFattura flag, and otherwise print the sales-invoice title.
            ' "O" skips the "036" check.
            If TipoCausale = "A" Then 'FattAcconto
                If (Language.ContainsKey("scammdoc_acconto")) Then
                    TextTitolo.AddContent(Language("scammdoc_acconto"))
                Else
                    TextTitolo.AddContent("FATTURA ACCONTO")
                End If
            ElseIf TipoCausale = "V" Then 'Vendita
                ' Inside type "V", causale "036" wins over the PreFattura flag, so a pre-invoice
                ' with that causale is still titled as a debit note.
                If (TestataFatturaVendita.Causale = "036") Then 'Nota di Debito
                    If (Language.ContainsKey("scammdoc_notadebito")) Then
                        TextTitolo.AddContent(Language("scammdoc_notadebito"))
                    Else
                        TextTitolo.AddContent("NOTA DEBITO")
                    End If
                ElseIf (TestataFatturaVendita.PreFattura = True) Then 'PrefattVendita
                    If (Language.ContainsKey("scammdoc_prefatturavendita")) Then
                        TextTitolo.AddContent(Language("scammdoc_prefatturavendita"))
                    Else
                        TextTitolo.AddContent("PREFATTURA VENDITA")
                    End If
                Else 'FattVendita
                    If (Language.ContainsKey("scammdoc_fatturavendita")) Then
                        TextTitolo.AddContent(Language("scammdoc_fatturavendita"))
                    Else
                        TextTitolo.AddContent("FATTURA VENDITA")
                    End If
                End If
            ElseIf TipoCausale = "N" Then 'Nota di Credito
                ' The credit-note title depends on the type code alone; neither the causale code
                ' nor PreFattura is checked here.
                If (Language.ContainsKey("scammdoc_notacredito")) Then
                    TextTitolo.AddContent(Language("scammdoc_notacredito"))
                Else
                    TextTitolo.AddContent("NOTA CREDITO")
                End If
            ElseIf TipoCausale = "O" Then 'Altro
                ' For type "O" the causale is never compared with "036", so only PreFattura
                ' chooses between the pre-invoice and sales-invoice titles.
                If (TestataFatturaVendita.PreFattura = True) Then 'PrefattVendita
                    If (Language.ContainsKey("scammdoc_prefatturavendita")) Then
                        TextTitolo.AddContent(Language("scammdoc_prefatturavendita"))
                    Else
                        TextTitolo.AddContent("PREFATTURA VENDITA")
                    End If
                Else 'FattVendita
                    If (Language.ContainsKey("scammdoc_fatturavendita")) Then
                        TextTitolo.AddContent(Language("scammdoc_fatturavendita"))
                    Else
                        TextTitolo.AddContent("FATTURA VENDITA")
                    End If
                End If
            Else
                ' This branch repeats the "V" logic, so an unrecognised or missing type code still
                ' gets a debit-note, pre-invoice or sales-invoice title.
                If (TestataFatturaVendita.Causale = "036") Then 'Nota di Debito
                    If (Language.ContainsKey("scammdoc_notadebito")) Then
                        TextTitolo.AddContent(Language("scammdoc_notadebito"))
                    Else
                        TextTitolo.AddContent("NOTA DEBITO")
                    End If
                ElseIf (TestataFatturaVendita.PreFattura = True) Then 'PrefattVendita
                    If (Language.ContainsKey("scammdoc_prefatturavendita")) Then
                        TextTitolo.AddContent(Language("scammdoc_prefatturavendita"))
                    Else
                        TextTitolo.AddContent("PREFATTURA VENDITA")
                    End If
                Else 'FattVendita
                    If (Language.ContainsKey("scammdoc_fatturavendita")) Then
                        TextTitolo.AddContent(Language("scammdoc_fatturavendita"))
                    Else
                        TextTitolo.AddContent("FATTURA VENDITA")
                    End If
                End If
            End If

            ' Each further row reuses the same cell and text variables. Once a row is added, the
            ' earlier row keeps its own objects, so reassigning the variables does not change
            ' anything already laid out.
            RowHeaderSX1 = TableSX1Header.AddRow
            CellHeaderSX11 = RowHeaderSX1.AddCell
            CellHeaderSX11.Width = New Siberix.Report.RelativeWidth(20)
            CellHeaderSX11.Paddings.Top = 5
            CellHeaderSX11.Paddings.Left = 5
            TextTitolo = CellHeaderSX11.AddText
            TextTitolo.Alignment.Horizontal = 0
            TextTitolo.Alignment.Vertical = 6
            TextTitolo.Style = Style_Riferimento
            If (Language.ContainsKey("scammdoc_numero")) Then
                TextTitolo.AddContent(Language("scammdoc_numero"))
            Else
                TextTitolo.AddContent("Numero")
            End If

            CellHeaderSX11 = RowHeaderSX1.AddCell
            CellHeaderSX11.Width = New Siberix.Report.RelativeWidth(80)
            CellHeaderSX11.Paddings.Top = 5
            CellHeaderSX11.Paddings.Left = 5
            TextTitolo = CellHeaderSX11.AddText
            TextTitolo.Alignment.Horizontal = 0
            TextTitolo.Alignment.Vertical = 6
            TextTitolo.Style = Style_NomeCampo
            ' DataFattura is compared as a yyyyMMdd number (it is parsed with that pattern below).
            ' Invoices dated from 2013 onward print NumeroFattura unchanged; older ones go through
            ' the else branch.
            If (TestataFatturaVendita.DataFattura > 20130000) Then
                TextTitolo.AddContent(TestataFatturaVendita.NumeroFattura)
            Else
                ' For older invoices the first two characters are dropped and the rest is parsed
                ' as an integer, which strips leading zeros: "12000045" becomes "000045" and then
                ' "45". A number shorter than two characters, or a remainder that is not an
                ' integer, throws here. The Catch then logs it and the rest of the header is not
                ' built.
                Dim NumeroFattura As String = TestataFatturaVendita.NumeroFattura.Remove(0, 2)
                TextTitolo.AddContent(Integer.Parse(NumeroFattura).ToString)
            End If

            RowHeaderSX1 = TableSX1Header.AddRow
            CellHeaderSX11 = RowHeaderSX1.AddCell
            CellHeaderSX11.Width = New Siberix.Report.RelativeWidth(20)
            CellHeaderSX11.Paddings.Top = 2
            CellHeaderSX11.Paddings.Left = 5
            CellHeaderSX11.Paddings.Bottom = 5
            TextTitolo = CellHeaderSX11.AddText
            TextTitolo.Alignment.Horizontal = 0
            TextTitolo.Alignment.Vertical = 6
            TextTitolo.Style = Style_Riferimento
            If (Language.ContainsKey("scammdoc_data")) Then
                TextTitolo.AddContent(Language("scammdoc_data"))
            Else
                TextTitolo.AddContent("Data")
            End If

            CellHeaderSX11 = RowHeaderSX1.AddCell
            CellHeaderSX11.Width = New Siberix.Report.RelativeWidth(80)
            CellHeaderSX11.Paddings.Top = 2
            CellHeaderSX11.Paddings.Left = 5
            CellHeaderSX11.Paddings.Bottom = 5
            TextTitolo = CellHeaderSX11.AddText
            TextTitolo.Alignment.Horizontal = 0
            TextTitolo.Alignment.Vertical = 6
            TextTitolo.Style = Style_Riferimento
            ' The date prints as dd/MM/yyyy only when Utility.IsDate accepts the value. Otherwise
            ' a single space still gives the value cell its line, so the date caption keeps its
            ' row.
            If (Utility.IsDate(TestataFatturaVendita.DataFattura)) Then
                ' The value is parsed with the exact pattern yyyyMMdd, for example 20140315
                ' becomes 15/03/2014. The format info passed in is a new invariant-style instance,
                ' so the current culture does not affect parsing.
                Dim DataReg As Date = Date.ParseExact(TestataFatturaVendita.DataFattura, "yyyyMMdd", New Globalization.DateTimeFormatInfo)  'Inizio Giorno 
                TextTitolo.AddContent(DataReg.ToString("dd/MM/yyyy"))
            Else
                TextTitolo.AddContent(" ")
            End If


            '------------------------------------------------------------------------------
            CellHeaderSX1 = RowHeaderSX.AddCell
            ' The middle cell of the top band holds only the fixed "Spettabile" label. Unlike
            ' every other caption here, it is not looked up in Language.
            CellHeaderSX1.Width = New Siberix.Report.RelativeWidth(20)
            CellHeaderSX1.Paddings.Top = 5
            CellHeaderSX1.Paddings.Left = 5

            TextTitolo = CellHeaderSX1.AddText
            TextTitolo.Alignment.Horizontal = 2
            TextTitolo.Alignment.Vertical = 6
            TextTitolo.Style = Style_Riferimento
            TextTitolo.AddContent("Spettabile")

            '-------------------------------------------------------------------
            CellHeaderSX1 = RowHeaderSX.AddCell
            ' The billing block has two rows: the company name from the reloaded customer record,
            ' then its address.
            CellHeaderSX1.Width = New Siberix.Report.RelativeWidth(40)

            Dim TableSX1Header2 As Siberix.Report.Table.ITable = CellHeaderSX1.AddTable
            Dim RowHeaderSX12 As Siberix.Report.Table.IRow = TableSX1Header2.AddRow

            CellHeaderSX11 = RowHeaderSX12.AddCell
            CellHeaderSX11.Width = New Siberix.Report.RelativeWidth(100)
            CellHeaderSX11.Paddings.Top = 5
            CellHeaderSX11.Paddings.Left = 5

            TextTitolo = CellHeaderSX11.AddText
            TextTitolo.Alignment.Horizontal = 0
            TextTitolo.Alignment.Vertical = 6
            TextTitolo.Style = Style_Riferimento
            ' RagioneSociale comes from the record loaded from ClienteFatturazione, not from the
            ' Intestatario argument.
            TextTitolo.AddContent(AnagraficaIntestatario.RagioneSociale)
            '------------Indirizzo invio fatture------------
            RowHeaderSX12 = TableSX1Header2.AddRow
            CellHeaderSX11 = RowHeaderSX12.AddCell
            CellHeaderSX11.Width = New Siberix.Report.RelativeWidth(100)
            CellHeaderSX11.Paddings.Top = 5
            CellHeaderSX11.Paddings.Left = 5
            CellHeaderSX11.Paddings.Bottom = 5

            TextTitolo = CellHeaderSX11.AddText
            TextTitolo.Alignment.Horizontal = 0
            TextTitolo.Alignment.Vertical = 6
            TextTitolo.Style = Style_NomeCampo

            ' The billing address is chosen in order of priority. A positive IndirizzoClieFatt id
            ' loads that specific address; otherwise the first principal address of the billing
            ' customer is used; with neither, the cell gets no text.
            If (TestataFatturaVendita.IndirizzoClieFatt > 0) Then
                'Prelevo Dati Sede Fatturazione di Testata
                Dim IndirizzoAllegato As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, TestataFatturaVendita.IndirizzoClieFatt)

                Dim StringaIndirizzo As String = ""
                ' Each address is built as three lines: "street, number", then "postcode town
                ' province", then the country description looked up in an_nazioni. Every line
                ' starts with a newline, so the text opens with an empty line under the company
                ' name.
                StringaIndirizzo &= System.Environment.NewLine & IndirizzoAllegato.Via & ", " & IndirizzoAllegato.Civico
                StringaIndirizzo &= System.Environment.NewLine & IndirizzoAllegato.CAP & " " & IndirizzoAllegato.Localita & " " & IndirizzoAllegato.Provincia
                StringaIndirizzo &= System.Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoAllegato.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""

                TextTitolo.AddContent(StringaIndirizzo)
            ElseIf (AnagraficaIntestatario.Indirizzi.Count > 0) Then
                ' Item(0) is taken only after the Count check above, so an empty address list
                ' never reaches this line.
                Dim AnIndirizzoAllegato As PWKernel.FunzioniElementi.AnagraficaIndirizzo = AnagraficaIntestatario.Indirizzi.Item(0)
                'Prelevo Dati Sede Fatturazione X Proforma Allegato
                Dim StringaIndirizzo As String = ""
                StringaIndirizzo &= System.Environment.NewLine & AnIndirizzoAllegato.Via & ", " & AnIndirizzoAllegato.Civico
                StringaIndirizzo &= System.Environment.NewLine & AnIndirizzoAllegato.CAP & " " & AnIndirizzoAllegato.Localita & " " & AnIndirizzoAllegato.Provincia
                StringaIndirizzo &= System.Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", AnIndirizzoAllegato.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""

                TextTitolo.AddContent(StringaIndirizzo)
            End If
            '--------------------------------------------------------------------------------

            '-------------------------------------------------------------------
            '##########################################
            '-------------------------------------------------------------------
            RowHeaderSX = TableSXHeader.AddRow
            ' The second band draws one box across three cells. This cell has top, bottom and left
            ' borders, the middle one top and bottom, and the last one top, bottom and right, so
            ' no vertical lines separate the three inner blocks.
            CellHeaderSX1 = RowHeaderSX.AddCell
            CellHeaderSX1.Width = New Siberix.Report.RelativeWidth(30)
            CellHeaderSX1.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderSX1.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderSX1.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Dim TableSX2Header As Siberix.Report.Table.ITable = CellHeaderSX1.AddTable
            Dim RowHeaderSX2 As Siberix.Report.Table.IRow = TableSX2Header.AddRow

            CellHeaderSX11 = RowHeaderSX2.AddCell
            CellHeaderSX11.Width = New Siberix.Report.RelativeWidth(100)
            CellHeaderSX11.Paddings.Top = 5
            CellHeaderSX11.Paddings.Left = 5

            TextTitolo = CellHeaderSX11.AddText
            TextTitolo.Alignment.Horizontal = 0
            TextTitolo.Alignment.Vertical = 6
            TextTitolo.Style = Style_Riferimento
            ' The codes block alternates a bold caption row with a plain value row: customer code,
            ' VAT number, then fiscal code. Caption rows use a top padding of 5 and value rows a
            ' top padding of 2, which keeps each value close to its caption.
            If (Language.ContainsKey("scammdoc_codicecliente")) Then
                TextTitolo.AddContent(Language("scammdoc_codicecliente"))
            Else
                TextTitolo.AddContent("scammdoc_codicecliente")
            End If

            RowHeaderSX2 = TableSX2Header.AddRow
            CellHeaderSX11 = RowHeaderSX2.AddCell
            CellHeaderSX11.Width = New Siberix.Report.RelativeWidth(100)
            CellHeaderSX11.Paddings.Top = 2
            CellHeaderSX11.Paddings.Left = 5

            TextTitolo = CellHeaderSX11.AddText
            TextTitolo.Alignment.Horizontal = 0
            TextTitolo.Alignment.Vertical = 6
            TextTitolo.Style = Style_NomeCampo
            ' The customer code is taken from the Intestatario argument, while the VAT and fiscal
            ' codes below come from the record reloaded from ClienteFatturazione.
            TextTitolo.AddContent(Intestatario.Codice)

            RowHeaderSX2 = TableSX2Header.AddRow
            CellHeaderSX11 = RowHeaderSX2.AddCell
            CellHeaderSX11.Width = New Siberix.Report.RelativeWidth(100)
            CellHeaderSX11.Paddings.Top = 5
            CellHeaderSX11.Paddings.Left = 5

            TextTitolo = CellHeaderSX11.AddText
            TextTitolo.Alignment.Horizontal = 0
            TextTitolo.Alignment.Vertical = 6
            TextTitolo.Style = Style_Riferimento
            If (Language.ContainsKey("scammdoc_partitaiva")) Then
                TextTitolo.AddContent(Language("scammdoc_partitaiva"))
            Else
                TextTitolo.AddContent("scammdoc_partitaiva")
            End If

            RowHeaderSX2 = TableSX2Header.AddRow
            CellHeaderSX11 = RowHeaderSX2.AddCell
            CellHeaderSX11.Width = New Siberix.Report.RelativeWidth(100)
            CellHeaderSX11.Paddings.Top = 2
            CellHeaderSX11.Paddings.Left = 5

            TextTitolo = CellHeaderSX11.AddText
            TextTitolo.Alignment.Horizontal = 0
            TextTitolo.Alignment.Vertical = 6
            TextTitolo.Style = Style_NomeCampo
            ' PartitaIVA and CodiceFiscale are printed as stored, with no formatting or
            ' empty-value check.
            TextTitolo.AddContent(AnagraficaIntestatario.PartitaIVA)

            RowHeaderSX2 = TableSX2Header.AddRow
            CellHeaderSX11 = RowHeaderSX2.AddCell
            CellHeaderSX11.Width = New Siberix.Report.RelativeWidth(100)
            CellHeaderSX11.Paddings.Top = 5
            CellHeaderSX11.Paddings.Left = 5

            TextTitolo = CellHeaderSX11.AddText
            TextTitolo.Alignment.Horizontal = 0
            TextTitolo.Alignment.Vertical = 6
            TextTitolo.Style = Style_Riferimento
            If (Language.ContainsKey("scammdoc_codicefiscale")) Then
                TextTitolo.AddContent(Language("scammdoc_codicefiscale"))
            Else
                TextTitolo.AddContent("scammdoc_codicefiscale")
            End If

            RowHeaderSX2 = TableSX2Header.AddRow
            CellHeaderSX11 = RowHeaderSX2.AddCell
            CellHeaderSX11.Width = New Siberix.Report.RelativeWidth(100)
            CellHeaderSX11.Paddings.Top = 2
            CellHeaderSX11.Paddings.Left = 5

            TextTitolo = CellHeaderSX11.AddText
            TextTitolo.Alignment.Horizontal = 0
            TextTitolo.Alignment.Vertical = 6
            TextTitolo.Style = Style_NomeCampo
            TextTitolo.AddContent(AnagraficaIntestatario.CodiceFiscale)

            '-------------------------------------------------------------
            CellHeaderSX1 = RowHeaderSX.AddCell
            ' The modes block shows the description of the shipping mode and of the delivery mode.
            ' Each is looked up by its code in its own table (an_modsped, an_modcons).
            CellHeaderSX1.Width = New Siberix.Report.RelativeWidth(30)
            CellHeaderSX1.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderSX1.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Dim TableSX3Header As Siberix.Report.Table.ITable = CellHeaderSX1.AddTable
            Dim RowHeaderSX3 As Siberix.Report.Table.IRow = TableSX3Header.AddRow

            CellHeaderSX11 = RowHeaderSX3.AddCell
            CellHeaderSX11.Width = New Siberix.Report.RelativeWidth(100)
            CellHeaderSX11.Paddings.Top = 5
            CellHeaderSX11.Paddings.Left = 5

            TextTitolo = CellHeaderSX11.AddText
            TextTitolo.Alignment.Horizontal = 0
            TextTitolo.Alignment.Vertical = 6
            TextTitolo.Style = Style_Riferimento
            If (Language.ContainsKey("scammdoc_modalitaspedizione")) Then
                TextTitolo.AddContent(Language("scammdoc_modalitaspedizione"))
            Else
                TextTitolo.AddContent("scammdoc_modalitaspedizione")
            End If

            RowHeaderSX3 = TableSX3Header.AddRow
            CellHeaderSX11 = RowHeaderSX3.AddCell
            CellHeaderSX11.Width = New Siberix.Report.RelativeWidth(100)
            CellHeaderSX11.Paddings.Top = 2
            CellHeaderSX11.Paddings.Left = 5
            CellHeaderSX11.Paddings.Bottom = 5

            TextTitolo = CellHeaderSX11.AddText
            TextTitolo.Alignment.Horizontal = 0
            TextTitolo.Alignment.Vertical = 6
            TextTitolo.Style = Style_NomeCampo
            ' With no shipping mode code the lookup is skipped and a single space keeps the value
            ' row at text height.
            If (TestataFatturaVendita.ModalitaSpedizione <> "") Then
                TextTitolo.AddContent(Utility.GetCodeValue(DBData, "an_modsped", TestataFatturaVendita.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
            Else
                TextTitolo.AddContent(" ")
            End If

            '--------------------------
            RowHeaderSX3 = TableSX3Header.AddRow
            CellHeaderSX11 = RowHeaderSX3.AddCell
            CellHeaderSX11.Width = New Siberix.Report.RelativeWidth(100)
            CellHeaderSX11.Paddings.Top = 5
            CellHeaderSX11.Paddings.Left = 5

            TextTitolo = CellHeaderSX11.AddText
            TextTitolo.Alignment.Horizontal = 0
            TextTitolo.Alignment.Vertical = 6
            TextTitolo.Style = Style_Riferimento
            If (Language.ContainsKey("scammdoc_modalitaconsegna")) Then
                TextTitolo.AddContent(Language("scammdoc_modalitaconsegna"))
            Else
                TextTitolo.AddContent("scammdoc_modalitaconsegna")
            End If

            RowHeaderSX3 = TableSX3Header.AddRow
            CellHeaderSX11 = RowHeaderSX3.AddCell
            CellHeaderSX11.Width = New Siberix.Report.RelativeWidth(100)
            CellHeaderSX11.Paddings.Top = 2
            CellHeaderSX11.Paddings.Left = 5
            CellHeaderSX11.Paddings.Bottom = 5

            TextTitolo = CellHeaderSX11.AddText
            TextTitolo.Alignment.Horizontal = 0
            TextTitolo.Alignment.Vertical = 6
            TextTitolo.Style = Style_NomeCampo
            ' The same pattern applies to the delivery mode: lookup only when a code is set,
            ' otherwise a placeholder space.
            If (TestataFatturaVendita.ModalitaConsegna <> "") Then
                TextTitolo.AddContent(Utility.GetCodeValue(DBData, "an_modcons", TestataFatturaVendita.ModalitaConsegna, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
            Else
                TextTitolo.AddContent(" ")
            End If

            '-------------------------------------------------------------
            CellHeaderSX1 = RowHeaderSX.AddCell
            ' The destination block closes the box on the right and takes the widest share, 40 of
            ' the row's 100 units.
            CellHeaderSX1.Width = New Siberix.Report.RelativeWidth(40)
            CellHeaderSX1.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderSX1.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHeaderSX1.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Dim TableSX4Header As Siberix.Report.Table.ITable = CellHeaderSX1.AddTable
            Dim RowHeaderSX4 As Siberix.Report.Table.IRow = TableSX4Header.AddRow

            CellHeaderSX11 = RowHeaderSX4.AddCell
            CellHeaderSX11.Width = New Siberix.Report.RelativeWidth(100)
            CellHeaderSX11.Paddings.Top = 5
            CellHeaderSX11.Paddings.Left = 5

            TextTitolo = CellHeaderSX11.AddText
            TextTitolo.Alignment.Horizontal = 0
            TextTitolo.Alignment.Vertical = 6
            TextTitolo.Style = Style_Riferimento
            If (Language.ContainsKey("scammdoc_indirizzodestinazione")) Then
                TextTitolo.AddContent(Language("scammdoc_indirizzodestinazione"))
            Else
                TextTitolo.AddContent("scammdoc_indirizzodestinazione")
            End If

            ' This row holds only a space in the caption style and works as a spacer between the
            ' caption and the destination address.
            RowHeaderSX4 = TableSX4Header.AddRow
            CellHeaderSX11 = RowHeaderSX4.AddCell
            CellHeaderSX11.Width = New Siberix.Report.RelativeWidth(100)
            CellHeaderSX11.Paddings.Top = 5
            CellHeaderSX11.Paddings.Left = 5

            TextTitolo = CellHeaderSX11.AddText
            TextTitolo.Alignment.Horizontal = 0
            TextTitolo.Alignment.Vertical = 6
            TextTitolo.Style = Style_Riferimento
            TextTitolo.AddContent(" ")

            '------------Indirizzo di destinazione------------
            RowHeaderSX4 = TableSX4Header.AddRow
            ' The destination text is filled below from either the shipping address id or the
            ' fallback described in the comment further down.
            CellHeaderSX11 = RowHeaderSX4.AddCell
            CellHeaderSX11.Width = New Siberix.Report.RelativeWidth(100)
            CellHeaderSX11.Paddings.Top = 2
            CellHeaderSX11.Paddings.Left = 5
            CellHeaderSX11.Paddings.Bottom = 5

            TextTitolo = CellHeaderSX11.AddText
            TextTitolo.Alignment.Horizontal = 0
            TextTitolo.Alignment.Vertical = 6
            TextTitolo.Style = Style_NomeCampo

            ' With a positive IndirizzoClieSped the address is loaded by id. The name printed
            ' above it is the company name of the element that owns that address, loaded without
            ' any addresses, so a delivery to a different party shows that party's name.
            If (TestataFatturaVendita.IndirizzoClieSped > 0) Then
                Dim IndirizzoAllegato As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, TestataFatturaVendita.IndirizzoClieSped)
                Dim RagSocElemAllegato As String = FunzioniElementi.PrelevaAnagraficaElementi(DBData, IndirizzoAllegato.Elemento, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Nessuno, False, False, False, False, False).RagioneSociale

                Dim StringaIndirizzo As String = ""
                ' Unlike the billing address, this text starts with the company name, so the
                ' address lines follow it directly with no leading empty line.
                StringaIndirizzo &= RagSocElemAllegato
                StringaIndirizzo &= System.Environment.NewLine & IndirizzoAllegato.Via & ", " & IndirizzoAllegato.Civico
                StringaIndirizzo &= System.Environment.NewLine & IndirizzoAllegato.CAP & " " & IndirizzoAllegato.Localita & " " & IndirizzoAllegato.Provincia
                StringaIndirizzo &= System.Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoAllegato.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""

                TextTitolo.AddContent(StringaIndirizzo)
            ElseIf (Intestatario.Indirizzi.Count > 0) Then
                ' Without a shipping id, the destination falls back to the first address and
                ' the name of Intestatario. With an empty Indirizzi list the destination text
                ' gets no content.
                Dim IndirizzoAllegato As PWKernel.FunzioniElementi.AnagraficaIndirizzo = Intestatario.Indirizzi.Item(0)

                Dim StringaIndirizzo As String = ""
                StringaIndirizzo &= Intestatario.RagioneSociale
                StringaIndirizzo &= System.Environment.NewLine & IndirizzoAllegato.Via & ", " & IndirizzoAllegato.Civico
                StringaIndirizzo &= System.Environment.NewLine & IndirizzoAllegato.CAP & " " & IndirizzoAllegato.Localita & " " & IndirizzoAllegato.Provincia
                StringaIndirizzo &= System.Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoAllegato.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""

                TextTitolo.AddContent(StringaIndirizzo)
            End If
            '--------------------------------------------------------------------------------

        Catch ex As Exception
            ' Logging with the current user is the only handling. The exception is swallowed here,
            ' so a partly built header still goes into the document.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one row to the main table holding the line-items table, in this order: column
    ''' headings, item rows, divider, then a closing row that draws the column frame.
    ''' ListaImponibili is passed on ByRef, so whatever the data step does to it reaches the
    ''' caller. Errors are logged and passed on to the caller.
    ''' </summary>
    Private Sub Cyvinor_GeneraDocumentoPDF_DatiDoc_RigheDoc(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            ' All line items live in a table nested in one cell of a single new main-table row,
            ' with 3 units of vertical spacing between its rows and a top border separating it
            ' from the header.
            Dim Row As Siberix.Report.Table.IRow = TablePrincipale.AddRow
            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell

            Dim TableRigheDoc As Siberix.Report.Table.ITable = Cell.AddTable
            TableRigheDoc.Spacings.Vertical = 3
            TableRigheDoc.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            ' The order of these calls is the order of the rows: headings first, then the data
            ' rows, which also fill ListaImponibili, then the divider. The closing row below must
            ' come last so that it sits under every item.
            Cyvinor_GeneraDocumentoPDF_DatiDoc_RigheDoc_Header(TableRigheDoc)
            Cyvinor_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati(DBData, TableRigheDoc, TestataFattura, ListaImponibili, Intestatario)
            Cyvinor_GeneraDocumentoPDF_Divider(DBData, TableRigheDoc)

            ' The closing row carries no text, only borders: seven cells whose relative widths are
            ' 50, 4, 10, 11, 8, 12 and 5, summing to 100.
            Row = TableRigheDoc.AddRow
            Cell = Row.AddCell
            ' Only the first cell has a left border, and every cell has a right and a bottom
            ' border, so together they draw the outer frame, the separators between columns and
            ' the bottom line.
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            ' The group with a stretcher is the only content of the row, placed in the first cell.
            ' The other cells carry nothing but their borders.
            Dim Group As Siberix.Report.IGroup = Cell.AddGroup
            Dim Stretcher As Siberix.Report.IStretcher = Group.AddStretcher

            ' The remaining six cells set only width and borders; their widths, in order 4, 10,
            ' 11, 8, 12 and 5, fix where each vertical line is drawn.
            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(4)

            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)

            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(11)

            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(8)

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(12)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        Catch ex As Exception
            ' The exception is logged with the current user and then rethrown with Throw, which
            ' keeps its original stack trace for the caller.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

End Class
