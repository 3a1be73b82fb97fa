' Builds the rows of a weekly hours-entry grid inside a user control, one table row per line
' number, reading all of its state from the current request. Depending on the "modalita"
' parameter, each row starts with employee and plant lookups ("xcommessa") or with job and station
' lookups ("xdipendente"), followed by seven day textboxes and add/clear buttons. Every lookup
' change fires an AjaxExecute call back to the same Url, so the table is rebuilt from the posted
' "_i"-suffixed values. The "numrigamod" parameter marks the row that changed, which decides
' whether typed hours are kept or reloaded from the recorded data.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan
Imports TelnoVan.Extensions

Partial Public Class OperazioniOreCommessa
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Appends NumeroRiga rows to Table for the week between PrimoGiornoSet and UltimoGiornoSet,
    ''' querying recorded hours through DBData once per row. Url is the base callback address used
    ''' by every control's client script. initDipendente is the employee used in "xdipendente" mode
    ''' when the request carries no "dipendente" value. Failures are logged rather than raised, so
    ''' callers get no signal beyond a possibly shorter table.
    ''' </summary>
    Private Sub GeneraWindowLavorazioneSettimana_Tabella_Commessa(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Table, ByVal NumeroRiga As Integer, ByVal Url As String, ByVal PrimoGiornoSet As Date, ByVal UltimoGiornoSet As Date, ByVal initDipendente As String)

        Try

            Dim e As TableRow = Nothing
            Dim o As TableCell = Nothing
            Dim Txt As TextBox

            Dim filtroCentroDiLavoro As String = ""
            Dim filtroDipendente As String = ""
            Dim filtroCommessa As String = ""
            Dim filtroStazione As Integer = 0
            Dim RilevazioneOre As ArrayList = Nothing
            ' Keeps only the comma-separated tokens that are non-empty and all digits, so they can
            ' be placed unquoted inside SQL IN lists. For example " 3, x,12,," becomes "3,12", and
            ' input with no numeric token becomes an empty string.
            Dim tipiReparto As String = String.Join(",", If(Request("tipireparto"), "").Split(","c).Select(Function(t) t.Trim()).Where(Function(t) t <> "" AndAlso t.All(AddressOf Char.IsDigit)))

            ' Page-level filters depend on the mode. In "xcommessa" the job and station are fixed
            ' for the whole table, while employee and plant are chosen per row. In "xdipendente"
            ' the employee and plant are fixed, while job and station are chosen per row. With any
            ' other mode, all filters stay empty or zero.
            If If(Request("modalita"), "").Trim = "xcommessa" Then
                filtroCommessa = If(Request("commessa"), "").Trim
                ' The station text is converted implicitly to Integer, so a non-numeric value
                ' throws here and ends in the Catch before any row is built.
                filtroStazione = 0 : If If(Request("stazione"), "").Trim <> "" Then filtroStazione = Request("stazione")

            ElseIf If(Request("modalita"), "") = "xdipendente" Then
                filtroCentroDiLavoro = If(Request("centrodilavoro"), "").Trim
                ' An explicit but empty "dipendente" parameter still wins over initDipendente,
                ' because only a missing key triggers the fallback.
                If (Request("dipendente")) IsNot Nothing Then
                    filtroDipendente = If(Request("dipendente"), "").Trim
                Else
                    filtroDipendente = initDipendente
                End If
            End If


            ' The row index i suffixes every control ID and every request key ("dipendente_1",
            ' "orelunedi_1", ...), which ties posted values back to their row. A NumeroRiga below
            ' 1 adds no rows.
            For i As Integer = 1 To NumeroRiga

                e = New TableRow

                ' The row mode is re-read on every iteration. It must match the branch taken
                ' above, because the filters set there are overwritten per row here.
                If If(Request("modalita"), "").Trim = "xcommessa" Then


                    '**********************************
                    '***** CENTRO DI LAVORO ****
                    '**********************************
                    o = New TableCell

                    ' Employee lookup over an_hr_dipendenti, one per row, with its ID made unique
                    ' by the row index.
                    Dim WFDRicercaDipendente As New PopUpRicerca.PopupRicerca(Login, "RicercaDipendente_" & i, "an_hr_dipendenti", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
                    With WFDRicercaDipendente
                        .Width = Unit.Percentage(90)
                        .CodeField = "CODICE"
                        .DescriptionField = "CONCAT(NOME, ' ', COGNOME)"
                        ' Descriptions are shown instead of codes. The filter set next accepts an
                        ' employee whose REPARTOPROD is a department of an allowed type, or whose
                        ' comma-separated REPARTIABILITATI contains such a department code.
                        ' Wrapping both sides in commas makes the LIKE match whole tokens: ",A,B,"
                        ' matches "%,B,%" but ",AB," does not.
                        .VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Descrizione
                        '## SQL_DittaStato(mostrastessadittaein_commessa, mostrastessadittaein_commessadettaglio, campoditta, nomedb)
                        .Filter = "( REPARTOPROD IN (" & _
                                "   SELECT CODICE FROM an_prz_reparti WHERE " & Utility.SQL_DittaStato(True, False, "DITTA", "") & " AND TIPO IN (" & tipiReparto & ")" & _
                                ") OR EXISTS (" & _
                                "   SELECT 1 FROM an_prz_reparti" & _
                                "   WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & "" & _
                                "   AND CONCAT(',', an_hr_dipendenti.REPARTIABILITATI ,',') LIKE CONCAT('%,', an_prz_reparti.CODICE, ',%')" &
                                "   AND TIPO IN (" & tipiReparto & ")" & _
                                ") )"


                        ' When not every employee may be managed, the lookup is narrowed to the
                        ' logged-in responsible's full subordinate tree plus the responsible
                        ' themself. A Nothing tree is treated as an error and aborts the table.
                        If GESTISCI_TUTTI_DIPENDENTI = False Then ' filtro in base alla login

                            'Recupero la lista dei dipendenti del responsabile loggato
                            Dim WFLHR As New PWKernel.FunzioniHR(Login)
                            Dim LDC As New ArrayList
                            If StringExtensions.IsNotEmpty(Login.DipendenteHR) Then
                                LDC = WFLHR.RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(Login.DipendenteHR)
                                If LDC Is Nothing Then Throw New Exception("er_RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile_" & Login.DipendenteHR)
                                If LDC.Contains(Login.DipendenteHR) = False Then LDC.Add(Login.DipendenteHR)
                            End If
                            ' The codes are joined into a quoted IN list, e.g. ["E1","E2"] gives
                            ' CODICE IN ('E1','E2').
                            .Filter &= " AND CODICE IN ('" & String.Join("','", LDC.ToArray) & "')"
                        End If


                        ' A posted employee for this row is kept as is. Otherwise, the lookup may
                        ' fill itself when only one entry matches, and PrecomputeValue supplies
                        ' the employee used for the plant default and the hours query.
                        If (Request("dipendente_" & i)) IsNot Nothing Then
                            .Value = Request("dipendente_" & i)
                            filtroDipendente = If(Request("dipendente_" & i), "").Trim
                        Else
                            .AutocompleteIfSingleEntry = True
                            filtroDipendente = .PrecomputeValue
                        End If

                        ' Passing numrigamod=i tells the rebuild which row's employee changed, so
                        ' that row's plant can be reset to the new employee's default (see the
                        ' plant selection below).
                        .OnChangeValue = "DeActivateActionKeyList('windowlavorazione');" &
                            "DeActivateFunctionKeyList('toolwindowlavorazione');" & _
                            "AjaxExecute('" & Url & "&numrigamod=" & i & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowlavorazione');"
                    End With
                    o.Controls.Add(WFDRicercaDipendente)
                    e.Cells.Add(o)


                    '**********************************
                    '***** IMPIANTO ****
                    '**********************************
                    o = New TableCell

                    ' Plant lookup over an_prz_impianti. Unlike the employee filter, the
                    ' department types are quoted here, e.g. "3,12" becomes TIPO IN ('3','12').
                    Dim WFDRicercaImpianto As New PopUpRicerca.PopupRicerca(Login, "RicercaImpianto_" & i, "an_prz_impianti", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
                    With WFDRicercaImpianto
                        .Width = Unit.Percentage(90)
                        .CodeField = "CODICE"
                        .DescriptionField = "DESCRIZIONE"
                        .VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Descrizione
                        .Filter = "REPARTO IN (SELECT CODICE FROM an_prz_reparti WHERE " & Utility.SQL_DittaStato(True, False, "DITTA", "") & " AND TIPO IN ('" & tipiReparto.Replace(",", "','") & "'))"

                        Dim impiantoDipendente As String = ""
                        Dim das As New PWKernel.FunzioniHR.DatiHrDipendente

                        ' The employee's HR record can narrow the plant list by site and provide a
                        ' default plant. A missing record aborts the table through the Catch.
                        If StringExtensions.IsNotEmpty(filtroDipendente) Then
                            das = FunzioniHR.PrelevaAnagraficaDatiHR(filtroDipendente)
                            If StringExtensions.IsEmpty(das.Codice) Then Throw New Exception("er_PrelevaAnagraficaDatiHR_" & filtroDipendente)

                            If FILTRA_SEDE_IMPIANTI AndAlso StringExtensions.IsNotEmpty(das.Sede) Then
                                .Filter &= " AND (SEDE = '' OR SEDE = '" & Utility.ValidateString(das.Sede) & "')"
                            End If

                            ' The default plant is kept only if it has a department and that
                            ' department's type is in the request's "tipireparto" list. Otherwise
                            ' it is cleared, and no default or single-plant restriction applies.
                            ' For example, with tipireparto=3,12 and a department of type 12, the
                            ' default survives.
                            impiantoDipendente = das.ImpiantoDefault

                            If StringExtensions.IsNotEmpty(impiantoDipendente) Then
                                Dim imp As New PWKernel.FunzioniAnagrafiche.ImpiantoProduzione
                                imp = FunzioniAnagrafiche.RecuperaImpiantoProduzione(DBData, impiantoDipendente)
                                If StringExtensions.IsEmpty(imp.Codice) Then Throw New Exception("er_RecuperaImpiantoProduzione_" & impiantoDipendente)
                                If StringExtensions.IsEmpty(imp.Reparto) Then
                                    impiantoDipendente = ""
                                Else
                                    Dim rpro As PWKernel.FunzioniAnagrafiche.RepartoProduzione = FunzioniAnagrafiche.RecuperaRepartoProduzione(DBData, imp.Reparto)
                                    If StringExtensions.IsEmpty(rpro.Codice) Then Throw New Exception("er_RecuperaRepartoProduzione_" & imp.Reparto)

                                    If If(Request("tipireparto"), "").Trim.Split(",").Contains(CStr(rpro.Tipo)) = False Then
                                        impiantoDipendente = ""
                                    Else
                                        ' With SOLO_IMPIANTO_DEFAULT set, the lookup offers only
                                        ' the default plant, and only when that plant passed the
                                        ' type check above.
                                        If SOLO_IMPIANTO_DEFAULT Then
                                            .Filter &= " AND CODICE = '" & Utility.ValidateString(impiantoDipendente) & "'"
                                        End If
                                    End If
                                End If
                            End If
                        End If


                        ' PrecomputeValue is read before any explicit Value is assigned, so it
                        ' reflects only the filters. The branches below then override it.
                        .AutocompleteIfSingleEntry = True
                        filtroCentroDiLavoro = .PrecomputeValue

                        ' The order matters. In the row whose employee just changed, the
                        ' employee's default plant wins over the posted plant, and the posted
                        ' plant is used only if there is no default. Other rows keep their posted
                        ' plant. A row with neither uses the default only when PrecomputeValue
                        ' returned Nothing.
                        If StringExtensions.IsNotEmpty(If(Request("numrigamod"), "").Trim) AndAlso If(Request("numrigamod"), "").Trim = i Then
                            If StringExtensions.IsNotEmpty(impiantoDipendente) Then
                                .Value = impiantoDipendente
                                filtroCentroDiLavoro = impiantoDipendente

                            ElseIf (Request("centrodilavoro_" & i)) IsNot Nothing Then
                                .Value = Request("centrodilavoro_" & i)
                                filtroCentroDiLavoro = Request("centrodilavoro_" & i)
                            End If

                        ElseIf (Request("centrodilavoro_" & i)) IsNot Nothing Then
                            .Value = Request("centrodilavoro_" & i)
                            filtroCentroDiLavoro = Request("centrodilavoro_" & i)

                        ElseIf filtroCentroDiLavoro Is Nothing AndAlso StringExtensions.IsNotEmpty(impiantoDipendente) Then
                            .Value = impiantoDipendente
                            filtroCentroDiLavoro = impiantoDipendente
                        End If

                        ' Changing the plant posts without numrigamod. The rebuild therefore takes
                        ' the posted plant and reloads every row's hours from the recorded data.
                        .OnChangeValue = "DeActivateActionKeyList('windowlavorazione');" & _
                            "DeActivateFunctionKeyList('toolwindowlavorazione');" & _
                            "AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowlavorazione');"
                    End With

                    o.Controls.Add(WFDRicercaImpianto)
                    e.Cells.Add(o)


                ElseIf If(Request("modalita"), "") = "xdipendente" Then

                    '**********************************
                    '***** COMMESSA ****
                    '**********************************
                    o = New TableCell

                    ' Job lookup over dt_commes.
                    Dim WFDRicercaCommessa As New PopUpRicerca.PopupRicerca(Login, "RicercaCommessa_" & i, "dt_commes", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
                    With WFDRicercaCommessa
                        ' Unless the function list grants VEDITUTTECOMMESSE with a value that
                        ' Boolean.Parse reads as True, jobs with AVANZAMENTO 'C' are hidden. A
                        ' value Boolean.Parse cannot read throws and ends in the Catch.
                        If ListaFunzioni.ContainsKey("VEDITUTTECOMMESSE") = False OrElse Boolean.Parse(ListaFunzioni("VEDITUTTECOMMESSE")) = False Then .Filter = "AVANZAMENTO<>'C'"
                        .Width = Unit.Percentage(90)
                        .OnChangeValue = "DeActivateActionKeyList('windowlavorazione');" &
                            "DeActivateFunctionKeyList('toolwindowlavorazione');" &
                            "AjaxExecute('" & Url & "&numrigamod=" & i & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowlavorazione');"

                        ' Only a non-blank posted job is restored into the lookup.
                        If If(Request("commessa_" & i), "").Trim <> "" Then .Value = Request("commessa_" & i)
                    End With

                    o.Controls.Add(WFDRicercaCommessa)
                    e.Cells.Add(o)
                    '**********************************


                    '**********************************
                    '***** Stazione ****
                    '**********************************
                    o = New TableCell

                    ' Station lookup over dt_commes_detail. Its code is CHIAVE, so the posted
                    ' "stazione_i" is that key and later becomes the integer station filter.
                    Dim WFDRicercaStazione As New PopUpRicerca.PopupRicerca(Login, "RicercaStazione_" & i, "dt_commes_detail", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
                    With WFDRicercaStazione
                        .Width = Unit.Percentage(90)
                        .CodeField = "CHIAVE"
                        .DescriptionField = "CODICEPRODOTTO"

                        ' Stations are limited to top-level detail rows (CHIAVEPADRE empty) of the
                        ' chosen job flagged STAZIONE = 1. Without a job, the lookup is disabled.
                        If If(Request("commessa_" & i), "").Trim <> "" Then
                            .Filter = " CHIAVEPADRE='' AND CODICECOMMESSA='" & Utility.ValidateString(If(Request("commessa_" & i), "")) & "' AND STAZIONE = 1"
                        Else
                            .Filter = " CHIAVEPADRE='' AND CODICECOMMESSA='' AND STAZIONE = 1" 'se non ho selezionato la commessa dalla compilazione passiva non faccio vedere alcuna lavorazione
                            .Enable = False
                        End If

                        If If(Request("stazione_" & i), "").Trim <> "" Then .Value = Request("stazione_" & i)
                        .OnChangeValue = "DeActivateActionKeyList('windowlavorazione');" &
                            "DeActivateFunctionKeyList('toolwindowlavorazione');" &
                            "AjaxExecute('" & Url & "&numrigamod=" & i & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowlavorazione');"
                    End With
                    o.Controls.Add(WFDRicercaStazione)
                    e.Cells.Add(o)
                    '**********************************

                    filtroCommessa = If(Request("commessa_" & i), "").Trim
                    ' As at page level, a non-numeric posted station throws on the Integer
                    ' conversion and ends the table through the Catch.
                    filtroStazione = 0 : If If(Request("stazione_" & i), "").Trim <> "" Then filtroStazione = Request("stazione_" & i)
                End If

                ' The row's filters select the recorded hours for the week, with both bounds
                ' formatted as yyyyMMdd. In "xdipendente" mode, employee and plant come from the
                ' page level, while job and station come from this row.
                RilevazioneOre = FunzioniOrdiniProduzione.RecuperaRilevazioniDaCentroDiLavDipendenteCommessaDate(DBData, filtroCentroDiLavoro, filtroDipendente, filtroCommessa, filtroStazione, PrimoGiornoSet.ToString("yyyyMMdd"), UltimoGiornoSet.ToString("yyyyMMdd"))

                '*********************************
                ' #### LUNEDI' ####
                '*********************************
                o = New TableCell
                o.HorizontalAlign = HorizontalAlign.Center

                Txt = New TextBox
                Txt.Width = Unit.Percentage(90)
                Txt.ID = "TextOreLunedi_" & i
                Txt.CssClass = "InputWhiteRight"
                Txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                ' Posted hours are kept only for the row named by numrigamod and only when the
                ' field is not blank. Every other case loads the value from the first record that
                ' starts on a Monday. Its hours are end minus start, e.g. 08:00 to 12:30 gives
                ' 4.5, written as text in the current culture. Later records on the same weekday
                ' are not added.
                If If(Request("numrigamod"), "").Trim = "" OrElse Request("numrigamod") <> i OrElse If(Request("orelunedi_" & i), "").Trim = "" Then
                    For Each RO As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre In RilevazioneOre
                        If RO.DataOraInizio.DayOfWeek = DayOfWeek.Monday Then
                            Txt.Text = RO.DataOraFine.Subtract(RO.DataOraInizio).TotalHours
                            Exit For
                        End If
                    Next
                Else
                    Txt.Text = Request("orelunedi_" & i)
                End If
                o.Controls.Add(Txt)
                e.Cells.Add(o)

                '*********************************
                ' #### MARTEDI' ####
                '*********************************
                o = New TableCell
                o.HorizontalAlign = HorizontalAlign.Center

                Txt = New TextBox
                Txt.ID = "TextOreMartedi_" & i
                Txt.CssClass = "InputWhiteRight"
                Txt.Width = Unit.Percentage(90)
                Txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")

                ' Same rule as Monday: posted Tuesday hours survive only in the changed row.
                ' Otherwise the first Tuesday record's duration is shown.
                If If(Request("numrigamod"), "").Trim = "" OrElse Request("numrigamod") <> i OrElse If(Request("oremartedi_" & i), "").Trim = "" Then
                    For Each RO As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre In RilevazioneOre
                        If RO.DataOraInizio.DayOfWeek = DayOfWeek.Tuesday Then
                            Txt.Text = RO.DataOraFine.Subtract(RO.DataOraInizio).TotalHours
                            Exit For
                        End If
                    Next
                Else
                    Txt.Text = Request("oremartedi_" & i)
                End If
                o.Controls.Add(Txt)
                e.Cells.Add(o)

                '*********************************
                ' #### MERCOLEDI' ####
                '*********************************
                o = New TableCell
                o.HorizontalAlign = HorizontalAlign.Center

                Txt = New TextBox
                Txt.ID = "TextOreMercoledi_" & i
                Txt.CssClass = "InputWhiteRight"
                Txt.Width = Unit.Percentage(90)
                Txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")

                ' Same rule for Wednesday. The request key "oremercoledi_i" must stay in step with
                ' the posted field name.
                If If(Request("numrigamod"), "").Trim = "" OrElse Request("numrigamod") <> i OrElse If(Request("oremercoledi_" & i), "").Trim = "" Then
                    For Each RO As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre In RilevazioneOre
                        If RO.DataOraInizio.DayOfWeek = DayOfWeek.Wednesday Then
                            Txt.Text = RO.DataOraFine.Subtract(RO.DataOraInizio).TotalHours
                            Exit For
                        End If
                    Next
                Else
                    Txt.Text = Request("oremercoledi_" & i)
                End If
                o.Controls.Add(Txt)
                e.Cells.Add(o)


                '*********************************
                ' #### GIOVEDI' ####
                '*********************************
                o = New TableCell
                o.HorizontalAlign = HorizontalAlign.Center

                Txt = New TextBox
                Txt.ID = "TextOreGiovedi_" & i
                Txt.CssClass = "InputWhiteRight"
                Txt.Width = Unit.Percentage(90)
                Txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                ' Same rule for Thursday, using the first matching record only.
                If If(Request("numrigamod"), "").Trim = "" OrElse Request("numrigamod") <> i OrElse If(Request("oregiovedi_" & i), "").Trim = "" Then
                    For Each RO As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre In RilevazioneOre
                        If RO.DataOraInizio.DayOfWeek = DayOfWeek.Thursday Then
                            Txt.Text = RO.DataOraFine.Subtract(RO.DataOraInizio).TotalHours
                            Exit For
                        End If
                    Next
                Else
                    Txt.Text = Request("oregiovedi_" & i)
                End If
                o.Controls.Add(Txt)
                e.Cells.Add(o)

                '*********************************
                ' #### VENERDI' ####
                '*********************************
                o = New TableCell
                o.HorizontalAlign = HorizontalAlign.Center

                Txt = New TextBox
                Txt.ID = "TextOreVenerdi_" & i
                Txt.CssClass = "InputWhiteRight"
                Txt.Width = Unit.Percentage(90)
                Txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                ' Same rule for Friday.
                If If(Request("numrigamod"), "").Trim = "" OrElse Request("numrigamod") <> i OrElse If(Request("orevenerdi_" & i), "").Trim = "" Then
                    For Each RO As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre In RilevazioneOre
                        If RO.DataOraInizio.DayOfWeek = DayOfWeek.Friday Then
                            Txt.Text = RO.DataOraFine.Subtract(RO.DataOraInizio).TotalHours
                            Exit For
                        End If
                    Next
                Else
                    Txt.Text = Request("orevenerdi_" & i)
                End If
                o.Controls.Add(Txt)
                e.Cells.Add(o)

                '*********************************
                ' #### SABATO ####
                '*********************************
                o = New TableCell
                o.HorizontalAlign = HorizontalAlign.Center

                Txt = New TextBox
                Txt.ID = "TextOreSabato_" & i
                Txt.CssClass = "InputWhiteRight"
                Txt.Width = Unit.Percentage(90)
                Txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                ' Same rule for Saturday.
                If If(Request("numrigamod"), "").Trim = "" OrElse Request("numrigamod") <> i OrElse If(Request("oresabato_" & i), "").Trim = "" Then
                    For Each RO As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre In RilevazioneOre
                        If RO.DataOraInizio.DayOfWeek = DayOfWeek.Saturday Then
                            Txt.Text = RO.DataOraFine.Subtract(RO.DataOraInizio).TotalHours
                            Exit For
                        End If
                    Next
                Else
                    Txt.Text = Request("oresabato_" & i)
                End If
                o.Controls.Add(Txt)
                e.Cells.Add(o)

                '*********************************
                ' #### DOMENICA ####
                '*********************************
                o = New TableCell
                o.HorizontalAlign = HorizontalAlign.Center

                Txt = New TextBox
                Txt.ID = "TextOreDomenica_" & i
                Txt.CssClass = "InputWhiteRight"
                Txt.Width = Unit.Percentage(90)
                Txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                ' Sunday follows the same loading rule, but its textbox is disabled below, so it
                ' only displays a value and cannot be typed into.
                If If(Request("numrigamod"), "").Trim = "" OrElse Request("numrigamod") <> i OrElse If(Request("oredomenica_" & i), "").Trim = "" Then
                    For Each RO As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre In RilevazioneOre
                        If RO.DataOraInizio.DayOfWeek = DayOfWeek.Sunday Then
                            Txt.Text = RO.DataOraFine.Subtract(RO.DataOraInizio).TotalHours
                            Exit For
                        End If
                    Next
                Else
                    Txt.Text = Request("oredomenica_" & i)
                End If
                Txt.Enabled = False
                o.Controls.Add(Txt)
                e.Cells.Add(o)

                '*********************************
                ' #### AGGIUNGI CANCELLA RIGA ####
                '*********************************
                o = New TableCell
                o.HorizontalAlign = HorizontalAlign.Right

                ' The add button posts azione2=aggiungiriga to the same Url, leaving the row count
                ' to the handler of that action.
                Dim bt As New System.Web.UI.HtmlControls.HtmlInputButton()
                bt.Attributes.Add("class", "ButtonAdd")
                bt.Attributes.Add("title", Language.Translate("aggiungiriga", ""))
                bt.Attributes.Add("onclick", "DeActivateActionKeyList('windowlavorazione');" &
                    "DeActivateFunctionKeyList('toolwindowlavorazione');" &
                    "AjaxExecute('" & Url & "&azione2=aggiungiriga" & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowlavorazione');")
                o.Controls.Add(bt)

                bt = New System.Web.UI.HtmlControls.HtmlInputButton()
                bt.Attributes.Add("class", "ButtonDelete")
                bt.Attributes.Add("title", Language.Translate("cancellaore", ""))
                ' The clear button only empties the seven day boxes in the browser, and nothing is
                ' posted. Its element ids are the control's ClientID plus "_" plus the server IDs
                ' set above, so renaming a day textbox requires changing the matching line here.
                Dim jScript As String = "$('" & ClientID & "_TextOreLunedi_" & i & "').value='';"
                jScript &= "$('" & ClientID & "_TextOreMartedi_" & i & "').value='';"
                jScript &= "$('" & ClientID & "_TextOreMercoledi_" & i & "').value='';"
                jScript &= "$('" & ClientID & "_TextOreGiovedi_" & i & "').value='';"
                jScript &= "$('" & ClientID & "_TextOreVenerdi_" & i & "').value='';"
                jScript &= "$('" & ClientID & "_TextOreSabato_" & i & "').value='';"
                jScript &= "$('" & ClientID & "_TextOreDomenica_" & i & "').value='';"
                bt.Attributes.Add("onclick", jScript)
                o.Controls.Add(bt)
                e.Cells.Add(o)

                ' Each finished row is appended in order, so row i is the i-th row added by this
                ' call.
                Table.Rows.Add(e)

            Next

        Catch ex As Exception
            ' Any failure is logged with the current user and swallowed. Rows appended before the
            ' failure remain in Table.
            Utility.LogRecord(ex, Me.Login.Utente)
        End Try
    End Sub

End Class
