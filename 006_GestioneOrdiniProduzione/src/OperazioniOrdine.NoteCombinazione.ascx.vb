' Builds the server-side markup for a notes window attached to one press, mold and compound
' combination of a production order, and for a molding-tag window. The request parameters
' "azione2", "chiavecombinazione", "chiavenota" and "nota" decide which note rows, edit box and
' buttons are rendered. Each button posts back through AjaxExecute with a new "azione2" value
' ("modificanota", "eliminanota", "inseriscinota"). The insert, modify and delete handlers call
' FunzioniOrdiniProduzione and then emit a script that reloads the window, whether the call
' succeeded or not. Every builder logs exceptions through Utility.LogRecord, and the functions
' return Nothing on failure.
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports ControlliGrafici

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"

#End Region

#Region "Note Combinazioni"

    ''' <summary>
    ''' Adds a two-row summary table (product and mold, then press and compound) straight into
    ''' CellPrincipale rather than returning it. If anything throws, the error is logged and nothing
    ''' is added to the cell.
    ''' </summary>
    Private Sub GeneraWindowNoteCombinazione_Tabella_Intestazione_DatiRiga(ByRef DBData As OdbcConnection, ByRef CellPrincipale As TableCell, ByVal CombinazionePresseStampiMescoleSuOrdine As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine)
        Try
            Dim tb_Tabella As New Table
            tb_Tabella.CssClass = "WhiteTable"
            tb_Tabella.Width = Unit.Percentage(100)
            tb_Tabella.CellPadding = 3
            tb_Tabella.CellSpacing = 0

            Dim tr_Riga As New TableRow
            Dim tc_Cella As New TableCell

            tc_Cella = New TableCell
            tc_Cella.CssClass = "BlueCell"
            tc_Cella.Width = Unit.Percentage(15)
            ' Each label uses the translated text when Language has the key and otherwise falls
            ' back to the key itself, so a missing translation still shows readable text.
            If Language.ContainsKey("prodotto") Then
                tc_Cella.Text = Language("prodotto")
            Else
                tc_Cella.Text = "prodotto"
            End If
            tr_Riga.Cells.Add(tc_Cella)

            tc_Cella = New TableCell
            tc_Cella.Width = Unit.Percentage(35)
            Dim Descrizionetemp As String = ""
            ' The description is looked up by code in an_prod, and appending "" turns a missing
            ' (Nothing) result into an empty string so the Length check below cannot fail.
            ' Descriptions are cut to 20 characters plus "...": a 25-character description shows
            ' as 23 characters, while a 20-character one is left as it is.
            Descrizionetemp = Utility.GetCodeValue(DBData, "an_prod", CombinazionePresseStampiMescoleSuOrdine.Prodotto, "CODICE", "DESCRIZIONE") & ""
            If Descrizionetemp.Length > 20 Then
                Descrizionetemp = Descrizionetemp.Substring(0, 20)
                Descrizionetemp = Descrizionetemp + "..."
            End If
            tc_Cella.Text = CombinazionePresseStampiMescoleSuOrdine.Prodotto + " - " + Descrizionetemp
            tr_Riga.Cells.Add(tc_Cella)

            tc_Cella = New TableCell
            tc_Cella.CssClass = "BlueCell"
            tc_Cella.Width = Unit.Percentage(15)
            If Language.ContainsKey("stampo") Then
                tc_Cella.Text = Language("stampo")
            Else
                tc_Cella.Text = "stampo"
            End If
            tr_Riga.Cells.Add(tc_Cella)

            tc_Cella = New TableCell
            tc_Cella.Width = Unit.Percentage(35)
            Descrizionetemp = ""
            ' The mold description is read from an_prod as well, the same table used for the
            ' product and the compound.
            Descrizionetemp = Utility.GetCodeValue(DBData, "an_prod", CombinazionePresseStampiMescoleSuOrdine.Stampo, "CODICE", "DESCRIZIONE") & ""
            If Descrizionetemp.Length > 20 Then
                Descrizionetemp = Descrizionetemp.Substring(0, 20)
                Descrizionetemp = Descrizionetemp + "..."
            End If
            tc_Cella.Text = CombinazionePresseStampiMescoleSuOrdine.Stampo + " - " + Descrizionetemp
            tr_Riga.Cells.Add(tc_Cella)

            tb_Tabella.Rows.Add(tr_Riga)

            tr_Riga = New TableRow

            tc_Cella = New TableCell
            tc_Cella.CssClass = "BlueCell"
            If Language.ContainsKey("pressa") Then
                tc_Cella.Text = Language("pressa")
            Else
                tc_Cella.Text = "pressa"
            End If
            tr_Riga.Cells.Add(tc_Cella)

            tc_Cella = New TableCell
            ' The press description comes from an_prz_impianti, unlike the other three lookups,
            ' which use an_prod.
            Descrizionetemp = Utility.GetCodeValue(DBData, "an_prz_impianti", CombinazionePresseStampiMescoleSuOrdine.Pressa, "CODICE", "DESCRIZIONE") & ""
            If Descrizionetemp.Length > 20 Then
                Descrizionetemp = Descrizionetemp.Substring(0, 20)
                Descrizionetemp = Descrizionetemp + "..."
            End If
            tc_Cella.Text = CombinazionePresseStampiMescoleSuOrdine.Pressa + " - " + Descrizionetemp
            tr_Riga.Cells.Add(tc_Cella)

            tc_Cella = New TableCell
            tc_Cella.CssClass = "BlueCell"
            If Language.ContainsKey("mescola") Then
                tc_Cella.Text = Language("mescola")
            Else
                tc_Cella.Text = "mescola"
            End If
            tr_Riga.Cells.Add(tc_Cella)

            tc_Cella = New TableCell
            Descrizionetemp = Utility.GetCodeValue(DBData, "an_prod", CombinazionePresseStampiMescoleSuOrdine.Mescola, "CODICE", "DESCRIZIONE") & ""
            If Descrizionetemp.Length > 20 Then
                Descrizionetemp = Descrizionetemp.Substring(0, 20)
                Descrizionetemp = Descrizionetemp + "..."
            End If
            tc_Cella.Text = CombinazionePresseStampiMescoleSuOrdine.Mescola + " - " + Descrizionetemp
            tr_Riga.Cells.Add(tc_Cella)

            tb_Tabella.Rows.Add(tr_Riga)

            CellPrincipale.Controls.Add(tb_Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the one-row header shown above the note list, with a wide label cell and a narrow
    ''' empty cell that lines up with the button column of the data rows.
    ''' </summary>
    Private Function GeneraWindowNoteCombinazione_Tabella_Header() As Table
        Try
            Dim tb_Tabella As New Table
            tb_Tabella.CssClass = "HeaderTable"
            tb_Tabella.Width = Unit.Percentage(100)
            tb_Tabella.CellSpacing = 0
            tb_Tabella.CellSpacing = 0

            Dim tr_Riga As New TableRow
            tr_Riga.CssClass = "HeaderRow"
            Dim tc_Cella As New TableCell

            tc_Cella.Width = Unit.Percentage(84)
            tc_Cella.ColumnSpan = 5
            If Language.ContainsKey("note") Then
                tc_Cella.Text = Language("note")
            Else
                tc_Cella.Text = "note"
            End If
            tr_Riga.Cells.Add(tc_Cella)

            tc_Cella = New TableCell
            tc_Cella.Width = Unit.Percentage(6)
            tc_Cella.Text = ""
            tr_Riga.Cells.Add(tc_Cella)

            tb_Tabella.Rows.Add(tr_Riga)

            Return tb_Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns one row per stored note of the combination named by "chiavecombinazione". Each row
    ''' has the note text and, unless the window is in edit or view-only mode, a modify button and a
    ''' delete button.
    ''' </summary>
    Private Function GeneraWindowNoteCombinazione_Tabella_Dati(ByRef DBData As OdbcConnection, ByVal CombinazionePresseStampiMescoleSuOrdine As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine)
        Try
            Dim tb_Tabella As New Table
            tb_Tabella.CssClass = "CoolGrid"
            tb_Tabella.Width = Unit.Percentage(100)
            tb_Tabella.CellPadding = 0
            tb_Tabella.CellSpacing = 0

            Dim ListaNote As ArrayList = FunzioniOrdiniProduzione.RecuperaNoteCombinazionePresseStampiMescoleSuOrdine(DBData, Request("chiavecombinazione"), PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.NoteComplete)
            For Each Nota As PWKernel.FunzioniCommenti.Nota In ListaNote
                ' OrElse short-circuits: Integer.Parse on "chiavenota" runs only when azione2 is
                ' "modificanota". In that mode the note being edited is left out of the list, so
                ' it appears only in the edit box. A non-numeric key makes Parse throw; the
                ' exception is logged and Nothing is returned.
                If Request("azione2") & "" <> "modificanota" OrElse Nota.Chiave <> Integer.Parse(Request("chiavenota")) Then
                    Dim tr_Riga As New TableRow
                    Dim tc_Cella As New TableCell

                    tc_Cella.Width = Unit.Percentage(84)
                    ' The note text is HTML-encoded because it is assigned to Cell.Text, which
                    ' renders as raw HTML.
                    tc_Cella.Text = HttpUtility.HtmlEncode(Nota.Nota)
                    If Nota.CampiCodice("UTENTEMODIFICA") <> "" Then
                        ' When a modifying user is recorded, the user's full name (built by the
                        ' CONCAT expression on an_utenti) and the modification date are appended
                        ' in small italics under the note.
                        tc_Cella.Text &= "<br/>" & " <br/> " & "<i style='font-size:10px'>" & Utility.GetCodeValue(Login.DBString, "an_utenti", Nota.CampiCodice("UTENTEMODIFICA"), "CODICE", "CONCAT(NOME,' ',COGNOME)", False) & " - " & Nota.CampiCodice("DATAMODIFICA") & "</i>"
                    End If
                    tr_Riga.Cells.Add(tc_Cella)

                    tc_Cella = New TableCell
                    tc_Cella.Width = Unit.Percentage(6)
                    tc_Cella.HorizontalAlign = HorizontalAlign.Center
                    ' Buttons are hidden both while a note is being edited and in view-only mode
                    ' ("visualizzanote"), so only one edit can be started at a time.
                    If Request("azione2") & "" <> "modificanota" AndAlso Request("azione2") & "" <> "visualizzanote" Then
                        Dim btn_ModificaNota As New HtmlInputButton
                        btn_ModificaNota.Attributes.Add("class", "ButtonModify")

                        ' Every URL piece comes from ParametroScript, so it is already escaped for
                        ' the single-quoted JavaScript literal in the onclick handler below.
                        Dim Url As String = "app=" & ParametroScript("app")
                        Url += "&page=" & ParametroScript("page")
                        Url += "&azione=" & ParametroScript("azione")
                        Url += "&azione2=modificanota"
                        GeneraUrl(Url, True, True, False)
                        Url += "&chiavecombinazione=" & ParametroScript("chiavecombinazione")
                        Url += "&chiavenota=" & Nota.Chiave
                        ' Before the AJAX call, the window's key lists are deactivated. The
                        ' response replaces the container named by "container2" and reopens the
                        ' window in edit mode for this note.
                        btn_ModificaNota.Attributes.Add("onclick", "DeActivateActionKeyList('windownote');DeActivateFunctionKeyList('toolwindownote');AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST','windownote');")
                        tc_Cella.Controls.Add(btn_ModificaNota)

                        btn_ModificaNota = New HtmlInputButton
                        btn_ModificaNota.Attributes.Add("class", "ButtonDelete")

                        Url = "app=" & ParametroScript("app")
                        Url += "&page=" & ParametroScript("page")
                        Url += "&azione=" & ParametroScript("azione")
                        ' The delete button uses the same URL as the modify button except for
                        ' azione2 "eliminanota", which routes the request to
                        ' EliminaNotaCombinazione.
                        Url += "&azione2=eliminanota"
                        GeneraUrl(Url, True, True, False)
                        Url += "&chiavecombinazione=" & ParametroScript("chiavecombinazione")
                        Url += "&chiavenota=" & Nota.Chiave
                        btn_ModificaNota.Attributes.Add("onclick", "DeActivateActionKeyList('windownote');DeActivateFunctionKeyList('toolwindownote');AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST','windownote');")
                        tc_Cella.Controls.Add(btn_ModificaNota)

                        tc_Cella.VerticalAlign = VerticalAlign.Top

                    End If
                    tr_Riga.Cells.Add(tc_Cella)

                    tb_Tabella.Rows.Add(tr_Riga)
                End If
            Next

            Return tb_Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Stacks the insert/edit header and the input row into a two-row wrapper table; if either
    ''' builder returns Nothing, that Nothing is what gets added to the cell.
    ''' </summary>
    Private Function GeneraWindowNoteCombinazione_Tabella_Inserisci() As Table
        Try
            Dim tb_Tabella As New Table
            tb_Tabella.Width = Unit.Percentage(100)
            tb_Tabella.CellPadding = 0
            tb_Tabella.CellSpacing = 0

            Dim tr_Riga As New TableRow
            Dim tc_Cella As New TableCell

            tc_Cella.Controls.Add(GeneraWindowNoteCombinazione_Tabella_Inserisci_Header())
            tr_Riga.Cells.Add(tc_Cella)
            tb_Tabella.Rows.Add(tr_Riga)

            tr_Riga = New TableRow
            tc_Cella = New TableCell
            tc_Cella.Controls.Add(GeneraWindowNoteCombinazione_Tabella_Inserisci_Dati())
            tr_Riga.Cells.Add(tc_Cella)
            tb_Tabella.Rows.Add(tr_Riga)

            Return tb_Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Header for the input area. It uses TableHeaderCell, unlike the list header, which uses plain
    ''' cells.
    ''' </summary>
    Private Function GeneraWindowNoteCombinazione_Tabella_Inserisci_Header() As Table
        Try
            Dim tb_Tabella As New Table
            tb_Tabella.CssClass = "HeaderTable"
            tb_Tabella.Width = Unit.Percentage(100)
            tb_Tabella.CellPadding = 0
            tb_Tabella.CellSpacing = 0

            Dim tr_Riga As New TableRow
            tr_Riga.CssClass = "HeaderRow"
            Dim tc_Cella As New TableHeaderCell

            tc_Cella.Width = Unit.Percentage(84)
            If Language.ContainsKey("nota") Then
                tc_Cella.Text = Language("nota")
            Else
                tc_Cella.Text = "nota"
            End If
            tr_Riga.Cells.Add(tc_Cella)

            tc_Cella = New TableHeaderCell
            tc_Cella.Width = Unit.Percentage(6)
            tc_Cella.Text = ""
            tr_Riga.Cells.Add(tc_Cella)

            tb_Tabella.Rows.Add(tr_Riga)
            Return tb_Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the note text box and one action button. In edit mode the button confirms the change;
    ''' otherwise it adds a new note.
    ''' </summary>
    Private Function GeneraWindowNoteCombinazione_Tabella_Inserisci_Dati() As Table
        Try
            Dim tb_Tabella As New Table
            tb_Tabella.CssClass = "InTable"
            tb_Tabella.Width = Unit.Percentage(100)
            tb_Tabella.CellPadding = 0
            tb_Tabella.CellSpacing = 0

            Dim Nota As New PWKernel.FunzioniCommenti.Nota
            ' The stored note is loaded only in edit mode with a non-blank key. A key of zero or
            ' less counts as a failed lookup, and the thrown exception ends in the Catch,
            ' returning Nothing.
            If Request("azione2") & "" = "modificanota" AndAlso (Request("chiavenota") & "").Trim() <> "" Then
                Nota = FunzioniOrdiniProduzione.RecuperaNotaCombinazionePresseStampiMescoleSuOrdine(Request("chiavenota"), PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.NotaCompleta)
                If Nota.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaNotaCombinazionePresseStampiMescoleSuOrdine")
                End If
            End If

            Dim tr_Riga As New TableRow
            Dim tc_Cella As New TableCell

            tc_Cella.Width = Unit.Percentage(78)
            Dim tx_TextNota As New TextBox
            tx_TextNota.ID = "TextNota"
            tx_TextNota.MaxLength = 8000
            tx_TextNota.CssClass = "WhiteTable"
            tx_TextNota.Width = Unit.Percentage(98)
            tx_TextNota.TextMode = TextBoxMode.MultiLine
            tx_TextNota.Rows = 4
            Utility.AssegnaAttributiTextNota(tx_TextNota)
            ' A "nota" value already in the request takes priority over the stored text. Otherwise
            ' the stored text is used when a key is present. In insert mode, Nota is a fresh
            ' object, so the box starts empty unless "nota" was sent.
            If (Request("nota") & "").Trim() <> "" Then
                tx_TextNota.Text = Request("nota")
            Else
                If (Request("chiavenota") & "").Trim() <> "" Then
                    tx_TextNota.Text = Nota.Nota
                End If
            End If
            tc_Cella.Controls.Add(tx_TextNota)
            tr_Riga.Cells.Add(tc_Cella)

            tc_Cella = New TableCell
            tc_Cella.Width = Unit.Percentage(6)
            tc_Cella.HorizontalAlign = HorizontalAlign.Center
            If Request("azione2") & "" = "modificanota" Then
                Dim btn_ModificaNota As New HtmlInputButton
                btn_ModificaNota.Attributes.Add("class", "ButtonModify")

                Dim Url As String = "app=" & ParametroScript("app")
                Url += "&page=" & ParametroScript("page")
                Url += "&azione=" & ParametroScript("azione")
                Url += "&azione2=" & ParametroScript("azione2")
                ' "confermato2=true" is added only for the confirm-edit request and is not present
                ' on the request that opens edit mode.
                Url += "&confermato2=true"
                GeneraUrl(Url, True, True, False)
                Url += "&chiavecombinazione=" & ParametroScript("chiavecombinazione")
                Url += "&chiavenota=" & ParametroScript("chiavenota")
                ' The fragment closes the JavaScript string, concatenates the text box value read
                ' at click time, and reopens the string. The client ID prefix matches how ASP.NET
                ' names the "TextNota" child of this control. The value is passed through
                ' encodeURIComponent and then escape; ASP.NET's Request decoding removes one layer
                ' and HttpUtility.UrlDecode in the handler removes the other.
                Url += "&nota='+ escape(encodeURIComponent($('" & Me.ClientID & "_TextNota').value)) +'"
                btn_ModificaNota.Attributes.Add("onclick", "DeActivateActionKeyList('windownote');DeActivateFunctionKeyList('toolwindownote');AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST','windownote');")
                tc_Cella.Controls.Add(btn_ModificaNota)
            Else
                Dim btn_InserisciNuovaNota As New HtmlInputButton
                btn_InserisciNuovaNota.Attributes.Add("class", "ButtonAdd")

                Dim Url As String = "app=" & ParametroScript("app")
                Url += "&page=" & ParametroScript("page")
                Url += "&azione=" & ParametroScript("azione")
                Url += "&azione2=inseriscinota"
                GeneraUrl(Url, True, True, False)
                Url += "&chiavecombinazione=" & ParametroScript("chiavecombinazione")
                ' The insert URL carries no "chiavenota", so the response renders the window in
                ' normal list mode after the note is added.
                Url += "&nota='+ escape(encodeURIComponent($('" & Me.ClientID & "_TextNota').value)) +'"
                btn_InserisciNuovaNota.Attributes.Add("onclick", "DeActivateActionKeyList('windownote');DeActivateFunctionKeyList('toolwindownote');AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST','windownote');")
                tc_Cella.Controls.Add(btn_InserisciNuovaNota)
            End If
            tr_Riga.Cells.Add(tc_Cella)
            tb_Tabella.Rows.Add(tr_Riga)

            Return tb_Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads a request value, turns a missing value into "", and escapes it for embedding in a
    ''' JavaScript string literal. All script-building code here uses it instead of reading Request
    ''' directly.
    ''' </summary>
    Private Function ParametroScript(ByVal Nome As String) As String
        Return HttpUtility.JavaScriptStringEncode(Request(Nome) & "")
    End Function

    ''' <summary>
    ''' Emits an inline script that re-requests the notes window without azione2 or chiavenota,
    ''' which puts it back into plain list mode. Any exception while building the script is
    ''' swallowed.
    ''' </summary>
    Private Sub RicaricaWindowNoteCombinazione()
        Try
            Dim sc_Script As New HtmlGenericControl("SCRIPT")
            Dim Url As String = "app=" + ParametroScript("app")
            Url += "&page=" + ParametroScript("page")
            Url += "&azione=" + ParametroScript("azione")
            Url += "&chiavecombinazione=" + ParametroScript("chiavecombinazione")
            GeneraUrl(Url, True, True, False)
            ' Unlike the button handlers, this call passes no window name and does not deactivate
            ' any key lists.
            sc_Script.InnerHtml = "AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');"
            Me.Controls.Add(sc_Script)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the note with the current user as both creator and modifier, using a single
    ''' timestamp for both dates. The window is reloaded after success and also after any logged
    ''' failure.
    ''' </summary>
    Private Sub InserisciNotaCombinazione()
        Try
            Dim DataOra As DateTime = DateTime.Now
            ' "nota" is URL-decoded once more here to undo the escape() layer added on the client.
            Dim Chiave As Integer = FunzioniOrdiniProduzione.InserisciNotaCombinazionePresseStampiMescoleSuOrdine(Request("chiavecombinazione"), HttpUtility.UrlDecode(Request("nota")), Login.Utente, DataOra, Login.Utente, DataOra)
            ' A returned key of zero or less is treated as a failed insert and sent to the Catch,
            ' which logs it.
            If Chiave <= 0 Then
                Throw New Exception("er_InserisciNotaCombinazionePresseStampiMescoleSuOrdine")
            End If
            RicaricaWindowNoteCombinazione()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RicaricaWindowNoteCombinazione()
        End Try
    End Sub

    ''' <summary>
    ''' Updates the text of the note named by "chiavenota" and stamps it with the current user and
    ''' time. A False result is turned into a logged exception, and the window is reloaded in both
    ''' cases.
    ''' </summary>
    Private Sub ModificaNotaCombinazione()
        Try
            Dim AzioneConfermata As Boolean = FunzioniOrdiniProduzione.ModificaNotaCombinazionePresseStampiMescoleSuOrdine(Request("chiavenota"), HttpUtility.UrlDecode(Request("nota")), Login.Utente, DateTime.Now)
            If Not AzioneConfermata Then
                Throw New Exception("er_ModificaNotaCombinazionePresseStampiMescole")
            End If
            RicaricaWindowNoteCombinazione()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RicaricaWindowNoteCombinazione()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the note named by "chiavenota". As with the other handlers, a False result is logged
    ''' and the window is reloaded either way.
    ''' </summary>
    Private Sub EliminaNotaCombinazione()
        Try
            Dim AzioneConfermata As Boolean = FunzioniOrdiniProduzione.EliminaNotaCombinazionePresseStampiMescoleSuOrdine(Request("chiavenota"))
            If Not AzioneConfermata Then
                Throw New Exception("er_EliminaNotaCombinazionePresseStampiMescole")
            End If
            RicaricaWindowNoteCombinazione()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RicaricaWindowNoteCombinazione()
        End Try
    End Sub

#End Region

#Region "GALDANEXCartellinoStampaggio"

    ''' <summary>
    ''' Builds the molding-tag window (600 by 350) in the container named by "container2", fills it,
    ''' and registers its keyboard handling.
    ''' </summary>
    Private Sub GALDANEXCartellinoStampaggio_GeneraWindow()
        Try
            Dim Window_Attrezzaggi As New WebWindow.WebWindow(Login, "windowcartellinostampaggio", True, Request("container2"))
            If Language.ContainsKey("cartellinostampaggio") Then
                Window_Attrezzaggi.Title = Language("cartellinostampaggio")
            Else
                Window_Attrezzaggi.Title = "cartellinostampaggio"
            End If
            Window_Attrezzaggi.Width = 600
            Window_Attrezzaggi.Height = 350

            GALDANEXCartellinoStampaggio_GeneraWindow_Tabella(Window_Attrezzaggi)

            ' Closing the window deactivates the same two key-list names that the KeyboardManager
            ' instances below are registered under, so the names must stay in step.
            Window_Attrezzaggi.OnCloseWindow &= "DeActivateActionKeyList('windowcartellinostampaggio');DeActivateFunctionKeyList('toolwindowcartellinostampaggio');"
            Me.Controls.Add(Window_Attrezzaggi)

            Dim KeyboardListAction As New KeyboardManager.KeyboardButtonsListAction
            ' Pressing Enter in this window is routed to the element whose ID is the control's
            ' client ID plus "_ButtonConferma". That element must exist for Enter to do anything.
            KeyboardListAction.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim Keyboard_WindowArticoliLibera As New KeyboardManager(Login, KeyboardListAction, "windowcartellinostampaggio")
            Me.Controls.Add(Keyboard_WindowArticoliLibera)

            ' A second manager with an empty function-key list is registered for the tool-window
            ' key-list name.
            Dim Keyboard_ToolWindowKeyboard As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolwindowcartellinostampaggio")
            Me.Controls.Add(Keyboard_ToolWindowKeyboard)

            ' Two empty DIVs with fixed IDs, "Container4" and "Container5", are added after the
            ' window so that other responses have elements to target.
            Dim Container4 As New HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As New HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
