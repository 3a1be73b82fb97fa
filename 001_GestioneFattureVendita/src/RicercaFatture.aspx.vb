' Renders parts of a sales-invoice search user control as server-built HTML whose buttons call the
' client-side AjaxExecute function. A pager footer posts an azione value (pagestart, pagebackward,
' pagego, pageforward, pageend) that matches one of the Page* subs, and each of those subs moves
' ActualPage within 1..TotalPage. A popup window lists the invoices named in the chiavifatture
' request parameter that qualify for virtual stamp duty, each with a checkbox. Its confirm button
' reposts every form field together with the checked invoice keys. The element IDs and key-list
' names used here are read back by client script, so they must stay the same across the methods
' that use them.
#Region " Imports "

Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports PWKernel.FunzioniAziende
Imports PWKernel.FunzioniFattureAcquisto
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniPartite
Imports PWKernel.FunzioniCespiti
Imports PWKernel.FunzioniMagazzino
Imports PWKernel.FunzioniElementi

Imports PWKernel.FunzioniBilancio
Imports PWKernel.FunzioniBeniStrumentali
Imports PWKernel.FunzioniDistinteFatture
Imports PWKernel.FunzioniDocumentale
Imports System.Web.UI.HtmlControls
Imports System.IO
Imports ControlliGrafici
Imports ControlliGrafici.ScrollTable
Imports ControlliGrafici.KeyboardManager
Imports PWReport.PWReport
Imports PopUpRicerca.PopUpRicerca

#End Region

Partial Public Class RicercaFatture
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"


#End Region


#Region "Funzioni per la paginazione"

    ''' <summary>
    ''' Every request value placed inside the single-quoted AjaxExecute arguments below passes
    ''' through here, so quotes and backslashes cannot end the JavaScript literal early.
    ''' </summary>
    Private Function StringaJs(ByVal Valore As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(Valore)
    End Function

    ''' <summary>
    ''' Builds a one-cell centered pager row holding start, backward, the page label and textbox,
    ''' "of TotalPage", go, forward and end. Each button's onclick carries the same app and page
    ''' parameters plus its own azione value. On any exception the error is logged and the caller
    ''' gets Nothing instead of a footer.
    ''' </summary>
    Private Function StampaTabella_Footer() As Table

        Try

            Dim TableMainFooter As New Table
            TableMainFooter.CssClass = "FooterTable"
            TableMainFooter.Width = Unit.Percentage(100)
            TableMainFooter.CellSpacing = 0
            TableMainFooter.CellPadding = 0

            Dim TableRowMainFooter As New TableRow
            TableRowMainFooter.CssClass = "Pager"

            Dim TableCell As New TableCell
            TableCell.HorizontalAlign = HorizontalAlign.Center


            Dim bottonePageStart As New HtmlInputButton
            bottonePageStart.ID = "PageStart"
            bottonePageStart.Attributes.Add("Class", "LeftArrowAll")
            ' Labels and tooltips use the Language dictionary when the key exists; otherwise the
            ' key itself is shown, so a missing translation shows text such as "start".
            If Language.ContainsKey("start") Then
                bottonePageStart.Attributes.Add("Title", Language.Item("start"))
            Else
                bottonePageStart.Attributes.Add("Title", "start")
            End If
            Dim act As String = "app=" & StringaJs(Request("app"))
            act = act & "&page=" & StringaJs(Request("page"))
            act = act & "&azione=pagestart"
            GeneraUrl(act, True, True, True, True, True)
            bottonePageStart.Attributes.Add("onclick", "AjaxExecute('" & act & "','" & StringaJs(Request("container1")) & "','POST');")
            TableCell.Controls.Add(bottonePageStart)


            Dim bottonePageBackward As New HtmlInputButton
            bottonePageBackward.ID = "PageBackward"
            bottonePageBackward.Attributes.Add("Class", "LeftArrow")
            If Language.ContainsKey("backward") Then
                bottonePageBackward.Attributes.Add("Title", Language.Item("backward"))
            Else
                bottonePageBackward.Attributes.Add("Title", "backward")
            End If

            act = "app=" & StringaJs(Request("app"))
            act = act & "&page=" & StringaJs(Request("page"))
            act = act & "&azione=pagebackward"
            GeneraUrl(act, True, True, True, True, True)
            bottonePageBackward.Attributes.Add("onclick", "AjaxExecute('" & act & "','" & StringaJs(Request("container1")) & "','POST');")
            TableCell.Controls.Add(bottonePageBackward)


            Dim LabelPage As New Label
            LabelPage.CssClass = "Label"
            If Language.ContainsKey("page") Then
                LabelPage.Text = Language.Item("page")
            Else
                LabelPage.Text = "page"
            End If
            TableCell.Controls.Add(LabelPage)

            Dim inputPage As New TextBox
            inputPage.CssClass = "InputPage"
            ' The go button reads this box on the client as ClientID & "_InputPage", so changing
            ' this ID breaks the go action.
            inputPage.ID = "InputPage"
            ' Five characters cap a typed page at 99999; PageGo still clamps the number to
            ' TotalPage on the server.
            inputPage.MaxLength = 5
            inputPage.Attributes.Add("Size", "5")
            inputPage.Text = ActualPage.ToString
            TableCell.Controls.Add(inputPage)

            LabelPage = New Label
            LabelPage.CssClass = "Label"
            If Language.ContainsKey("of") Then
                LabelPage.Text = Language.Item("of")
            Else
                LabelPage.Text = "of"
            End If
            LabelPage.Text &= " " & TotalPage.ToString
            TableCell.Controls.Add(LabelPage)


            Dim bottonePageGo As New HtmlInputButton
            bottonePageGo.Attributes.Add("Class", "ButtonGo")
            act = "app=" & StringaJs(Request("app"))
            act = act & "&page=" & StringaJs(Request("page"))
            act = act & "&azione=pagego"
            GeneraUrl(act, True, True, True, True, True)
            ' The text '+ encodeURIComponent(...) + ' closes the single-quoted literal, adds a
            ' JavaScript expression and reopens the literal. The page number is therefore read
            ' from the textbox when the button is clicked, not when the page is rendered. For
            ' ClientID "Ric1" the script contains &inputpage=' +
            ' encodeURIComponent(Ric1_InputPage.value) + '.
            act = act & "&inputpage='+ encodeURIComponent(" & Me.ClientID & "_InputPage.value) + '"
            bottonePageGo.Attributes.Add("onclick", "AjaxExecute('" & act & "','" & StringaJs(Request("container1")) & "','POST');")
            If Language.ContainsKey("go") Then
                bottonePageGo.Value = Language.Item("go")
            Else
                bottonePageGo.Value = "go"
            End If
            TableCell.Controls.Add(bottonePageGo)


            Dim bottonePageForward As New HtmlInputButton
            bottonePageForward.ID = "PageForward"
            bottonePageForward.Attributes.Add("Class", "RightArrow")
            If Language.ContainsKey("forward") Then
                bottonePageForward.Attributes.Add("Title", Language.Item("forward"))
            Else
                bottonePageForward.Attributes.Add("Title", "forward")
            End If

            act = "app=" & StringaJs(Request("app"))
            act = act & "&page=" & StringaJs(Request("page"))
            act = act & "&azione=pageforward"
            GeneraUrl(act, True, True, True, True, True)
            bottonePageForward.Attributes.Add("onclick", "AjaxExecute('" & act & "','" & StringaJs(Request("container1")) & "')")
            TableCell.Controls.Add(bottonePageForward)


            Dim bottonePageEnd As New HtmlInputButton
            bottonePageEnd.ID = "PageEnd"
            bottonePageEnd.Attributes.Add("Class", "RightArrowAll")
            If Language.ContainsKey("end") Then
                bottonePageEnd.Attributes.Add("Title", Language.Item("end"))
            Else
                bottonePageEnd.Attributes.Add("Title", "end")
            End If
            act = "app=" & StringaJs(Request("app"))
            act = act & "&page=" & StringaJs(Request("page"))
            act = act & "&azione=pageend"
            GeneraUrl(act, True, True, True, True, True)
            bottonePageEnd.Attributes.Add("onclick", "AjaxExecute('" & act & "','" & StringaJs(Request("container1")) & "')")
            TableCell.Controls.Add(bottonePageEnd)


            TableRowMainFooter.Cells.Add(TableCell)
            TableMainFooter.Rows.Add(TableRowMainFooter)
            Return TableMainFooter


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Moves back one page but never below 1. Page 3 becomes 2, and pages 1 and 0 both become 1.
    ''' </summary>
    Private Sub PageBackward()
        If ActualPage > 1 Then
            ActualPage = ActualPage - 1
        Else
            ActualPage = 1
        End If
    End Sub

    ''' <summary>
    ''' Moves forward only from a valid page below the last one. With TotalPage 5, page 3 becomes 4
    ''' and page 5 stays 5. Page 0 jumps straight to 5.
    ''' </summary>
    Private Sub PageForward()
        If ActualPage >= 1 AndAlso ActualPage < TotalPage Then
            ActualPage = ActualPage + 1
        Else
            ActualPage = TotalPage
        End If
    End Sub

    Private Sub PageStart()
        ActualPage = 1
    End Sub

    Private Sub PageEnd()
        ActualPage = TotalPage
    End Sub

    ''' <summary>
    ''' Keeps only the characters the Numero match allows. Empty input becomes 0, which the clamp
    ''' then raises to 1. Long.Parse followed by CInt throws if the digits exceed the Integer range,
    ''' and this sub has no handler of its own.
    ''' </summary>
    Private Sub PageGo()
        If Utility.ValidateString(Request("inputpage"), TelnoVan.TelnoVan.MatchType.Numero).Trim = "" Then
            ActualPage = 0
        Else
            ActualPage = CInt(Long.Parse(Utility.ValidateString(Request("inputpage"), TelnoVan.TelnoVan.MatchType.Numero)))
        End If

        ' The upper bound is checked first, so the lower bound wins when TotalPage is 0. Input "3"
        ' becomes 0 and then 1, while input "" becomes 1 directly.
        If ActualPage > TotalPage Then
            ActualPage = TotalPage
        ElseIf ActualPage < 1 Then
            ActualPage = 1
        End If
    End Sub

#End Region


#Region "Gestione Appunti"

    ''' <summary>
    ''' Assembles the popup in this order: the window itself, its content, then two KeyboardManagers
    ''' registered as "windowappbollovirt" and "toolwindowappbollovirt". OnCloseWindow and the
    ''' confirm button deactivate those same two names, so any rename must be made in all three
    ''' places.
    ''' </summary>
    Private Sub GeneraWindowAppBolloVirt()

        Try

            'AGGIUNTA WINDOW ASSOCIAZIONE APPUNTI
            Dim WndNote As New WebWindow.WebWindow(Login, "windowappbollovirt", True, Request("container2"))

            If Language.ContainsKey("appbollovirt") Then
                WndNote.Title = Language.Item("appbollovirt")
            Else
                WndNote.Title = "appbollovirt"
            End If
            ' ScrollTable takes Window.Width when it is created, so this width also sets the width
            ' of the invoice list.
            WndNote.Width = 600
            WndNote.Height = 400
            WndNote.OnCloseWindow = "DeActivateActionKeyList('windowappbollovirt');DeActivateFunctionKeyList('toolwindowappbollovirt');"

            Controls.Add(WndNote)

            'INSERIMENTO TABELLA DOCUMENTI ASSOCIATI
            GeneraWindowAppBolloVirt_Tabella(WndNote)

            'Keyboard Manager WndAppBolloVirt
            Dim KeyMng As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListAction, "windowappbollovirt")
            Controls.Add(KeyMng)

            'Keyboard Manager Function windowappbollovirt
            Dim ToolMng As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolwindowappbollovirt")
            Controls.Add(ToolMng)

            'MANCANO I CONTAINER NELL'HTML PER POTER MOSTRARE LE WINDOW 
            Dim tmpDiv As HtmlGenericControl
            tmpDiv = New HtmlGenericControl("DIV")
            ' The IDs Container4 and Container5 are fixed strings, not values taken from the
            ' request like the container1/container2 parameters used elsewhere.
            tmpDiv.ID = "Container4"
            Controls.Add(tmpDiv)
            tmpDiv = New HtmlGenericControl("DIV")
            tmpDiv.ID = "Container5"
            Controls.Add(tmpDiv)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Adds the icon and explanatory text strip to the window. Because it is called before the
    ''' ScrollTable is added, it appears above the list.
    ''' </summary>
    Private Sub GeneraWindowAppBolloVirt_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)

        Try

            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 3

            Dim Row As New TableRow

            Dim Cell As New TableCell
            Cell.Width = Unit.Pixel(60)

            Dim Icona As New HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDiv FattureVendita")
            Cell.Controls.Add(Icona)
            Row.Cells.Add(Cell)

            Cell = New TableCell
            If Language.ContainsKey("spiegazioneappbollovirt") Then
                Cell.Text = Language.Item("spiegazioneappbollovirt")
            Else
                Cell.Text = "spiegazioneappbollovirt"
            End If
            Row.Cells.Add(Cell)

            Table.Rows.Add(Row)

            Window.Controls.Add(Table)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    'PARTE VISUALIZZABILE LATO CLIENT
    Private Sub GeneraWindowAppBolloVirt_Tabella(ByRef Window As WebWindow.WebWindow)

        ' One connection is opened here and shared with the body builder, which makes several
        ' lookups per invoice. The Finally block closes it when an exception leaves it open.
        Dim DBdata As New Odbc.OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'INTESTAZIONE 
            GeneraWindowAppBolloVirt_Tabella_Intestazione(Window)

            ' The scroll table is added to the window before its header, body and footer are
            ' assigned below.
            Dim ScrollTableNote As New ScrollTable(Login, Me.ClientID, "TabellaAppBolloVirt", 250, True, Window.Width, True, True)
            Window.Controls.Add(ScrollTableNote)


            'Richiesta dati al DB
            Dim ListChiaviFattura As String = (Request("chiavifatture") & "").Trim()
            Dim trovato As Boolean = False
            Dim NomeEnte As String = ""
            Dim MyCommand As OdbcCommand = Nothing
            Dim MyDA As OdbcDataAdapter = Nothing
            Dim MyDatatable As DataTable = Nothing
            Dim MyEnum As IEnumerator = Nothing

            ' Each builder returns Nothing after logging its own error, and that Nothing is what
            ' the ScrollTable receives for the failed part.
            ScrollTableNote.Header = GeneraWindowAppBolloVirt_Tabella_Header()
            ScrollTableNote.Body = GeneraWindowAppBolloVirt_Tabella_dati(DBdata, ListChiaviFattura)
            ScrollTableNote.Footer = GeneraWindowAppBolloVirt_Tabella_Footer()


            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBdata.State <> Data.ConnectionState.Closed Then DBdata.Close()
        End Try

    End Sub

    'INTESTAZIONE TABELLA
    Private Function GeneraWindowAppBolloVirt_Tabella_Header() As Table

        Try

            ' Four columns of 30, 20, 40 and 10 percent match the widths of the body cells, so the
            ' header lines up with the rows. The blank last column sits above the checkboxes.
            Dim TableMainHeader As New Table
            TableMainHeader.CssClass = "HeaderTable"
            TableMainHeader.Width = Unit.Percentage(100)
            TableMainHeader.CellPadding = 0
            TableMainHeader.CellSpacing = 0


            Dim TableRowMainHeader As New TableRow
            TableRowMainHeader.CssClass = "HeaderRow"

            Dim TableHeaderCell As New TableHeaderCell
            TableHeaderCell.HorizontalAlign = HorizontalAlign.Center
            TableHeaderCell.Width = Unit.Percentage(30)
            If Language.ContainsKey("num") Then
                TableHeaderCell.Text = Language.Item("num")
            Else
                TableHeaderCell.Text = "num"
            End If
            TableRowMainHeader.Cells.Add(TableHeaderCell)


            TableHeaderCell = New TableHeaderCell
            TableHeaderCell.HorizontalAlign = HorizontalAlign.Center
            TableHeaderCell.Width = Unit.Percentage(20)
            If Language.ContainsKey("data") Then
                TableHeaderCell.Text = Language.Item("data")
            Else
                TableHeaderCell.Text = "data"
            End If
            TableRowMainHeader.Cells.Add(TableHeaderCell)

            TableHeaderCell = New TableHeaderCell
            TableHeaderCell.HorizontalAlign = HorizontalAlign.Center
            TableHeaderCell.Width = Unit.Percentage(40)
            If Language.ContainsKey("intestatario") Then
                TableHeaderCell.Text = Language.Item("intestatario")
            Else
                TableHeaderCell.Text = "intestatario"
            End If
            TableRowMainHeader.Cells.Add(TableHeaderCell)


            TableHeaderCell = New TableHeaderCell
            TableHeaderCell.HorizontalAlign = HorizontalAlign.Center
            TableHeaderCell.Width = Unit.Percentage(10)

            TableHeaderCell.Text = " "

            TableRowMainHeader.Cells.Add(TableHeaderCell)

            TableMainHeader.Rows.Add(TableRowMainHeader)

            Return TableMainHeader

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    'PARTE DATI
    Private Function GeneraWindowAppBolloVirt_Tabella_dati(ByRef DBdata As OdbcConnection, ListaChiaviFatt As String) As Table
        Try

            ' The footer collects checked boxes through ClientID & "_TableBollo", so this ID must
            ' not change.
            Dim Table As New Table
            Table.ID = "TableBollo"
            Table.CssClass = "CoolGridSmall"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 1
            Table.CellSpacing = 0

            Dim TableRow As TableRow = Nothing
            Dim TableCell As TableCell = Nothing

            Dim Intestatario As String = ""
            Dim TestataFattura As New TestataFatturaVendita
            Dim EnteIntePag As New AnagraficaElementi


            Dim MyCheckBox As HtmlInputCheckBox = Nothing

            ' With no keys the empty table is returned without touching the database.
            If ListaChiaviFatt = "" Then
                Return Table
            End If

            ' Every comma-separated item goes through CInt. An empty item, as in "12,,15", or a
            ' non-numeric item throws, and the catch block then discards the whole body rather
            ' than just that invoice.
            Dim arListaChiaviFatt As String() = ListaChiaviFatt.Split(New [Char]() {","c})
            Dim arStr As String

            For Each arStr In arListaChiaviFatt

                TestataFattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBdata, CInt(arStr))

                ' A key of zero or below means the invoice header was not found. The exception
                ' aborts the list for every invoice, not only this one.
                If TestataFattura.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataFatturaVendita_" & arStr)
                End If

                ' Invoices already sent, already in the electronic-invoicing flow or already
                ' posted to accounting are left out of the list.
                If TestataFattura.Inviato <> StatoInvioDocumento.Non_Inviato OrElse _
                    TestataFattura.StatoFattElettronica <> StatoFatturazioneElettronica.Non_Inviata OrElse _
                    TestataFattura.SentContabilita Then
                    Continue For
                End If


                'verifica se contiene iva bollo virtuale oppure custom_exent 
                If TestataFattura.EsenzioneIva > 0 OrElse
                    FunzioniFattureVendita.VerificaPresenzaIvaBolloVirtInFatt(DBdata, TestataFattura.Chiave) = stResult.ChiaveTrovata Then
                Else
                    Continue For
                End If

                ' The company-currency total must be strictly above ImportoFatturaMinBollo. A
                ' total exactly equal to the threshold is skipped.
                If TestataFattura.TotaleValAzienda <= ImportoFatturaMinBollo Then
                    Continue For
                End If

                ' gestione fatturazione elettronica e bollo virtuale
                ' non devono essere applicati ad una fattura già spedita e già inviato il bollo virtuale


                If TestataFattura.BolloVirtuale Then
                    Continue For
                End If

                ' The holder is looked up by IntestatarioOriginale. An empty Codice counts as not
                ' found and aborts the whole list.
                EnteIntePag = FunzioniElementi.PrelevaAnagraficaElementi(DBdata, TestataFattura.IntestatarioOriginale)

                If EnteIntePag.Codice = "" Then
                    Throw New System.Exception("er_PrelevaAnagraficaElementi_" & TestataFattura.IntestatarioOriginale)
                End If


                TableRow = New TableRow
                TableCell = New TableCell
                TableCell.HorizontalAlign = HorizontalAlign.Left
                TableCell.Width = Unit.Percentage(30)
                TableCell.CssClass = "LinkCell"

                ' Double-clicking opens the invoice on page 6 in view mode. The key is filtered by
                ' ValidateString, placed in a quoted literal and URL-encoded on the client.
                TableCell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneFattureVendita&page=6&chiavefattura='+ encodeURIComponent('" _
                            & Utility.ValidateString(CStr(TestataFattura.Chiave), TelnoVan.TelnoVan.MatchType.NomeCognome) _
                            & "') + '&modalitascheda=visualizza", ""))


                TableCell.Text = TestataFattura.NumeroFattura
                TableRow.Cells.Add(TableCell)


                TableCell = New TableCell
                TableCell.HorizontalAlign = HorizontalAlign.Center
                TableCell.Width = Unit.Percentage(20)

                ' DataFattura holds an 8-digit year-month-day value, shown here as day/month/year.
                ' A value that does not match yyyyMMdd throws and empties the whole body.
                TableCell.Text = Date.ParseExact(CStr(TestataFattura.DataFattura), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")

                TableRow.Cells.Add(TableCell)


                TableCell = New TableCell
                TableCell.HorizontalAlign = HorizontalAlign.Left
                TableCell.CssClass = "textTruncate LinkCell"
                TableCell.Width = Unit.Percentage(40)
                ' Double-clicking opens the holder's record on page 18, passing both its code and
                ' its type.
                TableCell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneElementi&page=18&codice='+ encodeURIComponent('" & Utility.ValidateString(EnteIntePag.Codice, TelnoVan.TelnoVan.MatchType.NomeCognome) & "') + '&tipo=" & EnteIntePag.Tipo & "&modalitascheda=visualizza", ""))

                ' The cell shows "code - name", with the name taken from the RAGIONE column of
                ' an_enti. Appending "" keeps a missing name from breaking the concatenation.
                Intestatario = EnteIntePag.Codice & " - " & Utility.GetCodeValue(DBdata, "an_enti", EnteIntePag.Codice, "CODICE", "RAGIONE") & ""

                TableCell.Text = Intestatario

                TableCell.ToolTip = Intestatario
                TableRow.Cells.Add(TableCell)

                TableCell = New TableCell
                TableCell.HorizontalAlign = HorizontalAlign.Center
                TableCell.Width = Unit.Percentage(10)


                ' The invoice key is stored both as the ID and as the kfattbollo attribute. The
                ' footer's CheckedDataToString call selects checked boxes by that attribute name,
                ' so the two must stay in step.
                MyCheckBox = New HtmlInputCheckBox
                MyCheckBox.ID = CStr(TestataFattura.Chiave)
                MyCheckBox.Attributes.Add("kfattbollo", CStr(TestataFattura.Chiave))
                TableCell.Controls.Add(MyCheckBox)

                TableRow.Cells.Add(TableCell)

                Table.Rows.Add(TableRow)

            Next

            Return Table

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    'PIEDE DELLA TABELLA
    Private Function GeneraWindowAppBolloVirt_Tabella_Footer() As Table

        Try

            Dim TableMainFooter As New Table
            TableMainFooter.CssClass = "PadTable"
            TableMainFooter.Width = Unit.Percentage(100)


            Dim TableRowMainFooter As New TableRow


            Dim TableCell As New TableCell
            TableCell.CssClass = "PadCell"

            Dim TablePadTable As New Table
            TablePadTable.CssClass = "WhiteTable"
            TablePadTable.Width = Unit.Percentage(100)
            TablePadTable.CellPadding = 1
            TablePadTable.CellSpacing = 5

            Dim TableRowPad As New TableRow
            Dim TableCellPad As New TableCell
            TableCellPad.Width = Unit.Percentage(100)
            TableCellPad.HorizontalAlign = HorizontalAlign.Right

            ' The confirm action starts from every posted form field. Each value is filtered and
            ' URL-encoded on the client, so the same search state is sent back along with the
            ' choice.
            Dim act As String = ""
            For Each element As String In Request.Form.AllKeys
                act = act & "&" & StringaJs(element) & "='+ encodeURIComponent('" & Utility.ValidateString(Request(element) & "", TelnoVan.TelnoVan.MatchType.NomeCognome) & "')+'"
            Next

            ' Appends the keys of the checked boxes in TableBollo, gathered on the client at click
            ' time.
            act = act & "&kfattbollo='+ encodeURIComponent(CheckedDataToString('" & Me.ClientID & "_TableBollo','kfattbollo')) + '"

            act = act & "&confermato3=true"

            ' confermato is added only when the request does not already carry it, so the rebuilt
            ' query holds it at most once from this step.
            If (Request("confermato") & "").Trim = "" Then
                act = act & "&confermato=true"
            End If

            Dim ButtonSave As New HtmlInputButton
            ButtonSave.ID = "ButtonConferma"
            If Language.ContainsKey("conferma") Then
                ButtonSave.Value = Language.Item("conferma")
            Else
                ButtonSave.Value = "conferma"
            End If

            ButtonSave.Attributes.Add("class", "ButtonBlue")
            ' Both key lists are deactivated before AjaxExecute posts to container2, with the
            ' window name passed as the last argument.
            ButtonSave.Attributes.Add("onclick", "DeActivateActionKeyList('windowappbollovirt');" _
                                      & "DeActivateFunctionKeyList('toolwindowappbollovirt');" _
                                      & "AjaxExecute('" & act & "','" & StringaJs(Request("container2")) & "','POST','windowappbollovirt')")


            TableCellPad.Controls.Add(ButtonSave)


            TableRowPad.Cells.Add(TableCellPad)
            TablePadTable.Rows.Add(TableRowPad)
            TableCell.Controls.Add(TablePadTable)

            TableRowMainFooter.Cells.Add(TableCell)
            TableMainFooter.Rows.Add(TableRowMainFooter)

            Return TableMainFooter

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Adds a SCRIPT element whose body calls AjaxExecute on page 5 with azione=caricatabella, so
    ''' the search table reloads once the control reaches the client. Informazioni is appended to
    ''' the query exactly as received.
    ''' </summary>
    Private Sub VaiRicercaFattura(ByVal Informazioni As String)

        Try

            Dim Script As New HtmlGenericControl("SCRIPT")
            Dim Url As String = "app=" & StringaJs(Request("app"))
            Url = Url & "&page=5"
            Url = Url & "&azione=caricatabella"
            Url = Url & "&informazioni=" & Informazioni
            GeneraUrl(Url, True, True, True, True, True)
            Script.InnerHtml = "AjaxExecute('" & Url & "','" & StringaJs(Request("container1")) & "','POST');"
            Controls.Add(Script)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub


#End Region


End Class
