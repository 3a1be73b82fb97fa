' Builds the data-entry table of the work-recording window and adds it to the given WebWindow. One
' method opens an ODBC connection to the company database and writes the heading. It then
' assembles a JavaScript query string that reposts every field through AjaxExecute, so a lookup
' change or the confirm button re-renders the window with the current inputs. In single-entry mode
' it adds employee and work-centre lookups, filtered by the "tipireparto" request value, the
' employee's HR data and several flags; in multi-entry mode it hands a request-driven number of
' lines to GeneraWindowLavorazione_Tabella_InserimentoMultiplo. Exceptions are logged, not
' rethrown, and the connection is closed in Finally.
Imports PWKernel
Imports TelnoVan
Imports TelnoVan.Extensions
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports PopUpRicerca
Imports SelezionaData
Imports System.Data.Odbc

Partial Public Class OperazioniOreCommessa
    Inherits System.Web.UI.UserControl

#Region "Sezione Tabellare"

    ''' <summary>
    ''' Window receives the finished table. Dettagliato picks the time fields per line in
    ''' multi-entry mode: start and end date, hour and minute, or a single hours field. It is also
    ''' passed on to the multi-entry builder.
    ''' </summary>
    Private Sub GeneraWindowLavorazione_Tabella(ByRef Window As WebWindow.WebWindow, ByVal Dettagliato As Boolean)
        ' This connection is used for the plant and department lookups and by the multi-entry
        ' builder, so it must stay open until the rows are built.
        Dim DbEasyLook As New Odbc.OdbcConnection
        Try
            DbEasyLook.ConnectionString = Login.DBAziendaString
            DbEasyLook.Open()

            ' The heading is written before anything can fail. If a later step throws, the heading
            ' stays in the window but the table is never added, because it is attached only at the
            ' end of the Try.
            GeneraWindowLavorazione_Tabella_Intestazione(Window)

            'Tabella
            Dim Table As New Table()
            Table.CssClass = "InTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 1
            Table.CellSpacing = 0

            ' The line count defaults to 1 and is read from "numeroriga". Integer.Parse throws on
            ' non-numeric text, which lands in the Catch and leaves the window without a table.
            Dim numerolinea As Integer = 1
            If (Request("numeroriga")) IsNot Nothing AndAlso Request("numeroriga").Trim() <> "" Then numerolinea = Integer.Parse(Request("numeroriga"))
            ' "aggiungiriga" adds one line. For example, numeroriga=3 with azione2=aggiungiriga
            ' gives 4 lines, and 4 is written back into the url so the next post keeps them.
            If Request("azione2") IsNot Nothing AndAlso Request("azione2").Trim() = "aggiungiriga" Then numerolinea = numerolinea + 1

            ' url lives inside a single-quoted JavaScript string literal. Server-side values are
            ' JavaScriptStringEncode'd. Client-side values are spliced in as
            ' '+encodeURIComponent(...)+' so they are read from the page and URI-encoded when the
            ' handler runs, not when the page is built.
            Dim url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            url += "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            url += "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
            url += "&dettagliato=" & HttpUtility.JavaScriptStringEncode(Request("dettagliato"))
            url += "&chiaverilevazione='+ encodeURIComponent('" & HttpUtility.JavaScriptStringEncode(Request("chiaverilevazione")) & "')+'"

            'ricerche valori
            url += PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaCommessa", "commessa", False)
            ' The lookup values are posted as "commessa" and "stazione", the same keys read back
            ' from Request further down.
            url += PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaStazione", "stazione", False)

            Dim Row As TableRow
            Dim HeaderCell As TableHeaderCell
            Dim Cell As TableCell
            Dim Ricerca As PopUpRicerca.PopupRicerca
            Dim Button As HtmlInputButton

            ' Multi-entry fields carry the line index as a suffix (dip1, imp1, data1, ... dipN),
            ' so every line survives a repost. numeroriga is included so the line count survives
            ' too.
            If INSERISCI_MULTI_LAVORAZIONI Then
                url += "&numeroriga=" + CStr(numerolinea)
                For i = 1 To numerolinea
                    url += PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaDip" & i, "dip" & i, False)
                    url += PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaImp" & i, "imp" & i, False)
                    url += SelezionaData.SelezionaData.GetRequest(Me.ClientID, "SelData" & i, "data" & i)
                    ' Detailed mode posts a start and an end date, hour and minute per line.
                    ' Otherwise only an hours value is posted, plus the note in both cases.
                    If Dettagliato Then
                        url += "&ora" & i & "='+encodeURIComponent($('" & Me.ClientID & "_TextOra" & i & "').value)+'"
                        url += "&min" & i & "='+encodeURIComponent($('" & Me.ClientID & "_TextMin" & i & "').value)+'"
                        url += SelezionaData.SelezionaData.GetRequest(Me.ClientID, "SelDataF" & i, "dataf" & i)
                        url += "&oraf" & i & "='+encodeURIComponent($('" & Me.ClientID & "_TextOraF" & i & "').value)+'"
                        url += "&minf" & i & "='+encodeURIComponent($('" & Me.ClientID & "_TextMinF" & i & "').value)+'"
                    Else
                        url += "&ore" & i & "='+encodeURIComponent($('" & Me.ClientID & "_TextOre" & i & "').value)+'"
                    End If
                    url += "&nota" & i & "='+encodeURIComponent($('" & Me.ClientID & "_TextNote" & i & "').value)+'"
                Next
            Else
                ' Single-entry mode posts exactly one set of fields. Their names match the Request
                ' keys read when the employee and work-centre lookups are built.
                url += PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaDipendente", "dipendente", False) 'lo metto solo fuori dal ciclo
                url += PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaCentroDiLavoro", "centrodilavoro", False) 'lo metto solo fuori dal ciclo
                url += SelezionaData.SelezionaData.GetRequest(Me.ClientID, "SelDataInizio", "datainizio")
                url += SelezionaData.SelezionaData.GetRequest(Me.ClientID, "SelDataFine", "datafine")
                url += "&chiavecomponente='+ encodeURIComponent($('" & Me.ClientID & "_RicercaChiaveComponente').value)+'"
                url += "&orainizio='+ encodeURIComponent($('" & Me.ClientID & "_TextOraInizio').value)+'"
                url += "&orafine='+ encodeURIComponent($('" & Me.ClientID & "_TextOraFine').value)+'"
                url += "&minutiinizio='+ encodeURIComponent($('" & Me.ClientID & "_TextMinutiInizio').value)+'"
                url += "&minutifine='+ encodeURIComponent($('" & Me.ClientID & "_TextMinutiFine').value)+'"
            End If

            ' After this point url is reused by the employee and commessa change handlers and by
            ' the confirm button. Each adds at most its own flag (cambiodip or confermato), so a
            ' field must be appended above to be reposted.
            GeneraUrl(url, True)

            'Intestazione
            Row = New TableRow()
            Row.CssClass = "HeaderRow"
            HeaderCell = New TableHeaderCell()
            HeaderCell.ColumnSpan = If(Dettagliato, 7, 7)
            HeaderCell.Width = Unit.Percentage(100)
            HeaderCell.Text = Language.Translate("datilavorazione", "")
            Row.Cells.Add(HeaderCell)
            Table.Rows.Add(Row)

            If Not INSERISCI_MULTI_LAVORAZIONI Then
                'solo codici numerici dei tipi reparto
                Dim tipiRepartoSql As String = String.Join(",", If(Request("tipireparto"), "").Split(","c).Select(Function(t) t.Trim()).Where(Function(t) t <> "" AndAlso t.All(Function(ch) Char.IsDigit(ch))))

                'DIPENDENTE
                Row = New TableRow()
                Cell = New TableCell()
                Cell.Width = Unit.Percentage(25)
                Cell.Text = Language.Translate("dipendente", "")
                Row.Cells.Add(Cell)

                Cell = New TableCell()
                Cell.Width = Unit.Percentage(75)
                Cell.ColumnSpan = 6
                ' The employee lookup over an_hr_dipendenti shows CODICE plus name and surname.
                Ricerca = New PopUpRicerca.PopupRicerca(Login, "RicercaDipendente", "an_hr_dipendenti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                Ricerca.CodeField = "CODICE"
                Ricerca.DescriptionField = "CONCAT(NOME, ' ', COGNOME)"
                Ricerca.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
                Ricerca.HighLight = True
                Ricerca.Width = Unit.Percentage(90)
                If (Request("dipendente")) IsNot Nothing AndAlso Request("dipendente").Trim() <> "" Then
                    Ricerca.Value = Request("dipendente")
                End If
                ' An employee qualifies if the production department's type is in the list, or if
                ' any department in the employee's REPARTIABILITATI list has such a type. Wrapping
                ' that list in commas makes the LIKE match whole codes only: for code R1 the
                ' pattern '%,R1,%' matches ",R1,R12," but not ",R12,".
                Ricerca.Filter = "( REPARTOPROD IN ( " & _
                                        "  SELECT CODICE FROM an_prz_reparti WHERE " & Utility.SQL_DittaStato(True, False, "DITTA", "") & _
                                        " AND TIPO IN (" & If(tipiRepartoSql = "", "NULL", tipiRepartoSql) & ") " & _
                                    ") OR EXISTS (" & _
                                        "   SELECT 1 FROM an_prz_reparti" & _
                                        "   WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & _
                                        "   AND CONCAT(',', an_hr_dipendenti.REPARTIABILITATI ,',') LIKE CONCAT('%,', an_prz_reparti.CODICE, ',%')" & _
                                        "   AND TIPO IN (" & If(tipiRepartoSql = "", "NULL", tipiRepartoSql) & ") " & _
                                    "))"
                ' Unless all employees may be managed, the choice is limited to the full tree
                ' under the logged user's HR code, plus that user. With no HR code the list stays
                ' empty and the clause becomes CODICE IN (''), so only an empty code can match.
                If Not GESTISCI_TUTTI_DIPENDENTI Then
                    Dim FunzioniHrKernel As PWKernel.FunzioniHR = New PWKernel.FunzioniHR(Login)
                    Dim Dipendenti As ArrayList = New ArrayList

                    If TelnoVan.Extensions.StringExtensions.IsNotEmpty(Login.DipendenteHR) Then
                        Dipendenti = FunzioniHrKernel.RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(Login.DipendenteHR)

                        ' A Nothing tree is treated as an error. The message carries the code, and
                        ' the Catch logs it.
                        If Dipendenti Is Nothing Then
                            Throw New Exception("er_RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile_" & Login.DipendenteHR)
                        End If

                        If Not Dipendenti.Contains(Login.DipendenteHR) Then
                            Dipendenti.Add(Login.DipendenteHR)
                        End If
                    End If

                    Ricerca.Filter &= " AND CODICE IN ('" & String.Join("','", Dipendenti.ToArray()) & "')"
                End If
                Ricerca.AutocompleteIfSingleEntry = True
                ' The precomputed value becomes the default employee when the request has no
                ' "dipendente" key at all, for example on the first opening of the window.
                Dim dipendentedefault As String = Ricerca.PrecomputeValue()
                ' Changing the employee reposts with cambiodip=true, so the work-centre default
                ' below is recomputed for the new employee.
                Ricerca.OnChangeValue = "DeActivateActionKeyList('windowlavorazione');" & _
                                "DeActivateFunctionKeyList('toolwindowlavorazione');" & _
                                "AjaxExecute('" + url + "&cambiodip=true','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowlavorazione');"
                Cell.Controls.Add(Ricerca)
                Row.Cells.Add(Cell)
                Table.Rows.Add(Row)

                'CENTRODILAVORO
                Row = New TableRow()
                Cell = New TableCell()
                Cell.Width = Unit.Percentage(25)
                Cell.Text = Language.Translate("centrodilavoro", "")
                Row.Cells.Add(Cell)

                Cell = New TableCell()
                Cell.Width = Unit.Percentage(75)
                Cell.ColumnSpan = 6
                ' The work-centre lookup over an_prz_impianti is limited to departments whose type
                ' is in the list.
                Ricerca = New PopUpRicerca.PopupRicerca(Login, "RicercaCentroDiLavoro", "an_prz_impianti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                ' The digits are quoted here. For example, "3,5" gives TIPO IN ('3','5'), and an
                ' empty list gives TIPO IN ('').
                Ricerca.Filter = "REPARTO IN (SELECT CODICE FROM an_prz_reparti WHERE " & Utility.SQL_DittaStato(True, False, "DITTA", "") & " AND TIPO IN ('" & tipiRepartoSql.Replace(",", "','") & "'))"
                Ricerca.HighLight = True
                Ricerca.Width = Unit.Percentage(90)
                Ricerca.AutocompleteIfSingleEntry = True

                Dim impiantodefault As String = ""
                Dim datihrdip As PWKernel.FunzioniHR.DatiHrDipendente = Nothing
                ' AndAlso binds tighter than OrElse. The block runs for a non-blank posted
                ' employee, or when the key is missing and a default exists. A posted but blank
                ' employee skips it: no department filter is applied and there is no default
                ' plant.
                If TelnoVan.Extensions.StringExtensions.IsNotEmpty(If(Request("dipendente"), "").Trim()) OrElse (Request("dipendente")) Is Nothing AndAlso TelnoVan.Extensions.StringExtensions.IsNotEmpty(dipendentedefault) Then

                    ' When the key is present the posted value wins. Otherwise the precomputed
                    ' default is used.
                    Dim codicedipendente As String = If(Request("dipendente"), dipendentedefault)
                    datihrdip = FunzioniHR.PrelevaAnagraficaDatiHR(If(codicedipendente, "").Trim())
                    ' An empty Codice means no HR record was found, which aborts the rendering
                    ' through the Catch.
                    If TelnoVan.Extensions.StringExtensions.IsEmpty(datihrdip.Codice) Then
                        Throw New Exception("er_PrelevaAnagraficaDatiHR_" & If(codicedipendente, "").Trim())
                    End If
                    ' This narrows the lookup to the employee's departments: RepartoProd plus the
                    ' RepartiAbilitati list, with empty entries dropped. For example, "A" with
                    ' "B,,C" gives REPARTO IN ('A','B','C').
                    If TelnoVan.Extensions.StringExtensions.IsNotEmpty(datihrdip.RepartiAbilitati) OrElse TelnoVan.Extensions.StringExtensions.IsNotEmpty(datihrdip.RepartoProd) Then
                        Dim repartiAbil As New List(Of String)
                        If TelnoVan.Extensions.StringExtensions.IsNotEmpty(datihrdip.RepartoProd) Then
                            repartiAbil.Add(datihrdip.RepartoProd)
                        End If
                        If TelnoVan.Extensions.StringExtensions.IsNotEmpty(datihrdip.RepartiAbilitati) Then
                            repartiAbil.AddRange(datihrdip.RepartiAbilitati.Split(","c))
                        End If
                        Ricerca.Filter &= " AND REPARTO IN ('" & TelnoVan.Extensions.IEnumerableExtensions.Concat(repartiAbil.Where(Function(r) TelnoVan.Extensions.StringExtensions.IsNotEmpty(r)), "','") & "')"
                    End If
                    ' With site filtering on, centres with no site or with the employee's site
                    ' remain.
                    If FILTRA_SEDE_IMPIANTI AndAlso TelnoVan.Extensions.StringExtensions.IsNotEmpty(datihrdip.Sede) Then
                        Ricerca.Filter &= " AND (SEDE = '' OR SEDE = '" & Utility.ValidateString(datihrdip.Sede, TelnoVan.TelnoVan.MatchType.Exact) & "')"
                    End If
                    ' The employee's default plant is kept only if it exists, has a department,
                    ' and that department's type appears in "tipireparto". Otherwise it is cleared
                    ' to "".
                    impiantodefault = datihrdip.ImpiantoDefault
                    If TelnoVan.Extensions.StringExtensions.IsNotEmpty(impiantodefault) Then
                        Dim imppro As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione = FunzioniAnagrafiche.RecuperaImpiantoProduzione(DbEasyLook, impiantodefault)
                        If TelnoVan.Extensions.StringExtensions.IsEmpty(imppro.Codice) Then
                            Throw New Exception("er_RecuperaImpiantoProduzione_" & impiantodefault)
                        End If
                        If TelnoVan.Extensions.StringExtensions.IsEmpty(imppro.Reparto) Then
                            impiantodefault = ""
                        Else
                            'controllo sul tipo reparto
                            Dim respro As PWKernel.FunzioniAnagrafiche.RepartoProduzione = FunzioniAnagrafiche.RecuperaRepartoProduzione(DbEasyLook, imppro.Reparto)
                            If TelnoVan.Extensions.StringExtensions.IsEmpty(respro.Codice) Then
                                Throw New Exception("er_RecuperaRepartoProduzione_" & imppro.Reparto)
                            End If
                            ' The comparison runs against the raw split items. For example, "3,5"
                            ' with a department of type 5 keeps the default.
                            If Not (If(Request("tipireparto"), "").Trim().Split(","c).Contains(CStr(respro.Tipo))) Then
                                impiantodefault = ""
                            Else
                                ' This flag limits the lookup to the default plant alone.
                                If SOLO_IMPIANTO_DEFAULT Then
                                    Ricerca.Filter &= " AND CODICE = '" & Utility.ValidateString(impiantodefault, TelnoVan.TelnoVan.MatchType.Exact) & "'"
                                End If
                            End If
                        End If
                    End If
                End If

                ' After an employee change the default plant replaces any posted work centre. The
                ' posted value is used only when there is no default.
                If TelnoVan.Extensions.StringExtensions.IsNotEmpty(If(Request("cambiodip"), "").Trim()) AndAlso If(Request("cambiodip"), "").Trim() = "true" Then
                    If TelnoVan.Extensions.StringExtensions.IsNotEmpty(impiantodefault) Then
                        Ricerca.Value = impiantodefault
                    ElseIf Not Request("centrodilavoro") Is Nothing Then
                        Ricerca.Value = Request("centrodilavoro")
                    End If
                Else
                    ' On a fresh opening with a default employee, the default plant is
                    ' preselected, even if empty. In any other case a posted work centre is kept
                    ' as it was.
                    If (Request("dipendente")) Is Nothing AndAlso TelnoVan.Extensions.StringExtensions.IsNotEmpty(dipendentedefault) Then
                        Ricerca.Value = impiantodefault
                    ElseIf Not Request("centrodilavoro") Is Nothing Then
                        Ricerca.Value = Request("centrodilavoro")
                    End If
                End If

                Cell.Controls.Add(Ricerca)
                Row.Cells.Add(Cell)
                Table.Rows.Add(Row)
            End If

            'COMMESSA
            Row = New TableRow()
            Cell = New TableCell()
            Cell.Width = Unit.Percentage(25)
            Cell.Text = Language.Translate("commessa", "")
            Row.Cells.Add(Cell)

            Cell = New TableCell()
            Cell.Width = Unit.Percentage(75)
            Cell.ColumnSpan = 6
            Ricerca = New PopUpRicerca.PopupRicerca(Login, "RicercaCommessa", "dt_commes", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            ' Commesse with AVANZAMENTO 'C' are hidden unless VEDITUTTECOMMESSE is true.
            ' Boolean.Parse throws on text other than True or False, which ends in the Catch.
            If Not ListaFunzioni.ContainsKey("VEDITUTTECOMMESSE") OrElse Not Boolean.Parse(ListaFunzioni("VEDITUTTECOMMESSE")) Then
                Ricerca.Filter = "AVANZAMENTO<>'C'"
            End If
            Ricerca.HighLight = True
            Ricerca.Width = Unit.Percentage(90)
            ' &= keeps any handler already set. The repost carries no cambiodip, so only the
            ' stazione lookup is refiltered for the new commessa.
            Ricerca.OnChangeValue &= "DeActivateActionKeyList('windowlavorazione');" & _
                            "DeActivateFunctionKeyList('toolwindowlavorazione');" & _
                            "AjaxExecute('" + url + "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowlavorazione');"

            If (Request("commessa")) IsNot Nothing AndAlso Request("commessa").Trim() <> "" Then
                Ricerca.Value = Request("commessa")
            End If
            Cell.Controls.Add(Ricerca)
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            'STAZIONE
            Row = New TableRow()
            Cell = New TableCell()
            Cell.Width = Unit.Percentage(25)
            Cell.Text = Language.Translate("stazione", "")
            Row.Cells.Add(Cell)

            Cell = New TableCell()
            Cell.Width = Unit.Percentage(75)
            Cell.ColumnSpan = 6
            ' The stazione lookup over dt_commes_detail uses CHIAVE as its value and shows
            ' CODICEPRODOTTO.
            Ricerca = New PopUpRicerca.PopupRicerca(Login, "RicercaStazione", "dt_commes_detail", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            Ricerca.Width = Unit.Percentage(90)
            Ricerca.CodeField = "CHIAVE"
            Ricerca.DescriptionField = "CODICEPRODOTTO"

            If (Request("commessa")) IsNot Nothing AndAlso Request("commessa").Trim() <> "" Then
                ' Only top-level rows (empty CHIAVEPADRE) of the posted commessa with STAZIONE = 1
                ' are offered. With no commessa, the filter asks for an empty commessa code and
                ' the lookup is disabled until one is chosen.
                Ricerca.Filter = " CHIAVEPADRE='' AND CODICECOMMESSA='" & Utility.ValidateString(If(Request("commessa"), ""), TelnoVan.TelnoVan.MatchType.Exact) & "' AND STAZIONE = 1"
            Else
                Ricerca.Filter = " CHIAVEPADRE='' AND CODICECOMMESSA='' AND STAZIONE = 1"
                Ricerca.Enable = False
            End If

            If (Request("stazione")) IsNot Nothing AndAlso Request("stazione").Trim() <> "" Then
                Ricerca.Value = Request("stazione")
            End If
            Cell.Controls.Add(Ricerca)
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            ' Multi-entry mode nests a separate control built with the still-open connection, the
            ' line count, the url and Dettagliato. Single-entry mode appends its rows straight
            ' into this table.
            If INSERISCI_MULTI_LAVORAZIONI Then
                'riga di separazione
                Row = New TableRow()
                Cell = New TableCell()
                Cell.ColumnSpan = 2
                Cell.HorizontalAlign = HorizontalAlign.Center
                Cell.Text += "&nbsp;"
                Row.Cells.Add(Cell)
                Table.Rows.Add(Row)

                'INSERIMENTO MULTIPLO
                Row = New TableRow()
                Cell = New TableCell()
                Cell.ColumnSpan = 2
                Cell.Controls.Add(GeneraWindowLavorazione_Tabella_InserimentoMultiplo(DbEasyLook, numerolinea, url, Dettagliato))

                Row.Cells.Add(Cell)
                Table.Rows.Add(Row)
            Else
                GeneraWindowLavorazione_Tabella_InserimentoSingolo(Table)
            End If

            'BUTTONS
            Row = New TableRow()
            Cell = New TableCell()
            Cell.ColumnSpan = 7
            Cell.HorizontalAlign = HorizontalAlign.Right
            Button = New HtmlInputButton()
            Button.ID = "ButtonConferma"
            Button.Attributes.Add("class", "ButtonBlue")
            ' Confirming posts the full url with confermato=true into the container named by the
            ' "container2" request value.
            Button.Attributes.Add("onclick", "DeActivateActionKeyList('windowlavorazione');" & _
                            "DeActivateFunctionKeyList('toolwindowlavorazione');" & _
                            "AjaxExecute('" + url & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowlavorazione');")
            Button.Value = Language.Translate("conferma", "")
            Cell.Controls.Add(Button)
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            ' The table reaches the window only here, after every row was built without an
            ' exception.
            Window.Controls.Add(Table)

            DbEasyLook.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Checking the state closes the connection on the exception path without closing it a
            ' second time after the normal Close above.
            If DbEasyLook.State <> Data.ConnectionState.Closed Then
                DbEasyLook.Close()
            End If
        End Try
    End Sub

#End Region

End Class
