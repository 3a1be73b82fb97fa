' Renders a paging footer and a modal window for linking a product to a mold, press, compound and
' supplier, and checks a submitted link before it is used. Each button builds a query string on
' the server and posts it through AjaxExecute into a container named by the incoming request.
' GeneraUrl appends the current containers, search filters, page position and sort values to every
' such URL, so the next request can rebuild the same view. ControllaDatiInseriti returns message
' keys whose "at_" or "er_" prefix GeneraWindowInformazioni later turns into a warning or error
' window.
Imports System.IO
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PWKernel.FunzioniGenerali
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniPresetting
Imports PWKernel.FunzioniGestioneTurni
Imports PWKernel.AssegnaParametriMacchine
Imports TelnoVan
Imports TelnoVan.Extensions
Imports WebWindow
Imports System.Data.Odbc
Imports System.Web
Imports PopUpRicerca
Imports ControlliGrafici
Imports SelezionaData
Imports PWKernel.FunzioniOrdiniProduzione.OrdineProduzione

Partial Public Class AssegnaParametriMacchine
    Inherits System.Web.UI.UserControl

#Region "Grafica"


    ''' <summary>
    ''' Builds a one-row, one-cell table holding a backward arrow, a "page N of M" editor, a go
    ''' button and a forward arrow. Each button posts back with its own azione value (pagebackward,
    ''' pagego, pageforward) into the container named by the container1 parameter. Returns Nothing
    ''' if building fails; the error is logged.
    ''' </summary>
    Private Function StampaTabella_Paginazione() As Table

        Try
            Dim Tabella As New Table
            Tabella.CssClass = "FooterTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 0
            Dim NewRow As New TableRow
            Dim NewCell As New TableCell

            NewRow.CssClass = "Pager"
            NewCell.HorizontalAlign = HorizontalAlign.Center
            Dim Button As HtmlControls.HtmlInputButton
            Dim Lbl As Label

            Button = New HtmlControls.HtmlInputButton
            Button.ID = "PageBackward"
            Button.Attributes.Add("Class", "LeftArrow")
            ' Every caption falls back to its lookup key when the language dictionary has no
            ' entry.
            If Language.ContainsKey("backward") Then
                Button.Attributes.Add("Title", Language("backward"))
            Else
                Button.Attributes.Add("Title", "backward")
            End If
            Dim Url As String
            ' The URL is later embedded inside a single-quoted JavaScript string, so every server
            ' value is URL-encoded through ValoreUrl.
            Url = "app=" & ValoreUrl(Request("app"))
            Url &= "&page=" & ValoreUrl(Request("page"))
            Url &= "&azione=pagebackward"
            ' Appends containers, search filters, paging and sort state, so the backward request
            ' knows the current page and total.
            Me.GeneraUrl(Url, True, True, True, True)
            ' container1 is JavaScript-string-encoded because it sits between single quotes in the
            ' onclick script.
            Button.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');")
            NewCell.Controls.Add(Button)

            Lbl = New Label
            Lbl.CssClass = "Label"
            If Language.ContainsKey("page") Then
                Lbl.Text = Language("page")
            Else
                Lbl.Text = "page"
            End If
            NewCell.Controls.Add(Lbl)

            Dim TextPage As New TextBox
            TextPage.CssClass = "InputPage"
            TextPage.ID = "InputPage"
            ' Five characters allow page numbers up to 99999; PageGo checks the typed value again
            ' on the server.
            TextPage.MaxLength = 5
            TextPage.Attributes.Add("Size", "5")

            TextPage.Text = ActualPage.ToString()

            NewCell.Controls.Add(TextPage)

            Lbl = New Label
            Lbl.CssClass = "Label"
            If Language.ContainsKey("of") Then
                Lbl.Text = Language("of")
            Else
                Lbl.Text = "of"
            End If
            ' For example, with TotalPage 7 the label reads "of 7".
            Lbl.Text += " " & TotalPage.ToString()
            NewCell.Controls.Add(Lbl)

            Button = New HtmlControls.HtmlInputButton
            Button.Attributes.Add("Class", "ButtonGo")
            Url = "app=" & ValoreUrl(Request("app"))
            Url &= "&page=" & ValoreUrl(Request("page"))
            Url &= "&azione=pagego"
            Me.GeneraUrl(Url, True, True, True, True)
            ' The quote-plus sequence closes the server-built JavaScript literal, inserts the
            ' browser's current value of the InputPage box (rendered with this control's ClientID
            ' prefix), and reopens the literal. The typed page is therefore read when clicking,
            ' not when rendering.
            Url &= "&inputpage='+ encodeURIComponent(" + Me.ClientID + "_InputPage.value) + '"
            Button.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');")

            If Language.ContainsKey("go") Then
                Button.Value = Language("go")
            Else
                Button.Value = "go"
            End If
            NewCell.Controls.Add(Button)


            Button = New HtmlControls.HtmlInputButton
            Button.ID = "PageForward"
            Button.Attributes.Add("Class", "RightArrow")
            If Language.ContainsKey("forward") Then
                Button.Attributes.Add("Title", Language("forward"))
            Else
                Button.Attributes.Add("Title", "forward")
            End If
            Url = "app=" & ValoreUrl(Request("app"))
            Url &= "&page=" & ValoreUrl(Request("page"))
            Url &= "&azione=pageforward"
            Me.GeneraUrl(Url, True, True, True, True)
            ' Unlike the other two buttons, no method argument is passed to AjaxExecute here.
            Button.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "')")
            NewCell.Controls.Add(Button)

            NewRow.Cells.Add(NewCell)
            Tabella.Rows.Add(NewRow)

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
#End Region

#Region "Funzioni"
    ''' <summary>
    ''' Moves one page back and never goes below 1. From page 3 the result is 2; from page 1 or from
    ''' 0 the result is 1.
    ''' </summary>
    Private Sub PageBackward()
        If ActualPage > 1 Then
            ActualPage -= 1
        Else
            ActualPage = 1
        End If
    End Sub

    ''' <summary>
    ''' Moves one page forward while inside 1..TotalPage-1. Otherwise it jumps to TotalPage, so from
    ''' page 7 of 7 it stays 7 and from page 0 it also goes to 7.
    ''' </summary>
    Private Sub PageForward()
        If ActualPage >= 1 AndAlso ActualPage < TotalPage Then
            ActualPage += 1
        Else
            ActualPage = TotalPage
        End If
    End Sub

    ''' <summary>
    ''' Reads the typed page from inputpage. Empty or non-numeric input becomes 0 and is then
    ''' clamped into 1..TotalPage.
    ''' </summary>
    Private Sub PageGo()
        ' ValidateString with NumericInt is checked for blank before Long.Parse, so the parse only
        ' runs on text that passed the numeric filter.
        If Utility.ValidateString(Request("inputpage"), Utility.MatchType.NumericInt).Trim() = "" Then
            ActualPage = 0
        Else
            ActualPage = Long.Parse(Utility.ValidateString(Request("inputpage"), Utility.MatchType.NumericInt))
        End If

        ' The clamps form an If/ElseIf chain. With TotalPage 7, input 12 gives 7 and input ""
        ' gives 1. With TotalPage 0, input 5 is lowered to 0 and the lower clamp is then skipped,
        ' so the result stays 0.
        If ActualPage > TotalPage Then
            ActualPage = TotalPage
        ElseIf ActualPage < 1 Then
            ActualPage = 1
        End If
    End Sub

    ''' <summary>
    ''' Extends Url in place (ByRef) with the state that must survive the next request. Each flag
    ''' switches on one group: the three container IDs, the search filters, the paging counters, and
    ''' the sort fields. origine and modalitascheda are always appended. An exception is logged and
    ''' leaves Url with whatever was appended before the failure.
    ''' </summary>
    Private Sub GeneraUrl(ByRef Url As String, Container As Boolean, Cerca As Boolean, Paginazione As Boolean, Ordinamento As Boolean)
        Try
            If Container Then
                Url &= "&container1=" & ValoreUrl(Request("container1"))
                Url &= "&container2=" & ValoreUrl(Request("container2"))
                Url &= "&container3=" & ValoreUrl(Request("container3"))
            End If
            If Cerca Then
                ' Coming from the production-order screen, the order search values are passed on
                ' from the current request. Free-text values are filtered with
                ' Text_AttributeString and wrapped in a client-side encodeURIComponent call,
                ' because they are placed inside the JavaScript literal.
                If If(Request("provenienza"), "") = "ordineproduzione" Then

                    Url &= "&cercanumeroordine='+ encodeURIComponent('" & Utility.ValidateString(If(Request("cercanumeroordine"), ""), Utility.MatchType.Text_AttributeString) & "')+'"
                    Url &= "&cercalineaproduzione=" & ValoreUrl(Request("cercalineaproduzione"))
                    Url &= "&cercaanno=" & ValoreUrl(Request("cercaanno"))
                    Url &= "&cercaprodotto='+ encodeURIComponent('" & Utility.ValidateString(If(Request("cercaprodotto"), ""), Utility.MatchType.Text_AttributeString) & "')+'"
                    Url &= "&cercastatoordine='+ encodeURIComponent('" & Utility.ValidateString(If(Request("cercastatoordine"), ""), Utility.MatchType.Text_AttributeString) & "')+'"
                    Url &= "&modalitaricerca=" & ValoreUrl(Request("modalitaricerca"))
                Else
                    ' Otherwise the filters come from the hidden fields of this control's search
                    ' pop-ups, read in the browser when clicking. The exception is origine
                    ' GestioneProdotti, where the product filter is fixed by the request instead.
                    If If(Request("origine"), "").Trim() <> "GestioneProdotti" Then
                        Url &= "&cercaprodotto='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaProdotto_Hidden').value)+'"
                    Else
                        Url &= "&cercaprodotto=" & ValoreUrl(Request("cercaprodotto"))
                    End If

                    Url &= "&cercastampo='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaStampo_Hidden').value)+'"
                    Url &= "&cercapressa='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaPressa_Hidden').value)+'"
                    Url &= "&cercamescola='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaMescola_Hidden').value)+'"
                    Url &= "&cercafornitore='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaFornitore_Hidden').value)+'"
                End If
            End If
            If Paginazione Then
                ' ActualPage and TotalPage are numeric, so they are appended without encoding.
                Url &= "&actualpage=" & ActualPage
                Url &= "&totalpage=" & TotalPage
            End If
            If Ordinamento Then
                Url &= "&orddettaglio=" & ValoreUrl(Ord_Dettaglio)
                Url &= "&ordverso=" & ValoreUrl(Ord_Verso)
            End If
            Url &= "&origine=" & ValoreUrl(Request("origine"))
            Url &= "&modalitascheda=" & ValoreUrl(Request("modalitascheda"))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Turns Nothing into an empty string before URL-encoding, so missing request parameters become
    ''' empty values instead of failing.
    ''' </summary>
    Private Function ValoreUrl(ByVal Valore As String) As String
        Return HttpUtility.UrlEncode(If(Valore, ""))
    End Function

    ''' <summary>
    ''' Shows a 300x100 message window. The kind depends on the text: "at_" anywhere gives a
    ''' warning, otherwise "er_" gives an error, otherwise it is plain information. "at_" is tested
    ''' first, so text containing both is shown as a warning.
    ''' </summary>
    Private Sub GeneraWindowInformazioni(ByVal Informazioni As String)
        Try
            Dim tipo As String = "informazioni"
            ' IndexOf not equal to -1 means the marker occurs somewhere in the text, not only at
            ' its start.
            If Not If(Informazioni, "").ToString.IndexOf("at_") = -1 Then
                tipo = "attenzione"
            ElseIf Not If(Informazioni, "").ToString.IndexOf("er_") = -1 Then
                tipo = "errore"
            End If


            Dim toshow As Boolean = False

            ' Information messages appear only when the MESSAGGIOCONFERMA function setting parses
            ' as True. Warnings and errors are always shown. A setting that is not "True" or
            ' "False" makes Boolean.Parse throw, which is logged, and no window appears.
            If tipo = "informazioni" Then
                If ListaFunzioni.ContainsKey("MESSAGGIOCONFERMA") Then
                    If Boolean.Parse(ListaFunzioni("MESSAGGIOCONFERMA")) Then
                        toshow = True
                    End If
                End If
            Else
                toshow = True
            End If


            If toshow Then
                Dim Informativa As New InfoWindow(Login, "WindowInformazioni")
                Informativa.Width = 300
                Informativa.Height = 100
                If tipo = "informazioni" Then
                    Informativa.Icon = InfoWindow.IconType.Informazioni
                    If Language.ContainsKey("informazioni") Then
                        Informativa.Title = Language("informazioni")
                    Else
                        Informativa.Title = "informazioni"
                    End If
                ElseIf tipo = "attenzione" Then
                    Informativa.Icon = InfoWindow.IconType.Attenzione
                    If Language.ContainsKey("attenzione") Then
                        Informativa.Title = Language("attenzione")
                    Else
                        Informativa.Title = "attenzione"
                    End If
                ElseIf tipo = "errore" Then
                    Informativa.Icon = InfoWindow.IconType.Errore
                    If Language.ContainsKey("errore") Then
                        Informativa.Title = Language("errore")
                    Else
                        Informativa.Title = "errore"
                    End If
                End If

                ' The message is treated as a language key when the dictionary has it. Otherwise
                ' the raw text is shown, so an unknown key such as "er_generico" appears
                ' literally.
                If Language.ContainsKey(If(Informazioni, "")) Then
                    Informativa.Message += Language(If(Informazioni, ""))
                Else
                    Informativa.Message += Informazioni
                End If
                Me.Controls.Add(Informativa)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Checks in order that product, mold, press and compound were supplied; the first empty one
    ''' returns its warning key. It then counts rows in dt_stamppresmesc with the same five values
    ''' and returns "er_combinazionenonunivoca" if any exist. Any exception returns "er_generico".
    ''' The supplier is not required: a missing one is compared as an empty string.
    ''' </summary>
    Private Function ControllaDatiInseriti() As String
        'la funzione ritorna "" se i dati controllati sono corretti, se i dati non sono corretti ritorna il messaggio che identifica l'errore
        Dim ConnDB As New OdbcConnection

        Try

            ConnDB.ConnectionString = Login.DBAziendaString 'stringa di connessione per utilizzo multiazienda
            ConnDB.Open()


            'Controlla prodotto
            If Request("prodotto").IsEmpty Then
                Return "at_prodottovuoto"
            End If

            'Controlla stampo
            If Request("stampo").IsEmpty Then
                Return "at_stampovuoto"
            End If

            'Controlla pressa
            If Request("pressa").IsEmpty Then
                Return "at_pressavuota"
            End If

            'Controlla mescola
            If Request("mescola").IsEmpty Then
                Return "at_mescolavuota"
            End If


            ' ODBC uses positional "?" markers, so the parameter names below are ignored. The
            ' AddWithValue calls must stay in the same order as the columns here: PRODOTTO,
            ' PRESSA, MESCOLA, STAMPO, FORNITORE.
            Dim Sql As String = "SELECT COUNT(*) FROM dt_stamppresmesc WHERE "
            Sql &= " PRODOTTO=?"
            Sql &= " AND PRESSA=?"
            Sql &= " AND MESCOLA=?"
            Sql &= " AND STAMPO=?"
            Sql &= " AND FORNITORE=?"

            Dim Comm As New OdbcCommand(Sql, ConnDB)
            ' Values are HTML-encoded with Text_HTMLEncode before comparison, so they match rows
            ' stored with the same encoding.
            Comm.Parameters.AddWithValue("@prodotto", If(Utility.ValidateString(Request("prodotto"), Utility.MatchType.Text_HTMLEncode), ""))
            Comm.Parameters.AddWithValue("@pressa", If(Utility.ValidateString(Request("pressa"), Utility.MatchType.Text_HTMLEncode), ""))
            Comm.Parameters.AddWithValue("@mescola", If(Utility.ValidateString(Request("mescola"), Utility.MatchType.Text_HTMLEncode), ""))
            Comm.Parameters.AddWithValue("@stampo", If(Utility.ValidateString(Request("stampo"), Utility.MatchType.Text_HTMLEncode), ""))
            Comm.Parameters.AddWithValue("@fornitore", If(Utility.ValidateString(Request("fornitore"), Utility.MatchType.Text_HTMLEncode), ""))

            ' A count of 1 or more means the exact combination already exists.
            If Comm.ExecuteScalar > 0 Then
                Return "er_combinazionenonunivoca"
            End If

            ConnDB.Close()
            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_generico"
        Finally
            ' Runs on every exit, including the early returns above, so the connection is closed
            ' even when validation stops early.
            If ConnDB.State <> ConnectionState.Closed Then Call ConnDB.Close()
        End Try

    End Function

    ''' <summary>
    ''' Builds the "abbinamento" window inside the container named by container2 and fills it
    ''' through GeneraWindowAbbinamento_Tabella. It also registers keyboard handling and adds the
    ''' two DIVs that the search pop-ups render into.
    ''' </summary>
    Private Sub GeneraWindowAbbinamento()
        Try
            Dim Window As WebWindow.WebWindow

            Window = New WebWindow.WebWindow(Login, "windowabbinamento", True, Request("container2"))
            If Language.ContainsKey("abbinamento") Then
                Window.Title = Language("abbinamento")
            Else
                Window.Title = "abbinamento"
            End If
            Window.Width = 800
            Window.Height = 200

            Call GeneraWindowAbbinamento_Tabella(Window)


            ' Closing the window switches off the two key lists registered below, matched by the
            ' window ID and "tool" plus the window ID.
            Window.OnCloseWindow = "DeActivateActionKeyList('" & Window.ID & "');DeActivateFunctionKeyList('tool" & Window.ID & "');"
            Me.Controls.Add(Window)

            Dim KeyboardButtonsListAction As Global.ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Pressing Enter inside the window triggers the confirm button created in
            ' GeneraWindowAbbinamento_Tabella.
            KeyboardButtonsListAction.EnterKey = (Me.ClientID & "_ButtonConferma")
            Dim KeyboardManager As New KeyboardManager(Login, KeyboardButtonsListAction, Window.ID)
            Me.Controls.Add(KeyboardManager)
            Dim KeyboardManagerToolBar As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction(), "tool" & Window.ID)
            Me.Controls.Add(KeyboardManagerToolBar)

            Dim MainContainer As HtmlControls.HtmlGenericControl
            MainContainer = New HtmlControls.HtmlGenericControl("DIV")
            ' Container4 and Container5 become ClientID_Container4 and ClientID_Container5, the
            ' targets given to every PopupRicerca in the table. Without them the pop-up results
            ' would have nowhere to appear.
            MainContainer.ID = "Container4"
            Me.Controls.Add(MainContainer)

            MainContainer = New HtmlControls.HtmlGenericControl("DIV")
            MainContainer.ID = "Container5"
            Me.Controls.Add(MainContainer)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Fills the window with a form: product, mold, press, compound and supplier lookups, a
    ''' reporting checkbox, a count of negative results, and a confirm button. Each field first
    ''' takes a non-empty request value. It then takes the stored value, but only in copy mode and
    ''' only when the parameter is absent. Otherwise it stays empty.
    ''' </summary>
    Private Sub GeneraWindowAbbinamento_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim ConnDB As New OdbcConnection

        Try
            ConnDB.ConnectionString = Login.DBAziendaString 'stringa di connessione per utilizzo multiazienda
            ConnDB.Open()


            Dim Modifica As Boolean = False
            Dim CombinazioneInformazioni As New PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescole
            ' azione "copiaabbinamento" loads an existing combination by chiavecombinazione. A key
            ' of 0 or less throws before any content is added; the exception is logged and the
            ' window stays empty.
            If Request("azione") = "copiaabbinamento" Then
                Modifica = True
                CombinazioneInformazioni = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescole(ConnDB, Request("chiavecombinazione"))
                If CombinazioneInformazioni.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaCombinazionePresseStampiMescole " & Request("chiavecombinazione"))
                End If
            End If

            GeneraWindowAbbinamento_Tabella_Intestazione(Window)

            Dim Table As Table
            Dim Row As TableRow
            Dim Cell As TableCell
            Table = New Table
            Table.CssClass = "PadTable"
            Table.Width = Unit.Percentage(100)
            Row = New TableRow
            Cell = New TableCell
            Cell.CssClass = "PadCell"
            Cell.Width = Unit.Percentage(100)
            Dim CellaTabellaInterna As New TableCell

            Dim TabellaControlli As New Table
            TabellaControlli.CssClass = "WhiteTable"
            TabellaControlli.CellSpacing = 0
            TabellaControlli.CellPadding = 3
            TabellaControlli.Width = Unit.Percentage(100)

            Dim NewRow As TableRow
            Dim NewCell As TableCell

            'PRODOTTO
            NewRow = New TableRow
            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(15)
            NewCell.Text = Language.Translate("prodotto", "")
            NewCell.CssClass = "BlueCell"
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(35)
            Dim Ricerca As New PopUpRicerca.PopupRicerca(Login, "RicercaProdotto", "an_prod", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            Ricerca.Width = Unit.Percentage(90)
            Ricerca.HighLight = True
            ' A parameter that is present but empty, as after a user cleared a field and
            ' confirmed, leaves the field blank instead of bringing back the stored value. The
            ' product alone also takes cercaprodotto when opened from GestioneProdotti.
            If Request("prodotto").IsNotEmpty Then
                Ricerca.Value = Request("prodotto")
            ElseIf Modifica AndAlso Request("prodotto") Is Nothing Then
                Ricerca.Value = CombinazioneInformazioni.Prodotto
            ElseIf Request("origine") = "GestioneProdotti" Then
                Ricerca.Value = Request("cercaprodotto")
            End If
            NewCell.Controls.Add(Ricerca)
            NewRow.Cells.Add(NewCell)

            'STAMPO
            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(15)
            NewCell.Text = Language.Translate("stampo", "")
            NewCell.CssClass = "BlueCell"
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(35)
            Ricerca = New PopUpRicerca.PopupRicerca(Login, "RicercaStampo", "an_prod", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            ' The mold lookup searches the same an_prod table as the product lookup, limited to
            ' items of type 'ST'.
            Ricerca.Filter = " TIPOPRODOTTO='ST' "
            Ricerca.HighLight = True
            Ricerca.Width = Unit.Percentage(90)
            If Request("stampo").IsNotEmpty Then
                Ricerca.Value = Request("stampo")
            ElseIf Modifica AndAlso Request("stampo") Is Nothing Then
                Ricerca.Value = CombinazioneInformazioni.Stampo
            End If
            NewCell.Controls.Add(Ricerca)
            NewRow.Cells.Add(NewCell)
            TabellaControlli.Rows.Add(NewRow)

            'PRESSA
            NewRow = New TableRow
            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(15)
            NewCell.Text = Language.Translate("pressa", "")
            NewCell.CssClass = "BlueCell"
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(35)
            Ricerca = New PopUpRicerca.PopupRicerca(Login, "RicercaPressa", "an_prz_impianti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            Ricerca.HighLight = True
            Ricerca.Width = Unit.Percentage(90)
            If Request("pressa").IsNotEmpty Then
                Ricerca.Value = Request("pressa")
            ElseIf Modifica AndAlso Request("pressa") Is Nothing Then
                Ricerca.Value = CombinazioneInformazioni.Pressa
            End If
            NewCell.Controls.Add(Ricerca)
            NewRow.Cells.Add(NewCell)

            'MESCOLA
            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(15)
            NewCell.Text = Language.Translate("mescola", "")
            NewCell.CssClass = "BlueCell"
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(35)

            Dim ListaDitte As String = ""

            Dim EnumeratoreDitte As IEnumerator(Of DataRow) = Utility.GetIEnumerator(ConnDB, "SELECT DISTINCT CODICE FROM dt_distin WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", ""), Nothing)
            While EnumeratoreDitte.MoveNext()
                ListaDitte &= EnumeratoreDitte.Current("CODICE") & ","
            End While

            Ricerca = New PopUpRicerca.PopupRicerca(Login, "RicercaMescola", "an_prod", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            Ricerca.HighLight = True
            Ricerca.Width = Unit.Percentage(90)
            If Request("mescola").IsNotEmpty Then
                Ricerca.Value = Request("mescola")
            ElseIf Modifica AndAlso Request("mescola") Is Nothing Then
                Ricerca.Value = CombinazioneInformazioni.Mescola
            End If
            NewCell.Controls.Add(Ricerca)
            NewRow.Cells.Add(NewCell)
            TabellaControlli.Rows.Add(NewRow)

            'FORNITORE
            NewRow = New TableRow
            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(15)
            NewCell.Text = Language.Translate("fornitore", "")
            NewCell.CssClass = "BlueCell"
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(35)

            Ricerca = New PopUpRicerca.PopupRicerca(Login, "RicercaFornitore", "an_enti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            Ricerca.Width = Unit.Percentage(90)
            Ricerca.DescriptionField = "RAGIONE"
            Ricerca.Filter = "TIPO='FORNITORE'"
            ' The supplier lookup shows the RAGIONE column and lists only entities whose TIPO is
            ' 'FORNITORE'.
            If If(Request("fornitore"), "") <> "" Then
                Ricerca.Value = Request("fornitore")
            ElseIf Modifica AndAlso Request("fornitore") Is Nothing Then
                Ricerca.Value = CombinazioneInformazioni.Fornitore
            End If
            NewCell.Controls.Add(Ricerca)
            NewRow.Cells.Add(NewCell)
            TabellaControlli.Rows.Add(NewRow)

            'ATTIVA SEGNALAZIONE
            NewRow = New TableRow
            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(15)
            NewCell.Text = Language.Translate("attivasegn", "")
            NewCell.ToolTip = Language.Translate("attivasegnalazione", "")
            NewCell.CssClass = "BlueCell"
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(35)
            Dim AttivaSegnalazione As New HtmlControls.HtmlInputCheckBox
            AttivaSegnalazione.ID = "CheckAttivaSegnalazione"
            ' VB passes the Checked property ByRef by copying the result back. A parsable
            ' attivasegnalazione sets the box directly. A missing or invalid value leaves it
            ' False, and in copy mode the stored flag is then used.
            If Not Boolean.TryParse(Request("attivasegnalazione"), AttivaSegnalazione.Checked) Then
                If Modifica Then
                    AttivaSegnalazione.Checked = CombinazioneInformazioni.AttivaSegnalazione
                End If
            End If
            NewCell.Controls.Add(AttivaSegnalazione)

            NewRow.Cells.Add(NewCell)

            'NUMERO ESITI NEGATIVI 
            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(15)
            NewCell.Text = Language.Translate("nesitinegativi", "")
            NewCell.ToolTip = Language.Translate("numeroesitinegativi", "")
            NewCell.CssClass = "BlueCell"
            NewRow.Cells.Add(NewCell)


            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(35)
            Dim NumeroEsitiNegativi As New TextBox
            NumeroEsitiNegativi.ID = "TextNumeroEsitiNegativi"
            ' CheckTextBoxValue with 'number' checks the typed value in the browser as numeric on
            ' every key release.
            NumeroEsitiNegativi.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
            NumeroEsitiNegativi.CssClass = "InputWhiteRight"
            NumeroEsitiNegativi.Width = Unit.Pixel(80)

            ' The request text is compared numerically with 0. For example, "3" is shown as 3,
            ' while "0" leaves the box empty even in copy mode, because the parameter is present.
            If Request("numeroesitinegativi").IsNotEmpty AndAlso Request("numeroesitinegativi") > 0 Then
                NumeroEsitiNegativi.Text = Request("numeroesitinegativi")
            ElseIf Modifica AndAlso Request("numeroesitinegativi") Is Nothing Then
                NumeroEsitiNegativi.Text = CombinazioneInformazioni.NumeroEsitiNegativi
            End If

            NewCell.Controls.Add(NumeroEsitiNegativi)

            NewRow.Cells.Add(NewCell)
            TabellaControlli.Rows.Add(NewRow)

            'BUTTON CONFERMA
            NewRow = New TableRow
            NewCell = New TableCell
            NewCell.HorizontalAlign = HorizontalAlign.Right
            NewCell.ColumnSpan = 4

            Dim ButtonConferma As New HtmlControls.HtmlInputButton
            ButtonConferma.ID = "ButtonConferma"
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            ButtonConferma.Value = Language.Translate("conferma", "")

            ' The confirm URL keeps the current azione and adds confermato=true. It also adds each
            ' lookup's value through PopupRicerca.GetRequest, plus the checkbox and textbox values
            ' read in the browser.
            Dim UrlConferma As String = "app=" & ValoreUrl(Request("app"))
            UrlConferma &= "&page=" & ValoreUrl(Request("page"))
            UrlConferma &= "&azione=" & ValoreUrl(Request("azione"))
            UrlConferma &= "&confermato=true"
            UrlConferma &= PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaStampo", "stampo", False)
            UrlConferma &= PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaPressa", "pressa", False)
            UrlConferma &= PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaMescola", "mescola", False)
            UrlConferma &= PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaProdotto", "prodotto", False)
            UrlConferma &= PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaFornitore", "fornitore", False)

            UrlConferma &= "&attivasegnalazione='+ encodeURIComponent($('" & Me.ClientID & "_CheckAttivaSegnalazione').checked) +'"
            UrlConferma &= "&numeroesitinegativi='+ encodeURIComponent($('" & Me.ClientID & "_TextNumeroEsitiNegativi').value) +'"

            ' Only copy mode carries the source key forward, so the confirming request can load
            ' the same combination again.
            If Modifica Then
                UrlConferma &= "&chiavecombinazione=" & ValoreUrl(Request("chiavecombinazione"))
            End If
            ' Adds the same container, search, paging and sort state as the paging buttons, so the
            ' list behind the window can be rebuilt after confirming.
            Me.GeneraUrl(UrlConferma, True, True, True, True)
            ' Disables both key lists before posting, so Enter cannot fire the confirm again while
            ' the request runs. The window ID is passed as the fourth AjaxExecute argument.
            ButtonConferma.Attributes.Add("onclick",
            "DeActivateActionKeyList('" & Window.ID & "');" &
                                          "DeActivateFunctionKeyList('tool" & Window.ID & "');" &
                                          "AjaxExecute('" & UrlConferma & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','" & Window.ID & "');"
                                               )

            NewCell.Controls.Add(ButtonConferma)
            NewRow.Cells.Add(NewCell)
            TabellaControlli.Rows.Add(NewRow)
            Cell.Controls.Add(TabellaControlli)
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)
            Window.Controls.Add(Table)

            ConnDB.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return
        Finally
            ' Closes the connection on every path, including when the copy-mode lookup throws.
            If ConnDB.State <> ConnectionState.Closed Then Call ConnDB.Close()
        End Try
    End Sub

#End Region

End Class
