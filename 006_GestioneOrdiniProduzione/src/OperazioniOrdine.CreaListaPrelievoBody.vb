' Builds, for this user control, the table of production programs a user can pick from to create a
' picking list, and the window that previews the resulting list. For a chosen plant and day, the
' table method loads the programs and expands each one into its products. It checks whether open
' lists already cover the program's order details or groups, and collects the missing components.
' It then emits a day header row for each new start date, followed by one row per program, which a
' separate method fills through the shared TableRow. The preview window opens its own ODBC
' connection, reads the selected programs and the grouping flag from the request, and hands one
' product list to the toolbar, header and body builders. Every method here logs errors with the
' current user instead of rethrowing them.
Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports System.Web.HttpContext

Imports TelnoVan.TelnoVan
Imports TelnoVan.SerializableDictionary
Imports TelnoVan.Extensions

Imports PWKernel
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniLogistica
Imports System.Data.Odbc
Imports ControlliGrafici.KeyboardManager


Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "GENERAZIONE LISTE"

#Region "LISTA PRELIEVO RAGGRUPPATA PER PROGRAMMA PRODUZIONE"

#Region "FINESTRA CON LISTA PRELIEVO DA GENERARE"

    ''' <summary>
    ''' Returns the program-selection table for ImpiantoSel and GiornoSel, or Nothing if any step
    ''' throws. Callers must handle Nothing, because rows already built are discarded in that case.
    ''' </summary>
    Private Function GeneraWindowCreaListaPrelievo_Tabella_Body(ByRef DBData As OdbcConnection, ByVal GiornoSel As Date, ByVal ImpiantoSel As String) As Table

        Try

            Dim Lista As ArrayList = Nothing

            Dim Tabella As New Table
            Tabella.ID = "TableCreaListaPrelievo"
            Tabella.CssClass = "CoolGrid"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0
            Dim Row As New TableRow
            Dim Cella As New TableCell

            Dim ButtonCheckAll As New HtmlInputButton

            Dim ControllaCodProdotto As Boolean = False
            ' The flag becomes True only when the parameter is present, non-blank and parses as
            ' True. A non-empty value that Boolean.Parse rejects throws, the outer handler logs
            ' it, and the method returns Nothing.
            If If(ListaParametri.ContainsKey("DISABILITACONTROLLOLISTE") AndAlso If(ListaParametri("DISABILITACONTROLLOLISTE"), "").Trim <> "", Boolean.Parse(ListaParametri("DISABILITACONTROLLOLISTE")), False) Then
                ControllaCodProdotto = ListaParametri("DISABILITACONTROLLOLISTE")
            End If

            Dim ListaProgDiProduzione As ArrayList = Nothing
            If ImpiantoSel.IsNotEmpty Then
                ' The job filter comes from the request and is trimmed; a missing value becomes an
                ' empty string. When no plant is selected the programs are not loaded at all, and
                ' only the prompt row is shown.
                ListaProgDiProduzione = FunzioniOrdiniProduzione.RecuperaProgrammiDiProduzioneDaPrelevare(DBData, ImpiantoSel, GiornoSel, If(Request("filtrocommessa"), "").Trim, "", ControllaCodProdotto)

                If ListaProgDiProduzione Is Nothing Then
                    ' A Nothing result is turned into an exception whose message carries the
                    ' plant, the day as yyyyMMdd and the job filter. The outer handler then logs
                    ' it.
                    Throw New Exception("er_RecuperaProgrammiDiProduzioneDaPrelevare" & "_" & ImpiantoSel & "_" & GiornoSel.ToString("yyyyMMdd") & "_" & Request("filtrocommessa"))
                End If
            End If

            ' Program keys to pre-check come from the comma-separated kprog value, and entries
            ' that are not integers are dropped. For example, "12,abc,,7" yields [12, 7].
            Dim KeyProgFromFiltroProgrammi As List(Of Integer) = If(Request("kprog"), "").Split({","c}, StringSplitOptions.RemoveEmptyEntries).Where(Function(S) Integer.TryParse(S, 0)).Select(Function(S) Integer.Parse(S)).ToList

            ' Date.MinValue acts as the "no header yet" sentinel, so the first program that
            ' reaches the comparison below normally opens a day header.
            Dim GiornoCorrente As Date = Date.MinValue
            Dim UltimoGiornoConGiorno As Date = Date.MinValue

            If ImpiantoSel.IsEmpty Then

                'Seleziona Impianto
                Row = New TableRow
                Row.CssClass = "OrangeRow"
                Cella = New TableCell
                ' The span covers every program-row column: ten fixed cells, plus the job column
                ' when MOSTRA_COMMESSA is on. This keeps the prompt row as wide as the rest of the
                ' grid.
                Cella.ColumnSpan = 10 + If(MOSTRA_COMMESSA, 1, 0)
                Cella.HorizontalAlign = HorizontalAlign.Center
                Cella.Text = If(Language.ContainsKey("selezionaimpianto"), Language("selezionaimpianto"), "selezionaimpianto")
                Row.Cells.Add(Cella)

                Tabella.Rows.Add(Row)

            Else

                If Not ListaProgDiProduzione Is Nothing AndAlso ListaProgDiProduzione.Count > 0 Then

                    For Each ProdottoComponenteProdotto As ProgrammaProduzione In ListaProgDiProduzione

                        ' Each program is expanded into products keyed by integer. Each value is a
                        ' Hashtable of lots, and each lot in turn enumerates DictionaryEntry items
                        ' holding ProdottoListaPrelievo objects. The nested loops below walk
                        ' exactly these three levels.
                        Dim ListaProdottiPerLista As Dictionary(Of Integer, Hashtable) = FunzioniOrdiniProduzione.GeneraListaProdottiPerListaPrelievo(DBData, ProdottoComponenteProdotto.Chiave, "", False, ControllaCodProdotto)

                        If ListaProdottiPerLista Is Nothing Then
                            Throw New Exception("er_GeneraListaProdottiPerListaPrelievo" & "_" & ProdottoComponenteProdotto.Chiave)
                        End If

                        ' A program with no products to pick is skipped entirely: it gets no row
                        ' and does not trigger a day header.
                        If ListaProdottiPerLista.Count = 0 Then
                            Continue For
                        End If

                        Dim ListaVerificaImpegnoCommessaDiverso As Boolean = False

                        Dim ListaVerificaListePrelievoDiverse As Boolean = False

                        Dim ChiaviODPCommessa As New List(Of Integer)
                        Dim ChiaviGruppiODPTot As New List(Of Integer)
                        For Each CodProdotto As KeyValuePair(Of Integer, Hashtable) In ListaProdottiPerLista

                            For Each Lotto As DictionaryEntry In CodProdotto.Value

                                For Each KeyProdotto As DictionaryEntry In CType(Lotto.Value, System.Collections.IEnumerable)

                                    Dim ProdottoListaPrelievo As ProdottoListaPrelievo = CType(KeyProdotto.Value, ProdottoListaPrelievo)

                                    ' Every product contributes its comma-separated group keys,
                                    ' and each part must parse as an integer. A blank or
                                    ' non-numeric part makes Int32.Parse throw, and the whole
                                    ' table becomes Nothing.
                                    ChiaviGruppiODPTot.AddRange(Array.ConvertAll(Of String, Integer)(ProdottoListaPrelievo.ListaChiaviDistinte.Split(","), New Converter(Of String, Integer)(AddressOf Int32.Parse)))
                                    ' Job detail keys are optional per product, so blank values
                                    ' are skipped rather than parsed.
                                    If If(ProdottoListaPrelievo.ListaChiaviDettagliCommessa, "").Trim <> "" Then
                                        ChiaviODPCommessa.AddRange(Array.ConvertAll(Of String, Integer)(ProdottoListaPrelievo.ListaChiaviDettagliCommessa.Split(","), New Converter(Of String, Integer)(AddressOf Int32.Parse)))
                                    End If

                                Next

                            Next

                        Next
                        ' Duplicates are removed because several lots can share the same keys.
                        ' Each key is then sent once to the coexistence checks.
                        ChiaviODPCommessa = ChiaviODPCommessa.Distinct.ToList
                        ChiaviGruppiODPTot = ChiaviGruppiODPTot.Distinct.ToList

                        ' The first check gets only the order detail keys and the second only the
                        ' group keys, as the fourth argument. warning (an open list already holds
                        ' one of them) flags the row, while Errore aborts the whole table.
                        Select Case FunzioniMagazzino.ControllaCoesistenzaListeODPCommessa(DBData, ChiaviODPCommessa, Nothing)
                            Case stResult.Errore
                                Throw New Exception("er_ControllaCoesistenzaListeODPCommessa")
                            Case stResult.warning
                                ListaVerificaImpegnoCommessaDiverso = True
                            ' No leaves the flag False, so the program stays selectable as far as
                            ' this check is concerned.
                            Case stResult.No
                        End Select

                        Select Case FunzioniMagazzino.ControllaCoesistenzaListeODPCommessa(DBData, Nothing, Nothing, ChiaviGruppiODPTot)
                            Case stResult.Errore
                                Throw New Exception("er_ControllaCoesistenzaListeODPCommessa")
                            Case stResult.warning
                                ListaVerificaListePrelievoDiverse = True
                            Case stResult.No
                        End Select

                        ' Mancanti collects product codes that are still short on this order. It
                        ' stays empty for programs blocked by either coexistence check, because
                        ' those skip the shortage query below.
                        Dim Mancanti As New List(Of String)

                        GiornoCorrente = ProdottoComponenteProdotto.DataInizio

                        ' Missing components are computed only for programs that can actually go
                        ' into a new list; blocked programs never query their bill lines.
                        If Not ListaVerificaImpegnoCommessaDiverso AndAlso Not ListaVerificaListePrelievoDiverse Then
                            Lista = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(DBData, ProdottoComponenteProdotto.ChiaveOrdine, "")

                            For Each DistOrd As DistintaOrdine In Lista

                                ' Queries the shortage of each bill line of the order as an
                                ' in-house production component, using the Versato commitment
                                ' type. Only a positive QuantitaMancanteSuOrdine counts, so a
                                ' shortage of 0 leaves the product off the list.
                                Dim Impegnato As PWKernel.FunzioniLogistica.Mancante = FunzioniLogistica.RecuperaMancanteComponenteOrdine(DBData, TipoOrdine.ProduzioneInHouse, DistOrd.Chiave, TipoComponenteImpegno.Versato, 0, DistOrd.ChiaveOrdine)

                                If Impegnato.QuantitaMancanteSuOrdine > 0 Then
                                    Mancanti.Add(Impegnato.CodiceProdotto)
                                End If
                            Next
                        End If

                        ' A header is emitted only when the start date differs from the previous
                        ' header's date. Programs with the same day therefore share one header
                        ' only if they arrive consecutively in ListaProgDiProduzione.
                        If UltimoGiornoConGiorno.Date <> ProdottoComponenteProdotto.DataInizio.Date Then

                            'Giorno
                            Row = New TableRow
                            Row.Attributes.Add("height", "25px")
                            Row.CssClass = "OrangeRow"

                            Cella = New TableCell
                            ' The header cell widths add up to 100% in both layouts. Without the
                            ' job column they are 21+9+10+4+4+10+8+8+21+5. With it they are
                            ' 18+9+9+8+4+4+10+8+8+17+5, one column per program-row cell.
                            Cella.Width = If(MOSTRA_COMMESSA, Unit.Percentage(18), Unit.Percentage(21))
                            ButtonCheckAll = New HtmlInputButton
                            ' This button gets a CSS class but no onclick handler here.
                            ButtonCheckAll.Attributes.Add("class", "ButtonPlus")
                            Cella.Controls.Add(ButtonCheckAll)
                            Cella.CssClass = "BoldBlueCell CellaBordataADestra"
                            ' The day name is looked up in the Language dictionary, and the key
                            ' itself is shown when no translation exists. The date follows in
                            ' dd/MM/yyyy.
                            Dim DescGiorno As New Label
                            DescGiorno.Text = " "
                            Select Case GiornoCorrente.DayOfWeek
                                Case DayOfWeek.Monday
                                    DescGiorno.Text &= If(Language.ContainsKey("lunedi"), Language("lunedi"), "lunedi")
                                Case DayOfWeek.Tuesday
                                    DescGiorno.Text &= If(Language.ContainsKey("martedi"), Language("martedi"), "martedi")
                                Case DayOfWeek.Wednesday
                                    DescGiorno.Text &= If(Language.ContainsKey("mercoledi"), Language("mercoledi"), "mercoledi")
                                Case DayOfWeek.Thursday
                                    DescGiorno.Text &= If(Language.ContainsKey("giovedi"), Language("giovedi"), "giovedi")
                                Case DayOfWeek.Friday
                                    DescGiorno.Text &= If(Language.ContainsKey("venerdi"), Language("venerdi"), "venerdi")
                                Case DayOfWeek.Saturday
                                    DescGiorno.Text &= If(Language.ContainsKey("sabato"), Language("sabato"), "sabato")
                                Case DayOfWeek.Sunday
                                    DescGiorno.Text &= If(Language.ContainsKey("domenica"), Language("domenica"), "domenica")
                            End Select
                            DescGiorno.Text &= " " & GiornoCorrente.ToString("dd/MM/yyyy")
                            Cella.Controls.Add(DescGiorno)
                            Row.Cells.Add(Cella)

                            Cella = New TableCell
                            Cella.Width = Unit.Percentage(9)
                            Cella.CssClass = "BoldBlueCell CellaBordataADestra"
                            Row.Cells.Add(Cella)

                            If MOSTRA_COMMESSA Then
                                Cella = New TableCell
                                Cella.Width = Unit.Percentage(9)
                                Cella.CssClass = "BoldBlueCell CellaBordataADestra"
                                Row.Cells.Add(Cella)
                            End If

                            Cella = New TableCell
                            Cella.Width = If(MOSTRA_COMMESSA, Unit.Percentage(8), Unit.Percentage(10))
                            Cella.CssClass = "BoldBlueCell CellaBordataADestra"
                            Row.Cells.Add(Cella)

                            Cella = New TableCell
                            Cella.Width = Unit.Percentage(4)
                            Cella.CssClass = "BoldBlueCell CellaBordataADestra"
                            Row.Cells.Add(Cella)

                            Cella = New TableCell
                            Cella.Width = Unit.Percentage(4)
                            Cella.CssClass = "BoldBlueCell CellaBordataADestra"
                            Row.Cells.Add(Cella)

                            Cella = New TableCell
                            Cella.Width = Unit.Percentage(10)
                            Cella.CssClass = "BoldBlueCell CellaBordataADestra"
                            Row.Cells.Add(Cella)

                            Cella = New TableCell
                            Cella.Width = Unit.Percentage(8)
                            Cella.CssClass = "BoldBlueCell CellaBordataADestra"
                            Row.Cells.Add(Cella)

                            Cella = New TableCell
                            Cella.Width = Unit.Percentage(8)
                            Cella.CssClass = "BoldBlueCell CellaBordataADestra"
                            Row.Cells.Add(Cella)

                            Cella = New TableCell
                            Cella.Width = If(MOSTRA_COMMESSA, Unit.Percentage(17), Unit.Percentage(21))
                            Cella.CssClass = "BoldBlueCell CellaBordataADestra"
                            Row.Cells.Add(Cella)

                            Cella = New TableCell
                            Cella.Width = Unit.Percentage(5)
                            Cella.CssClass = "BoldBlueCell"
                            Cella.HorizontalAlign = HorizontalAlign.Center
                            ButtonCheckAll = New HtmlInputButton
                            ' The check-all and uncheck-all buttons target the group "programmi_"
                            ' plus DataInizio.ToIntStr. That is the same expression used for the
                            ' Group attribute of each program checkbox, so they toggle only this
                            ' day's programs. container2 is JavaScript-encoded so that a quote in
                            ' the request value cannot end the string literal.
                            ButtonCheckAll.Attributes.Add("onclick", "CheckboxSelection(true,'" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','" & "programmi_" & ProdottoComponenteProdotto.DataInizio.ToIntStr & "','EQU');")
                            ButtonCheckAll.Attributes.Add("class", "ButtonCheck")
                            Cella.Controls.Add(ButtonCheckAll)
                            ButtonCheckAll = New HtmlInputButton
                            ButtonCheckAll.Attributes.Add("onclick", "CheckboxSelection(false,'" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','" & "programmi_" & ProdottoComponenteProdotto.DataInizio.ToIntStr & "','EQU');")
                            ButtonCheckAll.Attributes.Add("class", "ButtonUncheck")
                            Cella.Controls.Add(ButtonCheckAll)
                            Row.Cells.Add(Cella)

                            Tabella.Rows.Add(Row)

                            ' Remembers the date just headed, so the following programs with the
                            ' same date add no further header.
                            UltimoGiornoConGiorno = ProdottoComponenteProdotto.DataInizio.Date

                        End If

                        'Dettaglio Programma
                        Row = New TableRow
                        Row.Attributes.Add("height", "20px")
                        ' A checkbox is offered only when neither coexistence check raised a
                        ' warning. It starts checked when the program key was listed in kprog.
                        GeneraWindowCreaListaPrelievo_Tabella_Body_Programma(DBData, Row, GiornoCorrente, ProdottoComponenteProdotto, Mancanti, Not ListaVerificaImpegnoCommessaDiverso AndAlso Not ListaVerificaListePrelievoDiverse, KeyProgFromFiltroProgrammi.Contains(ProdottoComponenteProdotto.Chiave))
                        ' Colours are assigned in order, and the last applicable one wins. Red
                        ' marks shortages, light blue an open list on the same order details, and
                        ' green an open list on the same groups. Green overrides light blue, and
                        ' red can only appear on unflagged rows, since only those compute
                        ' shortages.
                        If Mancanti.Count > 0 Then
                            Row.CssClass = "RedRow"
                        End If
                        If ListaVerificaImpegnoCommessaDiverso Then
                            Row.CssClass = "LightBlueRow"
                        End If
                        If ListaVerificaListePrelievoDiverse Then
                            Row.CssClass = "GreenRow"
                        End If
                        Tabella.Rows.Add(Row)

                    Next

                End If

            End If

            Return Tabella

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Appends the cells of one program row to Row, in the same column order and count as the day
    ''' header. If an exception occurs, it is logged and swallowed, so the caller still adds a row
    ''' that may have only some of its cells, or none.
    ''' </summary>
    Private Sub GeneraWindowCreaListaPrelievo_Tabella_Body_Programma(ByRef DBData As OdbcConnection, ByRef Row As TableRow, ByVal Giorno As Date, ObjProg As ProgrammaProduzione, ByVal Mancanti As List(Of String), ByVal CreaLista As Boolean, ByVal Selezionato As Boolean)
        Try

            ' Loads the order line without notes, since only its product, number, job and delivery
            ' date are displayed.
            Dim Ordine As OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, ObjProg.ChiaveOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)

            ' A key of 0 or less is treated as "order not found" and aborts the row before any
            ' cell is added.
            If Ordine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineProduzione")
            End If

            Dim Cella As New TableCell
            Cella.CssClass = "textTruncate"
            ' Only the five listed states get an icon; any other state shows the product
            ' description without one.
            Select Case ObjProg.StatoProgramma

                Case StatoOrdineProduzione.Parziale
                    Dim StatoProg As New HtmlInputButton
                    StatoProg.Attributes.Add("class", "ButtonLoading")
                    Cella.Controls.Add(StatoProg)

                Case StatoOrdineProduzione.Sospeso
                    Dim StatoProg As New HtmlInputButton
                    StatoProg.Attributes.Add("class", "ButtonPause")
                    Cella.Controls.Add(StatoProg)

                Case StatoOrdineProduzione.Bloccato
                    Dim StatoProg As New HtmlInputButton
                    StatoProg.Attributes.Add("class", "ButtonLoadingRed")
                    Cella.Controls.Add(StatoProg)

                Case StatoOrdineProduzione.Avviato
                    Dim StatoProg As New HtmlInputButton
                    StatoProg.Attributes.Add("class", "ButtonLoadingOrange")
                    Cella.Controls.Add(StatoProg)

                Case StatoOrdineProduzione.Terminato
                    Dim StatoProg As New HtmlInputButton
                    StatoProg.Attributes.Add("class", "ButtonTick")
                    Cella.Controls.Add(StatoProg)

            End Select
            Dim DescProd As New Label
            DescProd.Text = " "
            DescProd.Text &= Ordine.CodiceProdotto & " - " & Ordine.DescProd
            DescProd.CssClass = "textTruncate LinkCell"
            ' Double-clicking the product opens its product card in view mode through the
            ' tab-switch script.
            DescProd.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneProdotti&page=3&codice=" & Ordine.CodiceProdotto & "&modalitascheda=visualizza", ""))
            Cella.Controls.Add(DescProd)
            Row.Cells.Add(Cella)

            Cella = New TableCell
            Dim NumOrdine As New Label
            NumOrdine.CssClass = "textTruncate LinkCell"
            Cella.HorizontalAlign = HorizontalAlign.Center
            NumOrdine.Text = Ordine.NumeroOrdine
            ' The order link keeps the current app and points to page 6 with this order's key.
            ' After GeneraUrl is called, the link opens the details tab in edit mode.
            Dim QueryStringParam As String = "app=" & Request("app")
            QueryStringParam &= "&page=6"
            QueryStringParam = QueryStringParam & "&chiaveordine=" & Ordine.Chiave
            GeneraUrl(QueryStringParam, False, True, False)
            NumOrdine.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & QueryStringParam & "&modalitascheda=modifica" & "&tab=dettagli", ""))
            Cella.Controls.Add(NumOrdine)
            Row.Cells.Add(Cella)

            ' The job cell is added under the same MOSTRA_COMMESSA condition as the header cell;
            ' the two must change together or the columns shift.
            If MOSTRA_COMMESSA Then
                Cella = New TableCell
                NumOrdine = New Label
                NumOrdine.CssClass = "textTruncate LinkCell"
                Cella.HorizontalAlign = HorizontalAlign.Center
                NumOrdine.Text = Ordine.CodiceCommessa
                QueryStringParam = "app=GestioneCommessa"
                QueryStringParam = QueryStringParam & "&page=3"
                QueryStringParam = QueryStringParam & "&commessa=" & Ordine.CodiceCommessa
                GeneraUrl(QueryStringParam, False, True, False)
                NumOrdine.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & QueryStringParam, ""))
                Cella.Controls.Add(NumOrdine)
                Row.Cells.Add(Cella)
            End If

            Cella = New TableCell
            Cella.HorizontalAlign = HorizontalAlign.Center
            ' The requested delivery date is stored as yyyyMMdd and shown as dd/MM/yyyy. When
            ' Utility.IsDate rejects it, the cell stays empty instead of throwing.
            If Utility.IsDate(Ordine.DataConsegnaRichiesta) Then Cella.Text = Date.ParseExact(CStr(Ordine.DataConsegnaRichiesta), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Row.Cells.Add(Cella)

            Cella = New TableCell
            Cella.HorizontalAlign = HorizontalAlign.Center
            Cella.Text = ObjProg.Impianto
            Row.Cells.Add(Cella)

            Cella = New TableCell
            Cella.HorizontalAlign = HorizontalAlign.Center
            Cella.Text = ObjProg.LineaProduzione
            Row.Cells.Add(Cella)

            ' This empty cell fills the header's 10% column and keeps the later cells aligned.
            Cella = New TableCell
            Row.Cells.Add(Cella)

            Cella = New TableCell
            Cella.HorizontalAlign = HorizontalAlign.Right
            ' N0 shows the quantity with group separators and no decimals, in the current culture.
            Cella.Text = ObjProg.Quantita.ToString("N0")
            Row.Cells.Add(Cella)

            Cella = New TableCell
            Cella.HorizontalAlign = HorizontalAlign.Right
            ' The residual is the quantity minus the quantity already delivered, shown only when
            ' positive. For example, 500 - 320 displays 180, while 500 - 500 leaves the cell
            ' blank.
            If ObjProg.Quantita - ObjProg.QuantitaVersata > 0 Then Cella.Text = (ObjProg.Quantita - ObjProg.QuantitaVersata).ToString("N0")
            Row.Cells.Add(Cella)

            Cella = New TableCell
            Cella.CssClass = "textTruncate"
            Cella.Attributes.Add("style", "padding-left:3px;")
            ' Missing codes appear comma-separated in the cell, which may be truncated, and one
            ' per line in the tooltip, so the full list stays readable.
            Cella.Text = String.Join(", ", Mancanti)
            Cella.ToolTip = String.Join(System.Environment.NewLine, Mancanti)
            Row.Cells.Add(Cella)

            Cella = New TableCell
            Cella.HorizontalAlign = HorizontalAlign.Center
            ' The checkbox carries the program key in its "programmi" attribute, and its Group
            ' attribute lets the day header buttons toggle it.
            If CreaLista Then
                Dim CheckPrg As New HtmlInputCheckBox
                CheckPrg.Checked = Selezionato
                CheckPrg.Attributes.Add("programmi", ObjProg.Chiave)
                CheckPrg.Attributes.Add("Group", "programmi_" & ObjProg.DataInizio.ToIntStr)
                Cella.Controls.Add(CheckPrg)
            End If
            Row.Cells.Add(Cella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "FINESTRA CON ANTEPRIMA DELLA LISTA PRELIEVO"

    ''' <summary>
    ''' Creates the 600x450 preview window inside the container named by container2 and fills it. It
    ''' then adds a keyboard manager bound to the window's name, followed by two empty DIV
    ''' containers, all as children of this control.
    ''' </summary>
    Private Sub GeneraWindowAnteprimaListaPrelievo()

        Try

            Dim Window As New WebWindow.WebWindow(Login, "windowanteprimalistaprelievo", True, Request("container2"))
            If Language.ContainsKey("anteprimalistaprelievo") Then Window.Title = Language("anteprimalistaprelievo") Else Window.Title = "anteprimalistaprelievo"
            Window.Width = 600
            Window.Height = 450

            GeneraWindowAnteprimaListaPrelievo_Tabella(Window)

            ' The close script is appended rather than assigned, so any handler already set on the
            ' window is kept. It turns off the action and function key lists registered for this
            ' window.
            Window.OnCloseWindow &= "DeActivateActionKeyList('windowanteprimalistaprelievo');DeActivateFunctionKeyList('toolwindowanteprimalistaprelievo');"

            Me.Controls.Add(Window)

            Dim ActionKey As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction

            ' Enter is mapped to the client id of ButtonCercaCarico within this control.
            ActionKey.EnterKey = Me.ClientID & "_" & "ButtonCercaCarico"

            Dim ActionCarico As New ControlliGrafici.KeyboardManager(Login, ActionKey, "windowanteprimalistaprelievo")
            Me.Controls.Add(ActionCarico)

            Dim Container4 As New HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As New HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Owns its own connection, opened from the company connection string. Finally closes it
    ''' whenever an exception leaves it open.
    ''' </summary>
    Private Sub GeneraWindowAnteprimaListaPrelievo_Tabella(ByRef Window As WebWindow.WebWindow)

        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RaggruppaLista As Boolean = False
            ' A missing or unparsable raggruppalista value leaves grouping off.
            Boolean.TryParse(Request("raggruppalista"), RaggruppaLista)

            Dim ControllaCodProdotto As Boolean = False
            ' Same rule as the selection table: the flag is True only for a non-blank value that
            ' parses as True.
            If If(ListaParametri.ContainsKey("DISABILITACONTROLLOLISTE") AndAlso If(ListaParametri("DISABILITACONTROLLOLISTE"), "").Trim <> "", Boolean.Parse(ListaParametri("DISABILITACONTROLLOLISTE")), False) Then
                ControllaCodProdotto = ListaParametri("DISABILITACONTROLLOLISTE")
            End If

            ' The program keys are passed on exactly as they arrive in the programmi request
            ' value. A Nothing result aborts the preview, leaving the window without a toolbar or
            ' table.
            Dim ListaProdottiPerLista As Dictionary(Of Integer, Hashtable) = FunzioniOrdiniProduzione.GeneraListaProdottiPerListaPrelievo(DBData, Request("programmi"), "", RaggruppaLista, ControllaCodProdotto)

            If ListaProdottiPerLista Is Nothing Then
                Throw New Exception("er_GeneraListaProdottiPerListaPrelievo" & "_" & Request("programmi"))
            End If

            ' The toolbar receives the same product list as the body, so both reflect one read of
            ' the data.
            GeneraWindowAnteprimaListaPrelievo_Tabella_ToolBar(Window, ListaProdottiPerLista)

            Dim Tabella As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrollanteprimalistaprelievo", 337, True, Window.Width, True, True)

            ' The heading is added to the window before the table is added, which places it above
            ' the table.
            GeneraWindowAnteprimaListaPrelievo_Tabella_Intestazione(Window)
            Tabella.Header = GeneraWindowAnteprimaListaPrelievo_Tabella_Header()
            ' The grouping flag is passed to the body builder as well, matching the way the
            ' product list was generated.
            Tabella.Body = GeneraWindowAnteprimaListaPrelievo_Tabella_Body(DBData, ListaProdottiPerLista, RaggruppaLista)
            Window.Controls.Add(Tabella)

            ' Closes the connection on success; on the error path, the Finally block closes it
            ' instead.
            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Sub

#Region "TOOLBAR"

#End Region

#Region "INTESTAZIONE CONTENUTO DEL CAMERINO"

#End Region

#Region "HEADER TABELLA SELEZIONE UDC"

#End Region

#Region "BODY TABELLA SELEZIONE UDC"

#End Region

#End Region

#End Region

#End Region


End Class
