' Builds and handles a form that records a block of worked hours for a production order in one
' step, split into one interval per day. GeneraWindowLavorazioni_Blocco_Tabella rebuilds the
' header and the main form from the current request each time it runs. Every popup change and
' button click reposts all live field values through AjaxExecute into the same window, so the
' method runs again with the new values. With anteprima set, it also lists the intervals.
' ControllaDatiLavorazioni_Blocco returns the message key of the first failed check, or an empty
' string. InserisciBloccoLavorazioni writes one hour record per interval, using the same splitting
' rule as the preview.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel
Imports WebWindow
Imports ControlliGrafici
Imports PopUpRicerca
Imports SelezionaData

Partial Class OperazioniOreCommessa
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Builds the form as rows of a single table: employee, work centre, order or barcode, station,
    ''' start date, total hours, hours per day and the two buttons, then optional preview rows. Each
    ''' control restores its value from the request. Any exception is logged by the Catch and the
    ''' main table is then not added to Window, so only the header table is shown.
    ''' </summary>
    Private Sub GeneraWindowLavorazioni_Blocco_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim cn As New Odbc.OdbcConnection
        Try
            cn.ConnectionString = Login.DBAziendaString
            ' The connection is used only by RecuperaImpiantoProduzione and
            ' RecuperaRepartoProduzione when the employee's default work centre is resolved. The
            ' Finally block closes it on every exit path.
            cn.Open()

            ' The header table is added to Window first, so it sits above the main table added at
            ' the end.
            GeneraWindowLavorazioni_Blocco_Tabella_Intestazione(Window)
            Dim Tabella As Table
            Dim Riga As TableRow
            Dim Cella As TableCell

            ' tabella principale
            Tabella = New Table
            Tabella.CssClass = "InTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0

            ' Req is spliced into the JavaScript string literal of every AjaxExecute call below.
            ' Each '+ encodeURIComponent(...)+' fragment closes the literal, reads the live field
            ' in the browser at click time and reopens the literal, so the repost carries what the
            ' user has entered rather than what was rendered. The values of app, page, azione and
            ' chiaverilevazione are fixed when the page is rendered.
            Dim Req As String = "app=" & Request("app")
            Req &= "&page=" & Request("page")
            Req &= "&azione=" & Request("azione")
            Req &= "&chiaverilevazione='+ encodeURIComponent('" & Request("chiaverilevazione") & "')+'"
            Req &= PopUpRicerca.PopupRicerca.GetRequest(ClientID, "RicercaCommessa", "commessa")
            Req &= PopUpRicerca.PopupRicerca.GetRequest(ClientID, "RicercaStazione", "stazione")
            ' These element ids must stay in step with the TextBox IDs RicercaChiaveComponente,
            ' TextBloccoOre and TextDivisione set further down, each prefixed with this control's
            ' ClientID.
            Req &= "&chiavecomponente='+ encodeURIComponent($('" & ClientID & "_RicercaChiaveComponente').value)+'"
            Req &= PopUpRicerca.PopupRicerca.GetRequest(ClientID, "RicercaDipendente", "dipendente")
            Req &= PopUpRicerca.PopupRicerca.GetRequest(ClientID, "RicercaCentroDiLavoro", "centrodilavoro")
            Req &= SelezionaData.SelezionaData.GetRequest(ClientID, "SelDataInizio", "datainizio")
            Req &= "&textore='+ encodeURIComponent($('" & ClientID & "_TextBloccoOre').value)+'"
            Req &= "&textdivisione='+ encodeURIComponent($('" & ClientID & "_TextDivisione').value)+'"

            GeneraUrl(Req, True)

            ' Intestazione blocco
            Riga = New TableRow
            Riga.CssClass = "HeaderRow"
            Dim CellaH As New TableHeaderCell
            CellaH.ColumnSpan = 4
            CellaH.Width = Unit.Percentage(100)
            CellaH.Text = Language.Translate("datilavorazione")
            Riga.Cells.Add(CellaH)
            Tabella.Rows.Add(Riga)

            'Dipendente
            Riga = New TableRow
            Cella = New TableCell
            Cella.Width = Unit.Percentage(20)
            Cella.Text = Language.Translate("dipendente")
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(80)
            Cella.ColumnSpan = 3
            ' Employee popup over an_hr_dipendenti, showing the code with first name and surname
            ' joined. A non-blank dipendente in the request is restored as its value.
            Dim CombolavoratoriDip As New PopUpRicerca.PopupRicerca(Login, "RicercaDipendente", "an_hr_dipendenti", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5")
            CombolavoratoriDip.CodeField = "CODICE"
            CombolavoratoriDip.DescriptionField = "CONCAT(NOME, ' ', COGNOME)"
            CombolavoratoriDip.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
            CombolavoratoriDip.Width = Unit.Percentage(90)
            If (Request("dipendente") & "").Trim <> "" Then CombolavoratoriDip.Value = Request("dipendente")
            ' solo codici numerici dei tipi reparto
            Dim TipiRepartoSql As String = String.Join(",", (Request("tipireparto") & "").Split(","c).Select(Function(t) t.Trim).Where(Function(t) t.Length > 0 AndAlso t.All(AddressOf Char.IsDigit)))
            ' An employee qualifies when REPARTOPROD is a department of one of those types, or
            ' when the comma list REPARTIABILITATI contains such a department. Both sides of the
            ' LIKE are wrapped in commas so that only whole codes match: ",A1,B12," matches
            ' "%,B12,%" but not "%,B1,%".
            CombolavoratoriDip.Filter = "( REPARTOPROD IN ( " &
                "  SELECT CODICE FROM an_prz_reparti WHERE " & Utility.SQL_DittaStato(True) & " AND TIPO IN (" & TipiRepartoSql & ") " &
                ") OR EXISTS ( " &
                "  SELECT 1 FROM an_prz_reparti " &
                "  WHERE " & Utility.SQL_DittaStato(True, True) & " " &
                "  AND CONCAT(',', an_hr_dipendenti.REPARTIABILITATI ,',') LIKE CONCAT('%,', an_prz_reparti.CODICE, ',%') " &
                "  AND TIPO IN (" & TipiRepartoSql & ") " &
                ") )"
            Dim ChiaveDip As String
            ' Unless every employee may be handled, the popup is limited to the logged-in HR
            ' employee and the full tree of employees under them. A Nothing tree is raised as an
            ' error, which ends the build through the outer Catch. With no HR employee on the
            ' login, the list stays empty and the clause becomes CODICE IN ('').
            If Me.GESTISCI_TUTTI_DIPENDENTI = False Then
                Dim Fh As New PWKernel.FunzioniHR(Login)
                Dim ListaDipendentiResponsabile As New ArrayList
                If Login.DipendenteHR.IsNotEmpty Then
                    ListaDipendentiResponsabile = Fh.RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(Login.DipendenteHR)
                    If ListaDipendentiResponsabile Is Nothing Then
                        Throw New Exception("er_RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile_" & Login.DipendenteHR)
                    Else
                        ' The responsible employee is appended only when the tree does not already
                        ' contain them, so they appear once in the IN list.
                        If ListaDipendentiResponsabile.Contains(Login.DipendenteHR) = False Then
                            ListaDipendentiResponsabile.Add(Login.DipendenteHR)
                        End If
                    End If
                End If
                CombolavoratoriDip.Filter &= " AND CODICE IN ('" & String.Join("','", ListaDipendentiResponsabile.ToArray) & "')"
            End If
            CombolavoratoriDip.AutocompleteIfSingleEntry = True
            ' ChiaveDip is read after Filter and AutocompleteIfSingleEntry are set. Further down,
            ' it stands in for the employee whenever the request has no dipendente key at all.
            ChiaveDip = CombolavoratoriDip.PrecomputeValue
            ' Changing the employee reposts with cambiodip=true, so that the work-centre block
            ' below gives priority to the new employee's default centre.
            CombolavoratoriDip.OnChangeValue = "DeActivateActionKeyList('windowlavorazione');DeActivateFunctionKeyList('toolwindowlavorazione');AjaxExecute('" & Req & "&cambiodip=true','" & Request("container2") & "','POST','windowlavorazione');"
            Cella.Controls.Add(CombolavoratoriDip)

            CombolavoratoriDip.HighLight = True
            Cella.Controls.Add(CombolavoratoriDip)

            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            'Centro di lavoro
            Riga = New TableRow
            Cella = New TableCell
            Cella.Width = Unit.Percentage(20)
            Cella.Text = Language.Translate("centrodilavoro")
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(80)
            Cella.ColumnSpan = 3
            Dim ComboCentroDiLavoro As New PopUpRicerca.PopupRicerca(Login, "RicercaCentroDiLavoro", "an_prz_impianti", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5")
            ' Uses the same department types as the employee filter, but each one quoted: "3,5,7"
            ' becomes TIPO IN ('3','5','7').
            ComboCentroDiLavoro.Filter = "REPARTO IN (SELECT CODICE FROM an_prz_reparti WHERE " & Utility.SQL_DittaStato(True) & " AND TIPO IN ('" & TipiRepartoSql.Replace(",", "','") & "'))"
            ComboCentroDiLavoro.HighLight = True
            ComboCentroDiLavoro.Width = Unit.Percentage(90)
            ComboCentroDiLavoro.AutocompleteIfSingleEntry = True

            Dim ImpiantoDefault As String = ""
            ' The employee's HR data is loaded when the request names an employee, or when the
            ' request carries no dipendente key and ChiaveDip is set. In the second case If
            ' returns ChiaveDip, because Request("dipendente") is Nothing. An employee code with
            ' no HR record throws.
            If (Request("dipendente") & "").Trim.IsNotEmpty OrElse (Request("dipendente") Is Nothing AndAlso ChiaveDip.IsNotEmpty) Then
                Dim DatiDipendente As PWKernel.FunzioniHR.DatiHrDipendente = FunzioniHR.PrelevaAnagraficaDatiHR((If(Request("dipendente"), ChiaveDip) & "").Trim)
                If DatiDipendente.Codice.IsEmpty Then Throw New Exception("er_PrelevaAnagraficaDatiHR_" & (If(Request("dipendente"), ChiaveDip) & "").Trim)

                ' With FILTRA_SEDE_IMPIANTI, the centres are narrowed to those with an empty site
                ' or the employee's own site.
                If Me.FILTRA_SEDE_IMPIANTI AndAlso DatiDipendente.Sede.IsNotEmpty Then
                    ComboCentroDiLavoro.Filter &= " AND (SEDE = '' OR SEDE = '" & Utility.ValidateString(DatiDipendente.Sede) & "')"
                End If

                'carico l'impianto associato al dipendente selezionato
                ImpiantoDefault = DatiDipendente.ImpiantoDefault
                'se l'impianto non è vuoto attivo la ricerca sulla bag
                If ImpiantoDefault.IsNotEmpty Then
                    ' A default centre or its department that cannot be loaded throws. A centre
                    ' without a department just drops the default, leaving the popup unfiltered by
                    ' it.
                    Dim ImpiantoLoaded As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione = FunzioniAnagrafiche.RecuperaImpiantoProduzione(cn, ImpiantoDefault)
                    If ImpiantoLoaded.Codice.IsEmpty Then Throw New Exception("er_RecuperaImpiantoProduzione_" & ImpiantoDefault)
                    If ImpiantoLoaded.Reparto.IsEmpty Then
                        ImpiantoDefault = ""
                    Else
                        Dim RepartoLoaded As PWKernel.FunzioniAnagrafiche.RepartoProduzione = FunzioniAnagrafiche.RecuperaRepartoProduzione(cn, ImpiantoLoaded.Reparto)
                        If RepartoLoaded.Codice.IsEmpty Then Throw New Exception("er_RecuperaRepartoProduzione_" & ImpiantoLoaded.Reparto)

                        ' Unlike TipiRepartoSql, this check splits the raw tipireparto text on
                        ' commas without trimming or filtering each token, and compares the
                        ' department type as text. A type not in the list drops the default.
                        ' Otherwise, with SOLO_IMPIANTO_DEFAULT set, the popup offers only that
                        ' centre.
                        If (Request("tipireparto") & "").Trim.Split(",").Contains(CStr(RepartoLoaded.Tipo)) = False Then
                            ImpiantoDefault = ""
                        ElseIf Me.SOLO_IMPIANTO_DEFAULT Then
                            ComboCentroDiLavoro.Filter &= " AND CODICE = '" & Utility.ValidateString(ImpiantoDefault) & "'"
                        End If
                    End If
                End If
            End If

            'se richiamo in ajax per aggiornamento filtro del dipendente mantengo il centro di lavoro precedentemente selezionato se non è vuoto
            If (Request("cambiodip") & "").Trim.IsNotEmpty AndAlso (Request("cambiodip") & "").Trim = "true" Then
                ' Precedence for the centre value: after an employee change, the default centre
                ' wins and the previous choice is kept only when there is no default. On a request
                ' without any dipendente key, the default of the precomputed employee is used.
                ' Otherwise the centre sent in the request is restored.
                If ImpiantoDefault.IsNotEmpty Then
                    ComboCentroDiLavoro.Value = ImpiantoDefault
                ElseIf Request("centrodilavoro") IsNot Nothing Then
                    ComboCentroDiLavoro.Value = Request("centrodilavoro")
                End If
            ElseIf Request("dipendente") Is Nothing AndAlso ChiaveDip.IsNotEmpty AndAlso ImpiantoDefault.IsNotEmpty Then
                ComboCentroDiLavoro.Value = ImpiantoDefault
            ElseIf Request("centrodilavoro") IsNot Nothing Then
                ComboCentroDiLavoro.Value = Request("centrodilavoro")
            End If

            Cella.Controls.Add(ComboCentroDiLavoro)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            ' commessa lavorazione
            Riga = New TableRow
            Cella = New TableCell
            Cella.Width = Unit.Percentage(20)
            Cella.Text = Language.Translate("commessa")
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(35)

            Dim Combocommessa As New PopUpRicerca.PopupRicerca(Login, "RicercaCommessa", "dt_commes", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5")
            ' Orders with AVANZAMENTO 'C' are hidden unless the VEDITUTTECOMMESSE function is
            ' present and parses as True. A value that Boolean.Parse cannot read throws and ends
            ' the build through the outer Catch.
            If ListaFunzioni.ContainsKey("VEDITUTTECOMMESSE") = False OrElse Boolean.Parse(ListaFunzioni("VEDITUTTECOMMESSE")) = False Then
                Combocommessa.Filter = "AVANZAMENTO<>'C'"
            End If
            Combocommessa.HighLight = True
            Combocommessa.Width = Unit.Percentage(90)
            ' Changing the order reposts without cambiodip, which rebuilds the station popup below
            ' with the filter for the new order.
            Combocommessa.OnChangeValue &= "DeActivateActionKeyList('windowlavorazione');DeActivateFunctionKeyList('toolwindowlavorazione');AjaxExecute('" & Req & "','" & Request("container2") & "','POST','windowlavorazione');"
            If (Request("commessa") & "").Trim <> "" Then Combocommessa.Value = Request("commessa")
            Cella.Controls.Add(Combocommessa)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Percentage(10)
            Cella.Text = " o " & Language.Translate("barcode")
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(35)
            ' The barcode field takes a component key as an alternative to the order. When the key
            ' is greater than zero, InserisciBloccoLavorazioni takes the order from that
            ' component's detail row instead. Its ID is read by Req.
            Dim TextChiaveComponente As New TextBox
            TextChiaveComponente.CssClass = "InputRed"
            TextChiaveComponente.Width = Unit.Percentage(98)
            TextChiaveComponente.ID = "RicercaChiaveComponente"
            If (Request("chiavecomponente") & "").Trim <> "" Then TextChiaveComponente.Text = Request("chiavecomponente") & ""
            Cella.Controls.Add(TextChiaveComponente)

            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            'Stazione
            Riga = New TableRow
            Cella = New TableCell
            Cella.Width = Unit.Percentage(25)
            Cella.Text = Language.Translate("stazione")
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(75)
            Cella.ColumnSpan = 6
            Dim CombolavoratoriStazione As New PopUpRicerca.PopupRicerca(Login, "RicercaStazione", "dt_commes_detail", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5")
            CombolavoratoriStazione.Width = Unit.Percentage(90)
            CombolavoratoriStazione.CodeField = "CHIAVE"
            CombolavoratoriStazione.DescriptionField = "CODICEPRODOTTO"

            ' Stations are top-level rows (empty CHIAVEPADRE) of the chosen order flagged STAZIONE
            ' = 1, keyed by CHIAVE. Without an order, the filter asks for an empty order code and
            ' the popup stays disabled until an order is picked.
            If (Request("commessa") & "").Trim <> "" Then
                CombolavoratoriStazione.Filter = " CHIAVEPADRE='' AND CODICECOMMESSA='" & Utility.ValidateString(If(Request("commessa"), ""), TelnoVan.TelnoVan.MatchType.FullString) & "' AND STAZIONE = 1"
            Else
                CombolavoratoriStazione.Filter = " CHIAVEPADRE='' AND CODICECOMMESSA='' AND STAZIONE = 1"
                CombolavoratoriStazione.Enable = False
            End If
            If (Request("stazione") & "").Trim <> "" Then CombolavoratoriStazione.Value = Request("stazione")
            Cella.Controls.Add(CombolavoratoriStazione)

            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            ' inizio
            Riga = New TableRow
            Cella = New TableCell
            Cella.Text = Language.Translate("inizio")
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.ColumnSpan = 3
            ' The chosen date returns as datainizio. The preview and InserisciBloccoLavorazioni
            ' both parse it with the exact pattern yyyyMMdd, so the first interval always starts
            ' at midnight of that day.
            Dim ComboDataInizio As New SelezionaData.SelezionaData(Login, "SelDataInizio", ClientID & "_Container5")
            DirectCast(ComboDataInizio, WebControl).Width = Unit.Percentage(90)
            ComboDataInizio.HighLight = True
            If Utility.IsDate(If(Request("datainizio"), "")) Then ComboDataInizio.Parse(Request("datainizio"))
            Cella.Controls.Add(ComboDataInizio)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            'numero ore 
            Riga = New TableRow
            Cella = New TableCell
            Cella.Text = Language.Translate("bloccoore")
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.ColumnSpan = 3
            Cella.HorizontalAlign = HorizontalAlign.Left
            ' Total hours of the block, later read with Decimal.Parse, so a fractional value such
            ' as 7.5 gives a 7 h 30 min interval. Its ID is read by Req.
            Dim TextBloccoOre As New TextBox
            TextBloccoOre.ID = "TextBloccoOre"
            TextBloccoOre.CssClass = "InputWhite"
            If (Request("textore") & "").Trim <> "" Then TextBloccoOre.Text = If(Request("textore"), "")
            Cella.Controls.Add(TextBloccoOre)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            'numero ore giornaliere
            Riga = New TableRow
            Cella = New TableCell
            Cella.Text = Language.Translate("dividiore")
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.ColumnSpan = 3
            Cella.HorizontalAlign = HorizontalAlign.Left
            ' Hours per day. When it is filled, the total is split over consecutive days into
            ' intervals of at most this many hours. When it is empty, the whole block becomes one
            ' interval.
            Dim TextDivisione As New TextBox
            TextDivisione.ID = "TextDivisione"
            TextDivisione.CssClass = "InputWhite"
            If (Request("textdivisione") & "").Trim <> "" Then TextDivisione.Text = If(Request("textdivisione"), "")
            Cella.Controls.Add(TextDivisione)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            'salva e chiudi
            Riga = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 4
            Cella.HorizontalAlign = HorizontalAlign.Right
            Dim ButtonAgg As New System.Web.UI.HtmlControls.HtmlInputButton
            ButtonAgg.Attributes.Add("class", "ButtonOrange")
            ' Anteprima reposts with anteprima=true and confermato=false, so the rerun of this
            ' method appends the preview rows. Conferma reposts with confermato=true and no
            ' anteprima flag.
            ButtonAgg.Attributes.Add("onclick", "DeActivateActionKeyList('windowlavorazione');DeActivateFunctionKeyList('toolwindowlavorazione');AjaxExecute('" & Req & "&anteprima=true&confermato=false','" & Request("container2") & "','POST','windowlavorazione');")
            ButtonAgg.Value = Language.Translate("anteprima")
            Cella.Controls.Add(ButtonAgg)

            Dim ButtonConf As New System.Web.UI.HtmlControls.HtmlInputButton
            ButtonConf.ID = "ButtonConferma"
            ButtonConf.Attributes.Add("class", "ButtonBlue")
            ButtonConf.Attributes.Add("onclick", "DeActivateActionKeyList('windowlavorazione');DeActivateFunctionKeyList('toolwindowlavorazione');AjaxExecute('" & Req & "&confermato=true','" & Request("container2") & "','POST','windowlavorazione');")
            ButtonConf.Value = Language.Translate("conferma")
            Cella.Controls.Add(ButtonConf)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            ' The preview appears only when anteprima is set, datainizio is a date and textore is
            ' filled. A textore or textdivisione that Decimal.Parse rejects throws and is logged
            ' by the outer Catch, so the main table is not added.
            If (If(Request("anteprima"), "") <> "" AndAlso Utility.IsDate(If(Request("datainizio"), ""))) AndAlso (If(Request("textore"), "") <> "") Then
                'riga con titolo generale su legenda
                Riga = New TableRow
                Cella = New TableCell
                Cella.CssClass = "BlueCell"
                Cella.Text = Language.Translate("anteprimarilevazioni")
                Riga.Cells.Add(Cella)
                Tabella.Rows.Add(Riga)

                'riga con legenda cella ripetuta                   
                Riga = New TableRow
                Riga.CssClass = "HeaderRow"
                Dim CellaHead As New TableHeaderCell
                CellaHead.Text = Language.Translate("datainizio")
                Riga.Cells.Add(CellaHead)
                CellaHead = New TableHeaderCell
                CellaHead.Text = Language.Translate("datafine")
                Riga.Cells.Add(CellaHead)
                CellaHead = New TableHeaderCell
                CellaHead.Text = "&nbsp;"
                Riga.Cells.Add(CellaHead)
                Tabella.Rows.Add(Riga)

                ' This splitting mirrors the loop in InserisciBloccoLavorazioni, so the preview
                ' lists exactly the intervals that confirming would insert. Change both together.
                Dim dataregistrazione As Date = Date.ParseExact(Request("datainizio"), "yyyyMMdd", New Globalization.DateTimeFormatInfo)
                Dim OreLavorazione As Decimal = Decimal.Parse(Request("textore"))
                If (If(Request("textdivisione"), "") <> "") Then
                    ' The first interval starts at midnight of the start date, and each later one
                    ' starts one day after the previous. Each interval lasts the per-day hours, or
                    ' the remainder when that is smaller. With 10 total hours and 4 per day: 10
                    ' gives 00:00 to 04:00, 6 gives 00:00 to 04:00 the next day, 2 gives 00:00 to
                    ' 02:00 on the third day, then -2 ends the loop. A per-day value or total of
                    ' zero or less gives no rows.
                    While OreLavorazione > 0 AndAlso Decimal.Parse(Request("textdivisione")) > 0
                        Dim datafine As Date
                        If Decimal.Parse(Request("textdivisione")) <= OreLavorazione Then
                            datafine = dataregistrazione.AddHours(Decimal.Parse(Request("textdivisione")))
                        Else
                            datafine = dataregistrazione.AddHours(OreLavorazione)
                        End If

                        Riga = New TableRow
                        Cella = New TableCell
                        Cella.Text = dataregistrazione.ToString
                        Riga.Cells.Add(Cella)
                        Cella = New TableCell
                        Cella.Text = datafine.ToString
                        Riga.Cells.Add(Cella)
                        Cella = New TableCell
                        Cella.Text = "&nbsp;"
                        Riga.Cells.Add(Cella)
                        Tabella.Rows.Add(Riga)

                        dataregistrazione = dataregistrazione.AddDays(1)
                        OreLavorazione -= Decimal.Parse(Request("textdivisione"))
                    End While
                Else
                    ' Without a per-day value, the block is a single interval from midnight
                    ' lasting the full total, which can cross midnight. For example, 30 hours ends
                    ' at 06:00 the following day.
                    Dim datafine As Date = dataregistrazione.AddHours(Decimal.Parse(Request("textore")))

                    Riga = New TableRow
                    Cella = New TableCell
                    Cella.Text = dataregistrazione.ToString
                    Riga.Cells.Add(Cella)
                    Cella = New TableCell
                    Cella.Text = datafine.ToString
                    Riga.Cells.Add(Cella)
                    Cella = New TableCell
                    Cella.Text = "&nbsp;"
                    Riga.Cells.Add(Cella)
                    Tabella.Rows.Add(Riga)
                End If

            End If

            Window.Controls.Add(Tabella)

            cn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' ConnectionState.Closed is 0, so this implicit Boolean test closes the connection in
            ' any other state, including after an exception thrown before the explicit Close.
            If cn.State Then cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the explanatory table shown above the form: a div carrying the icon class from
    ''' Login.Icona next to a translated help text. Errors are logged and swallowed, so the caller
    ''' still goes on to build the main table.
    ''' </summary>
    Private Sub GeneraWindowLavorazioni_Blocco_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As Table
            Dim Riga As TableRow
            Dim Cella As TableCell

            ' tabella principale
            Tabella = New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            Riga = New TableRow
            Cella = New TableCell
            Cella.Width = Unit.Pixel(60)
            Dim ic As New HtmlControls.HtmlGenericControl("DIV")
            ic.Attributes.Add("Class", "IconDivMedium " & Login.Icona)
            Cella.Controls.Add(ic)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Text = Language.Translate("spiegazioneinseriscilavorazione")
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Window.Controls.Add(Tabella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the reposted fields in a fixed order and returns the message key of the first
    ''' failure, or an empty string when all pass. A work centre that cannot be loaded, or any other
    ''' exception, is logged and reported as er_ControllaDatiModificaTestata.
    ''' </summary>
    Private Function ControllaDatiLavorazioni_Blocco() As String
        Dim cn As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            cn.Open()

            ' controllo centro di lavoro
            If (Request("centrodilavoro") & "").Trim = "" Then
                Return "at_vuotocentrodilavoro"
            Else
                Dim centrodilavoroCarico As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione = FunzioniAnagrafiche.RecuperaImpiantoProduzione(cn, (Request("centrodilavoro") & "").Trim)
                If centrodilavoroCarico.Codice.IsEmpty Then Throw New Exception("er_RecuperaImpiantoProduzione_" & (Request("centrodilavoro") & "").Trim)

                ' An employee is required only for centres flagged SpecificaDipendenti.
                If centrodilavoroCarico.SpecificaDipendenti AndAlso (Request("dipendente") & "").Trim = "" Then
                    Return "at_vuotodipendente"
                End If

                ' controllo di avere una commessa o almeno un componente
                If (Request("commessa") & "").Trim = "" AndAlso If(Request("chiavecomponente"), "") = "" Then
                    ' Either an order code or a component key is enough, matching the two ways
                    ' InserisciBloccoLavorazioni determines the order.
                    Return "at_vuotocommessa"
                End If
            End If

            ' controllo data
            If Utility.IsDate(If(Request("datainizio"), "")) = False Then
                Return "at_vuotodata"
            End If

            ' controllo ore
            If (Request("textore") & "").Trim = "" Then
                ' Only the presence of textore is checked here. Whether it is numeric is first
                ' tested by Decimal.Parse in the preview or the insert.
                Return "at_vuototextore"
            End If

            cn.Close()

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiModificaTestata"
        Finally
            If cn.State Then cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes the block as hour records, then passes an ok or er message key to
    ''' VaiGestioneLavorazioni. Any exception is logged and turned into
    ''' er_inseriscibloccolavorazione, including a chiavecomponente or stazione that does not
    ''' convert to Integer. Intervals inserted before a failing one are not removed by this method.
    ''' </summary>
    Private Sub InserisciBloccoLavorazioni()
        Try
            Dim ChiaveComponente As Integer = 0
            If (Request("chiavecomponente") & "").Trim <> "" Then ChiaveComponente = Request("chiavecomponente")

            'definizione commessa e stazione in base alla chiave selezionata
            Dim Commessa As String = ""
            ' A component key greater than zero takes precedence: its detail row supplies the
            ' order, and the order chosen in the form is ignored. Otherwise the order comes from
            ' the form, and the component key is the selected station, or 0 when no station is
            ' chosen.
            If ChiaveComponente > 0 Then
                Dim F As New FunzioniCommessa(Login)
                Dim Stazione As FunzioniCommessa.DettaglioRigaCommessa = F.RecuperaDettaglioRigaCommessa(ChiaveComponente)
                If Stazione.CodiceCommessa.IsEmpty() Then
                    Throw New Exception("er_CodiceCommessa")
                Else
                    'la commessa è quella selezionata nella stazione
                    Commessa = Stazione.CodiceCommessa
                End If
            Else
                Commessa = If(Request("commessa"), "")
                ChiaveComponente = 0
                If (Request("stazione") & "").Trim <> "" Then ChiaveComponente = Request("stazione")
            End If


            '-----------------------------------------
            ' caso di rilevazione per data e ore
            '-----------------------------------------
            Dim dataregistrazione As Date = Date.ParseExact(Request("datainizio"), "yyyyMMdd", New Globalization.DateTimeFormatInfo)
            Dim OreLavorazione As Decimal = Decimal.Parse(Request("textore"))
            ' Uses the same split as the preview. Each interval is inserted for the same employee,
            ' order, component and work centre. A returned key of zero or less throws and skips
            ' the remaining intervals.
            If (If(Request("textdivisione"), "") <> "") Then
                While OreLavorazione > 0 AndAlso Decimal.Parse(Request("textdivisione")) > 0
                    Dim datafine As Date
                    If Decimal.Parse(Request("textdivisione")) <= OreLavorazione Then
                        datafine = dataregistrazione.AddHours(Decimal.Parse(Request("textdivisione")))
                    Else
                        datafine = dataregistrazione.AddHours(OreLavorazione)
                    End If
                    Dim chiaverilevazione As Integer = FunzioniOrdiniProduzione.InserisciRilevazioneOreCYVINOR(dataregistrazione, datafine, (Request("dipendente") & ""), Commessa, ChiaveComponente, Request("centrodilavoro"), "", True, True, True)

                    If chiaverilevazione <= 0 Then
                        Throw New Exception("er_InserisciRilevazioneOre")
                    End If

                    dataregistrazione = dataregistrazione.AddDays(1)
                    OreLavorazione -= Decimal.Parse(Request("textdivisione"))
                End While
            Else

                Dim datafine As Date = dataregistrazione.AddHours(Decimal.Parse(Request("textore")))
                Dim chiaverilevazione As Integer = FunzioniOrdiniProduzione.InserisciRilevazioneOreCYVINOR(dataregistrazione, datafine, (Request("dipendente") & ""), Commessa, ChiaveComponente, Request("centrodilavoro"), "", True, True, True)

                If chiaverilevazione <= 0 Then
                    Throw New Exception("er_InserisciRilevazioneOre")
                End If
            End If

            ' Reached only after every interval has returned a positive key.
            VaiGestioneLavorazioni("ok_inseriscibloccolavorazione")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiGestioneLavorazioni("er_inseriscibloccolavorazione")
        End Try
    End Sub
End Class
