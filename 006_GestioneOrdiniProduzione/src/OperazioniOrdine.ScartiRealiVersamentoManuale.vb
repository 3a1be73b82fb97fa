' Builds the manual-deposit window of the production-order control and the grid used to split real
' scrap across defects, and checks the scrap quantities posted back. GeneraWindowVersamentoManuale
' creates the window and hands its content to GeneraWindowVersamentoManuale_Tabella. That method
' opens its own ODBC connection, picks the plant, writes the header and then lays out the data,
' pause and defect sections plus a confirm button. The button's client-side query string carries
' every field back to the server. GeneraWindowScartiReali_Tabella_Dati and
' ControllaDatiScartiReali both name each defect's posted "difrec" and "difnotrec" values by the
' defect's Chiave, so the grid and the check stay in step.
Imports System.Data.Odbc
Imports System.Globalization
Imports System.Web.UI.WebControls
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniAnagrafiche

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Renders one row per defect: code plus looked-up description, three read-only counts, and two
    ''' text boxes for the recovered and not-recovered pieces to assign. Filler rows keep the table
    ''' at a fixed minimum height. On any exception it logs and returns Nothing, so the caller must
    ''' handle a missing table.
    ''' </summary>
    Private Function GeneraWindowScartiReali_Tabella_Dati(ByRef DBData As OdbcConnection, ByVal ListaDiffettosita As Collections.ArrayList) As System.Web.UI.WebControls.Table
        Try
            Dim TableRilevazione As New System.Web.UI.WebControls.Table
            TableRilevazione.CssClass = "CoolGrid"
            TableRilevazione.Width = Unit.Percentage(100)
            TableRilevazione.CellPadding = 0
            TableRilevazione.CellSpacing = 0

            Dim NumeroDifRegistrate As Integer = 0
            For Each Difettosita As Difettosita In ListaDiffettosita
                Dim Row As System.Web.UI.WebControls.TableRow
                Dim Cell As System.Web.UI.WebControls.TableCell

                Row = New System.Web.UI.WebControls.TableRow
                Row.CssClass = "WhiteRow"

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(40)
                ' The description comes from an_prz_difetti, matched on CODICE and read from
                ' DESCRIZIONE; appending "" forces a String even if the lookup yields Nothing.
                Cell.Text = Difettosita.CodiceDifettosita & " - " & Utility.GetCodeValue(DBData, "an_prz_difetti", Difettosita.CodiceDifettosita, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(10)
                Cell.HorizontalAlign = HorizontalAlign.Right
                ' "N0" formats with no decimals but with group separators, and removing commas
                ' drops them where the culture groups with a comma, so 12345 is shown as "12345"
                ' rather than "12,345".
                Cell.Text = Difettosita.NumeroDifettosita.ToString("N0").Replace(",", "")
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(10)
                Cell.HorizontalAlign = HorizontalAlign.Right
                Cell.Text = Difettosita.QtaRecuperata.ToString("N0").Replace(",", "")
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(10)
                Cell.HorizontalAlign = HorizontalAlign.Right
                Cell.Text = Difettosita.NumeroNonRecuperate.ToString("N0").Replace(",", "")
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(15)
                Cell.HorizontalAlign = HorizontalAlign.Center
                Dim Text As New System.Web.UI.WebControls.TextBox
                Text.ID = "TextDifRec" & Difettosita.Chiave
                Text.CssClass = "InputRedRight"
                Text.Width = Unit.Percentage(80)
                ' The box is refilled from the posted "difrec" value so the user's entry survives
                ' a re-render; a blank or whitespace-only value leaves the box empty.
                If (Request("difrec" & Difettosita.Chiave) & "").Trim <> "" Then
                    Text.Text = Request("difrec" & Difettosita.Chiave) & ""
                End If
                Cell.Controls.Add(Text)
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(15)
                Cell.HorizontalAlign = HorizontalAlign.Center
                Text = New System.Web.UI.WebControls.TextBox
                Text.ID = "TextDifNotRec" & Difettosita.Chiave
                Text.CssClass = "InputRedRight"
                Text.Width = Unit.Percentage(80)
                ' Same refill rule for the not-recovered box, read from the posted "difnotrec"
                ' value of this defect.
                If (Request("difnotrec" & Difettosita.Chiave) & "").Trim <> "" Then
                    Text.Text = Request("difnotrec" & Difettosita.Chiave) & ""
                End If
                Cell.Controls.Add(Text)
                Row.Cells.Add(Cell)

                TableRilevazione.Rows.Add(Row)
                ' Counts the real rows so the padding loop below knows how many fillers to add.
                NumeroDifRegistrate += 1

            Next

            ' The loop runs from the row count up to 8 inclusive, so the table always has at least
            ' nine rows: with 3 defects it adds 6 fillers, with 0 it adds 9, and with 9 or more
            ' the range is empty and nothing is added.
            For n As Integer = NumeroDifRegistrate To 8
                'teniamo inalterato il numero di righe della tabella
                Dim Row As New System.Web.UI.WebControls.TableRow
                Row.CssClass = "WhiteRow"
                Dim Cell As System.Web.UI.WebControls.TableCell
                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(40)
                ' "&nbsp;" keeps the empty filler cells from collapsing, so filler rows match the
                ' height of real rows.
                Cell.Text = "&nbsp;"
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(10)
                Cell.Text = "&nbsp;"
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(10)
                Cell.Text = "&nbsp;"
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(10)
                Cell.Text = "&nbsp;"
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(15)
                Cell.Text = "&nbsp;"
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(15)
                Cell.Text = "&nbsp;"
                Row.Cells.Add(Cell)
                TableRilevazione.Rows.Add(Row)

            Next

            Return TableRilevazione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns "" when the posted split is consistent, an "at_" key for a validation failure, or
    ''' "er_ControllaDatiScartiReali" on any exception. Each defect's remaining pieces must not go
    ''' negative, and the overall recovered and not-recovered totals must be fully used up by the
    ''' per-defect entries.
    ''' </summary>
    Private Function ControllaDatiScartiReali() As String
        Dim DbData As New OdbcConnection

        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()

            'recupero dati legati alla rilevazione aperta
            Dim RilevazioneOre As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(DbData, CInt(Request("chiaverilevazione")))
            ' A Chiave of zero or less means the recording was not found; the throw lands in the
            ' Catch, which returns the generic error key.
            If RilevazioneOre.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRilevazioneOre")
            End If

            'recupero le quantità da controllare
            Dim QtaNonRecuperate As Decimal = 0
            'recupero il valore della quantita non recuperata registrata dall'utente nella form di prestampaggio
            If (Request("quantitanonrecuperata") & "").Trim <> "" Then
                ' Commas are turned into dots before parsing with FormatoDecimali, so "2,5" and
                ' "2.5" reach the parser in the same form.
                QtaNonRecuperate = Decimal.Parse(Request("quantitanonrecuperata").Replace(",", "."), FormatoDecimali)
            End If
            Dim QtaRecuperata As Decimal = 0
            'recupero il valore della quantita recuperata registrata dall'utente nella form di prestampaggio
            If (Request("quantitarecuperata") & "").Trim <> "" Then
                ' Same parsing for the total recovered pieces; an absent or blank value leaves the
                ' total at 0.
                QtaRecuperata = Decimal.Parse(Request("quantitarecuperata").Replace(",", "."), FormatoDecimali)
            End If

            'recupera le diffettosita legate al rilevazione e controllo che la somma delle qta diff con somma qta rec e non rec non sia superiore alla qta del rilevamento
            Dim ListaDiffettosita As ArrayList = FunzioniOrdiniProduzione.RecuperaDifettositaRilevazione(DbData, RilevazioneOre.Chiave)
            For Each Difettosita As Difettosita In ListaDiffettosita
                ' Pieces still unassigned for this defect. Example: 10 defective, 3 already
                ' recovered, 2 already not recovered gives 5. Posting difrec=4 and difnotrec=2
                ' then gives -1, and the check below rejects it.
                Dim NumeroDifettosita As Decimal = Difettosita.NumeroDifettosita - Difettosita.QtaRecuperata - Difettosita.NumeroNonRecuperate

                If (Request("difrec" & Difettosita.Chiave) & "").Trim <> "" Then
                    ' Only positive entries count; zero or negative values change neither the
                    ' defect nor the totals. This parse uses the current culture, unlike the
                    ' totals, and a non-numeric entry throws and ends in the error key.
                    If Decimal.Parse(Request("difrec" & Difettosita.Chiave) & "") > 0 Then
                        QtaRecuperata -= Decimal.Parse(Request("difrec" & Difettosita.Chiave) & "")
                        NumeroDifettosita -= Decimal.Parse(Request("difrec" & Difettosita.Chiave) & "")
                    End If
                End If
                If (Request("difnotrec" & Difettosita.Chiave) & "").Trim <> "" Then
                    ' A positive not-recovered entry is taken off both the overall not-recovered
                    ' total and this defect's remaining pieces.
                    If Decimal.Parse(Request("difnotrec" & Difettosita.Chiave) & "") > 0 Then
                        QtaNonRecuperate -= Decimal.Parse(Request("difnotrec" & Difettosita.Chiave) & "")
                        NumeroDifettosita -= Decimal.Parse(Request("difnotrec" & Difettosita.Chiave) & "")
                    End If
                End If

                ' Stops at the first over-allocated defect; the Finally block still closes the
                ' connection on this early return.
                If NumeroDifettosita < 0 Then
                    Return "at_quantitaconfscarti"
                End If

            Next

            'se non ci rimane più nulla da assegnare ovvero non ci sono più pezzi recuperati o non recuperati allora ho terminato i controlli bene
            If QtaNonRecuperate <> 0 Then Return "at_quantitanonrecuperati"
            ' Both totals must reach exactly zero. Example: 5 recovered in total, split 3 and 2
            ' across defects, passes. A split of 3 and 1 leaves 1, and a split of 3 and 3 leaves
            ' -1; both return at_quantitarecuperati. The not-recovered total is checked first, so
            ' its message wins when both are off.
            If QtaRecuperata <> 0 Then Return "at_quantitarecuperati"

            'chiudo la connessione al database
            DbData.Close()

            ' An empty string is the success signal for the caller.
            Return "" 'ok

        Catch ex As Exception
            ' Any parse or database error is logged and reported with one generic key; the Finally
            ' then closes the connection if it is still open.
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiScartiReali"
        Finally
            'verifichiamo se la connessione è stata aperta e nel caso chiudiamola prima di uscire
            If DbData.State <> ConnectionState.Closed Then
                'proviamo a chiudere la connessoine al database
                DbData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds the window with ID "windowversamentomanuale", placed in the container named by the
    ''' request's "container2", at a fixed 1165 by 460 size. Errors are logged and swallowed, so the
    ''' page renders without the window.
    ''' </summary>
    Private Sub GeneraWindowVersamentoManuale()
        Try
            Dim Window As New WebWindow.WebWindow(Login, "windowversamentomanuale", True, Request("container2"))
            ' Localized text falls back to the key itself when the dictionary lacks it; the same
            ' pattern is used for every label in this file.
            If Language.ContainsKey("versamentomanuale") Then Window.Title = Language("versamentomanuale") Else Window.Title = "versamentomanuale"
            Window.Width = 1165
            Window.Height = 460

            GeneraWindowVersamentoManuale_Tabella(Window)

            ' Closing the window deactivates the two key lists registered just below under the
            ' same IDs, which the confirm button also deactivates.
            Window.OnCloseWindow &= "DeActivateActionKeyList('windowversamentomanuale');DeActivateFunctionKeyList('toolwindowversamentomanuale');"
            Me.Controls.Add(Window)

            ' Casting Nothing to each list type only selects the constructor overload; one manager
            ' handles action keys for the window and the other handles function keys for its
            ' toolbar ID.
            Me.Controls.Add(New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListAction), "windowversamentomanuale"))
            Me.Controls.Add(New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowversamentomanuale"))

            Dim Div As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ' Two empty DIVs, Container4 and Container5, are added after the window and are given
            ' no content here.
            Div.ID = "Container4"
            Me.Controls.Add(Div)
            Div = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Div.ID = "Container5"
            Me.Controls.Add(Div)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a connection, resolves the plant, always writes the header, and adds the data, pauses
    ''' and defects sections and the confirm button only when a plant is known. Failures are logged,
    ''' leaving whatever was already added to the window.
    ''' </summary>
    Private Sub GeneraWindowVersamentoManuale_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'recupero l'impianto che dovrò utilizzare dalla watchdog
            Dim ImpiantoSel As String = ""
            'controllo se l'impianto è stato passato in request da watchdog
            If (Request("impianto") & "").Trim <> "" Then
                ' A plant passed in the request takes precedence over any lookup by production
                ' line.
                ImpiantoSel = Request("impianto")

            Else
                'verifico se posso selezionare un impianto dalla linea di produzione
                Dim impiantinumber As Integer = 0
                ' The parameter is wrapped in "%" for a substring match; ODBC binds "?" by
                ' position, so the "@lineaproduzione" name is only a label. An empty search term
                ' gives "%%", which matches every non-null line.
                Dim sql As String = "SELECT CODICE FROM an_prz_impianti WHERE LINEAPRODUZIONE LIKE ?"
                Dim da As OdbcDataAdapter
                da = New OdbcDataAdapter(sql, DBData)
                da.SelectCommand.Parameters.AddWithValue("@lineaproduzione", "%" & Request("cercalineaproduzione") & "%")
                Dim dt As DataTable
                dt = New DataTable
                da.Fill(dt)
                Dim r As IDataReader = dt.CreateDataReader
                While r.Read
                    ' Each row overwrites the selection, so after the loop it holds the last code
                    ' read and the counter holds the number of matches.
                    ImpiantoSel = r("CODICE")
                    impiantinumber += 1
                End While
                r.Close()
                'se la ricerca ritorna più di un impianto allora per la riuscita della funzione è necessario 
                'che l'impianto sia stato passato in request da watchdog
                If impiantinumber <> 1 Then
                    ' Only a single match is usable: with zero or several plants the selection is
                    ' cleared and only the header is shown.
                    ImpiantoSel = ""
                End If
            End If

            'generiamo le intestazione
            GeneraWindowVersamentoManuale_Tabella_Intestazione(Window, ImpiantoSel)

            ' Without a plant, no data, pause, defect or confirm sections are built.
            If (ImpiantoSel & "").Trim <> "" Then

                Dim ObjImpianto As ImpiantoProduzione = FunzioniAnagrafiche.RecuperaImpiantoProduzione(DBData, ImpiantoSel)
                ' An empty Codice means the plant record was not found; the throw skips the whole
                ' body, so only the header remains.
                If (ObjImpianto.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaImpiantoProduzione")
                End If

                ' Url is the inside of a single-quoted JavaScript string. Values known on the
                ' server are escaped with JavaScriptStringEncode, while later pieces close the
                ' quote with "'+ … +'" so live field values are read and URI-encoded in the
                ' browser when the button is clicked.
                Dim Url As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app") & "")
                Url &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page") & "")
                Url &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione") & "")
                GeneraUrl(Url, True, True, False)

                ' Each field is found by the control's ClientID prefix plus a fixed suffix, so
                ' renaming a control breaks the matching parameter here.
                Url &= "&Impianto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaImpianto_Hidden').value)+'"
                Url &= "&codiceprodotto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaProdotto_Hidden').value)+'"
                ' The date is sent as one run of digits: year, month and day selects are padded to
                ' 4, 2 and 2 digits, so month 3 becomes "03".
                Url &= "&datarilevazioneini=' + PadLeftNumber($('" & Me.ClientID & "_SelDataRilevazioneIni_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataRilevazioneIni_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataRilevazioneIni_Giorno').value, 2) +'"
                Url &= "&orarilevazioneini='+ encodeURIComponent($('" & Me.ClientID & "_TextOraRilevazioneIni').value)+'"
                Url &= "&minutirilevazioneini='+ encodeURIComponent($('" & Me.ClientID & "_TextMinutiRilevazioniIni').value)+'"
                Url &= "&datarilevazionefine=' + PadLeftNumber($('" & Me.ClientID & "_SelDataRilevazioneFine_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataRilevazioneFine_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataRilevazioneFine_Giorno').value, 2) +'"
                Url &= "&orarilevazionefine='+ encodeURIComponent($('" & Me.ClientID & "_TextOraRilevazioneFine').value)+'"
                Url &= "&minutirilevazionefine='+ encodeURIComponent($('" & Me.ClientID & "_TextMinutiRilevazioneFine').value)+'"

                Url &= "&numerodipendenti='+ encodeURIComponent($('" & Me.ClientID & "_TextNumDipendenti').value)+'"
                Url &= "&dipendenti='+ encodeURIComponent($('" & Me.ClientID & "_RicercaDipendenti_Hidden').value)+'"
                Url &= "&numeromacchine='+ encodeURIComponent($('" & Me.ClientID & "_TextNumMacchine').value)+'"
                Url &= "&quantita='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantita').value)+'"
                Url &= "&peso='+ encodeURIComponent($('" & Me.ClientID & "_TextPeso').value)+'"
                'check della quantità controllata nel caso sia previsto il controllo del prodotto
                If ObjImpianto.Controllo Then Url &= "&quantitacontrollata='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantitaControllata').value)+'"

                'definizione del numero di pause che dovrò utilizzare
                Dim NumeroNuovePause As Integer = 0
                ' The count of new pauses travels through each round trip. A confirmed
                ' "aggiungipausa" adds one and "eliminapausanuo" removes one, so a posted 2 with
                ' "aggiungipausa" becomes 3. The updated count is written into Url for the next
                ' request.
                If (Request("numeronuovepause") & "").Trim <> "" Then NumeroNuovePause = Integer.Parse(Request("numeronuovepause") & "")
                If (Request("confermato") & "").Trim = "aggiungipausa" Then
                    NumeroNuovePause += 1
                ElseIf (Request("confermato") & "").Trim = "eliminapausanuo" Then
                    NumeroNuovePause -= 1
                End If
                Url &= "&numeronuovepause=" & NumeroNuovePause

                ' For each new pause n, start and end date, hour, minute and reason are read from
                ' controls whose IDs end in "Nuo" plus n; with a count of 0 or less nothing is
                ' added.
                For n As Integer = 1 To NumeroNuovePause
                    Url &= "&datapausaininuo" & n & "=' + PadLeftNumber($('" & Me.ClientID & "_SelDataPausaIniNuo" & n & "_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataPausaIniNuo" & n & "_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataPausaIniNuo" & n & "_Giorno').value, 2) +'"
                    Url &= "&orapausaininuo" & n & "='+ encodeURIComponent($('" & Me.ClientID & "_TextOraPausaIniNuo" & n & "').value)+'"
                    Url &= "&minutipausaininuo" & n & "='+ encodeURIComponent($('" & Me.ClientID & "_TextMinutiPausaIniNuo" & n & "').value)+'"
                    Url &= "&datapausafinenuo" & n & "=' + PadLeftNumber($('" & Me.ClientID & "_SelDataPausaFineNuo" & n & "_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataPausaFineNuo" & n & "_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataPausaFineNuo" & n & "_Giorno').value, 2) +'"
                    Url &= "&orapausafinenuo" & n & "='+ encodeURIComponent($('" & Me.ClientID & "_TextOraPausaFineNuo" & n & "').value)+'"
                    Url &= "&minutipausafinenuo" & n & "='+ encodeURIComponent($('" & Me.ClientID & "_TextMinutiPausaFineNuo" & n & "').value)+'"
                    Url &= "&motivazpausanuo" & n & "='+ encodeURIComponent($('" & Me.ClientID & "_RicercaMotivazPausaNuo" & n & "_Hidden').value)+'"
                Next

                'definizione del numero di difettosita che dovrò utilizzare
                Dim NumeroNuoveDifettosita As Integer = 0
                ' The count of new defects follows the same rule, driven by "aggiungidifettosita"
                ' and "eliminadifettositanuo".
                If (Request("numeronuovedif") & "").Trim <> "" Then NumeroNuoveDifettosita = Integer.Parse(Request("numeronuovedif") & "")
                If (Request("confermato") & "").Trim = "aggiungidifettosita" Then
                    NumeroNuoveDifettosita += 1
                ElseIf (Request("confermato") & "").Trim = "eliminadifettositanuo" Then
                    NumeroNuoveDifettosita -= 1
                End If
                Url &= "&numeronuovedif=" & NumeroNuoveDifettosita

                For n As Integer = 1 To NumeroNuoveDifettosita
                    ' Each new defect contributes its code from the hidden search field and its
                    ' piece count.
                    Url &= "&difettositanuo" & n & "='+ encodeURIComponent($('" & Me.ClientID & "_RicercaDifettositaNuo" & n & "_Hidden').value)+'"
                    Url &= "&numdifnuo" & n & "='+ encodeURIComponent($('" & Me.ClientID & "_TextNumDifNuo" & n & "').value)+'"
                Next

                ' Layout: a data row spanning both columns, then pauses on the left and defects on
                ' the right, a spacer row, and the button row.
                Dim TableContent As New System.Web.UI.WebControls.Table
                TableContent.Width = Unit.Pixel(110)
                TableContent.CssClass = "InTable"
                Dim TableRow As System.Web.UI.WebControls.TableRow
                Dim TableCell As System.Web.UI.WebControls.TableCell

                TableRow = New System.Web.UI.WebControls.TableRow
                TableCell = New System.Web.UI.WebControls.TableCell
                TableCell.ColumnSpan = 2
                ' The plant object is passed so the data section is built for this plant; the
                ' checked quantity was added to Url above only when ObjImpianto.Controllo is set.
                GeneraWindowVersamentoManuale_Tabella_Dati(DBData, TableCell, ObjImpianto)
                TableRow.Cells.Add(TableCell)
                TableContent.Rows.Add(TableRow)

                TableRow = New System.Web.UI.WebControls.TableRow
                TableCell = New System.Web.UI.WebControls.TableCell
                TableCell.VerticalAlign = VerticalAlign.Top
                'genero la tabella delle pause
                GeneraWindowVersamentoManuale_Tabella_Pause(DBData, TableCell, NumeroNuovePause, Url)
                TableRow.Cells.Add(TableCell)

                'genero la tabella delle difettosita
                TableCell = New System.Web.UI.WebControls.TableCell
                TableCell.VerticalAlign = VerticalAlign.Top
                'genero la tabella delle difettosita
                GeneraWindowVersamentoManuale_Tabella_Difettosita(DBData, TableCell, NumeroNuoveDifettosita, Url, ImpiantoSel)
                TableRow.Cells.Add(TableCell)
                TableContent.Rows.Add(TableRow)

                TableRow = New System.Web.UI.WebControls.TableRow
                TableCell = New System.Web.UI.WebControls.TableCell
                TableCell.ColumnSpan = 2
                TableCell.Text = "&nbsp;"
                TableRow.Cells.Add(TableCell)
                TableContent.Rows.Add(TableRow)

                TableRow = New System.Web.UI.WebControls.TableRow
                TableCell = New System.Web.UI.WebControls.TableCell
                TableCell.ColumnSpan = 2
                TableCell.HorizontalAlign = HorizontalAlign.Right
                Dim InputButton As New System.Web.UI.HtmlControls.HtmlInputButton
                InputButton.Attributes.Add("class", "ButtonBlue")
                If Language.ContainsKey("conferma") Then InputButton.Value = Language("conferma") Else InputButton.Value = "conferma"
                ' The closing quote after Url ends the JavaScript string that the "'+ … +'" pieces
                ' kept open, then "&confermato=true" is appended. The key lists are deactivated
                ' before the POST whose response goes into the "container2" element.
                InputButton.Attributes.Add("onclick", "DeActivateActionKeyList('windowversamentomanuale');DeActivateFunctionKeyList('toolwindowversamentomanuale');AjaxExecute('" & Url & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowversamentomanuale');")
                TableCell.Controls.Add(InputButton)
                TableRow.Cells.Add(TableCell)
                TableContent.Rows.Add(TableRow)

                Window.Controls.Add(TableContent)

            End If
            ' The connection is closed here on success and again by Finally on any other path.
            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            'verifichiamo se la connessione è stata aperta e nel caso chiudiamola prima di uscire
            If DBData.State <> ConnectionState.Closed Then
                'proviamo a chiudere la connessoine al database
                DBData.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds the header as a three-cell row: a 60-pixel icon styled by Login.Icona, the localized
    ''' explanation, and the plant block from
    ''' GeneraWindowVersamentoManuale_Tabella_Intestazione_Dati. A three-column "datirilevazione"
    ''' title row follows. Errors are logged and the window is left without a header.
    ''' </summary>
    Private Sub GeneraWindowVersamentoManuale_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByVal ImpiantoSel As String)
        Try
            Dim TableIntestazione As New System.Web.UI.WebControls.Table
            TableIntestazione.CssClass = "WhiteTable"
            TableIntestazione.Width = Unit.Percentage(100)
            TableIntestazione.CellPadding = 3
            TableIntestazione.CellSpacing = 0
            Dim RowIntestazione As System.Web.UI.WebControls.TableRow
            Dim CellIntestazione As System.Web.UI.WebControls.TableCell

            RowIntestazione = New System.Web.UI.WebControls.TableRow
            CellIntestazione = New System.Web.UI.WebControls.TableCell
            CellIntestazione.Width = Unit.Pixel(60)
            Dim DivIcon As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivIcon.Attributes.Add("Class", "IconDiv " & Login.Icona)
            CellIntestazione.Controls.Add(DivIcon)
            RowIntestazione.Cells.Add(CellIntestazione)

            CellIntestazione = New System.Web.UI.WebControls.TableCell
            If Language.ContainsKey("spiegazioneversamentomanuale") Then CellIntestazione.Text = Language("spiegazioneversamentomanuale") Else CellIntestazione.Text = "spiegazioneversamentomanuale"
            RowIntestazione.Cells.Add(CellIntestazione)

            CellIntestazione = New System.Web.UI.WebControls.TableCell
            CellIntestazione.Controls.Add(GeneraWindowVersamentoManuale_Tabella_Intestazione_Dati(ImpiantoSel))
            RowIntestazione.Cells.Add(CellIntestazione)

            TableIntestazione.Rows.Add(RowIntestazione)

            RowIntestazione = New System.Web.UI.WebControls.TableRow
            RowIntestazione.CssClass = "HeaderRow"
            Dim TableHeaderCell As New System.Web.UI.WebControls.TableHeaderCell
            TableHeaderCell.ColumnSpan = 3
            If Language.ContainsKey("datirilevazione") Then TableHeaderCell.Text = Language("datirilevazione") Else TableHeaderCell.Text = "datirilevazione"
            RowIntestazione.Cells.Add(TableHeaderCell)
            TableIntestazione.Rows.Add(RowIntestazione)

            Window.Controls.Add(TableIntestazione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
End Class
