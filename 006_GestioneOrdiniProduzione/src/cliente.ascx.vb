' Builds the body of a weekly production-load window as a server-side HTML table: seven days
' starting from the first day of the week that holds the chosen date, each with a header row, one
' row per production program for the selected plants, and then either a totals row or a blank
' filler row. The body function walks the days, sums each day's quantities and hands every program
' row to the per-program helper, which fills the cells after the shared first column. Both methods
' use one 14-column layout. On days with programs, that first column is a single cell spanning all
' program rows and the totals row. Captions come from the Language dictionary, with the key itself
' as fallback. Errors are logged with the current user; the body then returns Nothing, while the
' helper leaves its row as far as it got.
Imports System.Web
Imports System.Web.Caching
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Mail
Imports System.Math
Imports System.Drawing.Color
Imports System.Web.HttpServerUtility
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions.StringExtensions
Imports PWKernel
Imports PWKernel.FunzioniOrdiniProduzione

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Module settings read by the per-program helper, which looks only at the "ETICHDASTAMP" entry
    ''' to decide whether a label-print button appears. It is never assigned here, so it must be
    ''' filled before the table is built. If it is Nothing, ContainsKey throws inside the helper's
    ''' Try and that row stops short.
    ''' </summary>
    Dim ListaModuliEtich As Dictionary(Of String, String)

#Region "Visualizza Carico Produttivo"

    ''' <summary>
    ''' Returns the week table for the plants in ImpiantiSel, or Nothing if any step throws. Every
    ''' day produces exactly one header row, then either one row per program plus a totals row, or a
    ''' single filler row. For example, a day with three programs adds five rows and an empty day
    ''' adds two.
    ''' </summary>
    Private Function GeneraWindowVisualizzaCaricoProd_Tabella_Body(ByRef DBData As Odbc.OdbcConnection, ByVal GiornoSel As Date, ByVal ImpiantiSel As List(Of String)) As Table
        Try

            ' All seven days are counted from the normalized start, so any date within the same
            ' week yields the same table.
            Dim Giorno As Date = Utility.FirstDayOfWeek(GiornoSel)

            Dim Table As New Table
            Table.CssClass = "InTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 0
            Table.CellSpacing = 0

            ' Offsets 0 to 6 give the seven consecutive days from the week's first day.
            For i As Integer = 0 To 6

                Dim GiornoDt As Date = Giorno.AddDays(i)
                Dim ListaProgrammi As New List(Of ProgrammaProduzione)
                ' With no plants selected, the list stays empty and no query runs, so every day
                ' falls into the blank filler branch below.
                If ImpiantiSel IsNot Nothing AndAlso ImpiantiSel.Count > 0 Then
                    ' Passing the same date as both start and end limits the query to this single
                    ' day's programs.
                    ListaProgrammi = FunzioniOrdiniProduzione.RecuperaProgrammadiProduzioneDaImpiantiDate(DBData, ImpiantiSel, GiornoDt, GiornoDt)
                End If

                Dim Row As New TableRow
                Row.Attributes.Add("height", "25px")
                Row.CssClass = "OrangeRow"

                Dim Cell As New TableCell
                ' Spanning two columns with 510 px matches the 70 px shared column plus the 440 px
                ' product column of the rows beneath it.
                Cell.ColumnSpan = 2
                Cell.Width = Unit.Pixel(510)
                Cell.CssClass = "BoldBlueCell CellaBordataADestra"
                Dim Label As New Label
                Label.Text = "&nbsp;"
                ' All seven DayOfWeek values are handled, so the label always gets a day name. The
                ' name is translated when Language has the key and otherwise falls back to the
                ' lowercase key.
                Select Case GiornoDt.DayOfWeek
                    Case DayOfWeek.Monday
                        If Language.ContainsKey("lunedi") Then
                            Label.Text &= Language("lunedi")
                        Else
                            Label.Text &= "lunedi"
                        End If
                    Case DayOfWeek.Tuesday
                        If Language.ContainsKey("martedi") Then
                            Label.Text &= Language("martedi")
                        Else
                            Label.Text &= "martedi"
                        End If
                    Case DayOfWeek.Wednesday
                        If Language.ContainsKey("mercoledi") Then
                            Label.Text &= Language("mercoledi")
                        Else
                            Label.Text &= "mercoledi"
                        End If
                    Case DayOfWeek.Thursday
                        If Language.ContainsKey("giovedi") Then
                            Label.Text &= Language("giovedi")
                        Else
                            Label.Text &= "giovedi"
                        End If
                    Case DayOfWeek.Friday
                        If Language.ContainsKey("venerdi") Then
                            Label.Text &= Language("venerdi")
                        Else
                            Label.Text &= "venerdi"
                        End If
                    Case DayOfWeek.Saturday
                        If Language.ContainsKey("sabato") Then
                            Label.Text &= Language("sabato")
                        Else
                            Label.Text &= "sabato"
                        End If
                    Case DayOfWeek.Sunday
                        If Language.ContainsKey("domenica") Then
                            Label.Text &= Language("domenica")
                        Else
                            Label.Text &= "domenica"
                        End If
                End Select

                ' Appends the date as day/month/year after the day name, separated by a space.
                Label.Text &= " " & GiornoDt.ToString("dd/MM/yyyy")
                Cell.Controls.Add(Label)
                Row.Cells.Add(Cell)

                ' The remaining twelve header cells carry no text; they exist only so the header
                ' has the same widths as the data columns below.
                Cell = New TableCell
                Cell.Width = Unit.Pixel(100)
                Cell.CssClass = "BoldBlueCell CellaBordataADestra"
                Row.Cells.Add(Cell)

                Cell = New TableCell
                Cell.Width = Unit.Pixel(90)
                Cell.CssClass = "BoldBlueCell CellaBordataADestra"
                Row.Cells.Add(Cell)

                Cell = New TableCell
                Cell.Width = Unit.Pixel(40)
                Cell.CssClass = "BoldBlueCell CellaBordataADestra"
                Row.Cells.Add(Cell)

                Cell = New TableCell
                Cell.Width = Unit.Pixel(30)
                Cell.CssClass = "BoldBlueCell CellaBordataADestra"
                Row.Cells.Add(Cell)

                Cell = New TableCell
                Cell.Width = Unit.Pixel(120)
                Cell.CssClass = "BoldBlueCell CellaBordataADestra"
                Row.Cells.Add(Cell)

                Cell = New TableCell
                Cell.Width = Unit.Pixel(70)
                Cell.CssClass = "BoldBlueCell CellaBordataADestra"
                Row.Cells.Add(Cell)

                Cell = New TableCell
                Cell.Width = Unit.Pixel(70)
                Cell.CssClass = "BoldBlueCell CellaBordataADestra"
                Row.Cells.Add(Cell)

                Cell = New TableCell
                Cell.Width = Unit.Pixel(70)
                Cell.CssClass = "BoldBlueCell CellaBordataADestra"
                Row.Cells.Add(Cell)

                Cell = New TableCell
                Cell.Width = Unit.Pixel(70)
                Cell.CssClass = "BoldBlueCell CellaBordataADestra"
                Row.Cells.Add(Cell)

                Cell = New TableCell
                Cell.Width = Unit.Pixel(50)
                Cell.CssClass = "BoldBlueCell CellaBordataADestra"
                Row.Cells.Add(Cell)

                Cell = New TableCell
                Cell.Width = Unit.Pixel(20)
                ' The last two columns drop the right-border class, matching the two icon columns
                ' of the data rows.
                Cell.CssClass = "BoldBlueCell"
                Row.Cells.Add(Cell)

                Cell = New TableCell
                Cell.Width = Unit.Pixel(20)
                Cell.CssClass = "BoldBlueCell"
                Row.Cells.Add(Cell)

                Table.Rows.Add(Row)

                ' Per-day accumulators, reset on each pass of the outer loop. The totals row
                ' prints them.
                Dim Qta As Decimal = 0
                Dim QtaProd As Decimal = 0
                Dim QtaScarti As Decimal = 0
                Dim QtaVersata As Decimal = 0
                Dim conta As Integer = 0

                For Each ProgrammaProd As ProgrammaProduzione In ListaProgrammi

                    Qta += ProgrammaProd.Quantita
                    QtaProd += ProgrammaProd.QuantitaProdotta
                    QtaScarti += ProgrammaProd.QuantitaScarti
                    QtaVersata += ProgrammaProd.QuantitaVersata

                    Row = New TableRow
                    Row.Attributes.Add("height", "20px")

                    ' Only the first program row gets the shared leading cell. Later rows start
                    ' directly with the product cell because this cell already covers their first
                    ' column.
                    If conta = 0 Then
                        Cell = New TableCell
                        Cell.Width = Unit.Pixel(70)
                        Cell.CssClass = "CellaBordataInferioreDestra"
                        ' Count + 1 makes the cell span the totals row as well. With three
                        ' programs it spans four rows, which is why the totals row begins with the
                        ' 440 px cell and has only 13 cells.
                        Cell.RowSpan = ListaProgrammi.Count + 1
                        Cell.Text = ""
                        Row.Cells.Add(Cell)
                    End If

                    ' The helper appends the 13 remaining cells. If it fails, this row is still
                    ' added, but with fewer cells.
                    GeneraWindowVisualizzaCaricoProd_Tabella_Body_Programma(DBData, Row, GiornoDt, ProgrammaProd)

                    Table.Rows.Add(Row)

                    conta += 1

                Next

                ' An empty day has no spanning cell, so the filler row supplies all 14 cells
                ' itself, first column included.
                If ListaProgrammi.Count = 0 Then

                    Row = New TableRow
                    Row.Attributes.Add("height", "20px")

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(70)
                    Cell.CssClass = "CellaBordataInferioreDestra"
                    Cell.Text = "&nbsp;"
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(440)
                    Cell.CssClass = "CellaBordataInferioreDestra"
                    Cell.Text = "&nbsp;"
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(100)
                    Cell.CssClass = "CellaBordataInferioreDestra"
                    Cell.Text = "&nbsp;"
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(90)
                    Cell.CssClass = "CellaBordataInferioreDestra"
                    Cell.Text = "&nbsp;"
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(40)
                    Cell.CssClass = "CellaBordataInferioreDestra"
                    Cell.Text = "&nbsp;"
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(30)
                    Cell.CssClass = "CellaBordataInferioreDestra"
                    Cell.Text = "&nbsp;"
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(120)
                    Cell.CssClass = "CellaBordataInferioreDestra"
                    Cell.Text = "&nbsp;"
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(70)
                    Cell.CssClass = "CellaBordataInferioreDestra"
                    Cell.Text = "&nbsp;"
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(70)
                    Cell.CssClass = "CellaBordataInferioreDestra"
                    Cell.Text = "&nbsp;"
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(70)
                    Cell.CssClass = "CellaBordataInferioreDestra"
                    Cell.Text = "&nbsp;"
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(70)
                    Cell.CssClass = "CellaBordataInferioreDestra"
                    Cell.Text = "&nbsp;"
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(50)
                    Cell.CssClass = "CellaBordataInferioreDestra"
                    Cell.Text = "&nbsp;"
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(20)
                    ' The two trailing cells use the bottom-only border class, as in the header.
                    Cell.CssClass = "CellaBordataInferiore"
                    Cell.Text = "&nbsp;"
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(20)
                    Cell.CssClass = "CellaBordataInferiore"
                    Cell.Text = "&nbsp;"
                    Row.Cells.Add(Cell)

                    Table.Rows.Add(Row)

                Else

                    Row = New TableRow
                    Row.Attributes.Add("height", "20px")

                    ' The label sits in the product column, right-aligned so it reads next to the
                    ' quantity sums further right.
                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(440)
                    Cell.CssClass = "CellaBordataInferioreDestra BlueCell"
                    Cell.HorizontalAlign = HorizontalAlign.Right
                    If Language.ContainsKey("totale") Then
                        Cell.Text = Language("totale")
                    Else
                        Cell.Text = "totale"
                    End If
                    Cell.Text &= " "
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(100)
                    Cell.CssClass = "CellaBordataInferioreDestra"
                    Cell.Text = "&nbsp;"
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(90)
                    Cell.CssClass = "CellaBordataInferioreDestra"
                    Cell.Text = "&nbsp;"
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(40)
                    Cell.CssClass = "CellaBordataInferioreDestra"
                    Cell.Text = "&nbsp;"
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(30)
                    Cell.CssClass = "CellaBordataInferioreDestra"
                    Cell.Text = "&nbsp;"
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(120)
                    Cell.CssClass = "CellaBordataInferioreDestra"
                    Cell.Text = "&nbsp;"
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(70)
                    Cell.CssClass = "CellaBordataInferioreDestra BlueCell"
                    Cell.HorizontalAlign = HorizontalAlign.Right
                    ' The planned total is always printed, even when zero. N0 rounds to whole
                    ' units and adds group separators according to the current culture. For
                    ' example, 1234.6 becomes 1,235 under an English culture.
                    Cell.Text = Qta.ToString("N0")
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(70)
                    Cell.CssClass = "CellaBordataInferioreDestra BlueCell"
                    Cell.HorizontalAlign = HorizontalAlign.Right
                    ' Produced, scrap and delivered totals are left blank when they are zero or
                    ' negative, unlike the planned total.
                    If QtaProd > 0 Then
                        Cell.Text = QtaProd.ToString("N0")
                    End If
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(70)
                    Cell.HorizontalAlign = HorizontalAlign.Right
                    Cell.CssClass = "CellaBordataInferioreDestra BlueCell"
                    If QtaScarti > 0 Then
                        Cell.Text = QtaScarti.ToString("N0")
                    End If
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(70)
                    Cell.HorizontalAlign = HorizontalAlign.Right
                    Cell.CssClass = "CellaBordataInferioreDestra BlueCell"
                    If QtaVersata > 0 Then
                        Cell.Text = QtaVersata.ToString("N0")
                    End If
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(50)
                    Cell.CssClass = "CellaBordataInferioreDestra"
                    Cell.Text = "&nbsp;"
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(20)
                    Cell.CssClass = "CellaBordataInferiore"
                    Cell.Text = "&nbsp;"
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(20)
                    Cell.CssClass = "CellaBordataInferiore"
                    Cell.Text = "&nbsp;"
                    Row.Cells.Add(Cell)

                    Table.Rows.Add(Row)

                End If

            Next

            Return Table
        Catch ex As Exception
            ' The exception is logged with the current user and Nothing is returned, so the caller
            ' gets no partial table.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Appends the 13 cells of one program row after the optional shared cell: status and product,
    ''' order number, requested delivery date, plant, line, shift, four quantities, worker count and
    ''' two action icons. Row is modified in place. The caller adds it to the table whether or not
    ''' this method succeeds.
    ''' </summary>
    Private Sub GeneraWindowVisualizzaCaricoProd_Tabella_Body_Programma(ByRef DBData As Odbc.OdbcConnection, ByRef Row As TableRow, ByVal Giorno As Date, ByVal ProgrammaProd As ProgrammaProduzione)
        Try
            Dim OrdineProd As OrdineProduzione
            ' The program only holds the order key, so the order row is loaded to get its number,
            ' product and delivery date. Notes are not requested.
            OrdineProd = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, ProgrammaProd.ChiaveOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
            ' A key of zero or less counts as not found. The throw lands in this method's own
            ' Catch, so the row receives no cells from this call.
            If OrdineProd.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineProduzione")
            End If

            Dim Cell As New TableCell
            Cell.CssClass = "CellaBordataInferioreDestra"
            ' Five states get an icon button styled by its CSS class. Any other state leaves the
            ' cell with only the product label.
            Select Case ProgrammaProd.StatoProgramma
                Case StatoOrdineProduzione.CREATOPROGRAMMADAPIANIFICARE
                    Dim Bottone As New HtmlInputButton
                    Bottone.Attributes.Add("class", "ButtonLoading")
                    Cell.Controls.Add(Bottone)
                Case StatoOrdineProduzione.SOSPESO
                    Dim Bottone As New HtmlInputButton
                    Bottone.Attributes.Add("class", "ButtonPause")
                    Cell.Controls.Add(Bottone)
                Case StatoOrdineProduzione.SMALTIMENTOIMPIANTO
                    Dim Bottone As New HtmlInputButton
                    Bottone.Attributes.Add("class", "ButtonLoadingRed")
                    Cell.Controls.Add(Bottone)
                Case StatoOrdineProduzione.COMPLETATOPROGRAMMA
                    Dim Bottone As New HtmlInputButton
                    Bottone.Attributes.Add("class", "ButtonLoadingOrange")
                    Cell.Controls.Add(Bottone)
                Case StatoOrdineProduzione.COMPLETATO
                    Dim Bottone As New HtmlInputButton
                    Bottone.Attributes.Add("class", "ButtonTick")
                    Cell.Controls.Add(Bottone)
            End Select

            Dim Label As New Label
            ' The leading space separates the label from any icon placed before it.
            Label.Text = " "
            Label.Text &= OrdineProd.CodiceProdotto & " - " & OrdineProd.DescProd
            Cell.Controls.Add(Label)
            Row.Cells.Add(Cell)

            ' Builds the query for the order page, keeping the current app parameter. The string
            ' is then passed to GeneraUrl before being used.
            Dim Url As String = "app=" & Request("app")
            Url &= "&page=6"
            Url &= "&chiaveordine=" & OrdineProd.Chiave
            GeneraUrl(Url, False, True, False)

            Cell = New TableCell
            Cell.CssClass = "CellaBordataInferioreDestra LinkCell"
            Cell.HorizontalAlign = HorizontalAlign.Center
            Cell.Text = OrdineProd.NumeroOrdine
            ' Double-clicking the order number runs the script from CreaScriptCambioTab, aimed at
            ' the order's details tab in edit mode.
            Cell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & Url & "&modalitascheda=modifica&tab=dettagli", ""))
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "CellaBordataInferioreDestra"
            Cell.HorizontalAlign = HorizontalAlign.Center
            ' The requested delivery date is held as yyyyMMdd. It is shown as dd/MM/yyyy only when
            ' Utility.IsDate accepts it, otherwise the cell stays empty.
            If Utility.IsDate(CStr(OrdineProd.DataConsegnaRichiesta)) Then
                Cell.Text = Date.ParseExact(CStr(OrdineProd.DataConsegnaRichiesta), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "CellaBordataInferioreDestra"
            Cell.HorizontalAlign = HorizontalAlign.Center
            Cell.Text = ProgrammaProd.Impianto
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "CellaBordataInferioreDestra"
            Cell.HorizontalAlign = HorizontalAlign.Center
            Cell.Text = ProgrammaProd.LineaProduzione
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "CellaBordataInferioreDestra"
            ' For a non-empty shift, the code is shown followed by the DESCRIZIONE looked up by
            ' CODICE in the an_prz_turni table.
            If ProgrammaProd.Turno.IsNotEmpty Then
                Cell.Text = ProgrammaProd.Turno & " - " & Utility.GetCodeValue(DBData, "an_prz_turni", ProgrammaProd.Turno, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
            End If
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "CellaBordataInferioreDestra"
            Cell.HorizontalAlign = HorizontalAlign.Right
            Cell.Text = ProgrammaProd.Quantita.ToString("N0")
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.HorizontalAlign = HorizontalAlign.Right
            ' Produced quantity above the planned quantity turns the cell red. For example, 120
            ' produced against 100 planned is highlighted.
            If ProgrammaProd.QuantitaProdotta > ProgrammaProd.Quantita Then
                Cell.CssClass = "CellaBordataInferioreDestra RedCell"
            Else
                Cell.CssClass = "CellaBordataInferioreDestra"
            End If
            ' Produced is blank when zero, while scrap and delivered below always print, zero
            ' included.
            If ProgrammaProd.QuantitaProdotta > 0 Then
                Cell.Text = ProgrammaProd.QuantitaProdotta.ToString("N0")
            End If
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "CellaBordataInferioreDestra"
            Cell.HorizontalAlign = HorizontalAlign.Right
            Cell.Text = ProgrammaProd.QuantitaScarti.ToString("N0")
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "CellaBordataInferioreDestra"
            Cell.HorizontalAlign = HorizontalAlign.Right
            Cell.Text = ProgrammaProd.QuantitaVersata.ToString("N0")
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "CellaBordataInferioreDestra"
            Cell.HorizontalAlign = HorizontalAlign.Center
            ' The worker count is shown centred with N0 formatting, so any fractional part is
            ' rounded.
            Cell.Text = ProgrammaProd.NumeroOperai.ToString("N0")
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "CellaBordataInferiore"
            ' Shows the blinking reminder when the net good quantity exceeds what was delivered.
            ' For example, 100 produced minus 10 scrap plus 5 recovered gives 95, which is more
            ' than 80 delivered, so the button appears. At exactly 95 delivered it does not.
            If ((ProgrammaProd.QuantitaProdotta - ProgrammaProd.QuantitaScarti) + ProgrammaProd.QuantitaRecuperata) > ProgrammaProd.QuantitaVersata Then
                Dim Bottone As New HtmlInputButton
                Bottone.Attributes.Add("class", "ButtonBlueAsteriskBlink")
                If Language.ContainsKey("quantitadaversare") Then
                    Bottone.Attributes.Add("title", Language("quantitadaversare"))
                Else
                    Bottone.Attributes.Add("title", "quantitadaversare")
                End If
                ' The click target is built the same way as the order number's double-click,
                ' opening the same order tab.
                Dim UrlVers As String = "app=" & Request("app")
                UrlVers &= "&page=6"
                UrlVers &= "&chiaveordine=" & OrdineProd.Chiave
                GeneraUrl(UrlVers, False, True, False)
                Bottone.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?" & UrlVers & "&modalitascheda=modifica&tab=dettagli", ""))
                Cell.Controls.Add(Bottone)
            End If
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "CellaBordataInferiore"
            ' The print button needs the ETICHDASTAMP setting present and true, plus a delivered
            ' quantity above zero. Boolean.Parse accepts only True or False text in any case; any
            ' other value throws and is caught below, so the row stops before this cell.
            If ListaModuliEtich.ContainsKey("ETICHDASTAMP") AndAlso Boolean.Parse(ListaModuliEtich("ETICHDASTAMP")) AndAlso ProgrammaProd.QuantitaVersata > 0 Then
                Dim Bottone As New HtmlInputButton
                Bottone.Attributes.Add("class", "ButtonPrinterShadow")
                If Language.ContainsKey("stampaetichetta") Then
                    Bottone.Attributes.Add("title", Language("stampaetichetta"))
                Else
                    Bottone.Attributes.Add("title", "stampaetichetta")
                End If
                ' Request for the label-printing action on page 2 in delivery mode, carrying both
                ' the order key and this program's key.
                Dim Values As String = "app=" & Request("app")
                Values &= "&page=2"
                Values &= "&azione=stampaetichetta"
                Values &= "&modalitastampaetich=versamenti"
                Values &= "&chiaveordine=" & OrdineProd.Chiave
                Values &= "&chiaveprogramma=" & ProgrammaProd.Chiave
                ' The vaia value and the three search parameters are copied from the current
                ' request, along with its plant, week and day filters. They are not HTML- or
                ' JavaScript-encoded here.
                Values &= "&vaia=CaricoSettimanale"
                Values &= "&cercaimpianto=" & Request("cercaimpianto")
                Values &= "&cercasettimana=" & Request("cercasettimana")
                Values &= "&cercagiorno=" & Request("cercagiorno")
                ' The printed flag is always sent as 0 from this button.
                Values &= "&stampatoetich=" & 0
                GeneraUrl(Values, True, True, False)
                ' The query goes as it is into its single-quoted literal, where its GeneraUrl
                ' fragments run; the container is JavaScript-encoded. The window's action and
                ' function keys are disabled before the Ajax post starts.
                Bottone.Attributes.Add("onclick", "DeActivateActionKeyList('windowvisualizzacaricoprod');DeActivateFunctionKeyList('toolwindowvisualizzacaricoprod');AjaxExecute('" & Values & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowvisualizzacaricoprod');")
                Cell.Controls.Add(Bottone)
            Else
                ' A non-breaking space keeps the empty cell from collapsing, so the bottom border
                ' still renders.
                Cell.Text = "&nbsp;"
            End If

            Row.Cells.Add(Cell)

        Catch ex As Exception
            ' The error is logged with the current user and not rethrown. The caller still adds
            ' the row, which keeps only the cells appended before the failure.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region


End Class
