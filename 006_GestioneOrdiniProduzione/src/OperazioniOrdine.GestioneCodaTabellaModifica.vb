' Builds an editable table of the production orders queued for one plant code (codimp) and handles
' the two actions that change that queue. The body method reads the queued rows and renders one
' table row per order. In "modifica" mode it adds a text box and a drop-down to each row still in
' the Inserito state, and appends to UrlControlli a JavaScript fragment that reads each control's
' value. The confirm method puts that fragment inside the button's AjaxExecute call, so the post
' carries ord_<KPRGPRZ> and urg_<KPRGPRZ> values, which ModificaCoda reads back. ModificaCoda and
' EliminaCompletati each do their database work in one transaction and roll it back on any
' exception.
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan
Imports PWKernel
Imports PopUpRicerca
Imports ExcelMaker
Imports ControlliGrafici
Imports WebWindow
Imports Newtonsoft.Json

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Definizione Variabili"
    ''' <summary>
    ''' Sets the decimals in the "N" format used for QTA and QTAORI: a value of 2 gives "N2", so
    ''' 1234.5 shows as 1,234.50 (separators follow the current culture).
    ''' </summary>
    Private NumeroDecimali As Integer
#End Region

#Region "Gestione Coda"
    ''' <summary>
    ''' On any exception the method logs it and returns Nothing, so the caller must check for
    ''' Nothing. UrlControlli is ByRef: each editable row appends its own fragment, and the caller
    ''' passes the string that has built up to the confirm button.
    ''' </summary>
    Private Function GeneraWindowGestioneCoda_Tabella_Body(ByRef DBData As OdbcConnection, ByRef UrlControlli As String) As Table
        Try
            Dim ListaOrdini As New Table

            ListaOrdini.CssClass = "CoolGridSmall"
            ListaOrdini.Width = Unit.Percentage(100)

            'Recupero gli ordini in coda
            Dim qwe As String = "SELECT * FROM dt_prz_imp_queue WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            qwe = qwe & " AND CODIMP = ?"
            qwe = qwe & " ORDER BY PRODSTATE DESC, ORDINE ASC, URG DESC, INSTIME ASC"
            ' ODBC parameters are positional, so the two AddWithValue calls must stay in the same
            ' order as the ? marks; their names are ignored.
            Dim CmdRicerca As New OdbcDataAdapter(qwe, DBData)
            CmdRicerca.SelectCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' Appending "" turns a Nothing into an empty string, so a missing codimp matches only
            ' rows whose CODIMP is empty instead of failing.
            CmdRicerca.SelectCommand.Parameters.AddWithValue("@CODIMP", Utility.ValidateString((Request("codimp") & "").Trim, TelnoVan.TelnoVan.MatchType.Generico) & "")
            Dim DS_Ricerca As New DataTable
            CmdRicerca.Fill(DS_Ricerca)

            'Per ogni ordine creo una riga nella tabella
            Dim EnumData As IEnumerator
            EnumData = DS_Ricerca.Rows.GetEnumerator
            Dim MyRiga As TableRow = Nothing
            Dim MyCella As TableCell = Nothing
            Dim MyInput As HtmlControls.HtmlInputButton = Nothing
            Dim MyText As TextBox = Nothing
            Dim MyDrop As DropDownList = Nothing
            Dim MyItem As ListItem = Nothing
            ' Column widths must add up to 100%. Without the job column: 55+10+10+10+10+5 = 100.
            ' With it, the first column shrinks to 35 and 35+20+10+10+10+10+5 = 100.
            Dim LarghezzaZeroRow As Integer = 55
            If (MOSTRA_COMMESSA) Then
                LarghezzaZeroRow -= 20
            End If
            While (EnumData.MoveNext)
                MyRiga = New TableRow

                '---Riga ZERO
                'Numero Ordine
                MyCella = New TableCell
                MyCella.CssClass = "textTruncate"
                MyCella.Width = Unit.Percentage(LarghezzaZeroRow)
                MyCella.HorizontalAlign = HorizontalAlign.Center
                ' The order number is looked up only for a positive KORD; otherwise the cell stays
                ' empty and has no double-click link. Double-clicking opens page 6 in read-only
                ' mode for that order key.
                If (EnumData.Current("KORD") > 0) Then
                    MyCella.CssClass &= " LinkCell"
                    MyCella.Text = (Utility.GetCodeValue(DBData, "dt_ordprz", EnumData.Current("KORD"), "CHIAVE", "NUMEROORDINE", True, Nothing, "", -1) & "").Trim
                    MyCella.ToolTip = MyCella.Text
                    MyCella.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=" & HttpUtility.UrlEncode(Request("app") & "") & "&page=6&chiaveordine=" & EnumData.Current("KORD") & "&modalitascheda=visualizza", ""))
                End If
                MyRiga.Cells.Add(MyCella)

                'Numero Commessa o Progetto (se il parametro lo richiede)
                If (MOSTRA_COMMESSA) Then
                    MyCella = New TableCell
                    MyCella.CssClass = "textTruncate"
                    MyCella.Width = Unit.Percentage(20)
                    MyCella.HorizontalAlign = HorizontalAlign.Center
                    ' Uses the same KORD rule as the order-number cell, so queue rows with no
                    ' order leave this column blank.
                    If (EnumData.Current("KORD") > 0) Then
                        MyCella.Text = (Utility.GetCodeValue(DBData, "dt_ordprz", EnumData.Current("KORD"), "CHIAVE", "CODICECOMMESSA", True, Nothing, "", -1) & "").Trim
                        MyCella.ToolTip = MyCella.Text
                    End If
                    MyRiga.Cells.Add(MyCella)
                End If

                'Quantità Prodotta/Da Produrre
                MyCella = New TableCell
                MyCella.CssClass = "textTruncate"
                MyCella.Width = Unit.Percentage(10)
                MyCella.HorizontalAlign = HorizontalAlign.Right
                ' Shows produced over original quantity, e.g. QTA 3 and QTAORI 10 with 2 decimals
                ' give "3.00 / 10.00".
                MyCella.Text = Decimal.Parse(EnumData.Current("QTA")).ToString("N" & NumeroDecimali) & " / " & Decimal.Parse(EnumData.Current("QTAORI")).ToString("N" & NumeroDecimali)
                MyRiga.Cells.Add(MyCella)

                'Picture urgenza
                MyCella = New TableCell
                MyCella.CssClass = "textTruncate"
                MyCella.Width = Unit.Percentage(10)
                MyCella.HorizontalAlign = HorizontalAlign.Center
                If (EnumData.Current("PRODSTATE") <> PWKernel.FunzioniAnagrafiche.StatoProduzione.Inserito OrElse (Request("modwindow") & "").Trim = "" OrElse (Request("modwindow") & "").Trim = "visualizza") Then
                    MyCella.Text = EnumData.Current("ORDINE")
                ElseIf ((Request("modwindow") & "").Trim = "modifica") Then
                    MyText = New TextBox
                    ' The row key in the ID makes each control unique in the table. The fragment
                    ' below looks the control up by Me.ClientID, "_TextOrd_" and the same key.
                    MyText.ID = "TextOrd_" & EnumData.Current("KPRGPRZ")
                    MyText.Width = Unit.Percentage(80)
                    MyText.CssClass = "InputWhiteRight"
                    ' A value already posted as ord_<key> wins over the database value, so the
                    ' user's edits survive when the window is rebuilt.
                    If (Request("ord_" & EnumData.Current("KPRGPRZ")) & "").Trim <> "" Then
                        MyText.Text = (Request("ord_" & EnumData.Current("KPRGPRZ")) & "").Trim
                    Else
                        MyText.Text = EnumData.Current("ORDINE")
                    End If
                    MyText.Attributes.Add("onkeyup", "CheckTextBoxValue(this, 'number');")
                    MyCella.Controls.Add(MyText)

                    'Recupero i valori
                    UrlControlli &= "&ord_" & EnumData.Current("KPRGPRZ") & "='+ encodeURIComponent($('" & Me.ClientID & "_TextOrd_" & EnumData.Current("KPRGPRZ") & "').value) +'"
                End If
                MyRiga.Cells.Add(MyCella)

                'Picture stato
                MyCella = New TableCell
                MyCella.CssClass = "textTruncate"
                MyCella.Width = Unit.Percentage(10)
                MyCella.HorizontalAlign = HorizontalAlign.Center
                If (EnumData.Current("PRODSTATE") <> PWKernel.FunzioniAnagrafiche.StatoProduzione.Inserito OrElse (Request("modwindow") & "").Trim = "" OrElse (Request("modwindow") & "").Trim = "visualizza") Then
                    MyInput = New HtmlControls.HtmlInputButton
                    ' A URG value outside the four listed priorities gets no class and no tooltip,
                    ' but the button is still added.
                    Select Case EnumData.Current("URG")
                        Case PWKernel.FunzioniAnagrafiche.Priorita.Bassa
                            If (Language.ContainsKey("bassa")) Then
                                MyCella.ToolTip = Language("bassa")
                            Else
                                MyCella.ToolTip = "bassa"
                            End If
                            MyInput.Attributes.Add("class", "ButtonPriority_LOW")
                        Case PWKernel.FunzioniAnagrafiche.Priorita.Normale
                            If (Language.ContainsKey("normale")) Then
                                MyCella.ToolTip = Language("normale")
                            Else
                                MyCella.ToolTip = "normale"
                            End If
                            MyInput.Attributes.Add("class", "ButtonPriority_NOR")
                        Case PWKernel.FunzioniAnagrafiche.Priorita.Urgente
                            If (Language.ContainsKey("urgente")) Then
                                MyCella.ToolTip = Language("urgente")
                            Else
                                MyCella.ToolTip = "urgente"
                            End If
                            MyInput.Attributes.Add("class", "ButtonPriority_URG")
                        Case PWKernel.FunzioniAnagrafiche.Priorita.Bloccante
                            If (Language.ContainsKey("bloccante")) Then
                                MyCella.ToolTip = Language("bloccante")
                            Else
                                MyCella.ToolTip = "bloccante"
                            End If
                            MyInput.Attributes.Add("class", "ButtonPriority_LCK")
                    End Select
                    ' The button only shows the priority; the default cursor keeps it from looking
                    ' clickable.
                    MyInput.Attributes.Add("style", "cursor:default")
                    MyCella.Controls.Add(MyInput)
                ElseIf ((Request("modwindow") & "").Trim = "modifica") Then
                    ' The option values are the Priorita values, so the posted urg_<key> is the
                    ' integer that ModificaCoda parses back.
                    MyDrop = New DropDownList
                    MyDrop.Width = Unit.Percentage(80)
                    MyDrop.ID = "DropUrg_" & EnumData.Current("KPRGPRZ")
                    MyDrop.CssClass = "InputWhite"
                    MyItem = New ListItem
                    If (Language.ContainsKey("bassa")) Then
                        MyItem.Text = Language("bassa")
                    Else
                        MyItem.Text = "bassa"
                    End If
                    MyItem.Value = PWKernel.FunzioniAnagrafiche.Priorita.Bassa
                    MyDrop.Items.Add(MyItem)
                    MyItem = New ListItem
                    If (Language.ContainsKey("normale")) Then
                        MyItem.Text = Language("normale")
                    Else
                        MyItem.Text = "normale"
                    End If
                    MyItem.Value = PWKernel.FunzioniAnagrafiche.Priorita.Normale
                    MyDrop.Items.Add(MyItem)
                    MyItem = New ListItem
                    If (Language.ContainsKey("urgente")) Then
                        MyItem.Text = Language("urgente")
                    Else
                        MyItem.Text = "urgente"
                    End If
                    MyItem.Value = PWKernel.FunzioniAnagrafiche.Priorita.Urgente
                    MyDrop.Items.Add(MyItem)
                    MyItem = New ListItem
                    If (Language.ContainsKey("bloccante")) Then
                        MyItem.Text = Language("bloccante")
                    Else
                        MyItem.Text = "bloccante"
                    End If
                    MyItem.Value = PWKernel.FunzioniAnagrafiche.Priorita.Bloccante
                    MyDrop.Items.Add(MyItem)
                    ' A posted urg_<key> takes precedence over the stored URG, for the same reason
                    ' as the order text box.
                    If (Request("urg_" & EnumData.Current("KPRGPRZ")) & "").Trim <> "" Then
                        MyDrop.SelectedValue = (Request("urg_" & EnumData.Current("KPRGPRZ")) & "").Trim
                    Else
                        MyDrop.SelectedValue = EnumData.Current("URG")
                    End If
                    MyCella.Controls.Add(MyDrop)

                    'Recupero i valori
                    UrlControlli &= "&urg_" & EnumData.Current("KPRGPRZ") & "='+ encodeURIComponent($('" & Me.ClientID & "_DropUrg_" & EnumData.Current("KPRGPRZ") & "').value) +'"
                End If
                MyRiga.Cells.Add(MyCella)

                'Picture work
                MyCella = New TableCell
                MyCella.CssClass = "textTruncate"
                MyCella.Width = Unit.Percentage(10)
                MyCella.HorizontalAlign = HorizontalAlign.Center
                ' Inserito rows get no icon, Aperto rows a loading button, and Chiuso rows a tick;
                ' any other state leaves the cell empty.
                Select Case EnumData.Current("PRODSTATE")
                    Case PWKernel.FunzioniAnagrafiche.StatoProduzione.Inserito
                    Case PWKernel.FunzioniAnagrafiche.StatoProduzione.Aperto
                        MyInput = New HtmlControls.HtmlInputButton
                        MyInput.Attributes.Add("class", "ButtonLoading")
                        MyCella.Controls.Add(MyInput)
                    Case PWKernel.FunzioniAnagrafiche.StatoProduzione.Chiuso
                        MyInput = New HtmlControls.HtmlInputButton
                        MyInput.Attributes.Add("class", "ButtonTick")
                        MyCella.Controls.Add(MyInput)
                End Select
                MyRiga.Cells.Add(MyCella)

                'Delete
                MyCella = New TableCell
                MyCella.CssClass = "textTruncate"
                MyCella.Width = Unit.Percentage(5)
                MyCella.HorizontalAlign = HorizontalAlign.Center

                'Add Row
                MyRiga.Cells.Add(MyCella)
                ListaOrdini.Rows.Add(MyRiga)
            End While

            Return ListaOrdini
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds a one-button table to the window. The button posts back the current app, page, azione
    ''' and codimp, plus every fragment from the body method and confermato=true, into the element
    ''' named by container2.
    ''' </summary>
    Private Sub GeneraWindowGestioneCoda_Tabella_Conferma(ByRef Window As WebWindow.WebWindow, ByVal UrlControlli As String)
        Try
            Dim TabellaConferma = New Table
            TabellaConferma.CssClass = "WhiteTable"
            TabellaConferma.Width = Unit.Percentage(100)
            TabellaConferma.CellPadding = 3
            TabellaConferma.CellSpacing = 3

            Dim MyRiga As New TableRow
            Dim MyCella As New TableCell
            MyCella.HorizontalAlign = HorizontalAlign.Right
            Dim MyInput As New HtmlControls.HtmlInputButton
            MyInput.Attributes.Add("class", "ButtonBlue")
            If Language.ContainsKey("conferma") Then
                MyInput.Value = Language("conferma")
            Else
                MyInput.Value = "conferma"
            End If
            ' Request values are URL-encoded one by one. The Url as a whole must not be
            ' JavaScript-encoded, or the quotes inside the UrlControlli fragments would no longer
            ' break out of the string and the field values would not be read.
            Dim Url As String = "app=" & HttpUtility.UrlEncode(Request("app") & "")
            Url &= "&page=" & HttpUtility.UrlEncode(Request("page") & "")
            Url &= "&azione=" & HttpUtility.UrlEncode(Request("azione") & "")
            Url &= "&codimp=" & HttpUtility.UrlEncode(Request("codimp") & "")
            Url &= UrlControlli
            GeneraUrl(Url, False, False, False)
            ' Disables the window's action and function key lists before the call, then replaces
            ' the container's content with the response to the confirmed post.
            MyInput.Attributes.Add("onclick", "DeActivateActionKeyList('windowgestionecoda');DeActivateFunctionKeyList('toolwindowgestionecoda');AjaxExecute('" & Url & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowgestionecoda');")
            MyCella.Controls.Add(MyInput)
            MyRiga.Cells.Add(MyCella)
            TabellaConferma.Rows.Add(MyRiga)
            Window.Controls.Add(TabellaConferma)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a message key: empty when codimp is present, "at_codimp" when it is missing, and an
    ''' "er_" key if the check itself throws.
    ''' </summary>
    Private Function ControllaDatiModificaCoda() As String
        Try
            If (Request("codimp") & "").Trim = "" Then Return "at_codimp"
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiModificaCoda"
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection to the company database and runs every queue update in one
    ''' transaction, so either all edited rows change or none do. Only rows in the Inserito state
    ''' are touched, matching the rows the table lets the user edit.
    ''' </summary>
    Private Sub ModificaCoda()
        Dim ConnessioneLocale As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            ConnessioneLocale.ConnectionString = Login.DBAziendaString
            ConnessioneLocale.Open()
            Transazione = ConnessioneLocale.BeginTransaction

            ' CONTROLLA CHE SIA STATO PASSATO IL PARAMETRO CODIMP
            If (Request("codimp") & "").Trim = "" Then Throw New Exception("er_codimp")

            ' RECUPERO LA LISTA DEGLI ordini IN CODA PER LA CAPOSCALA
            Dim ListaOrdini As List(Of PWKernel.FunzioniAnagrafiche.OrdInCoda) = FunzioniAnagrafiche.RecuperaListaOrdInCoda(ConnessioneLocale, Transazione, (Request("codimp") & "").Trim)
            If (ListaOrdini IsNot Nothing) Then
                ' Both values are overwritten from each row before use; the initial -1 and 0 never
                ' reach the update.
                Dim UrgLoad As PWKernel.FunzioniAnagrafiche.Priorita = -1
                Dim OrdLoad As Integer = 0
                For Each Riga As PWKernel.FunzioniAnagrafiche.OrdInCoda In ListaOrdini
                    If (Riga.ProdState = PWKernel.FunzioniAnagrafiche.StatoProduzione.Inserito) Then
                        UrgLoad = Riga.Urg
                        OrdLoad = Riga.Ordine
                        ' TryParse with a throwaway Integer only tests the text. A non-numeric
                        ' value such as "abc" keeps the stored value. Example: key 42 with Urg 1
                        ' and Ordine 3, posted ord_42=7 and no urg_42, calls the update with (42,
                        ' 1, 7).
                        If ((Request("urg_" & Riga.KPrgPrz) & "").Trim <> "" AndAlso Integer.TryParse((Request("urg_" & Riga.KPrgPrz) & "").Trim, New Integer)) Then UrgLoad = Integer.Parse((Request("urg_" & Riga.KPrgPrz) & "").Trim)
                        If ((Request("ord_" & Riga.KPrgPrz) & "").Trim <> "" AndAlso Integer.TryParse((Request("ord_" & Riga.KPrgPrz) & "").Trim, New Integer)) Then OrdLoad = Integer.Parse((Request("ord_" & Riga.KPrgPrz) & "").Trim)
                        If FunzioniAnagrafiche.ModificaOrdineInCoda(ConnessioneLocale, Transazione, Riga.KPrgPrz, UrgLoad, OrdLoad) = False Then
                            ' The exception text records key, urgency and order so the log shows
                            ' which row failed; the user sees only er_modificacoda.
                            Throw New Exception("er_ModificaOrdineInCoda_" & Riga.KPrgPrz & "_" & UrgLoad & "_" & OrdLoad)
                        End If
                    End If
                Next
            End If

            ' FINITO
            Transazione.Commit()
            ConnessioneLocale.Close()
            VaiGestioneMES("ok_modificacoda")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Transazione is still Nothing if Open or BeginTransaction failed, so rollback is
            ' attempted only once a transaction exists.
            If (Transazione IsNot Nothing) Then Transazione.Rollback()
            VaiGestioneMES("er_modificacoda")
        Finally
            ' Runs on both paths; after the explicit Close on success the state is already Closed
            ' and nothing more happens.
            If (ConnessioneLocale.State <> ConnectionState.Closed) Then ConnessioneLocale.Close()
        End Try
    End Sub

    ''' <summary>
    ''' codimp is required only when fromwindow parses as True. A fromwindow value other than "true"
    ''' or "false" (any case) makes Boolean.Parse throw, which returns
    ''' "er_ControllaDatiEliminaCompletati".
    ''' </summary>
    Private Function ControllaDatiEliminaCompletati() As String
        Try
            If (Request("fromwindow") & "").Trim <> "" AndAlso Boolean.Parse((Request("fromwindow") & "").Trim) Then
                If (Request("codimp") & "").Trim = "" Then Return "at_codimp"
            End If
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiEliminaCompletati"
        End Try
    End Function

    ''' <summary>
    ''' Removes the completed orders for CODIMP from the queue in one transaction. When called from
    ''' the queue window it then injects a script that reloads that window. Otherwise it reports
    ''' through VaiGestioneMES, using the same ok/er keys as ModificaCoda.
    ''' </summary>
    Private Sub EliminaCompletati()
        Dim ConnessioneLocale As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            ConnessioneLocale.ConnectionString = Login.DBAziendaString
            ConnessioneLocale.Open()
            Transazione = ConnessioneLocale.BeginTransaction

            ' Without fromwindow, an empty codimp is not rejected and is passed to
            ' EliminaOrdCompletatiInCoda as an empty string.
            Dim CODIMP As String = (Request("codimp") & "").Trim

            ' CONTROLLA CHE SIA STATO PASSATO IL PARAMETRO CODIMP
            If (Request("fromwindow") & "").Trim <> "" AndAlso Boolean.Parse((Request("fromwindow") & "").Trim) Then
                If (Request("codimp") & "").Trim = "" Then Throw New Exception("er_codimp")
            Else
                ' COME MESSAGGIO DI REFRESH GRIGLIA ORDINI
            End If

            ' CANCELLO I VARI ORDINI completati DALLA CODA ORDINI
            If FunzioniAnagrafiche.EliminaOrdCompletatiInCoda(ConnessioneLocale, Transazione, CODIMP) = False Then
                Throw New Exception("er_EliminaOrdCompletatiInCoda_" & CODIMP)
            End If

            ' FINITO
            Transazione.Commit()
            ConnessioneLocale.Close()

            ' Re-reads the same request value as the earlier test, so it takes the same branch.
            If (Request("fromwindow") & "").Trim <> "" AndAlso Boolean.Parse((Request("fromwindow") & "").Trim) Then
                Dim Url As String = "app=" & HttpUtility.UrlEncode(Request("app") & "")
                ' Rebuilds the queue-management request (page 2, azione gestiscicoda) for the same
                ' plant, so the reload shows the queue after the deletions.
                Url &= "&page=2"
                Url &= "&azione=gestiscicoda"
                Url &= "&codimp=" & HttpUtility.UrlEncode(CODIMP)
                GeneraUrl(Url, False, False, False)

                Dim MyScript2 As New System.Web.UI.HtmlControls.HtmlGenericControl("script")
                ' The script runs when this control's output is rendered and posts into
                ' container2, replacing the window content with the refreshed queue.
                MyScript2.InnerHtml = "AjaxExecute('" & Url & "', '" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "', 'POST');"
                Me.Controls.Add(MyScript2)
            Else
                VaiGestioneMES("ok_modificacoda")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If (Transazione IsNot Nothing) Then Transazione.Rollback()
            ' Closed here before the reload script is built; the Finally block checks the state
            ' again, so a second Close does not happen.
            ConnessioneLocale.Close()

            ' On failure the window path still reloads the queue, so the user sees the unchanged
            ' list instead of an error key. Only the non-window path reports er_modificacoda.
            If (Request("fromwindow") & "").Trim <> "" AndAlso Boolean.Parse((Request("fromwindow") & "").Trim) Then
                Dim Url As String = "app=" & HttpUtility.UrlEncode(Request("app") & "")
                Url &= "&page=2"
                Url &= "&azione=gestiscicoda"
                Url &= "&codimp=" & HttpUtility.UrlEncode((Request("codimp") & "").Trim)
                GeneraUrl(Url, False, False, False)

                Dim MyScript2 As New System.Web.UI.HtmlControls.HtmlGenericControl("script")
                MyScript2.InnerHtml = "AjaxExecute('" & Url & "', '" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "', 'POST');"
                Me.Controls.Add(MyScript2)
            Else
                VaiGestioneMES("er_modificacoda")
            End If
        Finally
            If (ConnessioneLocale.State <> ConnectionState.Closed) Then ConnessioneLocale.Close()
        End Try
    End Sub

#End Region


End Class
