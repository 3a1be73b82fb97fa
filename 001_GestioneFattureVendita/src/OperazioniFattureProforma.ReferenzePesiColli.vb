' Builds the pop-up windows that edit a proforma invoice row's product references and its weight,
' package count and customs tariff, and runs the database writes those windows post back. Each
' window refills its fields from request values first and otherwise from the stored row or
' reference, so a re-posted form keeps what the user typed. The confirm buttons send the field
' values through AjaxExecute together with a confermato value naming the action, and the write
' methods read those same request keys. Each write opens its own ODBC connection and transaction
' on Login.DBAziendaString, calls one FunzioniFattureProforma routine, commits only when it
' returns True, and passes an ok_ code on success or an er_ code on failure to
' VaiSchedaFatturaProforma. Exceptions are logged through Utility.LogRecord and not rethrown.
Imports PWKernel.FunzioniFattureProforma
Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl

#Region "Dichiarazione Variabili e Properties"

    ''' <summary>
    ''' Number of decimal places used to round the stored row weight before it is shown in the
    ''' weight text box of the weight and packages window.
    ''' </summary>
    Private NumeroDecimaliQuantita As Integer

#End Region

#Region "Operazioni su Referenze"

    ''' <summary>
    ''' Codifica un valore da inserire come parametro nell'url
    ''' </summary>
    ''' <param name="Valore">Valore del parametro</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CodificaParametroUrl(ByVal Valore As String) As String
        ' A missing request value becomes an empty string, so callers can concatenate the result
        ' without a Nothing check.
        If Valore Is Nothing Then Return ""
        ' Percent-encodes every character that is not unreserved, so a value such as "a b&c"
        ' becomes "a%20b%26c" and cannot start a new query parameter in the Ajax URL.
        Return Uri.EscapeDataString(Valore)
    End Function

    ''' <summary>
    ''' Visualizza la tabella all'interno della window delle referenze
    ''' </summary>
    ''' <param name="Window">Window</param>
    ''' <param name="Referenza">Referenza riga</param>
    ''' <remarks></remarks>
    Private Sub GeneraWindowOperazioniReferenze_Tabella(ByRef Window As WebWindow.WebWindow, ByVal Referenza As ReferenzaRiga)
        ' Builds the reference form (code, description, labels, additional description) inside the
        ' given window, plus a delete button in edit mode and an insert or modify button; any
        ' exception is logged and leaves the window holding whatever was added before it.
        Try
            ' The header is added to the window before the form table, so it appears even when
            ' building the form fails later.
            GeneraWindowOperazioniReferenze_Tabella_Intestazione(Window)

            Dim Tabella As New Web.UI.WebControls.Table
            Tabella.CssClass = "PadTable"
            Tabella.Width = Web.UI.WebControls.Unit.Percentage(100)

            Dim RigaTabella As Web.UI.WebControls.TableRow = New Web.UI.WebControls.TableRow
            Dim CellaTabella As Web.UI.WebControls.TableCell = New Web.UI.WebControls.TableCell
            CellaTabella.CssClass = "PadCell"

            ' tabella contente il dettaglio
            Dim TabellaContenuto As Web.UI.WebControls.Table = New Web.UI.WebControls.Table
            TabellaContenuto.CssClass = "WhiteTable"
            TabellaContenuto.CellSpacing = 0
            TabellaContenuto.CellPadding = 3
            TabellaContenuto.Width = Web.UI.WebControls.Unit.Percentage(100)

            Dim RigaTabellaContenuto As Web.UI.WebControls.TableRow = New Web.UI.WebControls.TableRow

            ' Riga codice
            RigaTabellaContenuto = New Web.UI.WebControls.TableRow

            Dim CellaTabellaContenuto As Web.UI.WebControls.TableCell = New Web.UI.WebControls.TableCell
            CellaTabellaContenuto.Width = Web.UI.WebControls.Unit.Percentage(20)
            CellaTabellaContenuto.CssClass = "BlueCell"
            ' Each label follows the same lookup: the translated text when the Language dictionary
            ' has the key, otherwise the key itself, so a missing translation shows "codice"
            ' rather than failing.
            If Language.ContainsKey("codice") Then
                CellaTabellaContenuto.Text = Language.Item("codice")
            Else
                CellaTabellaContenuto.Text = "codice"
            End If
            CellaTabellaContenuto.VerticalAlign = Web.UI.WebControls.VerticalAlign.Top
            RigaTabellaContenuto.Cells.Add(CellaTabellaContenuto)

            CellaTabellaContenuto = New Web.UI.WebControls.TableCell
            CellaTabellaContenuto.Width = Web.UI.WebControls.Unit.Percentage(80)
            Dim TextBoxCode As New Web.UI.WebControls.TextBox
            ' The client script reads this box by its rendered id, this control's ClientID plus
            ' "_TextCodeRefProd"; renaming the ID means changing the matching string in the
            ' confirm URL below.
            TextBoxCode.ID = "TextCodeRefProd"
            TextBoxCode.Width = Web.UI.WebControls.Unit.Percentage(90)
            TextBoxCode.CssClass = "InputRed"
            ' MaxLength only limits typing in the browser; the insert and modify methods pass the
            ' request value on without checking its length.
            TextBoxCode.MaxLength = 50
            ' In VB a missing request value (Nothing) compares equal to "", so this branch runs
            ' only when the posted code has at least one character; whitespace alone still counts
            ' and is kept.
            If Request("coderefprod") <> "" Then
                TextBoxCode.Text = Request("coderefprod")
            ElseIf Referenza.Chiave > 0 Then
                TextBoxCode.Text = Referenza.CodiceReferenza
            End If

            CellaTabellaContenuto.Controls.Add(TextBoxCode)
            RigaTabellaContenuto.Cells.Add(CellaTabellaContenuto)
            TabellaContenuto.Rows.Add(RigaTabellaContenuto)

            'Riga Descrizione referenza
            RigaTabellaContenuto = New Web.UI.WebControls.TableRow

            CellaTabellaContenuto = New Web.UI.WebControls.TableCell
            CellaTabellaContenuto.Width = Web.UI.WebControls.Unit.Percentage(20)
            CellaTabellaContenuto.CssClass = "BlueCell"
            If Language.ContainsKey("descrizione") Then
                CellaTabellaContenuto.Text = Language.Item("descrizione")
            Else
                CellaTabellaContenuto.Text = "descrizione"
            End If
            CellaTabellaContenuto.VerticalAlign = Web.UI.WebControls.VerticalAlign.Top
            RigaTabellaContenuto.Cells.Add(CellaTabellaContenuto)

            CellaTabellaContenuto = New Web.UI.WebControls.TableCell
            CellaTabellaContenuto.Width = Web.UI.WebControls.Unit.Percentage(80)
            TextBoxCode = New Web.UI.WebControls.TextBox
            TextBoxCode.ID = "TextDescRefProd"
            TextBoxCode.Width = Web.UI.WebControls.Unit.Percentage(90)
            TextBoxCode.CssClass = "InputWhite"
            TextBoxCode.MaxLength = 255
            ' Same precedence as the code field: the posted description wins, then the stored one
            ' for an existing reference.
            If Request("descrefprod") <> "" Then
                TextBoxCode.Text = Request("descrefprod")
            ElseIf Referenza.Chiave > 0 Then
                TextBoxCode.Text = Referenza.DescrizioneReferenza
            End If

            CellaTabellaContenuto.Controls.Add(TextBoxCode)
            RigaTabellaContenuto.Cells.Add(CellaTabellaContenuto)
            TabellaContenuto.Rows.Add(RigaTabellaContenuto)

            ' riga etichette
            RigaTabellaContenuto = New Web.UI.WebControls.TableRow

            CellaTabellaContenuto = New Web.UI.WebControls.TableCell
            CellaTabellaContenuto.CssClass = "BlueCell"
            If Language.ContainsKey("etichette") Then
                CellaTabellaContenuto.Text = Language.Item("etichette")
            Else
                CellaTabellaContenuto.Text = "etichette"
            End If
            RigaTabellaContenuto.Cells.Add(CellaTabellaContenuto)

            CellaTabellaContenuto = New Web.UI.WebControls.TableCell
            ' Search pop-up for labels with multiple selection; it is given the client ids of the
            ' Container4 and Container5 divs of this control as its containers.
            Dim RicercaEtichette As New PopUpRicerca.PopupRicerca(Login, "RicercaEtichette", "an_formatifoglio", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            RicercaEtichette.Width = Web.UI.WebControls.Unit.Percentage(90)
            RicercaEtichette.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
            RicercaEtichette.WidthWindow = 800
            ' Unlike the code and description fields, a whitespace-only posted value is ignored
            ' here and the stored labels are shown instead.
            If Not (Request("etichette")) Is Nothing AndAlso Request("etichette").Trim <> "" Then
                RicercaEtichette.Value = Request("etichette")
            ElseIf Referenza.Chiave > 0 Then
                RicercaEtichette.Value = Referenza.Etichette
            End If

            CellaTabellaContenuto.Controls.Add(RicercaEtichette)
            RigaTabellaContenuto.Cells.Add(CellaTabellaContenuto)

            TabellaContenuto.Rows.Add(RigaTabellaContenuto)

            '*** Riga descrizione aggiuntiva                   
            RigaTabellaContenuto = New Web.UI.WebControls.TableRow

            CellaTabellaContenuto = New Web.UI.WebControls.TableCell
            CellaTabellaContenuto.CssClass = "BlueCell"
            ' The label text and its tooltip use two different dictionary keys, each falling back
            ' to its own key name.
            If Language.ContainsKey("descraggiuntiva") Then
                CellaTabellaContenuto.Text = Language.Item("descraggiuntiva")
            Else
                CellaTabellaContenuto.Text = "descraggiuntiva"
            End If
            If Language.ContainsKey("descrizioneaggiuntiva") Then
                CellaTabellaContenuto.ToolTip = Language.Item("descrizioneaggiuntiva")
            Else
                CellaTabellaContenuto.ToolTip = "descrizioneaggiuntiva"
            End If
            RigaTabellaContenuto.Cells.Add(CellaTabellaContenuto)

            CellaTabellaContenuto = New Web.UI.WebControls.TableCell
            TextBoxCode = New Web.UI.WebControls.TextBox
            TextBoxCode.ID = "TextDescrizioneAggiuntiva"
            TextBoxCode.CssClass = "InputWhite"
            TextBoxCode.Width = Web.UI.WebControls.Unit.Percentage(90)
            TextBoxCode.MaxLength = 255
            ' Whitespace-only posted text falls back to the stored additional description, as for
            ' the labels.
            If Not (Request("descrizioneaggiuntiva")) Is Nothing AndAlso Request("descrizioneaggiuntiva").Trim <> "" Then
                TextBoxCode.Text = Request("descrizioneaggiuntiva")
            ElseIf Referenza.Chiave > 0 Then
                TextBoxCode.Text = Referenza.DescrizioneAggiuntiva
            End If

            CellaTabellaContenuto.Controls.Add(TextBoxCode)
            RigaTabellaContenuto.Cells.Add(CellaTabellaContenuto)
            TabellaContenuto.Rows.Add(RigaTabellaContenuto)

            RigaTabellaContenuto = New Web.UI.WebControls.TableRow
            CellaTabellaContenuto = New Web.UI.WebControls.TableCell
            CellaTabellaContenuto.ColumnSpan = 2
            ' A non-breaking space keeps the empty spacer row from collapsing to zero height.
            CellaTabellaContenuto.Text = "&nbsp;"
            RigaTabellaContenuto.Cells.Add(CellaTabellaContenuto)

            TabellaContenuto.Rows.Add(RigaTabellaContenuto)

            '*** Riga bottoni    
            Dim Url As String = ""

            RigaTabellaContenuto = New Web.UI.WebControls.TableRow

            CellaTabellaContenuto = New Web.UI.WebControls.TableCell
            CellaTabellaContenuto.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Left
            'Genera bottone elimina ma solo se sono in modifica
            If Referenza.Chiave > 0 Then
                'Bottone cancella
                Url = "app=" & CodificaParametroUrl(Request("app"))
                Url = Url & "&page=" & CodificaParametroUrl(Request("page"))
                Url = Url & "&azione=" & CodificaParametroUrl(Request("azione"))
                Url = Url & "&chiaveriga=" & CodificaParametroUrl(Request("chiaveriga"))

                ' GeneraUrl receives the partly built query string to extend before the
                ' action-specific parameters are appended.
                GeneraUrl(Url, True, True, True)

                Dim Button As New Web.UI.HtmlControls.HtmlInputButton
                Button.Attributes.Add("class", "ButtonRed")
                If Language.ContainsKey("elimina") Then
                    Button.Value = Language.Item("elimina")
                Else
                    Button.Value = "Elimina"
                End If
                ' The delete URL carries confermato=elimina and the reference key, for example
                ' "&confermato=elimina&chiavereferenza=15" for key 15; EliminaReferenza reads
                ' chiavereferenza from the request.
                Url = Url & "&confermato=elimina"
                Url = Url & "&chiavereferenza=" & Referenza.Chiave
                ' Before posting, the keyboard lists of this window and its tool window are
                ' switched off; JavaScriptStringEncode escapes the target container id so it
                ' cannot break out of its single-quoted literal.
                Button.Attributes.Add("onclick", "DeActivateActionKeyList('windowreferenze');DeActivateFunctionKeyList('toolwindowreferenze');AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowreferenze');")
                CellaTabellaContenuto.Controls.Add(Button)
            End If
            RigaTabellaContenuto.Cells.Add(CellaTabellaContenuto)

            CellaTabellaContenuto = New Web.UI.WebControls.TableCell
            CellaTabellaContenuto.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
            '*** Url conferma ***
            'controllo se inserimento o modifica
            Dim Button1 As New Web.UI.HtmlControls.HtmlInputButton
            Button1.Attributes.Add("class", "ButtonBlue")
            ' The confirm URL starts with the same base parameters as the delete URL and is then
            ' extended with the live field values.
            Url = "app=" & CodificaParametroUrl(Request("app"))
            Url = Url & "&page=" & CodificaParametroUrl(Request("page"))
            Url = Url & "&azione=" & CodificaParametroUrl(Request("azione"))
            Url = Url & "&chiaveriga=" & CodificaParametroUrl(Request("chiaveriga"))

            GeneraUrl(Url, True, True, True)

            ' The fragment closes the JavaScript string, concatenates the encoded current value of
            ' the text box and reopens it, so the value is read when the button is clicked, not
            ' when the page is built; for example the literal becomes '...&coderefprod='+
            ' encodeURIComponent(...)+'&descrefprod=...'.
            Url = Url & "&coderefprod='+ encodeURIComponent($('" & Me.ClientID & "_TextCodeRefProd').value)+'"
            Url = Url & "&descrefprod='+ encodeURIComponent($('" & Me.ClientID & "_TextDescRefProd').value)+'"
            ' The labels value is read from the element whose id is the search pop-up's id
            ' followed by "_Hidden".
            Url = Url & "&etichette='+ encodeURIComponent($('" & Me.ClientID & "_RicercaEtichette_Hidden').value) +'"
            Url = Url & "&descrizioneaggiuntiva='+ encodeURIComponent($('" & Me.ClientID & "_TextDescrizioneAggiuntiva').value) +'"

            ' Edit mode appends confermato=modifica and the reference key; insert mode appends
            ' only confermato=inserisci, so the insert path relies on chiavefattura and chiaveriga
            ' from the request instead of a reference key.
            If Referenza.Chiave > 0 Then
                If Language.ContainsKey("modifica") Then
                    Button1.Value = Language.Item("modifica")
                Else
                    Button1.Value = "modifica"
                End If
                Url = Url & "&confermato=modifica"
                Url = Url & "&chiavereferenza=" & Referenza.Chiave
            Else
                If Language.ContainsKey("inserisci") Then
                    Button1.Value = Language.Item("inserisci")
                Else
                    Button1.Value = "inserisci"
                End If
                Url = Url & "&confermato=inserisci"
            End If
            ' Same deactivation and posting sequence as the delete button, but with the URL that
            ' carries the field values.
            Button1.Attributes.Add("onclick", "DeActivateActionKeyList('windowreferenze');DeActivateFunctionKeyList('toolwindowreferenze');AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowreferenze');")
            CellaTabellaContenuto.Controls.Add(Button1)
            RigaTabellaContenuto.Cells.Add(CellaTabellaContenuto)

            TabellaContenuto.Rows.Add(RigaTabellaContenuto)

            CellaTabella.Controls.Add(TabellaContenuto)
            RigaTabella.Cells.Add(CellaTabella)
            Tabella.Rows.Add(RigaTabella)

            ' The whole form is a single outer table with one padded cell holding the detail
            ' table, appended after the header.
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Genera intestazione della window delle referenze
    ''' </summary>
    ''' <param name="Window">Window</param>
    ''' <remarks></remarks>
    Private Sub GeneraWindowOperazioniReferenze_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        ' Adds the header table with the icon cell and the translated title to the given window;
        ' errors are only logged.
        Try
            Dim Tabella As New Web.UI.WebControls.Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Web.UI.WebControls.Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            Dim RigaTabella As Web.UI.WebControls.TableRow = New Web.UI.WebControls.TableRow
            Dim CellaTabella As Web.UI.WebControls.TableCell = New Web.UI.WebControls.TableCell
            ' A fixed 60-pixel cell holds the icon div, whose look comes from its CSS classes.
            CellaTabella.Width = Web.UI.WebControls.Unit.Pixel(60)
            Dim DivContainer As New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivContainer.Attributes.Add("Class", "IconDiv FattureVendita")
            CellaTabella.Controls.Add(DivContainer)
            RigaTabella.Cells.Add(CellaTabella)

            CellaTabella = New Web.UI.WebControls.TableCell
            CellaTabella.CssClass = "BlueCell"
            If Language.ContainsKey("intestazionereferenze") Then
                CellaTabella.Text = Language.Item("intestazionereferenze")
            Else
                CellaTabella.Text = "intestazionereferenze"
            End If
            RigaTabella.Cells.Add(CellaTabella)
            Tabella.Rows.Add(RigaTabella)

            ' The same row object is passed to Rows.Add a second time.
            Tabella.Rows.Add(RigaTabella)

            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Controlla la validità dei dati da inserire/modificare
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ControllaDatiReferenza() As String
        ' Returns a message key: "" when the data is acceptable, "at_coderefprod" when the
        ' reference code is missing or blank, or "er_ControllaDatiReferenza" if the check itself
        ' throws. Only the code is checked.
        Try
            If Request("coderefprod") Is Nothing OrElse Request("coderefprod").Trim = "" Then
                Return "at_coderefprod"
            End If

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiReferenza"
        End Try
    End Function

    ''' <summary>
    ''' Inserisce referenza
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InserisciReferenza()
        ' Insert flow: open connection, begin transaction, call InserisciReferenzaRigaProforma,
        ' commit on True, otherwise throw so the catch block rolls back and reports
        ' "er_inseriscireferenza".
        Dim ConnessioneAzienda As New Data.Odbc.OdbcConnection
        Dim TransazioneAzienda As Data.Odbc.OdbcTransaction = Nothing
        Try
            ConnessioneAzienda.ConnectionString = Login.DBAziendaString
            ConnessioneAzienda.Open()
            TransazioneAzienda = ConnessioneAzienda.BeginTransaction

            ' All values come straight from the request: invoice and row keys plus the four form
            ' fields posted by the confirm button.
            Dim Inserita As Boolean = FunzioniFattureProforma.InserisciReferenzaRigaProforma(ConnessioneAzienda, TransazioneAzienda, Request("chiavefattura"), Request("chiaveriga"), Request("coderefprod"), Request("descrefprod"), Request("etichette"), Request("descrizioneaggiuntiva"))
            If Not Inserita Then
                ' A False result is turned into an exception so that success and failure share the
                ' single rollback-and-report path in the catch block.
                Throw New Exception("er_InserisciReferenzaRigaProforma")
            End If
            ' The connection is closed before the redirect-style call so it is not held while the
            ' invoice page is rendered; Finally closes it only if it is still open.
            TransazioneAzienda.Commit()
            ConnessioneAzienda.Close()

            VaiSchedaFatturaProforma("ok_inseriscireferenza", "")
        Catch ex As Exception
            ' The transaction is Nothing when opening the connection or starting the transaction
            ' failed, and then there is nothing to roll back.
            If Not (TransazioneAzienda Is Nothing) Then
                TransazioneAzienda.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFatturaProforma("er_inseriscireferenza", "")
        Finally
            ' Ensures the connection is closed on every path, including when the catch block ran.
            If ConnessioneAzienda.State <> Data.ConnectionState.Closed Then
                ConnessioneAzienda.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Modifica referenza 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ModificaReferenza()
        ' Update flow for an existing reference identified by the chiavereferenza request value;
        ' same transaction and reporting pattern as the insert.
        Dim ConnessioneAzienda As New Data.Odbc.OdbcConnection
        Dim TransazioneAzienda As Data.Odbc.OdbcTransaction = Nothing
        Try
            ConnessioneAzienda.ConnectionString = Login.DBAziendaString
            ConnessioneAzienda.Open()
            TransazioneAzienda = ConnessioneAzienda.BeginTransaction

            Dim Modificata As Boolean = FunzioniFattureProforma.ModificaReferenzaRigaProforma(ConnessioneAzienda, TransazioneAzienda, Request("chiavereferenza"), Request("coderefprod"), Request("descrefprod"), Request("etichette"), Request("descrizioneaggiuntiva"))
            If Not Modificata Then
                ' The reference key is appended to the logged message, so key 42 gives
                ' "er_ModificaReferenzaRigaProforma_42".
                Throw New Exception("er_ModificaReferenzaRigaProforma_" & Request("chiavereferenza"))
            End If
            TransazioneAzienda.Commit()
            ConnessioneAzienda.Close()
            VaiSchedaFatturaProforma("ok_modificareferenza", "")
        Catch ex As Exception
            If Not (TransazioneAzienda Is Nothing) Then
                TransazioneAzienda.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFatturaProforma("er_modificareferenza", "")
        Finally
            If ConnessioneAzienda.State <> Data.ConnectionState.Closed Then
                ConnessioneAzienda.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Elimina referenza
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EliminaReferenza()
        ' Delete flow for the reference named by chiavereferenza; only that key is sent to
        ' EliminaReferenzaRigaProforma, and a False result rolls back.
        Dim ConnessioneAzienda As New Data.Odbc.OdbcConnection
        Dim TransazioneAzienda As Data.Odbc.OdbcTransaction = Nothing
        Try
            ConnessioneAzienda.ConnectionString = Login.DBAziendaString
            ConnessioneAzienda.Open()
            TransazioneAzienda = ConnessioneAzienda.BeginTransaction

            Dim Eliminata As Boolean = FunzioniFattureProforma.EliminaReferenzaRigaProforma(ConnessioneAzienda, TransazioneAzienda, Request("chiavereferenza"))
            If Not Eliminata Then
                ' As with modify, the logged error text ends with the reference key.
                Throw New Exception("er_EliminaReferenzaRigaProforma_" & Request("chiavereferenza"))
            End If
            TransazioneAzienda.Commit()
            ConnessioneAzienda.Close()

            VaiSchedaFatturaProforma("ok_eliminareferenza", "")
        Catch ex As Exception
            If Not (TransazioneAzienda Is Nothing) Then
                TransazioneAzienda.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFatturaProforma("er_eliminareferenza", "")
        Finally
            If ConnessioneAzienda.State <> Data.ConnectionState.Closed Then
                ConnessioneAzienda.Close()
            End If
        End Try
    End Sub

#End Region

#Region "Modifica Pesi e Colli"

    ''' <summary>
    ''' Returns "at_vuotopeso" if the weight is missing or blank, then "at_vuotocolli" if the
    ''' package count is, "" when both are present, or "er_ControllaDatiModificaPesiColli" on an
    ''' exception. Only presence is checked, not that the values parse as numbers.
    ''' </summary>
    Private Function ControllaDatiModificaPesiColli() As String
        Try
            If Request("peso") Is Nothing OrElse Request("peso").Trim = "" Then
                Return "at_vuotopeso"
            End If

            If Request("colli") Is Nothing OrElse Request("colli").Trim = "" Then
                Return "at_vuotocolli"
            End If

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiModificaPesiColli"
        End Try
    End Function

    ''' <summary>
    ''' Genera la window per la modifica di pesi e colli
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneraWindowModificaPesiColli()
        Try
            ' Builds the weight and packages window, attaches its keyboard managers and adds two
            ' empty container divs to this control; errors are only logged.
            Dim NuovaWindow As New WebWindow.WebWindow(Login, "windowmodificapesicolli", True, Request("container2"))
            'Applico le modifiche 
            NuovaWindow.Width = 500
            NuovaWindow.Height = 180
            If Language.ContainsKey("modificapesicolli") Then
                NuovaWindow.Title = Language.Item("modificapesicolli")
            Else
                NuovaWindow.Title = "modificapesicolli"
            End If
            GeneraWindowModificaPesiColli_Tabella(NuovaWindow)
            ' Closing the window switches off the same two key lists that the KeyboardManager
            ' instances below register, so their shortcuts stop once the window is gone.
            NuovaWindow.OnCloseWindow = "DeActivateActionKeyList('windowmodificapesicolli');DeActivateFunctionKeyList('toolwindowmodificapesicolli');"
            Me.Controls.Add(NuovaWindow)

            Dim KeysAction As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is bound to the rendered id of the confirm button, which
            ' GeneraWindowModificaPesiColli_Tabella creates with ID "ButtonConferma"; the two ids
            ' must stay in step.
            KeysAction.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyboardWindowAction As New ControlliGrafici.KeyboardManager(Login, KeysAction, "windowmodificapesicolli")
            Me.Controls.Add(KeyboardWindowAction)

            Dim KeysFunction As New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction
            ' A function-key manager with an empty key list is still registered under the tool
            ' window name, matching the name the close handler deactivates.
            Dim KeyboardToolWindowAction As New ControlliGrafici.KeyboardManager(Login, KeysFunction, "toolwindowmodificapesicolli")
            Me.Controls.Add(KeyboardToolWindowAction)

            '***************** DOPPIO CONTENITORE *******************************
            Dim Container As New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ' Inside this control these divs render with the control's ClientID prefix, the same
            ' form of id the labels search pop-up is given as its containers.
            Container.ID = "Container4"
            Me.Controls.Add(Container)
            Dim Container2 As New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container2.ID = "Container5"
            Me.Controls.Add(Container2)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Visualizza la tabella all'interno della window di modifica pesi e colli
    ''' </summary>
    ''' <param name="Window">Window</param>
    ''' <remarks></remarks>
    Private Sub GeneraWindowModificaPesiColli_Tabella(ByRef Window As WebWindow.WebWindow)
        ' Loads the invoice row named by chiaveriga and builds the weight, packages and customs
        ' tariff form with a confirm button posting confermato=true.
        Try
            GeneraWindowModificaPesiColli_Tabella_Intestazione(Window)

            ' A key of zero or less on the returned row means it was not found; the throw skips
            ' the form, so the window then shows only its header.
            Dim RigaFattura As RigaFatturaProforma = FunzioniFattureProforma.RecuperaRigaFatturaProforma(Request("chiaveriga"), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Visualizzazione)
            If RigaFattura.Chiave <= 0 Then
                Throw New Exception("Er_RecuperaRigaFattura")
            End If

            Dim Tabella As New Web.UI.WebControls.Table
            Tabella.CssClass = "PadTable"
            Tabella.Width = Web.UI.WebControls.Unit.Percentage(100)

            Dim RigaTabella As Web.UI.WebControls.TableRow = New Web.UI.WebControls.TableRow
            Dim CellaTabella As Web.UI.WebControls.TableCell = New Web.UI.WebControls.TableCell
            CellaTabella.CssClass = "PadCell"

            ' tabella contente il dettaglio
            Dim TabellaContenuto As Web.UI.WebControls.Table = New Web.UI.WebControls.Table
            TabellaContenuto.CssClass = "WhiteTable"
            TabellaContenuto.CellSpacing = 0
            TabellaContenuto.CellPadding = 3
            TabellaContenuto.Width = Web.UI.WebControls.Unit.Percentage(100)

            Dim RigaTabellaContenuto As Web.UI.WebControls.TableRow = New Web.UI.WebControls.TableRow

            ' Riga Peso/Colli
            RigaTabellaContenuto = New Web.UI.WebControls.TableRow

            Dim CellaTabellaContenuto As Web.UI.WebControls.TableCell = New Web.UI.WebControls.TableCell
            CellaTabellaContenuto.Width = Web.UI.WebControls.Unit.Percentage(20)
            CellaTabellaContenuto.CssClass = "BlueCell"
            If Language.ContainsKey("peso") Then
                CellaTabellaContenuto.Text = Language.Item("peso")
            Else
                CellaTabellaContenuto.Text = "peso"
            End If
            CellaTabellaContenuto.VerticalAlign = Web.UI.WebControls.VerticalAlign.Top
            RigaTabellaContenuto.Cells.Add(CellaTabellaContenuto)

            CellaTabellaContenuto = New Web.UI.WebControls.TableCell
            CellaTabellaContenuto.Width = Web.UI.WebControls.Unit.Percentage(30)
            Dim TextBoxCode As New Web.UI.WebControls.TextBox
            TextBoxCode.ID = "TextPeso"
            TextBoxCode.Width = Web.UI.WebControls.Unit.Percentage(80)
            ' The keyup handler is given the kind "decimal" here and "number" for the package
            ' count, so each box is checked as it is typed.
            TextBoxCode.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBoxCode.CssClass = "InputRedRight"
            ' A posted weight is shown as typed; otherwise the stored weight is rounded to
            ' NumeroDecimaliQuantita places, for example 12.3456 with 2 places shows 12.35.
            If Request("peso") <> "" Then
                TextBoxCode.Text = Request("peso")
            Else
                TextBoxCode.Text = Math.Round(RigaFattura.Peso, NumeroDecimaliQuantita)
            End If

            CellaTabellaContenuto.Controls.Add(TextBoxCode)
            RigaTabellaContenuto.Cells.Add(CellaTabellaContenuto)

            CellaTabellaContenuto = New Web.UI.WebControls.TableCell
            CellaTabellaContenuto.Width = Web.UI.WebControls.Unit.Percentage(20)
            CellaTabellaContenuto.CssClass = "BlueCell"
            If Language.ContainsKey("colli") Then
                CellaTabellaContenuto.Text = Language.Item("colli")
            Else
                CellaTabellaContenuto.Text = "colli"
            End If
            CellaTabellaContenuto.VerticalAlign = Web.UI.WebControls.VerticalAlign.Top
            RigaTabellaContenuto.Cells.Add(CellaTabellaContenuto)

            CellaTabellaContenuto = New Web.UI.WebControls.TableCell
            CellaTabellaContenuto.Width = Web.UI.WebControls.Unit.Percentage(30)
            TextBoxCode = New Web.UI.WebControls.TextBox
            TextBoxCode.ID = "TextColli"
            TextBoxCode.Width = Web.UI.WebControls.Unit.Percentage(80)
            TextBoxCode.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
            TextBoxCode.CssClass = "InputRedRight"
            If Request("colli") <> "" Then
                TextBoxCode.Text = Request("colli")
            Else
                ' The stored package count is shown rounded to a whole number.
                TextBoxCode.Text = Math.Round(RigaFattura.Colli, 0)
            End If

            CellaTabellaContenuto.Controls.Add(TextBoxCode)
            RigaTabellaContenuto.Cells.Add(CellaTabellaContenuto)
            TabellaContenuto.Rows.Add(RigaTabellaContenuto)

            'Riga Tariffa doganale
            RigaTabellaContenuto = New Web.UI.WebControls.TableRow

            CellaTabellaContenuto = New Web.UI.WebControls.TableCell
            CellaTabellaContenuto.Width = Web.UI.WebControls.Unit.Percentage(20)
            CellaTabellaContenuto.CssClass = "BlueCell"
            If Language.ContainsKey("tariffadoganale") Then
                CellaTabellaContenuto.Text = Language.Item("tariffadoganale")
            Else
                CellaTabellaContenuto.Text = "tariffadoganale"
            End If
            CellaTabellaContenuto.VerticalAlign = Web.UI.WebControls.VerticalAlign.Top
            RigaTabellaContenuto.Cells.Add(CellaTabellaContenuto)

            CellaTabellaContenuto = New Web.UI.WebControls.TableCell
            CellaTabellaContenuto.Width = Web.UI.WebControls.Unit.Percentage(30)
            TextBoxCode = New Web.UI.WebControls.TextBox
            TextBoxCode.ID = "TextTariffaDoganale"
            TextBoxCode.Width = Web.UI.WebControls.Unit.Percentage(80)
            TextBoxCode.CssClass = "InputWhite"
            ' The tariff box accepts up to ten characters in the browser; a blank tariff on
            ' confirm keeps the stored one, as ModificaPesiColli shows.
            TextBoxCode.MaxLength = 10
            If Request("tariffadoganale") <> "" Then
                TextBoxCode.Text = Request("tariffadoganale")
            Else
                TextBoxCode.Text = RigaFattura.TariffaDoganale
            End If

            CellaTabellaContenuto.Controls.Add(TextBoxCode)
            RigaTabellaContenuto.Cells.Add(CellaTabellaContenuto)

            CellaTabellaContenuto = New Web.UI.WebControls.TableCell
            CellaTabellaContenuto.Width = Web.UI.WebControls.Unit.Percentage(50)
            ' This empty cell spans the two remaining columns, so the tariff row has the same four
            ' columns as the weight and packages row.
            CellaTabellaContenuto.ColumnSpan = 2
            RigaTabellaContenuto.Cells.Add(CellaTabellaContenuto)

            TabellaContenuto.Rows.Add(RigaTabellaContenuto)

            RigaTabellaContenuto = New Web.UI.WebControls.TableRow
            CellaTabellaContenuto = New Web.UI.WebControls.TableCell
            CellaTabellaContenuto.ColumnSpan = 2
            CellaTabellaContenuto.Text = "&nbsp;"
            RigaTabellaContenuto.Cells.Add(CellaTabellaContenuto)

            TabellaContenuto.Rows.Add(RigaTabellaContenuto)

            '*** Riga bottoni    
            Dim Url As String = ""

            RigaTabellaContenuto = New Web.UI.WebControls.TableRow

            CellaTabellaContenuto = New Web.UI.WebControls.TableCell
            ' The button cell spans all four columns of the form and is right-aligned.
            CellaTabellaContenuto.ColumnSpan = 4
            CellaTabellaContenuto.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
            '*** Url conferma ***
            Dim Button1 As New Web.UI.HtmlControls.HtmlInputButton
            ' Fixed server ID so the Enter key manager can target this button by its rendered id.
            Button1.ID = "ButtonConferma"
            Button1.Attributes.Add("class", "ButtonBlue")
            Url = "app=" & CodificaParametroUrl(Request("app"))
            Url = Url & "&page=" & CodificaParametroUrl(Request("page"))
            Url = Url & "&azione=" & CodificaParametroUrl(Request("azione"))
            Url = Url & "&chiaveriga=" & CodificaParametroUrl(Request("chiaveriga"))

            GeneraUrl(Url, True, True, True)

            ' As in the references form, each fragment splices the encoded current box value into
            ' the JavaScript string at click time.
            Url = Url & "&peso='+ encodeURIComponent($('" & Me.ClientID & "_TextPeso').value)+'"
            Url = Url & "&colli='+ encodeURIComponent($('" & Me.ClientID & "_TextColli').value)+'"
            Url = Url & "&tariffadoganale='+ encodeURIComponent($('" & Me.ClientID & "_TextTariffaDoganale').value)+'"

            ' confermato=true marks this request as the confirmation of the weight and packages
            ' change.
            Url = Url & "&confermato=true"

            If Language.ContainsKey("conferma") Then
                Button1.Value = Language.Item("conferma")
            Else
                Button1.Value = "conferma"
            End If
            Button1.Attributes.Add("onclick", "DeActivateActionKeyList('windowmodificapesicolli');DeActivateFunctionKeyList('toolwindowmodificapesicolli');AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowmodificapesicolli');")
            CellaTabellaContenuto.Controls.Add(Button1)
            RigaTabellaContenuto.Cells.Add(CellaTabellaContenuto)

            TabellaContenuto.Rows.Add(RigaTabellaContenuto)

            CellaTabella.Controls.Add(TabellaContenuto)
            RigaTabella.Cells.Add(CellaTabella)
            Tabella.Rows.Add(RigaTabella)

            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Genera intestazione della window delle modificapesi_colli
    ''' </summary>
    ''' <param name="Window">Window</param>
    ''' <remarks></remarks>
    Private Sub GeneraWindowModificaPesiColli_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        ' Header for the weight and packages window, built like the references header but with its
        ' own title key.
        Try
            Dim Tabella As New Web.UI.WebControls.Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Web.UI.WebControls.Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            Dim RigaTabella As Web.UI.WebControls.TableRow = New Web.UI.WebControls.TableRow
            Dim CellaTabella As Web.UI.WebControls.TableCell = New Web.UI.WebControls.TableCell
            CellaTabella.Width = Web.UI.WebControls.Unit.Pixel(60)
            Dim DivContainer As New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivContainer.Attributes.Add("Class", "IconDiv FattureVendita")
            CellaTabella.Controls.Add(DivContainer)
            RigaTabella.Cells.Add(CellaTabella)

            CellaTabella = New Web.UI.WebControls.TableCell
            CellaTabella.CssClass = "BlueCell"
            If Language.ContainsKey("intestazionemodificapesicolli") Then
                CellaTabella.Text = Language.Item("intestazionemodificapesicolli")
            Else
                CellaTabella.Text = "intestazionemodificapesicolli"
            End If
            RigaTabella.Cells.Add(CellaTabella)
            Tabella.Rows.Add(RigaTabella)

            ' As in the references header, the same row object is added to the table twice.
            Tabella.Rows.Add(RigaTabella)

            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' modifica Pesi e Colli
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ModificaPesiColli()
        ' Reloads the row inside the transaction, parses the posted weight and package count,
        ' picks the tariff, and saves all three in one call, committing only on success.
        Dim ConnessioneAzienda As New Data.Odbc.OdbcConnection
        Dim TransazioneAzienda As Data.Odbc.OdbcTransaction = Nothing
        Try
            ConnessioneAzienda.ConnectionString = Login.DBAziendaString
            ConnessioneAzienda.Open()
            TransazioneAzienda = ConnessioneAzienda.BeginTransaction

            ' The row is read through the same connection and transaction used for the update; a
            ' non-positive key aborts before any write.
            Dim RigaFatturaProforma As RigaFatturaProforma = FunzioniFattureProforma.RecuperaRigaFatturaProforma(ConnessioneAzienda, TransazioneAzienda, Request("chiaveriga"), True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Persistente)
            If RigaFatturaProforma.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaFatturaProforma")
            End If

            ' A comma is turned into a dot before parsing with FormatoDecimali, then the value is
            ' rounded to a whole number; "2,6" becomes 2.6 and then 3. Math.Round on a Decimal
            ' rounds halves to even, so "2,5" gives 2. A missing value makes Replace throw, which
            ' ends in rollback and "er_modificapesicolli".
            Dim Colli As Integer = System.Convert.ToInt32(Math.Round(Decimal.Parse(Request("colli").Replace(",", "."), FormatoDecimali), 0))
            ' Weight is parsed the same way but kept with all its decimals, for example "1,75"
            ' becomes 1.75.
            Dim Peso As Decimal = Decimal.Parse(Request("peso").Replace(",", "."), FormatoDecimali)
            ' The stored tariff is the default, so a blank or whitespace-only posted tariff leaves
            ' it unchanged; any other posted text replaces it as sent.
            Dim TariffaDoganale As String = RigaFatturaProforma.TariffaDoganale
            If Request("tariffadoganale") IsNot Nothing AndAlso Request("tariffadoganale").Trim <> "" Then
                TariffaDoganale = Request("tariffadoganale")
            End If

            ' The invoice key and row key come from the reloaded row, not from the request, so the
            ' update targets the row that was actually found.
            Dim Modificato As Boolean = FunzioniFattureProforma.ModificaPesiColliRigaFatturaProforma(ConnessioneAzienda, TransazioneAzienda, RigaFatturaProforma.ChiaveFattura, RigaFatturaProforma.Chiave, Colli, Peso, TariffaDoganale)
            If Not Modificato Then
                Throw New Exception("er_ModificaPesiColliRigaFatturaProforma")
            End If

            TransazioneAzienda.Commit()
            ConnessioneAzienda.Close()

            ' After a successful commit the invoice page is shown with "ok_modificapesicolli"; any
            ' failure above rolls back and shows "er_modificapesicolli" instead.
            VaiSchedaFatturaProforma("ok_modificapesicolli", "")
        Catch ex As Exception
            If Not (TransazioneAzienda Is Nothing) Then
                TransazioneAzienda.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFatturaProforma("er_modificapesicolli", "")
        Finally
            If ConnessioneAzienda.State <> Data.ConnectionState.Closed Then
                ConnessioneAzienda.Close()
            End If
        End Try
    End Sub

#End Region

End Class
