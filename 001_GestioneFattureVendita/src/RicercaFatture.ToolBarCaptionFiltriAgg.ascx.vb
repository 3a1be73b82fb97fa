' Builds the top of the sales-invoice search view and checks the electronic-invoice send queue for
' errors. The toolbar caption is a mode drop-down whose change event reloads the table through
' AjaxExecute with the chosen mode. Header draws a one-row table with the user's icon, the
' translated title and the extra-filter panel returned by StampaTabella_Intestazione_FiltriAgg.
' All of it reads shared page state: Language for labels, the
' ListaParametri/ListaModuli/ListaModuliScadenziari flags that decide which items appear, Login
' for connections and logging, and Request values that pre-fill the controls. Every method catches
' its own exceptions and logs them through Utility.LogRecord.
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports ControlliGrafici
Imports System.Data.Odbc

Imports TelnoVan.Extensions
Imports TelnoVan.Extensions.StringExtensions
Imports TelnoVan.Extensions.DictionaryExtensions
Imports TelnoVan.Extensions.TipologiaUtenteExtensions
Imports TelnoVan.Extensions.NumExtensions
Imports TelnoVan.Extensions.BoolExtensions
Imports TelnoVan.Extensions.WebControlExtensions
Imports TelnoVan.Extensions.IControlsExtensions

Partial Public Class RicercaFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Returns True when the queue holds at least one unsent row with a non-empty ERRORE and a
    ''' blank STATO, for the current company or for no company. It also returns True after logging
    ''' any exception, so a failed query reads as "errors present" to the caller.
    ''' </summary>
    Private Function ControlloErroriCodaInvio() As Boolean
        Dim Conn As New OdbcConnection

        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            Dim CntFatture As Integer = 0
            ' The single ODBC placeholder is positional, so the parameter name below does not
            ' matter; only the order does.
            Dim StrSql As String = "SELECT COUNT(*) FROM dt_fattele_queue" & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND  SENT = 0 AND ERRORE <> '' "
            Dim Command As OdbcCommand = New OdbcCommand(StrSql, Conn)
            ' A null Azienda is bound as an empty string, so then only rows whose DITTA is null or
            ' empty can match.
            Command.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            ' The scalar goes through its string form and Long before Integer, so any numeric type
            ' the driver returns for COUNT(*) is accepted.
            CntFatture = CInt(Long.Parse(CStr(Command.ExecuteScalar)))

            ' This early return skips the explicit Close; the Finally block closes the connection
            ' instead.
            If (CntFatture > 0) AndAlso (CntFatture <> 0) Then Return True
            Conn.Close()
            Return False
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return True
        Finally
            ' Runs on every exit path, including the early return and the exception path.
            If Conn.State <> ConnectionState.Closed Then Conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets the toolbar caption to a drop-down of view modes. Items depend on the section and on
    ''' module/parameter flags. If any step throws, the caption is left unset.
    ''' </summary>
    Private Sub StampaTabella_ToolBar_Caption(ByRef ToolBar As ControlliGrafici.ToolBar)
        Try
            Dim DropModalita As New DropDownList
            DropModalita.ID = "DropModalita"
            DropModalita.CssClass = "InputWhite"

            Dim DrpLi As ListItem = Nothing

            ' The prefatture section offers only the classic and send-documents modes; every other
            ' section can add more.
            If If(Request("sezione"), "").Trim <> "prefatture" Then
                DrpLi = New ListItem
                DrpLi.Value = "normale"
                If Language.ContainsKey("modalitaclassica") Then
                    DrpLi.Text = Language("modalitaclassica")
                Else
                    DrpLi.Text = "modalitaclassica"
                End If
                DropModalita.Items.Add(DrpLi)

                DrpLi = New ListItem
                DrpLi.Value = "inviodocumenti"
                If Language.ContainsKey("modalitainviodocumenti") Then
                    DrpLi.Text = Language("modalitainviodocumenti")
                Else
                    DrpLi.Text = "modalitainviodocumenti"
                End If
                DropModalita.Items.Add(DrpLi)

                ' The accounting transfer and due-date modes exclude each other: the due-date mode
                ' is added only when the CONTABILITA flag is absent or false. Boolean.Parse throws
                ' on a value that is not True/False, which ends in the Catch.
                If ListaModuli.ContainsKey("CONTABILITA") AndAlso Boolean.Parse(ListaModuli("CONTABILITA")) Then
                    DrpLi = New ListItem
                    DrpLi.Value = "contabilita"
                    If Language.ContainsKey("transfercontabilita") Then
                        DrpLi.Text = Language("transfercontabilita")
                    Else
                        DrpLi.Text = "transfercontabilita"
                    End If

                    DropModalita.Items.Add(DrpLi)
                ElseIf ListaModuliScadenziari.ContainsKey("SCADENZIARIOCLIENTI") AndAlso Boolean.Parse(ListaModuliScadenziari("SCADENZIARIOCLIENTI")) Then
                    DrpLi = New ListItem
                    DrpLi.Value = "emettiscadenze"
                    If Language.ContainsKey("modalitaemettiscadenze") Then
                        DrpLi.Text = Language("modalitaemettiscadenze")
                    Else
                        DrpLi.Text = "modalitaemettiscadenze"
                    End If

                    DropModalita.Items.Add(DrpLi)
                End If

                If ListaParametri.ContainsKey("GESTISCIFATTURE") AndAlso Boolean.Parse(ListaParametri("GESTISCIFATTURE")) Then
                    DrpLi = New ListItem
                    DrpLi.Value = "fatturazioneelettronica"
                    If Language.ContainsKey("fatturazioneelettronica") Then
                        DrpLi.Text = Language("fatturazioneelettronica")
                    Else
                        DrpLi.Text = "fatturazioneelettronica"
                    End If

                    DropModalita.Items.Add(DrpLi)
                End If
            Else

                DrpLi = New ListItem
                DrpLi.Value = "normale"
                If Language.ContainsKey("modalitaclassica") Then
                    DrpLi.Text = Language("modalitaclassica")
                Else
                    DrpLi.Text = "modalitaclassica"
                End If
                DropModalita.Items.Add(DrpLi)

                DrpLi = New ListItem
                DrpLi.Value = "inviodocumenti"
                If Language.ContainsKey("modalitainviodocumenti") Then
                    DrpLi.Text = Language("modalitainviodocumenti")
                Else
                    DrpLi.Text = "modalitainviodocumenti"
                End If
                DropModalita.Items.Add(DrpLi)
            End If

            ' Falls back to "normale" when no mode is set. A ModVisualizza value missing from the
            ' list, e.g. "contabilita" in the prefatture section, makes the SelectedValue setter
            ' throw and the caption is not set.
            If If(ModVisualizza, "").Trim <> "" Then
                DropModalita.SelectedValue = ModVisualizza
            Else
                DropModalita.SelectedValue = "normale"
            End If
            ' Request values are JavaScript-escaped because the whole query string ends up inside
            ' a single-quoted literal in the onchange handler.
            Dim Url As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=showtable"

            ' The quotes close and reopen the JavaScript string, so the mode is read from the
            ' browser control when the event fires. It resolves to e.g. modalita='+
            ' $('ctl00_X_DropModalita').value +'. The id is this control's ClientID plus
            ' "_DropModalita", matching the ID set above.
            Url &= "&modalita='+ $('" & ClientID & "_DropModalita').value +'"

            GeneraUrl(Url, True, True, True, True, False)
            ' The request goes by POST and its result is loaded into the element named by the
            ' container1 request value.
            DropModalita.Attributes.Add("onchange", "AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');")
            ToolBar.Caption = DropModalita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a full-width table to this control: an icon cell (6%), the translated list title (10%)
    ''' and the extra-filter panel (80%).
    ''' </summary>
    Private Sub Header()
        Try
            Dim Tab As New Table
            Tab.CssClass = "WhiteTable"
            Tab.Width = Unit.Percentage(100)
            Tab.CellPadding = 1
            Tab.CellSpacing = 1

            Dim Riga As TableRow
            Dim Cella As TableCell

            Riga = New TableRow
            Cella = New TableCell
            Cella.Width = Unit.Percentage(6)
            Cella.RowSpan = 2
            Dim Div_Icon As New HtmlGenericControl("DIV")
            ' The icon comes from the CSS class in Login.Icona, combined with the base IconDiv
            ' class.
            Div_Icon.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cella.VerticalAlign = VerticalAlign.Top
            Cella.Controls.Add(Div_Icon)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(10)
            If Language.ContainsKey("elencofatturevendita") Then
                Cella.Text = Language("elencofatturevendita")
            Else
                Cella.Text = "elencofatturevendita"
            End If

            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(80)
            ' If the filter builder fails it returns Nothing, and adding that ends in this
            ' method's Catch, so the header table is not added.
            Cella.Controls.Add(StampaTabella_Intestazione_FiltriAgg())
            Riga.Cells.Add(Cella)
            Tab.Rows.Add(Riga)

            Me.Controls.Add(Tab)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the extra-filter panel as a DIV of fixed-width blocks, each a label plus an input
    ''' pre-filled from the request. Only the geographic-area block is always present; the others
    ''' depend on ListaParametri flags. Returns Nothing after logging any error.
    ''' </summary>
    Private Function StampaTabella_Intestazione_FiltriAgg() As HtmlGenericControl
        Try
            Dim ApriFiltro As Boolean = True
            Dim Lbl As Label = Nothing
            Dim PopupRic As PopUpRicerca.PopupRicerca = Nothing
            Dim Txt As TextBox = Nothing
            Dim SelData As SelezionaData.SelezionaData = Nothing
            Dim Div As HtmlGenericControl = Nothing
            Dim Drop As DropDownList = Nothing

            ' Pixel widths shared by every block and by the popup inputs.
            Dim WidthBlock As Integer = 300
            Dim WidthInput As Integer = 150

            'Sezione Ricerca
            Dim DivAll As New HtmlGenericControl("DIV")
            DivAll.ID = "IntFiltriAgg"
            If Not ApriFiltro Then
                DivAll.Attributes.Add("style", "display:none")
            End If

            ' A malformed flag value makes Boolean.Parse throw, and the whole panel is then lost
            ' through the Catch.
            If ListaParametri.ContainsKey("FILTAGGT_DATACREAZIONE") AndAlso Boolean.Parse(ListaParametri("FILTAGGT_DATACREAZIONE")) Then
                Div = New HtmlGenericControl("DIV")
                Div.Attributes.Add("class", "blockFA")
                Div.Attributes.Add("style", "width: " & WidthBlock & "px")

                Lbl = New Label
                Lbl.Attributes.Add("class", "label")
                If Language.ContainsKey("datacreazione") Then
                    Lbl.Text = Language("datacreazione")
                Else
                    Lbl.Text = "datacreazione"
                End If

                If Language.ContainsKey("datacreazione") Then
                    Lbl.ToolTip = Language("datacreazione")
                Else
                    Lbl.ToolTip = "datacreazione"
                End If
                Lbl.Text &= " "
                Div.Controls.Add(Lbl)

                ' The date picker is filled from finddatacreazione only when Utility.IsDate
                ' accepts it; otherwise it starts empty.
                SelData = New SelezionaData.SelezionaData(Login, "SEARCHDATACREAZIONE", If(Request("container3"), ""), False)
                DirectCast(SelData, WebControl).Width = Unit.Percentage(85)
                If Utility.IsDate(If(Request("finddatacreazione"), "")) Then
                    SelData.Parse(If(Request("finddatacreazione"), ""))
                End If
                Div.Controls.Add(SelData)

                DivAll.Controls.Add(Div)
            End If

            If ListaParametri.ContainsKey("FILTAGGT_USERCREAZIONE") AndAlso Boolean.Parse(ListaParametri("FILTAGGT_USERCREAZIONE")) Then
                Div = New HtmlGenericControl("DIV")
                Div.Attributes.Add("class", "blockFA")
                Div.Attributes.Add("style", "width: " & WidthBlock & "px")

                Lbl = New Label
                Lbl.Attributes.Add("class", "label")
                If Language.ContainsKey("usrcreazione") Then
                    Lbl.Text = Language("usrcreazione")
                Else
                    Lbl.Text = "usrcreazione"
                End If

                If Language.ContainsKey("usercreazione") Then
                    Lbl.ToolTip = Language("usercreazione")
                Else
                    Lbl.ToolTip = "usercreazione"
                End If
                Lbl.Text &= " "
                Div.Controls.Add(Lbl)

                ' Searches an_utenti through Login.DBString, not the company database, restricted
                ' to operator users and with company filtering turned off. The description shows
                ' name and surname joined by a space.
                PopupRic = New PopUpRicerca.PopupRicerca(Login, "FindUtCreazione", "an_utenti", If(Request("container2"), ""), Login.DBString, Application, Request("container3"), False, Nothing)
                PopupRic.Width = Unit.Pixel(WidthInput)
                PopupRic.CodeField = "CODICE"
                PopupRic.DescriptionField = "CONCAT(NOME,' ',COGNOME)"
                PopupRic.Filter = "TIPO='" & TelnoVan.TelnoVan.TipologiaUtente.Operatore.ToStrValue & "'"
                PopupRic.FiltraDitta = False
                ' The previous search value is restored only when it is not blank.
                If If(Request("cercautcreazione"), "").Trim <> "" Then PopupRic.Value = If(Request("cercautcreazione"), "")
                Div.Controls.Add(PopupRic)

                DivAll.Controls.Add(Div)
            End If

            Div = New HtmlGenericControl("DIV")
            Div.Attributes.Add("class", "blockFA")
            Div.Attributes.Add("style", "width: " & WidthBlock & "px")

            Lbl = New Label
            Lbl.Attributes.Add("class", "label")
            If Language.ContainsKey("areageografica") Then
                Lbl.Text = Language("areageografica")
            Else
                Lbl.Text = "areageografica"
            End If

            If Language.ContainsKey("areageografica") Then
                Lbl.ToolTip = Language("areageografica")
            Else
                Lbl.ToolTip = "areageografica"
            End If
            Lbl.Text &= " "
            Div.Controls.Add(Lbl)

            'Aree geografiche
            Dim DropArGeo As New DropDownList
            DropArGeo.Width = Unit.Pixel(200)

            ' The server ID DropItaEst sets the client-side name of this drop-down.
            DropArGeo.ID = "DropItaEst"
            DropArGeo.CssClass = "InputWhite"

            ' Values 0–4. The blank first item has value 0 and is shown when no request value is
            ' given.
            DropArGeo.Items.Add(New ListItem("", 0))
            DropArGeo.Items.Add(New ListItem(Language.Translate("locale"), 1))
            DropArGeo.Items.Add(New ListItem(Language.Translate("estero"), 2))
            DropArGeo.Items.Add(New ListItem(Language.Translate("cee"), 3))
            DropArGeo.Items.Add(New ListItem(Language.Translate("extracee"), 4))


            ' An itaest value outside 0–4 makes the SelectedValue setter throw, and the panel is
            ' lost through the Catch.
            If If(Request("itaest"), "").Trim <> "" Then DropArGeo.SelectedValue = Request("itaest")

            Div.Controls.Add(DropArGeo)

            DivAll.Controls.Add(Div)

            ' GetFlag reads this parameter as a boolean, replacing the ContainsKey/Boolean.Parse
            ' pair used by the other blocks.
            If ListaParametri.GetFlag("FILTAGGT_ASSOCIAZIONE") Then
                Div = New HtmlGenericControl("DIV")
                Div.Attributes.Add("class", "blockFA")
                Div.Attributes.Add("style", "width: " & WidthBlock & "px")

                Dim LblAssociazione As New Label With {.CssClass = "label", .Text = Language.Translate("associazione"), .ToolTip = Language.Translate("associazione")}
                Div.Controls.Add(LblAssociazione)

                ' Unlike the user popup, this one queries an_enti through the company database and
                ' keeps its default company filtering, limited to TIPO ASSOCIAZIONE. It displays
                ' RAGIONE.
                PopupRic = New PopUpRicerca.PopupRicerca(Login, "FindAssociazione", "an_enti", If(Request("container2"), ""), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
                PopupRic.Width = Unit.Pixel(WidthInput)
                PopupRic.DescriptionField = "RAGIONE"
                PopupRic.Filter = "TIPO='ASSOCIAZIONE'"
                If Request("cercaassociazione").IsNotEmpty Then PopupRic.Value = Request("cercaassociazione")
                Div.Controls.Add(PopupRic)

                DivAll.Controls.Add(Div)
            End If

            ' The panel is added to this control and also returned for the caller to place.
            Me.Controls.Add(DivAll)

            ' Assigning to the function name sets the value returned when the Try block ends
            ' normally.
            StampaTabella_Intestazione_FiltriAgg = DivAll
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
