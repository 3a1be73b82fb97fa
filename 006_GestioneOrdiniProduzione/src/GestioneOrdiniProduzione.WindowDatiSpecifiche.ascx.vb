' Builds and handles the AJAX window that edits one technical specification of a production phase.
' It renders the form, checks the request parameters, and inserts, updates or deletes the
' specification row, then reloads either the order sheet or the window itself.
' GeneraWindowDatiSpecifiche_Tabella adds the header from
' GeneraWindowDatiSpecifiche_Tabella_Intestazione and then the detail table.
' ControllaDatiSpecifiche returns a message key. InserisciSpecificaFase and ModificaSpecifica
' write inside a transaction and, on failure, call VaiWindowSpecifica to re-post the entered
' values with an error key. No field is shared: every method reads the same query-string values
' (azione, azione2, chiavefase, chiavespecifica, codicespecifica, valore, sequenza, container2/3)
' and logs its own exceptions.
Imports System.Data.Odbc
Imports System.Web.UI
Imports TelnoVan
Imports PWKernel
Imports TelnoVan.Extensions
Imports ControlliGrafici
Imports ControlliGrafici.KeyboardManager
Imports System.Web.UI.WebControls
Partial Public Class OperazioniOrdine

    Inherits System.Web.UI.UserControl


#Region "Gestione Specifiche 31"
    '*****************************************************************************************
    ' GeneraWindowDatiSpecificheTabella
    ' Genera la tabella della finestra update specifiche
    '*****************************************************************************************
    Private Sub GeneraWindowDatiSpecifiche_Tabella(ByRef Window As WebWindow.WebWindow)
        ' The one connection serves the phase and specification lookups and the MAX(SEQUENZA)
        ' query. It is closed at the end of the Try, and again in Finally if an exception left it
        ' open.
        Dim Connessione As New Odbc.OdbcConnection

        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            Dim FunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)
            Dim FunzioniOrdiniProduzione As New PWKernel.FunzioniOrdiniProduzione(Login)

            Dim Fase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione
            Fase = FunzioniOrdiniProduzione.RecuperaFasediProduzione(Connessione, Me.Request("chiavefase"))
            ' A key of zero or less means the phase was not found. The throw goes to the Catch,
            ' which only logs, and this happens before the header is added, so the window gets no
            ' content.
            If Fase.Chiave <= 0 Then
                Throw New Exception("er_RecuperaFasediProduzione-" & Me.Request("chiavefase"))
            End If

            Dim Specifica As New PWKernel.FunzioniOrdiniProduzione.SpecificaProduzione
            Dim SpecificaTecnica As New PWKernel.FunzioniAnagrafiche.SpecificaTecnica
            ' SpecificaTecnica is set in one of three ways. A codicespecifica in the request is
            ' looked up by code. Otherwise, when editing, the stored production specification
            ' supplies the code. In any other case it stays empty, and only the code row is
            ' rendered below.
            If (Me.Request("codicespecifica") & "") <> "" Then
                ' This lookup uses the overload without the open connection, unlike the edit
                ' branch.
                SpecificaTecnica = FunzioniAnagrafiche.RecuperaSpecificaTecnica(Me.Request("codicespecifica"))
                If (SpecificaTecnica.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaSpecificaTecnica_" & Me.Request("codicespecifica"))
                End If
            Else
                If Request("azione") = "modificaspecifica" Then
                    ' When editing, Specifica also supplies the stored Valore and Sequenza that
                    ' the text boxes fall back to.
                    Specifica = FunzioniOrdiniProduzione.RecuperaSpecificaProduzione(Connessione, Me.Request("chiavespecifica"))
                    If Specifica.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaSpecifica_" & Me.Request("chiavespecifica"))
                    End If
                    SpecificaTecnica = FunzioniAnagrafiche.RecuperaSpecificaTecnica(Connessione, Specifica.CodiceSpecifica)
                    If (SpecificaTecnica.Codice & "").Trim = "" Then
                        Throw New Exception("er_RecuperaSpecificaTecnica_" & Specifica.CodiceSpecifica)
                    End If
                End If
            End If

            Dim PosizioneSpecifica As Integer = 0
            ' A numeric sequenza from the request is kept as is. Otherwise a default position is
            ' computed from the sequences already present in the phase. The default is displayed
            ' only when sequenza is blank and the action is not an edit.
            If Not Integer.TryParse((Me.Request("sequenza") & "").Trim, PosizioneSpecifica) Then
                Dim PosPadre As Integer = 0
                Dim QueryPos As String = "SELECT MAX(SEQUENZA) FROM dt_ordprz_fasi_spec WHERE CHIAVEFASE = " & Fase.Chiave
                Dim OdbcCommandPos As New Odbc.OdbcCommand(QueryPos, Connessione)
                Dim Result As Object = OdbcCommandPos.ExecuteScalar()
                ' MAX returns NULL when the phase has no specifications yet, so PosPadre stays 0
                ' and the default becomes 10.
                If Not Result Is DBNull.Value Then PosPadre = Result
                PosPadre = PosPadre + 10
                ' Drops the last digit and appends 0, which rounds down to a multiple of ten after
                ' adding 10. For example, a max of 37 gives 47 and then "4" & "0" = 40, while a
                ' max of 40 gives 50; the string is converted back to Integer implicitly.
                PosPadre = PosPadre.ToString.Substring(0, PosPadre.ToString.Length - 1) & "0"
                PosizioneSpecifica = PosPadre
            End If

            ' The header goes into the window before the detail table, so it appears above it.
            GeneraWindowDatiSpecifiche_Tabella_Intestazione(Window)

            Dim Tabella As New Table
            Tabella.CssClass = "PadTable"
            Tabella.Width = Unit.Percentage(100)
            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.CssClass = "PadCell"

            Dim DettagliTable As New Table
            DettagliTable.CssClass = "WhiteTable"
            DettagliTable.Width = Unit.Percentage(100)
            DettagliTable.CellPadding = 2
            DettagliTable.CellSpacing = 0

            ' UrlClean is later embedded in single-quoted JavaScript strings, so each request
            ' value is JavaScript-encoded rather than URL-encoded.
            Dim UrlClean As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            UrlClean &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            UrlClean &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Me.Request("azione"))
            UrlClean &= "&chiaveordine=" & System.Web.HttpUtility.JavaScriptStringEncode(Me.Request("chiaveordine"))
            UrlClean &= "&chiavefase=" & System.Web.HttpUtility.JavaScriptStringEncode(Me.Request("chiavefase"))
            UrlClean &= "&chiavespecifica=" & System.Web.HttpUtility.JavaScriptStringEncode(Me.Request("chiavespecifica"))
            If Request("azione") = "aggiungispecifica" Then
                ' The fragment closes the JavaScript string literal, concatenates the hidden
                ' field's value and reopens the literal. The chosen code is therefore read when
                ' the script runs, not at render time. The ID is the popup name
                ' RicercaCodiceSpecifica plus _Hidden.
                UrlClean &= "&codicespecifica='+encodeURIComponent($('" & Me.ClientID & "_RicercaCodiceSpecifica_Hidden').value)+'"
            End If
            ' Uses the same condition under which TextValore and TextSequenza are rendered below.
            ' Their client IDs are referenced only when those boxes exist.
            If (SpecificaTecnica.Codice & "") <> "" Then
                UrlClean &= "&valore='+encodeURIComponent($('" & Me.ClientID & "_TextValore').value)+'"
                UrlClean &= "&sequenza='+encodeURIComponent($('" & Me.ClientID & "_TextSequenza').value)+'"
            End If
            GeneraUrl(UrlClean, True, True, False)

            Dim RigaDettagli As New TableRow
            Dim CellaDettagli As New TableCell
            CellaDettagli.CssClass = "BlueCell"
            CellaDettagli.Width = Unit.Percentage(40)
            CellaDettagli.Text = Language.Translate("codicespecifica")
            RigaDettagli.Cells.Add(CellaDettagli)
            CellaDettagli = New TableCell
            CellaDettagli.Width = Unit.Percentage(60)
            ' The search popup is shown when adding, or when azione2 is inseriscispecificatemp.
            ' When editing, the code is fixed and shown as plain text.
            If Me.Request("azione") = "aggiungispecifica" OrElse Me.Request("azione2") = "inseriscispecificatemp" Then
                ' The Container4 and Container5 names match the divs that
                ' GeneraWindowCreaOrdineCambioCodice adds to the control.
                Dim RicercaCodiceSpecifica As New PopUpRicerca.PopupRicerca(Login, "RicercaCodiceSpecifica", _
                                          "an_spetec", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                RicercaCodiceSpecifica.CodeField = "CODICE"
                RicercaCodiceSpecifica.DescriptionField = "DESCRIZIONE"
                RicercaCodiceSpecifica.HighLight = True
                RicercaCodiceSpecifica.Width = Unit.Percentage(90)
                If (Me.Request("codicespecifica") & "") <> "" Then
                    RicercaCodiceSpecifica.Value = Me.Request("codicespecifica")
                End If
                ' Choosing a code first disables the window's key lists. It then re-requests this
                ' window through UrlClean, which now carries codicespecifica, so this method runs
                ' again and renders the type, description, value and sequence rows.
                RicercaCodiceSpecifica.OnChangeValue = _
                    "DeActivateActionKeyList('windowspecifiche');DeActivateFunctionKeyList('toolwindowspecifiche');" & _
                    "AjaxExecute('" & UrlClean & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Me.Request("container2")) & "','POST','windowspecifiche');"
                CellaDettagli.Controls.Add(RicercaCodiceSpecifica)
            Else
                CellaDettagli.Text = Specifica.CodiceSpecifica
            End If
            RigaDettagli.Cells.Add(CellaDettagli)
            DettagliTable.Rows.Add(RigaDettagli)

            ' The remaining rows and the confirm button exist only once a technical specification
            ' has been resolved.
            If (SpecificaTecnica.Codice & "") <> "" Then
                '//TIPO
                RigaDettagli = New TableRow
                CellaDettagli = New TableCell
                CellaDettagli.CssClass = "BlueCell"
                CellaDettagli.Width = Unit.Percentage(40)
                CellaDettagli.Text = Language.Translate("tipoparametro")
                RigaDettagli.Cells.Add(CellaDettagli)
                CellaDettagli = New TableCell
                CellaDettagli.Width = Unit.Percentage(60)

                ' Maps the specification type to a translated label; a type not listed here leaves
                ' the cell empty.
                Select Case SpecificaTecnica.Tipo
                    Case PWKernel.FunzioniAnagrafiche.TipoSpecificaTecnica.Descrittivo
                        CellaDettagli.Text = Language.Translate("descrittivo")
                    Case PWKernel.FunzioniAnagrafiche.TipoSpecificaTecnica.Boolean
                        CellaDettagli.Text = Language.Translate("boolean")
                    Case PWKernel.FunzioniAnagrafiche.TipoSpecificaTecnica.SelezioneMultipla
                        CellaDettagli.Text = Language.Translate("selezionemultipla")
                    Case PWKernel.FunzioniAnagrafiche.TipoSpecificaTecnica.Numerico
                        CellaDettagli.Text = Language.Translate("numerico")
                    Case PWKernel.FunzioniAnagrafiche.TipoSpecificaTecnica.Tabellato
                        CellaDettagli.Text = Language.Translate("tabellato")
                    Case PWKernel.FunzioniAnagrafiche.TipoSpecificaTecnica.Calcolato
                        CellaDettagli.Text = Language.Translate("calcolato")
                    Case PWKernel.FunzioniAnagrafiche.TipoSpecificaTecnica.Forzato
                        CellaDettagli.Text = Language.Translate("forzato")
                    Case PWKernel.FunzioniAnagrafiche.TipoSpecificaTecnica.Ereditato
                        CellaDettagli.Text = Language.Translate("ereditato")
                End Select

                RigaDettagli.Cells.Add(CellaDettagli)
                DettagliTable.Rows.Add(RigaDettagli)

                '//DESCRIZIONE
                RigaDettagli = New TableRow
                CellaDettagli = New TableCell
                CellaDettagli.CssClass = "BlueCell"
                CellaDettagli.Width = Unit.Percentage(40)
                CellaDettagli.Text = Language.Translate("descrizione")
                RigaDettagli.Cells.Add(CellaDettagli)
                CellaDettagli = New TableCell
                CellaDettagli.Width = Unit.Percentage(60)
                CellaDettagli.Text = SpecificaTecnica.Descrizione
                RigaDettagli.Cells.Add(CellaDettagli)
                DettagliTable.Rows.Add(RigaDettagli)

                '//DESCRIZIONE LUNGA
                RigaDettagli = New TableRow
                CellaDettagli = New TableCell
                CellaDettagli.CssClass = "BlueCell"
                CellaDettagli.Width = Unit.Percentage(40)
                CellaDettagli.Text = Language.Translate("descrizionelunga")
                RigaDettagli.Cells.Add(CellaDettagli)
                CellaDettagli = New TableCell
                CellaDettagli.Width = Unit.Percentage(60)
                CellaDettagli.Text = SpecificaTecnica.DescrizioneLunga
                RigaDettagli.Cells.Add(CellaDettagli)
                DettagliTable.Rows.Add(RigaDettagli)

                '//VALORE
                RigaDettagli = New TableRow
                CellaDettagli = New TableCell
                CellaDettagli.CssClass = "BlueCell"
                CellaDettagli.Width = Unit.Percentage(40)
                CellaDettagli.Text = Language.Translate("valore")
                RigaDettagli.Cells.Add(CellaDettagli)
                CellaDettagli = New TableCell
                CellaDettagli.Width = Unit.Percentage(60)
                CellaDettagli.ColumnSpan = 3

                Dim TextValore As New TextBox
                TextValore.ID = "TextValore"
                TextValore.Width = Unit.Percentage(90)
                TextValore.CssClass = "InputRed"
                ' A value in the request takes priority over the stored one. A reload from
                ' VaiWindowSpecifica after a failed save therefore shows what the user typed, not
                ' the database value.
                If (Me.Request("valore") & "").Trim() <> "" Then
                    TextValore.Text = Me.Request("valore")
                ElseIf (Me.Request("azione") & "") = "modificaspecifica" Then
                    TextValore.Text = Specifica.Valore
                End If
                TextValore.MaxLength = 255
                CellaDettagli.Controls.Add(TextValore)
                RigaDettagli.Cells.Add(CellaDettagli)
                DettagliTable.Rows.Add(RigaDettagli)

                '//SEQUENZA
                RigaDettagli = New TableRow
                CellaDettagli = New TableCell
                CellaDettagli.CssClass = "BlueCell"
                CellaDettagli.Width = Unit.Percentage(40)
                CellaDettagli.Text = Language.Translate("sequenza")
                RigaDettagli.Cells.Add(CellaDettagli)
                CellaDettagli = New TableCell
                CellaDettagli.Width = Unit.Percentage(60)
                CellaDettagli.ColumnSpan = 3

                Dim TextSequenza As New TextBox
                TextSequenza.ID = "TextSequenza"
                TextSequenza.Width = Unit.Percentage(90)
                TextSequenza.CssClass = "InputRedRight"
                ' Precedence is request value, then the stored sequence when editing, then the
                ' computed default. For example, adding with no sequenza when the phase's max is
                ' 25 shows 30.
                If (Me.Request("sequenza") & "").Trim() <> "" Then
                    TextSequenza.Text = Me.Request("sequenza")
                ElseIf (Me.Request("azione") & "") = "modificaspecifica" Then
                    TextSequenza.Text = CStr(Specifica.Sequenza)
                Else
                    TextSequenza.Text = CStr(PosizioneSpecifica)
                End If
                ' Filters the box client-side as a number. The server still accepts any text here,
                ' and conversion happens later with CInt.
                TextSequenza.Attributes.Add("onkeyup", "CheckTextBoxValue(this, 'number');")
                TextSequenza.MaxLength = 255
                CellaDettagli.Controls.Add(TextSequenza)
                RigaDettagli.Cells.Add(CellaDettagli)
                DettagliTable.Rows.Add(RigaDettagli)

                '//BOTTONE CONFERMA
                RigaDettagli = New TableRow
                CellaDettagli = New TableCell
                CellaDettagli.ColumnSpan = 2
                CellaDettagli.HorizontalAlign = HorizontalAlign.Right

                Dim TastoInserisci As New HtmlControls.HtmlInputButton
                ' The ID matches the EnterKey assigned in GeneraWindowCreaOrdineCambioCodice, so
                ' Enter acts as this button.
                TastoInserisci.ID = "ButtonConferma"
                TastoInserisci.Attributes.Add("class", "ButtonBlue")
                If (Me.Request("azione") & "") = "modificaspecifica" Then
                    ' The label comes from the Language dictionary when the key exists and falls
                    ' back to the raw key otherwise.
                    If Language.ContainsKey("modifica") Then TastoInserisci.Value = Language("modifica") Else TastoInserisci.Value = "modifica"
                Else
                    If Language.ContainsKey("conferma") Then TastoInserisci.Value = Language("conferma") Else TastoInserisci.Value = "conferma"
                End If
                ' Confirming posts UrlClean plus confermato=true. The target is container3 when
                ' azione2 is non-blank, otherwise container2, which is the same rule used to place
                ' the window.
                TastoInserisci.Attributes.Add("onclick", _
                    "DeActivateActionKeyList('windowspecifiche');DeActivateFunctionKeyList('toolwindowspecifiche');" & _
                    "AjaxExecute('" & UrlClean & "&confermato=true','" & _
                    System.Web.HttpUtility.JavaScriptStringEncode(If((Me.Request("azione2") & "").Trim() <> "", _
                        Me.Request("container3"), _
                        Me.Request("container2"))) & "','POST','windowspecifiche');")
                CellaDettagli.Controls.Add(TastoInserisci)

                RigaDettagli.Cells.Add(CellaDettagli)
                DettagliTable.Rows.Add(RigaDettagli)
            End If

            ' The detail table is nested in a padded outer table before being added below the
            ' header.
            Cella.Controls.Add(DettagliTable)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)

            Connessione.Close()
        Catch ex As Exception
            ' Errors are only logged, and the window keeps whatever controls were already added to
            ' it.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Connessione.State <> ConnectionState.Closed Then
                Connessione.Close()
            End If
        End Try
    End Sub

    '*****************************************************************************************
    '(CONSTRUCTOR) GeneraWindowDatiSpecifiche_Tabella_Intestazione
    ' generazione intestazione
    '*****************************************************************************************
    Private Sub GeneraWindowDatiSpecifiche_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        ' Builds a one-row table with a CSS-classed icon cell of 60 pixels and a translated title
        ' cell.
        Try
            Dim IntestazioneTable As New Table
            IntestazioneTable.CssClass = "WhiteTable"
            IntestazioneTable.Width = Unit.Percentage(100)
            IntestazioneTable.CellPadding = 3
            IntestazioneTable.CellSpacing = 0
            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.Width = Unit.Pixel(60)
            Dim MyDiv As New HtmlControls.HtmlGenericControl("DIV")
            MyDiv.Attributes.Add("Class", "IconDiv CicloProduzione")
            Cella.Controls.Add(MyDiv)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            ' The same title key is used for both adding and editing a specification.
            Cella.Text = Language.Translate("intestazioneaggiungispecifica")
            Riga.Cells.Add(Cella)
            IntestazioneTable.Rows.Add(Riga)
            Window.Controls.Add(IntestazioneTable)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    '*****************************************************************************************
    ' (FUNCTION) ControllaDatiSpecifiche
    ' controlla che tutti i parametri in ingresso siano formalmente validi
    '*****************************************************************************************
    Private Function ControllaDatiSpecifiche() As String
        ' Returns an empty string when the request is valid. Otherwise it returns a message key:
        ' "at_" keys come from missing input and "er_" keys from a missing phase or a failure.
        Dim Connessione As New Odbc.OdbcConnection
        Try
            Dim FunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)

            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            Dim SpecificaTecnica As New PWKernel.FunzioniAnagrafiche.SpecificaTecnica
            ' Adding, or a temporary insert, needs a phase key and a code, and both must exist in
            ' the database. Any other action needs an existing production specification instead.
            If Request("azione") = "aggiungispecifica" OrElse Request("azione2") = "inseriscispecificatemp" Then
                ' Checks run in order and the first failure is returned, so a blank chiavefase
                ' hides a blank codicespecifica.
                If (Request("chiavefase") & "").Trim() = "" Then
                    Return "er_fase"
                ElseIf (Request("codicespecifica") & "").Trim() = "" Then
                    Return "at_codicespecifica"
                ElseIf FunzioniOrdiniProduzione.RecuperaFasediProduzione(Connessione, Request("chiavefase")).Chiave <= 0 Then
                    Throw New Exception("er_RecuperaFasediProduzione_" & Request("chiavefase"))
                End If
                SpecificaTecnica = FunzioniAnagrafiche.RecuperaSpecificaTecnica(Connessione, (Request("codicespecifica") & "").Trim())
                If (SpecificaTecnica.Codice & "").Trim() = "" Then
                    Throw New Exception("er_RecuperaSpecificaTecnica_" & (Request("codicespecifica") & "").Trim())
                End If
            Else
                ' The edit path does not check chiavefase. Its specification is identified only by
                ' chiavespecifica.
                Dim Specifica = FunzioniOrdiniProduzione.RecuperaSpecificaProduzione(Connessione, Request("chiavespecifica"))
                If Specifica.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaSpecificaProduzione_" & Request("chiavespecifica"))
                End If
                SpecificaTecnica = FunzioniAnagrafiche.RecuperaSpecificaTecnica(Connessione, Specifica.CodiceSpecifica)
                If (SpecificaTecnica.Codice & "").Trim() = "" Then
                    Throw New Exception("er_RecuperaSpecificaTecnica_" & Specifica.CodiceSpecifica)
                End If
            End If

            ' A blank value is reported before a blank sequence. For example, if both are empty,
            ' only at_valorenecessario is returned.
            If (Me.Request("valore") & "").Trim = "" Then
                Return "at_valorenecessario"
            End If

            ' Only blankness is checked here. A non-numeric sequenza passes, and CInt then throws
            ' inside InserisciSpecificaFase or ModificaSpecifica, which run their error path.
            If (Me.Request("sequenza") & "").Trim = "" Then
                Return "at_sequenzavuota"
            End If

            ' Early returns skip this Close; Finally closes the connection in that case.
            Connessione.Close()
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Every exception, including the lookup failures thrown above, becomes this single key
            ' after being logged.
            Return "er_ControllaDatiAggiungiFase"
        Finally
            If Connessione.State <> ConnectionState.Closed Then
                Connessione.Close()
            End If
        End Try
    End Function

    '*****************************************************************************************
    '(CONSTRUCTOR) InserisciSpecificaFase
    ' inserisce la specifica della fase
    '*****************************************************************************************
    Private Sub InserisciSpecificaFase()
        Dim Connessione As New Odbc.OdbcConnection
        ' Starts as Nothing, so the Catch can tell whether BeginTransaction was reached before
        ' deciding to roll back.
        Dim Transazione As Odbc.OdbcTransaction = Nothing
        Try
            Dim ChiaveProduzione As Integer

            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            ' The phase read and the insert share one transaction, so commit or rollback covers
            ' both.
            Transazione = Connessione.BeginTransaction

            ' The phase supplies ChiaveOrdine, which the insert needs alongside the phase key.
            Dim Fase = FunzioniOrdiniProduzione.RecuperaFasediProduzione(Connessione, Transazione, Request("chiavefase"))
            If Fase.Chiave <= 0 Then
                Throw New Exception("er_RecuperaFasediProduzione_" & Request("chiavefase"))
            End If

            ' Code and value are trimmed. The sequence is trimmed and converted with CInt, which
            ' throws on non-numeric or out-of-range text, leading to rollback and a window reload.
            ChiaveProduzione = FunzioniOrdiniProduzione.InserisciSpecificaProduzione(Connessione, Transazione, Fase.ChiaveOrdine, _
                                                                                       Fase.Chiave, (Request("codicespecifica") & "").Trim(), _
                                                                                       (Request("valore") & "").Trim(), _
                                                                                       CInt((Request("sequenza") & "").Trim()))

            ' A returned key of zero or less is treated as a failed insert.
            If ChiaveProduzione <= 0 Then
                Throw New Exception("er_InserisciSpecificaProduzione_" & Fase.Chiave)
            End If

            Transazione.Commit()
            Connessione.Close()

            ' After a successful commit, the order sheet is reloaded with no message key.
            VaiSchedaOrdine("")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not Transazione Is Nothing Then
                Transazione.Rollback()
            End If
            ' On failure, the window is re-posted with er_aggiungifase and the user's code, value
            ' and sequence.
            VaiWindowSpecifica("er_aggiungifase")
        Finally
            If Connessione.State <> ConnectionState.Closed Then
                Connessione.Close()
            End If
        End Try
    End Sub

    '*****************************************************************************************
    '(CONSTRUCTOR) ModificaSpecifica
    ' modifica il valore della specifica
    '*****************************************************************************************
    Private Sub ModificaSpecifica()
        Dim Connessione As New Odbc.OdbcConnection
        Dim Transazione As Odbc.OdbcTransaction = Nothing
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Transazione = Connessione.BeginTransaction

            ' Reading the specification inside the transaction confirms it exists before the
            ' update.
            Dim Specifica = FunzioniOrdiniProduzione.RecuperaSpecificaProduzione(Connessione, Transazione, Request("chiavespecifica"))
            If Specifica.Chiave <= 0 Then
                Throw New Exception("er_RecuperaSpecificaProduzione_" & Request("chiavespecifica"))
            End If

            ' Both the value and the sequence are updated. The sequence request value is passed to
            ' CInt without trimming, and a false return is treated as failure.
            If Not FunzioniOrdiniProduzione.AggiornaValoreSpecificaProduzione(Connessione, Transazione, Specifica.Chiave, _
                                                                                (Request("valore") & "").Trim, _
                                                                                CInt(Request("sequenza"))) Then
                Throw New Exception("er_AggiornaValoreSpecificaProduzione_" & Specifica.Chiave)
            End If

            Transazione.Commit()
            Connessione.Close()

            ' A successful edit reports ok_aggiungifase to the order sheet.
            VaiSchedaOrdine("ok_aggiungifase")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not Transazione Is Nothing Then
                Transazione.Rollback()
            End If
            VaiWindowSpecifica("er_aggiungifase")
        Finally
            If Connessione.State <> ConnectionState.Closed Then
                Connessione.Close()
            End If
        End Try
    End Sub

    '*****************************************************************************************
    '(CONSTRUCTOR) EliminaSpecifica
    ' Elimina la specifica selezionata
    '*****************************************************************************************
    Private Sub EliminaSpecifica()
        Try
            ' Deletion uses only the key, with no connection or transaction handled here. CInt
            ' throws on a missing or non-numeric chiavespecifica, which sends control to the
            ' Catch.
            If Not FunzioniOrdiniProduzione.EliminaSpecificaProduzione(CInt(Request("chiavespecifica"))) Then
                Throw New Exception("er_EliminaSpecificaProduzione_" & Me.Request("chiavespecifica"))
            End If

            VaiSchedaOrdine("ok_eliminaspecifica")
        Catch ex As Exception
            ' The order sheet is reloaded with the error key before the exception is logged; both
            ' always run.
            VaiSchedaOrdine("er_eliminaspecifica")
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    '*****************************************************************************************
    '(CONSTRUCTOR) VaiWindowSpecifica
    ' in caso di errore torna indietro alla window precedente
    '*****************************************************************************************
    Private Sub VaiWindowSpecifica(ByVal Informazioni As String)
        Try
            Dim ScriptReload As New HtmlControls.HtmlGenericControl("SCRIPT")
            Dim QueryString As String

            ' app, page, azione and the record keys are concatenated as received. codicespecifica,
            ' valore and sequenza are URL-encoded because they hold free text typed by the user.
            QueryString = "app=" & Request("app")
            QueryString &= "&page=" & Request("page")
            QueryString &= "&azione=" & Request("azione")
            ' Informazioni carries the message key the reloaded window receives, for example
            ' er_aggiungifase.
            QueryString &= "&informazioni=" & Informazioni
            QueryString &= "&chiaveordine=" & Request("chiaveordine")
            QueryString &= "&chiavefase=" & Request("chiavefase")
            QueryString &= "&chiavespecifica=" & Request("chiavespecifica")
            QueryString &= "&codicespecifica=" & System.Web.HttpUtility.UrlEncode(Request("codicespecifica") & "")
            QueryString &= "&valore=" & System.Web.HttpUtility.UrlEncode(Request("valore") & "")
            QueryString &= "&sequenza=" & System.Web.HttpUtility.UrlEncode(Request("sequenza") & "")
            GeneraUrl(QueryString, True, True, False)

            ' A script element added to this control calls AjaxExecute with the rebuilt query
            ' string. Its target is always container2, unlike the confirm button, which switches
            ' to container3 when azione2 is set.
            ScriptReload.InnerHtml = "AjaxExecute('" & QueryString & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Me.Request("container2")) & "','POST');"
            Me.Controls.Add(ScriptReload)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    '*****************************************************************************************
    ' GeneraWindowCreaOrdineCambioCodice
    ' Gestione window specifiche
    '*****************************************************************************************
    Private Sub GeneraWindowCreaOrdineCambioCodice()
        Try
            ' The window is placed in container3 when azione2 is non-blank, otherwise in
            ' container2, matching the confirm button's target.
            Dim SpecificheWindow As New WebWindow.WebWindow(Login, "windowodpcambiocodice", True, If((Request("azione2") & "").Trim() <> "", _
                                                                                Me.Request("container3"), _
                                                                                Me.Request("container2")))

            SpecificheWindow.Title = Language.Translate("specifiche")
            SpecificheWindow.Width = 800
            SpecificheWindow.Height = 375
            ' Closing the window disables the two keyboard lists registered below under this
            ' window's names.
            SpecificheWindow.OnCloseWindow = _
                "DeActivateActionKeyList('windowodpcambiocodice');" & _
                "DeActivateFunctionKeyList('toolwindowodpcambiocodice');"

            ' The window content is built before the window is added to the control tree.
            GeneraWindowCreaOrdineCambioCodice_Tabella(SpecificheWindow)

            Me.Controls.Add(SpecificheWindow)

            Dim ButtonList As New KeyboardButtonsListAction()
            ' Enter is bound to the ButtonConferma client ID, so pressing it confirms the form.
            ButtonList.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim Shortcuts As New KeyboardManager(Login, ButtonList, "windowodpcambiocodice")
            Me.Controls.Add(Shortcuts)

            Dim ButtonListF As New KeyboardButtonsListFunction()
            ' The function-key list is registered with no keys assigned here.
            Dim ShortcutsF As New KeyboardManager(Login, ButtonListF, "toolwindowodpcambiocodice")
            Me.Controls.Add(ShortcutsF)

            ' Container4 and Container5 host the popup search, under the same names passed to
            ' PopupRicerca in GeneraWindowDatiSpecifiche_Tabella.
            Dim ContainerPopUp4 As New HtmlControls.HtmlGenericControl("DIV")
            ContainerPopUp4.ID = "Container4"
            Me.Controls.Add(ContainerPopUp4)

            Dim ContainerPopUp4b As New HtmlControls.HtmlGenericControl("DIV")
            ContainerPopUp4b.ID = "Container5"
            Me.Controls.Add(ContainerPopUp4b)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

End Class
