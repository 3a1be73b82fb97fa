' Handles the simulated production-load actions of the production scheduling control and builds
' the window that lists overdue programmes. The action routines read their arguments from the
' request and call FunzioniOrdiniProduzione. On success or failure they pass a message key to
' RicaricaCalendario, which emits a script that reloads the calendar into container1; the two
' editing functions instead return that key as a string. GeneraWindowInformazioni turns a key into
' an icon, title and message. The overdue window combines a header table with a grid read from
' dt_ordprz_simu_gg, plus keyboard managers and a close script bound to the same window id, while
' GeneraUrl supplies shared ajax parameters and the report routine opens a generated PDF.
Imports System.Web.UI.WebControls

Partial Public Class ProgrammazioneProduzione
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Schedules the simulated production load named by chiavecarico. The key passed to
    ''' RicaricaCalendario is empty on success and er_programmacaricoprodsim on any failure, whether
    ''' the library returned False or threw; the exception text only reaches the log.
    ''' </summary>
    Private Sub ProgrammaCaricoProdSimulato()
        Try
            Dim InteraFase As Boolean = False
            ' Only the exact value interafase, after trimming and compared case-sensitively,
            ' selects the whole phase; appending an empty string turns a missing parameter into an
            ' empty one so Trim cannot fail.
            If (Request("selezione") & "").Trim = "interafase" Then
                InteraFase = True
            End If

            Dim Ris As Boolean = FunzioniOrdiniProduzione.ProgrammaCaricoProduzioneSimulato(Request("chiavecarico"), InteraFase)
            If Not Ris Then
                ' Throwing here sends a False result into the same catch as real exceptions, so
                ' both are logged and produce the same error reload.
                Throw New Exception("er_ProgrammaCaricoProduzioneSimulato")
            Else
                RicaricaCalendario("")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RicaricaCalendario("er_programmacaricoprodsim")
        End Try
    End Sub

    ''' <summary>
    ''' Moves a simulated load to the plant given by impianto, with the same interafase switch and
    ''' the same success and error reload as scheduling; a missing impianto is sent as an empty
    ''' string rather than Nothing.
    ''' </summary>
    Private Sub CambiaImpiantoCaricoProdSimulato()
        Try
            Dim InteraFase As Boolean = False
            If (Request("selezione") & "").Trim = "interafase" Then
                InteraFase = True
            End If

            Dim Ris As Boolean = FunzioniOrdiniProduzione.CambiaImpiantoCaricoProduzioneSimulato(Request("chiavecarico"), Request("impianto") & "", InteraFase)
            If Not Ris Then
                Throw New Exception("er_CambiaImpiantoCaricoProduzioneSimulato")
            Else
                RicaricaCalendario("")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RicaricaCalendario("er_cambiaimpiantoprodsim")
        End Try
    End Sub

    ''' <summary>
    ''' Splits a simulated load using hours and quantity read from the request; an absent or blank
    ''' value is passed as zero.
    ''' </summary>
    Private Sub DividiCaricoProdSimulato()
        Try
            Dim TotaleOre As Decimal = 0
            If (Request("totaleore") & "").Trim <> "" Then
                ' Replacing commas with dots lets a value typed as 12,5 be parsed as 12.5 with
                ' FormatoDecimali; a value carrying both separators, such as 1.234,5, becomes
                ' 1.234.5, fails to parse and ends in the er_dividicaricoprodsim reload.
                TotaleOre = Decimal.Parse(Request("totaleore").Replace(",", "."), FormatoDecimali)
            End If

            Dim Quantita As Decimal = 0
            If (Request("quantita") & "").Trim <> "" Then
                Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)
            End If

            Dim Ris As Boolean = FunzioniOrdiniProduzione.DividiImpiantoCaricoProduzioneSimulato(Request("chiavecarico"), TotaleOre, Quantita)
            If Not Ris Then
                Throw New Exception("er_DividiImpiantoCaricoProduzioneSimulato")
            Else
                RicaricaCalendario("")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RicaricaCalendario("er_dividicaricoprodsim")
        End Try
    End Sub

    ''' <summary>
    ''' Saves new start and end dates for one production phase and rebuilds that phase's simulated
    ''' daily rows from its programmed rows, all inside one transaction on Dbc. Returns an empty
    ''' string on success, or er_modificafaseprod after rolling back.
    ''' </summary>
    Private Function ModificaFaseProd() As String
        Dim Dbc As New System.Data.Odbc.OdbcConnection
        Dim Trans As System.Data.Odbc.OdbcTransaction = Nothing
        ' Second connection on the same database, passed alongside the transactional one to
        ' ModificaFaseDiProduzione; no transaction is begun on it, so work done through it is not
        ' covered by Trans.
        Dim DBCTemp As New System.Data.Odbc.OdbcConnection

        Try
            Dbc.ConnectionString = Login.DBAziendaString
            Dbc.Open()
            ' The transaction starts before the phase is read, so the read and every later write
            ' share it.
            Trans = Dbc.BeginTransaction

            DBCTemp.ConnectionString = Login.DBAziendaString
            DBCTemp.Open()

            'salva la modifica della fase di produzione
            If Request("chiavefase") & "" = "" Then
                Throw New Exception("Er_ModificaFaseProd")
            End If
            Dim ChiaveFase As String = Request("chiavefase")

            Dim Fase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(Dbc, Trans, ChiaveFase)
            ' A key of zero or less is treated as a phase that could not be read.
            If Fase.Chiave <= 0 Then
                Throw New Exception("er_RecuperaFasediProduzione")
            End If

            ' Every phase field is passed back as it was read, so only datainizio and datafine
            ' from the request, plus the True flag, differ from the stored phase.
            Dim Ris As Boolean = FunzioniOrdiniProduzione.ModificaFaseDiProduzione(DBCTemp, Dbc, Trans, ChiaveFase, Fase.MagazzinoPrelievo, Fase.MagazzinoVersamento, Fase.SoggettaRilevazione, Fase.OperazioneEsterna, Fase.CentroDiLavoroPrevisto, Fase.DataInizioPrevista, Fase.DataFinePrevista, Fase.Quantita, Fase.Sequenza, Request("datainizio"), Request("datafine"), True, Fase.Istruzioni)
            If Not Ris Then
                Throw New Exception("Er_ModificaFaseProd")
            End If

            'aggiorna la tabella del simulato associata rimuovendo quella vecchia 
            'e inserendo le nuove righe programmate (QUELLE NEL PROG)
            Dim CmdSQLString As String = "DELETE FROM dt_ordprz_simu_gg WHERE DITTA=? AND CHIAVEFASE=?"
            ' Delete and insert run on the same transaction as the phase update, so after Commit
            ' the simulated rows of the phase match its programmed rows, and a failure in either
            ' statement also rolls back the date change.
            Dim Cmd As New System.Data.Odbc.OdbcCommand(CmdSQLString, Dbc, Trans)
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda)
            ' CInt throws on a non-numeric key, which is caught and rolled back.
            Cmd.Parameters.AddWithValue("CHIAVEFASE", CInt(ChiaveFase))
            Dim I As Integer = Cmd.ExecuteNonQuery

            ' Inserting SELECT * without a column list requires dt_ordprz_simu_gg and
            ' dt_ordprz_prog_gg to have the same columns in the same order.
            CmdSQLString = "INSERT INTO dt_ordprz_simu_gg (SELECT * FROM dt_ordprz_prog_gg WHERE DITTA=? AND CHIAVEFASE=?)"
            Cmd = New System.Data.Odbc.OdbcCommand(CmdSQLString, Dbc, Trans)
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda)
            Cmd.Parameters.AddWithValue("CHIAVEFASE", CInt(ChiaveFase))
            I = Cmd.ExecuteNonQuery
            'fine aggiornamento simulato associato
            Trans.Commit()

            Dbc.Close()
            DBCTemp.Close()

            Return ""
        Catch ex As Exception
            ' Trans is still Nothing if opening Dbc or beginning the transaction failed, and then
            ' there is nothing to roll back.
            If Not (Trans Is Nothing) Then
                Trans.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return "er_modificafaseprod"
        Finally
            ' These closes matter on the error path; on success both connections are already
            ' closed and the checks skip them.
            If Dbc.State <> ConnectionState.Closed Then
                Dbc.Close()
            End If
            If DBCTemp.State <> ConnectionState.Closed Then
                DBCTemp.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Moves the simulated load of a programme so that it starts at the first working time of a
    ''' given day on a given plant, returning an empty string or er_modificaprogprod.
    ''' </summary>
    Private Function ModificaProgProd() As String
        'Questa routine serve a spostare il carico relativo al programma di produzione
        Try
            'recupera la programmazione
            If Request("chiaveprogramma") & "" = "" Then
                Throw New Exception("Er_ModificaProgProd")
            End If
            Dim ChiaveProgramma As String = Request("chiaveprogramma")
            ' Only the first load of the programme is moved directly; True is passed in the
            ' position where RiproporCaricoProdSim passes its flag for following loads.
            Dim ListaCarichi As ArrayList = FunzioniOrdiniProduzione.RecuperaListaCarichiProduzioneSimulatoDaProgramma(ChiaveProgramma)
            ' A programme with no simulated loads has nothing to move and is reported as an error.
            If ListaCarichi.Count <= 0 Then
                Throw New Exception("er_ListaCarichi")
            End If

            'Recupera l'inizio di lavoro nella data DataInizio
            Dim GiornoCalendario As PWKernel.FunzioniCalendario.GiornoCalendarioProduzione = FunzioniCalendario.RecuperaGiornoCalendarioProduzioneDaData(Request("datainizio"), Request("impiantoprod"))
            ' Without a calendar day for that date and plant there is no start time, so the
            ' message names both values for the log.
            If GiornoCalendario.Chiave <= 0 Then
                Throw New Exception("er_ggLav_" & Request("datainizio") & "_" & Request("impiantoprod"))
            End If
            ' datainizio must be yyyyMMdd text; it is parsed only after the calendar lookup has
            ' already accepted the same text.
            Dim DataInizioLavoro As Date = Date.ParseExact(Request("datainizio"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            ' Adds the hours and minutes of the day's start, so a day opening at 7:30 gives
            ' midnight plus 7 h and 30 min; any seconds of OraInizio are ignored.
            DataInizioLavoro = DataInizioLavoro.AddHours(GiornoCalendario.OraInizio.Hours)
            DataInizioLavoro = DataInizioLavoro.AddMinutes(GiornoCalendario.OraInizio.Minutes)

            ' ListaCarichi(0).chiave is resolved late-bound, since ArrayList items are Object.
            Dim Ris As Boolean = FunzioniOrdiniProduzione.RiproporCaricoProduzioneSimulato(ListaCarichi(0).chiave, True, DataInizioLavoro)
            If Not Ris Then
                Throw New Exception("er_RiproporCaricoProduzioneSimulato")
            End If

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_modificaprogprod"
        End Try
    End Function

    ''' <summary>
    ''' Re-proposes a simulated load, optionally with the loads after it, starting no earlier than
    ''' the current moment.
    ''' </summary>
    Private Sub RiproporCaricoProdSim()
        Try
            'recupera chiave e inizio lavoro, da cui deve partire il carico che volgiamo riproporre
            Dim CaricoOrigine As PWKernel.FunzioniOrdiniProduzione.CaricoProduzione = FunzioniOrdiniProduzione.RecuperaCaricoProduzioneSimulato(Request("chiavecarico"))
            If CaricoOrigine.Chiave <= 0 Then
                Throw New Exception("er_CaricoOrigine_" & Request("chiavecarico"))
            End If

            ' Defaults to True when consaltricarichi is absent; Boolean.Parse accepts true or
            ' false in any letter case and throws on any other text, which ends in the error
            ' reload.
            Dim ConSuccessivi As Boolean = True
            If (Request("consaltricarichi") & "").Trim <> "" Then
                ConSuccessivi = Boolean.Parse(Request("consaltricarichi"))
            End If
            'per prima cosa deve cercare il momento adeguato in cui far partire il carico (DataDAtaOdier
            Dim DataInizioCaricoDestinazione As Date = Date.Now
            'MEMO: la funzione di riproposizione dei carichi non possiede una data di partenza e quindi si limita a riproporre il carico x nella sua prima data possibile senza 
            'che sia antecedente ad oggi, quindi se per caso gestisci un simulazione molto vecchia e la riproponi otterrai comunque la sua locazione nella data odierna o antecedente a quella se piena di carichi più recenti.
            'dato caso che va evidenziato
            Dim DataInizioLavoroCaricoSimulato As Date = Date.ParseExact(CaricoOrigine.Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            ' Keeps the later of now and the load's own day. The parsed day is at midnight, so a
            ' load dated today compares earlier than Date.Now and the current time is used, while
            ' a load dated three days ahead keeps its midnight start.
            If DateTime.Compare(DataInizioLavoroCaricoSimulato, DataInizioCaricoDestinazione) > 0 Then
                DataInizioCaricoDestinazione = DataInizioLavoroCaricoSimulato
            End If

            ' The raw chiavecarico is passed rather than CaricoOrigine.Chiave; the lookup above
            ' has already confirmed that the key resolves.
            Dim Ris As Boolean = FunzioniOrdiniProduzione.RiproporCaricoProduzioneSimulato(Request("chiavecarico"), ConSuccessivi, DataInizioCaricoDestinazione)
            If Not Ris Then
                Throw New Exception("er_RiproporCaricoProduzioneSimulato")
            Else
                RicaricaCalendario("")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RicaricaCalendario("er_riproporCaricoProdSim")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the popup of overdue programmes inside container2 and wires its keyboard handling.
    ''' The id windowdettprogrscaduti links the window, the action key manager, the close script and
    ''' the row buttons, so a change must be made in every place at once.
    ''' </summary>
    Private Sub GeneraWindowDettagliProgrScaduti()
        'Questa Routine genera la window con la visualizzazione dei programmi di produzione non rispettati o scaduti per una determinata, azienda, impianto, ordine
        Try
            Dim Window As New WebWindow.WebWindow(Login, "windowdettprogrscaduti", True, Request("container2"))
            ' Titles use the translated text when the Language dictionary has the key and the key
            ' itself otherwise; every label in this file follows the same fallback.
            If Language.ContainsKey("at_programmiscaduti") Then
                Window.Title = Language("at_programmiscaduti")
            Else
                Window.Title = "at_programmiscaduti"
            End If
            Window.Width = 750
            Window.Height = 350

            'Aggiunge la tabella dei riferimenti
            GeneraWindowDettagliProgrScaduti_Tabella(Window)

            ' On close, the script disables both key lists registered below; the tool prefix names
            ' the function key list.
            Window.OnCloseWindow &= "DeActivateActionKeyList('" & "windowdettprogrscaduti" & "');DeActivateFunctionKeyList('" & "toolwindowdettprogrscaduti" & "');"
            Me.Controls.Add(Window)

            'genera keyboardmanager per action key
            Dim KeyboardButtonsListAction As ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            'enter
            KeyboardButtonsListAction.EnterKey = Me.ClientID & "_ButtonConferma"
            ' Enter is mapped to the client id of a ButtonConferma under this control.
            Dim KMAction As New ControlliGrafici.KeyboardManager(Login, KeyboardButtonsListAction, "windowdettprogrscaduti")
            Me.Controls.Add(KMAction)

            'genera keyboardmanager per function key
            'non servono eccezzioni di funzione
            Dim KeyboardButtonsListFunction As ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction
            ' The function key list is passed without any field set, so no function key is given
            ' an action.
            Dim KMFunction As New ControlliGrafici.KeyboardManager(Login, KeyboardButtonsListFunction, "toolwindowdettprogrscaduti")
            Me.Controls.Add(KMFunction)

            Dim Container As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container.ID = "Container4"
            Me.Controls.Add(Container)

            Container = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container.ID = "Container5"
            Me.Controls.Add(Container)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the window with the header and then a grid with one row per plant and order whose
    ''' simulated load has overdue rows. The grid is attached to the window only after every row is
    ''' built, so any failure leaves the window showing just the header.
    ''' </summary>
    Private Sub GeneraWindowDettagliProgrScaduti_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim Dbc As New System.Data.Odbc.OdbcConnection
        Try
            GeneraWindowDettagliProgrScaduti_Tabella_Intestazione(Window)
            Dbc.ConnectionString = Login.DBAziendaString
            Dbc.Open()

            'genera container per la tabella dei riferimenti
            Dim CoolTable As New System.Web.UI.WebControls.Table
            CoolTable.CssClass = "PadTable"
            CoolTable.Width = Unit.Percentage(100)
            Dim CoolRow As New System.Web.UI.WebControls.TableRow
            Dim CoolCell As New System.Web.UI.WebControls.TableCell
            CoolCell.CssClass = "PadCell"
            'crea tabella dei riferimenti
            Dim Tabella As New System.Web.UI.WebControls.Table
            Tabella.CssClass = "CoolGridSmall"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0
            'crea riga HEADER della tabella dei riferimenti
            Dim Row As New System.Web.UI.WebControls.TableRow
            Row.CssClass = "HeaderRow"
            Dim HeaderCell As New System.Web.UI.WebControls.TableHeaderCell
            HeaderCell.Width = Unit.Pixel(120)
            If Language.ContainsKey("data") Then
                HeaderCell.Text = Language("data")
            Else
                HeaderCell.Text = "data"
            End If
            Row.Cells.Add(HeaderCell)
            HeaderCell = New System.Web.UI.WebControls.TableHeaderCell
            HeaderCell.Width = Unit.Pixel(120)
            If Language.ContainsKey("impianto") Then
                HeaderCell.Text = Language("impianto")
            Else
                HeaderCell.Text = "impianto"
            End If
            Row.Cells.Add(HeaderCell)
            HeaderCell = New System.Web.UI.WebControls.TableHeaderCell
            HeaderCell.Width = Unit.Pixel(210)
            If Language.ContainsKey("ordine") Then
                HeaderCell.Text = Language("ordine")
            Else
                HeaderCell.Text = "ordine"
            End If
            Row.Cells.Add(HeaderCell)
            HeaderCell = New System.Web.UI.WebControls.TableHeaderCell
            HeaderCell.Width = Unit.Pixel(270)
            If Language.ContainsKey("prodotto") Then
                HeaderCell.Text = Language("prodotto")
            Else
                HeaderCell.Text = "prodotto"
            End If
            Row.Cells.Add(HeaderCell)
            HeaderCell = New System.Web.UI.WebControls.TableHeaderCell
            HeaderCell.Width = Unit.Pixel(30)
            Row.Cells.Add(HeaderCell)
            'aggiunge riga Header alla tabella dei riferimenti
            Tabella.Rows.Add(Row)

            'genera righe con le citazioni dei riferimenti
            Dim CmdSQLString As String = "SELECT IMPIANTO,CHIAVEORDINE,MIN(DATA) AS DATA FROM dt_ordprz_simu_gg WHERE DITTA=? AND TIPORIGA<>'OR' AND DATA<" & Date.Now.ToString("yyyyMMdd")
            ' Today's date goes into the SQL as yyyyMMdd text, the same format DATA is parsed with
            ' below. Rows of type OR are excluded, and MIN(DATA) gives the earliest overdue day
            ' for each plant and order pair, oldest first.
            CmdSQLString &= " GROUP BY IMPIANTO,CHIAVEORDINE"
            CmdSQLString &= " ORDER BY DATA,IMPIANTO,CHIAVEORDINE"
            Dim DAImpianto As New System.Data.Odbc.OdbcDataAdapter(CmdSQLString, Dbc)
            DAImpianto.SelectCommand.Parameters.AddWithValue("DITTA", Login.Azienda)
            Dim DTImpianto As New DataTable
            DAImpianto.Fill(DTImpianto)
            For Each MyRow As DataRow In DTImpianto.Rows
                ' Each order is read on the open connection; a single missing order throws and
                ' discards the whole grid.
                Dim OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Dbc, MyRow("CHIAVEORDINE"), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.NessunaNota)
                If OrdineProduzione.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaOrdineProduzione")
                End If

                ' DATA is stored as yyyyMMdd and displayed as dd/MM/yyyy.
                Dim DataCarico As Date = Date.ParseExact(MyRow("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
                Row = New System.Web.UI.WebControls.TableRow
                Dim Cell As New System.Web.UI.WebControls.TableCell
                Cell.Text = DataCarico.ToString("dd/MM/yyyy")
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                ' Plant and product cells show the code followed by the description looked up in
                ' an_prz_impianti or an_prod.
                Cell.Text = MyRow("IMPIANTO") & " - " & Utility.GetCodeValue(Dbc, "an_prz_impianti", MyRow("IMPIANTO"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Text = OrdineProduzione.NumeroOrdine
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Text = OrdineProduzione.CodiceProdotto & " - " & Utility.GetCodeValue(Dbc, "an_prod", OrdineProduzione.CodiceProdotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Dim Button As New System.Web.UI.HtmlControls.HtmlInputButton
                Button.Attributes.Add("class", "ButtonAccept")
                If Language.ContainsKey("viaalladata") Then
                    Button.Attributes.Add("title", Language("viaalladata"))
                Else
                    Button.Attributes.Add("title", "viaalladata")
                End If
                ' The button runs the current page action again with confermato=true, the calendar
                ' containers, and the year, month and plant of the row, so the calendar opens on
                ' the month of the earliest overdue day; months are not padded, so the third month
                ' is sent as 3.
                Dim UrlAjax As String = "app=" & Request("app") & "&page=" & Request("page") & "&azione=" & Request("azione")
                UrlAjax &= "&confermato=true"
                UrlAjax &= "&container1=" & Request("container1") & "&container2=" & Request("container2") & "&container3=" & Request("container3")
                UrlAjax &= "&anno=" & DataCarico.Year() & "&mese=" & DataCarico.Month()
                UrlAjax &= "&impiantoprod=" & MyRow("IMPIANTO")
                ' Both the URL and the target container are JavaScript-string encoded before being
                ' placed in single quotes; the response goes to container2 and the last argument
                ' names this window.
                Button.Attributes.Add("onclick", "AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(UrlAjax) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','" & "windowdettprogrscaduti" & "');")
                Cell.Controls.Add(Button)
                Row.Cells.Add(Cell)

                'accoda riga alla tabella dei riferimenti
                Tabella.Rows.Add(Row)
            Next

            CoolCell.Controls.Add(Tabella)
            CoolRow.Cells.Add(CoolCell)
            CoolTable.Rows.Add(CoolRow)

            Window.Controls.Add(CoolTable)
            Dbc.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Dbc.State <> ConnectionState.Closed Then
                Dbc.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds the explanatory header: an icon cell styled from Login.Icona and a text cell with the
    ''' translated explanation, falling back to the key itself.
    ''' </summary>
    Private Sub GeneraWindowDettagliProgrScaduti_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim CoolTable As New System.Web.UI.WebControls.Table
            CoolTable.CssClass = "WhiteTable"
            CoolTable.Width = Unit.Percentage(100)
            CoolTable.CellPadding = 3
            CoolTable.CellSpacing = 3
            Dim CoolRow As New System.Web.UI.WebControls.TableRow
            Dim CoolCell As New System.Web.UI.WebControls.TableCell
            CoolCell.Width = Unit.Pixel(60)
            Dim Container As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container.Attributes.Add("Class", "IconDiv " & Login.Icona)
            CoolCell.Controls.Add(Container)
            CoolRow.Cells.Add(CoolCell)
            CoolCell = New System.Web.UI.WebControls.TableCell
            If Language.ContainsKey("spiegazionedettprogrscaduti") Then
                CoolCell.Text = Language("spiegazionedettprogrscaduti")
            Else
                CoolCell.Text = "spiegazionedettprogrscaduti"
            End If
            CoolRow.Cells.Add(CoolCell)
            CoolTable.Rows.Add(CoolRow)
            Window.Controls.Add(CoolTable)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Emits a script that reloads the calendar table into container1 and carries Informazioni as
    ''' the message key; the action routines call it with an empty string on success and an er_ key
    ''' on failure.
    ''' </summary>
    Private Sub RicaricaCalendario(ByVal Informazioni As String)
        Try
            Dim Script As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            'aggiunge url di carico della pagina
            Dim Url As String = "app=" & Request("app")
            Url &= "&page=" & Request("page")
            Url &= "&azione=caricatabella" 'dev'essere la stessa definita sopra

            Url &= "&informazioni=" & Informazioni
            'legge la testata del calendario
            'anno, impianto, ecc
            GeneraUrl(Url, True, True, False)
            Script.InnerHtml = "AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(Url) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container1") & "") & "','POST');"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a message window for a key. A key containing at_ is a warning and one containing er_
    ''' is an error, matched anywhere in the text and checked in that order; anything else is plain
    ''' information.
    ''' </summary>
    Private Sub GeneraWindowInformazioni(ByVal Informazioni As String)
        Try
            Dim Tipo As String = "informazioni"
            If (Informazioni & "").ToString.IndexOf("at_") <> -1 Then
                Tipo = "attenzione"
            ElseIf (Informazioni & "").ToString.IndexOf("er_") <> -1 Then
                Tipo = "errore"
            End If

            'Legge il parametro in merito alla visualizzazione dei messaggi di conferma
            Dim ConfermeAbilitate As Boolean = False
            ' Plain information is shown only when MESSAGGIOCONFERMA holds a true value, while
            ' warnings and errors are always shown; a non-boolean setting makes Boolean.Parse
            ' throw, so the exception is logged and no window appears.
            If Tipo = "informazioni" Then
                If ListaFunzioni.ContainsKey("MESSAGGIOCONFERMA") Then
                    If Boolean.Parse(ListaFunzioni("MESSAGGIOCONFERMA")) = True Then
                        ConfermeAbilitate = True
                    End If
                End If
            Else
                'per messaggio di errore e attenzione
                ConfermeAbilitate = True
            End If

            If ConfermeAbilitate Then
                Dim FinestraInformazioni As New WebWindow.InfoWindow(Login, "WindowInformazioni")
                FinestraInformazioni.Width = 350
                FinestraInformazioni.Height = 100

                If Tipo = "informazioni" Then
                    FinestraInformazioni.Icon = WebWindow.InfoWindow.IconType.Information
                    If Language.ContainsKey("informazioni") Then
                        FinestraInformazioni.Title = Language("informazioni")
                    Else
                        FinestraInformazioni.Title = "informazioni"
                    End If
                ElseIf Tipo = "attenzione" Then
                    FinestraInformazioni.Icon = WebWindow.InfoWindow.IconType.Warning
                    If Language.ContainsKey("attenzione") Then
                        FinestraInformazioni.Title = Language("attenzione")
                    Else
                        FinestraInformazioni.Title = "attenzione"
                    End If
                ElseIf Tipo = "errore" Then
                    FinestraInformazioni.Icon = WebWindow.InfoWindow.IconType.[Error]
                    If Language.ContainsKey("errore") Then
                        FinestraInformazioni.Title = Language("errore")
                    Else
                        FinestraInformazioni.Title = "errore"
                    End If
                End If
                ' The key is translated when the dictionary has it; otherwise the raw key is
                ' appended to the message.
                If Language.ContainsKey(Informazioni & "") Then
                    FinestraInformazioni.Message &= Language(Informazioni & "")
                Else
                    FinestraInformazioni.Message &= Informazioni
                End If
                Me.Controls.Add(FinestraInformazioni)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Appends shared parameters to an ajax URL passed by reference; each flag adds one group, and
    ''' impiantoprod is always added in one of two forms.
    ''' </summary>
    Private Sub GeneraUrl(ByRef Url As String, ByVal Container As Boolean, ByVal MeseAnno As Boolean, ByVal ImpiantoProd As Boolean)
        Try
            If Container Then
                'Aggiunge Container
                Url &= "&container1=" & Request("container1")
                Url &= "&container2=" & Request("container2")
                Url &= "&container3=" & Request("container3")
            End If

            If MeseAnno Then
                'aggiunge anno e mese
                Url &= "&anno=" & Request("anno")
                Url &= "&mese=" & Request("mese")
            End If

            If ImpiantoProd Then
                ' Appends JavaScript rather than a value: it closes a single-quoted string,
                ' concatenates the URI-encoded value of the hidden plant field read in the
                ' browser, and reopens the string, so the URL is meant to sit inside a
                ' single-quoted script literal.
                Url &= "&impiantoprod='+encodeURIComponent($('" & ClientID & "_RicercaCercaImpiantoProd_Hidden'" & ").value)+'"
            Else
                Url &= "&impiantoprod=" & Request("impiantoprod")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Generates the monthly production programming PDF for the requested plant and opens it in a
    ''' new browser window through fileviewer.aspx.
    ''' </summary>
    Private Sub GeneraReportProgrammazioneProduzione()
        Try
            Dim Chiave As String = ""

            Dim Anno As String = ""
            If (Request("anno") & "").Trim() <> "" Then
                Anno = Request("anno")
            Else
                ' Year and month fall back to the current ones when blank; the number is converted
                ' to text, and the month is not padded.
                Anno = Date.Now.Year
            End If

            Dim Mese As String = ""
            If (Request("mese") & "").Trim() <> "" Then
                Mese = Request("mese")
            Else
                Mese = Date.Now.Month
            End If

            ' Only GALDANEX, after trimming, selects the GALDANEX generator. Anything else, including a
            ' missing parameter, uses ST.
            If Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim = "GALDANEX" Then
                Dim GALDANEX As New GALDANEX_ReportProgrammazioneProduzione(Login, ListaParametri, ListaFunzioni, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"))
                Chiave = GALDANEX.StampaReportPDF(Request("impiantoprod"), Mese, Anno)
                ' In VB a String compared with Nothing is also equal when it is empty, so both a
                ' null and an empty key raise er_stampareport.
                If Chiave = Nothing Then
                    Throw New Exception("er_stampareport")
                End If
            Else
                Dim ST As New ST_ReportProgrammazioneProduzione(Login, ListaParametri, ListaFunzioni, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"))
                Chiave = ST.StampaReportPDF(Request("impiantoprod"), Mese, Anno)
                If Chiave = Nothing Then
                    Throw New Exception("er_stampareport")
                End If
            End If

            ' After that check, only a key made of spaces reaches this point, and it ends quietly
            ' without opening a viewer.
            If (Chiave & "").Trim = "" Then
                Exit Sub
            End If

            Dim Script As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ' The key is passed through Utility.CryptData before it goes into the viewer URL,
            ' together with mime=PDF.
            Script.InnerHtml = "window.open('fileviewer.aspx?file=" & Utility.CryptData(Chiave) & "&mime=PDF');"
            Me.Controls.Add(Script)
        Catch ex As Exception
            ' Errors are only logged here; no message window and no reload follow.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
