' Implements the work-time ("lavorazione") actions of the production-hours control: inserting,
' editing and deleting hour recordings, plus building the delete-confirmation window and the
' weekly entry window. The insert, edit and delete methods share one shape: read request
' parameters, check them, call the FunzioniOrdiniProduzione routines, then send a success or error
' code to VaiGestioneLavorazioni. Insert and edit open an ODBC transaction, roll it back on any
' exception and close connections in Finally. The window builders add controls to Me.Controls and
' build AjaxExecute URLs as fragments of single-quoted JavaScript strings, so field values are
' read in the browser only when the action runs.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan.Extensions

Partial Public Class OperazioniOreCommessa
    Inherits System.Web.UI.UserControl

#Region "Funzioni Lavorazione"

    ''' <summary>
    ''' Inserts one recording when the request has no "numeroriga" parameter, or one recording per
    ''' filled row of a multi-row form otherwise; all inserts share one transaction, so one invalid
    ''' row discards every row of the request.
    ''' </summary>
    Private Sub InserisciLavorazione()
        Dim Connessione As New Odbc.OdbcConnection(Login.DBAziendaString)
        ' A second connection on the same connection string, opened outside the transaction; it is
        ' the one passed for plant lookups and as the first argument of
        ' InserisciRilevazioneOreCYVINOR.
        Dim ConnessioneDbPiccolo As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim Transazione As Odbc.OdbcTransaction = Nothing

        Try

            Connessione.Open()
            ConnessioneDbPiccolo.Open()
            ' Only the first connection is enlisted; both connections are closed on every path by
            ' the Finally block.
            Transazione = Connessione.BeginTransaction()

            ' The mere presence of "numeroriga", even empty, selects the multi-row path.
            Dim ApriDaSettimana As Boolean = Not Request("numeroriga") Is Nothing

            Dim Stazione As Integer = 0
            ' An empty or blank station leaves 0; a non-numeric value makes CInt throw, which ends
            ' in the generic insert error.
            If Not (Request("stazione") & "").Trim() = "" Then
                Stazione = CInt(Request("stazione"))
            End If
            Dim Commessa As String = Request("commessa") & ""

            If Not ApriDaSettimana Then
                Dim CentroDiLavoro As String = Request("centrodilavoro") & ""
                Dim ChiaveComponente As Integer = 0
                ' With a component key, the job code comes from the job-row detail rather than
                ' from the "commessa" parameter, and the component key is passed where the station
                ' goes in the other call.
                If Not Request("chiavecomponente") & "" = "" Then

                    Dim FunzioniCommessa As New PWKernel.FunzioniCommessa(Login)
                    Dim DettaglioRigaCommessa = FunzioniCommessa.RecuperaDettaglioRigaCommessa(Connessione, Transazione, CInt(Request("chiavecomponente")))

                    ' An empty job code in the fetched detail means the component row was not
                    ' found or is unusable, so the insert is refused.
                    If DettaglioRigaCommessa.CodiceCommessa <> "" Then
                        ChiaveComponente = FunzioniOrdiniProduzione.InserisciRilevazioneOreCYVINOR(ConnessioneDbPiccolo, Connessione, Transazione, CInt(Request("datainizio")), CInt(Request("orainizio")), CInt(Request("minutiinizio")), CInt(Request("datafine")), CInt(Request("orafine")), CInt(Request("minutifine")), Request("dipendente"), DettaglioRigaCommessa.CodiceCommessa, CInt(Request("chiavecomponente")), CentroDiLavoro, "", True, True, True)
                    Else
                        Throw New Exception("er_CodiceCommessa")
                    End If
                Else
                    ' Without a component key the request's own job and station are used; both
                    ' calls convert the six date/time parameters with CInt, so a missing or
                    ' non-numeric one throws.
                    ChiaveComponente = FunzioniOrdiniProduzione.InserisciRilevazioneOreCYVINOR(ConnessioneDbPiccolo, Connessione, Transazione, CInt(Request("datainizio")), CInt(Request("orainizio")), CInt(Request("minutiinizio")), CInt(Request("datafine")), CInt(Request("orafine")), CInt(Request("minutifine")), Request("dipendente"), Commessa, Stazione, CentroDiLavoro, "", True, True, True)
                End If
                ' The insert routine returns a key; zero or a negative value is treated as failure
                ' and triggers the rollback.
                If Not ChiaveComponente > 0 Then
                    Throw New Exception("er_InserisciRilevazioneOre")
                End If
            Else

                ' Numero di righe completate nella settimana
                Dim NumeroRighe = 1
                ' Integer.Parse throws on a non-numeric value, which rolls back and reports the
                ' generic insert error.
                If Not (Request("numeroriga") & "").Trim = "" Then
                    NumeroRighe = Integer.Parse(Request("numeroriga"))
                End If

                Dim EsisteCommessa As Boolean = False
                Dim CommessaLav As String = ""
                Dim CentroDiLavoro As String = ""
                Dim DataRilevazione As Integer = 0
                Dim OraInizio As Integer = 0
                Dim MinutiInizio As Integer = 0
                Dim DataFine As Integer = 0
                Dim OraFine As Integer = 0
                Dim MinutiFine As Integer = 0
                Dim Ore As Decimal = 0
                Dim Nota As String = ""

                Dim InserimentoEffettuato As Boolean = False
                ' Only the exact text "true", ignoring case and spaces, selects detailed start/end
                ' entry; anything else uses a plain hours count per row.
                Dim Dettagliato = ((Request("dettagliato") & "").Trim().ToLower() = "true")
                ' Form fields are suffixed with the row number (dip1, imp1, data1, ...), so rows
                ' are read from 1 to NumeroRighe.
                For Riga As Integer = 1 To NumeroRighe

                    CommessaLav = Request("dip" & Riga) & ""
                    CentroDiLavoro = Request("imp" & Riga) & ""
                    ' Values are reset each row so a field missing on this row never inherits the
                    ' previous row's value.
                    DataRilevazione = 0 : OraInizio = 0 : MinutiInizio = 0 : DataFine = 0 : OraFine = 0 : MinutiFine = 0 : Ore = 0

                    Dim tmpDataRiferimento = Request("data" & Riga)
                    Dim intTrydata = 0
                    ' An unparsable date stays 0; the row can still count as filled through other
                    ' fields and will then fail the date check below.
                    If Integer.TryParse(tmpDataRiferimento, intTrydata) Then
                        DataRilevazione = Integer.Parse(Request("data" & Riga))
                    End If

                    If Dettagliato Then
                        Dim tmpStringaOraInizio = Request("ora" & Riga)
                        intTrydata = 0
                        If Integer.TryParse(tmpStringaOraInizio, intTrydata) Then
                            OraInizio = Integer.Parse(Request("ora" & Riga))
                        End If

                        Dim tmpStringaMinutiInizio = Request("min" & Riga)
                        intTrydata = 0
                        If Integer.TryParse(tmpStringaMinutiInizio, intTrydata) Then
                            MinutiInizio = Integer.Parse(Request("min" & Riga))
                        End If

                        Dim tmpStringaDataFine = Request("dataf" & Riga)
                        intTrydata = 0
                        If Integer.TryParse(tmpStringaDataFine, intTrydata) Then
                            DataFine = Integer.Parse(Request("dataf" & Riga))
                        End If

                        Dim tmpStringaOraFine = Request("oraf" & Riga)
                        intTrydata = 0
                        If Integer.TryParse(tmpStringaOraFine, intTrydata) Then
                            OraFine = Integer.Parse(Request("oraf" & Riga))
                        End If

                        Dim tmpStringaMinutiFine = Request("minf" & Riga)
                        intTrydata = 0
                        If Integer.TryParse(tmpStringaMinutiFine, intTrydata) Then
                            MinutiFine = Integer.Parse(Request("minf" & Riga))
                        End If
                    Else
                        ' The value must parse in the current culture first; dots are then
                        ' replaced by commas before the final parse.
                        Dim tmpOre = Request("ore" & Riga)
                        Dim decTrydata = 0D
                        If Decimal.TryParse(tmpOre, decTrydata) Then
                            Ore = Decimal.Parse(Request("ore" & Riga).Replace(".", ","))
                        End If
                    End If

                    Nota = Request("nota" & Riga) & ""

                    ' The following chain marks the row as filled if any of its fields is set:
                    ' employee, plant, date, the time fields (detailed) or hours (plain), and the
                    ' note.
                    EsisteCommessa = False

                    If EsisteCommessa = False Then
                        If CommessaLav.IsNotEmpty Then
                            EsisteCommessa = True
                        End If
                    End If

                    If EsisteCommessa = False Then
                        If CentroDiLavoro.IsNotEmpty Then
                            EsisteCommessa = True
                        End If
                    End If

                    If EsisteCommessa = False Then
                        If DataRilevazione <> 0 Then
                            EsisteCommessa = True
                        End If
                    End If

                    If Dettagliato Then
                        If EsisteCommessa = False Then
                            If OraInizio <> 0 Then
                                EsisteCommessa = True
                            End If
                        End If

                        If EsisteCommessa = False Then
                            If MinutiInizio <> 0 Then
                                EsisteCommessa = True
                            End If
                        End If

                        If EsisteCommessa = False Then
                            If DataFine <> 0 Then
                                EsisteCommessa = True
                            End If
                        End If

                        If EsisteCommessa = False Then
                            If OraFine <> 0 Then
                                EsisteCommessa = True
                            End If
                        End If

                        If EsisteCommessa = False Then
                            If MinutiFine <> 0 Then
                                EsisteCommessa = True
                            End If
                        End If
                    Else
                        If EsisteCommessa = False Then
                            If Ore <> 0 Then
                                EsisteCommessa = True
                            End If
                        End If
                    End If

                    If EsisteCommessa = False Then
                        If Nota.IsNotEmpty Then
                            EsisteCommessa = True
                        End If
                    End If

                    ' Inserimento della singola riga

                    'both null values correspond to the midnight (00:00:00.000000) of the DateTime.MinValue date 
                    Dim ValoreDataInizio As Date = Nothing
                    Dim ValoreDataFine As Date = Nothing

                    ' Rows with every field empty or zero are skipped silently and are neither
                    ' checked nor inserted.
                    If Not EsisteCommessa Then
                        Continue For
                    End If

                    ' Controlli
                    If CentroDiLavoro.IsEmpty Then
                        Throw New Exception("er_multilavorazioni_impianto_" & Riga)
                    Else
                        ' The plant code must resolve to an existing production plant; a plant
                        ' flagged SpecificaDipendenti also requires the row's "dip" value.
                        Dim Impianto = FunzioniAnagrafiche.RecuperaImpiantoProduzione(ConnessioneDbPiccolo, CentroDiLavoro)
                        If Impianto.Codice.IsEmpty Then
                            Throw New Exception("er_RecuperaImpiantoProduzione_" & CentroDiLavoro)
                        End If
                        If Impianto.SpecificaDipendenti Then
                            If CommessaLav.IsEmpty Then
                                Throw New Exception("er_multilavorazioni_dipendente_" & Riga)
                            End If

                        End If
                    End If

                    ' Error codes carry the row number so the failing row can be identified in the
                    ' log.
                    If Not Utility.IsDate(DataRilevazione) Then
                        Throw New Exception("er_multilavorazioni_data_" & Riga)
                    End If

                    If Dettagliato Then
                        ' Builds an HHmmss string, e.g. hour 8 and minute 5 give "080500", which
                        ' Utility.IsTime validates before parsing.
                        Dim TimeInizio = OraInizio.ToString("00") & MinutiInizio.ToString("00") & "00"
                        If Not Utility.IsTime(TimeInizio) Then
                            Throw New Exception("er_multilavorazioni_orarioinizio_" & Riga)
                        End If

                        If Not Utility.IsDate(DataFine) Then
                            Throw New Exception("er_multilavorazioni_datafine_" & Riga)
                        End If

                        Dim TimeFine = OraFine.ToString("00") & MinutiFine.ToString("00") & "00"
                        If Not Utility.IsTime(TimeFine) Then
                            Throw New Exception("er_multilavorazioni_orariofine_" & Riga)
                        End If

                        ' Date and time are concatenated, e.g. an eight-digit date followed by
                        ' "080500", and parsed with "yyyyMMddHHmmss"; start must be strictly
                        ' before end, so zero-length or reversed intervals fail.
                        ValoreDataInizio = Date.ParseExact(DataRilevazione & TimeInizio, "yyyyMMddHHmmss", Nothing)
                        ValoreDataFine = Date.ParseExact(DataFine & TimeFine, "yyyyMMddHHmmss", Nothing)

                        If Not ValoreDataInizio < ValoreDataFine Then
                            Throw New Exception("er_multilavorazioni_iniziofine_" & Riga)
                        End If
                    Else
                        If Not Ore > 0 Then
                            Throw New Exception("er_multilavorazioni_ore_" & Riga)
                        End If

                        ' In plain mode the interval starts at midnight of the date and lasts Ore
                        ' hours, e.g. Ore 7.5 gives 00:00 to 07:30 on the same day; Ore above 24
                        ' ends on a later day.
                        ValoreDataInizio = Date.ParseExact(DataRilevazione, "yyyyMMdd", Nothing)
                        ValoreDataFine = ValoreDataInizio.AddHours(Ore)
                    End If

                    ' The validated dates are split back into an integer date, hour and minute;
                    ' the row's "dip" value (CommessaLav) goes where the single-row calls pass
                    ' "dipendente".
                    If FunzioniOrdiniProduzione.InserisciRilevazioneOreCYVINOR(ConnessioneDbPiccolo, Connessione, Transazione, ValoreDataInizio.ToInt, ValoreDataInizio.Hour, ValoreDataInizio.Minute, ValoreDataFine.ToInt, ValoreDataFine.Hour, ValoreDataFine.Minute, CommessaLav, Commessa, Stazione, CentroDiLavoro, Nota, True, True, True) <= 0 Then
                        Throw New Exception("er_InserisciRilevazioneOreCYVINOR_Multiplo_" & Riga)
                    End If

                    InserimentoEffettuato = True
                Next

                ' A form where every row was empty inserts nothing and is reported as an error
                ' rather than as success.
                If Not InserimentoEffettuato Then
                    Throw New Exception("er_nessunalavorazioneinserita")
                End If

            End If

            ' Commit happens only after every row has been inserted.
            Transazione.Commit()
            Connessione.Close()
            ConnessioneDbPiccolo.Close()

            VaiGestioneLavorazioni("ok_inseriscilavorazione")

        Catch ex As Exception
            ' Transazione is Nothing if the failure happened while opening a connection or before
            ' BeginTransaction.
            If Not Transazione Is Nothing Then
                Transazione.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            ' The specific error code thrown above is only logged; the page receives the generic
            ' insert error.
            VaiGestioneLavorazioni("er_inseriscilavorazione")
        Finally
            If Not Connessione.State = System.Data.ConnectionState.Closed Then
                Connessione.Close()
            End If
            If Not ConnessioneDbPiccolo.State = System.Data.ConnectionState.Closed Then
                ConnessioneDbPiccolo.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Changes the start and end of an existing recording identified by "chiaverilevazione", inside
    ''' a transaction, after checking that the record exists and the new interval is valid.
    ''' </summary>
    Private Sub ModificaLavorazione()
        Dim Connessione As New Odbc.OdbcConnection
        Dim Transazione As Odbc.OdbcTransaction = Nothing
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Transazione = Connessione.BeginTransaction()

            Dim Chiave As Integer = 0
            ' Rejects a missing, non-numeric, zero or negative key before any lookup.
            If Not Integer.TryParse(Request("chiaverilevazione"), Chiave) OrElse Not Chiave > 0 Then
                Throw New Exception("er_chiave")
            End If

            ' A record that is not found comes back with Chiave not greater than zero, which is
            ' reported with the requested key.
            Dim Rilevazione = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(Connessione, Transazione, Chiave)
            If Not Rilevazione.Chiave > 0 Then
                Throw New Exception("er_RecuperaRilevazioneOre_" & Chiave)
            End If

            If Not Utility.IsDate(Request("datainizio") & "") Then
                Throw New Exception("er_vuotodatainizio")
            End If

            ' Hours and minutes are left-padded to two digits, e.g. "8" and "5" become "080500";
            ' values longer than two digits are not trimmed and then fail the time check.
            Dim Oraminiziot As String = (Request("orainizio") & "").PadLeft(2, "0"c) & (Request("minutiinizio") & "").PadLeft(2, "0"c) & "00"
            If Not Utility.IsTime(Oraminiziot) Then
                Throw New Exception("er_vuotooramininizio")
            End If

            If Not Utility.IsDate(Request("datafine") & "") Then
                Throw New Exception("er_vuotodatafine")
            End If

            Dim Oraminfinet As String = (Request("orafine") & "").PadLeft(2, "0"c) & (Request("minutifine") & "").PadLeft(2, "0"c) & "00"
            If Not Utility.IsTime(Oraminfinet) Then
                Throw New Exception("er_vuotooraminfine")
            End If

            Dim DataInizio As Date = Nothing
            ' The separately validated date and time are parsed again as one value, so an invalid
            ' combination is still caught.
            If Not Date.TryParseExact(Request("datainizio") & Oraminiziot, "yyyyMMddHHmmss", Nothing, Globalization.DateTimeStyles.None, DataInizio) Then
                Throw New Exception("er_iniziononvalido")
            End If

            Dim DataFine As Date = Nothing
            If Not Date.TryParseExact(Request("datafine") & Oraminfinet, "yyyyMMddHHmmss", Nothing, Globalization.DateTimeStyles.None, DataFine) Then
                Throw New Exception("er_finenonvalido")
            End If

            ' Equal or reversed start and end are refused, matching the rule in
            ' InserisciLavorazione.
            If Not DataInizio < DataFine Then
                Throw New Exception("er_iniziofinenonvalido")
            End If

            ' The record's own key is used, not the raw request value, so only an existing record
            ' is updated.
            If Not FunzioniOrdiniProduzione.ModificaRilevazioneOre(Connessione, Transazione, Rilevazione.Chiave, DataInizio.ToInt(), DataInizio.Hour, DataInizio.Minute, DataFine.ToInt(), DataFine.Hour, DataFine.Minute) Then
                Throw New Exception("er_ModificaRilevazioneOre_" & Rilevazione.Chiave)
            End If

            Transazione.Commit()
            Connessione.Close()
            VaiGestioneLavorazioni("ok_modificalavorazione")

        Catch ex As Exception
            If Not Transazione Is Nothing Then
                Transazione.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            VaiGestioneLavorazioni("er_modificalavorazione")
        Finally
            If Not Connessione.State = Data.ConnectionState.Closed Then
                Connessione.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Shows a yes/no window for deleting a recording; each answer re-posts the current app, page,
    ''' action and key with confermato set to true or false.
    ''' </summary>
    Private Sub GeneraWindowEliminaLavorazione()
        Try

            Dim ConfirmWindow As New WebWindow.QuestionWindow(Login, "windoweliminalavorazione")
            ConfirmWindow.Width = 300
            ConfirmWindow.Height = 100
            If Language.ContainsKey("eliminalavorazione") Then
                ConfirmWindow.Title = Language("eliminalavorazione")
            Else
                ConfirmWindow.Title = "eliminalavorazione"
            End If

            If Language.ContainsKey("domandaeliminalavorazione") Then
                ConfirmWindow.Message &= Language("domandaeliminalavorazione")
            Else
                ConfirmWindow.Message &= "domandaeliminalavorazione"
            End If

            ' Parameters are escaped with Uri.EscapeDataString because the string is placed into
            ' JavaScript and sent as a query.
            Dim Url As String = "app=" & Uri.EscapeDataString(Request("app") & "")
            Url &= "&page=" & Uri.EscapeDataString(Request("page") & "")
            Url &= "&azione=" & Uri.EscapeDataString(Request("azione") & "")
            ' The key is validated as numeric and inserted through encodeURIComponent; the
            ' quote-plus pattern closes and reopens the surrounding JavaScript string literal in
            ' which the URL is embedded.
            Url &= "&chiaverilevazione='+ encodeURIComponent('" & Utility.ValidateString(Request("chiaverilevazione") & "", TelnoVan.TelnoVan.MatchType.Numero) & "')+'"
            GeneraUrl(Url, True)

            Dim Contenitore As String = System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "")
            ' Closing the window is handled like answering No, sending confermato=false; the
            ' target container is JavaScript-string encoded.
            ConfirmWindow.ActionOnYes = "AjaxExecute('" & Url & "&confermato=true','" & Contenitore & "','POST');"
            ConfirmWindow.ActionOnNo = "AjaxExecute('" & Url & "&confermato=false','" & Contenitore & "','POST');"
            ConfirmWindow.OnCloseWindow = "AjaxExecute('" & Url & "&confermato=false','" & Contenitore & "','POST');"

            Me.Controls.Add(ConfirmWindow)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the recording named by "chiaverilevazione" without an explicit transaction; a
    ''' missing or non-numeric key makes CInt throw and leads to the error redirect.
    ''' </summary>
    Private Sub EliminaLavorazione()
        Try
            ' A False result from the delete routine is turned into an exception so that success
            ' and failure both end in a single redirect.
            If Not FunzioniOrdiniProduzione.EliminaRilevazioneOreCYVINOR(CInt(Request("chiaverilevazione")), True) Then
                Throw New Exception("er_EliminaRilevazioneOre")
            End If
            VaiGestioneLavorazioni("ok_eliminalavorazione")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiGestioneLavorazioni("er_eliminalavorazione")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the weekly hours-entry window with its table, keyboard shortcuts and two empty
    ''' containers; exceptions are only logged, so a failure leaves the window partly built or
    ''' missing.
    ''' </summary>
    Private Sub GeneraWindowLavorazioneSettimana()
        Try

            Dim Window As New WebWindow.WebWindow(Login, "windowlavorazione", True, Request("container2"))
            Window.Title = Language.Translate("inseriscilavorazione")
            Window.Width = 900
            Window.Height = 300
            GeneraWindowLavorazioneSettimana_Tabella(Window)
            ' Closing the window deactivates the two key lists registered below, so the shortcuts
            ' stop applying once the window is gone.
            Window.OnCloseWindow &= "DeActivateActionKeyList('windowlavorazione');DeActivateFunctionKeyList('toolwindowlavorazione');"
            Me.Controls.Add(Window)

            Dim ActionList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is bound to the confirm button, whose client ID is this control's ClientID
            ' plus "_ButtonConferma", the ID given to it in the table builder.
            ActionList.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim ActionKey As New ControlliGrafici.KeyboardManager(Login, ActionList, "windowlavorazione")
            Me.Controls.Add(ActionKey)

            Dim ToolWindowKey As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowlavorazione")
            Me.Controls.Add(ToolWindowKey)

            ' The same variable is reused for a second div; each has its own ID, Container4 and
            ' Container5.
            Dim Container = New HtmlGenericControl("DIV")
            Container.ID = "Container4"
            Me.Controls.Add(Container)

            Container = New HtmlGenericControl("DIV")
            Container.ID = "Container5"
            Me.Controls.Add(Container)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the weekly window: header for the chosen year and week, column headers, one row block
    ''' per entry row, and a confirm button that posts all row values.
    ''' </summary>
    Private Sub GeneraWindowLavorazioneSettimana_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim Connessione As New Odbc.OdbcConnection
        Try

            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            ' Year and week default to the current ones; a non-numeric parameter makes CInt throw,
            ' which is logged and leaves the window without a table.
            Dim Anno As Integer = Date.Now.Year
            If Not (Request("anno") & "").Trim() = "" Then
                Anno = CInt(Request("anno"))
            End If

            Dim Settimana As Integer = Utility.WeekOfYear(Date.Now)
            If Not (Request("settimana") & "").Trim() = "" Then
                Settimana = CInt(Request("settimana"))
            End If

            Dim IdVarieSettimana As String = ""

            ' Aggiungi intestazione della settimana
            Dim DataInizioSettimana As Date = Utility.GetFirstDayOfWeek(Anno, Settimana)
            ' The end date is seven days after the first day of the week, one day past its seventh
            ' day.
            Dim DataFineSettimana As Date = DataInizioSettimana.AddDays(6 + 1)
            GeneraWindowLavorazioneSettimana_Tabella_Intestazione(Window, Anno, Settimana, DataInizioSettimana, IdVarieSettimana)

            Dim WindowTable As New Table
            WindowTable.CssClass = "InTable"
            WindowTable.Width = Unit.Percentage(100)
            WindowTable.CellPadding = 1
            WindowTable.CellSpacing = 0

            ' Aggiungo intestazione della tabella
            GeneraWindowLavorazioneSettimana_Tabella_Header(WindowTable, DataInizioSettimana)

            ' Creo la tabella per riga

            Dim RowTable As TableRow
            Dim CellTable As TableCell
            Dim ButtonConferma As HtmlControls.HtmlInputButton

            ' The row count travels through the request; "aggiungiriga" adds one row, so each such
            ' request grows the table by one.
            Dim NumeroRighe = 1
            If Not (Request("numeroriga") & "").Trim() = "" Then
                NumeroRighe = Integer.Parse(Request("numeroriga"))
            End If

            If (Request("azione2") & "").Trim() = "aggiungiriga" Then
                NumeroRighe += 1
            End If

            ' The "varie" row count is handled in the same way, with "aggiungirigavarie" as its
            ' increment action.
            Dim NumeroRigaId = 1

            If Not (Request("numerorigavarie") & "").Trim() = "" Then
                NumeroRigaId = Integer.Parse(Request("numerorigavarie"))
            End If

            If (Request("azione2") & "").Trim() = "aggiungirigavarie" Then
                NumeroRigaId += 1
            End If

            ' Base Url per attivare la pressione del pulsante "Conferma riga" per attivazione della funzione "Conferma"
            ' Generazione Url
            Dim GeneraBaseUrl = "app=" & Uri.EscapeDataString(Request("app") & "")
            GeneraBaseUrl &= "&page=" & Uri.EscapeDataString(Request("page") & "")
            GeneraBaseUrl &= "&azione=" & Uri.EscapeDataString(Request("azione") & "")
            GeneraBaseUrl &= "&modalita=" & Uri.EscapeDataString(Request("modalita") & "")
            ' Year and week are read from the window's text boxes when the JavaScript runs, not
            ' from the current request values.
            GeneraBaseUrl &= "&anno='+ encodeURIComponent($('" & Me.ClientID & "_TextAnno').value)+'"
            GeneraBaseUrl &= "&settimana='+ encodeURIComponent($('" & Me.ClientID & "_TextSettimana').value)+'"

            ' The mode decides which selectors are shared by the whole window: job and station in
            ' "xcommessa", plant and employee in "xdipendente"; any other mode carries neither.
            If (Request("modalita") & "").Trim() = "xcommessa" Then
                GeneraBaseUrl &= "&commessa='+ encodeURIComponent($('" & Me.ClientID & "_RicercaCommessa_Hidden').value)+'"
                GeneraBaseUrl &= "&stazione='+ encodeURIComponent($('" & Me.ClientID & "_RicercaStazione_Hidden').value)+'"
            ElseIf (Request("modalita") & "").Trim() = "xdipendente" Then
                GeneraBaseUrl &= "&centrodilavoro='+ encodeURIComponent($('" & Me.ClientID & "_RicercaCentroDiLavoro_Hidden').value)+'"
                GeneraBaseUrl &= "&dipendente='+ encodeURIComponent($('" & Me.ClientID & "_RicercaDipendente_Hidden').value)+'"
            End If

            ' The row counts already include any increment, so the next request rebuilds the table
            ' with the same number of rows.
            GeneraBaseUrl &= "&numeroriga='+ encodeURIComponent('" & Utility.ValidateString(CStr(NumeroRighe) & "", TelnoVan.TelnoVan.MatchType.Numero) & "')+'"
            GeneraBaseUrl &= "&numerorigavarie='+ encodeURIComponent('" & Utility.ValidateString(CStr(NumeroRigaId) & "", TelnoVan.TelnoVan.MatchType.Numero) & "')+'"

            ' Per row, the mode selects the per-row counterpart selectors (employee and plant, or
            ' job and station), each suffixed with the row number.
            For Riga As Integer = 1 To NumeroRighe
                If (Request("modalita") & "").Trim() = "xcommessa" Then
                    GeneraBaseUrl &= "&dipendente_" & Riga & "='+ encodeURIComponent($('" & Me.ClientID & "_RicercaDipendente_" & Riga & "_Hidden').value)+'"
                    GeneraBaseUrl &= "&centrodilavoro_" & Riga & "='+ encodeURIComponent($('" & Me.ClientID & "_RicercaImpianto_" & Riga & "_Hidden').value)+'"
                ElseIf (Request("modalita") & "").Trim() = "xdipendente" Then
                    GeneraBaseUrl &= "&commessa_" & Riga & "='+ encodeURIComponent($('" & Me.ClientID & "_RicercaCommessa_" & Riga & "_Hidden').value)+'"
                    GeneraBaseUrl &= "&stazione_" & Riga & "='+ encodeURIComponent($('" & Me.ClientID & "_RicercaStazione_" & Riga & "_Hidden').value)+'"
                End If
                ' The seven day fields for each row, Monday to Sunday, are read from text boxes
                ' whose IDs end with the row number.
                GeneraBaseUrl &= "&orelunedi_" & Riga & "='+ encodeURIComponent($('" & Me.ClientID & "_TextOreLunedi_" & Riga & "').value)+'"
                GeneraBaseUrl &= "&oremartedi_" & Riga & "='+ encodeURIComponent($('" & Me.ClientID & "_TextOreMartedi_" & Riga & "').value)+'"
                GeneraBaseUrl &= "&oremercoledi_" & Riga & "='+ encodeURIComponent($('" & Me.ClientID & "_TextOreMercoledi_" & Riga & "').value)+'"
                GeneraBaseUrl &= "&oregiovedi_" & Riga & "='+ encodeURIComponent($('" & Me.ClientID & "_TextOreGiovedi_" & Riga & "').value)+'"
                GeneraBaseUrl &= "&orevenerdi_" & Riga & "='+ encodeURIComponent($('" & Me.ClientID & "_TextOreVenerdi_" & Riga & "').value)+'"
                GeneraBaseUrl &= "&oresabato_" & Riga & "='+ encodeURIComponent($('" & Me.ClientID & "_TextOreSabato_" & Riga & "').value)+'"
                GeneraBaseUrl &= "&oredomenica_" & Riga & "='+ encodeURIComponent($('" & Me.ClientID & "_TextOreDomenica_" & Riga & "').value)+'"
            Next

            GeneraUrl(GeneraBaseUrl, True)

            ' The row blocks are built with the same URL so their controls can re-post the current
            ' state, using the week range computed above.
            GeneraWindowLavorazioneSettimana_Tabella_Commessa(Connessione, WindowTable, NumeroRighe, GeneraBaseUrl, DataInizioSettimana, DataFineSettimana, IdVarieSettimana)


            ' Riga Pulsante Conferma
            RowTable = New TableRow
            CellTable = New TableCell
            ' Twelve columns are spanned; this first row is a blank spacer above the button.
            CellTable.ColumnSpan = 12
            CellTable.HorizontalAlign = HorizontalAlign.Center
            CellTable.Text = "&nbsp;"
            RowTable.Cells.Add(CellTable)
            WindowTable.Rows.Add(RowTable)

            RowTable = New TableRow
            CellTable = New TableCell
            CellTable.ColumnSpan = 12
            CellTable.HorizontalAlign = HorizontalAlign.Right
            ButtonConferma = New HtmlControls.HtmlInputButton
            ButtonConferma.ID = "ButtonConferma"
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            ' Confirm deactivates the key lists, then posts the base URL with confermato=true into
            ' the caller's container.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowlavorazione');DeActivateFunctionKeyList('toolwindowlavorazione');AjaxExecute('" & GeneraBaseUrl & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowlavorazione');")
            ButtonConferma.Value = Language.Translate("conferma")
            CellTable.Controls.Add(ButtonConferma)
            RowTable.Cells.Add(CellTable)
            WindowTable.Rows.Add(RowTable)

            ' The table is attached only after it is complete, so an exception while building it
            ' leaves the window without a table.
            Window.Controls.Add(WindowTable)
            Connessione.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes the connection if an exception left it open.
            If Not Connessione.State = Data.ConnectionState.Closed Then
                Connessione.Close()
            End If
        End Try
    End Sub

#End Region

End Class
