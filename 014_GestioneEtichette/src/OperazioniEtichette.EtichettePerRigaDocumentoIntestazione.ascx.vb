' Builds the top of the label window for a document line: a header table with the product, the
' quantity and a control to add a label type, and a toolbar that switches between normal and print
' mode. The toolbar also offers printing in print mode. Every button posts an AjaxExecute request
' into container2 that rebuilds the same window. The URL helper appends the request context to
' each link, and the table builder in the other partial file uses it too. Each rebuild therefore
' receives the same keys, filters and mode as the one before it, and the header is drawn before
' the tabs and the grid.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports TelnoVan
Imports WebWindow
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports PWReport
Imports GestioneOrdiniProduzione
Imports POGestioneEtichette
Imports ControlliGrafici
Imports System.Web.UI


Partial Class OperazioniEtichette
    Inherits System.Web.UI.UserControl

#Region "Etichette"

#Region "Etichette Per Riga Documento"

    ''' <summary>
    ''' The table is added to the window only at the end, so a failure in any step leaves the window
    ''' without a header. HashEtichette maps label type codes to descriptions and feeds the
    ''' dropdown.
    ''' </summary>
    Private Sub GeneraWindowEtichettePerRigaDocumento_Tabella_Intestazione(ByRef DBData As OdbcConnection, ByRef Window As WebWindow.WebWindow, ByVal CodiceProdotto As String, ByVal Quantita As Decimal, ByVal TipiEtichettaUsati As String, ByVal HashEtichette As SortedList)
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            Dim Riga As TableRow
            Dim Cella As TableCell

            Riga = New TableRow
            Cella = New TableCell
            ' The icon cell spans the four rows built below. Each of those rows has either one
            ' cell with ColumnSpan 2 or two cells, so the grid stays three columns wide.
            Cella.RowSpan = 4
            Cella.Width = Unit.Pixel(80)

            Dim Icona As HtmlGenericControl
            Icona = New HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDiv Barcode")
            Cella.Controls.Add(Icona)

            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.ColumnSpan = 2
            Cella.CssClass = "BlueCell"
            ' When no translation exists, the key itself is shown as the title.
            If Language.ContainsKey("gestioneetichetteperrigadocumento") Then
                Cella.Text = Language("gestioneetichetteperrigadocumento")
            Else
                Cella.Text = "gestioneetichetteperrigadocumento"
            End If
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            '############################################################################################

            Riga = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 2
            Cella.CssClass = "BlueCell"
            ' An empty product leaves the cell blank, as for a sales DDT referenced only by its
            ' header. Otherwise the text is the code followed by what Utility.GetCodeValue returns
            ' for that code from an_prod.
            If CodiceProdotto <> "" Then
                Cella.Text = Language("prodotto") & " " & CodiceProdotto & " - " & Utility.GetCodeValue(DBData, "an_prod", CodiceProdotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
            End If
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            '############################################################################################

            Riga = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 2
            Cella.CssClass = "BlueCell"
            Cella.Text = Language("quantita") & " " & Decimal.Parse(Quantita).ToString("N")

            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            '############################################################################################

            Riga = New TableRow
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Width = Unit.Pixel(180)
            Cella.Text = Language("nuovaetichetta")
            Riga.Cells.Add(Cella)

            ' In read-only mode an empty cell takes the place of the add controls, so the row
            ' still has two cells.
            If Request("sololettura") <> "true" Then
                Cella = New TableCell
                Cella.HorizontalAlign = HorizontalAlign.Right

                '###################################################################
                Dim DropDownTipo As DropDownList
                DropDownTipo = New DropDownList
                DropDownTipo.Width = Unit.Percentage(80)
                DropDownTipo.ID = "DropTipoEtichetta"

                Dim ListTipi As New StringCollection
                For Each Tipo As String In TipiEtichettaUsati.Split(",")
                    If Tipo <> "" Then
                        ListTipi.Add(Tipo)
                    End If
                Next

                ' Every label type is offered, not only the ones already used. Each item shows the
                ' description and has the code as its value, and the code becomes the requested
                ' tab.
                For Each Etichetta In HashEtichette
                    Dim Item As ListItem
                    Item = New ListItem(Etichetta.value, Etichetta.key)
                    DropDownTipo.Items.Add(Item)
                Next

                Cella.Controls.Add(DropDownTipo)
                '###################################################################

                Dim InputButton As HtmlInputButton
                InputButton = New HtmlInputButton
                InputButton.Attributes.Add("class", "ButtonAdd")

                Dim Url As String
                Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                Url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
                Url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
                Url &= "&azione2=aggiungitab"
                ' The text closes the single-quoted JavaScript literal and reopens it, so the
                ' selected type is read when the button is clicked. The id ClientID plus
                ' "_DropTipoEtichetta" must stay in step with DropDownTipo.ID.
                Url &= "&tabattuale='+ $('" & Me.ClientID & "_" & "DropTipoEtichetta" & "').value +'"

                ' UsaTab is False because tabattuale was already set to the chosen type.
                ' UsaModalita keeps the current mode.
                GeneraUrl_EtichettePerRigaDocumento(Url, False, True)

                InputButton.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownuovaetichettaperrigadocumento',false)")

                Cella.Controls.Add(InputButton)

                Riga.Cells.Add(Cella)
            Else
                Cella = New TableCell
                Riga.Cells.Add(Cella)
            End If

            Tabella.Rows.Add(Riga)

            '############################################################################################

            Window.Controls.Add(Tabella)

        Catch ex As Exception
            ' Errors are logged and not rethrown.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub GeneraWindowEtichettePerRigaDocumento_ToolBar(ByRef Window As WebWindow.WebWindow)
        Try
            ' The toolbar is added even for an unknown modalita value, and in that case it has no
            ' buttons.
            Dim ToolBar As New ControlliGrafici.ToolBar(Login, "ToolEtichette", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.Attiva)


            ' A missing mode counts as normal, so the only button switches to print mode.
            If (Request("modalita") = "normale" OrElse Request("modalita") = "") Then

                Dim Url As String
                Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                Url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
                Url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
                Url &= "&modalita=stampa"

                ' The mode is set just above, so UsaModalita is False to avoid sending modalita
                ' twice. UsaTab keeps the current tab, or sends 0 when none is set.
                GeneraUrl_EtichettePerRigaDocumento(Url, True, False)

                ToolBar.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownuovaetichettaperrigadocumento',false)", "ButtonPrinter", Language("passaastampa"), KeyboardManager.KeyboardButtonsFunction.None, Nothing)

            ElseIf Request("modalita") = "stampa" Then
                Dim Url As String
                Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                Url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
                Url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
                Url &= "&modalita=normale"

                GeneraUrl_EtichettePerRigaDocumento(Url, True, False)

                ToolBar.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownuovaetichettaperrigadocumento',false)", "ButtonDesktop", Language("passaanormale"), KeyboardManager.KeyboardButtonsFunction.None, Nothing)

                Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                Url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
                Url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
                Url &= "&azione2=stampatutto"

                ' Here UsaModalita is True, so modalita=stampa comes from the request and the
                ' print actions keep the window in print mode.
                GeneraUrl_EtichettePerRigaDocumento(Url, True, True)

                ToolBar.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownuovaetichettaperrigadocumento',false)", "ButtonPrinter", Language("stampatutto"), KeyboardManager.KeyboardButtonsFunction.None, Nothing)


                Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                Url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
                Url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
                Url &= "&azione2=stampaselezionati"
                ' When clicked, CheckedDataToString receives container2 and the attribute name
                ' chiavietichette. The grid's checkboxes carry that attribute in print or
                ' read-only mode, and encodeURIComponent escapes the result for the query string.
                Url &= "&etichette='+ encodeURIComponent(CheckedDataToString('" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','chiavietichette')) + '"

                GeneraUrl_EtichettePerRigaDocumento(Url, True, True)

                ToolBar.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownuovaetichettaperrigadocumento',false)", "ButtonPrinter", Language("stampaselezionati"), KeyboardManager.KeyboardButtonsFunction.None, Nothing)
            End If


            Window.Controls.Add(ToolBar)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Url is passed ByRef and only appended to. The caller supplies app, page and azione,
    ''' JavaScript-encoded. Here every parameter is URL-encoded, and a missing request value becomes
    ''' an empty parameter.
    ''' </summary>
    Private Sub GeneraUrl_EtichettePerRigaDocumento(ByRef Url As String, ByVal UsaTab As Boolean, ByVal UsaModalita As Boolean)
        Try
            ' These values are sent again on every link, so the window's next rebuild sees the
            ' same containers, reference keys and read-only flag.
            Url &= "&container1=" & HttpUtility.UrlEncode(Request("container1"))
            Url &= "&container2=" & HttpUtility.UrlEncode(Request("container2"))
            Url &= "&container3=" & HttpUtility.UrlEncode(Request("container3"))
            Url &= "&tiporigariferimento=" & HttpUtility.UrlEncode(Request("tiporigariferimento"))
            Url &= "&rigariferimento=" & HttpUtility.UrlEncode(Request("rigariferimento"))
            Url &= "&testatariferimento=" & HttpUtility.UrlEncode(Request("testatariferimento"))
            Url &= "&sololettura=" & HttpUtility.UrlEncode(Request("sololettura"))
            Url &= "&nonricaricapagina=" & HttpUtility.UrlEncode(Request("nonricaricapagina"))

            If UsaTab Then
                ' When no tab is set, 0 is sent. Unless 0 is one of the listed types, the table
                ' builder replaces it with the first label type.
                If Request("tabattuale") <> "" Then
                    Url &= "&tabattuale=" & HttpUtility.UrlEncode(Request("tabattuale"))
                Else
                    Url &= "&tabattuale=" & "0"
                End If
            End If

            If UsaModalita Then
                Url &= "&modalita=" & HttpUtility.UrlEncode(Request("modalita"))
            End If

            ' The request string is compared with the enum values. For each reference type, the
            ' keys and list state of the page that opened the window are carried along. A type
            ' matching no case adds nothing more.
            Select Case Request("tiporigariferimento")

                ' The DDT and invoice cases append the same parameters, including chiaveddt.
                Case TelnoVan.TelnoVan.TipoRigaDocumento.DDT

                    Url &= "&chiaveddt=" & HttpUtility.UrlEncode(Request("chiaveddt"))
                    Url &= "&tab=" & HttpUtility.UrlEncode(Request("tab"))
                    Url &= "&actualpage=" & HttpUtility.UrlEncode(Request("actualpage"))
                    Url &= "&totalpage=" & HttpUtility.UrlEncode(Request("totalpage"))
                    Url &= "&orddettaglio=" & HttpUtility.UrlEncode(Request("orddettaglio"))
                    Url &= "&ordverso=" & HttpUtility.UrlEncode(Request("ordverso"))
                    Url &= "&findnumeroddt=" & HttpUtility.UrlEncode(Request("findnumeroddt"))
                    Url &= "&findcausale=" & HttpUtility.UrlEncode(Request("findcausale"))
                    Url &= "&findintestatario=" & HttpUtility.UrlEncode(Request("findintestatario"))
                    Url &= "&findclientefatturazione=" & HttpUtility.UrlEncode(Request("findclientefatturazione"))
                    Url &= "&finddatacreazioneinizio=" & HttpUtility.UrlEncode(Request("finddatacreazioneinizio"))
                    Url &= "&finddatacreazionefine=" & HttpUtility.UrlEncode(Request("finddatacreazionefine"))
                    Url &= "&finddataconsegnainizio=" & HttpUtility.UrlEncode(Request("finddataconsegnainizio"))
                    Url &= "&finddataconsegnafine=" & HttpUtility.UrlEncode(Request("finddataconsegnafine"))
                    Url &= "&findinviomail=" & HttpUtility.UrlEncode(Request("findinviomail"))
                    Url &= "&findfatturazione=" & HttpUtility.UrlEncode(Request("findfatturazione"))

                Case TelnoVan.TelnoVan.TipoRigaDocumento.FATTURA

                    Url &= "&chiaveddt=" & HttpUtility.UrlEncode(Request("chiaveddt"))
                    Url &= "&tab=" & HttpUtility.UrlEncode(Request("tab"))
                    Url &= "&actualpage=" & HttpUtility.UrlEncode(Request("actualpage"))
                    Url &= "&totalpage=" & HttpUtility.UrlEncode(Request("totalpage"))
                    Url &= "&orddettaglio=" & HttpUtility.UrlEncode(Request("orddettaglio"))
                    Url &= "&ordverso=" & HttpUtility.UrlEncode(Request("ordverso"))
                    Url &= "&findnumeroddt=" & HttpUtility.UrlEncode(Request("findnumeroddt"))
                    Url &= "&findcausale=" & HttpUtility.UrlEncode(Request("findcausale"))
                    Url &= "&findintestatario=" & HttpUtility.UrlEncode(Request("findintestatario"))
                    Url &= "&findclientefatturazione=" & HttpUtility.UrlEncode(Request("findclientefatturazione"))
                    Url &= "&finddatacreazioneinizio=" & HttpUtility.UrlEncode(Request("finddatacreazioneinizio"))
                    Url &= "&finddatacreazionefine=" & HttpUtility.UrlEncode(Request("finddatacreazionefine"))
                    Url &= "&finddataconsegnainizio=" & HttpUtility.UrlEncode(Request("finddataconsegnainizio"))
                    Url &= "&finddataconsegnafine=" & HttpUtility.UrlEncode(Request("finddataconsegnafine"))
                    Url &= "&findinviomail=" & HttpUtility.UrlEncode(Request("findinviomail"))
                    Url &= "&findfatturazione=" & HttpUtility.UrlEncode(Request("findfatturazione"))

                ' Credit notes send chiavefattura and the payment status and outcome filters in
                ' place of findfatturazione.
                Case TelnoVan.TelnoVan.TipoRigaDocumento.NOTACREDITO

                    Url &= "&chiavefattura=" & HttpUtility.UrlEncode(Request("chiavefattura"))
                    Url &= "&tab=" & HttpUtility.UrlEncode(Request("tab"))
                    Url &= "&actualpage=" & HttpUtility.UrlEncode(Request("actualpage"))
                    Url &= "&totalpage=" & HttpUtility.UrlEncode(Request("totalpage"))
                    Url &= "&orddettaglio=" & HttpUtility.UrlEncode(Request("orddettaglio"))
                    Url &= "&ordverso=" & HttpUtility.UrlEncode(Request("ordverso"))
                    Url &= "&findnumeroddt=" & HttpUtility.UrlEncode(Request("findnumeroddt"))
                    Url &= "&findcausale=" & HttpUtility.UrlEncode(Request("findcausale"))
                    Url &= "&findintestatario=" & HttpUtility.UrlEncode(Request("findintestatario"))
                    Url &= "&findclientefatturazione=" & HttpUtility.UrlEncode(Request("findclientefatturazione"))
                    Url &= "&finddatacreazioneinizio=" & HttpUtility.UrlEncode(Request("finddatacreazioneinizio"))
                    Url &= "&finddatacreazionefine=" & HttpUtility.UrlEncode(Request("finddatacreazionefine"))
                    Url &= "&finddataconsegnainizio=" & HttpUtility.UrlEncode(Request("finddataconsegnainizio"))
                    Url &= "&finddataconsegnafine=" & HttpUtility.UrlEncode(Request("finddataconsegnafine"))
                    Url &= "&findinviomail=" & HttpUtility.UrlEncode(Request("findinviomail"))
                    Url &= "&findstatopagamento=" & HttpUtility.UrlEncode(Request("findstatopagamento"))
                    Url &= "&findesitopagamento=" & HttpUtility.UrlEncode(Request("findesitopagamento"))

                ' Orders carry only their key and tab, with no paging or filters.
                Case TelnoVan.TelnoVan.TipoRigaDocumento.ORDINE

                    Url &= "&chiaveordine=" & HttpUtility.UrlEncode(Request("chiaveordine"))
                    Url &= "&tab=" & HttpUtility.UrlEncode(Request("tab"))

                Case TelnoVan.TelnoVan.TipoRigaDocumento.PRODUZIONE

                    Url &= "&chiaveallestimento=" & HttpUtility.UrlEncode(Request("chiaveallestimento"))
                ' Production carries only its key. Movements carry their key and the warehouse and
                ' product searches.
                Case TelnoVan.TelnoVan.TipoRigaDocumento.MOVIMENTO


                    Url &= "&chiavemovimento=" & HttpUtility.UrlEncode(Request("chiavemovimento"))
                    Url &= "&cercamagazzino=" & HttpUtility.UrlEncode(Request("cercamagazzino"))
                    Url &= "&cercaprodotto=" & HttpUtility.UrlEncode(Request("cercaprodotto"))

            End Select

        Catch ex As Exception
            ' On error the URL keeps whatever was appended before the failure, and the caller
            ' still uses it.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#End Region

#End Region

End Class
