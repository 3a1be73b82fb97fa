' Builds the top part of the weekly work-entry window and the header row of its grid. The outer
' intestazione table holds an icon, a translated explanation, a spacer and a cell that the _Dati
' method fills with a second table. That table has year and week text boxes, the seven-day date
' range and, depending on the modalita request value, either employee and work-centre lookups or
' job-order and station lookups. Every field change posts back through AjaxExecute, using a URL
' built from the current request parameters plus the live client-side field values, so the window
' is rebuilt with the new selection. The chosen employee comes back to the caller through the
' ByRef initDipendente, and all three methods log exceptions and swallow them.
#Region "Imports"
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Microsoft.VisualBasic
Imports System.Data
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel
Imports TelnoVan
#End Region

Partial Public Class OperazioniOreCommessa
    Inherits System.Web.UI.UserControl

#Region "Variables"

#End Region

#Region "Functions"
    ''' <summary>
    ''' Lays out one full-width row of four cells: a 60px icon, a 300px translated explanation, a
    ''' 30px spacer and a data cell with no fixed width that the _Dati method fills. initDipendente
    ''' is passed straight through so the employee picked there reaches this method's caller.
    ''' </summary>
    Private Sub GeneraWindowLavorazioneSettimana_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, Anno As Integer, Settimana As Integer, PrimoGiornoSet As Date, ByRef initDipendente As String)
        Try
            'Creazione della tabella
            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 3

            'RIGA
            Dim R As New TableRow

            Dim C As New TableCell
            C.Width = Unit.Pixel(60)
            Dim Icona As New HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDivMedium Processo")
            C.Controls.Add(Icona)
            R.Cells.Add(C)

            C = New TableCell
            C.Width = Unit.Pixel(300)
            C.Text = Translate(Language, "spiegazioneinseriscilavorazionesettimana", "")
            R.Cells.Add(C)

            C = New TableCell
            C.Width = Unit.Pixel(30)
            C.Text = ""
            R.Cells.Add(C)

            C = New TableCell
            ' The cell is filled before it is added to the row, so any failure inside _Dati is
            ' logged there and leaves this cell empty without stopping this row.
            GeneraWindowLavorazioneSettimana_Tabella_Intestazione_Dati(C, Anno, Settimana, PrimoGiornoSet, initDipendente)
            R.Cells.Add(C)

            Table.Rows.Add(R)
            ' The table is attached to the window only as the last step, so an exception earlier
            ' in this method adds nothing to Window.
            Window.Controls.Add(Table)

        Catch ex As Exception
            ' Errors are logged against the current user and not rethrown, so the caller continues
            ' as if the header had been built.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Fills CellPrincipale with the filter table: year, week and date range first, then two lookup
    ''' rows chosen by modalita ("xdipendente" or "xcommessa"; any other value gets neither). When
    ''' the page first loads without a dipendente parameter, it writes the preselected employee into
    ''' initDipendente. When cambiodipendente is set, it writes the employee from the request
    ''' instead.
    ''' </summary>
    Private Sub GeneraWindowLavorazioneSettimana_Tabella_Intestazione_Dati(ByRef CellPrincipale As TableCell, Anno As Integer, Settimana As Integer, PrimoGiornoSet As Date, ByRef initDipendente As String)
        Try
            ' Assigned only in the xdipendente branch; it stays Nothing in the other modes.
            Dim PopUp_RicercaDipendente As PopUpRicerca.PopupRicerca = Nothing

            'TABELLA
            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 3

            ' Server-known parameters are escaped with EscapeDataString, so values that contain
            ' "&" or "=" cannot split the query string.
            Dim Url As String = "app=" & Uri.EscapeDataString(Request("app") & "")
            Url &= "&page=" & Uri.EscapeDataString(Request("page") & "")
            Url &= "&azione=" & Uri.EscapeDataString(Request("azione") & "")
            Url &= "&modalita=" & Uri.EscapeDataString(Request("modalita") & "")

            ' Each of these pieces closes the JavaScript string literal and joins in the field's
            ' value at event time, so for a ClientID of "ctl00_Ore" the handler sends
            ' encodeURIComponent($('ctl00_Ore_TextAnno').value). The element ids must therefore
            ' match the control IDs given below ("TextAnno", "TextSettimana", and the lookups'
            ' "_Hidden" fields).
            Url &= "&anno='+ encodeURIComponent($('" & ClientID & "_TextAnno').value)+'"
            Url &= "&settimana='+ encodeURIComponent($('" & ClientID & "_TextSettimana').value)+'"

            ' Only the current mode's filters are carried into the reload URL, so switching to the
            ' other mode's fields never happens through these handlers.
            If (Request("modalita") & "").Trim = "xcommessa" Then
                Url &= "&commessa='+ encodeURIComponent($('" & ClientID & "_RicercaCommessa_Hidden').value)+'"
                Url &= "&stazione='+ encodeURIComponent($('" & ClientID & "_RicercaStazione_Hidden').value)+'"
            ElseIf (Request("modalita") & "").Trim = "xdipendente" Then
                Url &= "&dipendente='+ encodeURIComponent($('" & ClientID & "_RicercaDipendente_Hidden').value)+'"
                Url &= "&centrodilavoro='+ encodeURIComponent($('" & ClientID & "_RicercaCentroDiLavoro_Hidden').value)+'"
            End If

            GeneraUrl(Url, True)

            ' JavaScript-encoded because it is placed inside a single-quoted string argument of
            ' AjaxExecute in every onchange handler below.
            Dim Container2 As String = System.Web.HttpUtility.JavaScriptStringEncode(Request("container2"))

            'RIGA
            Dim R As New TableRow

            Dim C As New TableCell
            C.Width = Unit.Pixel(100)
            C.Text = Translate(Language, "anno", "")
            R.Cells.Add(C)

            C = New TableCell
            C.Width = Unit.Pixel(50)
            ' Despite its name this is a TextBox. MaxLength 4 and the numeric keyup check limit it
            ' to a four-digit year.
            Dim ddl_Anno As New TextBox
            ddl_Anno.ID = "TextAnno"
            ddl_Anno.CssClass = "InputRed"
            ddl_Anno.Width = Unit.Pixel(45)
            ddl_Anno.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
            ddl_Anno.MaxLength = 4
            If Anno.ToString.Trim <> "" Then
                ddl_Anno.Text = Anno
            End If
            ' On change, the window and toolbar key lists are disabled, then the whole window is
            ' reloaded by POST into Container2 with the new year in the URL.
            ddl_Anno.Attributes.Add("onchange", "DeActivateActionKeyList('windowlavorazione');DeActivateFunctionKeyList('toolwindowlavorazione');AjaxExecute('" & Url & "','" & Container2 & "','POST','windowlavorazione');")
            ' With GESTISCI_INTERO_ANNO off, the current year overwrites the value set from Anno
            ' and the field is disabled, so the user cannot move to another year.
            If Not GESTISCI_INTERO_ANNO Then
                'Blocco il campo anno  e forzo l'anno corrente
                ddl_Anno.Text = DateTime.Now.Year
                ddl_Anno.Enabled = False
            End If
            C.Controls.Add(ddl_Anno)
            R.Cells.Add(C)

            C = New TableCell
            C.Width = Unit.Pixel(100)
            C.Text = "&nbsp;" & Translate(Language, "settimana", "")
            R.Cells.Add(C)

            C = New TableCell
            C.Width = Unit.Pixel(40)
            Dim TextSettimana As New TextBox
            TextSettimana.ID = "TextSettimana"
            TextSettimana.CssClass = "InputRed"
            TextSettimana.Width = Unit.Pixel(30)
            ' Two characters are enough for any ISO-style week number up to 53.
            TextSettimana.MaxLength = 2

            TextSettimana.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
            If Settimana.ToString.Trim <> "" Then
                TextSettimana.Text = Settimana
            End If
            ' Uses the same reload handler as the year box, so changing either field rebuilds the
            ' window for the new year and week.
            TextSettimana.Attributes.Add("onchange", "DeActivateActionKeyList('windowlavorazione');DeActivateFunctionKeyList('toolwindowlavorazione');AjaxExecute('" & Url & "','" & Container2 & "','POST','windowlavorazione');")

            ' As with the year, the current week from Utility.WeekOfYear replaces the requested
            ' one and the box is locked.
            If Not GESTISCI_INTERO_ANNO Then
                'Blocco il campo settimana e forzo la settimana corrente
                TextSettimana.Text = Utility.WeekOfYear(DateTime.Now)
                TextSettimana.Enabled = False
            End If

            C.Controls.Add(TextSettimana)
            R.Cells.Add(C)

            C = New TableCell
            ' The range label is computed from PrimoGiornoSet as passed in, not from the forced
            ' year and week above. It spans seven days inclusive: the first day and the first day
            ' plus six.
            If Anno.ToString.Trim <> "" AndAlso Settimana.ToString.Trim <> "" Then
                C.Text = "&nbsp;" & Translate(Language, "dal", "") & "&nbsp;" & PrimoGiornoSet.ToString("dd/MM/yyyy") & "&nbsp;" & Translate(Language, "al", "") & "&nbsp;" & PrimoGiornoSet.AddDays(6).ToString("dd/MM/yyyy")
            End If
            R.Cells.Add(C)

            Table.Rows.Add(R)

            ' Employee mode: one row picks the employee and one picks the work centre (centro di
            ' lavoro).
            If (Request("modalita") & "").Trim = "xdipendente" Then

                'solo codici numerici di tipo reparto
                Dim TipiReparto As String = String.Join(",", (Request("tipireparto") & "").Split(","c).Select(Function(Tipo) Tipo.Trim).Where(Function(Tipo) Tipo <> "" AndAlso Tipo.All(Function(Carattere) Char.IsDigit(Carattere))))

                R = New TableRow

                C = New TableCell
                C.Width = Unit.Pixel(100)
                C.Text = Translate(Language, "dipendente", "")
                R.Cells.Add(C)

                C = New TableCell
                C.ColumnSpan = 4
                'Caricamento ricerca
                PopUp_RicercaDipendente = New PopUpRicerca.PopupRicerca(Login, "RicercaDipendente", "an_hr_dipendenti", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
                PopUp_RicercaDipendente.Width = Unit.Percentage(90)
                PopUp_RicercaDipendente.CodeField = "CODICE"
                PopUp_RicercaDipendente.DescriptionField = "CONCAT(NOME, ' ', COGNOME)"
                PopUp_RicercaDipendente.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
                PopUp_RicercaDipendente.Width = Unit.Pixel(300) ' deve essere più piccolo perchè ha molte funzionalità
                PopUp_RicercaDipendente.HighLight = True

                'qui va bene sia per gestione sia per consultazione
                PopUp_RicercaDipendente.Filter = "( " &
                    "REPARTOPROD IN (" &
                    "   SELECT CODICE FROM an_prz_reparti WHERE " & Utility.SQL_DittaStato(True, False, "DITTA", "") & " AND TIPO IN (" & TipiReparto & ") " &
                    ") " &
                    "OR EXISTS (" &
                    "   SELECT 1 FROM an_prz_reparti" &
                    "   WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") &
                    "   AND CONCAT(',', an_hr_dipendenti.REPARTIABILITATI ,',') LIKE CONCAT('%,', an_prz_reparti.CODICE, ',%')" &
                    "   AND TIPO IN (" & TipiReparto & ") " &
                    ")" &
                    ")"

                ' Unless the user may manage every employee, the list is narrowed to the logged-in
                ' user's HR code and everyone in the subordinate tree below it.
                If Not Me.GESTISCI_TUTTI_DIPENDENTI Then

                    'gestione per utenti o responsabili risorse
                    Dim FunzioniHR As PWKernel.FunzioniHR = New PWKernel.FunzioniHR(Login)

                    ' If the user has no HR employee code, the list stays empty and the clause
                    ' becomes CODICE IN (''), which matches only a blank code.
                    Dim ListaDipendentiUtente As ArrayList = New ArrayList()

                    If IsNotEmpty(Login.DipendenteHR) Then

                        ListaDipendentiUtente = FunzioniHR.RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(Login.DipendenteHR)

                        ' A Nothing result is treated as a lookup failure. The exception jumps to
                        ' the catch below, so the filter table is never added to CellPrincipale.
                        If ListaDipendentiUtente Is Nothing Then
                            Throw New Exception("er_RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile_" & Login.DipendenteHR)
                        End If

                        ' The user's own code is added when the tree does not already contain it,
                        ' so it appears once and can always be selected.
                        If ListaDipendentiUtente.Contains(Login.DipendenteHR) = False Then
                            ListaDipendentiUtente.Add(Login.DipendenteHR)
                        End If
                    End If

                    PopUp_RicercaDipendente.Filter &= " AND CODICE IN ('" & String.Join("','", ListaDipendentiUtente.ToArray) & "')"
                End If

                ' Any dipendente parameter, even an empty string, is treated as an explicit choice
                ' and does not change initDipendente. Only when the parameter is absent does the
                ' lookup precompute its initial value (auto-selecting a single match) and return
                ' it to the caller.
                If Not Request("dipendente") Is Nothing Then
                    PopUp_RicercaDipendente.Value = Request("dipendente")
                Else
                    PopUp_RicercaDipendente.AutocompleteIfSingleEntry = True 'qui gestisce la non presenza del valore 
                    initDipendente = PopUp_RicercaDipendente.PrecomputeValue() 'qui gestisce la presenza del valore (evitando select annidate a livello html)
                End If

                ' Adds cambiodipendente=true, so the next request takes the branch that recomputes
                ' the employee's default work centre.
                PopUp_RicercaDipendente.OnChangeValue = "DeActivateActionKeyList('windowlavorazione');DeActivateFunctionKeyList('toolwindowlavorazione');AjaxExecute('" & Url & "&cambiodipendente=true','" & Container2 & "','POST','windowlavorazione');"

                C.Controls.Add(PopUp_RicercaDipendente)
                R.Cells.Add(C)

                Table.Rows.Add(R)

                R = New TableRow

                C = New TableCell
                C.Text = Translate(Language, "centrodilavoro", "")
                R.Cells.Add(C)

                C = New TableCell
                C.ColumnSpan = 4
                Dim RicercaCentroDiLavoro As New PopUpRicerca.PopupRicerca(Login, "RicercaCentroDiLavoro", "an_prz_impianti", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
                RicercaCentroDiLavoro.FiltraStato = True
                RicercaCentroDiLavoro.HighLight = True
                RicercaCentroDiLavoro.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
                RicercaCentroDiLavoro.Width = Unit.Pixel(300)
                ' Unlike the employee filter, the type list is quoted here: "1,2,3" becomes TIPO
                ' IN ('1','2','3').
                RicercaCentroDiLavoro.Filter = "REPARTO IN (SELECT CODICE FROM an_prz_reparti WHERE " & Utility.SQL_DittaStato(True, False, "DITTA", "") & " AND TIPO IN ('" & TipiReparto.Replace(",", "','") & "'))"

                ' Holds the employee's default work centre, and is blanked whenever that centre
                ' fails the checks below.
                Dim centro_di_lavoro As String = ""

                ' After an employee change, the new employee's default work centre takes
                ' precedence over any centrodilavoro in the request. On other requests the order
                ' is reversed (see the Else branch).
                If Not Request("cambiodipendente") = Nothing AndAlso Request("cambiodipendente").Trim = "true" Then
                    'è cambiato il dipendente in consultazione

                    initDipendente = Request("dipendente") & ""

                    Dim dati_hr_dipendente As PWKernel.FunzioniHR.DatiHrDipendente = Nothing

                    If IsNotEmpty(initDipendente) Then

                        dati_hr_dipendente = FunzioniHR.PrelevaAnagraficaDatiHR(initDipendente)

                        ' An empty Codice in the returned record means the employee was not found.
                        ' The exception stops building the rest of the table.
                        If IsEmpty(dati_hr_dipendente.Codice) Then
                            Throw New Exception("er_PrelevaAnagraficaDatiHR_" & initDipendente)
                        End If

                        ' When site filtering is on and the employee has a site, only work centres
                        ' with no site or the employee's own site stay selectable.
                        If FILTRA_SEDE_IMPIANTI AndAlso IsNotEmpty(dati_hr_dipendente.Sede) Then
                            RicercaCentroDiLavoro.Filter &= " AND (SEDE = '' OR SEDE = '" & Utility.ValidateString(dati_hr_dipendente.Sede, MatchType.Exact) & "')"
                        End If

                        ' The default is kept only if its work centre belongs to a department
                        ' whose type is listed in tipireparto. With "1,2" and a department Tipo of
                        ' 2, CStr gives "2", which is found in the list, so it is kept.
                        centro_di_lavoro = dati_hr_dipendente.ImpiantoDefault

                        If IsNotEmpty(centro_di_lavoro) Then

                            Dim impianto_produzione As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione = FunzioniAnagrafiche.RecuperaImpiantoProduzione(centro_di_lavoro)

                            If IsEmpty(impianto_produzione.Codice) Then
                                Throw New Exception("er_RecuperaImpiantoProduzione_" & centro_di_lavoro)
                            End If

                            If IsEmpty(impianto_produzione.Reparto) Then
                                centro_di_lavoro = ""
                            Else
                                Dim reparto_produzione As PWKernel.FunzioniAnagrafiche.RepartoProduzione = FunzioniAnagrafiche.RecuperaRepartoProduzione(impianto_produzione.Reparto)

                                If IsEmpty(reparto_produzione.Codice) Then
                                    Throw New Exception("er_RecuperaRepartoProduzione_" & impianto_produzione.Reparto)
                                End If

                                ' If the type is allowed and SOLO_IMPIANTO_DEFAULT is on, the
                                ' lookup is narrowed to that single work centre.
                                If (Request("tipireparto") & "").Trim.Split(","c).Contains(CStr(reparto_produzione.Tipo)) = False Then
                                    centro_di_lavoro = ""
                                ElseIf Me.SOLO_IMPIANTO_DEFAULT Then
                                    RicercaCentroDiLavoro.Filter &= " AND CODICE = '" & Utility.ValidateString(centro_di_lavoro, MatchType.Exact) & "'"
                                End If
                            End If

                        End If

                    End If

                    ' A validated default wins; otherwise a non-blank centrodilavoro from the
                    ' request is kept.
                    If IsNotEmpty(centro_di_lavoro) Then
                        RicercaCentroDiLavoro.Value = centro_di_lavoro
                    ElseIf ((Not Request("centrodilavoro") = Nothing) AndAlso Not Request("centrodilavoro").Trim = "") Then
                        RicercaCentroDiLavoro.Value = Request("centrodilavoro")
                    End If

                Else
                    ' Without an employee change, a work centre already in the request wins. The
                    ' employee's default is worked out only when none was sent and an employee is
                    ' known.
                    If ((Not Request("centrodilavoro") = Nothing) AndAlso Not Request("centrodilavoro").Trim = "") Then
                        RicercaCentroDiLavoro.Value = Request("centrodilavoro")
                    ElseIf IsNotEmpty(initDipendente) Then
                        'caricamento iniziale e preassegno impianto default

                        Dim dati_hr_dipendente As PWKernel.FunzioniHR.DatiHrDipendente = Nothing

                        If IsNotEmpty(initDipendente) Then

                            dati_hr_dipendente = FunzioniHR.PrelevaAnagraficaDatiHR(initDipendente)

                            If IsEmpty(dati_hr_dipendente.Codice) Then
                                Throw New Exception("er_PrelevaAnagraficaDatiHR_" & initDipendente)
                            End If

                            If FILTRA_SEDE_IMPIANTI AndAlso IsNotEmpty(dati_hr_dipendente.Sede) Then
                                RicercaCentroDiLavoro.Filter &= " AND (SEDE = '' OR SEDE = '" & Utility.ValidateString(dati_hr_dipendente.Sede, MatchType.Exact) & "')"
                            End If

                            ' The default is resolved with the same site filter and
                            ' department-type checks as in the employee-change branch above.
                            centro_di_lavoro = dati_hr_dipendente.ImpiantoDefault

                            If IsNotEmpty(centro_di_lavoro) Then

                                Dim impianto_produzione As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione = FunzioniAnagrafiche.RecuperaImpiantoProduzione(centro_di_lavoro)

                                If IsEmpty(impianto_produzione.Codice) Then
                                    Throw New Exception("er_RecuperaImpiantoProduzione_" & centro_di_lavoro)
                                End If

                                If IsEmpty(impianto_produzione.Reparto) Then
                                    centro_di_lavoro = ""
                                Else
                                    Dim reparto_produzione As PWKernel.FunzioniAnagrafiche.RepartoProduzione = FunzioniAnagrafiche.RecuperaRepartoProduzione(impianto_produzione.Reparto)

                                    If IsEmpty(reparto_produzione.Codice) Then
                                        Throw New Exception("er_RecuperaRepartoProduzione_" & impianto_produzione.Reparto)
                                    End If

                                    If (Request("tipireparto") & "").Trim.Split(","c).Contains(CStr(reparto_produzione.Tipo)) = False Then
                                        centro_di_lavoro = ""
                                    ElseIf Me.SOLO_IMPIANTO_DEFAULT Then
                                        RicercaCentroDiLavoro.Filter &= " AND CODICE = '" & Utility.ValidateString(centro_di_lavoro, MatchType.Exact) & "'"
                                    End If
                                End If

                            End If

                        End If

                        ' Set only if the default passed every check; otherwise the lookup starts
                        ' empty.
                        If IsNotEmpty(centro_di_lavoro) Then RicercaCentroDiLavoro.Value = centro_di_lavoro
                    End If
                End If


                C.Controls.Add(RicercaCentroDiLavoro)
                R.Cells.Add(C)

                Table.Rows.Add(R)

            ElseIf (Request("modalita") & "").Trim = "xcommessa" Then

                ' Job-order mode: one row picks the commessa and one picks the station within it.
                R = New TableRow

                C = New TableCell
                C.Width = Unit.Pixel(100)
                C.Text = Translate(Language, "commessa", "")
                R.Cells.Add(C)

                C = New TableCell
                C.ColumnSpan = 4
                Dim RicercaCommessa As New PopUpRicerca.PopupRicerca(Login, "RicercaCommessa", "dt_commes", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
                ' Unless the VEDITUTTECOMMESSE function is present and parses as True, job orders
                ' with AVANZAMENTO 'C' are hidden. A value that is not "True" or "False" makes
                ' Boolean.Parse throw, and that is logged by the catch.
                If Not ListaFunzioni.ContainsKey("VEDITUTTECOMMESSE") OrElse Not Boolean.Parse(ListaFunzioni("VEDITUTTECOMMESSE")) Then
                    RicercaCommessa.Filter = "AVANZAMENTO<>'C'"
                End If
                RicercaCommessa.HighLight = True
                RicercaCommessa.Width = Unit.Pixel(300)
                ' Appended with &= after whatever handler the lookup already holds, so a job-order
                ' change reloads the window and the station filter is rebuilt for it.
                RicercaCommessa.OnChangeValue &= "DeActivateActionKeyList('windowlavorazione');DeActivateFunctionKeyList('toolwindowlavorazione');AjaxExecute('" & Url & "','" & Container2 & "','POST','windowlavorazione');"
                If Not Request("commessa") Is Nothing AndAlso Not Request("commessa").Trim = "" Then
                    RicercaCommessa.Value = Request("commessa")
                End If
                C.Controls.Add(RicercaCommessa)
                R.Cells.Add(C)

                Table.Rows.Add(R)

                R = New TableRow

                C = New TableCell
                C.Width = Unit.Pixel(100)
                C.Text = Translate(Language, "stazione", "")
                R.Cells.Add(C)

                C = New TableCell
                C.ColumnSpan = 4
                Dim RicercaStazione As New PopUpRicerca.PopupRicerca(Login, "RicercaStazione", "dt_commes_detail", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
                RicercaStazione.Width = Unit.Pixel(300)
                RicercaStazione.CodeField = "CHIAVE"
                RicercaStazione.DescriptionField = "CODICEPRODOTTO"
                ' Stations are the top-level rows (CHIAVEPADRE='') of the chosen job order that
                ' have STAZIONE = 1. With no job order the filter asks for a blank code and the
                ' lookup is disabled until one is picked.
                If Not (Request("commessa") & "").Trim = "" Then
                    RicercaStazione.Filter = " CHIAVEPADRE='' AND CODICECOMMESSA='" & Utility.ValidateString(Request("commessa") & "", MatchType.Exact) & "' AND STAZIONE = 1"
                Else
                    RicercaStazione.Filter = " CHIAVEPADRE='' AND CODICECOMMESSA='' AND STAZIONE = 1"
                    RicercaStazione.Enable = False
                End If
                If Not (Request("stazione") & "").Trim = "" Then
                    RicercaStazione.Value = Request("stazione")
                End If
                RicercaStazione.OnChangeValue &= "DeActivateActionKeyList('windowlavorazione');DeActivateFunctionKeyList('toolwindowlavorazione');AjaxExecute('" & Url & "','" & Container2 & "','POST','windowlavorazione');"
                C.Controls.Add(RicercaStazione)
                R.Cells.Add(C)

                Table.Rows.Add(R)

            End If

            ' The inner table is attached only at the end, so an exception in either branch leaves
            ' CellPrincipale empty.
            CellPrincipale.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the grid's header row to Table: two label columns that depend on the mode, seven 45px
    ''' day columns whose tooltips show each date, and a blank 50px column. modalita is compared
    ''' here without Trim.
    ''' </summary>
    Private Sub GeneraWindowLavorazioneSettimana_Tabella_Header(ByRef Table As Table, PrimoGiornoSet As Date)
        Try
            Dim R As New TableRow : R.CssClass = "HeaderRow"
            Dim H As TableHeaderCell

            H = New TableHeaderCell
            ' When the window is filtered by employee, its rows are job orders and stations. In
            ' any other mode the rows are employees and work centres.
            If (Request("modalita") & "") = "xdipendente" Then
                H.Text = Translate(Language, "commessa", "")
            Else
                H.Text = Translate(Language, "dipendente", "")
            End If
            R.Cells.Add(H)

            H = New TableHeaderCell
            If (Request("modalita") & "") = "xdipendente" Then
                H.Text = Translate(Language, "stazione", "")
            Else
                H.Text = Translate(Language, "centrodilavoro", "")
            End If
            R.Cells.Add(H)

            H = New TableHeaderCell
            H.Width = Unit.Pixel(45)
            H.Text = Translate(Language, "lun", "")
            H.ToolTip = Translate(Language, "lunedi", "") & " " & PrimoGiornoSet.ToString("dd/MM/yyyy")
            R.Cells.Add(H)

            ' PrimoGiornoSet is passed ByVal, so moving it forward one day at a time only affects
            ' the tooltips here: Monday shows the first day and Sunday shows the first day plus
            ' six.
            PrimoGiornoSet = PrimoGiornoSet.AddDays(1)

            H = New TableHeaderCell
            H.Width = Unit.Pixel(45)
            H.Text = Translate(Language, "mar", "")
            H.ToolTip = Translate(Language, "martedi", "") & " " & PrimoGiornoSet.ToString("dd/MM/yyyy")
            R.Cells.Add(H)

            PrimoGiornoSet = PrimoGiornoSet.AddDays(1)

            H = New TableHeaderCell
            H.Width = Unit.Pixel(45)
            H.Text = Translate(Language, "mer", "")
            H.ToolTip = Translate(Language, "mercoledi", "") & " " & PrimoGiornoSet.ToString("dd/MM/yyyy")
            R.Cells.Add(H)

            PrimoGiornoSet = PrimoGiornoSet.AddDays(1)

            H = New TableHeaderCell
            H.Width = Unit.Pixel(45)
            H.Text = Translate(Language, "gio", "")
            H.ToolTip = Translate(Language, "giovedi", "") & " " & PrimoGiornoSet.ToString("dd/MM/yyyy")
            R.Cells.Add(H)

            PrimoGiornoSet = PrimoGiornoSet.AddDays(1)

            H = New TableHeaderCell
            H.Width = Unit.Pixel(45)
            H.Text = Translate(Language, "ven", "")
            H.ToolTip = Translate(Language, "venerdi", "") & " " & PrimoGiornoSet.ToString("dd/MM/yyyy")
            R.Cells.Add(H)

            PrimoGiornoSet = PrimoGiornoSet.AddDays(1)

            H = New TableHeaderCell
            H.Width = Unit.Pixel(45)
            H.Text = Translate(Language, "sab", "")
            H.ToolTip = Translate(Language, "sabato", "") & " " & PrimoGiornoSet.ToString("dd/MM/yyyy")
            R.Cells.Add(H)

            PrimoGiornoSet = PrimoGiornoSet.AddDays(1)

            H = New TableHeaderCell
            H.Width = Unit.Pixel(45)
            H.Text = Translate(Language, "dom", "")
            H.ToolTip = Translate(Language, "domenica", "") & " " & PrimoGiornoSet.ToString("dd/MM/yyyy")
            R.Cells.Add(H)

            ' Trailing column with no caption, giving the rows below a 50px slot after Sunday.
            H = New TableHeaderCell
            H.Width = Unit.Pixel(50)
            H.Text = ""
            R.Cells.Add(H)

            Table.Rows.Add(R)
        Catch ex As Exception
            ' A failure is logged and the row is not added, so the grid is left without a header
            ' row.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
