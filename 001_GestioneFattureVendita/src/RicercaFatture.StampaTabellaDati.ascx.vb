' Builds the paged grid of sales invoice headers for RicercaFatture. A count query over
' vl_fatven_head_enti sets TotalPage. One page of rows is then read, using the filter from
' CreaStringWhere, the order from CreaStringOrder and the page window from Utility.SQL_Paginate.
' Each row becomes a TableRow of lock, number, reason, date, party, amount and status cells, and
' StampaTabella_Dati_CascadeMenu then adds its menu using the reason records resolved for that
' row. Which cells appear, and how wide they are, depends on the sezione request value,
' ModVisualizza and the ListaFunzioni, ListaParametri, ListaModuliScadenziari and
' ListaTipiDocAutorizzati settings, while one ODBC connection serves every query and lookup.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PWKernel


Partial Public Class RicercaFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Returns Nothing rather than a partial table when anything fails, including a reason record
    ''' that cannot be found or a settings value that Boolean.Parse rejects, so callers must test
    ''' for Nothing before placing the table on the page.
    ''' </summary>
    Private Function StampaTabella_Dati() As Table

        ' Declared before the Try so the Finally block can still reach it and close it when an
        ' exception leaves it open.
        Dim cn2 As New OdbcConnection

        Try

            cn2.ConnectionString = Login.DBAziendaString
            cn2.Open()

            ' Set again for every row; it records whether a configured double-click mode was
            ' attached to the number cell, so the default view link is added only when none was.
            Dim flagClick As Boolean = False

            Dim TabEL As New Table
            TabEL.CellPadding = 0
            TabEL.CellSpacing = 0
            TabEL.CssClass = "CoolGridSmall"

            Dim ToolTips As String = ""
            Dim Chk As HtmlControls.HtmlInputCheckBox = Nothing

            ' istanzio variabili per ricerca / lettura causali e causali contabili.
            Dim hCausali As New Hashtable
            Dim hCausaliContabili As New Hashtable
            Dim rCausale As New PWKernel.FunzioniAnagrafiche.CausaleVendita
            Dim rCausaleContabile As New PWKernel.FunzioniAnagrafiche.CausaleContabile

            Dim UtenteAgenteAutorizzatoForzato As String

            'Controllo se c'è un utente agente autorizzato forzato
            'se è presente lo uso per tutto il resto del metodo
            UtenteAgenteAutorizzatoForzato = ""
            ' AUTORIZZATUTTIAGENTI wins over AGENTIAUTORIZZATI: when it parses to True, the list
            ' is ignored even if present. The value must be text Boolean.Parse accepts ("True" or
            ' "False" in any case); otherwise the exception makes the whole table Nothing.
            If ListaFunzioni.ContainsKey("AUTORIZZATUTTIAGENTI") = True AndAlso Boolean.Parse(ListaFunzioni.Item("AUTORIZZATUTTIAGENTI")) Then
                ' Lascia la UtenteAgenteAutorizzatoForzato vuota in quanto tutti i dati dovranno essere visualizzati
            Else
                If ListaFunzioni.ContainsKey("AGENTIAUTORIZZATI") = True AndAlso ListaFunzioni.Item("AGENTIAUTORIZZATI") <> "" Then
                    ' A comma-separated list of agent codes, used both to filter the query through
                    ' CreaStringWhere and to decide per row whether edit mode may be offered.
                    UtenteAgenteAutorizzatoForzato = ListaFunzioni.Item("AGENTIAUTORIZZATI")
                End If
            End If


            ' Loaded once before the loop. The transferable reason codes feed both the WHERE
            ' clause and the cascade menu; the electronic-invoice reason list feeds only the menu.
            Dim StrCodiciCausaliTrasferibili As String = FunzioniContabilita.RecuperaCausaliTrasferibili(cn2, PWKernel.FunzioniAnagrafiche.TipoCausale.Vendita)
            Dim listaCausaliFE = FunzioniAnagrafiche.RecuperaListaCausaliFattEle(cn2)

            Dim TotRighe As Integer = 0
            ' The same filter text serves the count and the page query, so TotalPage agrees with
            ' the rows that paging can reach.
            Dim StrWhere As String = CreaStringWhere(cn2, UtenteAgenteAutorizzatoForzato, StrCodiciCausaliTrasferibili)
            Dim StrSql As String = "SELECT COUNT(*) FROM vl_fatven_head_enti WHERE " & StrWhere
            Dim cmd As New OdbcCommand(StrSql, cn2)
            ' The scalar is passed through text, then Long, then Integer, so a count above
            ' Integer.MaxValue overflows in CInt and ends in the catch.
            TotRighe = CInt(Long.Parse(CStr(cmd.ExecuteScalar)))
            ' Division gives a Double that is rounded up. For example, 45 matching rows at 20 per
            ' page gives 2.25, which becomes 3 pages, and zero rows give 0 pages.
            TotalPage = Math.Ceiling(TotRighe / NumeroRighePerPagina)

            ' The order is appended before the paging text, so every page is cut from the same
            ' ordering. CreaStringOrder always ends with CHIAVE, which keeps rows with equal sort
            ' values from swapping pages between requests.
            StrSql = "SELECT * FROM vl_fatven_head_enti WHERE " & StrWhere & CreaStringOrder()
            StrSql = StrSql + Utility.SQL_Paginate(ActualPage, NumeroRighePerPagina)
            Dim da As New OdbcDataAdapter(StrSql, cn2)
            Dim dt As New DataTable
            da.Fill(dt)

            ' Riga is typed Object, so every Item access below is late-bound and column names and
            ' value types are checked only at run time.
            For Each Riga As Object In dt.Rows

                ToolTips = ""

                ' inizio nbCella numero scheda con link e menu cascade
                Dim Link As String

                ' The invoice card link carries page 6, the invoice key and
                ' provenienza=ricercaxtestata. After GeneraUrl it is reused by every double-click
                ' handler on the number cell, with only modalitascheda added.
                Link = "app=" & Request("app")
                Link = Link & "&page=6"
                Link = Link & "&chiavefattura=" & Riga.Item("CHIAVE")
                Link = Link & "&provenienza=ricercaxtestata"
                GeneraUrl(Link)

                ' recupero tabcausali contabili per verificare la descrizione
                rCausaleContabile = New PWKernel.FunzioniAnagrafiche.CausaleContabile
                ' New empty records for each row, so a row without CAUSALE neither shows nor
                ' passes to the menu the reason of the previous row.
                rCausale = New PWKernel.FunzioniAnagrafiche.CausaleVendita

                Dim hr As New TableRow

                ' nbCella di blocco del record in uso
                Dim C2 As New TableCell
                C2.Width = Unit.Percentage(2)
                C2.VerticalAlign = VerticalAlign.Top

                ' The lock icon appears only when the row is in use by a different session. A row
                ' locked by the current session gets an empty cell and can still be offered in
                ' edit mode below. The & "" turns a DBNull USERINUSE into empty text.
                If Riga.Item("INUSE") AndAlso Riga.Item("USERINUSE") & "" <> Login.SessionID Then
                    Dim Bottone As New HtmlControls.HtmlGenericControl("DIV")
                    Bottone.Attributes.Add("class", "ButtonLockAnimato")
                    Dim UrlPerDiv As String = "app=" & Request("app")
                    UrlPerDiv = UrlPerDiv & "&page=3"
                    UrlPerDiv = UrlPerDiv & "&azione=informazionirecordlock"
                    ' The locking user's code is encrypted with this session's id and then
                    ' URL-encoded. The info view loads into the container named by the container3
                    ' request value.
                    UrlPerDiv = UrlPerDiv & "&usercode=" & HttpUtility.UrlEncode(Utility.SessionCryptData(Session.SessionID, Riga.Item("USERINUSE") & ""))
                    Bottone.Attributes.Add("onclick", "AjaxExecute('" + System.Web.HttpUtility.JavaScriptStringEncode(UrlPerDiv) + "','" + System.Web.HttpUtility.JavaScriptStringEncode(Request("container3") & "") + "','POST');")
                    If Language.ContainsKey("elementoinusodaaltroutente") = True Then
                        Bottone.Attributes.Add("title", Language("elementoinusodaaltroutente"))
                    Else
                        Bottone.Attributes.Add("title", "elementoinusodaaltroutente")
                    End If
                    C2.Controls.Add(Bottone)
                Else
                    C2.Text = ""

                End If
                hr.Cells.Add(C2)

                ' nbCella di colonna tipo documento
                C2 = New TableCell

                ' numero documento con link e menu cascade
                C2 = New TableCell
                C2.Width = Unit.Percentage(6)
                C2.HorizontalAlign = HorizontalAlign.Center
                C2.CssClass = "LinkCell"
                C2.Text = Riga.Item("NUMEROFATTURA")

                flagClick = False

                ' Doppio click per trasmissione a modalità Visualizza o Modifica scheda
                If ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") = True AndAlso ListaFunzioni.Item("PASSAASCHEDAINMODALITA") = "VISUALIZZA" Then
                    ' View modes are decided first and do not depend on agent or lock state;
                    ' VISUALIZZAINNUOVASCHEDA opens the card through CreaScriptCambioTab instead
                    ' of navigating the current window.
                    C2.Attributes.Add("ondblclick", "window.location.href = 'default.aspx?" & Link & "&modalitascheda=visualizza';")
                    flagClick = True
                ElseIf ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") = True AndAlso ListaFunzioni.Item("PASSAASCHEDAINMODALITA") = "VISUALIZZAINNUOVASCHEDA" Then
                    C2.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & Link & "&modalitascheda=visualizza"))
                    flagClick = True
                End If
                ' Edit modes need either no agent restriction or the row's AGENTE present in the
                ' list. Wrapping both sides in commas makes a code such as A1 match ",A1," but not
                ' the inside of ",A10,A2,".
                If UtenteAgenteAutorizzatoForzato = "" OrElse String.Concat(",", UtenteAgenteAutorizzatoForzato, ",").Contains(String.Concat(",", Riga.Item("AGENTE"), ",")) Then
                    ' Edit modes are also offered only when the row is free or is locked by this
                    ' same session. When PASSAASCHEDAINMODALITA asks for an edit mode but either
                    ' test fails, flagClick stays False and the view fallback below applies.
                    If CBool(Not Riga.Item("INUSE")) OrElse (CBool(Riga.Item("INUSE")) AndAlso Riga.Item("USERINUSE") & "" = Login.SessionID) Then
                        ' Doppio click per trasmissione a modalità Visualizza o Modifica scheda
                        If ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") = True AndAlso ListaFunzioni.Item("PASSAASCHEDAINMODALITA") = "MODIFICA" Then
                            C2.Attributes.Add("ondblclick", "window.location.href = 'default.aspx?" & Link & "&modalitascheda=modifica';")
                            flagClick = True
                        ElseIf ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") = True AndAlso ListaFunzioni.Item("PASSAASCHEDAINMODALITA") = "MODIFICAINNUOVASCHEDA" Then
                            C2.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & Link & "&modalitascheda=modifica"))
                            flagClick = True
                        End If
                    End If
                End If
                ' The fallback also covers a missing or unrecognised PASSAASCHEDAINMODALITA, so
                ' every number cell opens at least the view-mode card in the same window.
                If Not flagClick Then
                    C2.Attributes.Add("ondblclick", "window.location.href='default.aspx?" & Link & "&modalitascheda=visualizza';")
                End If

                hr.Cells.Add(C2)
                ' nbCella causale
                C2 = New TableCell
                C2.Width = Unit.Percentage(10)
                C2.CssClass = "textTruncate"
                ' A blank CAUSALE skips all lookups and leaves both records empty. Otherwise the
                ' sales reason comes from the cache or the database, and then its CausaleFiscale,
                ' when set, is resolved to an accounting reason the same way.
                If (Riga.Item("CAUSALE") & "").Trim <> "" Then
                    If hCausali.ContainsKey((Riga.Item("CAUSALE") & "").Trim) Then
                        ' A cached sales reason still needs its accounting reason, which may come
                        ' from the cache or from a fresh lookup.
                        rCausale = CType(hCausali.Item((Riga.Item("CAUSALE") & "").Trim), PWKernel.FunzioniAnagrafiche.CausaleVendita)
                        If (rCausale.CausaleFiscale & "").Trim <> "" Then
                            If hCausaliContabili.ContainsKey((rCausale.CausaleFiscale & "").Trim) Then
                                rCausaleContabile = CType(hCausaliContabili.Item((rCausale.CausaleFiscale & "").Trim), PWKernel.FunzioniAnagrafiche.CausaleContabile)
                            Else
                                rCausaleContabile = FunzioniAnagrafiche.RecuperaCausaleContabile(cn2, (rCausale.CausaleFiscale & "").Trim)
                                ' A lookup whose record comes back with a blank code counts as not
                                ' found. The message carries the code, and the outer catch turns
                                ' it into Nothing for the whole table.
                                If (rCausaleContabile.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleContabile_" & (rCausale.CausaleFiscale & "").Trim)
                                hCausaliContabili.Add((rCausaleContabile.Codice & "").Trim, rCausaleContabile)
                            End If
                        End If
                    Else
                        ' First time this reason code is seen on the page: load it, fail on a
                        ' blank code, and cache it under its own trimmed code before resolving its
                        ' accounting reason.
                        rCausale = FunzioniAnagrafiche.RecuperaCausaleVendita(cn2, (Riga.Item("CAUSALE") & "").Trim)
                        If (rCausale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & (Riga.Item("CAUSALE") & "").Trim)
                        hCausali.Add((rCausale.Codice & "").Trim, rCausale)

                        If (rCausale.CausaleFiscale & "").Trim <> "" Then
                            If hCausaliContabili.ContainsKey((rCausale.CausaleFiscale & "").Trim) Then
                                rCausaleContabile = CType(hCausaliContabili.Item((rCausale.CausaleFiscale & "").Trim), PWKernel.FunzioniAnagrafiche.CausaleContabile)
                            Else
                                rCausaleContabile = FunzioniAnagrafiche.RecuperaCausaleContabile(cn2, (rCausale.CausaleFiscale & "").Trim)
                                If (rCausaleContabile.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleContabile_" & (rCausale.CausaleFiscale & "").Trim)
                                hCausaliContabili.Add((rCausaleContabile.Codice & "").Trim, rCausaleContabile)
                            End If
                        End If
                    End If
                Else
                    ' Chiaramente non è valorizzata la rCausale e di consegfuenza neppure la rCausaleContabile

                End If
                ' With no CAUSALE, the empty record gives the text " - ".
                C2.Text = (rCausale.Codice & "").Trim & " - " & (rCausale.Descrizione & "").Trim
                hr.Cells.Add(C2)

                ' nbCella data fattura e competenza
                C2 = New TableCell
                C2.Width = Unit.Percentage(10)
                C2.HorizontalAlign = HorizontalAlign.Center


                ' DATAFATTURA is held as eight-digit yyyyMMdd text and shown as dd/MM/yyyy in both
                ' the cell and the tooltip. A new DateTimeFormatInfo is culture-invariant, so
                ' parsing does not depend on the server culture.
                If Utility.IsDate(Riga.Item("DATAFATTURA")) Then
                    C2.Text = DateTime.ParseExact(Riga.Item("DATAFATTURA"), "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    If Language.ContainsKey("datafattura") Then
                        ToolTips = ToolTips & Language("datafattura") & ": "
                    Else
                        ToolTips = ToolTips & "datafattura: "
                    End If
                    ToolTips = ToolTips & DateTime.ParseExact(Riga.Item("DATAFATTURA"), "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If

                ' The competence date is added on a new tooltip line only when it is non-blank and
                ' Utility.IsDate accepts it.
                If CStr(Riga.Item("DATACOMPETENZA") & "").Trim <> "" Then
                    If Utility.IsDate(Riga.Item("DATACOMPETENZA")) Then
                        If Language.ContainsKey("datacompetenza") Then
                            ToolTips = ToolTips & System.Environment.NewLine & Language("datacompetenza") & ": "
                        Else
                            ToolTips = ToolTips & System.Environment.NewLine & "datacompetenza: "
                        End If
                        ToolTips = ToolTips & DateTime.ParseExact(Riga.Item("DATACOMPETENZA"), "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    End If
                End If
                ' The tooltip is set only when at least one date produced text. A missing Language
                ' key shows the key itself, as with every label in this method.
                If (ToolTips & "").Trim <> "" Then
                    C2.ToolTip = ToolTips
                End If
                hr.Cells.Add(C2)

                ' Aggiunto per visualizzazione intestatario fattura
                ' Aggiunto per visualizzazione cliente fatturazione
                ' Aggiunto sempre, non solo se presente in parametro la possibilità di visualizzare il destinatario al quale è stata emessa la fattura.
                Dim ColonneIntestatario As Integer = 22
                ' Width budget in percent. Optional columns take their space from the holder
                ' column, so the row total stays fixed. Outside prefatture, the send column takes
                ' 2 and the two payment columns take 4. VISUALIZZACLIEFAT takes 5 more from the
                ' holder and 3 each from recipient and address (14 to 11), which makes room for an
                ' 11-wide billing-customer column. With everything enabled, the holder is 22-2-4-5
                ' = 11.
                Dim ColonneAltro As Integer = 14
                If (Request("sezione") & "").Trim <> "prefatture" Then ' se non sono nelle prefatture allora sta mostrando le fatture e devo visualizzare anche l'icona per gestire l'invio della fattura
                    If ListaTipiDocAutorizzati.IndexOf("FATTURAVENDITA") <> -1 Then
                        ColonneIntestatario -= 2
                    End If


                    If ListaModuliScadenziari.ContainsKey("SCADENZIARIOCLIENTI") AndAlso Boolean.Parse(ListaModuliScadenziari("SCADENZIARIOCLIENTI")) Then
                        ColonneIntestatario -= 4
                    End If


                End If
                If ListaParametri.ContainsKey("VISUALIZZACLIEFAT") = True AndAlso Boolean.Parse(ListaParametri.Item("VISUALIZZACLIEFAT")) = True Then
                    ColonneIntestatario -= 5
                    ColonneAltro = 11
                End If

                ' nbCella del cliente/fornitore con link
                C2 = New TableCell
                C2.Width = Unit.Percentage(ColonneIntestatario)
                C2.CssClass = "textTruncate LinkCell"
                ' The company name is looked up in an_enti by code once for every row. The cell
                ' text is HTML-encoded, and double-clicking opens the entity card in view mode
                ' through CreaScriptCambioTab.
                Dim VarTesto As String = Riga.Item("INTESTATARIO") & " - " & Utility.GetCodeValue(cn2, "an_enti", Riga.Item("INTESTATARIO"), "CODICE", "RAGIONE") & ""
                C2.Text = System.Web.HttpUtility.HtmlEncode(VarTesto)
                C2.ToolTip = VarTesto
                C2.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneElementi&page=18&codice=" & Riga.Item("INTESTATARIO") & "&modalitascheda=visualizza"))
                hr.Cells.Add(C2)

                ' colonna intestatario così mi ritorna sempre.
                If ListaParametri.ContainsKey("VISUALIZZACLIEFAT") = True AndAlso Boolean.Parse(ListaParametri.Item("VISUALIZZACLIEFAT")) = True Then
                    ' When VISUALIZZACLIEFAT is on, this cell is added even if CLIENTEFATTURAZIONE
                    ' is blank, so every row keeps the same number of cells.
                    C2 = New TableCell
                    C2.Width = Unit.Percentage(ColonneAltro)
                    C2.CssClass = "textTruncate LinkCell"

                    If CStr(Riga.Item("CLIENTEFATTURAZIONE") & "").Trim <> "" Then
                        VarTesto = Riga.Item("CLIENTEFATTURAZIONE") & " - " & Utility.GetCodeValue(cn2, "an_enti", Riga.Item("CLIENTEFATTURAZIONE"), "CODICE", "RAGIONE") & ""
                        C2.Text = System.Web.HttpUtility.HtmlEncode(VarTesto)
                        C2.ToolTip = VarTesto
                        C2.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneElementi&page=18&codice=" & Riga.Item("CLIENTEFATTURAZIONE") & "&modalitascheda=visualizza"))
                    End If
                    hr.Cells.Add(C2)
                End If

                ' nbCella destinatario
                C2 = New TableCell
                ' The recipient cell is always added; it stays empty, with no link, when
                ' RIFCLIESPED is blank.
                C2.Width = Unit.Percentage(ColonneAltro)
                C2.CssClass = "textTruncate LinkCell"
                If (Riga.Item("RIFCLIESPED") & "").Trim <> "" Then
                    VarTesto = Riga.Item("RIFCLIESPED") & " - " & Utility.GetCodeValue(cn2, "an_enti", Riga.Item("RIFCLIESPED"), "CODICE", "RAGIONE") & ""
                    C2.Text = System.Web.HttpUtility.HtmlEncode(VarTesto)
                    C2.ToolTip = VarTesto
                    C2.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneElementi&page=18&codice=" & Riga.Item("RIFCLIESPED") & "&modalitascheda=visualizza"))
                End If
                hr.Cells.Add(C2)

                ' nbCella indirizzo destinatario
                C2 = New TableCell
                C2 = New TableCell
                C2.Width = Unit.Percentage(ColonneAltro)
                C2.CssClass = "textTruncate"
                ' INDIRIZZOCLIESPED is an address id. Zero or less shows a non-breaking space;
                ' otherwise the address record is loaded and shown as "Via,Civico CAP Localita
                ' Provincia".
                If Riga.Item("INDIRIZZOCLIESPED") > 0 Then
                    Dim Indirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo

                    Indirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(cn2, Riga.Item("INDIRIZZOCLIESPED"))
                    VarTesto = Indirizzo.Via & "," & Indirizzo.Civico & " " & Indirizzo.CAP & " " & Indirizzo.Localita & " " & Indirizzo.Provincia
                    C2.Text = VarTesto
                    C2.ToolTip = VarTesto
                Else
                    C2.Text = "&nbsp;"
                End If
                hr.Cells.Add(C2)

                ' nbCella importo del documento
                C2 = New TableCell
                C2.HorizontalAlign = HorizontalAlign.Right
                C2.Width = Unit.Percentage(8)
                ' Shows TOTALE minus VASCONTOPAG. For example, TOTALE 1000 and VASCONTOPAG 100
                ' give 900, and NumeroDecimaliTotali 2 makes the format "N2", so the result is
                ' 900.00 with group separators of the current culture.
                C2.Text = Decimal.Parse(Riga.Item("TOTALE") - Riga.Item("VASCONTOPAG")).ToString("N" & NumeroDecimaliTotali)
                hr.Cells.Add(C2)

                ' Imponibile.
                C2 = New TableCell
                C2.HorizontalAlign = HorizontalAlign.Right
                C2.Width = Unit.Percentage(8)
                ' Uses the same difference plus TOTALEIMPOSTE. With TOTALEIMPOSTE 220, the row
                ' above shows 1120.
                C2.Text = Decimal.Parse(Riga.Item("TOTALE") - Riga.Item("VASCONTOPAG") + Riga.Item("TOTALEIMPOSTE")).ToString("N" & NumeroDecimaliTotali)
                hr.Cells.Add(C2)

                Dim c As TableCell

                ' La prefattura non deve avere il test del pagamento all'interno del prospetto.
                If (Request("sezione") & "").Trim <> "prefatture" Then
                    ' La prefattura non deve avere il test del pagamento all'interno del prospetto.
                    ' Invece per le fatture deve visualizzare tale colonna se autorizzato, per il cliente la possibilità.

                    If ListaModuliScadenziari.ContainsKey("SCADENZIARIOCLIENTI") AndAlso Boolean.Parse(ListaModuliScadenziari("SCADENZIARIOCLIENTI")) Then
                        ' colonna allineamentoscadenze
                        c = New TableCell
                        c.Width = Unit.Percentage(2)
                        c.HorizontalAlign = HorizontalAlign.Center
                        Dim Semaforo As HtmlControls.HtmlInputButton
                        ' Only "I" (in progress) can show a tick or a rectangle, depending on
                        ' ALLINEAMENTOSCADENZE, which must parse as a Boolean. "N", settled and
                        ' any other value show the close icon.
                        Select Case Riga.Item("AVANZAMENTOPAGAMENTO")
                            Case "N"
                                Semaforo = New HtmlControls.HtmlInputButton
                                Semaforo.Attributes.Add("class", "ButtonClose")
                                c.Controls.Add(Semaforo)
                            Case "I"
                                ' In corso
                                Semaforo = New HtmlControls.HtmlInputButton
                                If Boolean.Parse(Riga.Item("ALLINEAMENTOSCADENZE")) Then
                                    Semaforo.Attributes.Add("class", "ButtonTick")
                                Else
                                    Semaforo.Attributes.Add("class", "ButtonRettangolo")
                                End If
                                c.Controls.Add(Semaforo)
                            Case Else
                                ' Nel caso sia saldata o altro.
                                Semaforo = New HtmlControls.HtmlInputButton
                                Semaforo.Attributes.Add("class", "ButtonClose")
                                c.Controls.Add(Semaforo)
                        End Select
                        hr.Cells.Add(c)

                        ' colonna esito pagamento
                        c = New TableCell
                        c.Width = Unit.Percentage(2)
                        c.HorizontalAlign = HorizontalAlign.Center
                        ' ESITOPAGAMENTO maps "V" to a tick and "P" to a rectangle. "X" and any
                        ' other value fall to the close icon.
                        Select Case Riga.Item("ESITOPAGAMENTO")
                            Case "X"
                                Semaforo = New HtmlControls.HtmlInputButton
                                Semaforo.Attributes.Add("class", "ButtonClose")
                                c.Controls.Add(Semaforo)
                            Case "P"
                                Semaforo = New HtmlControls.HtmlInputButton
                                Semaforo.Attributes.Add("class", "ButtonRettangolo")
                                c.Controls.Add(Semaforo)
                            Case "V"
                                Semaforo = New HtmlControls.HtmlInputButton
                                Semaforo.Attributes.Add("class", "ButtonTick")
                                c.Controls.Add(Semaforo)
                            Case Else
                                Semaforo = New HtmlControls.HtmlInputButton
                                Semaforo.Attributes.Add("class", "ButtonClose")
                                c.Controls.Add(Semaforo)
                        End Select
                        hr.Cells.Add(c)

                    End If

                    ' colonna archivio doc. check-verde
                    c = New TableCell
                    c.Width = Unit.Percentage(2)
                    c.HorizontalAlign = HorizontalAlign.Center
                    Dim Bottone2 As New HtmlControls.HtmlInputButton
                    ' STAMPATO selects tick or close, with the archived or not-archived tooltip
                    ' set on the cell rather than on the button.
                    If Boolean.Parse(Riga.Item("STAMPATO")) Then
                        Bottone2.Attributes.Add("class", "ButtonTick")
                        If Language.ContainsKey("docarchiviato") Then
                            c.ToolTip = Language("docarchiviato")
                        Else
                            c.ToolTip = "docarchiviato"
                        End If
                    Else
                        Bottone2.Attributes.Add("class", "ButtonClose")
                        If Language.ContainsKey("docnonarchiviato") Then
                            c.ToolTip = Language("docnonarchiviato")
                        Else
                            c.ToolTip = "docnonarchiviato"
                        End If
                    End If
                    c.Controls.Add(Bottone2)
                    hr.Cells.Add(c)

                    ' colonna invio doc. check-verde
                    If ListaTipiDocAutorizzati.IndexOf("FATTURAVENDITA") <> -1 Then
                        c = New TableCell
                        c.Width = Unit.Percentage(2)
                        c.HorizontalAlign = HorizontalAlign.Center
                        Bottone2 = New HtmlControls.HtmlInputButton

                        ' The INVIATO code becomes a send-state value. Only Inviato gets a tick;
                        ' NonSpedito and any unrecognised state get close; every transit, queue
                        ' and version state, including InviatoVersione, gets the rectangle.
                        Dim st = PWKernel.FunzioniDocumentale.ConvertiStatoInvio_DaCodice_AEnumeratore(Login, Utility, Riga.Item("INVIATO") & "")
                        Select Case st
                            Case PWKernel.FunzioniDocumentale.StatoInvioDocumento.NonSpedito
                                Bottone2.Attributes.Add("class", "ButtonClose")
                                If Language.ContainsKey("docnoninviato") Then
                                    c.ToolTip = Language("docnoninviato")
                                Else
                                    c.ToolTip = "docnoninviato"
                                End If
                            Case PWKernel.FunzioniDocumentale.StatoInvioDocumento.InAreaDiTransito
                                Bottone2.Attributes.Add("class", "ButtonRettangolo")
                                If Language.ContainsKey("docinareatransito") Then
                                    c.ToolTip = Language("docinareatransito")
                                Else
                                    c.ToolTip = "docinareatransito"
                                End If
                            Case PWKernel.FunzioniDocumentale.StatoInvioDocumento.InCodaDiInvio
                                Bottone2.Attributes.Add("class", "ButtonRettangolo")
                                If Language.ContainsKey("docincodadiinvio") Then
                                    c.ToolTip = Language("docincodadiinvio")
                                Else
                                    c.ToolTip = "docincodadiinvio"
                                End If

                            Case PWKernel.FunzioniDocumentale.StatoInvioDocumento.Inviato
                                Bottone2.Attributes.Add("class", "ButtonTick")
                                If Language.ContainsKey("docinviato") Then
                                    c.ToolTip = Language("docinviato")
                                Else
                                    c.ToolTip = "docinviato"
                                End If

                            Case PWKernel.FunzioniDocumentale.StatoInvioDocumento.InAreaDiTransitoVersione
                                Bottone2.Attributes.Add("class", "ButtonRettangolo")
                                If Language.ContainsKey("docinareatransitoversione") Then
                                    c.ToolTip = Language("docinareatransitoversione")
                                Else
                                    c.ToolTip = "docinareatransitoversione"
                                End If

                            Case PWKernel.FunzioniDocumentale.StatoInvioDocumento.InCodaDiInvioVersione
                                Bottone2.Attributes.Add("class", "ButtonRettangolo")
                                If Language.ContainsKey("docincodadiinvioversione") Then
                                    c.ToolTip = Language("docincodadiinvioversione")
                                Else
                                    c.ToolTip = "docincodadiinvioversione"
                                End If

                            Case PWKernel.FunzioniDocumentale.StatoInvioDocumento.InviatoVersione
                                Bottone2.Attributes.Add("class", "ButtonRettangolo")
                                If Language.ContainsKey("docinviatoversione") Then
                                    c.ToolTip = Language("docinviatoversione")
                                Else
                                    c.ToolTip = "docinviatoversione"
                                End If

                            Case Else
                                Bottone2.Attributes.Add("class", "ButtonClose")
                                If Language.ContainsKey("docnoninviato") Then
                                    c.ToolTip = Language("docnoninviato")
                                Else
                                    c.ToolTip = "docnoninviato"
                                End If
                        End Select
                        c.Controls.Add(Bottone2)
                        hr.Cells.Add(c)
                    Else
                        ' Non autorizzato l'utente alla spedizione dei documenti.
                    End If

                    ' colonna fatturaXML FE
                    c = New TableCell
                    c.Width = Unit.Percentage(2)
                    c.VerticalAlign = VerticalAlign.Middle
                    c.HorizontalAlign = HorizontalAlign.Center

                    Dim Bottone4 As New HtmlControls.HtmlInputButton

                    ' In empty, normale or fatturazioneelettronica mode, the cell shows the
                    ' electronic invoicing state. NonInviata gives a blank, and a state outside
                    ' the listed cases leaves the cell with no content at all.
                    If (ModVisualizza & "").Trim = "" OrElse (ModVisualizza & "").Trim = "normale" OrElse (ModVisualizza & "").Trim = "fatturazioneelettronica" Then

                        Select Case Riga.Item("STATOFATTELETTRONICA")
                            Case PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.NonInviata       '0 - ANNULLATO
                                c.Text = "&nbsp;"
                            Case PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.InCoda      '6 - Incoda
                                Bottone4.Attributes.Add("class", "ButtonNext")
                                If Language.ContainsKey("incoda") Then
                                    c.ToolTip = Language("incoda")
                                Else
                                    c.ToolTip = "incoda"
                                End If
                                c.Controls.Add(Bottone4)
                            Case PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.InTransitoVersoSdi       '7 - Intransitoversosdi
                                Bottone4.Attributes.Add("class", "ButtonFEPink")
                                If Language.ContainsKey("intransitoversosdi") Then
                                    c.ToolTip = Language("intransitoversosdi")
                                Else
                                    c.ToolTip = "intransitoversosdi"
                                End If
                                c.Controls.Add(Bottone4)
                            Case PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.Inviato       '1 - Inviati
                                Bottone4.Attributes.Add("class", "ButtonFECyan")
                                If Language.ContainsKey("inviato") Then
                                    c.ToolTip = Language("inviato")
                                Else
                                    c.ToolTip = "inviato"
                                End If
                                c.Controls.Add(Bottone4)
                            Case PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.InviatoSDI '2 - Invisato
                                Bottone4.Attributes.Add("class", "ButtonFEBlue")
                                If Language.ContainsKey("inviatosdi") Then
                                    c.ToolTip = Language("inviatosdi")
                                Else
                                    c.ToolTip = "inviatosdi"
                                End If
                                c.Controls.Add(Bottone4)
                            Case PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.Anomalia '3 - Anomalie
                                Bottone4.Attributes.Add("class", "ButtonFEOrange")
                                If Language.ContainsKey("anomalia") Then
                                    c.ToolTip = Language("anomalia")
                                Else
                                    c.ToolTip = "anomalia"
                                End If
                                c.Controls.Add(Bottone4)
                            Case PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.Rifiutata '4 - Rifiutata
                                Bottone4.Attributes.Add("class", "ButtonFERed")
                                If Language.ContainsKey("scartata") Then
                                    c.ToolTip = Language("scartata")
                                Else
                                    c.ToolTip = "scartata"
                                End If
                                c.Controls.Add(Bottone4)

                            Case PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.Confermata       '5 - Confermate
                                Bottone4.Attributes.Add("class", "ButtonFEGreen")
                                If Language.ContainsKey("confermata") Then
                                    c.ToolTip = Language("confermata")
                                Else
                                    c.ToolTip = "confermata"
                                End If
                                c.Controls.Add(Bottone4)
                            Case PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.Esclusa       '-1
                                Bottone4.Attributes.Add("class", "ButtonFEGray")
                                If Language.ContainsKey("esclusa") Then
                                    c.ToolTip = Language("esclusa")
                                Else
                                    c.ToolTip = "esclusa"
                                End If
                                c.Controls.Add(Bottone4)

                        End Select
                    ElseIf (ModVisualizza & "").Trim = "contabilita" Then
                        ' In contabilita mode, the same column instead shows whether the invoice
                        ' was sent to accounting. In any other mode the cell stays empty but is
                        ' still added below.
                        If CBool(Riga.Item("SENTCONTABILITA")) Then
                            Bottone4.Attributes.Add("class", "ButtonTick")
                            If Language.ContainsKey("contabilizzata") Then
                                c.ToolTip = Language("contabilizzata")
                            Else
                                c.ToolTip = "contabilizzata"
                            End If
                            c.Controls.Add(Bottone4)
                        Else
                            c.Text = "&nbsp;"
                        End If
                    End If
                    ' Added in every mode outside prefatture, so the row's cell count does not
                    ' depend on ModVisualizza.
                    hr.Cells.Add(c)
                Else
                    ' Prefatture in empty or normale mode get a selection column; other modes get
                    ' a placeholder cell of the same width.
                    If (ModVisualizza & "").Trim = "normale" OrElse (ModVisualizza & "").Trim = "" Then
                        ' Partendo dalla nbCella del analitico finale ogni testata possiede sulla prima colonna uno spazio bianco o la possibilità
                        ' di mettere una spunta da parte dell'utente, per le prefatture è possibile procedere condizionando i parametri inseriti
                        ' in GestoreSpedizioneBlocca ora ConfermaPrefatture dove determino il non effettuare l'azione.

                        c = New TableCell
                        c.Width = Unit.Percentage(2)

                        ' A checkbox is offered only when GESTISCIFATTURE parses to True both in
                        ' the parameters and in the functions. Otherwise the cell is added empty.
                        If ListaParametri.ContainsKey("GESTISCIFATTURE") AndAlso Boolean.Parse(ListaParametri("GESTISCIFATTURE")) AndAlso ListaFunzioni.ContainsKey("GESTISCIFATTURE") AndAlso Boolean.Parse(ListaFunzioni("GESTISCIFATTURE")) Then
                            ' Rows marked "1" must pass the confermaprefatture block check on
                            ' reason, holder and key. An empty result means no block and gives a
                            ' checkbox; any returned text gives an error button instead, so a
                            ' blocked row cannot be selected.
                            If (Riga.Item("PREFATTURA") & "").Trim = "1" Then
                                Dim ListaErroriAlertConferma As String = ""
                                Dim ListaErroriLogConferma As String = ""

                                ' i dati controllabili corrispondono alle informazione prelevabile in my ricerca.
                                ' CAUSALE
                                ' ^INTESTATARIO
                                ' CHIAVE
                                ' TOTALE  (impostando nei parametri se valore o imponibile)

                                ListaErroriLogConferma = FunzioniFattureVendita.ControllaBlocchi_ValoreRiga(cn2, "", ListaParametri, "confermaprefatture", (Riga.Item("CAUSALE") & "").Trim, (Riga.Item("INTESTATARIO") & "").Trim, (Riga.Item("CHIAVE") & "").Trim, "", "")


                                If ListaErroriLogConferma = "" Then
                                    Chk = New HtmlControls.HtmlInputCheckBox
                                    ' The checkbox ID and its chiavifatture attribute both carry
                                    ' the invoice key CHIAVE.
                                    Chk.ID = Riga.Item("CHIAVE")
                                    Chk.Attributes.Add("chiavifatture", Riga.Item("CHIAVE"))

                                    c.Controls.Add(Chk)
                                Else
                                    Dim btnAlert As New HtmlControls.HtmlInputButton
                                    ' The error button's ID is prefixed with Alert_, so it cannot
                                    ' clash with a checkbox ID built from the same key.
                                    btnAlert.ID = "Alert_" & Riga.Item("CHIAVE")
                                    btnAlert.Attributes.Add("class", "ButtonError")
                                    If Language.ContainsKey("attenzionerigheaprezzozero") Then
                                        btnAlert.Attributes.Add("title", Language("attenzionerigheaprezzozero"))
                                    Else
                                        btnAlert.Attributes.Add("title", "attenzionerigheaprezzozero")
                                    End If
                                    c.Controls.Add(btnAlert)
                                End If
                            Else
                                ' Rows not marked "1" skip the block check and always get a
                                ' checkbox.
                                Chk = New HtmlControls.HtmlInputCheckBox
                                Chk.ID = Riga.Item("CHIAVE")
                                Chk.Attributes.Add("chiavifatture", Riga.Item("CHIAVE"))

                                c.Controls.Add(Chk)

                            End If
                        End If
                        hr.Cells.Add(c)

                    Else
                        c = New TableCell
                        c.Width = Unit.Percentage(2)
                        ' A cell holding a single space keeps the prefatture row at the same cell
                        ' count in the other modes.
                        c.Text = " "
                        hr.Cells.Add(c)
                    End If
                End If

                ' Wraps the current row in a one-element array and advances the enumerator once,
                ' because it starts before the first element; the menu builder then reads this row
                ' as Current.
                Dim RigaCorrente As IEnumerator = {Riga}.GetEnumerator() : RigaCorrente.MoveNext()
                ' Passes the reason records resolved for this row, together with the page-wide
                ' transferable codes and electronic invoicing reason list, so the menu needs no
                ' lookups of its own.
                StampaTabella_Dati_CascadeMenu(hr, RigaCorrente, UtenteAgenteAutorizzatoForzato, rCausale, StrCodiciCausaliTrasferibili, listaCausaliFE, rCausaleContabile)

                TabEL.Rows.Add(hr)

            Next
            ' Closed on the normal path; the Finally block closes it only if an exception left it
            ' open.
            cn2.Close()

            Return TabEL

        Catch ex As Exception
            ' Scrittura della riga di errore.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Runs on both paths; testing the state avoids a second Close after the normal return
            ' already closed the connection.
            If cn2.State <> ConnectionState.Closed Then
                cn2.Close()
            End If
        End Try

    End Function


End Class
