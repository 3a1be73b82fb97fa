' Builds the bottom totals row of a sales invoice PDF with the Siberix report library, as part of
' the StampaFattura class, and declares the Azienda enum. The one routine fills a single four-cell
' row: a VAT summary per VAT code, a list of payment due dates with amounts, a bold "total" label,
' and the invoice grand total. The VAT taken from the per-code taxable amounts builds up in a
' running total. That total is then used for the computed payment schedule and for the grand
' total, so the VAT summary must be built before the other cells. Lookups read the an_assogiva
' table and the advances table through the caller's open ODBC connection. Any failure is logged
' and swallowed, leaving the row partly built.
Imports TelnoVan
Imports PWKernel
Imports PopUpRicerca
Imports Siberix.Report
Imports Siberix.Report.Table
Imports Siberix.Report.Text
Imports Siberix.Report.Barcode
Imports Siberix.Graphics
Imports System.Math
Imports System.Data.Odbc
Imports System.Globalization

Partial Public Class StampaFattura

#Region "DorvaVia e evneLin"

#Region "Generazione documenti"

#End Region

#Region "Impostazione Tabelle"

#End Region

#Region "Impostazione Sezione"

#End Region


#End Region

#Region "EvneLin"

#Region "Generazione documenti"

#End Region

#Region "Impostazione Sezione"

#End Region

#End Region

#Region "Dallevan"
#Region "Tabelle"
#End Region
#Region "Sezioni"
#End Region
#End Region

#Region "TAM"
#Region "Generazione Documento"
#End Region
#Region "Tabelle"

    ''' <summary>
    ''' Popola la tabella con i dati del totale della fattura
    ''' </summary>
    Private Sub Tam_GeneraDocumentoPDF_TabellaFooter_TotaleFattura(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)

        ' Every exception in the body ends in the Catch below, which only logs it. A bad lookup or
        ' date therefore cuts the footer short without stopping the print.
        Try
            Dim Style1 As New Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style1n As New Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim styleMicro As New Text.Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)
            Dim styleMini As New Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)


            'Creo una riga
            Dim Row As Siberix.Report.Table.IRow

            'Aggiungo la riga
            Row = Table.AddRow
            ' The fixed height of 70 gives the nested VAT and due-date tables that much room.
            Row.Height = New Siberix.Report.FixedHeight(70)

            'Cella1
            Dim Cell As Siberix.Report.Table.ICell
            Cell = Row.AddCell
            ' The four outer cells use relative widths of 30, 45, 10 and 15, which together fill
            ' 100 parts. Any width added or changed must keep that balance.
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            Cell.Borders.Top = New Siberix.Report.Border(Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Pens.Black)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            ' The nested table in the first cell holds the VAT summary: a header row of three
            ' captions, then one row per VAT code.
            Dim Table1 As Siberix.Report.Table.ITable
            Table1 = Cell.AddTable

            Dim Row0 As Siberix.Report.Table.IRow
            Row0 = Table1.AddRow

            Dim Cell0 As Siberix.Report.Table.ICell
            Cell0 = Row0.AddCell
            Cell0.Paddings.Vertical = 1
            Cell0.Paddings.Horizontal = 1

            'Larghezza
            Cell0.Width = New Siberix.Report.RelativeWidth(34)

            Dim Text0 As Siberix.Report.Text.IText
            Text0 = Cell0.AddText
            Text0.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text0.Style = styleMicro
            Text0.AddContent(Language("dallevan_iva"))

            Cell0 = Row0.AddCell
            Cell0.Paddings.Vertical = 1
            Cell0.Paddings.Horizontal = 1
            'Larghezza
            Cell0.Width = New Siberix.Report.RelativeWidth(33)
            Text0 = Cell0.AddText
            Text0.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text0.Style = styleMicro
            Text0.AddContent(Language("dallevan_imponibile"))


            Cell0 = Row0.AddCell
            Cell0.Paddings.Vertical = 1
            Cell0.Paddings.Horizontal = 1
            'Larghezza
            Cell0.Width = New Siberix.Report.RelativeWidth(33)
            Text0 = Cell0.AddText
            Text0.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text0.Style = styleMicro
            Text0.AddContent(Language("dallevan_imposta"))

            ' Holds the sum of the rounded per-code taxes. It is read again by the computed
            ' payment schedule and by the grand total in the fourth cell.
            Dim TotaleIva As Decimal = 0
            If Not ElencoImponibili Is Nothing Then
                ' Each Hashtable entry pairs a VAT code (the key) with its taxable amount (the
                ' value). A Hashtable gives no set enumeration order, so the printed order of the
                ' codes is not fixed. A Nothing table leaves TotaleIva at zero.
                Dim EnumImp = ElencoImponibili.GetEnumerator
                While EnumImp.MoveNext

                    Row0 = Table1.AddRow
                    Cell0 = Row0.AddCell
                    Cell0.Paddings.Vertical = 1
                    Cell0.Paddings.Horizontal = 1
                    'Larghezza
                    Cell0.Width = New Siberix.Report.RelativeWidth(34)
                    Text0 = Cell0.AddText
                    Text0.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text0.Style = styleMini

                    ' Appending "" turns a Nothing lookup result into an empty string, so the Trim
                    ' test below cannot fail on a missing extra description.
                    Dim AnnotazioneAgg As String = CType(Utility.GetCodeValue(DBData, "an_assogiva", EnumImp.Current.key.ToString(), "CODICE", "DESCRIZIONEAGGIUNTIVA", True, Nothing, "", -1) & "", String)

                    ' When an extra description exists, rich content is used so that the "<br>"
                    ' puts the code and that note on one line and the standard description on a
                    ' second line. Otherwise plain "code - description" is written.
                    If (AnnotazioneAgg & "").Trim <> "" Then
                        Text0.AddRichContent(EnumImp.Current.key.ToString() & " - " & AnnotazioneAgg & "<br>" & Utility.GetCodeValue(DBData, "an_assogiva", EnumImp.Current.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
                    Else
                        Text0.AddContent(EnumImp.Current.key.ToString() & " - " & Utility.GetCodeValue(DBData, "an_assogiva", EnumImp.Current.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
                    End If


                    Dim Imponibile As Decimal = CType(EnumImp.Current.value, Decimal)
                    ' The rate comes from the ALIQUOTA column of the same an_assogiva row as the
                    ' descriptions. The cast fails if the lookup does not yield a number, and the
                    ' Catch then ends the footer.
                    Dim Aliquota As Decimal = CType(Utility.GetCodeValue(DBData, "an_assogiva", EnumImp.Current.key, "CODICE", "ALIQUOTA", True, Nothing, "", -1), Decimal)
                    ' The tax is rounded to cents per code, with midpoints rounded away from zero.
                    ' Example: a taxable amount of 1234.56 at a rate of 22 gives 12.3456 × 22 =
                    ' 271.6032, which becomes 271.60. A raw result of 0.125 would become 0.13.
                    Dim Imposta As Decimal = Math.Round((Imponibile / 100) * Aliquota, 2, MidpointRounding.AwayFromZero)

                    ' Only rounded amounts are added, so the total VAT is the sum of the printed
                    ' figures, not the tax on the overall taxable amount.
                    TotaleIva += Imposta

                    Cell0 = Row0.AddCell
                    Cell0.Paddings.Vertical = 1
                    Cell0.Paddings.Horizontal = 1
                    'Larghezza
                    Cell0.Width = New Siberix.Report.RelativeWidth(33)
                    Text0 = Cell0.AddText
                    Text0.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Text0.Style = styleMini
                    ' The "N" format follows the current culture's separators and its default of
                    ' two decimals.
                    Text0.AddContent(Imponibile.ToString("N"))

                    Cell0 = Row0.AddCell
                    Cell0.Paddings.Vertical = 1
                    Cell0.Paddings.Horizontal = 1
                    'Larghezza
                    Cell0.Width = New Siberix.Report.RelativeWidth(33)
                    Text0 = Cell0.AddText
                    Text0.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Text0.Style = styleMini
                    Text0.AddContent(Imposta.ToString("N"))
                End While
            End If

            'Nella riga aggiungo la seconda cella
            Cell = Row.AddCell
            ' The second cell holds the due-date list, three entries per row under a single
            ' caption row.
            Cell.Width = New Siberix.Report.RelativeWidth(45)
            Cell.Borders.Top = New Siberix.Report.Border(Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Pens.Black)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Table1 = Cell.AddTable

            Row0 = Table1.AddRow

            Cell0 = Row0.AddCell
            Cell0.Paddings.Vertical = 1
            Cell0.Paddings.Horizontal = 1
            'Larghezza
            Cell0.Width = New Siberix.Report.RelativeWidth(100)
            Text0 = Cell0.AddText
            Text0.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text0.Style = styleMicro

            Text0.AddContent(Language("dallevan_scadenze"))
            'Se non c'è una rata faccio vedere in automatico le rate in scadenze, altrimenti mostro queste
            Dim ModPag As New FunzioniModalitaPagamento(Login)
            Dim i As Integer = 1

            Dim ListaScadenze As ArrayList
            Dim RigaSchedulazione As FunzioniFattureVendita.ScadenzaFatturaVendita
            Dim RigaScadenzaFattura As FunzioniScadenziari.Scadenza
            Dim RigaScadenza As FunzioniModalitaPagamento.Scadenza


            ' Due dates and the real total are only produced for an invoice with a positive key.
            ' Otherwise this cell keeps only its caption, and the total cells are printed blank.
            If TestataFattura.Chiave > 0 Then
                'Recupero eventuali scadenze acconti
                Dim Sql As String
                ' SUM over no matching rows returns NULL, which arrives as DBNull and is handled
                ' below by leaving TotaleAcconti at zero.
                Sql = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA=?"


                Dim valore As Object
                Using command As Odbc.OdbcCommand = New OdbcCommand(Sql, DBData)
                    ' ODBC binds "?" placeholders by position, so the parameter name has no
                    ' effect. Only the order of the added parameters matters.
                    command.Parameters.AddWithValue("@CHIAVEFATTURA", CStr(TestataFattura.Chiave))

                    valore = command.ExecuteScalar()
                End Using
                Dim TotaleAcconti As Decimal = 0
                If Not (valore Is DBNull.Value) Then
                    TotaleAcconti = CType(valore, Decimal)
                End If

                'Recupero le scadenze di tale fattura
                Dim FunzioniScadenze As New FunzioniScadenziari(Login)

                ' Both lists are fetched, but they are tried in turn: the advance-payment schedule
                ' first, then the stored due dates, then a freshly computed schedule.
                ListaScadenze = FunzioniScadenze.PrelevaScadenzeFattura(DBData, Nothing, TestataFattura.Chiave, FunzioniScadenziari.TipoScadenziario.Normale)
                Dim ListaScadenzeAcconto As ArrayList = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)

                RigaSchedulazione = Nothing
                RigaScadenzaFattura = Nothing
                RigaScadenza = Nothing


                If (Not ListaScadenzeAcconto Is Nothing AndAlso ListaScadenzeAcconto.Count > 0) Then
                    For ie As Integer = 0 To ListaScadenzeAcconto.Count - 1

                        ' A new row starts at every index divisible by three, so each row takes
                        ' three cells of width 34. Example: 7 entries open rows at indexes 0, 3
                        ' and 6, giving rows of 3, 3 and 1 cells.
                        If ie = 0 OrElse ie Mod 3 = 0 Then
                            Row0 = Table1.AddRow
                        End If

                        RigaSchedulazione = CType(ListaScadenzeAcconto(ie), FunzioniFattureVendita.ScadenzaFatturaVendita)

                        Cell0 = Row0.AddCell
                        Cell0.Paddings.Vertical = 1
                        Cell0.Paddings.Horizontal = 1

                        'Larghezza
                        Cell0.Width = New Siberix.Report.RelativeWidth(34)

                        Text0 = Cell0.AddText
                        Text0.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Text0.Style = styleMini
                        ' Negative amounts are shown as their absolute value, so -150 prints as
                        ' 150.00. The stored date must be in yyyyMMdd form; ParseExact throws on
                        ' anything else, and that ends the footer through the Catch.
                        If RigaSchedulazione.Importo < 0 Then
                            Text0.AddContent(Date.ParseExact(RigaSchedulazione.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-RigaSchedulazione.Importo).ToString("N"))
                        Else
                            Text0.AddContent(Date.ParseExact(RigaSchedulazione.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & RigaSchedulazione.Importo.ToString("N"))
                        End If
                    Next
                Else
                    If ListaScadenze IsNot Nothing AndAlso ListaScadenze.Count <> 0 Then
                        For ie As Integer = 0 To ListaScadenze.Count - 1

                            If ie = 0 OrElse ie Mod 3 = 0 Then
                                Row0 = Table1.AddRow
                            End If

                            RigaScadenzaFattura = CType(ListaScadenze(ie), FunzioniScadenziari.Scadenza)


                            Cell0 = Row0.AddCell
                            Cell0.Paddings.Vertical = 1
                            Cell0.Paddings.Horizontal = 1
                            'Larghezza
                            Cell0.Width = New Siberix.Report.RelativeWidth(34)

                            Text0 = Cell0.AddText
                            Text0.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Text0.Style = styleMini

                            ' Same layout and sign rule as the advance list, applied to the stored
                            ' due dates.
                            If RigaScadenzaFattura.Importo < 0 Then
                                Text0.AddContent(Date.ParseExact(RigaScadenzaFattura.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-RigaScadenzaFattura.Importo).ToString("N"))
                            Else
                                Text0.AddContent(Date.ParseExact(RigaScadenzaFattura.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & RigaScadenzaFattura.Importo.ToString("N"))
                            End If
                        Next
                    Else
                        ' Used when neither stored list has entries. Instalments are computed from
                        ' the invoice date and payment method on the invoice total minus the
                        ' advances, with the VAT summed above passed separately. Example: a total
                        ' of 1000 with advances of 200 schedules 800.
                        ListaScadenze = ModPag.CalcoloScadenze(TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - TotaleAcconti, TotaleIva, Intestatario.AttributiFinanziari, 0, 0)
                        If ListaScadenze IsNot Nothing AndAlso ListaScadenze.Count > 0 Then
                            For ie As Integer = 0 To ListaScadenze.Count - 1

                                If ie = 0 OrElse ie Mod 3 = 0 Then
                                    Row0 = Table1.AddRow
                                End If

                                RigaScadenza = CType(ListaScadenze(ie), FunzioniModalitaPagamento.Scadenza)


                                Cell0 = Row0.AddCell
                                Cell0.Paddings.Vertical = 1
                                Cell0.Paddings.Horizontal = 1
                                'Larghezza
                                Cell0.Width = New Siberix.Report.RelativeWidth(34)

                                Text0 = Cell0.AddText
                                Text0.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                Text0.Style = styleMini
                                ' Here each amount is the instalment value plus its VAT share,
                                ' printed without the sign handling used for the stored lists.
                                Text0.AddContent(Date.ParseExact(RigaScadenza.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (RigaScadenza.ValoreRata + RigaScadenza.ValoreIva).ToString("N"))

                            Next
                        End If
                    End If
                End If
            End If

            'Cella3
            If TestataFattura.Chiave > 0 Then
                ' The third cell is the bold label. If the translation dictionary has no "totale"
                ' key, the literal word is printed instead.
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Borders.Top = New Siberix.Report.Border(Pens.Black)
                Cell.Borders.Left = New Siberix.Report.Border(Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text0 = Cell.AddText
                Text0.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text0.Style = Style1
                If Language.ContainsKey("totale") Then
                    Text0.AddContent(Language("totale"))
                Else
                    Text0.AddContent("totale")
                End If

                Text0.AddContent(": ")
                'Cella4
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(15)
                Cell.Borders.Top = New Siberix.Report.Border(Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text0 = Cell.AddText
                Text0.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text0.Style = Style1n
                ' The grand total is the invoice Totale plus the VAT summed in the first cell,
                ' prefixed with the invoice currency and formatted with two decimals. Example:
                ' 1000 plus 220 prints 1220.00 with the culture's separators.
                Text0.AddContent(TestataFattura.Valuta & " " & Decimal.Parse(TestataFattura.Totale + TotaleIva).ToString("N2"))

            Else
                ' For an invoice without a positive key, blank label and total cells are still
                ' added so the row keeps its four-cell layout and borders.
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Borders.Top = New Siberix.Report.Border(Pens.Black)
                Cell.Borders.Left = New Siberix.Report.Border(Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text0 = Cell.AddText
                Text0.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text0.Style = Style1
                Text0.AddContent(" ")
                'Cella4
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(15)
                Cell.Borders.Top = New Siberix.Report.Border(Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text0 = Cell.AddText
                Text0.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text0.Style = Style1n
                Text0.AddContent(" ")
            End If
        Catch ex As Exception
            ' The error is logged together with the current user and not rethrown, so callers get
            ' no sign that the footer is incomplete.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub
#Region "Tabelle"
#End Region

#Region "Tabelle"
#End Region

#Region "Sezioni"
#End Region

#End Region
#End Region

#Region "Cyvinor"
#Region "Generazione Documento"
#End Region

#Region "Impostazione Sezioni"
#End Region
#End Region

#Region "PelsaviaSpagna"

#End Region

    ''' <summary>
    ''' The values are explicit and not contiguous (3 and 7 are unused), so any stored or compared
    ''' number maps to a member only through these exact values.
    ''' </summary>
    Public Enum Azienda
        DorvaVia = 1
        EvneLin = 2
        Pelsavia = 4
        Dallevan = 5
        Tam = 6
        Cyvinor = 8
        PelsaviaSpagna = 9
    End Enum

End Class
