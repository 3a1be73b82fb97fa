' Builds the server-side markup for a production scheduling view: a header panel with a
' production-line picker, a delivery date range and a text filter; two column panels whose
' per-order HTML templates are cloned by client script; and a body wrapper around a table the
' caller builds. All four methods read shared state of the control (Language, ListaFunzioni,
' ImpiantoSel, ListaLineeProd, CercaDataOrdDa/A, FiltroDaProg, CoeffDispUtente). The column and
' body methods return an almost empty panel when no plant code is selected. The template elements
' are added straight to Me.Controls with static IDs, not to the returned panels. On any exception
' each method logs it and returns Nothing, so callers must accept Nothing.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan.Extensions

Partial Public Class SchedulazioneProduzione
    Inherits System.Web.UI.UserControl

    'Mappa contenente le informazioni di login

    'Utility

    'Linguaggi

    'Dizionario contenente tutte le funzioni gestite. Contiene lo stato (true false) nel caso debba essere gestita la visibilità

#Region "Stampe"

    'Stampa l'elenco delle linee prod
    Private Function StampaTabella_HeaderDaProd(ByRef DBData As Odbc.OdbcConnection) As WebControls.WebControl
        ' Every step sits in one Try, so a failure anywhere, including Boolean.Parse on a flag
        ' value that is not "True" or "False", drops the whole header and yields Nothing.
        Try
            Dim ContHeaderDaProd As New Panel
            ContHeaderDaProd.CssClass = "ProdContHeaderDaProg"
            ContHeaderDaProd.ID = "ProdContHeaderDaProg"

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Titolo
            Dim ContTitolo As New Panel
            ContTitolo.CssClass = "TestoProdContHeaderDaProg"
            ContTitolo.Controls.Add(New Literal With {
                                    .Text = If(Language.ContainsKey("daprogrammare"), Language.Item("daprogrammare"), "daprogrammare")}) 'DA PROGRAMMARE

            'Icona comprimi/espandi i DaProg
            Dim ContSidebarToggle As New Panel With {
                .CssClass = "IconDivSmall SidebarOpen"}
            ' classList.toggle returns true when it adds NoDaProg, which hides the column, so its
            ' negation is stored as DaProgVisibile. Example: the first click adds the class,
            ' toggle returns true, and DaProgVisibile becomes false.
            ContSidebarToggle.Attributes.Item("onclick") =
                "$('" & ClientID & "_ContSched').infoSched.DaProgVisibile = !$('" & ClientID & "_ContSched').classList.toggle('NoDaProg')"

            ContTitolo.Controls.Add(ContSidebarToggle)
            ContHeaderDaProd.Controls.Add(ContTitolo)


            ' The table has three rows (production lines, delivery range, text filter) and two
            ' cells per row, except the filter row, which spans both.
            Dim Tabella As New Table
            Tabella.Width = Unit.Percentage(100)

            Dim Riga As TableRow
            Dim Cella As TableCell

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Prima riga - Linee di produzione

            'Titolo
            Riga = New TableRow
            Cella = New TableCell
            Cella.Text = If(Language.ContainsKey("lineeprod"), Language.Item("lineeprod"), "lineeprod") 'LINEA PROD
            Riga.Cells.Add(Cella)

            'Campo
            Cella = New TableCell

            'Raccolgo la lista delle linee di produzione
            Dim RicercaLinee As New PopUpRicerca.PopupRicerca(
                Login, "RicercaLineeProd", "an_prz_linee",
                Request.Item("container2"), Login.DBAziendaString,
                Application, Request("container3"), False, Nothing)
            ' Multiple selection lets ListaLineeProd hold several codes; with
            ' AutocompleteIfSingleEntry set, a single matching line is filled in by itself.
            RicercaLinee.AutocompleteIfSingleEntry = True
            RicercaLinee.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
            RicercaLinee.Width = Unit.Pixel(230)
            ' The line filter is restricted unless LINEEAUTORIZZATETUTTE is present and parses as
            ' True.
            If Not ListaFunzioni.ContainsKey("LINEEAUTORIZZATETUTTE") OrElse Not Boolean.Parse(ListaFunzioni.Item("LINEEAUTORIZZATETUTTE")) Then
                ' Example, starting from an empty Filter with LINEEAUTORIZZATE = "L1,L2": the
                ' result is "(CODICE LIKE'%L1%' OR CODICE LIKE'%L2%')". Matching is by substring,
                ' so "L1" also matches "L10". A missing or blank list falls to the Else branch.
                If ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") AndAlso If(ListaFunzioni.Item("LINEEAUTORIZZATE"), "").Trim() <> "" Then
                    RicercaLinee.Filter &= "("
                    For Each lin In ListaFunzioni.Item("LINEEAUTORIZZATE").ToString().Split(",")
                        ' The bare "(" marks the first element, so " OR " is put only between
                        ' terms and never before the first one.
                        If RicercaLinee.Filter <> "(" Then
                            RicercaLinee.Filter &= " OR "
                        End If
                        ' Single quotes in each code are doubled so the code stays inside the SQL
                        ' string literal.
                        RicercaLinee.Filter &= "CODICE LIKE'%" & lin.Replace("'", "''") & "%'"
                    Next
                    RicercaLinee.Filter &= ")"
                Else
                    ' With no authorised lines, the filter only admits rows whose CODICE is empty.
                    RicercaLinee.Filter = "CODICE=''"
                End If

            End If
            ' Example: ListaCompletaLineeProd = {"A", "O'B"} adds " CODICE IN ('A','O''B')",
            ' joined with " AND " to any authorisation filter already built. Nothing entries
            ' become ''.
            If ListaCompletaLineeProd IsNot Nothing AndAlso ListaCompletaLineeProd.Count > 0 Then
                If RicercaLinee.Filter.IsNotEmpty Then
                    RicercaLinee.Filter &= " AND "
                End If
                RicercaLinee.Filter &= " CODICE IN ('" & String.Join("','", ListaCompletaLineeProd.Select(Function(c) If(c, "").Replace("'", "''"))) & "')"
            End If
            ' The picker stays disabled until a plant is selected, since lines are chosen within a
            ' plant.
            RicercaLinee.Enable = ImpiantoSel.Codice.IsNotEmpty
            ' Preselects the current lines as a comma-separated list, the same separator used when
            ' splitting LINEEAUTORIZZATE.
            RicercaLinee.Value = String.Join(",", ListaLineeProd)
            Cella.Controls.Add(RicercaLinee)

            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Seconda riga - Intervallo ordini

            'Titolo
            Riga = New TableRow
            Cella = New TableCell
            Cella.Controls.Add(New Literal With {
                               .Text = If(Language.ContainsKey("consegna"), Language.Item("consegna"), "consegna") & "&nbsp;"}) 'CONSEGNA
            Riga.Cells.Add(Cella)

            'Campo
            Cella = New TableCell
            Cella.Controls.Add(New Literal With {
                               .Text = If(Language.ContainsKey("da"), Language.Item("da"), "da") & "&nbsp;"}) 'DA
            ' Both date pickers share the container ID ClientID_Container5. Each one is
            ' initialised only when its bound date is valid; otherwise it keeps its own default.
            Dim sdi As New SelezionaData.SelezionaData(Login, "SelDataSchedInizioOrd", ClientID & "_Container5", False)
            sdi.CssClass = "SelezionaDataInLine TextBottomAlign"
            If CercaDataOrdDa.IsValidDate Then
                sdi.Parse(CercaDataOrdDa.ToIntStr)
            End If
            Cella.Controls.Add(sdi)
            Cella.Controls.Add(New Literal With {
                               .Text = "&nbsp;&nbsp;" & If(Language.ContainsKey("a"), Language.Item("a"), "a") & "&nbsp;&nbsp;"}) 'A
            Dim sdf As New SelezionaData.SelezionaData(Login, "SelDataSchedFineOrd", ClientID & "_Container5", False)
            sdf.CssClass = "SelezionaDataInLine TextBottomAlign"
            If CercaDataOrdA.IsValidDate Then
                sdf.Parse(CercaDataOrdA.ToIntStr)
            End If
            Cella.Controls.Add(sdf)
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Terza riga - Filtro Testo

            'Titolo
            Riga = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 2

            'Campo
            Dim TextFiltro As New TextBox
            TextFiltro.ID = "TextFiltro"
            TextFiltro.Attributes.Add("placeholder", If(Language.ContainsKey("filtraordeprod"), Language.Item("filtraordeprod"), "filtraordeprod")) 'Filtra ordini...
            TextFiltro.CssClass = "InputWhite TextFiltro"
            ' Restores the last filter text so it survives the rebuild of the header.
            TextFiltro.Text = FiltroDaProg
            ' The client function ProdFiltraDaProg runs on every input event with the box's
            ' current text.
            TextFiltro.Attributes.Item("oninput") = "ProdFiltraDaProg(this.value);"
            Cella.Controls.Add(TextFiltro)

            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            ContHeaderDaProd.Controls.Add(Tabella)

            Return ContHeaderDaProd
        Catch ex As Exception
            ' The error is logged with the current user, and Nothing is returned in place of the
            ' header.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try


    End Function

    'Stampa la colonna di destra delle linee prod
    Private Function StampaTabella_ColonnaDaProg() As WebControls.WebControl
        Try

            ' Static and CSS-class names are the hooks client script and styles use to find this
            ' scroll container.
            Dim ContainerMain As New Panel With {
                    .CssClass = "ProdScrollContDaProg",
                    .ID = "ProdScrollContDaProg"}

            'Se non ho selezionato alcun impianto
            If ImpiantoSel.Codice.IsEmpty Then
                'Lascio il contenitore senza nient'altro dentro
                Return ContainerMain
            End If


            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Template
            Dim ContRilasciatoMain As New Panel

            ' The HTML template element is not rendered by the browser. Its content is a pattern
            ' that client script clones for each order, which then gets the dt-ord, dt-key and
            ' dt-attr attributes the handlers below read.
            Dim TemplateInfoProg As New System.Web.UI.HtmlControls.HtmlGenericControl("template")
            TemplateInfoProg.ID = "TemplateInfoDaProg"
            ' A static client ID keeps the rendered ID exactly "TemplateInfoDaProg", without the
            ' naming-container prefix, so script can look it up by that name.
            TemplateInfoProg.ClientIDMode = ClientIDMode.Static
            Dim ContInfo As New Panel
            ContInfo.CssClass = "ProdContInfo"
            ''''''''''''''''''''''''''''''''''''
            'Info
            Dim Tabella As New Table
            Dim Riga As TableRow
            Dim Cella As TableCell

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Prima riga
            Tabella.CssClass = "WhiteTable"
            Riga = New TableRow
            Cella = New TableCell


            'Icona ordine
            Dim icona As New Label With {
                .CssClass = "ProdIconaOrd"}

            ' The app value is URL-escaped and Nothing becomes "". The chiaveordine fragment
            ' closes the JavaScript string and appends this.getAttribute('dt-ord'), so the order
            ' key is read from the clicked clone when the event fires. The string is passed
            ' through GeneraUrl before use.
            Dim MyHref As String = "app=" & Uri.EscapeDataString(If(Request.Item("app"), ""))
            MyHref &= "&page=2"
            MyHref &= "&azione=mancantiordine"
            MyHref &= "&chiaveordine=' + this.getAttribute('dt-ord') + '"
            GeneraUrl(MyHref, True, False)
            ' A double click posts the request through AjaxExecute into the container named by the
            ' container2 request value. That value is JavaScript-string-encoded because it sits
            ' inside a single-quoted literal.
            icona.Attributes.Add("ondblclick", "AjaxExecute('" & MyHref & "', '" & HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "', 'POST');")

            Cella.Controls.Add(icona)
            Cella.Width = Unit.Pixel(18)
            Riga.Cells.Add(Cella)

            'Numero ordine
            Cella = New TableCell
            Cella.ToolTip = If(Language.ContainsKey("ordprz"), Language.Item("ordprz"), "ordprz") & " " 'ORD. PRZ.
            Cella.CssClass = "LinkCell ContOrd"
            Cella.Style.Item("width") = "8ch"
            Dim MyHref2 As String = "app=" & Uri.EscapeDataString(If(Request.Item("app"), ""))
            MyHref2 &= "&page=6"
            MyHref2 &= "&chiaveordine=' + this.getAttribute('dt-key') + '"
            MyHref2 &= "&tab=dettagli"
            GeneraUrl(MyHref2, False, False)
            ' A double click on the order number opens page 6 on the dettagli tab in view mode,
            ' using the clone's dt-key rather than dt-ord.
            Cella.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & MyHref2 & "&modalitascheda=visualizza", ""))

            Riga.Cells.Add(Cella)

            'Quantità
            Cella = New TableCell
            Cella.Controls.Add(New Label With {
                    .Text = If(Language.ContainsKey("qta"), Language.Item("qta"), "qta") & ": "}) 'QTA (quantità)
            Dim Qta As New TextBox With {
                .CssClass = "InputWhiteRight InputQta"}
            ' CheckTextBoxValue runs on each key release with mode 'decimal'.
            Qta.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            Qta.Style.Item("width") = "7ch"
            Cella.Controls.Add(Qta)
            Cella.Controls.Add(New Label With {
                    .Text = " / "})
            ' Left empty on the server; the QtaOrd class is how the clone's order quantity
            ' container is found after the " / " separator.
            Dim QtaDiv As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
            QtaDiv.Attributes.Item("class") = "QtaOrd"
            Cella.Controls.Add(QtaDiv)


            Riga.Cells.Add(Cella)

            'Coeff. dispon.
            Cella = New TableCell
            Dim IconaClass As String = "ButtonUserSilhouette"
            Dim Descrizione As String = "numpersone"
            ' Efficienza swaps in the percentage icon and the "efficienza" tooltip key. Any other
            ' mode keeps the person icon and "numpersone".
            If CoeffDispUtente = CoeffUtente.Efficienza Then
                IconaClass = "ButtonPercentage"
                Descrizione = "efficienza"
            End If
            Dim CoeffDispIcona As New Panel With {
                .CssClass = "ProdIcona " & IconaClass,
                .ToolTip = If(Language.ContainsKey(Descrizione), Language.Item(Descrizione), Descrizione)} 'NUM. PERS.


            Qta = New TextBox With {
                .CssClass = "InputWhiteRight InputCoef"}
            Qta.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            Qta.Style.Item("width") = "4ch"
            ' Example: a plant with NumeroOperai = 3 gives "3.0". Any mode other than NumOperai
            ' starts at "100".
            If CoeffDispUtente = CoeffUtente.NumOperai Then
                Qta.Text = ImpiantoSel.NumeroOperai.ToString("0.0")
            Else
                Qta.Text = "100"
            End If

            ' In efficiency mode the box comes before the icon, reading "100 %"; otherwise the
            ' icon comes first, like a "persons: n" label.
            If CoeffDispUtente = CoeffUtente.Efficienza Then
                Cella.Controls.Add(Qta)
                Cella.Controls.Add(CoeffDispIcona)
            Else
                Cella.Controls.Add(CoeffDispIcona)
                Cella.Controls.Add(Qta)
            End If


            Riga.Cells.Add(Cella)

            'Data prevista fine ordine
            Cella = New TableCell
            ' The expected end date cell is left empty here; ContDtOrd is its hook class.
            Cella.CssClass = "ContDtOrd"
            Cella.Style.Item("width") = "6ch"
            Riga.Cells.Add(Cella)


            Tabella.Rows.Add(Riga)

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Seconda riga
            Riga = New TableRow
            Cella = New TableCell
            Cella.CssClass = "textTruncate ContProd"
            ' Spanning four columns keeps the icons cell under the end date cell of the first row.
            Cella.ColumnSpan = 4
            Riga.Cells.Add(Cella)

            'Icone
            Cella = New TableCell
            Cella.HorizontalAlign = HorizontalAlign.Center


            'Icona aggiunta prod
            Cella.Controls.Add(New Panel With {
                    .CssClass = "ProdIcona ButtonAdd"})


            'Icona info attrezz
            Dim IconaInfoAttr As New Panel With {
                    .CssClass = "ProdIcona InfoAttr"}
            'azione js per visualizzare la pagina degli attrezzaggi con opportuno filtro
            MyHref = "app=GestioneAttrezzature&page=3&codiceprodotto=' + this.getAttribute('dt-attr') + '"
            ' The attrezzature link carries the clone's dt-attr value as codiceprodotto and opens
            ' on double click in a new tab via CreaScriptCambioTab.
            GeneraUrl(MyHref, False, False)
            IconaInfoAttr.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & MyHref, ""))
            Cella.Controls.Add(IconaInfoAttr)

            'Aggiungo le icone
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            ContInfo.Controls.Add(Tabella)
            ContRilasciatoMain.Controls.Add(ContInfo)
            ' A control has one parent in ASP.NET, so this Add moves ContInfo out of
            ' ContRilasciatoMain into the template, and ContRilasciatoMain is returned empty.
            TemplateInfoProg.Controls.Add(ContInfo)
            ' The template goes into the user control itself rather than into ContainerMain, so it
            ' is rendered wherever this control renders.
            Me.Controls.Add(TemplateInfoProg)

            ContainerMain.Controls.Add(ContRilasciatoMain)

            Return ContainerMain

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    'Stampa la colonna di sinistra delle linee prod
    Private Function StampaTabella_ColonnaSX() As WebControls.WebControl
        Try

            ' Builds the same kind of panel for the other column, with two templates:
            ' TemplateInfoProg for scheduled orders and TemplateInfoRil for released ones.
            Dim ContainerMain As New Panel With {
                    .CssClass = "ProdScrollContSX",
                    .ID = "ProdScrollContSX"}

            'Se non ho selezionato alcun impianto
            If ImpiantoSel.Codice.IsEmpty Then
                'Lascio il contenitore senza nient'altro dentro
                Return ContainerMain
            End If


            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Template
            Dim TemplateInfoProg As New System.Web.UI.HtmlControls.HtmlGenericControl("template")
            TemplateInfoProg.ID = "TemplateInfoProg"
            TemplateInfoProg.ClientIDMode = ClientIDMode.Static
            Dim ContInfo As New Panel
            ContInfo.CssClass = "ProdContInfo"
            ''''''''''''''''''''''''''''''''''''
            'Info
            Dim Tabella As New Table
            Dim Riga As TableRow
            Dim Cella As TableCell
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Prima riga
            Tabella.CssClass = "WhiteTable"
            Riga = New TableRow
            Cella = New TableCell


            'Icona ordine
            Dim icona As New Label With {
                .CssClass = "ProdIconaOrd"}

            Dim MyHref As String = "app=" & Uri.EscapeDataString(If(Request.Item("app"), ""))
            MyHref &= "&page=2"
            MyHref &= "&azione=mancantiordine"
            MyHref &= "&chiaveordine=' + this.getAttribute('dt-ord') + '"
            GeneraUrl(MyHref, True, False)
            icona.Attributes.Add("ondblclick", "AjaxExecute('" & MyHref & "', '" & HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "', 'POST');")

            Cella.Controls.Add(icona)
            Cella.Width = Unit.Pixel(18)
            Riga.Cells.Add(Cella)

            'Numero ordine
            Cella = New TableCell
            Cella.ToolTip = If(Language.ContainsKey("ordprz"), Language.Item("ordprz"), "ordprz") & " " 'ORD. PRZ.
            Cella.CssClass = "LinkCell ContOrd"
            Dim MyHref2 As String = "app=" & Uri.EscapeDataString(If(Request.Item("app"), ""))
            MyHref2 &= "&page=6"
            MyHref2 &= "&chiaveordine=' + this.getAttribute('dt-key') + '"
            MyHref2 &= "&tab=dettagli"
            GeneraUrl(MyHref2, False, False)
            Cella.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & MyHref2 & "&modalitascheda=visualizza", ""))
            Cella.Style.Item("width") = "8ch"
            Riga.Cells.Add(Cella)

            'Quantità
            Cella = New TableCell
            Cella.Controls.Add(New Label With {
                    .Text = If(Language.ContainsKey("qta"), Language.Item("qta"), "qta") & ": "}) 'QTA (quantità)
            Dim Qta As New TextBox With {
                .CssClass = "InputWhiteRight InputQta"}
            Qta.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            Qta.Style.Item("width") = "7ch"
            Cella.Controls.Add(Qta)
            Cella.Controls.Add(New Label With {
                    .Text = " / "})
            Dim QtaDiv As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
            QtaDiv.Attributes.Item("class") = "QtaOrd"
            Cella.Controls.Add(QtaDiv)


            Riga.Cells.Add(Cella)

            'Coeff. dispon.
            Cella = New TableCell
            Dim IconaClass As String = "ButtonUserSilhouette"
            Dim Descrizione As String = "numpersone"
            If CoeffDispUtente = CoeffUtente.Efficienza Then
                IconaClass = "ButtonPercentage"
                Descrizione = "efficienza"
            End If
            Dim CoeffDispIcona As New Panel With {
                .CssClass = "ProdIcona " & IconaClass,
                .ToolTip = If(Language.ContainsKey(Descrizione), Language.Item(Descrizione), Descrizione)} 'NUM. PERS.


            Qta = New TextBox With {
                .CssClass = "InputWhiteRight InputCoef"}
            Qta.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            Qta.Style.Item("width") = "4ch"
            ' Unlike the DaProg template, the coefficient box gets no initial value here, only the
            ' icon order that depends on the mode.
            If CoeffDispUtente = CoeffUtente.Efficienza Then
                Cella.Controls.Add(Qta)
                Cella.Controls.Add(CoeffDispIcona)
            Else
                Cella.Controls.Add(CoeffDispIcona)
                Cella.Controls.Add(Qta)
            End If

            Riga.Cells.Add(Cella)

            'Data prevista fine ordine
            Cella = New TableCell
            Cella.CssClass = "ContDtOrd"
            Cella.HorizontalAlign = HorizontalAlign.Center
            Cella.Style.Item("width") = "6ch"
            Riga.Cells.Add(Cella)


            Tabella.Rows.Add(Riga)

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Seconda riga
            Riga = New TableRow
            Cella = New TableCell
            Cella.CssClass = "textTruncate ContProd"
            Cella.ColumnSpan = 4
            Riga.Cells.Add(Cella)

            'Icone
            Cella = New TableCell
            Cella.HorizontalAlign = HorizontalAlign.Center


            'Icona eliminazione linea di produzione
            Cella.Controls.Add(New Panel With {
                    .CssClass = "ProdIcona ButtonDelete"})


            'Icona movimentazione
            Dim IconaMovimentazione As New Panel With {
                                .CssClass = "ProdIcona Icona CartelloAttenzione",
                                .ToolTip = If(Language.ContainsKey("listaprelcollegata"), Language.Item("listaprelcollegata"), "listaprelcollegata")}
            MyHref = "app=" & Uri.EscapeDataString(If(Request.Item("app"), ""))
            MyHref &= "&page=2"
            MyHref &= "&azione=listemovimentazione"
            MyHref &= "&chiaveordine=' + this.getAttribute('dt-key') + '"
            GeneraUrl(MyHref, True, False)
            ' A single click, not a double click, posts the movement-list request for the clone's
            ' dt-key into container2.
            IconaMovimentazione.Attributes.Add("onclick", "AjaxExecute('" & MyHref & "', '" & HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "', 'POST');")
            Cella.Controls.Add(IconaMovimentazione)

            'Icona info attrezz
            Dim IconaInfoAttr As New Panel With {
                    .CssClass = "ProdIcona InfoAttr"}
            'azione js per visualizzare la pagina degli attrezzaggi con opportuno filtro
            MyHref = "app=GestioneAttrezzature&page=3&codiceprodotto=' + this.getAttribute('dt-attr') + '"
            GeneraUrl(MyHref, False, False)
            IconaInfoAttr.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & MyHref, ""))
            Cella.Controls.Add(IconaInfoAttr)


            'Aggiungo le icone
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            ContInfo.Controls.Add(Tabella)
            ContainerMain.Controls.Add(ContInfo)
            ' Because a control has one parent, ContInfo moves from ContainerMain into the
            ' template here.
            TemplateInfoProg.Controls.Add(ContInfo)
            Me.Controls.Add(TemplateInfoProg)


            ''''''''''''''''''''''''''''''''''''
            'Rilasciato
            Dim TemplateInfoRil As New System.Web.UI.HtmlControls.HtmlGenericControl("template")
            TemplateInfoRil.ID = "TemplateInfoRil"
            TemplateInfoRil.ClientIDMode = ClientIDMode.Static

            ' The released-order template is a fresh ContInfo with the same layout of five
            ' first-row cells and a four-column second row.
            ContInfo = New Panel
            ContInfo.CssClass = "ProdContInfo"

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Prima riga
            Tabella = New Table
            Tabella.CssClass = "WhiteTable"
            Riga = New TableRow
            Cella = New TableCell


            'Icona ordine
            icona = New Label With {
                .CssClass = "ProdIconaOrd"}

            MyHref = "app=" & Uri.EscapeDataString(If(Request.Item("app"), ""))
            MyHref &= "&page=2"
            MyHref &= "&azione=mancantiordine"
            MyHref &= "&chiaveordine=' + this.getAttribute('dt-ord') + '"
            GeneraUrl(MyHref, True, False)
            icona.Attributes.Add("ondblclick", "AjaxExecute('" & MyHref & "', '" & HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "', 'POST');")

            Cella.Controls.Add(icona)
            Cella.Width = Unit.Pixel(18)
            Riga.Cells.Add(Cella)

            'Numero ordine
            Cella = New TableCell
            Cella.ToolTip = If(Language.ContainsKey("ordprz"), Language.Item("ordprz"), "ordprz") & " " 'ORD. PRZ.
            Cella.CssClass = "LinkCell ContOrd"
            MyHref2 = "app=" & Uri.EscapeDataString(If(Request.Item("app"), ""))
            MyHref2 &= "&page=6"
            MyHref2 &= "&chiaveordine=' + this.getAttribute('dt-key') + '"
            MyHref2 &= "&tab=dettagli"
            GeneraUrl(MyHref2, False, False)
            Cella.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & MyHref2 & "&modalitascheda=visualizza", ""))

            Cella.Style.Item("width") = "8ch"
            Riga.Cells.Add(Cella)

            'Quantità
            Cella = New TableCell
            Cella.Controls.Add(New Label With {
                    .Text = If(Language.ContainsKey("qta"), Language.Item("qta"), "qta") & ": "}) 'QTA (quantità)
            ' Released orders show their quantity read-only in a QtaOrd div, without an input box.
            Dim QtaDiv2 As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
            QtaDiv2.Attributes.Item("class") = "QtaOrd"
            QtaDiv2.Style.Item("width") = "7ch"
            Cella.Controls.Add(QtaDiv2)

            Riga.Cells.Add(Cella)

            'Coeff. dispon.
            Cella = New TableCell
            ' The coefficient cell is kept empty so the columns stay aligned with the scheduled
            ' template.
            Riga.Cells.Add(Cella)

            'Data prevista fine ordine
            Cella = New TableCell
            Cella.CssClass = "ContDtOrd"
            Cella.Style.Item("width") = "6ch"
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Seconda riga
            Riga = New TableRow
            Cella = New TableCell
            Cella.CssClass = "textTruncate ContProd"
            Cella.ColumnSpan = 4
            Riga.Cells.Add(Cella)

            'Icone
            Cella = New TableCell
            ' The icons cell is empty, so released orders offer no add, delete or info icons.
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            ContInfo.Controls.Add(Tabella)
            ContainerMain.Controls.Add(ContInfo)
            ' This Add also moves the second ContInfo out of ContainerMain into TemplateInfoRil.
            TemplateInfoRil.Controls.Add(ContInfo)
            Me.Controls.Add(TemplateInfoRil)


            Return ContainerMain

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    'Stampa il corpo della tabella
    Private Function StampaTabella_Body(ByVal TabellaBG As Table) As WebControls.WebControl
        ' Wraps a table the caller already built; this method only adds the containers around it.
        Try

            Dim BodyMain As New Panel With {
                .CssClass = "ProdScrollContMain",
                .ID = "ProdScrollContMain"}

            'Se non ho selezionato alcun impianto, ritorno un errore
            If ImpiantoSel.Codice.IsEmpty Then
                ' With no plant selected, the body shows a localized error label in place of the
                ' table.
                BodyMain.Controls.Add(New Label With {
                                      .CssClass = "RedCell ProdTestoEr",
                                      .Text = If(Language.ContainsKey("at_selezionaimpianto"), Language.Item("at_selezionaimpianto"), "at_selezionaimpianto")}) 'DATO UN ERRORE
                Return BodyMain
            End If

            Dim Tabella As New Panel With {
                                .CssClass = "ProdIntermedioMain"
                            }
            ' TabellaBG becomes a child of the intermediate panel, which lies between the scroll
            ' container and the table.
            Tabella.Controls.Add(TabellaBG)
            BodyMain.Controls.Add(Tabella)

            Return BodyMain

        Catch ex As Exception
            ' As in the other methods, the error is logged and Nothing is returned in place of the
            ' body.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

End Class
