' Sends a sales invoice to the document transit area and builds the popup windows that manage the
' advance payments recorded against an invoice. InviaMailFattura uses two ODBC connections, one to
' the company database and one to the archive, each with its own transaction. It first applies the
' virtual stamp if the invoice is in the request list and commits that step alone. It then queues
' either the already archived document or a freshly generated and archived PDF.
' GeneraWindowAcconti builds the advances window from a toolbar, a header and a table, and adds
' Container4 and Container5 to this control. The toolbar buttons post into Container4, where
' GeneraWindowInserisciAcconto builds its own window and adds Container6 and Container7 for its
' search popups.
Imports System.Globalization
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniFattureVendita

Partial Public Class OperazioniFatture
    Inherits UserControl

#Region "InviaMail"
#Region "Fattura"
    ''' <summary>
    ''' Works on the invoice whose key comes from request "chiavefattura" and reports the outcome
    ''' through VaiSchedaFattura with "ok_inviamail" or "er_inviamail". Any thrown exception,
    ''' including the "er_" exceptions raised below, lands in the single Catch.
    ''' </summary>
    Private Sub InviaMailFattura()
        Dim objCon As New OdbcConnection
        Dim objTrans As OdbcTransaction = Nothing
        Dim objConArc As New OdbcConnection
        Dim objTransArc As OdbcTransaction = Nothing
        Try
            ' The archive connection and its transaction are opened before the company ones. Both
            ' stay open for the whole method because ArchiviaDocFatturaVendita writes through both
            ' pairs in one call.
            objConArc.ConnectionString = Login.DBArchivioString
            objConArc.Open()
            objTransArc = objConArc.BeginTransaction
            objCon.ConnectionString = Login.DBAziendaString
            objCon.Open()
            objTrans = objCon.BeginTransaction

            '' === BOLLO 
            If String.Concat(",", (Request("kfattbollo") & "").Trim(), ",").Contains(String.Concat(",", Integer.Parse(Request("chiavefattura")), ",")) Then
                If Not FunzioniFattureVendita.ApplicaBolloVirtuale(objCon, objTrans, Request("chiavefattura"), True) Then
                    Throw New Exception("er_ApplicaBolloVirtuale_" & Request("chiavefattura"))
                End If
            End If
            ' The stamp is committed on its own, so it stays applied even if a later step fails
            ' and rolls back. A fresh transaction is then started for the remaining work.
            objTrans.Commit()
            objTrans = objCon.BeginTransaction

            '' === CONTROLLO TESTATA FATTURA
            Dim TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(objCon, objTrans, Request("chiavefattura"))
            ' A key of zero or less means the header could not be found.
            If TestataFattura.Chiave <= 0 Then
                Throw New Exception("er_TestataFatturaVendita_" & Request("chiavefattura"))
            End If

            ' An invoice already printed reuses its archived "FATTURAVENDITA" document instead of
            ' generating a new PDF.
            If TestataFattura.Stampato Then
                Dim Documento As PWKernel.FunzioniDocumentale.DocumentProperty = FunzioniDocumentale.PrelevaDocumentoDaChiaveDoc(objCon, objTrans, TestataFattura.Chiave, "FATTURAVENDITA")
                If Documento.Codice <= 0 Then
                    Throw New Exception("er_PrelevaDocumentoDaChiaveDoc")
                End If
                If Not FunzioniInvioDocumenti.InserisciInDocumentiInAreaDiTransito(objCon, objTrans, Documento.Codice) Then
                    Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")
                End If
            Else
                '' === PDF
                Dim StampaImballi As String = False
                ' The flag is optional. Boolean.Parse accepts "True" or "False" in any case, and
                ' any other non-blank text throws.
                If (Request("stampaimballi") & "").Trim() <> "" Then
                    StampaImballi = Boolean.Parse(Request("stampaimballi") & "")
                End If
                Dim UsaCartaIntestata As Boolean = False
                ' The request value for letterhead paper is read only when parameter
                ' ATT_MODALITACARTAINTESTATA exists and parses to true. Otherwise the PDF is
                ' generated with UsaCartaIntestata left False.
                If ListaParametri.ContainsKey("ATT_MODALITACARTAINTESTATA") AndAlso Boolean.Parse(ListaParametri("ATT_MODALITACARTAINTESTATA")) Then
                    If (Request("usacartaintestata") & "").Trim() <> "" Then
                        UsaCartaIntestata = Boolean.Parse(Request("usacartaintestata") & "")
                    End If
                End If
                Dim FileFattura As String = GeneraPdfFattura(TestataFattura.Chiave, StampaImballi, ListaParametri, UsaCartaIntestata)
                ' A blank file name skips archiving and queuing. Execution still reaches the
                ' commits and the "ok_inviamail" result.
                If (FileFattura & "").Trim() <> "" Then
                    ' The returned file value goes through DecryptData before archiving. The key
                    ' returned by the archive call is the one placed in the transit area.
                    Dim ChiaveFattura As Integer = FunzioniFattureVendita.ArchiviaDocFatturaVendita(objCon, objTrans, objConArc, objTransArc, TestataFattura.Chiave, Me.Utility.DecryptData(FileFattura), False, False, "")
                    If ChiaveFattura <= 0 Then
                        Throw New Exception("er_ArchiviaDocFatturaVendita_" & TestataFattura.Chiave)
                    End If
                    If Not FunzioniInvioDocumenti.InserisciInDocumentiInAreaDiTransito(objCon, objTrans, ChiaveFattura) Then
                        Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")
                    End If
                End If
            End If

            ' The company transaction is committed before the archive one. Each variable is set to
            ' Nothing right after its commit, so the Catch never rolls back work that is already
            ' committed.
            objTrans.Commit()
            objTrans = Nothing
            objCon.Close()
            objTransArc.Commit()
            objTransArc = Nothing
            objConArc.Close()

            ' The success result is sent only after both commits and closes have completed.
            VaiSchedaFattura("ok_inviamail")

        Catch ex As Exception
            ' Only transactions still held in a variable are rolled back. If the archive commit
            ' throws, objTrans is already Nothing and only objTransArc is rolled back.
            VaiSchedaFattura("er_inviamail")
            Utility.LogRecord(ex, Login.Utente)
            If objTrans IsNot Nothing Then
                objTrans.Rollback()
            End If
            If objTransArc IsNot Nothing Then
                objTransArc.Rollback()
            End If
        Finally
            ' Closes whatever connection is still open, both after an exception and after the
            ' success path.
            If objCon.State <> ConnectionState.Closed Then
                objCon.Close()
            End If
            If objConArc.State <> ConnectionState.Closed Then
                objConArc.Close()
            End If
        End Try
    End Sub
#End Region
#End Region

#Region "Prenota in cassa"
#Region "Finestra acconti da scadenzario"
    ''' <summary>
    ''' Builds the "windowacconti" window inside the container named by request "container2". When
    ''' it closes, it deactivates its key lists and reloads page 6 with azione "caricatabella" into
    ''' request "container1".
    ''' </summary>
    Private Sub GeneraWindowAcconti()
        Try
            ' Window content is built before the window is added to the control tree, so toolbar,
            ' header and table are already inside it.
            Dim Window As New WebWindow.WebWindow(Login, "windowacconti", True, Request("container2"))
            If Language.ContainsKey("gestioneacconti") Then
                Window.Title = Language("gestioneacconti")
            Else
                Window.Title = "gestioneacconti"
            End If
            Window.Width = 800
            Window.Height = 400
            GeneraWindowAcconti_Tabella(Window)

            Dim Url As String = "app=" & Request("app")
            Url &= "&page=6"
            Url &= "&azione=caricatabella"
            GeneraUrl(Url, False, False, True)
            ' The container name is JavaScript-encoded because it sits inside a single-quoted
            ' literal of the onclose script.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowacconti');DeActivateFunctionKeyList('toolwindowacconti');AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');"
            Me.Controls.Add(Window)

            ' The keyboard manager is bound to the same "windowacconti" id that the onclose script
            ' deactivates.
            Dim KeyboardManager As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction, "windowacconti")
            Me.Controls.Add(KeyboardManager)

            ' These containers are added after the window. The toolbar buttons target ClientID &
            ' "_Container4", so the insert window opens there.
            Dim ContenitoreDiv As HtmlControls.HtmlGenericControl
            ContenitoreDiv = New HtmlControls.HtmlGenericControl("DIV")
            ContenitoreDiv.ID = "Container4"
            Me.Controls.Add(ContenitoreDiv)
            ContenitoreDiv = New HtmlControls.HtmlGenericControl("DIV")
            ContenitoreDiv.ID = "Container5"
            Me.Controls.Add(ContenitoreDiv)
        Catch ex As Exception
            ' Failures are only logged, so the controls added before the failing step remain on
            ' the page.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the invoice header, its list of advances and each linked advance invoice over one
    ''' company connection opened here. It adds toolbar, header and table to the window in that
    ''' order.
    ''' </summary>
    Private Sub GeneraWindowAcconti_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim Con As New OdbcConnection
        Try
            Con.ConnectionString = Login.DBAziendaString
            Con.Open()
            ' A missing header throws before the toolbar is built. The Catch only logs it, so the
            ' window is left empty.
            Dim TestataFattura As TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(Con, Request("chiavefattura"))
            If TestataFattura.Chiave <= 0 Then
                Throw New Exception("er_TestataFattura_" & Request("chiavefattura"))
            End If
            Dim ListaAcconti As ArrayList = FunzioniFattureVendita.RecuperaListaAccontiFattura(Con, Request("chiavefattura"))
            GeneraWindowAcconti_Tabella_ToolBar(Window)
            GeneraWindowAcconti_Tabella_Intestazione(Window, TestataFattura)

            Dim Tabella As Table = New Table
            Tabella.CssClass = "CoolGrid"
            Tabella.CellSpacing = 5
            Tabella.CellPadding = 0
            Tabella.Width = Unit.Percentage(100)

            Dim Row As TableRow = New TableRow
            Row.CssClass = "HeaderRow"

            ' There are four header columns sized 55, 20, 20 and 5 percent. The last one has no
            ' text and holds the delete button of each row.
            Dim Cell As TableCell = New TableHeaderCell
            Cell.Width = Unit.Percentage(55)
            If Language.ContainsKey("fattaccontopagamento") Then
                Cell.Text = Language("fattaccontopagamento")
            Else
                Cell.Text = "fattaccontopagamento"
            End If
            Row.Cells.Add(Cell)

            Cell = New TableHeaderCell
            If Language.ContainsKey("data") Then
                Cell.Text = Language("data")
            Else
                Cell.Text = "data"
            End If
            Cell.Width = Unit.Percentage(20)
            Row.Cells.Add(Cell)

            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(20)
            If Language.ContainsKey("valore") Then
                Cell.Text = Language("valore")
            Else
                Cell.Text = "valore"
            End If
            Row.Cells.Add(Cell)

            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(5)
            Row.Cells.Add(Cell)

            Tabella.Rows.Add(Row)

            ' Builds one row per advance: description, date, amount and delete button.
            For Each Acconto As AccontoFattura In ListaAcconti
                Row = New TableRow
                Cell = New TableCell
                ' An advance tied to an advance invoice shows that invoice's number. Any other
                ' advance shows its payment code followed by the description looked up in
                ' an_modpag_tipo.
                If Acconto.ChiaveFatturaAcconto > 0 Then
                    Dim RecAcconto As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(Con, Acconto.ChiaveFatturaAcconto)
                    ' A linked invoice that cannot be read aborts the whole table, not just this
                    ' row, because the exception is caught outside the loop.
                    If RecAcconto.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaTestataFatturaVendita_" & Acconto.ChiaveFatturaAcconto)
                    End If
                    If Language.ContainsKey("fatturaacconto") Then
                        Cell.Text = Language("fatturaacconto")
                    Else
                        Cell.Text = "fatturaacconto"
                    End If
                    Cell.Text &= " n. " & RecAcconto.NumeroFattura
                Else
                    Cell.Text = Acconto.Pagamento & " - " & Utility.GetCodeValue(Con, "an_modpag_tipo", Acconto.Pagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                End If
                Row.Cells.Add(Cell)

                Cell = New TableCell
                Cell.HorizontalAlign = HorizontalAlign.Center
                ' Data is stored as yyyyMMdd text and is shown only when it passes Utility.IsDate.
                ' Otherwise the cell stays empty.
                If (Utility.IsDate(Acconto.Data)) Then
                    Cell.Text = DateTime.ParseExact(Acconto.Data, "yyyyMMdd", New DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                End If
                Row.Cells.Add(Cell)

                Cell = New TableCell
                Cell.HorizontalAlign = HorizontalAlign.Right
                ' N2 gives two decimals with group separators of the current culture, so 1234.5
                ' shows as "1,234.50" under en-US.
                Cell.Text = Acconto.Valore.ToString("N2")
                Row.Cells.Add(Cell)

                ' Each delete button posts azione "eliminaacconto" with that advance's key. The
                ' response goes into request "container2", the container that holds this window.
                Cell = New TableCell
                Cell.HorizontalAlign = HorizontalAlign.Center
                Dim Button As HtmlInputButton = New HtmlInputButton
                Button.Attributes.Add("class", "ButtonDelete")
                Dim Url As String = "app=" & Request("app")
                Url &= "&page=" & Request("page")
                Url &= "&azione=eliminaacconto"
                Url &= "&chiaveacconto=" & Acconto.Chiave
                GeneraUrl(Url, False, False, True)
                Button.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")
                Cell.Controls.Add(Button)
                Row.Cells.Add(Cell)

                Tabella.Rows.Add(Row)
            Next

            ' The window is cast to Control to add the table through its Controls collection.
            CType(Window, Control).Controls.Add(Tabella)

            Con.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Con.State <> ConnectionState.Closed Then
                Con.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds the toolbar "toolwindowacconti". Its two add buttons exist only when parameter
    ''' VOCESPESAACCONTO is present and not blank.
    ''' </summary>
    Private Sub GeneraWindowAcconti_Tabella_ToolBar(ByRef Window As WebWindow.WebWindow)
        Try
            Dim ToolBar As New ControlliGrafici.ToolBar(Login, "toolwindowacconti", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.Aggiungi)

            Dim TestoButton As String = ""

            ' Both buttons post into ClientID & "_Container4" and are registered with the F11 key.
            ' "insertaccontoscad" adds an advance by payment type and date, and
            ' "insertaccontofatt" adds one by picking an advance invoice.
            If ListaParametri.ContainsKey("VOCESPESAACCONTO") AndAlso (ListaParametri("VOCESPESAACCONTO") & "").Trim() <> "" Then
                Dim Url As String = "app=" & Request("app")
                Url &= "&page=" & Request("page")
                Url &= "&azione=insertaccontoscad"
                GeneraUrl(Url, False, False, True)
                If Language.ContainsKey("insertaccontoscad") Then
                    TestoButton = Language("insertaccontoscad")
                Else
                    TestoButton = "insertaccontoscad"
                End If
                ToolBar.AddButton("AjaxExecute('" & Url & "','" & Me.ClientID & "_Container4','POST');", "ButtonAdd", TestoButton, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F11Key, Nothing)

                Url = "app=" & Request("app")
                Url &= "&page=" & Request("page")
                Url &= "&azione=insertaccontofatt"
                GeneraUrl(Url, False, False, True)
                If Language.ContainsKey("insertaccontofatt") Then
                    TestoButton = Language("insertaccontofatt")
                Else
                    TestoButton = "insertaccontofatt"
                End If
                ToolBar.AddButton("AjaxExecute('" & Url & "','" & Me.ClientID & "_Container4','POST');", "ButtonAdd", TestoButton, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F11Key, Nothing)

            End If

            CType(Window, Control).Controls.Add(ToolBar)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the header of the advances window. The icon cell spans the title, total, advances and
    ''' remaining rows, so RowSpan starts at 4.
    ''' </summary>
    Private Sub GeneraWindowAcconti_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)
        Try
            Dim Tabella As Table = New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0
            Dim Row As TableRow = New TableRow
            Dim CellIcona As TableCell = New TableCell
            CellIcona.RowSpan = 4
            CellIcona.Width = Unit.Pixel(80)
            Dim Icona As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDiv FattureVendita")
            CellIcona.Controls.Add(Icona)
            Row.Cells.Add(CellIcona)
            Dim Cell As TableCell = New TableCell
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("gestioneacconti") Then
                Cell.Text = Language("gestioneacconti")
            Else
                Cell.Text = "gestioneacconti"
            End If
            Row.Cells.Add(Cell)
            Tabella.Rows.Add(Row)

            ' The warning row appears only when VOCESPESAACCONTO exists but is blank, which is
            ' also when the toolbar has no buttons. RowSpan grows by one so the icon still covers
            ' every row.
            If (ListaParametri.ContainsKey("VOCESPESAACCONTO") AndAlso (ListaParametri("VOCESPESAACCONTO") & "").Trim() = "") Then
                CellIcona.RowSpan += 1
                Row = New TableRow
                Cell = New TableCell
                Cell.ColumnSpan = 4
                Cell.CssClass = "RedCell"
                If Language.ContainsKey("rigaaccontononimpostata") Then
                    Cell.Text = Language("rigaaccontononimpostata")
                Else
                    Cell.Text = "rigaaccontononimpostata"
                End If
                Row.Cells.Add(Cell)
                Tabella.Rows.Add(Row)
            End If

            Row = New TableRow
            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("totalefattura") Then
                Cell.Text = Language("totalefattura")
            Else
                Cell.Text = "totalefattura"
            End If
            ' Totale holds the amount still due, so the full total is rebuilt by adding the
            ' advances. With Totale 700 and TotaleAcconti 300, this row shows 1,000.00, the next
            ' shows 300.00 and the remaining-amount row shows 700.00.
            Cell.Text &= " : " & (TestataFattura.Totale + TestataFattura.TotaleAcconti).ToString("N2")
            Row.Cells.Add(Cell)
            Tabella.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("totaleacconti") Then
                Cell.Text = Language("totaleacconti")
            Else
                Cell.Text = "totaleacconti"
            End If
            Cell.Text &= " : " & TestataFattura.TotaleAcconti.ToString("N2")
            Row.Cells.Add(Cell)
            Tabella.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("residuo") Then
                Cell.Text = Language("residuo")
            Else
                Cell.Text = "residuo"
            End If
            Cell.Text &= " : " & TestataFattura.Totale.ToString("N2")
            Row.Cells.Add(Cell)
            Tabella.Rows.Add(Row)

            CType(Window, Control).Controls.Add(Tabella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Finestra insersci acconto"
    ''' <summary>
    ''' Builds "windowinserisciacconto" inside ClientID &amp; "_Container4" and adds Container6 and
    ''' Container7, which the search popups and date selector use as targets. Closing it reloads
    ''' nothing.
    ''' </summary>
    Private Sub GeneraWindowInserisciAcconto()
        Try
            Dim Window As New WebWindow.WebWindow(Login, "windowinserisciacconto", True, Me.ClientID & "_Container4")
            If Language.ContainsKey("inserisciacconto") Then
                Window.Title = Language("inserisciacconto")
            Else
                Window.Title = "inserisciacconto"
            End If
            Window.Width = 600
            Window.Height = 250
            GeneraWindowInserisciAcconto_Tabella(Window)

            Window.OnCloseWindow = "DeActivateActionKeyList('windowinserisciacconto');DeActivateFunctionKeyList('toolwindowinserisciacconto');"
            Me.Controls.Add(Window)

            Dim KeyboardManager As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction, "windowinserisciacconto")
            Me.Controls.Add(KeyboardManager)

            Dim ContenitoreDiv As HtmlControls.HtmlGenericControl
            ContenitoreDiv = New HtmlControls.HtmlGenericControl("DIV")
            ContenitoreDiv.ID = "Container6"
            Me.Controls.Add(ContenitoreDiv)
            ContenitoreDiv = New HtmlControls.HtmlGenericControl("DIV")
            ContenitoreDiv.ID = "Container7"
            Me.Controls.Add(ContenitoreDiv)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the insert form. The rows depend on request "azione": "insertaccontofatt" asks for an
    ''' advance invoice, "insertaccontoscad" asks for a payment type and a date. Both then get an
    ''' amount box and a confirm button.
    ''' </summary>
    Private Sub GeneraWindowInserisciAcconto_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            ' This header lookup uses the overload without a connection, unlike the advances
            ' table.
            Dim TestataFattura As TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(Request("chiavefattura"))
            If TestataFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita")
            End If

            ' The sale reasons of type FatturaAcconto come back as one comma-separated string,
            ' which is turned into the IN list below.
            Dim CausaliFattura As String = FunzioniAnagrafiche.RecuperaCausaliVenditaDaTipo(PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.FatturaAcconto)
            GeneraWindowInserisciAcconto_Tabella_Intestazione(Window, TestataFattura)

            Dim Tabella As Table = New Table
            Tabella.CssClass = "PadTable"

            Dim Row As TableRow = New TableRow
            Dim Cell As TableCell = New TableCell
            Cell.CssClass = "PadCell"

            Dim TabellaInterna As Table = New Table
            TabellaInterna.CssClass = "WhiteTable"
            TabellaInterna.Width = Unit.Percentage(100)
            TabellaInterna.CellSpacing = 5
            TabellaInterna.CellPadding = 0

            If Request("azione") & "" = "insertaccontofatt" Then

                Dim RowInterna As TableRow = New TableRow
                Dim CellInterna As TableCell = New TableCell
                CellInterna.Width = Unit.Percentage(40)
                If Language.ContainsKey("selfatacconto") Then
                    CellInterna.Text = Language("selfatacconto")
                Else
                    CellInterna.Text = "selfatacconto"
                End If
                RowInterna.Cells.Add(CellInterna)

                CellInterna = New TableCell
                CellInterna.Width = Unit.Percentage(60)
                Dim RicercaFattura As New PopUpRicerca.PopupRicerca(Login, "RicercaFattura", "dt_fatven_head", Me.ClientID & "_Container6", Login.DBAziendaString, Application, Me.ClientID & "_Container7", False, Nothing)
                RicercaFattura.Width = Unit.Percentage(90)
                ' Quotes are doubled and every comma becomes "','". For example, "A,B" yields
                ' CAUSALE IN ('A','B'), limiting the search to advance invoices of the same
                ' holder.
                RicercaFattura.Filter = "INTESTATARIO='" & (TestataFattura.IntestatarioOriginale & "").Replace("'", "''") & "' AND CAUSALE IN ('" & CausaliFattura.Replace("'", "''").Replace(",", "','") & "')"
                RicercaFattura.CodeField = "CHIAVE"
                ' The picker stores CHIAVE and shows a text built from number, currency and total.
                RicercaFattura.DescriptionField = "CONCAT('n ',NUMEROFATTURA,' tot ',VALUTA,' ',TOTALE)"
                RicercaFattura.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Descrizione
                RicercaFattura.HighLight = True
                ' A previously chosen invoice is restored when the form is rebuilt from the
                ' request.
                If (Request("chiavefatturaaccontosel") & "").Trim() <> "" Then
                    RicercaFattura.Value = Request("chiavefatturaaccontosel")
                End If
                CellInterna.Controls.Add(RicercaFattura)
                RowInterna.Cells.Add(CellInterna)

                TabellaInterna.Rows.Add(RowInterna)
            ElseIf Request("azione") & "" = "insertaccontoscad" Then
                Dim RowInterna As TableRow = New TableRow
                Dim CellInterna As TableCell = New TableCell
                CellInterna.Width = Unit.Percentage(40)
                If Language.ContainsKey("tipopagamento") Then
                    CellInterna.Text = Language("tipopagamento")
                Else
                    CellInterna.Text = "tipopagamento"
                End If
                RowInterna.Cells.Add(CellInterna)

                CellInterna = New TableCell
                CellInterna.Width = Unit.Percentage(60)
                Dim RicercaPagamento As PopUpRicerca.PopupRicerca
                RicercaPagamento = New PopUpRicerca.PopupRicerca(Login, "RicercaTipoPagamento", "an_modpag_tipo", Me.ClientID & "_Container6", Login.DBAziendaString, Application, Me.ClientID & "_Container7", False, Nothing)
                RicercaPagamento.Width = Unit.Percentage(90)
                RicercaPagamento.HighLight = True
                ' The payment type and the date below are likewise restored from the request when
                ' present.
                If (Request("tipopagamentoacc") & "").Trim() <> "" Then
                    RicercaPagamento.Value = Request("tipopagamentoacc")
                End If
                CellInterna.Controls.Add(RicercaPagamento)
                RowInterna.Cells.Add(CellInterna)

                TabellaInterna.Rows.Add(RowInterna)

                RowInterna = New TableRow
                CellInterna = New TableCell
                CellInterna.Width = Unit.Percentage(40)
                If Language.ContainsKey("data") Then
                    CellInterna.Text = Language("data")
                Else
                    CellInterna.Text = "data"
                End If
                RowInterna.Cells.Add(CellInterna)

                CellInterna = New TableCell
                CellInterna.Width = Unit.Percentage(60)
                Dim SelData As New SelezionaData.SelezionaData(Login, "SelDataAcconto", Me.ClientID & "_Container7", False)
                SelData.HighLight = True
                If (Utility.IsDate((Request("dataacconto") & ""))) Then
                    SelData.Parse(Request("dataacconto"))
                End If
                CellInterna.Controls.Add(SelData)
                RowInterna.Cells.Add(CellInterna)

                TabellaInterna.Rows.Add(RowInterna)
            End If

            Dim SottoRow As TableRow = New TableRow
            Dim SottoCell As TableCell = New TableCell
            If Language.ContainsKey("valore") Then
                SottoCell.Text = Language("valore")
            Else
                SottoCell.Text = "valore"
            End If
            SottoRow.Cells.Add(SottoCell)

            SottoCell = New TableCell

            Dim TxtValore As New TextBox
            TxtValore.CssClass = "InputWhiteRight"
            TxtValore.Width = Unit.Pixel(110)
            TxtValore.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            ' The client id becomes ClientID & "_TextValore", which the confirm script reads.
            ' Renaming this ID breaks the posted amount.
            TxtValore.ID = "TextValore"

            SottoCell.Controls.Add(TxtValore)
            SottoRow.Cells.Add(SottoCell)
            SottoRow.Cells.Add(SottoCell)
            TabellaInterna.Rows.Add(SottoRow)

            SottoRow = New TableRow
            SottoCell = New TableCell
            SottoCell.ColumnSpan = 2
            SottoCell.Text = "&nbsp;"
            SottoRow.Cells.Add(SottoCell)
            TabellaInterna.Rows.Add(SottoRow)

            SottoRow = New TableRow
            SottoCell = New TableCell
            SottoCell.ColumnSpan = 2
            SottoCell.HorizontalAlign = HorizontalAlign.Right

            Dim Button As HtmlInputButton = New HtmlInputButton
            If Language.ContainsKey("conferma") Then
                Button.Value = Language("conferma")
            Else
                Button.Value = "conferma"
            End If
            Button.Attributes.Add("class", "ButtonBlue")
            ' The URL ends up inside AjaxExecute('...'). Each '+ ... +' segment closes and reopens
            ' that literal, so field values are read on the client at click time.
            Dim Url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
            Url &= "&confermato=true"
            Url &= "&valoreacconto='+ $('" & Me.ClientID & "_TextValore').value +'"
            If Request("azione") & "" = "insertaccontoscad" Then
                ' The payment type is read from the hidden field of the "RicercaTipoPagamento"
                ' popup, which holds its code.
                Url &= "&tipopagamentoacc='+ $('" & Me.ClientID & "_RicercaTipoPagamento_Hidden').value +'"
                ' The date is rebuilt as yyyyMMdd, the same layout stored in Data. For example,
                ' month 3 is padded to "03" and the year to four digits.
                Url &= "&dataacconto='+PadLeftNumber($('" & Me.ClientID & "_SelDataAcconto_Anno').value, 4)+PadLeftNumber($('" & Me.ClientID & "_SelDataAcconto_Mese').value, 2)+PadLeftNumber($('" & Me.ClientID & "_SelDataAcconto_Giorno').value, 2) +'"
            ElseIf Request("azione") & "" = "insertaccontofatt" Then
                ' The chosen advance invoice key is read from the hidden field of the
                ' "RicercaFattura" popup.
                Url &= "&chiavefatturaaccontosel='+ $('" & Me.ClientID & "_RicercaFattura_Hidden').value +'"
            End If
            GeneraUrl(Url, False, False, True)
            ' The click first deactivates this window's key lists and then posts into Container4,
            ' passing the window id as a fourth argument.
            Url = "DeActivateActionKeyList('windowinserisciacconto');DeActivateFunctionKeyList('toolwindowinserisciacconto');AjaxExecute('" & Url & "','" & Me.ClientID & "_Container4','POST','windowinserisciacconto')"
            Button.Attributes.Add("onclick", Url)
            SottoCell.Controls.Add(Button)
            SottoRow.Cells.Add(SottoCell)
            TabellaInterna.Rows.Add(SottoRow)

            ' The inner table sits inside a single padded cell of the outer table, which is then
            ' added to the window.
            Cell.Controls.Add(TabellaInterna)
            Row.Controls.Add(Cell)
            Tabella.Controls.Add(Row)

            CType(Window, Control).Controls.Add(Tabella)

        Catch ex As Exception
            ' Errors are only logged, so a missing invoice header leaves the insert window empty.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#End Region

End Class
