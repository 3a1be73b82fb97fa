' Builds and checks the two pre-invoice confirmation popups for this user control.
' ControllaDatiConfermaPreFatture returns an empty string when the request may go ahead, or a
' message key. GeneraWindowConfermaPreFatture builds the window that confirms the invoice keys in
' listachiavifatt under a new invoice date. GeneraWindowConfermaPreFattureDaA builds the window
' that selects pre-invoices by a date range or a number range, plus an agent and a new date. In
' each window the builder calls _Tabella, and _Tabella calls _Intestazione first, so the header
' renders above the form; the Conferma button posts the form values with confermato=true into
' container2. ListaFunzioni drives the agent rules both in the check and in the agent search
' filter.
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniStampe

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Permission settings looked up by key: AUTORIZZATUTTIAGENTI is read with Boolean.Parse, and
    ''' AGENTIAUTORIZZATI is a comma-separated list of agent codes. A value Boolean.Parse rejects
    ''' throws, and the enclosing Catch handles it.
    ''' </summary>
    Private ListaFunzioni As Dictionary(Of String, String)
    ''' <summary>
    ''' Used only in the range window, to load the record for the logged-in user's linked element.
    ''' </summary>
    Private FunzioniElementi As PWKernel.FunzioniElementi
    ''' <summary>
    ''' Used only to ask whether a BatchFatture configuration exists for the user; the answer
    ''' decides whether the print checkbox is shown.
    ''' </summary>
    Private FunzioniStampe As PWKernel.FunzioniStampe


    ''' <summary>
    ''' Checks run in order and the first one that fails decides the key returned. An empty string
    ''' means every check passed.
    ''' </summary>
    Private Function ControllaDatiConfermaPreFatture() As String
        Try
            ' Appending "" turns a missing parameter (Nothing) into an empty string, so Trim
            ' cannot throw. An azione other than the two cases skips the action-specific checks
            ' but still runs the agent and date checks below.
            Select Case (Request("azione") & "").Trim()
                Case "confermaprefatture"
                    ' The key-list window needs at least one invoice key. Only blankness is
                    ' checked here, not the keys' format.
                    If (Request("listachiavifatt") & "").Trim() = "" Then
                        Return "at_chiavifatture"
                    End If

                Case "confermaprefatturedaa"
                    ' The range action fails only when all four filters are missing or invalid.
                    ' For example, numeroa=25 with no dates passes, and so does a single valid
                    ' datafatturada.
                    If Utility.IsDate((Request("datafatturada") & "").Trim()) = False AndAlso Utility.IsDate((Request("datafatturaa") & "").Trim()) = False AndAlso (Request("numeroda") & "").Trim() = "" AndAlso (Request("numeroa") & "").Trim() = "" Then
                        Return "at_filtrieliminafatture"
                    End If
            End Select

            'L'AUTORIZZAZIONE RIGUARDA TUTTI I TIPI DI AGENTE
            If ListaFunzioni.ContainsKey("AUTORIZZATUTTIAGENTI") = True AndAlso Boolean.Parse(ListaFunzioni("AUTORIZZATUTTIAGENTI")) = True Then

            Else
                'LISTA AGENTI AUTORIZZATI
                If ListaFunzioni.ContainsKey("AGENTIAUTORIZZATI") = True AndAlso ListaFunzioni("AGENTIAUTORIZZATI") <> "" Then
                    ' The agent is required only when AUTORIZZATUTTIAGENTI is not true and the
                    ' authorised list is non-empty. Here the code checks only that an agent was
                    ' given.
                    If (Request("agente") & "").Trim() = "" Then
                        Return "at_agente"
                    End If
                End If
            End If

            ' A blank new date is accepted here. Only a non-blank value that Utility.IsDate
            ' rejects fails this check.
            If (Request("datanuovafattura") & "").Trim() <> "" AndAlso Utility.IsDate((Request("datanuovafattura") & "").Trim()) = False Then
                Return "at_datanuovafattura"
            End If

            Return ""
        Catch ex As Exception
            ' Any exception, including a failed Boolean.Parse, is logged and becomes a key, so the
            ' caller always gets a string back.
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiConfermaPreFatture"
        End Try
    End Function


    ''' <summary>
    ''' The window id "windowconfermaprefatture" is repeated in OnCloseWindow, in both keyboard
    ''' managers and in the button's onclick. All of these copies must change together.
    ''' </summary>
    Private Sub GeneraWindowConfermaPreFatture()
        Try
            Dim Window As New WebWindow.WebWindow(Login, "windowconfermaprefatture", True, Request("container2"))
            If Language.ContainsKey("confermaprefatture") = True Then
                ' The translation for the key is used when present; otherwise the raw key is shown
                ' as the title. The same pattern is used for every label in this file.
                Window.Title = Language("confermaprefatture")
            Else
                Window.Title = "confermaprefatture"
            End If
            Window.Width = 350
            Window.Height = 180


            ' The window's content is filled in before the window is added to Controls.
            GeneraWindowConfermaPreFatture_Tabella(Window)

            ' Closing the window switches off the two key lists that keyboard1 and keyboard2
            ' register under the same ids.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowconfermaprefatture');DeActivateFunctionKeyList('toolwindowconfermaprefatture');"

            Controls.Add(Window)


            ' One manager handles action keys for the window id and the other handles function
            ' keys for the "tool" prefixed id.
            Dim keyboard1 As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction, "windowconfermaprefatture")
            Me.Controls.Add(keyboard1)
            Dim keyboard2 As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowconfermaprefatture")
            Me.Controls.Add(keyboard2)


            ' These divs are created after the window. Container5's client id, Me.ClientID +
            ' "_Container5", is handed to every date selector and the agent search as their
            ' container, so its ID must stay "Container5".
            Dim Container4 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)


            Dim Container5 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' The connection is opened before any control is built. The Finally block closes it even when
    ''' the build fails part way.
    ''' </summary>
    Private Sub GeneraWindowConfermaPreFatture_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim cn As New System.Data.Odbc.OdbcConnection
        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()

            ' The header table is added to the window first, so it appears above tabella2.
            GeneraWindowConfermaPreFatture_Tabella_Intestazione(Window)

            ' The outer PadTable holds a single cell that wraps the inner WhiteTable, where the
            ' form rows go.
            Dim tabella2 As New System.Web.UI.WebControls.Table
            tabella2.CssClass = "PadTable"
            tabella2.Width = System.Web.UI.WebControls.Unit.Percentage(100)

            Dim riga2 As New System.Web.UI.WebControls.TableRow
            Dim cella2 As New System.Web.UI.WebControls.TableCell
            cella2.CssClass = "PadCell"

            Dim tabella3 As New System.Web.UI.WebControls.Table
            tabella3.CssClass = "WhiteTable"
            tabella3.CellSpacing = 0
            tabella3.CellPadding = 0
            tabella3.Width = System.Web.UI.WebControls.Unit.Percentage(100)

            Dim riga3 As New System.Web.UI.WebControls.TableRow
            Dim cella3 As New System.Web.UI.WebControls.TableCell
            Dim data As SelezionaData.SelezionaData = Nothing

            riga3 = New System.Web.UI.WebControls.TableRow
            cella3 = New System.Web.UI.WebControls.TableCell
            cella3.Width = System.Web.UI.WebControls.Unit.Percentage(30)
            cella3.CssClass = "BlueCell"
            If Language.ContainsKey("datafattura") = True Then
                cella3.Text = Language("datafattura")
            Else
                cella3.Text = "datafattura"
            End If
            riga3.Cells.Add(cella3)
            cella3 = New System.Web.UI.WebControls.TableCell
            cella3.Width = System.Web.UI.WebControls.Unit.Percentage(70)
            cella3.CssClass = "BlueCell"
            ' The selector id "DataNuovaFattura" has to match the
            ' _DataNuovaFattura_Anno/_Mese/_Giorno fields that the button script reads.
            data = New SelezionaData.SelezionaData(Login, "DataNuovaFattura", Me.ClientID + "_Container5", False)
            ' The request date is shown when Utility.IsDate accepts it; otherwise today's date is
            ' passed to Parse in yyyyMMdd form.
            If Utility.IsDate((Request("datanuovafattura") & "").Trim()) = True Then
                data.Parse(Request("datanuovafattura"))
            Else
                data.Parse(Date.Now.ToString("yyyyMMdd"))
            End If
            data.HighLight = True
            cella3.Controls.Add(data)
            riga3.Cells.Add(cella3)
            tabella3.Rows.Add(riga3)

            riga3 = New System.Web.UI.WebControls.TableRow
            cella3 = New System.Web.UI.WebControls.TableCell
            cella3.ColumnSpan = 2
            ' A blank spacer row spanning both columns, to separate the date from the button.
            cella3.Text = "&nbsp;"
            riga3.Cells.Add(cella3)
            tabella3.Rows.Add(riga3)

            riga3 = New System.Web.UI.WebControls.TableRow
            cella3 = New System.Web.UI.WebControls.TableCell
            cella3.ColumnSpan = 2
            cella3.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Right

            Dim button2 As New System.Web.UI.HtmlControls.HtmlInputButton
            If Language.ContainsKey("conferma") = True Then
                button2.Value = Language("conferma")
            Else
                button2.Value = "conferma"
            End If
            button2.Attributes.Add("class", "ButtonBlue")
            Dim Url2 As String = ""
            ' The values are JavaScript-string-encoded because the whole query string ends up
            ' inside a single-quoted literal in the onclick handler.
            Url2 = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            Url2 = Url2 & "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            Url2 = Url2 & "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione"))
            ' confermato=true is sent with every click, so the server can tell the confirming
            ' request apart from the one that opened this window.
            Url2 = Url2 & "&confermato=true"
            Url2 = Url2 & "&listachiavifatt=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("listachiavifatt"))
            ' The text closes the JS string, appends the year, month and day read when the button
            ' is clicked, padded to widths 4, 2 and 2, and then reopens the string. This matches
            ' the yyyyMMdd form used for today's date.
            Url2 = Url2 & "&datanuovafattura='+ PadLeftNumber($('" & Me.ClientID & "_DataNuovaFattura_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_DataNuovaFattura_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_DataNuovaFattura_Giorno').value, 2) +'"
            Url2 = Url2 & "&chiavefattura=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("chiavefattura"))
            Url2 = Url2 & "&tab=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("tab"))
            GeneraUrl(Url2, False, False, False)
            ' On click the handler first turns off this window's key lists. It then POSTs the
            ' assembled query through AjaxExecute into container2, passing the window id.
            button2.Attributes.Add("onclick", "DeActivateActionKeyList('windowconfermaprefatture');DeActivateFunctionKeyList('toolwindowconfermaprefatture');AjaxExecute('" & Url2 & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowconfermaprefatture');")
            cella3.Controls.Add(button2)
            riga3.Cells.Add(cella3)
            tabella3.Rows.Add(riga3)

            cella2.Controls.Add(tabella3)
            riga2.Cells.Add(cella2)
            tabella2.Rows.Add(riga2)

            Window.Controls.Add(tabella2)

            ' This closes the connection on the success path; the Finally check then finds it
            ' already closed.
            cn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If cn.State <> System.Data.ConnectionState.Closed Then
                cn.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds a one-row table: a 60-pixel icon cell and the dm_confermaprefatture text. Exceptions
    ''' are logged and swallowed, so the window is still built without this header.
    ''' </summary>
    Private Sub GeneraWindowConfermaPreFatture_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As New System.Web.UI.WebControls.Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = System.Web.UI.WebControls.Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            Dim Riga As New System.Web.UI.WebControls.TableRow
            Dim Cella As New System.Web.UI.WebControls.TableCell
            Cella.Width = System.Web.UI.WebControls.Unit.Pixel(60)

            Dim Icona As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDiv FattureVendita")
            Cella.Controls.Add(Icona)

            Riga.Cells.Add(Cella)

            Cella = New System.Web.UI.WebControls.TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("dm_confermaprefatture") = True Then
                Cella.Text = Language("dm_confermaprefatture")
            Else
                Cella.Text = "dm_confermaprefatture"
            End If
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Follows the same steps as GeneraWindowConfermaPreFatture under its own id,
    ''' "windowconfermaprefatturedaa". That id must match every string that reuses it, and the
    ''' larger 400x280 size fits the extra filter rows.
    ''' </summary>
    Private Sub GeneraWindowConfermaPreFattureDaA()
        Try
            Dim Window As New WebWindow.WebWindow(Login, "windowconfermaprefatturedaa", True, Request("container2"))
            If Language.ContainsKey("confermaprefatture") = True Then
                Window.Title = Language("confermaprefatture")
            Else
                Window.Title = "confermaprefatture"
            End If
            Window.Width = 400
            Window.Height = 280


            GeneraWindowConfermaPreFattureDaA_Tabella(Window)

            Window.OnCloseWindow = "DeActivateActionKeyList('windowconfermaprefatturedaa');DeActivateFunctionKeyList('toolwindowconfermaprefatturedaa');"

            Controls.Add(Window)


            Dim keyboard1 As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction, "windowconfermaprefatturedaa")
            Me.Controls.Add(keyboard1)
            Dim keyboard2 As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowconfermaprefatturedaa")
            Me.Controls.Add(keyboard2)


            Dim Container4 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)


            Dim Container5 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Lays the form out on a four-column grid (20/35/10/35 percent). An exception anywhere in the
    ''' method skips Window.Controls.Add below, so the window opens with its header only.
    ''' </summary>
    Private Sub GeneraWindowConfermaPreFattureDaA_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim cn As New System.Data.Odbc.OdbcConnection
        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()

            GeneraWindowConfermaPreFattureDaA_Tabella_Intestazione(Window)

            Dim tabella2 As New System.Web.UI.WebControls.Table
            tabella2.CssClass = "PadTable"
            tabella2.Width = System.Web.UI.WebControls.Unit.Percentage(100)

            Dim riga2 As New System.Web.UI.WebControls.TableRow
            Dim cella2 As New System.Web.UI.WebControls.TableCell
            cella2.CssClass = "PadCell"

            Dim tabella3 As New System.Web.UI.WebControls.Table
            tabella3.CssClass = "WhiteTable"
            tabella3.CellSpacing = 0
            tabella3.CellPadding = 0
            tabella3.Width = System.Web.UI.WebControls.Unit.Percentage(100)

            Dim riga3 As New System.Web.UI.WebControls.TableRow
            Dim cella3 As New System.Web.UI.WebControls.TableCell
            Dim data As SelezionaData.SelezionaData = Nothing
            Dim textbox2 As New System.Web.UI.WebControls.TextBox
            Dim popuprc2 As PopUpRicerca.PopupRicerca = Nothing
            ' Called once and reused both for the checkbox row and for the ifstampafatture
            ' parameter, so the two cannot disagree.
            Dim VerificaPresenzaConfigurazione2 As Integer = FunzioniStampe.VerificaPresenzaConfigurazione(Tipologia.BatchFatture, Login.Utente)

            riga3 = New System.Web.UI.WebControls.TableRow
            cella3 = New System.Web.UI.WebControls.TableCell
            cella3.Width = System.Web.UI.WebControls.Unit.Percentage(20)
            cella3.CssClass = "BlueCell"
            If Language.ContainsKey("datada") = True Then
                cella3.Text = Language("datada")
            Else
                cella3.Text = "datada"
            End If
            riga3.Cells.Add(cella3)
            cella3 = New System.Web.UI.WebControls.TableCell
            cella3.Width = System.Web.UI.WebControls.Unit.Percentage(35)
            ' The range dates are preset only from valid request values. Unlike DataNuovaFattura,
            ' they have no fallback to today.
            data = New SelezionaData.SelezionaData(Login, "DataFattureDa", Me.ClientID + "_Container5", False)
            If Utility.IsDate((Request("datafatturada") & "").Trim()) = True Then
                data.Parse(Request("datafatturada"))
            End If
            cella3.Controls.Add(data)
            riga3.Cells.Add(cella3)
            cella3 = New System.Web.UI.WebControls.TableCell
            cella3.Width = System.Web.UI.WebControls.Unit.Percentage(10)
            cella3.CssClass = "BlueCell"
            If Language.ContainsKey("a") = True Then
                cella3.Text = Language("a")
            Else
                cella3.Text = "a"
            End If
            riga3.Cells.Add(cella3)
            cella3 = New System.Web.UI.WebControls.TableCell
            cella3.Width = System.Web.UI.WebControls.Unit.Percentage(35)
            data = New SelezionaData.SelezionaData(Login, "DataFattureA", Me.ClientID + "_Container5", False)
            If Utility.IsDate((Request("datafatturaa") & "").Trim()) = True Then
                data.Parse(Request("datafatturaa"))
            End If
            cella3.Controls.Add(data)
            riga3.Cells.Add(cella3)
            tabella3.Rows.Add(riga3)

            riga3 = New System.Web.UI.WebControls.TableRow
            cella3 = New System.Web.UI.WebControls.TableCell
            cella3.ColumnSpan = 4
            cella3.CssClass = "BlueCell"
            cella3.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Center
            ' The "oppure" row stands between the date range and the number range, matching the
            ' check that either one is enough.
            If Language.ContainsKey("oppure") = True Then
                cella3.Text = Language("oppure")
            Else
                cella3.Text = "oppure"
            End If
            riga3.Cells.Add(cella3)
            tabella3.Rows.Add(riga3)

            riga3 = New System.Web.UI.WebControls.TableRow
            cella3 = New System.Web.UI.WebControls.TableCell
            cella3.Width = System.Web.UI.WebControls.Unit.Percentage(20)
            cella3.CssClass = "BlueCell"
            If Language.ContainsKey("numeroda") = True Then
                cella3.Text = Language("numeroda")
            Else
                cella3.Text = "numeroda"
            End If
            riga3.Cells.Add(cella3)
            cella3 = New System.Web.UI.WebControls.TableCell
            cella3.Width = System.Web.UI.WebControls.Unit.Percentage(35)
            textbox2 = New System.Web.UI.WebControls.TextBox
            textbox2.Width = System.Web.UI.WebControls.Unit.Percentage(65)
            ' The IDs TextNumeroDa and TextNumeroA are read back by the button script as
            ' ClientID_TextNumeroDa and ClientID_TextNumeroA.
            textbox2.ID = "TextNumeroDa"
            textbox2.CssClass = "InputWhite"
            If (Request("numeroda") & "").Trim() <> "" Then
                textbox2.Text = Request("numeroda")
            End If
            cella3.Controls.Add(textbox2)
            riga3.Cells.Add(cella3)
            cella3 = New System.Web.UI.WebControls.TableCell
            cella3.Width = System.Web.UI.WebControls.Unit.Percentage(10)
            cella3.CssClass = "BlueCell"
            If Language.ContainsKey("a") = True Then
                cella3.Text = Language("a")
            Else
                cella3.Text = "a"
            End If
            riga3.Cells.Add(cella3)
            cella3 = New System.Web.UI.WebControls.TableCell
            cella3.Width = System.Web.UI.WebControls.Unit.Percentage(35)
            textbox2 = New System.Web.UI.WebControls.TextBox
            textbox2.Width = System.Web.UI.WebControls.Unit.Percentage(65)
            textbox2.ID = "TextNumeroA"
            textbox2.CssClass = "InputWhite"
            If (Request("numeroa") & "").Trim() <> "" Then
                textbox2.Text = Request("numeroa")
            End If
            cella3.Controls.Add(textbox2)
            riga3.Cells.Add(cella3)
            tabella3.Rows.Add(riga3)

            riga3 = New System.Web.UI.WebControls.TableRow
            cella3 = New System.Web.UI.WebControls.TableCell
            cella3.ColumnSpan = 4
            cella3.Text = "&nbsp;"
            riga3.Cells.Add(cella3)
            tabella3.Rows.Add(riga3)

            riga3 = New System.Web.UI.WebControls.TableRow
            cella3 = New System.Web.UI.WebControls.TableCell
            cella3.CssClass = "BlueCell"
            If Language.ContainsKey("agente") = True Then
                cella3.Text = Language("agente")
            Else
                cella3.Text = "agente"
            End If
            riga3.Cells.Add(cella3)
            cella3 = New System.Web.UI.WebControls.TableCell
            cella3.ColumnSpan = 3
            ' The agent search reads the an_enti table with CODICE as the code and RAGIONE as the
            ' description, and it is always limited to rows with TIPO='AGENTE'.
            popuprc2 = New PopUpRicerca.PopupRicerca(Login, "RicercaAgente", "an_enti", Me.ClientID + "_Container5", Login.DBAziendaString, Application, Me.ClientID + "_Container5", False, Nothing)
            popuprc2.Filter = "TIPO='AGENTE'"
            If ListaFunzioni.ContainsKey("AUTORIZZATUTTIAGENTI") = True AndAlso Boolean.Parse(ListaFunzioni("AUTORIZZATUTTIAGENTI")) = True Then

            Else
                'LISTA AGENTI AUTORIZZATI
                If ListaFunzioni.ContainsKey("AGENTIAUTORIZZATI") = True AndAlso ListaFunzioni("AGENTIAUTORIZZATI") <> "" Then
                    ' Replace turns a list like "A1,A2" into A1','A2, so the added clause reads
                    ' AND CODICE IN ('A1','A2'). When AUTORIZZATUTTIAGENTI is true, no code
                    ' restriction is added.
                    popuprc2.Filter += " AND CODICE IN ('" & ListaFunzioni("AGENTIAUTORIZZATI").Replace(",", "','") & "')"
                End If
            End If

            popuprc2.CodeField = "CODICE"
            popuprc2.DescriptionField = "RAGIONE"
            popuprc2.Width = System.Web.UI.WebControls.Unit.Pixel(200)
            ' The preset agent comes from the request agent first. If there is none, it comes from
            ' the user's linked element, but only when that element is an agent.
            If (Request("agente") & "").Trim() <> "" Then
                popuprc2.Value = Request("agente")
            ElseIf Login.ElementoCollegato <> "" Then
                ' Only the first comma-separated entry of ElementoCollegato is looked up, over the
                ' connection opened above.
                Dim Anagrafica2 As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(cn, Login.ElementoCollegato.Split(","c)(0), Nothing, False, False, False, False, False)
                If (Anagrafica2.Codice & "").Trim = "" Then
                    ' A blank code means the lookup failed. The thrown key is logged by the Catch,
                    ' and the form body is not added.
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & Login.ElementoCollegato.Split(","c)(0))
                End If
                ' A linked element of any other type leaves the agent search empty.
                If Anagrafica2.Tipo = "AGENTE" Then
                    popuprc2.Value = Anagrafica2.Codice
                End If
            End If
            cella3.Controls.Add(popuprc2)
            riga3.Cells.Add(cella3)
            tabella3.Rows.Add(riga3)

            ' The archive-and-send checkbox is offered only when the configuration check returns
            ' zero or less.
            If VerificaPresenzaConfigurazione2 <= 0 Then
                riga3 = New System.Web.UI.WebControls.TableRow
                cella3 = New System.Web.UI.WebControls.TableCell
                cella3.ColumnSpan = 4
                Dim label2 As New System.Web.UI.WebControls.Label
                label2.CssClass = "BlueCell"
                If Language.ContainsKey("archiviaedinviafatture") = True Then
                    label2.Text = Language("archiviaedinviafatture")
                Else
                    label2.Text = "archiviaedinviafatture"
                End If
                cella3.Controls.Add(label2)
                Dim check2 As New System.Web.UI.HtmlControls.HtmlInputCheckBox
                check2.ID = "CheckStampaFatture"
                If (Request("ifstampafatture") & "").Trim <> "" Then
                    ' The value is restored with Boolean.Parse, which accepts the "true"/"false"
                    ' strings the button sends. Any other text throws, and the Catch drops the
                    ' form body.
                    check2.Checked = Boolean.Parse(Request("ifstampafatture"))
                End If
                cella3.Controls.Add(check2)
                riga3.Cells.Add(cella3)
                tabella3.Rows.Add(riga3)
            End If

            riga3 = New System.Web.UI.WebControls.TableRow
            cella3 = New System.Web.UI.WebControls.TableCell
            cella3.ColumnSpan = 4
            cella3.Text = "&nbsp;"
            riga3.Cells.Add(cella3)
            tabella3.Rows.Add(riga3)

            riga3 = New System.Web.UI.WebControls.TableRow
            cella3 = New System.Web.UI.WebControls.TableCell
            cella3.ColumnSpan = 2
            cella3.CssClass = "BlueCell"
            If Language.ContainsKey("datanuovafattura") = True Then
                cella3.Text = Language("datanuovafattura")
            Else
                cella3.Text = "datanuovafattura"
            End If
            riga3.Cells.Add(cella3)
            cella3 = New System.Web.UI.WebControls.TableCell
            cella3.ColumnSpan = 2
            cella3.CssClass = "BlueCell"
            data = New SelezionaData.SelezionaData(Login, "DataNuovaFattura", Me.ClientID + "_Container5", False)
            If Utility.IsDate((Request("datanuovafattura") & "").Trim()) = True Then
                data.Parse(Request("datanuovafattura"))
            Else
                data.Parse(Date.Now.ToString("yyyyMMdd"))
            End If
            data.HighLight = True
            cella3.Controls.Add(data)
            riga3.Cells.Add(cella3)
            tabella3.Rows.Add(riga3)

            riga3 = New System.Web.UI.WebControls.TableRow
            cella3 = New System.Web.UI.WebControls.TableCell
            cella3.ColumnSpan = 4
            cella3.Text = "&nbsp;"
            riga3.Cells.Add(cella3)
            tabella3.Rows.Add(riga3)

            riga3 = New System.Web.UI.WebControls.TableRow
            cella3 = New System.Web.UI.WebControls.TableCell
            cella3.ColumnSpan = 4
            cella3.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Right

            Dim button2 As New System.Web.UI.HtmlControls.HtmlInputButton
            If Language.ContainsKey("conferma") = True Then
                button2.Value = Language("conferma")
            Else
                button2.Value = "conferma"
            End If
            button2.Attributes.Add("class", "ButtonBlue")
            Dim Url2 As String = ""
            Url2 = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            Url2 = Url2 & "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            Url2 = Url2 & "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione"))
            Url2 = Url2 & "&confermato=true"
            ' The number values are read from the text boxes when the button is clicked and
            ' concatenated into the query string as typed.
            Url2 = Url2 & "&numeroda='+ $('" & Me.ClientID & "_TextNumeroDa').value +'"
            Url2 = Url2 & "&numeroa='+ $('" & Me.ClientID & "_TextNumeroA').value +'"
            Url2 = Url2 & "&datafatturada='+ PadLeftNumber($('" & Me.ClientID & "_DataFattureDa_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_DataFattureDa_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_DataFattureDa_Giorno').value, 2) +'"
            Url2 = Url2 & "&datafatturaa='+ PadLeftNumber($('" & Me.ClientID & "_DataFattureA_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_DataFattureA_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_DataFattureA_Giorno').value, 2) +'"
            ' The chosen agent code is read from the search's hidden field and URI-encoded before
            ' it is sent.
            Url2 = Url2 & "&agente='+encodeURIComponent($('" & Me.ClientID & "_RicercaAgente_Hidden').value)+'"
            If VerificaPresenzaConfigurazione2 <= 0 Then
                ' checked gives the JavaScript boolean, which is sent as "true" or "false". The
                ' parameter is added only under the same condition that rendered the checkbox.
                Url2 = Url2 & "&ifstampafatture='+$('" & Me.ClientID & "_CheckStampaFatture').checked+'"
            End If
            Url2 = Url2 & "&datanuovafattura='+ PadLeftNumber($('" & Me.ClientID & "_DataNuovaFattura_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_DataNuovaFattura_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_DataNuovaFattura_Giorno').value, 2) +'"
            GeneraUrl(Url2, False, False, False)
            ' This mirrors the key-list button but uses this window's id for deactivating the key
            ' lists and for AjaxExecute.
            button2.Attributes.Add("onclick", "DeActivateActionKeyList('windowconfermaprefatturedaa');DeActivateFunctionKeyList('toolwindowconfermaprefatturedaa');AjaxExecute('" & Url2 & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowconfermaprefatturedaa');")

            cella3.Controls.Add(button2)
            riga3.Cells.Add(cella3)
            tabella3.Rows.Add(riga3)

            cella2.Controls.Add(tabella3)
            riga2.Cells.Add(cella2)
            tabella2.Rows.Add(riga2)

            Window.Controls.Add(tabella2)

            cn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If cn.State <> System.Data.ConnectionState.Closed Then
                cn.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same layout as the key-list header, except that the label text comes from the
    ''' confermaprefatture key rather than dm_confermaprefatture.
    ''' </summary>
    Private Sub GeneraWindowConfermaPreFattureDaA_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As New System.Web.UI.WebControls.Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = System.Web.UI.WebControls.Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            Dim Riga As New System.Web.UI.WebControls.TableRow
            Dim Cella As New System.Web.UI.WebControls.TableCell
            Cella.Width = System.Web.UI.WebControls.Unit.Pixel(60)

            Dim Icona As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDiv FattureVendita")
            Cella.Controls.Add(Icona)

            Riga.Cells.Add(Cella)

            Cella = New System.Web.UI.WebControls.TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("confermaprefatture") = True Then
                Cella.Text = Language("confermaprefatture")
            Else
                Cella.Text = "confermaprefatture"
            End If
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
