' Builds the SQL filter for the sales-invoice search and renders the first cell of each result
' row, both driven by the request, the Login session, ModVisualizza and the settings dictionaries.
' CreaStringWhere starts from a company-and-empty-status condition and appends one " AND ..."
' clause for each filled search field, enabled feature or parameter, plus the always-present
' PREFATTURA clause. It returns the condition without the WHERE keyword, or Nothing after logging
' any error. StampaTabella_Dati_CascadeMenu reads the record the caller's enumerator is positioned
' on. Depending on the display mode, it fills the cell with a selection checkbox keyed by CHIAVE
' or with an actions button linked to a cascade menu of view, edit and PDF commands.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Globalization
Imports TelnoVan.Extensions

Partial Public Class RicercaFatture
    Inherits System.Web.UI.UserControl


#Region " Funzioni proprietarie "
    ''' <summary>
    ''' AgentiAutorizzati and ListaCausaliTrasf are comma-separated code lists that are turned into
    ''' quoted IN lists. DBData is used only to look up the authorised elements. Callers must handle
    ''' a Nothing result, which is returned whenever any step throws.
    ''' </summary>
    Private Function CreaStringWhere(ByRef DBData As Odbc.OdbcConnection, ByVal AgentiAutorizzati As String, ByVal ListaCausaliTrasf As String) As String
        Try
            Dim StringaWhere As String

            ' Base condition: rows with no company or the logged-in company, and with a blank
            ' status. Every later clause is appended with a leading AND, so this base must stay
            ' first.
            StringaWhere = "" & _
                " (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND " & _
                " (STATO IS NULL OR STATO='')"

            ' findcausale is split on commas and each code is quoted with its single quotes
            ' doubled. For example, "A,,B" yields " AND CAUSALE IN ( 'A','','B') ", so an empty
            ' item still produces an empty-string code.
            If (Request("findcausale") & "") <> "" Then
                StringaWhere &= " AND CAUSALE IN ( "
                For Each causale As String In Request("findcausale").ToString.Split(",")
                    StringaWhere &= "'" & causale.Replace("'", "''") & "',"
                Next
                ' Split always returns at least one element, so there is always one trailing comma
                ' to strip before closing the list.
                StringaWhere = StringaWhere.TrimEnd(",")
                StringaWhere &= ") "
            End If

            ' Partial match: the number is wrapped in % on both sides after passing through
            ' Utility.ValidateString in CONTIENE mode.
            If (Request("findnumerofattura") & "").Trim <> "" Then
                StringaWhere &= " AND NUMEROFATTURA LIKE '%" & Utility.ValidateString((Request("findnumerofattura") & "").Trim, TelnoVan.TelnoVan.MatchType.CONTIENE) & "%'"
            End If

            ' Intestatario, billing customer and shipping customer are exact matches on the
            ' trimmed value, with single quotes doubled.
            If (Request("findclieint") & "").Trim <> "" Then
                StringaWhere &= " AND INTESTATARIO = '" & (Request("findclieint") & "").Trim.Replace("'", "''") & "'"
            End If

            If (Request("findcliefatt") & "").Trim <> "" Then
                StringaWhere &= " AND CLIENTEFATTURAZIONE = '" & (Request("findcliefatt") & "").Trim.Replace("'", "''") & "'"
            End If

            If (Request("findcliesped") & "").Trim <> "" Then
                StringaWhere &= " AND RIFCLIESPED='" & (Request("findcliesped") & "").Trim.Replace("'", "''") & "'"
            End If

            ' The same text is matched against address, postal code or locality of an_enti_indi.
            ' The three OR'd subqueries sit inside one outer parenthesis, so the OR does not break
            ' the surrounding AND chain.
            If (Request("findindirizzospedizione") & "").Trim <> "" Then
                StringaWhere &= " AND (INDIRIZZOCLIESPED IN " & _
                                  "(SELECT CODICE FROM an_enti_indi WHERE INDIRIZZO LIKE '%" & Utility.ValidateString((Request("findindirizzospedizione") & "").Trim, TelnoVan.TelnoVan.MatchType.CONTIENE) & "%') OR"
                StringaWhere &= " INDIRIZZOCLIESPED IN " & _
                                 "(SELECT CODICE FROM an_enti_indi WHERE CAP LIKE '%" & Utility.ValidateString((Request("findindirizzospedizione") & "").Trim, TelnoVan.TelnoVan.MatchType.CONTIENE) & "%') OR "
                StringaWhere &= " INDIRIZZOCLIESPED IN " & _
                                 "(SELECT CODICE FROM an_enti_indi WHERE LOCALITA LIKE '%" & Utility.ValidateString((Request("findindirizzospedizione") & "").Trim, TelnoVan.TelnoVan.MatchType.CONTIENE) & "%')) "
            End If

            ' Boolean.Parse throws on any value other than True/False, which sends the whole
            ' method to the catch and makes it return Nothing. The comma list of authorised
            ' elements becomes a quoted list, e.g. "C1,C2" gives IN ('C1','C2').
            If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") AndAlso Boolean.Parse((ListaFunzioni("VISUALIZZASOLOAUTORIZZATI") & "").Trim) Then
                If Login.ElementoCollegato <> "" Then
                    Dim ElementiAutorizzati As String = FunzioniElementi.RecuperaElementiAutorizzati(DBData, Login.ElementoCollegato)
                    StringaWhere &= " AND INTESTATARIO IN ('" & ElementiAutorizzati.Replace(",", "','") & "') "
                Else
                    'Ho la visualizzazione riservata, quindi se non ho un elemento collegato non visualizzo nulla
                    StringaWhere &= " AND INTESTATARIO =''"
                End If
            End If

            ' Unlike findcliefatt above, this is a partial LIKE match on the same column, and both
            ' filters can apply together.
            If (Request("findclientefatturazione") & "").Trim <> "" Then
                StringaWhere &= " AND CLIENTEFATTURAZIONE LIKE '%" & Utility.ValidateString((Request("findclientefatturazione") & "").Trim, TelnoVan.TelnoVan.MatchType.CONTIENE) & "%'"
            End If

            ' Once Utility.IsDate accepts the text, it is appended unquoted and unchanged as the
            ' lower bound. The upper bound below works the same way, and both bounds are
            ' inclusive.
            If Utility.IsDate((Request("finddatacreazioneinizio") & "").Trim) Then
                StringaWhere &= " AND DATAFATTURA >= " & (Request("finddatacreazioneinizio") & "").Trim
            End If

            If Utility.IsDate((Request("finddatacreazionefine") & "").Trim) Then
                StringaWhere &= " AND DATAFATTURA <= " & (Request("finddatacreazionefine") & "").Trim
            End If

            ' Archived, mailed, payment progress and payment outcome are exact matches on the
            ' trimmed value after Utility.ValidateString.
            If (Request("finddocarchiviato") & "").Trim <> "" Then
                StringaWhere &= " AND STAMPATO = '" & Utility.ValidateString((Request("finddocarchiviato") & "").Trim, TelnoVan.TelnoVan.MatchType.CONTIENE) & "'"
            End If

            If (Request("findinviomail") & "").Trim <> "" Then
                StringaWhere &= " AND INVIATO = '" & Utility.ValidateString((Request("findinviomail") & "").Trim, TelnoVan.TelnoVan.MatchType.CONTIENE) & "'"
            End If

            If (Request("findstatopagamento") & "").Trim <> "" Then
                StringaWhere &= " AND AVANZAMENTOPAGAMENTO = '" & Utility.ValidateString((Request("findstatopagamento") & "").Trim, TelnoVan.TelnoVan.MatchType.CONTIENE) & "'"
            End If

            If (Request("findesitopagamento") & "").Trim <> "" Then
                StringaWhere &= " AND ESITOPAGAMENTO = '" & Utility.ValidateString((Request("findesitopagamento") & "").Trim, TelnoVan.TelnoVan.MatchType.CONTIENE) & "'"
            End If

            ' The empty, normale and fatturazioneelettronica modes filter on e-invoice status.
            ' Contabilita filters on accounting transfer instead, and any other mode adds neither
            ' clause.
            If (ModVisualizza & "").Trim = "" OrElse _
                (ModVisualizza & "").Trim = "normale" OrElse _
                (ModVisualizza & "").Trim = "fatturazioneelettronica" Then

                Dim StatoFattEle As Integer
                ' A non-numeric status is dropped silently by TryParse. For example, "3" gives "
                ' AND STATOFATTELETTRONICA = 3", while "abc" adds nothing.
                If (Request("findstatofattele") & "").Trim <> "" AndAlso _
                    Integer.TryParse((Request("findstatofattele") & "").Trim, NumberStyles.Integer, CultureInfo.InvariantCulture, StatoFattEle) Then
                    StringaWhere &= " AND STATOFATTELETTRONICA = " & StatoFattEle.ToString(CultureInfo.InvariantCulture)
                End If
            ElseIf (ModVisualizza & "").Trim = "contabilita" Then
                Dim StatoCont As Integer
                If (Request("findstatocont") & "").Trim <> "" AndAlso _
                    Integer.TryParse((Request("findstatocont") & "").Trim, NumberStyles.Integer, CultureInfo.InvariantCulture, StatoCont) Then
                    StringaWhere &= " AND SENTCONTABILITA = " & StatoCont.ToString(CultureInfo.InvariantCulture)
                End If

                ' This check only tests for a non-empty value, so even a non-numeric findstatocont
                ' restricts the rows to the transferable causali. For example, "V1,V2" gives IN
                ' ('V1','V2').
                If (Request("findstatocont") & "").Trim <> "" Then
                    StringaWhere &= " AND CAUSALE IN ('" & ListaCausaliTrasf.Replace(",", "','") & "')"
                End If
            End If

            ' Only the prefatture section shows pre-invoices and restricts them by agent. Every
            ' other section forces PREFATTURA=0, so the two lists never share rows.
            If (Request("sezione") & "").Trim = "prefatture" Then
                StringaWhere &= " AND PREFATTURA=1"

                If AgentiAutorizzati <> "" Then
                    StringaWhere &= " AND AGENTE IN ('" & AgentiAutorizzati.Replace(",", "','") & "')"
                End If

            Else
                StringaWhere &= " AND PREFATTURA=0"
            End If

            ' The date must parse exactly as eight digits in year-month-day order. It is rewritten
            ' with slashes and compared with DATACREAZIONE reduced to its date part. Text that
            ' Utility.IsDate accepts but ParseExact rejects throws, and the method then returns
            ' Nothing.
            If ListaParametri.ContainsKey("FILTAGGT_DATACREAZIONE") AndAlso Boolean.Parse(ListaParametri("FILTAGGT_DATACREAZIONE")) Then
                If Utility.IsDate((Request("finddatacreazione") & "").Trim) Then
                    StringaWhere &= " AND " & Utility.SQL_DateTimeToDate("DATACREAZIONE") & " = '" & DateTime.ParseExact((Request("finddatacreazione") & "").Trim, "yyyyMMdd", New DateTimeFormatInfo).ToString("yyyy/MM/dd") & "'"
                End If
            End If

            ' Here the raw request value is passed on without trimming, unlike most other fields.
            If ListaParametri.ContainsKey("FILTAGGT_USERCREAZIONE") AndAlso Boolean.Parse(ListaParametri("FILTAGGT_USERCREAZIONE")) Then
                If (Request("cercautcreazione") & "") <> "" Then
                    StringaWhere &= " AND USERCREAZIONE='" & Utility.ValidateString(Request("cercautcreazione"), TelnoVan.TelnoVan.MatchType.CONTIENE) & "'"
                End If
            End If

            ' GetFlag returns False when the parameter is missing. IsNotEmpty decides whether the
            ' association filter is added.
            If ListaParametri.GetFlag("FILTAGGT_ASSOCIAZIONE", False) Then
                If Request("cercaassociazione").IsNotEmpty Then
                    StringaWhere &= " AND ASSOCIAZIONE='" & Utility.ValidateString(Request("cercaassociazione"), TelnoVan.TelnoVan.MatchType.CONTIENE) & "'"
                End If
            End If

            If (Request("itaest") & "").Trim <> "" Then
                ' The string is compared with integer cases, so "1" matches Case 1. Values 1 and 2
                ' select same country or different country from the company. Values 3 and 4 select
                ' foreign EU or foreign non-EU countries through an_nazioni. Any other number adds
                ' nothing.
                Select Case (Request("itaest") & "").Trim
                    Case 1
                        StringaWhere &= " AND NAZIONE=" & Login.NazioneAzienda
                    Case 2
                        StringaWhere &= " AND NAZIONE<>" & Login.NazioneAzienda
                    Case 3
                        StringaWhere &= " AND NAZIONE IN " & _
                                         "(SELECT CODICE FROM an_nazioni WHERE UE=1 AND CODICE<>'" & Login.NazioneAzienda & "') "
                    Case 4
                        StringaWhere &= " AND NAZIONE IN " & _
                                                 "(SELECT CODICE FROM an_nazioni WHERE UE=0 AND CODICE<>'" & Login.NazioneAzienda & "') "
                End Select
            End If

            ' Keeps only invoices with at least one row whose warehouse belongs to the company, or
            ' to no company, and to one of the configured warehouse groups. The comma list is
            ' turned into a quoted IN list.
            If ListaFunzioniImpostazioniPegaso.ContainsKey("GRUPMAGAABILITATI_CICLOATTIVO") AndAlso (ListaFunzioniImpostazioniPegaso("GRUPMAGAABILITATI_CICLOATTIVO") & "").Trim <> "" Then
                StringaWhere &= " AND CHIAVE IN (SELECT CHIAVEFATTURA FROM dt_fatven_rows WHERE " & _
                                                 "MAGAZZINO IN (SELECT CODICE FROM an_magazzini WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND " & _
                                                               "CODICEGRUPPO IN ('" & Utility.ValidateString((ListaFunzioniImpostazioniPegaso("GRUPMAGAABILITATI_CICLOATTIVO") & "").Trim.Replace(",", "','"), TelnoVan.TelnoVan.MatchType.CONTIENE) & "')))"
            End If

            Return StringaWhere
        Catch ex As Exception
            ' Any failure is logged for the current user, and Nothing replaces a partial
            ' condition.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds exactly one cell to Row, even when an error occurs. RigheDati must already be
    ''' positioned on a record whose fields are read by name. ObjCausale and ListaCausaliFattEle are
    ''' consulted only in the fatturazioneelettronica mode.
    ''' </summary>
    Private Sub StampaTabella_Dati_CascadeMenu(ByRef Row As TableRow, ByVal RigheDati As IEnumerator, ByVal AgentiAutorizzati As String, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita, ByVal ListaCausaliTrasf As String, ByVal ListaCausaliFattEle As ArrayList, ByVal ObjCausaleFiscale As PWKernel.FunzioniAnagrafiche.CausaleContabile)
        Dim cella As New TableCell
        Try

            ' Narrow centred column, shared by every mode.
            cella.Width = Unit.Percentage(2)
            cella.HorizontalAlign = HorizontalAlign.Center
            ' Every selectable mode marks its checkbox the same way: the ID and the chiavifatture
            ' attribute are both set to the invoice key.
            If (ModVisualizza & "") = "inviodocumenti" Then
                Dim checkbox As New HtmlInputCheckBox
                checkbox.ID = RigheDati.Current("CHIAVE")
                checkbox.Attributes.Add("chiavifatture", RigheDati.Current("CHIAVE"))
                cella.Controls.Add(checkbox)
            ElseIf (ModVisualizza & "") = "emettiscadenze" Then
                ' For issuing due dates, only invoices whose payment progress is "N" can be
                ' selected.
                If (RigheDati.Current("AVANZAMENTOPAGAMENTO") & "").trim = "N" Then
                    Dim checkbox As New HtmlInputCheckBox
                    checkbox.ID = RigheDati.Current("CHIAVE")
                    checkbox.Attributes.Add("chiavifatture", RigheDati.Current("CHIAVE"))
                    cella.Controls.Add(checkbox)
                End If
            ElseIf (ModVisualizza & "") = "contabilita" Then
                ' Only invoices not yet sent to accounting whose causale is in ListaCausaliTrasf
                ' get a checkbox. The commas on both sides force whole-code matching. With the
                ' list "V1,V10", causale "V1" matches ",V1," but causale "V" does not.
                If RigheDati.Current("SENTCONTABILITA") = False Then
                    If (RigheDati.Current("CAUSALE") & "").Trim <> "" AndAlso ("," & ListaCausaliTrasf & ",").Contains("," & (RigheDati.Current("CAUSALE") & "").Trim & ",") Then
                        Dim checkbox As New HtmlInputCheckBox
                        checkbox.ID = RigheDati.Current("CHIAVE")
                        checkbox.Attributes.Add("chiavifatture", RigheDati.Current("CHIAVE"))
                        cella.Controls.Add(checkbox)
                    End If
                End If

                'colonna per selezionare le fatture per la fatturazione elettronica
            ElseIf (ModVisualizza & "").Trim = "fatturazioneelettronica" Then

                ' Invoices in any of these five e-invoice states get no checkbox.
                If RigheDati.Current("STATOFATTELETTRONICA") <> PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.CONSERVATO AndAlso _
                    RigheDati.Current("STATOFATTELETTRONICA") <> PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.CONSERVAZIONE_IN_ATTESA_DI_CONFERMA AndAlso _
                    RigheDati.Current("STATOFATTELETTRONICA") <> PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.CONSERVAZIONE_ERRORE AndAlso _
                    RigheDati.Current("STATOFATTELETTRONICA") <> PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.VUOTO AndAlso _
                    RigheDati.Current("STATOFATTELETTRONICA") <> PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.COMMESSA_ANNULLO_CONSERVAZIONE Then

                    If ListaCausaliFattEle.Contains((ObjCausale.Codice & "").Trim) Then

                        If (RigheDati.Current("INTESTATARIO") & "").Trim <> "" Then
                            Dim objEntePr As PWKernel.FunzioniElementi.AnagraficaElementi

                            ' The holder's master data is loaded with its default addresses. An
                            ' empty Codice means it was not found, and the throw lands in the
                            ' catch, which logs it and still adds an empty cell.
                            objEntePr = FunzioniElementi.PrelevaAnagraficaElementi((RigheDati.Current("INTESTATARIO") & "").Trim, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Predefiniti, False, True, False, False, False)

                            If (objEntePr.Codice & "").Trim = "" Then
                                Throw New Exception("er_PrelevaAnagraficaElementi_" & RigheDati.Current("INTESTATARIO"))
                            End If

                            'se l'elemento è un privato (non una pubblica amministrazione) visualizzo il checkbox
                            If objEntePr.AttributiFinanziari.PaPr <> PWKernel.FunzioniElementi.PaPr.PA Then
                                Dim checkbox As New HtmlInputCheckBox
                                checkbox.ID = RigheDati.Current("CHIAVE")
                                checkbox.Attributes.Add("chiavifatture", RigheDati.Current("CHIAVE"))
                                cella.Controls.Add(checkbox)
                            End If
                        End If
                    End If
                End If
            Else

                ' In any other mode, the cell holds an actions button. The button ID ButtonMenu_
                ' and the menu ID Menu_ both embed the key, so they stay unique per row as long as
                ' keys are unique.
                Dim ButtonMenuCommessa As New HtmlInputButton
                ButtonMenuCommessa.ID = "ButtonMenu_" & RigheDati.Current("CHIAVE")
                ButtonMenuCommessa.Attributes.Add("class", "ButtonDownload")

                Dim NomeLanguage As String = ""
                ' Every label follows the same pattern: take the text from Language, or fall back
                ' to the key itself.
                If Language.ContainsKey("azioni") Then
                    NomeLanguage = Language("azioni")
                Else
                    NomeLanguage = "azioni"
                End If

                Dim CascadeMenu As New ControlliGrafici.CascadeMenu(Login, "Menu_" & RigheDati.Current("CHIAVE"), Me.ClientID, True, False, NomeLanguage, 0)

                'APRI SCHEDA DOCUMENTO
                Dim UrlScheda As String = "app=" & Request("app")
                ' Points to the document card, page 6, for this invoice. The same query string
                ' serves the view and edit entries, which differ only in modalitascheda.
                UrlScheda &= "&page=6"
                UrlScheda &= "&chiavefattura=" & RigheDati.Current("CHIAVE")
                UrlScheda &= "&provenienza=ricercaxtestata"
                GeneraUrl(UrlScheda, True, True, True, True, True)

                If Language.ContainsKey("visualizzafattura") Then
                    NomeLanguage = Language("visualizzafattura")
                Else
                    NomeLanguage = "visualizzafattura"
                End If


                ' Opens the card read-only in the current window; the next entry opens it through
                ' Utility.CreaScriptCambioTab.
                CascadeMenu.AddButton(
                    "window.location.href = 'default.aspx?" & UrlScheda & "&modalitascheda=visualizza';",
                    "ButtonAccept", NomeLanguage, ControlliGrafici.CascadeMenu.Direzione.Destra)


                If Language.ContainsKey("visualizzafatturainnuovascheda") Then
                    NomeLanguage = Language("visualizzafatturainnuovascheda")
                Else
                    NomeLanguage = "visualizzafatturainnuovascheda"
                End If

                CascadeMenu.AddButton(
                    Utility.CreaScriptCambioTab("default.aspx?" & UrlScheda & "&modalitascheda=visualizza", ""),
                    "ButtonAccept", NomeLanguage, ControlliGrafici.CascadeMenu.Direzione.Destra)

                'MODIFICA DOCUMENTO
                If AgentiAutorizzati = "" OrElse ("," & AgentiAutorizzati & ",").Contains("," & RigheDati.Current("AGENTE") & ",") Then
                    ' Editing is offered only when the record is not in use, or is in use by this
                    ' same session. The enclosing agent check uses the same comma-wrapping as the
                    ' causale test, and an empty list allows every agent.
                    If Not RigheDati.Current("INUSE") OrElse (RigheDati.Current("INUSE") AndAlso RigheDati.Current("USERINUSE") & "" = Login.SessionID) Then
                        If Language.ContainsKey("modificafattura") Then
                            NomeLanguage = Language("modificafattura")
                        Else
                            NomeLanguage = "modificafattura"
                        End If


                        CascadeMenu.AddButton(
                            "window.location.href = 'default.aspx?" & UrlScheda & "&modalitascheda=modifica';",
                            "ButtonModify", NomeLanguage, ControlliGrafici.CascadeMenu.Direzione.Destra)


                        If Language.ContainsKey("modificafatturainnuovascheda") Then
                            NomeLanguage = Language("modificafatturainnuovascheda")
                        Else
                            NomeLanguage = "modificafatturainnuovascheda"
                        End If

                        CascadeMenu.AddButton(
                            Utility.CreaScriptCambioTab("default.aspx?" & UrlScheda & "&modalitascheda=modifica", ""),
                            "ButtonModify", NomeLanguage, ControlliGrafici.CascadeMenu.Direzione.Destra)

                    End If
                End If

                ' The PDF entry appears only when STAMPATO parses as True. An empty or non-boolean
                ' value makes Boolean.Parse throw, and the catch then adds the cell without the
                ' button.
                If Boolean.Parse(RigheDati.Current("STAMPATO") & "") Then

                    ' UrlScheda is rebuilt from scratch for the archived-PDF action on page 3,
                    ' rather than extended from the card URL.
                    UrlScheda = "app=" & Request("app")
                    UrlScheda &= "&page=3"
                    UrlScheda &= "&chiavefattura=" & RigheDati.Current("CHIAVE")
                    UrlScheda &= "&azione=docarchiviatopdf"
                    GeneraUrl(UrlScheda, True, True, True, True, True)


                    If Language.ContainsKey("pdf") Then
                        NomeLanguage = Language("pdf")
                    Else
                        NomeLanguage = "PDF"
                    End If

                    ' container2 is JavaScript-encoded before it is placed inside the quoted
                    ' AjaxExecute arguments.
                    CascadeMenu.AddButton(
                        "AjaxExecute('" & UrlScheda & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');",
                        "ButtonFilePdf", NomeLanguage, ControlliGrafici.CascadeMenu.Direzione.Destra)

                End If


                ' The menu is added to the user control, not to the cell. It is then bound to a
                ' left click on the button, opening to the right.
                Controls.Add(CascadeMenu)
                CascadeMenu.LinkToControl(ButtonMenuCommessa, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Destra, False)
                cella.Controls.Add(ButtonMenuCommessa)

            End If
            Row.Cells.Add(cella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The index check adds the cell only if it is not already in the row, so the row keeps
            ' its column count after an error.
            If Row.Cells.GetCellIndex(cella) < 0 Then Row.Cells.Add(cella)
        End Try
    End Sub


#End Region
End Class
