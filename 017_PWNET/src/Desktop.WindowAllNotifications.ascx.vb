' Builds the desktop's "all notifications" window and handles its two bulk actions on
' notifications picked in that window: marking them as read and postponing them.
' GeneraWindoAllNotifications opens a company-database connection and assembles the window from
' toolbar, title, search header and a scrolling table. Each toolbar button posts back an AJAX
' request whose combochiaveprog parameter lists the checked notifications. SegnaComeLetto and
' Rimanda read that list, update every entry inside one ODBC transaction, and then emit SCRIPT
' blocks that reload the search block in container1 and, when the request came from this window,
' the window itself in container2. Every generated script uses the two encoding helpers so request
' values can sit inside single-quoted JavaScript strings.
Imports System.Data.Odbc
Imports System.Web.UI.WebControls
Imports ControlliGrafici


Partial Public Class Desktop
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Appending "" turns a Nothing value into an empty string before encoding. The result is
    ''' escaped for use inside a single-quoted JavaScript literal, which is how every AjaxExecute
    ''' call in this class embeds it.
    ''' </summary>
    Private Function ValoreScript(ByVal Valore As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(CStr(Valore & ""))
    End Function

    ''' <summary>
    ''' URL-encodes first and then JavaScript-escapes, so the value can sit both inside a query
    ''' string and inside a JS literal. For example, "a b&amp;c" becomes "a+b%26c", so the &amp;
    ''' cannot start a new parameter.
    ''' </summary>
    Private Function ValoreUrlScript(ByVal Valore As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(CStr(Valore & "")))
    End Function
    ''' <summary>
    ''' segna la notifica come letta
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SegnaComeLetto()
        ' The connection and transaction are declared outside the Try so that Catch can roll back
        ' and Finally can close whatever was opened.
        Dim DBPwAzienda As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try

            DBPwAzienda.ConnectionString = Login.DBAziendaString
            DBPwAzienda.Open()

            ' A single transaction spans all selected notifications, so they are marked read
            ' together or not at all.
            Transazione = DBPwAzienda.BeginTransaction()

            ' The list is expected as comma-separated "chiave-programma" pairs, as built client
            ' side by CheckedDataToString. For example, "15-A,22-B" gives two passes, and a
            ' trailing comma only yields an empty entry that is skipped.
            Dim NotifichePiste As String = CStr(Request("combochiaveprog") & "").Trim
            For Each NotificaPiste As String In NotifichePiste.Split(",")
                If CStr(NotificaPiste & "").Trim <> "" Then
                    '-----------------------------------------------------
                    '------------------ recupero la notiffica ---------------------
                    '-----------------------------------------------------
                    Dim SQL As String = "SELECT * FROM vl_notifiche where" & _
                        " CHIAVE=?" & _
                        " AND PROGRAMMAORIGINE=?"
                    Dim Notifica As New PWKernel.FunzioniPegasoWeb.Notifica
                    Dim Comand As New OdbcCommand(SQL, DBPwAzienda, Transazione)
                    ' The part before the first "-" is the key and the part after it is the origin
                    ' program. An entry with no "-" makes index 1 throw, which sends the whole
                    ' request into the Catch and rollback.
                    Comand.Parameters.AddWithValue("CHIAVE", CStr(NotificaPiste.Split("-")(0)))
                    Comand.Parameters.AddWithValue("PROGRAMMAORIGINE", CStr(NotificaPiste.Split("-")(1)))
                    Dim Dap As New OdbcDataAdapter(Comand)
                    Dim Tabella As New DataTable()
                    Dap.Fill(Tabella)
                    ' Each row overwrites Notifica, so only the last returned row is kept. If the
                    ' query returns no rows, the freshly constructed structure remains.
                    Dim Righe As IEnumerator = Tabella.Rows.GetEnumerator
                    While Righe.MoveNext
                        Notifica = FunzioniPegasoWeb.RiempiStrutturaNotifica(Righe)
                    End While

                    ' Rejects a lookup whose key is not positive; throwing here rolls back every
                    ' entry already processed in this request.
                    If Notifica.Chiave <= 0 Then
                        Throw New Exception("er_recuperaNotifica_" & NotificaPiste.Split("-")(0))
                    End If
                    '-----------------------------------------------------
                    '------------------ segno come letto ---------------------
                    '-----------------------------------------------------


                    If Not FunzioniPegasoWeb.ModificaNotifica(DBPwAzienda, _
                                                              Transazione, _
                                                              Notifica.Chiave, _
                                                              Notifica.ProgrammaOrigine, _
                                                              Notifica.DataOraNotifica, _
                                                              True, _
                                                              PWKernel.FunzioniPegasoWeb.SendMail.NonInviare, _
                                                              "", _
                                                              "") Then
                        Throw New Exception("er_SegnaComeLettoNotifica_" & Notifica.Chiave)
                    End If
                End If
            Next

            ' Committed only after every entry succeeded; any Throw above skips this line.
            Transazione.Commit()

            DBPwAzienda.Close()

            ' After saving, the search block is reloaded into container1 with the current
            ' cercanotifica filter so the desktop reflects the new state.
            Dim ScriptTab As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ScriptTab.InnerHtml = "AjaxExecute('app=pwnetdesktop"
            ScriptTab.InnerHtml &= "&container1=" & ValoreUrlScript(Request("container1"))
            ScriptTab.InnerHtml &= "&container2=" & ValoreUrlScript(Request("container2"))
            ScriptTab.InnerHtml &= "&azione=bloccoricerca"
            ScriptTab.InnerHtml &= "&cercanotifica=" & ValoreUrlScript(Request("cercanotifica"))
            ScriptTab.InnerHtml &= "','" & ValoreScript(Request("container1")) & "','POST');"
            Me.Controls.Add(ScriptTab)

            ' Only when the action started from the all-notifications window is that window also
            ' reloaded into container2, keeping its own cercanotificaview filter.
            If CStr(Request("windowprovenienza") & "").Trim = "windowallnotifications" Then
                ScriptTab = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                ScriptTab.InnerHtml = "AjaxExecute('app=pwnetdesktop"
                ScriptTab.InnerHtml &= "&container1=" & ValoreUrlScript(Request("container1"))
                ScriptTab.InnerHtml &= "&container2=" & ValoreUrlScript(Request("container2"))
                ScriptTab.InnerHtml &= "&azione=viewallnotifications"
                ScriptTab.InnerHtml &= "&cercanotificaview=" & ValoreUrlScript(Request("cercanotificaview"))
                ScriptTab.InnerHtml &= "&provenienza=windowinfo"
                ScriptTab.InnerHtml &= "','" & ValoreScript(Request("container2")) & "','POST');"
                Me.Controls.Add(ScriptTab)
            End If

            ' Exit Sub still runs Finally, which does nothing here because the connection is
            ' already closed.
            Exit Sub
            '-----------------------------------------------------
            ' GESTIONE ERRORI: Notifica l'errore in una sessione
            '-----------------------------------------------------
        Catch ex As Exception
            ' Transazione is Nothing only if the failure happened before BeginTransaction, for
            ' example while opening the connection.
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, "PWNET")

            ' On failure only the container1 search block is refreshed; the all-notifications
            ' window is not reloaded.
            Dim ScriptTab As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ScriptTab.InnerHtml = "AjaxExecute('app=pwnetdesktop"
            ScriptTab.InnerHtml &= "&container1=" & ValoreUrlScript(Request("container1"))
            ScriptTab.InnerHtml &= "&container2=" & ValoreUrlScript(Request("container2"))
            ScriptTab.InnerHtml &= "&azione=bloccoricerca"
            ScriptTab.InnerHtml &= "&cercanotifica=" & ValoreUrlScript(Request("cercanotifica"))
            ScriptTab.InnerHtml &= "','" & ValoreScript(Request("container1")) & "','POST');"
            Me.Controls.Add(ScriptTab)
            Exit Sub
        Finally
            If DBPwAzienda.State <> ConnectionState.Closed Then DBPwAzienda.Close()
        End Try
    End Sub

    ''' <summary>
    ''' imposta una nuova data per il rimando della notifica
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Rimanda()
        ' Same structure as SegnaComeLetto: one transaction for all selected entries, the same
        ' lookup and the same refresh scripts. Only the update step differs.
        Dim DBPwAzienda As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            DBPwAzienda.ConnectionString = Login.DBAziendaString
            DBPwAzienda.Open()

            Transazione = DBPwAzienda.BeginTransaction()

            ' Uses the same comma-separated "chiave-programma" list format as SegnaComeLetto.
            Dim NotifichePiste As String = CStr(Request("combochiaveprog") & "").Trim
            For Each NotificaPiste As String In NotifichePiste.Split(",")
                If CStr(NotificaPiste & "").Trim <> "" Then
                    '-----------------------------------------------------
                    '------------------ recupero la notiffica ---------------------
                    '-----------------------------------------------------
                    Dim SQL As String = "SELECT * FROM vl_notifiche where" & _
                        " CHIAVE=?" & _
                        " AND PROGRAMMAORIGINE=?"
                    Dim Notifica As New PWKernel.FunzioniPegasoWeb.Notifica
                    Dim Comand As New OdbcCommand(SQL, DBPwAzienda, Transazione)
                    Comand.Parameters.AddWithValue("CHIAVE", CStr(NotificaPiste.Split("-")(0)))
                    Comand.Parameters.AddWithValue("PROGRAMMAORIGINE", CStr(NotificaPiste.Split("-")(1)))
                    Dim Dap As New OdbcDataAdapter(Comand)
                    Dim Tabella As New DataTable()
                    Dap.Fill(Tabella)
                    Dim Righe As IEnumerator = Tabella.Rows.GetEnumerator
                    While Righe.MoveNext
                        Notifica = FunzioniPegasoWeb.RiempiStrutturaNotifica(Righe)
                    End While

                    If Notifica.Chiave <= 0 Then
                        Throw New Exception("er_recuperaNotifica_" & NotificaPiste.Split("-")(0))
                    End If

                    '-----------------------------------------------------
                    '------------------ rimando la notifica alla data indicata ---------------------
                    '-----------------------------------------------------
                    Dim DataOraNotifica As DateTime = Nothing
                    ' Prima di procedere alla modifica verifico che sia stata passata una data
                    If Utility.IsDate(CStr(Request("datarimando") & "").Trim) Then
                        ' Builds "yyyyMMdd HH:mm:ss" from three request values, padding hour and
                        ' minute to two digits. For example, hour "9" and minute "5" become
                        ' "09:05:00". PadLeft never shortens, so a three-digit value makes
                        ' ParseExact throw, as does a missing orarimando or minutirimando. The new
                        ' DateTimeFormatInfo keeps parsing independent of the server culture.
                        DataOraNotifica = DateTime.ParseExact(CStr(Request("datarimando") & "").Trim & " " & Request("orarimando").ToString.PadLeft(2, "0") & ":" & Request("minutirimando").ToString.PadLeft(2, "0") & ":00", "yyyyMMdd HH:mm:ss", New System.Globalization.DateTimeFormatInfo)
                        ' Stores the new date with False and forces mail sending, the opposite
                        ' flags of SegnaComeLetto.
                        If Not FunzioniPegasoWeb.ModificaNotifica(DBPwAzienda, _
                                                                  Transazione, _
                                                                  Notifica.Chiave, _
                                                                  Notifica.ProgrammaOrigine, _
                                                                  DataOraNotifica, _
                                                                  False, _
                                                                  PWKernel.FunzioniPegasoWeb.SendMail.Forzato, _
                                                                  "", _
                                                                  "") Then
                            Throw New Exception("er_RimandaNotifica_" & Notifica.Chiave)
                        End If
                    End If

                End If
            Next

            ' Reached only if no entry threw, so all postponements are saved together.
            Transazione.Commit()

            DBPwAzienda.Close()

            ' Same refresh sequence as after marking read: the container1 search block first, then
            ' the window when windowprovenienza says so.
            Dim ScriptTab As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ScriptTab.InnerHtml = "AjaxExecute('app=pwnetdesktop"
            ScriptTab.InnerHtml &= "&container1=" & ValoreUrlScript(Request("container1"))
            ScriptTab.InnerHtml &= "&container2=" & ValoreUrlScript(Request("container2"))
            ScriptTab.InnerHtml &= "&azione=bloccoricerca"
            ScriptTab.InnerHtml &= "&cercanotifica=" & ValoreUrlScript(Request("cercanotifica"))
            ScriptTab.InnerHtml &= "','" & ValoreScript(Request("container1")) & "','POST');"
            Me.Controls.Add(ScriptTab)

            If CStr(Request("windowprovenienza") & "").Trim = "windowallnotifications" Then
                ScriptTab = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                ScriptTab.InnerHtml = "AjaxExecute('app=pwnetdesktop"
                ScriptTab.InnerHtml &= "&container1=" & ValoreUrlScript(Request("container1"))
                ScriptTab.InnerHtml &= "&container2=" & ValoreUrlScript(Request("container2"))
                ScriptTab.InnerHtml &= "&azione=viewallnotifications"
                ScriptTab.InnerHtml &= "&cercanotificaview=" & ValoreUrlScript(Request("cercanotificaview"))
                ScriptTab.InnerHtml &= "&provenienza=windowinfo"
                ScriptTab.InnerHtml &= "','" & ValoreScript(Request("container2")) & "','POST');"
                Me.Controls.Add(ScriptTab)
            End If

            Exit Sub
            '-----------------------------------------------------
            ' GESTIONE ERRORI: Notifica l'errore in una sessione
            '-----------------------------------------------------
        Catch ex As Exception
            ' Undoes any postponements already written in this request before logging.
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, "PWNET")

            Dim ScriptTab As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ScriptTab.InnerHtml = "AjaxExecute('app=pwnetdesktop"
            ScriptTab.InnerHtml &= "&container1=" & ValoreUrlScript(Request("container1"))
            ScriptTab.InnerHtml &= "&container2=" & ValoreUrlScript(Request("container2"))
            ScriptTab.InnerHtml &= "&azione=bloccoricerca"
            ScriptTab.InnerHtml &= "&cercanotifica=" & ValoreUrlScript(Request("cercanotifica"))
            ScriptTab.InnerHtml &= "','" & ValoreScript(Request("container1")) & "','POST');"
            Me.Controls.Add(ScriptTab)
            Exit Sub
        Finally
            If DBPwAzienda.State <> ConnectionState.Closed Then DBPwAzienda.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Parametri standard di PEGASO
    ''' </summary>
    ''' <param name="Url"></param>
    ''' <remarks></remarks>
    Private Sub GeneraUrl(ByRef Url As String)
        ' Url is ByRef, so the caller's string gains the container1 and container2 parameters that
        ' every AjaxExecute in this class needs.
        Try

            Url &= "&container1=" & ValoreUrlScript(Request("container1"))
            Url &= "&container2=" & ValoreUrlScript(Request("container2"))

        Catch ex As Exception
            ' On failure the error is only logged, and Url may be left without one or both
            ' parameters.
            Utility.LogRecord(ex, Login.Utente)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Key list della window
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneraWindoAllNotifications()
        ' The connection is opened here and passed down so the table body can read notifications.
        ' It must be open before GeneraWindoAllNotifications_Tabella runs.
        Dim DBData As New OdbcConnection
        Try

            ' Apro le connessioni al DB
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()


            ' The window id "windowallnotifications" is the same value that the toolbar sends as
            ' windowprovenienza and that the refresh and close scripts target.
            Dim Window As New WebWindow.WebWindow(Login, "windowallnotifications", True, Request("container2"))

            Window.Width = 900
            Window.Height = 550

            ' verifica se due chiave sono contenute nella tabella delle traduzioni
            If (LanguagePWNET.ContainsKey("infonotifica")) Then
                ' When a translation key is missing, the key itself is shown as the title.
                Window.Title = LanguagePWNET.Item("infonotifica")
            Else
                Window.Title = "infonotifica"
            End If

            ' Fills the window with toolbar, title and scrolling table while DBData is still open.
            GeneraWindoAllNotifications_Tabella(Window, DBData)
            ' Definisce lo script del bottone che deve  eseguire una javascript con delle AJAX
            Dim ScriptBack As String
            ScriptBack = "AjaxExecute('app=pwnetdesktop"
            ScriptBack &= "&container1=" & ValoreUrlScript(Request("container1"))
            ScriptBack &= "&container2=" & ValoreUrlScript(Request("container2"))
            ScriptBack &= "&azione=bloccoricerca"
            ' The '+ ... +' pieces close the JS string literal so the search box's current value
            ' is read and URI-encoded in the browser at the moment of closing, not at render time.
            ScriptBack &= "&cercanotifica='+encodeURIComponent($('" & ClientID & "_FindNotifica').value)+'"
            ScriptBack &= "','" & ValoreScript(Request("container1")) & "','POST');"

            ' Closing the window switches off both keyboard lists registered below and then
            ' reloads the container1 search block.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowallnotifications');" & _
                "DeActivateFunctionKeyList('toolwindowallnotifications');" & _
                ScriptBack

            Me.Controls.Add(Window)

            Dim Tasti As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is bound to the element with id ClientID_ButtonConferma.
            Tasti.EnterKey = ClientID & "_ButtonConferma"

            ' These ids must match the ones passed to DeActivateActionKeyList and
            ' DeActivateFunctionKeyList in OnCloseWindow and the search button.
            Dim KeyM As New KeyboardManager(Login, Tasti, "windowallnotifications")
            Me.Controls.Add(KeyM)
            Dim KeyMFunction As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolwindowallnotifications")
            Me.Controls.Add(KeyMFunction)


            ' Closed explicitly once building is done; Finally only covers the error path.
            DBData.Close()

            Exit Sub
            '-----------------------------------------------------
            ' GESTIONE ERRORI: Notifica l'errore in una sessione
            '-----------------------------------------------------
        Catch ex As Exception
            ' Errors are only logged, so a window that was already added may be rendered
            ' incomplete.
            Utility.LogRecord(ex, Login.Utente)
            Exit Sub
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Tabella Imputazione
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneraWindoAllNotifications_Tabella(ByRef Window As WebWindow.WebWindow, ByRef DBData As OdbcConnection)
        ' Controls are added in display order: toolbar, title table, then the scrolling table with
        ' header, body and footer.
        Try
            '----------------------------------------
            '--------ToolBar --------------------
            '----------------------------------------
            GeneraWindoAllNotifications_Tabella_ToolBar(Window)
            '----------------------------------------
            '--------Title --------------------
            '----------------------------------------
            Dim Table As New Table
            Table.CellSpacing = 0
            Table.CellPadding = 0
            Table.CssClass = "HeaderTable"
            Table.Attributes.Add("style", "border-collapse:initial;")
            Table.Width = Unit.Percentage(100)
            Dim tr As New TableRow
            tr.CssClass = "HeaderRow"
            ' ColumnSpan 3 matches the three cells of the search row built in
            ' GeneraWindoAllNotifications_Tabella_HeaderRow.
            Dim Td As New TableHeaderCell
            ' Imposta le colonne occupate dalla cella
            Td.ColumnSpan = 3
            ' verifica se due chiave sono contenute nella tabella delle traduzioni
            If (LanguagePWNET.ContainsKey("centronotifiche")) Then
                Td.Text = LanguagePWNET.Item("centronotifiche")
            Else
                Td.Text = "centronotifiche"
            End If


            tr.Cells.Add(Td)

            Table.Rows.Add(tr)
            Window.Controls.Add(Table)
            ' The scrolling table takes ClientID, which lets the client-side ids used by the
            ' scripts share the same ClientID_ prefix.
            Dim TabellaScroll As New ControlliGrafici.ScrollTable(Login, ClientID, "TabellaAutoriz", 350, True, 900)
            Me.Controls.Add(TabellaScroll)

            ' Header, body and footer come from three separate builders. The body alone reads the
            ' database through DBData, and a builder that failed can leave its part Nothing.
            TabellaScroll.Header = GeneraWindoAllNotifications_Tabella_HeaderRow()
            TabellaScroll.Body = GeneraWindoAllNotifications_Tabella_Dati(DBData)
            TabellaScroll.Footer = GeneraWindoAllNotifications_Tabella_Rimanda()
            Window.Controls.Add(TabellaScroll)



            Exit Sub

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Costruzione del ToolBar
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneraWindoAllNotifications_Tabella_ToolBar(ByRef Window As WebWindow.WebWindow)
        Try
            Dim ToolTipLanguage As String = ""
            Dim ToolTipValue As String = " "

            ' Both buttons post into container2 with the window id, so the response replaces this
            ' window's content.
            Dim ToolBarInfo As New ToolBar(Login, "toolallnotification", False, ToolBar.AttivaStutturaTastiFunzione.NonAttivare)

            '----------------------------------------
            '--------- Segna come Letto --------------------
            '----------------------------------------
            ' verifica se due chiave sono contenute nella tabella delle traduzioni
            If (LanguagePWNET.ContainsKey("segnacomeletto")) Then
                ToolTipLanguage = LanguagePWNET.Item("segnacomeletto")
            Else
                ToolTipLanguage = "segnacomeletto"
            End If

            ' azione=segnacomeletto is the request that leads to SegnaComeLetto.
            ToolTipValue = "app=" & ValoreUrlScript(Request("app"))
            ToolTipValue &= "&page=" & ValoreUrlScript(Request("page"))
            ToolTipValue &= "&azione=segnacomeletto"
            ToolTipValue &= "&cercanotificaview=" & ValoreUrlScript(Request("cercanotificaview"))
            ' The value of combochiaveprog is computed in the browser from the checked 'notifica'
            ' items of ClientID_TableNotify, giving the comma list the server side splits.
            ToolTipValue &= "&combochiaveprog='+ CheckedDataToString('" & ClientID & "_TableNotify','notifica')+'"
            ' This flag makes the server also reload the window after saving.
            ToolTipValue &= "&windowprovenienza=windowallnotifications"
            GeneraUrl(ToolTipValue)

            ToolBarInfo.AddButton("AjaxExecute('" & ToolTipValue & "','" & ValoreScript(Request("container2")) & "','POST','windowallnotifications');", "ButtonAccept", ToolTipLanguage, Nothing, Nothing)

            '----------------------------------------
            '--------- Rimanda --------------------
            '----------------------------------------
            ' verifica se due chiave sono contenute nella tabella delle traduzioni
            If (LanguagePWNET.ContainsKey("rimanda")) Then
                ToolTipLanguage = LanguagePWNET.Item("rimanda")
            Else
                ToolTipLanguage = "rimanda"
            End If

            ' Unlike the first button, this one re-posts the current azione rather than a fixed
            ' one, carrying the same checked list.
            ToolTipValue = "app=" & ValoreUrlScript(Request("app"))
            ToolTipValue &= "&page=" & ValoreUrlScript(Request("page"))
            ToolTipValue &= "&azione=" & ValoreUrlScript(Request("azione"))
            ToolTipValue &= "&cercanotificaview=" & ValoreUrlScript(Request("cercanotificaview"))
            ToolTipValue &= "&combochiaveprog='+ CheckedDataToString('" & ClientID & "_TableNotify','notifica')+'"
            ToolTipValue &= "&windowprovenienza=windowallnotifications"
            GeneraUrl(ToolTipValue)

            ' Besides the post, the click shows the ClientID_TableSezRimandaAll section on the
            ' client.
            ToolBarInfo.AddButton("AjaxExecute('" & ToolTipValue & "','" & ValoreScript(Request("container2")) & "','POST','windowallnotifications');" & _
                                  "$('" & ClientID & "_TableSezRimandaAll').show();", "ButtonClock", ToolTipLanguage, Nothing, Nothing)

            Window.Controls.Add(ToolBarInfo)

            Exit Sub
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' costruisce la row della tabella, nell'header
    ''' </summary>
    ''' <remarks></remarks>
    Private Function GeneraWindoAllNotifications_Tabella_HeaderRow() As Table
        Try


            Dim Table As New Table
            Table.CssClass = "HeaderTable"
            Table.Width = Unit.Percentage(100)
            Table.CellSpacing = 0
            Table.CellPadding = 0

            '---------------
            '-- Tr Ricerca 
            '---------------
            Dim Tr As New TableRow
            ' Three cells of 87, 5 and 8 percent fill the full width: search text, check/uncheck
            ' buttons and the search button.
            Tr.CssClass = "TrSearch"
            Tr.VerticalAlign = VerticalAlign.Top

            '---------------
            '-- Testo Ricerca 
            '---------------
            Dim Td As New TableCell
            Td.Width = Unit.Percentage(87)
            Dim TextBox As New TextBox
            ' The client id of this box is expected to be ClientID_FindNotificaView, which the
            ' search button reads below.
            TextBox.ID = "FindNotificaView"
            ' Keeps the previous search text after each reload.
            If CStr(Request("cercanotificaview") & "") <> "" Then TextBox.Text = Request("cercanotificaview")
            TextBox.Width = Unit.Percentage(95)
            TextBox.CssClass = "InputWhite"
            Td.Controls.Add(TextBox)
            Tr.Cells.Add(Td)

            '---------------
            '-- Check Button Ricerca 
            '---------------
            Td = New TableCell
            Td.Width = Unit.Percentage(5)
            Td.VerticalAlign = VerticalAlign.Middle
            Dim Button As New System.Web.UI.HtmlControls.HtmlInputButton
            ' The two buttons check or uncheck every selectable row in ClientID_TableNotify on the
            ' client, affecting what CheckedDataToString later collects.
            Button.Attributes.Add("onclick", "CheckboxSelection(true,'" & ClientID & "_TableNotify');")
            Button.Attributes.Add("class", "ButtonCheck")
            Td.Controls.Add(Button)

            Button = New System.Web.UI.HtmlControls.HtmlInputButton
            Button.Attributes.Add("onclick", "CheckboxSelection(false,'" & ClientID & "_TableNotify');")
            Button.Attributes.Add("class", "ButtonUncheck")
            Td.Controls.Add(Button)
            Tr.Cells.Add(Td)

            ' ---------------
            ' ---Button Ricerca
            ' ---------------
            Td = New TableCell
            Td.Width = Unit.Percentage(8)
            Button = New System.Web.UI.HtmlControls.HtmlInputButton
            Button.Attributes.Add("class", "ButtonSearch")
            Button.ID = "SearchNotifyView"
            ' Definisce lo script del bottone che deve  eseguire una javascript con delle AJAX
            Dim Funzione As String
            Funzione = "AjaxExecute('app=" & ValoreUrlScript(Request("app"))
            Funzione &= "&container1=" & ValoreUrlScript(Request("container1"))
            Funzione &= "&container2=" & ValoreUrlScript(Request("container2"))
            Funzione &= "&azione=" & ValoreUrlScript(Request("azione"))
            ' As in the close script, the search text is read and encoded in the browser when
            ' clicked.
            Funzione &= "&cercanotificaview='+encodeURIComponent($('" & ClientID & "_FindNotificaView').value)+'"
            Funzione &= "','" & ValoreScript(Request("container2")) & "','POST','windowallnotifications');"
            ' Keyboard lists are switched off before the window is reloaded into container2.
            Button.Attributes.Add("onclick", "DeActivateActionKeyList('windowallnotifications');" & _
                "DeActivateFunctionKeyList('toolwindowallnotifications');" & _
                Funzione)

            Td.Controls.Add(Button)

            Tr.Cells.Add(Td)
            Table.Rows.Add(Tr)

            Return Table

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returning Nothing leaves the scrolling table without a header rather than stopping
            ' the window build.
            Return Nothing
        End Try
    End Function

End Class
